/*
 * Upserts six query-item rows in Cognos_ModelNameMapping: ProfileLink and ProfileLink_JS under
 * each of ResourceRequestProjectTeam, ResourceRequestProjectedResource and
 * ResourceRequestTaskAssignment. Rows are keyed by full SearchPath. A missing row is inserted, and
 * an existing one is updated only when its PageContentId or DataType differs, so a rerun changes
 * nothing.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// This version number orders the migration after the previous day's mapping script; the
    /// CPScript tag groups it with the other script migrations.
    /// </summary>
    [Migration(20220117140041177, TransactionBehavior.Default), Tags("CPScript")]
    public class m20220117140041177CPScript_LK1633295623 : Migration
    {
        /// <summary>
        /// No rollback: migrating down past this version throws.
        /// </summary>
        public override void Down()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// One Execute.Sql call; its GO lines give each of the six upserts its own batch.
        /// </summary>
        public override void Up()
        {
            // The same item name is inserted three times, with '|ProfileLink' or '|ProfileLink_JS'
            // as the third value. Only the SearchPath, which includes the query subject, tells
            // these rows apart, and the IF NOT EXISTS check uses it alone. Every ProfileLink row
            // maps to PageContentId 50741 and every ProfileLink_JS row to 59619, all with DataType
            // 'nVarChar'. Example: an existing ProjectTeam ProfileLink row with a NULL id gives
            // ISNULL -1, which differs from 50741, so it is updated. The sixteen positional VALUES
            // rely on the table's column order.
            Execute.Sql(@"
IF NOT EXISTS(SELECT 1 FROM Cognos_ModelNameMapping WHERE SearchPath='[|ResourceRequest].[|ResourceRequestProjectTeam].[|ProfileLink]')
INSERT Cognos_ModelNameMapping 
VALUES('queryItem', '|ResourceRequest','|ProfileLink', '[|ResourceRequest].[|ResourceRequestProjectTeam].[|ProfileLink]', 0, 50741, 0, '', 0, 0, 0, '00000000-0000-0000-0000-000000000000', GETDATE(), NULL, 0, 'nVarChar')
ELSE
UPDATE Cognos_ModelNameMapping SET SearchPath='[|ResourceRequest].[|ResourceRequestProjectTeam].[|ProfileLink]', PageContentId=50741, UpdatedOn=GETDATE(), DataType ='nVarChar' WHERE SearchPath='[|ResourceRequest].[|ResourceRequestProjectTeam].[|ProfileLink]'
AND (ISNULL(PageContentID, -1) !=50741 OR  DataType !='nVarChar')
GO
IF NOT EXISTS(SELECT 1 FROM Cognos_ModelNameMapping WHERE SearchPath='[|ResourceRequest].[|ResourceRequestProjectTeam].[|ProfileLink_JS]')
INSERT Cognos_ModelNameMapping 
VALUES('queryItem', '|ResourceRequest','|ProfileLink_JS', '[|ResourceRequest].[|ResourceRequestProjectTeam].[|ProfileLink_JS]', 0, 59619, 0, '', 0, 0, 0, '00000000-0000-0000-0000-000000000000', GETDATE(), NULL, 0, 'nVarChar')
ELSE
UPDATE Cognos_ModelNameMapping SET SearchPath='[|ResourceRequest].[|ResourceRequestProjectTeam].[|ProfileLink_JS]', PageContentId=59619, UpdatedOn=GETDATE(), DataType ='nVarChar' WHERE SearchPath='[|ResourceRequest].[|ResourceRequestProjectTeam].[|ProfileLink_JS]'
AND (ISNULL(PageContentID, -1) !=59619 OR  DataType !='nVarChar')
GO
IF NOT EXISTS(SELECT 1 FROM Cognos_ModelNameMapping WHERE SearchPath='[|ResourceRequest].[|ResourceRequestProjectedResource].[|ProfileLink]')
INSERT Cognos_ModelNameMapping 
VALUES('queryItem', '|ResourceRequest','|ProfileLink', '[|ResourceRequest].[|ResourceRequestProjectedResource].[|ProfileLink]', 0, 50741, 0, '', 0, 0, 0, '00000000-0000-0000-0000-000000000000', GETDATE(), NULL, 0, 'nVarChar')
ELSE
UPDATE Cognos_ModelNameMapping SET SearchPath='[|ResourceRequest].[|ResourceRequestProjectedResource].[|ProfileLink]', PageContentId=50741, UpdatedOn=GETDATE(), DataType ='nVarChar' WHERE SearchPath='[|ResourceRequest].[|ResourceRequestProjectedResource].[|ProfileLink]'
AND (ISNULL(PageContentID, -1) !=50741 OR  DataType !='nVarChar')
GO
IF NOT EXISTS(SELECT 1 FROM Cognos_ModelNameMapping WHERE SearchPath='[|ResourceRequest].[|ResourceRequestProjectedResource].[|ProfileLink_JS]')
INSERT Cognos_ModelNameMapping 
VALUES('queryItem', '|ResourceRequest','|ProfileLink_JS', '[|ResourceRequest].[|ResourceRequestProjectedResource].[|ProfileLink_JS]', 0, 59619, 0, '', 0, 0, 0, '00000000-0000-0000-0000-000000000000', GETDATE(), NULL, 0, 'nVarChar')
ELSE
UPDATE Cognos_ModelNameMapping SET SearchPath='[|ResourceRequest].[|ResourceRequestProjectedResource].[|ProfileLink_JS]', PageContentId=59619, UpdatedOn=GETDATE(), DataType ='nVarChar' WHERE SearchPath='[|ResourceRequest].[|ResourceRequestProjectedResource].[|ProfileLink_JS]'
AND (ISNULL(PageContentID, -1) !=59619 OR  DataType !='nVarChar')
GO
IF NOT EXISTS(SELECT 1 FROM Cognos_ModelNameMapping WHERE SearchPath='[|ResourceRequest].[|ResourceRequestTaskAssignment].[|ProfileLink]')
INSERT Cognos_ModelNameMapping 
VALUES('queryItem', '|ResourceRequest','|ProfileLink', '[|ResourceRequest].[|ResourceRequestTaskAssignment].[|ProfileLink]', 0, 50741, 0, '', 0, 0, 0, '00000000-0000-0000-0000-000000000000', GETDATE(), NULL, 0, 'nVarChar')
ELSE
UPDATE Cognos_ModelNameMapping SET SearchPath='[|ResourceRequest].[|ResourceRequestTaskAssignment].[|ProfileLink]', PageContentId=50741, UpdatedOn=GETDATE(), DataType ='nVarChar' WHERE SearchPath='[|ResourceRequest].[|ResourceRequestTaskAssignment].[|ProfileLink]'
AND (ISNULL(PageContentID, -1) !=50741 OR  DataType !='nVarChar')
GO
IF NOT EXISTS(SELECT 1 FROM Cognos_ModelNameMapping WHERE SearchPath='[|ResourceRequest].[|ResourceRequestTaskAssignment].[|ProfileLink_JS]')
INSERT Cognos_ModelNameMapping 
VALUES('queryItem', '|ResourceRequest','|ProfileLink_JS', '[|ResourceRequest].[|ResourceRequestTaskAssignment].[|ProfileLink_JS]', 0, 59619, 0, '', 0, 0, 0, '00000000-0000-0000-0000-000000000000', GETDATE(), NULL, 0, 'nVarChar')
ELSE
UPDATE Cognos_ModelNameMapping SET SearchPath='[|ResourceRequest].[|ResourceRequestTaskAssignment].[|ProfileLink_JS]', PageContentId=59619, UpdatedOn=GETDATE(), DataType ='nVarChar' WHERE SearchPath='[|ResourceRequest].[|ResourceRequestTaskAssignment].[|ProfileLink_JS]'
AND (ISNULL(PageContentID, -1) !=59619 OR  DataType !='nVarChar')
GO
");
        }
    }
}
