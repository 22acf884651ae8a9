/*
 * Moves the navigation item keyed MINVOICES onto the 'Invoices' route, stamping the change with
 * one shared @Now and the @Admin id, and adds view-mode tab and help rows for the Invoice entity.
 */
using FluentMigrator;
namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPScript")]
    [Migration(20220217100139417)]
    public class m20220217100139417CPScript_CP1694040801 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            // Unlike the UPDATE, the two INSERTs have no existence check, so each run adds another
            // tab row and help row unless a constraint on those tables rejects them.
            Execute.Sql(@"
DECLARE @Now DATETIME = GETDATE();
DECLARE @Admin UNIQUEIDENTIFIER = 'b4059754-d32c-11d2-9ae7-006008a4d883';

UPDATE SectionItem
    SET 
        CloseNavDrawer = 0x1,
        RenderTarget = 1,
        Route = 'Invoices',
        URL = NULL,
        UpdatedOn = @Now,
        UpdatedBy = @Admin
WHERE SectionItemKey = 'MINVOICES';

INSERT INTO ConfigContextTabs (
    Entity,
    Tab,
    Mode,
    TabPosition)
SELECT 
    'Invoice',
    '',
    'V',
    0;

INSERT INTO ConfigContextHelp (
    Entity,
    Tab,
    Mode,
    Type,
    LinkInfo,
    PageContentId,
    ITDLinkInfo,
    Title)
SELECT
    'Invoice',
    '',
    'V',
    'Help',
    N'2103',
    62003,
    NULL,
    NULL;
");
        }
    }
}
