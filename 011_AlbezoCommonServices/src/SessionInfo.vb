' Holds one session's data as plain settable properties, with no logic or validation of its own.
Imports System.Guid
Public Class SessionInfo

    Public Property SessionId As Guid
    ''' <summary>
    ''' Nullable, so a session can carry no expiration value at all.
    ''' </summary>
    Public Property TokenExpiration As DateTime?
    Public Property ResourceId As Guid
    Public Property LoginDate As DateTime
    Public Property ApplicationType As Char
    Public Property LoginType As Char
    Public Property BrowserCode As Char
    Public Property Browser As String
    Public Property Tablet As Boolean

End Class
