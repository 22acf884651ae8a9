/*
 * Raises the SQL Server compatibility level to 140 for three databases: the current one, its
 * "_CPExtended" companion and the one named by serversettings.CPTempDB. Any database already at
 * 140 or above is skipped.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPScript")]
    [Migration(20211221091749603, TransactionBehavior.None)]
    public class m20211221091749603CPScript_CP1666936881 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            // Each GO starts a new batch, so @DBName can be declared again. A database that is not
            // found yields NULL, so nothing is altered.
            Execute.Sql(@"
DECLARE @DBName SYSNAME
SET @DBName = QUOTENAME(DB_Name())
IF CAST((SELECT compatibility_level FROM sys.databases WHERE QUOTENAME(name) = @DBName) AS INT) < 140
EXEC ('ALTER DATABASE '+@DBName+' SET COMPATIBILITY_LEVEL = 140 WITH ROLLBACK IMMEDIATE')
GO
DECLARE @DBName SYSNAME
SET @DBName = QUOTENAME(DB_Name()+'_CPExtended')
IF CAST((SELECT compatibility_level FROM sys.databases WHERE QUOTENAME(name) = @DBName) AS INT) < 140
EXEC ('ALTER DATABASE '+@DBName+' SET COMPATIBILITY_LEVEL = 140 WITH ROLLBACK IMMEDIATE')
GO
DECLARE @DBName SYSNAME
SET @DBName = QUOTENAME((SELECT CPTempDB FROM serversettings))
IF CAST((SELECT compatibility_level FROM sys.databases WHERE QUOTENAME(name) = @DBName) AS INT) < 140
EXEC ('ALTER DATABASE '+@DBName+' SET COMPATIBILITY_LEVEL = 140 WITH ROLLBACK IMMEDIATE')
GO
			");
        }
    }
}
