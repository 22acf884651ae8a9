' Collects error, warning and log state for an API call as an exception that can be thrown, and
' writes the collected log entries to a daily text file. A shared table that maps error numbers to
' messages is parsed once from an embedded resource under a lock, and SetError and SetWarnings
' look their text up there. SetSource starts a call by clearing the number, message and
' warning/error list and logging the calling method. SetError, SetWarnings and SetLogs then add
' CPLog entries, and CopyError merges a callee's state into this instance. WriteLogs passes the
' entries to the nested LogMe writer, and any write failure comes back as a warning.
#Region "Option and imports "

Option Explicit On 
Option Strict On

Imports System.Diagnostics
Imports System.IO
Imports System.Collections.Specialized
Imports System.Reflection
Imports System.Configuration
Imports Albezo.Base.UIBase


#End Region


''' <summary>
''' Throw Me is used throughout, so the instance that gathered the state is the exception callers
''' catch.
''' </summary>
Public Class ApiException
    Inherits ApplicationException
    Implements ICPException, IDisposable


#Region " Members "
    ''' <summary>
    ''' Shared by all instances and filled by the first one constructed. If the read fails it is
    ''' reset to Nothing, so the next constructed instance tries again.
    ''' </summary>
    Private Shared _dicMessages As HybridDictionary
    ''' <summary>
    ''' Guards both the one-time creation of the table and every lookup in GetMessage.
    ''' </summary>
    Private Shared ReadOnly _dicMessagesLock As New Object
    Private Const _mVersion As String = "2.0.0"
    Private Const _MESSAGEFILE As String = "cpExceptions.txt"
    Private Const _MESSAGEDELIMITER As String = ":"

    Private Const _DEFAULTPATH As String = "C:\Program Files\Albezo\Albezo\API\APILogs\"
    Private _Number As Integer
    Private _Message As String
    Private _Source As String
    Private _StackTrace As String
    ''' <summary>
    ''' Threshold for SetLogs, which drops entries whose level is numerically above it. WriteLogs
    ''' writes nothing at 0 and adds number, message and stack trace lines only above 1.
    ''' </summary>
    Private _LogLevel As Byte
    Private _LogPath As String
    Private _LogMe As LogMe
    ''' <summary>
    ''' Captions indexed by log level; SetLogs uses the level as the index when no caption is
    ''' passed.
    ''' </summary>
    Private _LogCap() As String
    Private _Logs As CPLogs
    Private _Warnings As CPLogs

    Private disposed As Boolean

    ''' <summary>
    ''' Entries are pipe-separated strings, "E|number|message|details|field" for errors and
    ''' "W|number|warning|field" for warnings.
    ''' </summary>
    Private _alWarningAndError As ArrayList
    Private _AppType As CPAppType = CPAppType.None
    ''' <summary>
    ''' Scratch entry: it is filled, added, then replaced by a new CPLog, so each added entry is a
    ''' separate object.
    ''' </summary>
    Private _ApiLog As CPLog
#End Region

#Region " Constructors "

    ''' <summary>
    ''' Leaves the app type as None, so initial reads no configuration settings.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        initial()

    End Sub

    ''' <summary>
    ''' With CPAppType.WebService, initial takes LogLevel and LogFilePath from the application
    ''' settings.
    ''' </summary>
    Public Sub New(ByVal appType As CPAppType)
        _AppType = appType
        initial()

    End Sub

#End Region

#Region "Properties"
    'this array list will be populated in SetWarnings and SetError. This information is required because albezo declares us as V2 Web Apis and maps all our errors/warnings to Meta Data
    Public Property WarningAndError As ArrayList
        Get
            Return _alWarningAndError
        End Get
        Set(ByVal Value As ArrayList)
            _alWarningAndError = Value
        End Set
    End Property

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
            If Value.Length > 0 Then
                ' A separator is appended only when the path contains one (a "/" only after
                ' the first character) and does not already end with it. For example "D:\logs" becomes
                ' "D:\logs\". An empty value is ignored and the previous path is kept. The
                ' value must not be Nothing.
                If Value.IndexOf("\") >= 0 And Value.LastIndexOf("\") < (Len(Value) - 1) Then
                    Value = Value & "\"
                ElseIf Value.IndexOf("/") > 0 And Value.LastIndexOf("/") < (Len(Value) - 1) Then
                    Value = Value & "/"
                End If
                _LogPath = Value
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property Message() As String Implements ICPException.Message
        Get
            Return Me._Message
        End Get
    End Property

    ReadOnly Property mVersion() As String Implements ICPException.mVersion
        Get
            Return _mVersion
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

    Public Overrides Property Source() As String
        Get
            Return _Source

        End Get
        Set(ByVal Value As String)
            _Source = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the trace copied by CopyError when there is one, otherwise the base trace. initial
    ''' sets _StackTrace to empty, so the Length check cannot meet Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property StackTrace() As String 'the stack trace of the original exception

        Get
            If _StackTrace.Length > 0 Then
                Return _StackTrace
            Else
                Return MyBase.StackTrace
            End If
        End Get
    End Property

    Public ReadOnly Property Warnings() As CPLogs
        Get
            Return _Warnings
        End Get

    End Property

    Public ReadOnly Property Logs() As CPLogs
        Get
            Return _Logs
        End Get
    End Property

