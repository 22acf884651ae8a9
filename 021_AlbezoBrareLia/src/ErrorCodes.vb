''' <summary>
''' Result and error codes some web services set on their reply (WSException) and compare with the
''' API objects' results: 0 is success, and the missing-parameter codes carry the API error
''' catalog's number for "Missing or invalid parameter" (-7).
''' </summary>
Public Enum ERROR_CODES
    CP_S_OK = 0
    CP_E_MISSING_PARAMETER = -7
End Enum

Public Enum CPErrorMessagesEnum
    NO_ERROR = 0
    ' The status a reply starts with until a call sets it: the catalog's general error.
    ERR_NUMBER_DEFAULT = -1
    MISSING_OR_INVALID_PARAMETER = -7
End Enum

Public Enum CPExceptionTypeEnum
    CP_E_MISSINGPARAMETER = -7
End Enum

''' <summary>Log level of the web methods' argument entries: the level of function calls.</summary>
Public Enum CP_LOG_LEVEL As Byte
    CP_LOG_PROCEDURECALLS = 1
End Enum
