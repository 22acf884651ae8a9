' Declares the connection and login contract: several Login overloads that return an ApiUser,
' connection validation, connection strings, logging settings, the current user and the last
' ApiException.
Imports Microsoft.VisualBasic
Imports System.EnterpriseServices

<System.Runtime.InteropServices.GuidAttribute("57FA08CD-9C4D-48FD-B540-6D97A8524422")> _
Public Interface IAPIConnection


	ReadOnly Property mVersion() As String

	ReadOnly Property Connected() As Boolean
	ReadOnly Property ApiVersion() As String

	Property LoginId() As String
	''' <summary>
	''' Write-only, so callers can set the password but the interface offers no way to read it back.
	''' </summary>
	WriteOnly Property LoginPassword() As String

	ReadOnly Property AlbezoUserId() As String

	Property LogLevel() As Byte
	Property LogPath() As String

	Function Login() As ApiUser
	Function Login(ByVal cpLoginId As String, ByVal cpLoginPassword As String) As ApiUser
	Function Login(ByVal cpLoginId As String, ByVal cpLoginPassword As String, ByVal usingSharedSecret As Boolean) As ApiUser
	''' <summary>
	''' This overload also takes the database server, database name and database credentials
	''' alongside the login pair.
	''' </summary>
	Function Login(ByVal dbServerName As String, ByVal dbName As String, ByVal dbUserName As String, ByVal dbUserPassword As String, ByVal cpLoginId As String, ByVal cpLoginPassword As String) As ApiUser
	Function ValidateConnection() As Integer
	Function ValidateLoginUser(Optional ByVal loginId As String = "") As ApiUser

	Property LoginUser() As ApiUser
	ReadOnly Property CPException() As ApiException

	Property ConnectionString() As String
	ReadOnly Property ADOConnectionString() As String
	Property MaxSearchResult() As Short

End Interface
