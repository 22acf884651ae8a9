''' <summary>
''' Result codes of the request API, numbered as the API error catalog (0 no error, -7 missing data,
''' -13 invalid id, -16 invalid value, -25 no database connection).
''' </summary>
Public Enum CPAPIError

    ' No error.
    NoError = 0

    ' Missing request data or required data.
    NoData = -7
    MissingRequiredData = -7

    ' Invalid request id.
    InvalidRequestId = -13

    ' A property could not be set from the input.
    ErrSetProperty = -16

    ' No connection to the database.
    NoDbConnection = -25
End Enum
