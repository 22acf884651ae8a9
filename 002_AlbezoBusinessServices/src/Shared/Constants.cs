namespace Albezo.CommonServices.BO
{
    /// <summary>
    /// Constants the entities share: the planning units (H, D, F, as PlanningInDays returns them), the duplicate check
    /// value that warns ("2") and the task assignment metadata keys (as AssignmentEntity reads them), message codes
    /// appended to rule texts, and the page content and metadata keys of the rules loaders.
    /// </summary>
    public static class Constants
    {
        public const string Hour = "H";
        public const string Day = "D";
        public const string FTEFull = "F";
        public const string DuplicateCheckWarn = "2";
        public const string MetaDataTaskAssignmentPerComp = "TaskAssignmentPerComp";
        public const string MetaDataTaskAssignmentRemainHrs = "TaskAssignmentRemainHrs";
        public const string MetaDataTaskAssignmentRemainDays = "TaskAssignmentRemainDays";
        public const string MetaDataTaskAssignmentRemainFTE = "TaskAssignmentRemainFTE";

        public static class MessageCodes
        {
            public const int TASK_LINK_MINIMUM_AMOUNT_EXCEEDED = 700;
            public const int APPLIED_DATE_CANNOT_BE_LESS_OR_EQUAL_TO_LAST_EFFECTIVE_OR_LAST_APP_INVOICED_DATE = 701;
        }

        public static class BusinessRules
        {
            public const string PropertyContext = "PropertyContext";
            public const string FieldLength = "FieldLength";
        }

        public static class SecurityResources
        {
            public static class BillingManager
            {
                public const string InvoicedFixedFees = "InvoicedFixedFeeEntity";
            }
        }
    }
}
