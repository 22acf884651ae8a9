/*
 * Removes the BudgetResourceDemand table and the Asset tables and columns, but only in databases
 * whose VersionInfo records the matching earlier migration versions. Each drop first checks that
 * the object exists, so a partly cleaned database does not make the script fail.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPArchiving")]
    [Migration(20220124235432353, TransactionBehavior.Default)]
    public class m20220124235432353CPScript_CP1683097992 : Migration
    {
        public override void Down()
        {
            throw new NotSupportedException();
        }

        public override void Up()
        {
            // The two blocks are independent, and with neither version row present the script
            // changes nothing. The Asset columns on Request and RequestTemplates are dropped
            // before the Asset tables themselves. Down throws, so none of these drops can be
            // undone by rolling back.
            Execute.Sql(@"
IF EXISTS(SELECT TOP 1 1 FROM VersionInfo WHERE Version = 20210910103046527)
BEGIN
 IF EXISTS(SELECT TOP 1 1 FROM sys.tables where name = 'BudgetResourceDemand')
 DROP TABLE [dbo].[BudgetResourceDemand]
END
IF EXISTS(SELECT TOP 1 1 FROM VersionInfo WHERE Version = 20211129160855223)
BEGIN
 IF EXISTS(SELECT TOP 1 1 FROM sys.columns where name = 'Asset' AND Object_Name(Object_id) = 'Request')
 ALTER TABLE Request DROP COLUMN Asset;
 IF EXISTS(SELECT TOP 1 1 FROM sys.columns where name = 'Asset' AND Object_Name(Object_id) = 'RequestTemplates')
 ALTER TABLE RequestTemplates DROP COLUMN Asset;
 IF EXISTS(SELECT TOP 1 1 FROM sys.tables where name = 'Asset')
 DROP TABLE [dbo].[Asset]
 IF EXISTS(SELECT TOP 1 1 FROM sys.tables where name = 'AssetLookup')
 DROP TABLE [dbo].[AssetLookup]
 IF EXISTS(SELECT TOP 1 1 FROM sys.tables where name = 'AssetOption')
 DROP TABLE [dbo].[AssetOption]
 IF EXISTS(SELECT TOP 1 1 FROM sys.tables where name = 'AssetSpecific')
 DROP TABLE [dbo].[AssetSpecific]
 IF EXISTS(SELECT TOP 1 1 FROM sys.tables where name = 'AssetType')
 DROP TABLE [dbo].[AssetType]
 IF EXISTS(SELECT TOP 1 1 FROM sys.tables where name = 'AssetTypeOption')
 DROP TABLE [dbo].[AssetTypeOption]
END
GO
			");
        }
    }
}
