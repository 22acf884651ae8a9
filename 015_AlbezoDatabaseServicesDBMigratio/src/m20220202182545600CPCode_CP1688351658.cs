/*
 * When applied, runs six embedded SQL scripts in the listed order. Down throws
 * NotImplementedException, so there is no rollback.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
	[Tags("CPCode")]
	[Migration(20220202182545600)]
	public class m20220202182545600CPCode_CP1688351658 : Migration
	{
		#region Override public methods

		public override void Down()
		{
			throw new NotImplementedException();
		}

		/// <summary>
		/// FluentMigrator resolves each name against the embedded resources of the migration
		/// assemblies and runs the scripts one after another.
		/// </summary>
		public override void Up()
		{
			Execute.EmbeddedScript("ExportProjectPlaceExpPubTaskUpdate.sql");
			Execute.EmbeddedScript("ExportProjectPlaceExpPubTaskCreate.sql");
			Execute.EmbeddedScript("ExportProjectPlaceExpPubProjectInitial.sql");
			Execute.EmbeddedScript("ExportProjectPlaceExpPubProjectDelete.sql");
			Execute.EmbeddedScript("ExportProjectPlaceExpPubTaskAssignment.sql");
			Execute.EmbeddedScript("daEngagementProduct_GetPK.sql");
		}

		#endregion
	} //Migration Class
} //Namespace
