' Wraps an ApiException created for the web application type and exposes its log level, log path,
' error number, message, source, error flag and collected warnings through ICPException. The
' Friend helpers forward error capture, log collection, log writing and XML serialization to the
' same wrapped instance. Every constructor runs initial before anything else, so the wrapped
' instance exists before any member reads it.
Imports Microsoft.VisualBasic
Imports System
Imports Albezo.CysaLia
Imports Albezo.Base.UIBase
Public Class WSException
    Implements ICPException

    ''' <summary>
    ''' Every property and Friend helper delegates to this instance, so it must be set by initial or
    ''' CopyAPIException before any other member is used.
    ''' </summary>
    Dim _apiException As ApiException
    Private Const _mVersion As String = "3.0.0"

    Public Property LogLevel As Byte Implements ICPException.LogLevel
        Get
            Return _apiException.LogLevel
        End Get
        Set(value As Byte)
            _apiException.LogLevel = value
        End Set
    End Property

    Public Property LogPath As String Implements ICPException.LogPath
        Get
            Return _apiException.LogPath
        End Get
        Set(value As String)
            _apiException.LogPath = value
        End Set
    End Property

    ''' <summary>
    ''' Comes from the class constant, not from the wrapped exception, so it stays the same even
    ''' after CopyAPIException swaps the instance.
    ''' </summary>
    Public ReadOnly Property mVersion As String Implements ICPException.mVersion
        Get
            Return _mVersion
        End Get
    End Property

    Public Property Number As Integer Implements ICPException.Number
        Get
            Return _apiException.Number
        End Get
        Set(ByVal Value As Integer)
            _apiException.Number = Value
        End Set
    End Property

    Public Property Message() As String Implements ICPException.Message
        Set(ByVal Value As String)

        End Set
        Get
            Return _apiException.Message
        End Get
    End Property

    Public Property Source() As String
        Set(ByVal Value As String)
            _apiException.Source = Value
        End Set
        Get
            Return _apiException.Source
        End Get
    End Property

    Public Property HaveErrors() As Boolean
        Set(ByVal Value As Boolean)

        End Set
        Get
            Return _apiException.HasError
        End Get
    End Property

    ''' <summary>
    ''' Returns a new String array built from the collected entries, so changes to the result do not
    ''' reach the wrapped list.
    ''' </summary>
    Public ReadOnly Property WarningAndError() As String()
        Get
            Return _apiException.WarningAndError.ToArray(GetType(String))
        End Get
    End Property

    Private Sub initial()
        _apiException = New ApiException(CPAppType.Web)
    End Sub

    Friend Sub SetSource(sf As System.Diagnostics.StackFrame)
        _apiException.SetSource(sf)
    End Sub

    Public Sub New()
        initial()
    End Sub

    ''' <summary>
    ''' Both constructors call initial first; this overload then records the caller's source on the
    ''' fresh instance.
    ''' </summary>
    Public Sub New(sf As System.Diagnostics.StackFrame)
        initial()
        _apiException.SetSource(sf)
    End Sub


    ''' <summary>
    ''' Replaces the wrapped instance by reference, so this object and the caller share later
    ''' changes; a Nothing argument keeps the current instance.
    ''' </summary>
    Friend Sub CopyAPIException(ByVal ex As ApiException)
        If Not ex Is Nothing Then
            _apiException = ex
        End If
    End Sub

    Friend Sub CopyError(ByVal ex As ApiException, Optional ByVal throwException As Boolean = False)
        _apiException.CopyError(ex, throwException)
    End Sub

    Friend Sub CopyError(ByVal ex As Exception, Optional ByVal throwException As Boolean = False)
        _apiException.CopyError(ex, throwException)
    End Sub

    Friend Sub SetError(ByVal errNum As Integer, Optional ByVal details As String = "", Optional ByVal throwException As Boolean = False)
        _apiException.SetError(errNum, details, throwException, "")
    End Sub

    Friend Sub SetLogs(ByVal level As CPLogLevelType, ByVal msg As String, Optional ByVal LogCaption As String = "")
        _apiException.SetLogs(level, msg, LogCaption)
    End Sub

    Friend Sub WriteLogs(Optional ByVal NewThread As Boolean = False)
        _apiException.WriteLogs(False)
    End Sub

    Friend Shared Function SerializeToXML(ByVal oObj As Object) As String
        Return ApiException.SerializeToXML(oObj)
    End Function


End Class 'WSException
