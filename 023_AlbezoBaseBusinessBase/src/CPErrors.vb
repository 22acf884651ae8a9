''' <summary>
''' Error numbers of the API error catalog, the numbers ApiException.SetError looks up. The groups
''' keep the numbers the API code uses for the same errors: 0 no error, -1 general error, -7 missing
''' or invalid parameter, -8 connection error, -9 invalid XML or SQL, -10 record not found, -11
''' duplicate, -13 invalid id, -14 validation failed, -16 invalid field value, -23 invalid login,
''' -25 no database connection, -89 metadata validation failed.
''' </summary>
Public Enum CPErrors

    ' Success.
    SUCCESS = 0
    NO_ERROR = 0
    CP_CALL_OK = 0

    ' General error.
    CP_FAIL = -1
    UNKNOWN_ERROR = -1
    UNABLE_TO_SAVE_DATA = -1
    CP_E_LockFailed_BY = -1
    CPB_FPB_OFF = -1

    ' Missing or invalid parameter.
    CP_E_InvalidArg = -7
    CP_E_ParamNoValue = -7
    CP_E_ParameterValueInvalid = -7
    eCPInvalidInput = -7
    CP_E_RequiredValue = -7
    REQUIREDPROPERTY = -7

    ' Invalid XML document or node.
    CP_E_XmlLoadError = -9
    CP_E_XmlRootTagMissing = -9
    CP_E_XmlMoreThanOneRootTag = -9
    CP_E_XmlNodeDoesNotExist = -9

    ' Record not found.
    CP_E_RecordNotFound = -10
    CP_E_GetByIDFailed = -10

    ' Invalid id.
    CP_E_InvalidId = -13
    CP_E_InvalidFieldId = -13
    INVALID_PROPERTY = -13
    CONSTRAINT_VIOLATION = -13

    ' Validation failed.
    BUSINESS_VALIDATION_ERROR = -14
    GENERAL_VALIDATION_ERROR = -14
    UDF_VALIDATION = -14
    MILESTONEVALIDN = -14
    OPPRODTVALDTN = -14
    OPPSERVICE_VALIDATION = -14

    ' Invalid value.
    CP_E_InvalidValue = -16
    CP_E_InvalidNumber = -16
    CP_E_BadBoolFormat = -16
    CP_E_DateFromMustSmall = -16

    ' No connection to the database.
    NO_CONNECTION = -25

    ' Metadata validation failed.
    CP_E_MetadataVal = -89

    ' The object asked for does not exist (no caller shows its number).
    eCPObjectDoesNotExist = -3991
End Enum
