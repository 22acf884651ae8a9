/*
 * Runs GetTasksByChangedTasks.sql again, the same embedded resource that the 220408173725047
 * migration uses. Down throws NotImplementedException.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
	[Tags("CPCode")]
	[Migration(20220509115946940)]
	public class m20220509115946940CPCode_CPC_2022_00268 : Migration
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
