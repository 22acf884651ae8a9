/*
 * Provides one shared T-SQL composite format string that updates or inserts a PageContent row
 * matched on Language and PageContentId.
 */
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    public static class MigrationHelper
    {
        /// <summary>
        /// Slots {4} and {5} sit unquoted, so the filler passes literal SQL or NULL; rows whose
        /// Upgraded flag is set are left unchanged, and Code {2} is written only on insert.
        /// </summary>
        public static readonly string PageContentTemplate = @"
IF EXISTS(SELECT PageContentId FROM PageContent WITH (NOLOCK) WHERE Language='{0}' AND PageContentId={1}) 
	UPDATE PageContent
	SET	ContentShort={4},
		ContentITD={5},
		ContentLong=N'{6}',
		UpdatedOn=GETDATE(),
		Classification={3} 
	WHERE Upgraded=0x0 AND PageContentId={1} AND Language='{0}'
ELSE
  INSERT INTO PageContent (Language, PageContentId, Code, Classification, ContentShort, ContentITD, ContentLong, Upgraded, CreatedOn) 
  VALUES ('{0}',{1},'{2}',{3},{4},{5},N'{6}',0,GETDATE())
";
    }
}
