Imports Albezo.CommonServices.DataTypes
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Soap

Namespace CPException
''' <summary>
''' Global Exception class, which extends from .Net exception
''' </summary>

<Serializable()> _
Public Class CPException
    Inherits ApplicationException
    Implements ICPException

    ''' <summary>
    ''' Error code. 0 means no error (see HasError). Negative codes get their text from getMessage.
    ''' The System.Exception overload of CopyError uses -1 when no code is set yet.
    ''' </summary>
    Private _Number As Integer
    ''' <summary>
    ''' Backs the overridden Message, so the base exception's own message is never returned. Only
    ''' SetError and the CopyError overloads fill it.
    ''' </summary>
    Private _Message As String
    Private _Source As String
    ''' <summary>
    ''' Stays empty unless copied from another exception or restored by deserialization. While it is
    ''' empty, StackTrace falls back to the base trace.
    ''' </summary>
    Private _StackTrace As String
    Private _LogLevel As Byte
    Private _LogPath As String
    ''' <summary>
    ''' Holds the accumulated log entries. It is created in initial and is not written by
    ''' GetObjectData, so a deserialized instance starts with an empty collection.
    ''' </summary>
    Private _Logs As CPLogs

    Public Property LogLevel() As Byte Implements ICPException.LogLevel
        Get
            Return _LogLevel
        End Get
        Set(ByVal Value As Byte)
            _LogLevel = Value
        End Set
    End Property

    Public Property LogPath() As String Implements ICPException.LogPath
        Get
            Return _LogPath
        End Get
        Set(ByVal Value As String)
            _LogPath = Value
        End Set
    End Property

    Public ReadOnly Property Logs() As CPLogs Implements ICPException.Logs
        Get
            Return _Logs
        End Get
    End Property

    Public Property Number() As Integer Implements ICPException.Number
        Get
            Return _Number
        End Get
        Set(ByVal Value As Integer)
            _Number = Value
        End Set
    End Property
    Public Overrides ReadOnly Property Message() As String
        Get
            Message = _Message
        End Get
    End Property

    Public Overrides Property Source() As String
        Get
            Source = _Source
        End Get
        Set(ByVal Value As String)
            _Source = Value
        End Set
    End Property
    Public Overrides ReadOnly Property StackTrace() As String
        Get

            ' Relies on initial having set the field to an empty string. A trace copied in by
            ' CopyError takes precedence over this instance's own trace.
            If (_StackTrace.Length > 0) Then

                StackTrace = _StackTrace
            Else

                StackTrace = MyBase.StackTrace
            End If
        End Get
    End Property
#Region "Private"
    ''' <summary>
    ''' Sets every string field to empty and creates the log collection, so later Length checks and
    ''' AddLog calls need no Nothing guards. Both constructors call it first.
    ''' </summary>
    Private Sub initial()
        _LogPath = String.Empty

        _Message = String.Empty
        _Source = String.Empty
        _StackTrace = String.Empty
        _Logs = New CPLogs()
    End Sub
#End Region

#Region "Public"

    ''' <summary>
    ''' get the error message according to the errorNo
    ''' </summary>
    ''' <param name="errorNo">error Number</param>
    ''' <returns>string - the error message</returns>
    ''' <remarks></remarks>
    Public Function getMessage(ByVal errorNo As Integer) As String

        ' Codes without a case here, such as -3, -9 or any positive value, fall through to the
        ' generic "Error on" text.
        Select Case errorNo
            Case 0
                Return "No Error"

            Case -1
                Return "UnDefined Error"

            Case -2
                Return "System Error"

            Case -6
                Return "Invalid Session"

            Case -7
                Return "Parameter Error"

            Case -8
                Return "Connection Error"

            Case -10
                Return "Record is not found"

            Case -11
                Return "More than one record found"

            Case -13
                Return "Invalid Id"

            Case -14
                Return "Validation Error"

            Case Else
                Return ("Error on")

        End Select
    End Function
#End Region

#Region "Public Sub New()"
    Public Sub New()
        MyBase.New()
        initial()
    End Sub

    ''' <summary>
    ''' Calls initial before reading values so that _Logs exists even though it was never
    ''' serialized. The key names must stay identical to those written in GetObjectData.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        initial()
        _Number = info.GetInt32("CPNumber")
        _Message = info.GetString("CPMessage")
        _Source = info.GetString("CPSource")
        _StackTrace = info.GetString("CPStackTrace")
        _LogLevel = info.GetByte("CPLogLevel")
        _LogPath = info.GetString("CPLogPath")
    End Sub

    ''' <summary>
    ''' Adds this class's fields alongside the base exception data. _Logs is not written, so logs do
    ''' not survive a round trip.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("CPNumber", _Number)
        info.AddValue("CPMessage", _Message)
        info.AddValue("CPSource", _Source)
        info.AddValue("CPStackTrace", _StackTrace)
        info.AddValue("CPLogLevel", _LogLevel)
        info.AddValue("CPLogPath", _LogPath)
    End Sub

#End Region

#Region "Functions Available to user"
    ''' <summary>
    ''' Does the ApplicationElement contain a valid error
    ''' </summary>
    ''' <returns> boolean - true means that the ApplicationElement does contain a valid error</returns>
    ''' <remarks></remarks>
    Public Function HasError() As Boolean
        ' Or evaluates both sides. An error counts when a code is set or the message holds
        ' non-blank text, so a message alone is enough.
        If (Number <> 0 Or Len(Trim(Message)) > 0) Then
            HasError = True
        Else
            HasError = False
        End If
    End Function

    ''' <summary>
    ''' copy the error from another CPException
    ''' </summary>
    ''' <param name="ex">the exception needs to be copied</param>
    ''' <returns>integer - error no</returns>
    ''' <remarks></remarks>
    Public Function CopyError(ByVal ex As CPException, Optional ByVal throwException As Boolean = False) As Integer

        ' Stays -1 unless the source carries a nonzero code, so the caller gets -1 when ex is
        ' Nothing or ex.Number is 0.
        Dim no As Integer = -1

        If (Not ex Is Nothing) Then

            ' Number and message are taken only when present, so an existing code or message here
            ' survives a source that has none.
            If (ex.Number <> 0) Then
                _Number = ex.Number
                no = ex.Number
            End If

            If (Len(ex.Message) > 0) Then
                _Message = ex.Message
            End If

            If (ex.Number <> 0 Or Len(ex.Message) > 0) Then
                ' The log line pairs the source's number with this instance's message, which is
                ' the source's message unless that was empty. For example, Number -10 with message
                ' "Record is not found" logs "ErrorNo=-10; Message=Record is not found".
                _Logs.AddLog(Enumerations.CPLogLevelType.ErrorMessage, "ErrorNo=" & ex.Number & "; Message=" & _Message)
            End If

            If (Len(ex.StackTrace) > 0) Then
                _StackTrace = ex.StackTrace
            End If

            ' Logs from the other exception are appended only when the two sources differ. This
            ' instance adopts the other source only when its own is empty. With equal sources, no
            ' logs are merged.
            If _Source <> ex.Source Then
                If _Source.Length = 0 AndAlso ex.Source.Length > 0 Then
                    _Source = ex.Source
                End If
                _Logs.Append(ex.Logs)
            End If


            If throwException Then
                ' Throws this instance after the merge, so the caller sees the combined state
                ' rather than the exception passed in.
                Throw Me
            End If

        End If

        Return no
    End Function

    ''' <summary>
    ''' copy the error from another System.Exception
    ''' </summary>
    ''' <param name="ex"></param>
    ''' <returns>integer - error no</returns>
    ''' <remarks></remarks>
    Public Function CopyError(ByVal ex As System.Exception, Optional ByVal throwException As Boolean = False) As Integer

        Dim no As Integer = -1

        ' An argument whose static type is System.Exception binds to this overload even when it is
        ' a CPException. It is redirected to the typed overload so its number, source and logs are
        ' kept.
        If TypeOf ex Is CPException Then
            Return CopyError(DirectCast(ex, CPException), throwException)
        End If

        If Not ex Is Nothing Then
            ' A plain exception has no code of its own, so -1 marks it as undefined. A code
            ' already set here is kept.
            If _Number = 0 Then
                _Number = -1
            End If

            If Len(ex.Message) > 0 Then

                _Message = ex.Message

                ' The message is logged without the "ErrorNo=" prefix, unlike the other overload.
                _Logs.AddLog(Enumerations.CPLogLevelType.ErrorMessage, _Message)
            End If

            If Len(ex.StackTrace) > 0 Then

                _StackTrace = ex.StackTrace
            End If

            If throwException Then
                Throw Me
            End If
        End If

        Return no
    End Function

    ''' <summary>
    ''' Clone an exception
    ''' </summary>
    ''' <returns>CPException</returns>
    ''' <remarks></remarks>
    Public Function Clone() As CPException
        ' Only the two log settings carry over. The copy starts with code 0, an empty message,
        ' source and trace, and a fresh log collection.
        Dim obj As New CPException
        obj.LogLevel = _LogLevel
        obj.LogPath = _LogPath

        Return obj
    End Function

    ''' <summary>
    ''' Add message and error no to the Exception
    ''' </summary>
    ''' <param name="errorNo">error number</param>
    ''' <param name="details">details of the error</param>
    ''' <param name="throwException">throw the exception out if throwException = true</param>
    ''' <remarks></remarks>
    Public Sub SetError(ByVal errorNo As Integer, Optional ByVal details As String = "", Optional ByVal throwException As Boolean = False)
        ' A zero code is ignored, so SetError(0, ...) neither changes state nor throws. For
        ' example, SetError(-7, "id missing") sets the message to "Parameter Error: id missing"
        ' and logs "ErrorNo=-7; Message=Parameter Error: id missing".
        If errorNo <> 0 Then

            _Number = errorNo
            _Message = getMessage(errorNo)
            If details.Length > 0 Then
                _Message = _Message & ": " & details
            End If
            _Logs.AddLog(Enumerations.CPLogLevelType.ErrorMessage, "ErrorNo=" & errorNo & "; Message=" & _Message)

            If throwException Then
                Throw Me
            End If
        End If
    End Sub

    ''' <summary>
    ''' add the source of the error
    ''' </summary>
    ''' <param name="sf">the stack frame of the error place</param>
    ''' <remarks></remarks>
    Public Sub SetSource(ByVal sf As StackFrame)
        ' Clears code and message first, so calling this at the start of a method resets any
        ' earlier error. Source logs are kept.
        _Number = 0
        _Message = String.Empty

        If Not sf Is Nothing Then
            ' Builds the type's full name plus the method name from the frame, e.g.
            ' "NS.Orders.Save". With the "Source:" caption and the colon SetLog adds, the logged
            ' text reads "Source::NS.Orders.Save".
            _Source = sf.GetMethod().ReflectedType.FullName & "." & sf.GetMethod().Name
            If Len(_Source) > 0 Then
                SetLog(Albezo.CommonServices.Enumerations.CPLogLevelType.Source, _Source, "Source:")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Add Logs
    ''' </summary>
    ''' <param name="level">logging level</param>
    ''' <param name="msg">the message appended</param>
    ''' <param name="LogCaption">caption</param>
    ''' <remarks></remarks>
    Public Sub SetLog(ByVal level As Albezo.CommonServices.Enumerations.CPLogLevelType, ByVal msg As String, Optional ByVal LogCaption As String = "")

        ' A Nothing message becomes empty, so neither the concatenation nor the stored entry holds
        ' Nothing. A non-empty caption is prefixed with a colon separator.
        If (msg Is Nothing) Then
            msg = String.Empty
        End If

        If (Not LogCaption Is Nothing AndAlso LogCaption.Length > 0) Then
            msg = LogCaption & ":" & msg
        End If

        _Logs.AddLog(level, msg)
    End Sub

    ''' <summary>
    ''' Adds an existing log object as it is, skipping the Nothing and caption handling that SetLog
    ''' applies.
    ''' </summary>
    Public Sub AddLog(ByVal oLog As CPLog)
        _Logs.Add(oLog)
    End Sub

#End Region

End Class
End Namespace
