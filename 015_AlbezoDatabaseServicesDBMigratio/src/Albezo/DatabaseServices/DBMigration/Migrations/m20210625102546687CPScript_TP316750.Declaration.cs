using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigration.Migrations
{
	public partial class m20210625102546687CPScript_TP316750 : Migration
	{
	} //Migration Class
} //Namespace
