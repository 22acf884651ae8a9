''' <summary>
''' Result codes of the request web service, numbered as the API error catalog (0 success, -1
''' general error, -7 missing or invalid parameter).
''' </summary>
Public Enum CPErrorEnum

    ' Success.
    CP_SUCCESS = 0

    ' Missing or invalid parameter.
    CP_E_MISSING_OR_INVALID_PARAMETERS = -7

    ' Getting the attachment failed.
    CP_E_GET_ATTACHMENT = -1
End Enum
