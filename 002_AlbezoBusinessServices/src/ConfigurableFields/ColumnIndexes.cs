/*
 * Named column positions in the field-structure DataTable rows, which PreloadRow reads and writes
 * by index. Each constant must match the column order of the table returned by the fields
 * repository, and skipped numbers are columns with no name here.
 */
namespace Albezo.BusinessServices.ConfigurableFields
{
    internal class ColumnIndexes
    {
        public const int SectionName = 0;

        public const int SectionId = 1;

        public const int ContentTabSectionId = 2;

        public const int GroupName = 4;

        public const int GroupId = 5;

        public const int GroupHeader = 6;

        public const int GroupHeaderShow = 7;

        public const int GroupHeaderLines = 8;

        public const int DisplayableColumns = 9;

        public const int Field = 10;

        public const int SysMandatory = 11;

        public const int SysReadOnly = 12;

        public const int Mandatory = 13;

        public const int ReadOnly = 14;

        public const int Hidden = 15;

        /// <summary>
        /// Read as a bool. For an existing entity whose field already has a value, PreloadRow then
        /// sets SysReadOnly to true.
        /// </summary>
        public const int LockedAfterEntry = 16;

        public const int Minimum = 17;

        public const int Maximum = 18;

        public const int DuplicateCheck = 19;

        /// <summary>
        /// Stored as a byte and cast to FieldFormat. It picks which of UDFCode, UDFText, UDFNumber
        /// or UDFDate receives the value.
        /// </summary>
        public const int FieldFormat = 21;

        public const int Caption = 22;

        /// <summary>
        /// When true and a code field has several values, each code after the first goes into a
        /// copied row inserted below.
        /// </summary>
        public const int Multiple = 23;

        public const int EntityBased = 24;

        public const int AssociatedEntity = 25;

        public const int LinkUrl = 26;

        public const int DisplayableRows = 27;

        public const int Trigger = 28;

        public const int Target = 29;

        public const int DisplayColumn = 30;

        public const int Calculation = 31;

        public const int SurveyList = 32;

        public const int HasValues = 33;

        public const int UDFCode = 34;

        public const int UDFDescription = 35;

        public const int UDFText = 36;

        public const int UDFNumber = 37;

        public const int UDFDate = 38;

        public const int ConditionalValueImpact = 47;

        public const int ConditionalPropertyImpact = 48;

        public const int ClientImpact = 49;

        public const int HideGroup = 50;

        public const int DisplayMode = 52;

        public const int IsValidValue = 53;

        public const int SharedCodeDetail = 55;
    }
}
