Imports System.Data.SqlClient
Imports Xunit

Public Class SessionTests

    Private Const UserId As String = "{10000001-0000-0000-0000-000000000001}"
    Private Const SessionId As String = "{20000002-0000-0000-0000-000000000002}"

    <Fact>
    Public Sub SessionIsLookedUpInTheConfiguredDatabase()
        Dim oSession As New Session
        ' ValidateSession wraps the database failure, and the SqlException is its inner exception.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() oSession.ValidateSession("W", UserId, "U", SessionId))
        Assert.IsType(Of SqlException)(ex.InnerException)

        ' The asynchronous path goes through Dapper on the same connection.
        Assert.ThrowsAsync(Of SqlException)(Function() Session.ValidateSessionAsync("W", New Guid(UserId), "U", New Guid(SessionId))).GetAwaiter().GetResult()
    End Sub

    <Fact>
    Public Sub MissingIdsAreRefusedBeforeTheDatabase()
        Dim oSession As New Session
        ' A session id of only whitespace counts as missing and is refused before any database
        ' call.
        Assert.Throws(Of ArgumentNullException)(Sub() oSession.ValidateSession("W", UserId, "U", " "))
        ' An empty user id is refused the same way.
        Assert.Throws(Of ArgumentNullException)(Sub() oSession.ValidateSession("W", "", "U", SessionId, ""))
        ' So is an empty first argument.
        Assert.Throws(Of ArgumentNullException)(Sub() oSession.ValidateSession("", UserId, "U", SessionId))
        Dim created As String = Nothing
        ' CreateSessionKey wraps its ArgumentNullException in another exception, unlike
        ' ValidateSession, which throws it directly.
        Assert.IsType(Of ArgumentNullException)(Assert.ThrowsAny(Of Exception)(Sub() oSession.CreateSessionKey(Nothing, "W", UserId, "", created)).InnerException)
        ' Guid.Empty as the user id is refused with ArgumentException.
        Assert.ThrowsAsync(Of ArgumentException)(Function() oSession.UpdateSessionAsync("W", Guid.Empty, "U", New Guid(SessionId))).GetAwaiter().GetResult()
    End Sub

End Class
