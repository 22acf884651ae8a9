using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPScript")]
    public partial class m20211213213526317CPScript_Fix_Pagecontent_Upgraded : Migration
    {
        
    }
}
