''' <summary>
''' Error numbers of the API error catalog, the numbers ApiException.SetError looks up. The groups
''' keep the numbers the API code uses for the same errors: 0 no error, -1 general error, -7 missing
''' or invalid parameter, -8 connection error, -9 invalid XML or SQL, -10 record not found, -11
''' duplicate, -13 invalid id, -14 validation failed, -16 invalid field value, -23 invalid login,
''' -25 no database connection, -89 metadata validation failed.
''' </summary>
Public Enum CPError

    ' No error.
    NO_ERROR = 0
    API_NO_ERROR = 0
    API_NOERR = 0

    ' General error.
    API_UNKNOWN = -1
    INVALID_ERROR_NUMBER = -1
    API_CANNOT_LOCK_ENGAGEMENT = -1
    API_BILLING_RATE_ACCESS_DENIED = -1
    API_CANNOT_RESOLVE_BILLING_CODE = -1
    API_ENGBILLRATE_ERROR_NO_ACTIVE_RATES = -1

    ' Missing or invalid parameter.
    API_MISSING_COMPULSORY_PARAMETER = -7
    API_INVALID_ENTITY = -7
    API_ENGBILLRATE_RATE_COMMENT_REQUIRED = -7
    API_NO_EFF_DATE = -7

    ' Connection error.
    CONNECTION_ERROR = -8

    ' Invalid XML document, XML node or SQL statement.
    API_INVALID_DOCUMENT = -9
    API_XPATH_NODE_NOT_FOUND = -9
    API_INVALID_SQL = -9

    ' Record not found.
    API_NO_DATA_FOUND = -10
    API_NO_DATA_RETURNED = -10
    DD_E_NO_DATA = -10
    DD_E_OBJECT_NOT_FOUND = -10

    ' Duplicate record.
    DD_E_DUPLICATE = -11
    API_DUPLICATE_DATA = -11
    API_DUPLICATE_FOUND = -11
    API_DATE_ALREADY_EXIST = -11

    ' Invalid id.
    API_INVALID_ID = -13
    API_INVALID_ID_EMPTY = -13
    API_INVALID_RESOURCE_ID = -13
    API_BILLING_RATE_ID_IS_INVALID = -13

    ' Validation failed.
    API_VALIDATE_FAILED = -14
    VALID_CHECK = -14

    ' Invalid value of a field.
    API_INVALID_VALUE = -16
    API_INVALID_FIELD = -16
    API_INVALID_BILLING_RATE = -16
    API_INVALID_COST_RATE = -16
    API_INVALID_DISCOUNT_PERCENTAGE = -16
    API_XML_INVALID_SWITCH_SETTING = -16

    ' Login user not valid.
    AUTHENTICATION_ERROR = -23

    ' No connection to the database.
    DD_E_NO_CONNECTION = -25

    ' Metadata validation failed.
    API_METADATA_VALIDATION_FAILED = -89
End Enum
