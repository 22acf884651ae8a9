namespace Albezo.CommonServices.Enumerations
{
    /// <summary>
    /// Enumerations of the common services that callers name through CPEnumerations.
    /// </summary>
    public static class CPEnumerations
    {
        /// <summary>
        /// Which resources a request may be assigned to: handed to AssignmentNameValueList.GetAssignments
        /// as its access type (the @AccessType of dbo.F_isreqavail).
        /// </summary>
        public enum ResourceType
        {
            /// <summary>Resources with the "users to plan" (TTP) feature.</summary>
            UsersToPlan = 1
        }

        /// <summary>
        /// API error codes the request rules report.
        /// </summary>
        public static class APIErrors
        {
            public const int RequestCategoryRequired = -4701;
        }
    }
}
