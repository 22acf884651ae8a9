/*
 * Upserts seven query-item rows in Cognos_ModelNameMapping, three under [|Projects].[|Project] and
 * four under [|Tasks].[|Task], each keyed by its SearchPath. A missing row is inserted. An
 * existing row is updated only when its PageContentId or DataType differs, so running the script a
 * second time changes nothing.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// This version number places the migration after the earlier ones in the sequence; the
    /// CPScript tag groups it with the other script migrations.
    /// </summary>
    [Migration(20220116114333097, TransactionBehavior.Default), Tags("CPScript")]
    public class m20220116114333097CPScript_LK1659977042 : Migration
    {
        /// <summary>
        /// No rollback: migrating down past this version throws.
        /// </summary>
        public override void Down()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// The whole upsert runs as one Execute.Sql call, and its GO lines split it into seven
        /// batches, one per mapping.
        /// </summary>
        public override void Up()
        {
            // Every block follows one pattern. The INSERT uses positional VALUES for sixteen
            // columns, so it relies on the table's column order. The UPDATE guard wraps
            // PageContentID in ISNULL(…, -1) so that a NULL id counts as different. For
            // SyncProjectPlace, a row with NULL becomes 77187, and a row already at 77187 with
            // 'int16' is skipped. PPWorkspaceId targets 0, so a NULL there also becomes 0.
            // DataType has no such wrapper, so a row with NULL DataType and a matching id is left
            // unchanged.
            Execute.Sql(@"
IF NOT EXISTS(SELECT 1 FROM Cognos_ModelNameMapping WHERE SearchPath='[|Projects].[|Project].[|SyncProjectPlace]')
INSERT Cognos_ModelNameMapping 
VALUES('queryItem', '|Projects','|SyncProjectPlace', '[|Projects].[|Project].[|SyncProjectPlace]', 0, 77187, 0, '', 0, 0, 0, '00000000-0000-0000-0000-000000000000', GETDATE(), NULL, 0, 'int16')
ELSE
UPDATE Cognos_ModelNameMapping SET SearchPath='[|Projects].[|Project].[|SyncProjectPlace]', PageContentId=77187, UpdatedOn=GETDATE(), DataType ='int16' WHERE SearchPath='[|Projects].[|Project].[|SyncProjectPlace]'
AND (ISNULL(PageContentID, -1) !=77187 OR  DataType !='int16')
GO
IF NOT EXISTS(SELECT 1 FROM Cognos_ModelNameMapping WHERE SearchPath='[|Projects].[|Project].[|PPWorkspaceId]')
INSERT Cognos_ModelNameMapping 
VALUES('queryItem', '|Projects','|PPWorkspaceId', '[|Projects].[|Project].[|PPWorkspaceId]', 0, 0, 0, '', 0, 0, 0, '00000000-0000-0000-0000-000000000000', GETDATE(), NULL, 0, 'characterLength16')
ELSE
UPDATE Cognos_ModelNameMapping SET SearchPath='[|Projects].[|Project].[|PPWorkspaceId]', PageContentId=0, UpdatedOn=GETDATE(), DataType ='characterLength16' WHERE SearchPath='[|Projects].[|Project].[|PPWorkspaceId]'
AND (ISNULL(PageContentID, -1) !=0 OR  DataType !='characterLength16')
GO
IF NOT EXISTS(SELECT 1 FROM Cognos_ModelNameMapping WHERE SearchPath='[|Projects].[|Project].[|PPWorkspaceLink]')
INSERT Cognos_ModelNameMapping 
VALUES('queryItem', '|Projects','|PPWorkspaceLink', '[|Projects].[|Project].[|PPWorkspaceLink]', 0, 77212, 0, '', 0, 0, 0, '00000000-0000-0000-0000-000000000000', GETDATE(), NULL, 0, 'characterLength16')
ELSE
UPDATE Cognos_ModelNameMapping SET SearchPath='[|Projects].[|Project].[|PPWorkspaceLink]', PageContentId=77212, UpdatedOn=GETDATE(), DataType ='characterLength16' WHERE SearchPath='[|Projects].[|Project].[|PPWorkspaceLink]'
AND (ISNULL(PageContentID, -1) !=77212 OR  DataType !='characterLength16')
GO
IF NOT EXISTS(SELECT 1 FROM Cognos_ModelNameMapping WHERE SearchPath='[|Tasks].[|Task].[|IsPPActivityComplete]')
INSERT Cognos_ModelNameMapping 
VALUES('queryItem', '|Tasks','|IsPPActivityComplete', '[|Tasks].[|Task].[|IsPPActivityComplete]', 0, 77215, 0, '', 0, 0, 0, '00000000-0000-0000-0000-000000000000', GETDATE(), NULL, 0, 'int16')
ELSE
UPDATE Cognos_ModelNameMapping SET SearchPath='[|Tasks].[|Task].[|IsPPActivityComplete]', PageContentId=77215, UpdatedOn=GETDATE(), DataType ='int16' WHERE SearchPath='[|Tasks].[|Task].[|IsPPActivityComplete]'
AND (ISNULL(PageContentID, -1) !=77215 OR  DataType !='int16')
GO
IF NOT EXISTS(SELECT 1 FROM Cognos_ModelNameMapping WHERE SearchPath='[|Tasks].[|Task].[|PPActivityId]')
INSERT Cognos_ModelNameMapping 
VALUES('queryItem', '|Tasks','|PPActivityId', '[|Tasks].[|Task].[|PPActivityId]', 0, 77213, 0, '', 0, 0, 0, '00000000-0000-0000-0000-000000000000', GETDATE(), NULL, 0, 'characterLength16')
ELSE
UPDATE Cognos_ModelNameMapping SET SearchPath='[|Tasks].[|Task].[|PPActivityId]', PageContentId=77213, UpdatedOn=GETDATE(), DataType ='characterLength16' WHERE SearchPath='[|Tasks].[|Task].[|PPActivityId]'
AND (ISNULL(PageContentID, -1) !=77213 OR  DataType !='characterLength16')
GO
IF NOT EXISTS(SELECT 1 FROM Cognos_ModelNameMapping WHERE SearchPath='[|Tasks].[|Task].[|PPActivityLink]')
INSERT Cognos_ModelNameMapping 
VALUES('queryItem', '|Tasks','|PPActivityLink', '[|Tasks].[|Task].[|PPActivityLink]', 0, 77214, 0, '', 0, 0, 0, '00000000-0000-0000-0000-000000000000', GETDATE(), NULL, 0, 'characterLength16')
ELSE
UPDATE Cognos_ModelNameMapping SET SearchPath='[|Tasks].[|Task].[|PPActivityLink]', PageContentId=77214, UpdatedOn=GETDATE(), DataType ='characterLength16' WHERE SearchPath='[|Tasks].[|Task].[|PPActivityLink]'
AND (ISNULL(PageContentID, -1) !=77214 OR  DataType !='characterLength16')
GO
IF NOT EXISTS(SELECT 1 FROM Cognos_ModelNameMapping WHERE SearchPath='[|Tasks].[|Task].[|PPActivityCompletionDate]')
INSERT Cognos_ModelNameMapping 
VALUES('queryItem', '|Tasks','|PPActivityCompletionDate', '[|Tasks].[|Task].[|PPActivityCompletionDate]', 0, 77216, 0, '', 0, 0, 0, '00000000-0000-0000-0000-000000000000', GETDATE(), NULL, 0, 'dateTime')
ELSE
UPDATE Cognos_ModelNameMapping SET SearchPath='[|Tasks].[|Task].[|PPActivityCompletionDate]', PageContentId=77216, UpdatedOn=GETDATE(), DataType ='dateTime' WHERE SearchPath='[|Tasks].[|Task].[|PPActivityCompletionDate]'
AND (ISNULL(PageContentID, -1) !=77216 OR  DataType !='dateTime')
GO
");
        }
    }
}
