namespace Albezo.BusinessServices.Timesheet
{
    /// <summary>
    /// Page content ids of the time access messages, as the request time rules show them for the same access check
    /// results (56833 no time feature, 56834 another resource's entry, 56835 no entry) and for time that can no longer
    /// be edited (56838).
    /// </summary>
    public static class CommonPageContentIds
    {
        public const string UNAVAILABLE_REJECTED = "56833";
        public const string UNAVAILABLE_APPROVED = "56834";
        public const string SELECT_ANOTHER_TIME = "56835";
        public const string INEDITABLE_TIME = "56838";
    }
}
