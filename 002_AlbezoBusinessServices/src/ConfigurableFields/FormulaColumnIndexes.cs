/*
 * Named column positions for field formula rows; each constant is read by index, so changing a
 * value shifts which column is read.
 */
namespace Albezo.BusinessServices.ConfigurableFields
{
    internal class FormulaColumnIndexes
    {
        public const int Entity = 0;

        public const int Field = 1;

        public const int FormulaOrder = 2;

        public const int ConditionalType = 3;

        public const int ConditionFormulaId = 4;

        public const int FilterCodeValues = 5;

        public const int AdditionalId = 6;

        public const int FormulaLevelId = 7;

        public const int FormulaLevel = 8;
    }
}
