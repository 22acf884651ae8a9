/*
 * Runs the single embedded script ~PPW_LoadAssignments.sql, tilde included in the resource name.
 * Down throws NotImplementedException.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
	[Tags("CPCode")]
	[Migration(20220315154424047)]
	public class m20220315154424047CPCode_CPC_2022_00181 : Migration
	{
		#region Override public methods

		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("~PPW_LoadAssignments.sql");
		}

		#endregion
	} //Migration Class
} //Namespace
