namespace Albezo.BusinessServices.Timesheet
{
    /// <summary>
    /// API error codes of the time entry rules. The numbers of the access check are those TimesheetCommand.AccessCheckTime
    /// returns (-10 no entry, -18 another resource's entry, -545 no task time feature); the other codes have numbers of
    /// their own (the work code and location ones those of ApiErrorCode).
    /// </summary>
    public enum APIErrorCode
    {
        NotFound = -10,
        PermissionDenied = -18,
        TimeEntryLacksTimeFeature = -545,
        ValidationError = -4001,
        NoContent = -4002,
        EmptyDescription = -4006,
        MissingResource = -4007,
        MissingTask = -4008,
        MissingWorkCode = -4009,
        MissingWorkCodeCategory = -4010,
        MissingWorkLocation = -4012,
        MissingWorkLocationGroup = -4013,
        TimeEntryNoValueToSave = -4018,
        TimeEntryDeniedModified = -4019,
        TimeEntryMaxHoursinDayExceeded = -4020,
        TimeEntryTaskProjectLockedOrClosed = -4021,
        TimeEntryNoAdjustTimeFeature = -4022,
        TimeEntryNotValidCodes = -4023,
        TimeEntryBeforePayrollLag = -4024,
        TimeEntryNotWithinCutOffDates = -4025,
        TimeEntryExceedsPlanDatesOrHours = -4026,
        TimeCommentsFedAudit = -4027,
        TimeCode1EmptyCheckDetails = -4028,
        TimeCode2EmptyCheckDetails = -4029,
        TimeCode3EmptyCheckDetails = -4030
    }
}