#End Region

#Region "private methods"

    ''' <summary>
    ''' Order matters: the caption array and the warning/error list must exist before readMessages,
    ''' because a failed read calls SetError, which uses both.
    ''' </summary>
    Private Sub initial()
        _LogPath = _DEFAULTPATH

        _Message = String.Empty
        _Source = String.Empty
        _StackTrace = String.Empty
        _Logs = New CPLogs
        _Warnings = New CPLogs
        _alWarningAndError = New ArrayList
        _ApiLog = New CPLog
        If _AppType = CPAppType.WebService Then
            Try

                ' A value that CByte cannot convert, such as "300" or "abc", throws and leaves the
                ' level at 0.
                If ConfigurationManager.AppSettings("LogLevel") <> String.Empty Then _
                 _LogLevel = CByte(ConfigurationManager.AppSettings("LogLevel"))
            Catch ex As Exception
                _LogLevel = 0
            End Try
            Try
                ' Assigned through the LogPath property so that a trailing separator is added.
                If ConfigurationManager.AppSettings("LogFilePath") <> String.Empty Then LogPath = ConfigurationManager.AppSettings("LogFilePath")
            Catch ex As Exception

            End Try
        End If
        initLogCaption()
        ' SyncLock is reentrant on the same thread, so the GetMessage call reached through
        ' SetError inside readMessages does not block here.
        SyncLock _dicMessagesLock
            If IsNothing(_dicMessages) Then
                _dicMessages = New HybridDictionary
                readMessages()
            End If
        End SyncLock
    End Sub


    ''' <summary>
    ''' Warnings are cleared only when called through Dispose(); the Logs collection is left
    ''' untouched either way.
    ''' </summary>
    Private Sub Dispose(ByVal disposing As Boolean)
        If disposed Then Exit Sub
        If disposing Then
            _Warnings.Clear()
        End If

        Me._Message = String.Empty

        If Not IsNothing(_LogCap) Then
            Array.Clear(_LogCap, 0, _LogCap.Length)
        End If

        Me._StackTrace = String.Empty
        Me._Source = String.Empty
        disposed = True

    End Sub

    Private Sub initLogCaption()
        ' Declares slots 0 to 6; slot 6 is never assigned and stays Nothing.
        ReDim _LogCap(6)

        _LogCap(0) = " "
        _LogCap(1) = "Source:"
        _LogCap(2) = "Error:"
        _LogCap(3) = "Input parameters:"
        _LogCap(4) = "Function returns:"
        _LogCap(5) = "Warning:"
    End Sub

    ''' <summary>
    ''' Only lines starting with "-" become entries. For example "-105 : Invalid input" gives key
    ''' -105 and value "Invalid input". Lines starting with "(" or "//", and all other lines, are
    ''' skipped.
    ''' </summary>
    Private Sub breakoutMessages(ByVal line As String)
        Try
            line = line.Trim()
            If Len(line) > 0 Then
                If line.IndexOf("(") = 0 Then
                    Exit Sub
                ElseIf line.IndexOf("//") = 0 Then
                    Exit Sub
                ElseIf line.IndexOf("-") = 0 Then
                    ' A colon beyond position 32767 overflows CShort; like every failure here it
                    ' is caught and becomes a warning.
                    Dim nSign As Int16 = CShort(line.IndexOf(":")) 'we allow nSign as large as 32767
                    If nSign > 0 Then
                        Dim errNumber As Integer = 0

                        Dim strNumber As String = line.Substring(0, nSign)
                        strNumber = strNumber.Trim()
                        If IsNumeric(strNumber) Then
                            ' A numeric text outside the Integer range throws OverflowException
                            ' here and the line becomes a warning.
                            errNumber = CInt(CLng(strNumber))
                            strNumber = line.Substring(nSign + 1)
                            strNumber = strNumber.Trim()
                            ' A repeated number makes Add throw; the first message is kept and the
                            ' duplicate becomes a warning on this instance.
                            _dicMessages.Add(errNumber, strNumber)

                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            SetWarnings(ex.Message)
        End Try
    End Sub

    Private Sub readMessages()
        Try
            ' The catalog is read from the embedded resource, not from the file named by
            ' _MESSAGEFILE.
            Dim sCatalog As String = My.Resources.Resources.cpExceptions
            Dim strData As String

            If Len(sCatalog) > 0 Then
                Dim oReader As New StringReader(sCatalog)
                strData = oReader.ReadLine()

                While Not strData Is Nothing
                    breakoutMessages(strData)
                    strData = oReader.ReadLine()
                End While
                oReader.Close()

            End If


        Catch ex As Exception
            ' Resetting to Nothing makes GetMessage return empty strings until another instance
            ' rebuilds the table.
            _dicMessages = Nothing
            SetError(-9, "Read Exception message file failed. " & ex.Message)

        End Try

    End Sub

#End Region

#Region "Public methods"

    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Warnings alone do not count as an error; only a nonzero number or a non-blank message does.
    ''' </summary>
    Public Function HasError() As Boolean
        If Me.Number <> 0 Or Len(Trim(Me.Message)) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Copy involed excetion error to calling function exception
    ''' </summary>
    ''' <param name="ex">Invoke function error exception</param>
    ''' <param name="throwException">If need throw exception during logic processing</param>
    ''' <returns>return error number</returns>
    Public Function CopyError(ByVal ex As ApiException, Optional ByVal throwException As Boolean = False) As Integer

        ' Returns -1 when ex is Nothing or its number is 0, and otherwise returns ex.Number.
        Dim nRet As Integer = -1
        If Not ex Is Nothing Then

            Me.WarningAndError.AddRange(ex.WarningAndError) 'add new errors/warnings to the current collection
            If ex.Number <> 0 Then
                _Number = ex.Number
                nRet = ex.Number
            End If
            If Len(ex.Message) > 0 Then _Message = ex.Message
            If Len(ex.StackTrace) > 0 Then _StackTrace = ex.StackTrace
            ' Logs are appended only when the sources differ, so an exception with the same source
            ' adds no log entries. An empty source is filled from ex.
            If _Source <> ex.Source Then
                If _Source.Length = 0 AndAlso ex.Source.Length > 0 Then _Source = ex.Source
                _Logs.Append(ex.Logs)
            End If
            _Warnings.Append(ex.Warnings)

            If _AppType = CPAppType.WebService And ex.HasError() Then SetLogs(CPLogLevelType.Error_Logs, "Please check COM API logs for more details.")

            ' Number -10 is never rethrown, even when throwException is True. Otherwise this
            ' instance is thrown, not ex.
            If ex.Number <> -10 And throwException Then Throw Me
        End If

        Return nRet
    End Function

    Public Function CopyError(ByVal ex As System.Exception, Optional ByVal throwException As Boolean = False) As Integer

        Dim nRet As Integer = -1
        ' The check compares the exact type name, so a derived class with another name takes the
        ' plain-exception path below.
        If Not ex Is Nothing AndAlso ex.GetType.Name = "ApiException" Then
            Return CopyError(CType(ex, ApiException), throwException)
        End If
        If Not ex Is Nothing Then
            ' An existing number is kept; -1 is set only when none was set. This path always
            ' returns -1.
            If _Number = 0 Then _Number = -1
            If Len(ex.Message) > 0 Then _Message = ex.Message
            If Len(ex.StackTrace) > 0 Then _StackTrace = ex.StackTrace

            If throwException Then Throw Me
        End If
        Return nRet
    End Function

    ''' <summary>
    ''' Returns a new instance of ApiException with same values for LogLevel,LogPath.
    ''' </summary>
    Public Function Clone() As ApiException

        ' Only LogLevel and LogPath are carried over. The copy is built with the parameterless
        ' constructor, so its app type is None and its logs and warnings start empty.
        Dim exNew As New ApiException
        exNew.LogLevel = Me._LogLevel
        exNew.LogPath = Me._LogPath
        Return exNew

    End Function

    ''' <summary>
    ''' Set error - error number & message
    ''' </summary>
    ''' <param name="errNum">Error number</param>
    ''' <param name="details">Details of error if needed</param>
    ''' <param name="throwException">If throw exception during logic processing</param>
    Public Sub SetError(ByVal errNum As Integer, Optional ByVal details As String = "", Optional ByVal throwException As Boolean = False, Optional ByVal sField As String = "")

        ' Zero means "no error" and is ignored.
        If errNum = 0 Then Exit Sub
        _Number = errNum

        _Message = GetMessage(errNum)

        ' The entry holds the catalog text before details are appended. For example, SetError(5,
        ' "x") with catalog text "Bad" stores "E|5|Bad|x|" and sets Message to "Bad x". An unknown
        ' number stores an empty message part.
        _alWarningAndError.Add("E|" & errNum.ToString & "|" & _Message & "|" & details & "|" & sField) 'several parts are needed in an entry, = character messes up the parsing logic so | is used

        If details.Length > 0 Then _Message = _Message & " " & details

        ' When throwing, logs are written first and the ErrNo log entry below is skipped. The
        ' error reaches the file only through WriteLogs' own Number/Message line, which needs
        ' LogLevel above 1.
        If throwException Then
            WriteLogs()
            Throw Me
        End If

        SetLogs(CPLogLevelType.Error_Logs, "ErrNo=" & _Number & "; Message=" & _Message)

    End Sub

    ''' <summary>
    ''' Returns an empty string for an unknown number or when the catalog could not be loaded.
    ''' </summary>
    Public Function GetMessage(ByVal errNum As Integer) As String
        Dim errMsg As String = String.Empty

        SyncLock _dicMessagesLock
            If Not _dicMessages Is Nothing AndAlso _dicMessages.Contains(errNum) Then errMsg = CStr(_dicMessages.Item(errNum))
        End SyncLock

        Return errMsg
    End Function

    ''' <summary>
    ''' Set source of running objecg.method
    ''' </summary>
    ''' <param name="sf">Stackf variable</param>
    Public Sub SetSource(ByVal sf As StackFrame)
        ' Only the number, message and warning/error list are reset; Logs and Warnings keep
        ' accumulating across calls.
        _Number = 0
        _Message = String.Empty
        _alWarningAndError = New ArrayList 'on each new call all errors are initialized
        If Not sf Is Nothing Then
            ' Produces the declaring type's full name plus the method name, for example
            ' "Namespace.Class.Method".
            _Source = sf.GetMethod.ReflectedType.FullName & "." & sf.GetMethod.Name
            If Len(_Source) > 0 Then SetLogs(CPLogLevelType.Source_Logs, _Source, _LogCap(1)) ' right now only need source lable
        End If
        sf = Nothing
    End Sub

    Public Sub SetLogs(ByVal level As CPLogLevelType, ByVal msg As String, Optional ByVal LogCaption As String = "")
        If level > _LogLevel Then Exit Sub
        ' UBound is 6 here, so a level above 6 with no caption is logged without one.
        If LogCaption = String.Empty And level <= UBound(_LogCap) Then LogCaption = _LogCap(CInt(level)) 'for prefix space char
        If msg Is Nothing Then msg = String.Empty
        _ApiLog.Level = CByte(level)
        _ApiLog.Message = msg
        _ApiLog.Caption = LogCaption
        AddLog(_ApiLog)
        _ApiLog = New CPLog
    End Sub

    Public Sub AddLog(ByVal oLog As CPLog)
        _Logs.Add(oLog)
    End Sub
    ''' <summary>
    ''' Skips the LogLevel filter. The same entry object goes into both Logs and Warnings, with no
    ''' caption.
    ''' </summary>
    Public Sub SetWarnings(ByVal msg As String)
        If msg.Length > 0 Then
            _ApiLog.Level = CByte(CPLogLevelType.Warnning_Logs)
            _ApiLog.Message = msg
            AddLog(_ApiLog)
            _Warnings.Add(_ApiLog)
            _ApiLog = New CPLog
        End If
    End Sub
    ''' <summary>
    ''' An error number with no catalog text adds nothing. For example, code 7 with text "Missing"
    ''' and field "Name" stores "W|7|Missing [Name]|Name" and logs "Warning for error code:7 Missing
    ''' [Name]".
    ''' </summary>
    Public Sub SetWarnings(ByVal errNum As Integer, Optional ByVal sField As String = "")

        If errNum = 0 Then Exit Sub

        Dim strWarnings As String = GetMessage(errNum)
        If strWarnings.Length > 0 Then
            If sField.Trim.Length > 0 Then
                strWarnings = strWarnings & " [" & sField & "]"
            End If
            _alWarningAndError.Add("W|" & errNum.ToString & "|" & strWarnings & "|" & sField) 'several parts are needed in a warning, = character messes up the parsing logic so | is used
            strWarnings = "Warning for error code:" & errNum & " " & strWarnings

            SetWarnings(strWarnings)
        End If
    End Sub
    Public Sub WriteLogs(Optional ByVal NewThread As Boolean = False)

        Dim sMsg As String = String.Empty
        Dim sMore As String = String.Empty
        Try
            ' Nothing is written at LogLevel 0, or when there are no entries and no message.
            If _LogLevel > 0 And (_Logs.Count > 0 Or Len(_Message) > 0) Then
                ' The writer filters by _LevelNormal, not by this instance's LogLevel, so entries
                ' that passed SetLogs can still be left out of the file.
                _LogMe = New LogMe(CPLogLevelType._LevelNormal, _LogPath, _AppType)
                With _LogMe
                    ' The writer shares this collection, and WriteTextFile clears it after
                    ' writing, so a second WriteLogs call does not repeat earlier entries.
                    .Logs = _Logs
                    If _LogLevel > 1 Then
                        If _Number <> 0 Then sMore = "Number= " & _Number.ToString & " "
                        If Len(_Message) > 0 Then sMore = sMore & "Message= " & _Message
                        If Len(sMore) > 0 Then .SetLogs(CPLogLevelType.Error_Logs, sMore, _LogCap(2))
                        If Len(_StackTrace) > 0 Then .SetLogs(CPLogLevelType.Error_Logs, _StackTrace, "StackTrace:")  ' Reason for isolated the stacktrace is the stacktrace can be too long to show on 1 line. When folding the log files, this becomes crucial if you want to see both the start and end of the stacktrace.
                    End If

                    ' Returns the write failure's message, or an empty string on success.
                    sMsg = .WriteWithReturn()
                End With

                If Len(sMsg) > 0 Then SetWarnings(sMsg) ' this is just a safe guard in the warnings workflow
                sMsg = String.Empty
                sMore = String.Empty
            End If
        Catch ex As Exception
            ' Turns any failure during logging into a warning, so WriteLogs itself does not throw.
            If ex.Message.Length > 0 Then SetWarnings(ex.Message) 'if write logs fails add text to warning

        Finally
            sMsg = Nothing
            sMore = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Delegates entirely to COMUtility.
    ''' </summary>
    Public Shared Function SerializeToXML(ByVal oObj As Object) As String
        Return COMUtility.SerializeToXML(oObj)
    End Function

