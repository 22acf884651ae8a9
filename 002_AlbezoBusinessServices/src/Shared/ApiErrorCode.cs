namespace Albezo.BusinessServices
{
    /// <summary>
    /// API error codes the work location and code checks and the rules report (CPBusinessRule.ApiErrorCode).
    /// </summary>
    public enum ApiErrorCode
    {
        InvalidId = -4003,
        ValueError = -4004,
        AttributeInvalidInRequest = -4005,
        MissingWorkCode = -4009,
        MissingWorkCodeGroup = -4011,
        MissingWorkLocation = -4012,
        MissingWorkLocationGroup = -4013,
        ManageWorkCodePermissionDenied = -4014,
        ManageWorkCodeGroupPermissionDenied = -4015,
        ManageWorkLocationPermissionDenied = -4016,
        ManageWorkLocationGroupPermissionDenied = -4017
    }
}
