/*
 * Runs Tr_PND_TaskAssignment.sql and then CSLA_Task_SaveTasks.sql from embedded resources. Down
 * throws, so this migration has no rollback.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
	[Tags("CPCode")]
	[Migration(20220225182850780)]
	public class m20220225182850780CPCode_CPC_2022_00104 : Migration
	{
		#region Override public methods

		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("Tr_PND_TaskAssignment.sql");
			Execute.EmbeddedScript("CSLA_Task_SaveTasks.sql");
		}

		#endregion
	} //Migration Class
} //Namespace
