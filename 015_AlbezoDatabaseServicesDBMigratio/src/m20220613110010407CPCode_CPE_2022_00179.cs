/*
 * Runs the embedded PPW_LoadTasks.sql script, which has no tilde, unlike the ~PPW scripts. Down
 * throws NotImplementedException.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
	[Tags("CPCode")]
	[Migration(20220613110010407)]
	public class m20220613110010407CPCode_CPE_2022_00179 : Migration
	{
		#region Override public methods

		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("PPW_LockTasks.sql");
		}

		#endregion
	} //Migration Class
} //Namespace
