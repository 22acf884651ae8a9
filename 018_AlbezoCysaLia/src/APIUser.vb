' Holds the identity, login and token state of one API caller behind the ICPWebUser interface.
' Most properties are plain get/set wrappers over private fields. Login attempts, status and time
' are read-only through the interface, and the password is write-only. Each of these four has a
' Friend backing field, so only code in the same assembly can change those values or read the
' password.
Imports System.Web.Security
Imports Albezo.Base.UIBase
Imports Albezo.BusinessBase.Components
Imports Albezo.BusinessServices
Imports Albezo.CommonServices
Imports Albezo.LegacyInterface

Public Class ApiUser
    Implements ICPWebUser

    ''' <summary>
    ''' The private fields start as Nothing or zero until a caller assigns the matching property.
    ''' </summary>
    Private _UserId As String
    Private _Name As String
    Private _LoginType As CPLoginType
    Private _LoginId As String
    Private _GlobalWorkgroupId As String
    Private _WorkgroupId As String
    Private _AccessToken As String
    Private _TokenExpiry As Integer
    Private _TokenExpiryTime As Date
    ''' <summary>
    ''' Both language fields start with fixed defaults instead of Nothing, so a read before any
    ''' assignment returns these values.
    ''' </summary>
    Private _Language As String = "E"
    Private _LanguageCode As String = "USA"

    Public Property AccessToken As String Implements ICPWebUser.AccessToken
        Get
            Return _AccessToken
        End Get
        Set(ByVal Value As String)
            _AccessToken = Value
        End Set
    End Property

    Public Property GlobalWorkgroupId As String Implements ICPWebUser.GlobalWorkgroupId
        Get
            Return _GlobalWorkgroupId
        End Get
        Set(ByVal Value As String)
            _GlobalWorkgroupId = Value
        End Set
    End Property

    ''' <summary>
    ''' The interface exposes no setter, so the attempt count changes only through this Friend
    ''' field. As a Byte it holds 0 to 255.
    ''' </summary>
    Friend _LoginAttempts As Byte
    Public ReadOnly Property LoginAttempts As Byte Implements ICPWebUser.LoginAttempts
        Get
            Return _LoginAttempts
        End Get
    End Property

    Public Property LoginId As String Implements ICPWebUser.LoginId
        Get
            Return _LoginId
        End Get
        Set(ByVal Value As String)
            _LoginId = Value
        End Set
    End Property

    ''' <summary>
    ''' With no getter, code inside the assembly can read the stored password only through this
    ''' Friend field.
    ''' </summary>
    Friend _LoginPassword As String
    Public WriteOnly Property LoginPassword As String Implements ICPWebUser.LoginPassword
        Set(ByVal Value As String)
            _LoginPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' Stays False until assembly code sets this Friend field, since the interface offers only a
    ''' getter.
    ''' </summary>
    Friend _LoginStatus As Boolean
    Public ReadOnly Property LoginStatus As Boolean Implements ICPWebUser.LoginStatus
        Get
            Return _LoginStatus
        End Get
    End Property

    ''' <summary>
    ''' Stays at the default Date value until assembly code writes this Friend field.
    ''' </summary>
    Friend _LoginTime As Date
    Public ReadOnly Property LoginTime As Date Implements ICPWebUser.LoginTime
        Get
            Return _LoginTime
        End Get
    End Property

    Public Property LoginType As CPLoginType Implements ICPWebUser.LoginType
        Get
            Return _LoginType
        End Get
        Set(ByVal Value As CPLoginType)
            _LoginType = Value
        End Set
    End Property

    Public Property Name As String Implements ICPWebUser.Name
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored apart from TokenExpiryTime, and nothing here derives one from the other. A caller
    ''' that changes one must set the other to keep them consistent.
    ''' </summary>
    Public Property TokenExpiry As Integer Implements ICPWebUser.TokenExpiry
        Get
            Return _TokenExpiry
        End Get
        Set(ByVal Value As Integer)
            _TokenExpiry = Value
        End Set
    End Property

    Public Property TokenExpiryTime As Date Implements ICPWebUser.TokenExpiryTime
        Get
            Return _TokenExpiryTime
        End Get
        Set(ByVal Value As Date)
            _TokenExpiryTime = Value
        End Set
    End Property

    Public Property UserId As String Implements ICPWebUser.UserId
        Get
            Return _UserId
        End Get
        Set(ByVal Value As String)
            _UserId = Value
        End Set
    End Property

    Public Property WorkgroupId As String Implements ICPWebUser.WorkgroupId
        Get
            Return _WorkgroupId
        End Get
        Set(ByVal Value As String)
            _WorkgroupId = Value
        End Set
    End Property

    Public Property Language As String Implements ICPWebUser.Language
        Get
            Return _Language
        End Get
        Set(value As String)
            _Language = value
        End Set
    End Property

    Public Property LanguageCode As String Implements ICPWebUser.LanguageCode
        Get
            Return _LanguageCode
        End Get
        Set(value As String)
            _LanguageCode = value
        End Set
    End Property

End Class
