''' <summary>
''' Error numbers the web services set. Each is a number of the API error catalog: -1 general error,
''' -7 missing or invalid parameter, -10 record not found.
''' </summary>
Public Enum ErrorNumber

    ' Missing or invalid parameter.
    Missing_Invalid_Parameter = -7

    ' No data returned: record not found.
    Return_Datanull = -10

    ' Unexpected error.
    Unknown_Exception = -1
End Enum

''' <summary>
''' Error numbers of the API objects' own argument checks.
''' </summary>
Public Enum APIExceptionCode
    APIError_InvalidParameters = -3992
End Enum
