''' <summary>
''' The Interface for the Web User
''' </summary>
Public Interface ICPWebUser

    ''' <summary>
    ''' The User ID
    ''' </summary>
    Property UserId() As String

    ''' <summary>
    ''' The User Name
    ''' </summary>
    Property Name() As String

    ''' <summary>
    ''' The Login Type
    ''' </summary>
    Property LoginType() As CPLoginType

    ''' <summary>
    ''' The Login ID
    ''' </summary>
    Property LoginId() As String

    ''' <summary>
    ''' The Login Password
    ''' </summary>
    WriteOnly Property LoginPassword() As String

    ''' <summary>
    ''' The Login Attempts
    ''' </summary>
    ReadOnly Property LoginAttempts() As Byte

    ''' <summary>
    ''' The Login Status
    ''' </summary>
    ReadOnly Property LoginStatus() As Boolean

    ''' <summary>
    ''' The Login Time
    ''' </summary>
    ReadOnly Property LoginTime() As Date

    ''' <summary>
    ''' The Access Token
    ''' </summary>
    Property AccessToken() As String

    ''' <summary>
    ''' The Global Workgroup ID
    ''' </summary>
    Property GlobalWorkgroupId() As String

    ''' <summary>
    ''' The Workgroup ID
    ''' </summary>
    Property WorkgroupId() As String

    ''' <summary>
    ''' The Language Name
    ''' </summary>
    Property Language() As String

    ''' <summary>
    ''' The language code
    ''' </summary>
    Property LanguageCode() As String

    ''' <summary>
    ''' The token expiry offset
    ''' </summary>
    Property TokenExpiry() As Integer

    ''' <summary>
    ''' The token expiry time
    ''' </summary>
    Property TokenExpiryTime() As Date

End Interface
