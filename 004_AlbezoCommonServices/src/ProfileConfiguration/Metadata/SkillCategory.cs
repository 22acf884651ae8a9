namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
    /// <summary>
    /// Keys and column labels of skill categories and their skills in qualification tables. Each
    /// key property returns its own name; the labels are those of the resource profile's
    /// qualifications table.
    /// </summary>
    public static class SkillCategory
    {
        public static string SkillCategoryName { get { return "SkillCategoryName"; } }

        public static int SkillCategoryPcid { get { return 90309; } }

        public static string SkillName { get { return "SkillName"; } }

        public static int SkillPcid { get { return 63310; } }
    }
}
