/*
 * Removes configuration rows tied to one entity abbreviation and two feature codes in a single raw
 * SQL batch, run by FluentMigrator under the CPScript tag. The batch deletes referencing rows
 * before the rows they point to: dashboard links before the Dashboard row, title descriptions
 * before title definitions, and feature links before Feature rows. Down throws, so migrating down
 * cannot restore these rows.
 */
namespace Albezo.DatabaseServices.DBMigrations.Migrations
{
    using System;
    using FluentMigrator;

    [Tags("CPScript")]
    [Migration(20211130143624750)]
    public class m20211130143624750CPScript_CP1655919483 : FluentMigrator.Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // The \r\n escapes are only line breaks in the SQL text. There are no GO separators,
            // so the text runs as one batch and @Features stays in scope throughout. Matching
            // TitleDefinition rows are flagged unused = 1 rather than deleted. The later
            // FeatureBrowserSupport delete lists six other codes and removes only their browser
            // rows, not their Feature rows. Where the rows are already gone, each delete simply
            // affects zero rows.
            Execute.Sql("\r\n\r\ndelete\r\nfrom\r\n       TableAbbrev\r\nwhere\r\n       Abbreviation = 'ACT'\r\ndelete\r\nfrom\r\n       ConfigurableFieldCategory\r\nwhere\r\n       code in ('Activity'\r\n              ,'ActivityLookup')\r\ndelete\r\nfrom\r\n       PortalDefaultLayout\r\nwhere\r\n       DashboardId = 'E11E9C21-AD22-4DD9-9BE9-31028A0D217A'\r\ndelete\r\nfrom\r\n       DashboardAccessFeatures\r\nwhere\r\n       DashboardId = 'E11E9C21-AD22-4DD9-9BE9-31028A0D217A'\r\ndelete\r\nfrom\r\n       DashboardAccessRoles\r\nwhere\r\n       DashboardId = 'E11E9C21-AD22-4DD9-9BE9-31028A0D217A'\r\ndelete\r\nfrom\r\n       DashboardAccessWorkgroup\r\nwhere\r\n       DashboardId = 'E11E9C21-AD22-4DD9-9BE9-31028A0D217A'\r\ndelete\r\nfrom\r\n       ResourceDashboard\r\nwhere\r\n       DashboardId = 'E11E9C21-AD22-4DD9-9BE9-31028A0D217A'\r\ndelete\r\nfrom\r\n       Dashboard\r\nwhere\r\n       DashboardId = 'E11E9C21-AD22-4DD9-9BE9-31028A0D217A'\r\ndelete\r\nfrom\r\n       TitleDefinitionDescription\r\nwhere\r\n       TitleDefinitionType in ('Activity'\r\n                             ,'ActivityCode'\r\n                             ,'ActivityText')\r\ndelete\r\nfrom\r\n       TitleDefinition\r\nwhere\r\n       TitleDefinitionType in ('Activity'\r\n                             ,'ActivityCode'\r\n                             ,'ActivityText')\r\nupdate\r\n       TitleDefinition\r\nset    unused = 1\r\nwhere\r\n       AssociatedEntity = 'ACT'\r\n\r\nDECLARE @Features TABLE(Code VARCHAR(3));\r\n\r\nINSERT INTO @Features\r\nVALUES('ACM'), ('N02');\r\n\r\nDELETE FROM RoleFeature\r\nWHERE FeatureCode IN\r\n(\r\n    SELECT Code\r\n    FROM @Features\r\n);\r\n\r\nDELETE FROM ResourceFeature\r\nWHERE FeatureCode IN\r\n(\r\n    SELECT Code\r\n    FROM @Features\r\n);\r\n\r\nDELETE FROM FeatureDescription\r\nWHERE FeatureCode IN\r\n(\r\n    SELECT Code\r\n    FROM @Features\r\n);\r\n\r\nDELETE FROM CategoryFeature\r\nWHERE FeatureCode IN\r\n(\r\n    SELECT Code\r\n    FROM @Features\r\n);\r\n\r\nDELETE FROM FeatureBrowserSupport \r\nWHERE FeatureCode IN\r\n(\r\n    SELECT Code\r\n    FROM @Features\r\n);\r\n\r\nDELETE FROM DashboardAccessFeatures\r\nWHERE FeatureCode IN\r\n(\r\n    SELECT Code\r\n    FROM @Features\r\n);\r\n\r\nDELETE FROM Feature\r\nWHERE Code IN\r\n(\r\n    SELECT Code\r\n    FROM @Features\r\n);\r\n\r\nDELETE FROM FeatureBrowserSupport \r\nWHERE FeatureCode IN\r\n(\r\n'ARF',\r\n'CCT',\r\n'MRS',\r\n'ORS',\r\n'RPD',\r\n'RPS'\r\n);\r\n\r\nDELETE FROM SurveyManualTags\r\nWHERE Type = 'Activity';\r\n\r\nDELETE FROM SurveySANTrigger\r\nWHERE SourceDataType = 'ACT';\r\n\r\n");
        }
    }
}
