/*
 * Deletes the rows held under one fixed identifier in four tables: ReportDefinition,
 * ReportDefinitionDescription, MultiPurposeResource and MultiPurposeRoles.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// Executes SQL Script as a Migration
    /// </summary>	
    [Tags("CPScript")]
    [Migration(20220810140630845)]
    public class m20220810140630845CPScript_LK1779236764 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            // For that id, only the description row named Create Quick Plan is removed, and other
            // descriptions stay. A delete that matches nothing raises no error, so a rerun leaves
            // the data as it is.
            Execute.Sql(@"
                       Delete from ReportDefinition where ReportIdentifier = '00AAB96C-643A-4452-B8B7-7485420129B1';
                       Delete from ReportDefinitionDescription where ReportIdentifier = '00AAB96C-643A-4452-B8B7-7485420129B1' and name = 'Create Quick Plan';
                       Delete from MultiPurposeResource where id = '00AAB96C-643A-4452-B8B7-7485420129B1';
                       Delete from MultiPurposeRoles where id = '00AAB96C-643A-4452-B8B7-7485420129B1';
");
        }
    }
}
