/*
 * Changes the sort clause of three export file groups to add a second sort key: WBSOrder for two
 * groups and TaskUpdatedOn for one. It also adds a TaskAssignment entry to EmailCriteriaTable when
 * none exists.
 */
using FluentMigrator;
namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPScript")]
    [Migration(20220211224309280)]
    public class m20220211224309280CPScript_UpdatePPSelectionFormulas : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            // The IF NOT EXISTS guard stops a rerun from adding a second TaskAssignment row, and
            // the updates set fixed values, so running the batch twice gives the same result.
            Execute.Sql(@"
--Projectplace Initial Project and Task Create
UPDATE IEFileGroups
  SET 
      SelectionFormula = 'ORDER BY ProjectName, WBSOrder'      
WHERE IEFileGroupId IN ('22A3498E-E5A8-40B0-98E6-5B59BF37F7EC','BE37DC34-E16A-4198-8A3A-0BAD14F8616E');

 
--Projectplace Task Delete
UPDATE IEFileGroups 
    SET 
        SelectionFormula = 'ORDER BY ProjectName, TaskUpdatedOn' 
WHERE IEFileGroupId = '10910848-033D-448C-8557-11F3417564BD'

IF NOT EXISTS (SELECT TOP 1 1 FROM EmailCriteriaTable WHERE Entity = 'TaskAssignment')
BEGIN
    INSERT INTO EmailCriteriaTable (Entity, TableName, CreatedOn, CreatedBy, Abbreviation)
    VALUES ('TaskAssignment', 'TaskAssignment', GETDATE(), 'B4059754-D32C-11D2-9AE7-006008A4D883', 'TSA')
END
");
        }
    }
}
