/*
 * Marks the Locked column of the Task entity as system mandatory by setting its SystemMandatory
 * bit in TblColumnDefinition. Only rows that match both Entity and ColumnName change.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// Executes SQL Script as a Migration
    /// </summary>	
    [Tags("CPScript")]
    [Migration(20221013152436310)]
    public class m20221013152436310CPScript_CPC_2022_00547 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(@"
UPDATE TblColumnDefinition
  SET 
      SystemMandatory = 0x1
WHERE Entity = 'Task'
      AND ColumnName = 'Locked';
");
        }
    }
}
