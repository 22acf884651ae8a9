/*
 * Runs the single embedded script ~PPW_ValidateDeletion.sql, whose tilde is part of the resource
 * name. Down throws NotImplementedException.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
	[Tags("CPCode")]
	[Migration(20220608142036077)]
	public class m20220608142036077CPCode_CPE_2022_00170 : Migration
	{
		#region Override public methods

		public override void Down()
		{
			throw new NotImplementedException();
		}

		public override void Up()
		{
			Execute.EmbeddedScript("~PPW_ValidateDeletion.sql");
		}

		#endregion
	} //Migration Class
} //Namespace
