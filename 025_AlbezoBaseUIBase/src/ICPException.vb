''' <summary>
''' An API error holder: error number and message, log level and log file path.
''' </summary>
Public Interface ICPException

    ReadOnly Property mVersion() As String
    Property Number() As Integer
    ReadOnly Property Message() As String
    Property LogLevel() As Byte
    Property LogPath() As String

End Interface
