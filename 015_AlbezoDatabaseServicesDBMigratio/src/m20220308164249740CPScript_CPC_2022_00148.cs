/*
 * Flags the ForecastStart and ForecastFinish column definitions of TaskAssignment as
 * SystemMandatory. Down throws.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPScript")]
    [Migration(20220308164249740)]
    public class m20220308164249740CPScript_CPC_2022_00148 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            // The parentheses keep the OR inside the Entity filter. Without them, ForecastFinish
            // rows of any entity would change.
            Execute.Sql(@"
UPDATE TblColumnDefinition
  SET 
      SystemMandatory = 0x1
WHERE Entity = 'TaskAssignment'
      AND (ColumnName = 'ForecastStart'
      OR ColumnName = 'ForecastFinish');
GO
");
        }
    }
}
