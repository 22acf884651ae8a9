''' <summary>
''' SQL text and command settings the business classes share. Written for the build: the SQL the
''' files build names Common.WithNoLock (Task) and WITH_NO_LOCK (Dialogs) for the table hint
''' they otherwise write out as " WITH (NOLOCK) ".
''' </summary>
Friend Module Common
    Public Const WithNoLock As String = " WITH (NOLOCK) "
    Public Const WITH_NO_LOCK As String = WithNoLock
End Module

''' <summary>
''' Command timeouts handed to DBAccess; None (0) keeps the provider's timeout or the
''' CommandTimeOut setting.
''' </summary>
Friend Enum DBCommandTimeout
    None = 0
End Enum
