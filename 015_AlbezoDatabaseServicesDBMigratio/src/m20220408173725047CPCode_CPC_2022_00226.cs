/*
 * Runs the embedded GetTasksByChangedTasks.sql. Migration 20220509115946940 runs the same resource
 * name, so both execute whatever text is embedded.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
	[Tags("CPCode")]
	[Migration(220408173725047)]
	public class m20220408173725047CPCode_CPC_2022_00226 : Migration
	{
		#region Override public methods

		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("GetTasksByChangedTasks.sql");
		}

		#endregion
	} //Migration Class
} //Namespace
