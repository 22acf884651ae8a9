namespace Albezo.BusinessServices.Budget
{
    /// <summary>
    /// Entity codes of PlanningInDays.UserUnitType; budgets are "BDG", as the budget services ask for it.
    /// </summary>
    public static class PNDUnitTypeConstans
    {
        public static class UnitType
        {
            public const string BGT = "BDG";
        }
    }
}
