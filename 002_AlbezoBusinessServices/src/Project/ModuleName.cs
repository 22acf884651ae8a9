namespace Albezo.BusinessServices.Project
{
    /// <summary>
    /// Metadata entities of the project rules, named after their entity classes as the other loaders name them.
    /// </summary>
    public static class ModuleName
    {
        public const string ProjectSplitBill = "ProjectSplitBillOverrideEntity";
    }
}