#End Region


#Region " Helper class "
    ''' <summary>
    ''' Buffers CPLog entries and appends them to a per-day text file on request.
    ''' </summary>
    Protected Class LogMe
        Private Const _mVersion As String = "2.0.0"
        ''' <summary>
        ''' Entries with a level above 8 are never written, whatever _Level is.
        ''' </summary>
        Private Const _MAXLEVEL As Byte = 8
        Private _Level As Byte
        Private _Logs As CPLogs
        ''' <summary>
        ''' Write only writes when this is 0; Initial sets it to 0 and nothing here changes it.
        ''' </summary>
        Private _LogTo As Byte
        ''' <summary>
        ''' When True, each SetLogs call writes at once and no end-of-source line is added.
        ''' </summary>
        Private _Sync As Boolean
        Private _LogPrefix As String
        Private _LogFilePath As String
        Private _ApiLog As CPLog

        '---------------------PROPERTIES-----------------------
        Public Property Sync() As Boolean
            Get
                Return _Sync
            End Get
            Set(ByVal Value As Boolean)
                _Sync = Value
            End Set
        End Property
        Public Property Level() As Byte
            Get
                Return _Level
            End Get
            Set(ByVal Value As Byte)
                _Level = Value
            End Set
        End Property
        Public Property Logs() As CPLogs
            Get
                Return _Logs
            End Get
            Set(ByVal Value As CPLogs)
                _Logs = Value
            End Set
        End Property

        Public Property LogPrefix() As String
            Get
                Return _LogPrefix
            End Get
            Set(ByVal Value As String)
                _LogPrefix = Value
            End Set
        End Property

        Public Property LogFilePath() As String
            Get
                Return _LogFilePath
            End Get
            Set(ByVal Value As String)
                _LogFilePath = Value
            End Set
        End Property
        ReadOnly Property mVersion() As String
            Get
                Return _mVersion
            End Get
        End Property
        '--------------------END of PROPERTIES--------------------
        '----------------------CONSTRUCTOR------------------------
        Public Sub New()
            MyBase.New()
            Initial()
        End Sub

        ''' <summary>
        ''' The file prefix stays "ws" unless the app type is None, in which case it becomes "com".
        ''' </summary>
        Public Sub New(ByVal level As CPLogLevelType, ByVal path As String, Optional ByVal appType As CPAppType = CPAppType.None)
            Initial()
            _Level = CByte(level)
            LogFilePath = path
            If appType = CPAppType.None Then _LogPrefix = "com" 'turn the log title from ws to com when used as web API V2
        End Sub


        '-------------------END of CONSTRUCTOR-------------------
        '-----------------------PRIVATE--------------------------
        Private Sub Initial()
            _ApiLog = New CPLog
            _Level = 0
            _Logs = New CPLogs
            _LogTo = 0
            _Sync = False
            _LogPrefix = "ws"
        End Sub
        '----------------------END of PRIVATE--------------------
        '---------------------PUBLIC---------------------------
        Public Sub AddLog(ByVal oLog As CPLog)
            _Logs.Add(oLog)
        End Sub
        ''' <summary>
        ''' Unlike the outer SetLogs, this adds without filtering; level filtering happens only at
        ''' write time.
        ''' </summary>
        Public Sub SetLogs(ByVal level As CPLogLevelType, ByVal msg As String, Optional ByVal LogCaption As String = "")
            _ApiLog.Level = CByte(level)
            _ApiLog.Message = msg
            _ApiLog.Caption = LogCaption
            AddLog(_ApiLog)
            _ApiLog = New CPLog
            If _Sync Then Write()
        End Sub

        ''' <summary>
        ''' Empty on success, or the exception message when the file could not be written.
        ''' </summary>
        Public Function WriteWithReturn() As String

            Return WriteTextFile()
        End Function
        Public Sub Write()
            If _LogTo = 0 Then WriteTextFile()
        End Sub

        ''' <summary>
        ''' Appends entries whose level is at or below both _Level and 8, then clears the buffer. An
        ''' empty file path writes nothing and returns an empty string.
        ''' </summary>
        Private Function WriteTextFile() As String
            WriteTextFile = String.Empty
            Dim I As Integer
            Dim path As String
            Dim LogMsg As String
            Dim sMsg As String = String.Empty
            Try
                If _LogFilePath.Length > 0 Then
                    ' The file name is the prefix followed by a two-digit year, month and day,
                    ' with a ".log" extension.
                    path = _LogPrefix & Format(Today, "yyMMdd") & ".log"

                    ' Concatenated directly, so the folder path must already end with a separator,
                    ' which the outer LogPath setter ensures.
                    path = _LogFilePath & path
                    ' Append creates the file if needed, and FileShare.Write lets other writers
                    ' open the same file at the same time.
                    Using aStream As New FileStream(path, FileMode.Append, FileAccess.Write, FileShare.Write)
                        Using w As New StreamWriter(aStream)
                            w.WriteLine()

                            If Not _Logs Is Nothing Then
                                With _Logs
                                    For I = 0 To _Logs.Count - 1
                                        With _Logs.Item(I)
                                            ' A level-0 entry always passes this check; it is
                                            ' written with the "Warning:" label.
                                            If .Level <= _Level And .Level <= _MAXLEVEL Then
                                                If Len(.Caption) > 0 Then
                                                    LogMsg = .Caption & " " & .Message
                                                Else
                                                    LogMsg = .Message
                                                End If
                                                If .Level = 0 Then 'we added levels to warnings. In old way everything got written to warning.. we now have Warehouse and Staging jobs rushing to replace stuff in the database and warnings start piling up.
                                                    w.WriteLine(.LogTime.ToLongTimeString & " " & "Warning: " & LogMsg)
                                                Else
                                                    w.WriteLine(.LogTime.ToLongTimeString & " " & "Level" & CStr(.Level) & ": " & LogMsg)
                                                End If
                                            End If
                                        End With
                                    Next
                                    ' In batch mode, a closing line marks the end of this source's
                                    ' block.
                                    If Not _Sync Then w.WriteLine(Now.ToLongTimeString & " " & "Level1: Log for this source is end.")
                                    ' Cleared only after every entry was written; if the write
                                    ' fails, the entries stay buffered.
                                    .Clear()
                                End With
                            End If
                            w.Flush()
                            w.Close()
                        End Using
                    End Using
                End If
                ' The Finally block still runs and sets the result to sMsg, which is empty on
                ' success.
                Exit Function
            Catch ex As Exception
                sMsg = ex.Message
            Finally
                WriteTextFile = sMsg
            End Try
        End Function
        '------------------END of PUBLIC
    End Class

#End Region

End Class
