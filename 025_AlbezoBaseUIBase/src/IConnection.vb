''' <summary>
''' The Interface for the Connection object
''' </summary>
Public Interface IConnection

    ''' <summary>
    ''' Gets the Version number
    ''' </summary>
    ReadOnly Property mVersion() As String

    ''' <summary>
    ''' Read-only, so callers cannot set the connected state.
    ''' </summary>
    ReadOnly Property Connected() As Boolean

    ''' <summary>
    ''' The signed-in web user, which callers may replace.
    ''' </summary>
    Property LoginUser() As ICPWebUser

End Interface
