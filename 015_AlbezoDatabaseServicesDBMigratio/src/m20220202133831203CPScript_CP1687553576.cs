/*
 * Up renames every UDFUISection row whose InternalSectRef is 'PRJPBUI' and sets its PageContentId.
 * Down throws NotImplementedException.
 */
using FluentMigrator;
using System;

namespace Albezo.DatabaseServices.DBMigrations
{
    [Tags("CPScript")]
    [Migration(20220202133831203)]
    public class m20220202133831203CPScript_CP1687553576 : Migration
    {
        public override void Down()
        {
            throw new NotImplementedException();
        }

        public override void Up()
        {
            Execute.Sql(@"
UPDATE UDFUISection
  SET 
      UISectionName = 'Finance', 
      PageContentId = '66402'
WHERE InternalSectRef = 'PRJPBUI';
");
        }
    }
}
