/*
 * Adds two BRA labels for the contract or initiative action-menu archival notices: P66160 for a
 * pending archive approval and P66161 for a cancelled archive. Each passes a contract wording and
 * an initiative wording to MigrationHelper.PageContentTemplate. Their versions, ...235 and ...250,
 * fall among the notification labels of the language pack file, so the runner interleaves them.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations.PageContent
{
    /// <summary>
    /// Contract/Initiative archival notification messages:
    /// P66160 archiving approval is pending, P66161 archiving was cancelled.
    /// </summary>
    #region CA_ARCHIVE_WORKFLOW_IS_PENDING, CA_ARCHIVE_WORKFLOW_WAS_REJECTED 
    [Tags("CPScript"), MigrationAttribute(20210526175000235)]
    public class mPCID_P66160 : Migration
    {

        /// <summary>
        /// With an empty Down, a rollback of either label leaves its row in place.
        /// </summary>
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66160", "BRA", "14", "N'A aprovação deste contrato para arquivamento está pendente.'", "N'A aprovação desta iniciativa para arquivamento está pendente.'", "Contract/Initiative profile action menu notification message . ÿxÿ = Contract (PSA)/Initiative (ITD)"));
        }

    }
    [Tags("CPScript"), MigrationAttribute(20210526175000250)]
    public class mPCID_P66161 : Migration
    {
        public override void Down()
        {
        }

        public override void Up()
        {
            Execute.Sql(string.Format(MigrationHelper.PageContentTemplate, "P", "66161", "BRA", "14", "N'O arquivamento deste contrato foi cancelado.'", "N'O arquivamento desta iniciativa foi cancelado.'", "Contract/Initiative profile action menu notification message . ÿxÿ = Contract (PSA)/Initiative (ITD)"));
        }
    }
    #endregion
}
