' Runs a migration assembly against a SQL Server database by launching an external migrator
' executable once per tag, logging each step and reporting the result through
' Environment.ExitCode. InitPackage checks that the file exists and, optionally, that its name and
' file version appear in configured lists. It then builds a connection string and reads the
' ServerSettings archiving flag to add or drop the CPArchiving tag. Next it calls ExecuteMigrator
' once per tag in order, stopping at the first run that does not return 1. ExecuteMigrator starts
' the process and drains its output and error streams on two MyStreamReader threads, while
' WriteToLogFile and AppSetting serve both methods for logging and configuration.
Imports System.IO
Imports System.Threading
Imports System.Data.SqlClient
Imports System.Configuration


Module SQLImpMain

    ''' <summary>
    ''' Appends one line prefixed with a timestamp and a tab, then echoes the text to a message box
    ''' or the console, and returns the text length. Any failure sets the exit code to -1 and
    ''' rethrows a new Exception carrying only the message, so callers lose the original exception
    ''' type and stack.
    ''' </summary>
    Public Function WriteToLogFile(strLogFile As String, strText As String, Optional bShowMsgBox As Boolean = False) As Integer
        Try
            Using oStreamWriter As StreamWriter = IO.File.AppendText(strLogFile)
                oStreamWriter.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & strText)
                oStreamWriter.Flush()

                If bShowMsgBox Then
                    MessageBox.Show(strText)
                Else
                    Console.WriteLine(vbCrLf & strText)
                End If

            End Using

        Catch ex As Exception
            Environment.ExitCode = -1
            Throw New Exception(ex.Message)

        End Try

        Return strText.Length
    End Function

    ''' <summary>
    ''' Returns -1 on any failure; otherwise it returns Environment.ExitCode, which ExecuteMigrator
    ''' leaves at 1 after its last successful run. At least one run always happens, because Split
    ''' always yields at least one element.
    ''' </summary>
    Public Function InitPackage(strServer As String, strDatabase As String, strUserId As String, strPassword As String, strFile As String, strLogFile As String, Optional bSilent As Boolean = False, Optional strAppName As String = "SQLImport", Optional bPreValidation As Boolean = True) As Integer
        Environment.ExitCode = 0
        Dim iTimeout As Integer = CInt(AppSetting("Timeout"))
        ' A configured Timeout of 0 means no limit and is passed to the migrator as
        ' Integer.MaxValue; CInt throws if the setting is not numeric.
        If iTimeout = 0 Then iTimeout = Integer.MaxValue

        If Not File.Exists(strFile) Then
            Environment.ExitCode = -1
            WriteToLogFile(strLogFile, "Error: Can not find the migration file.", Not bSilent)
            WriteToLogFile(strLogFile, "Exit Code:-1", False)
            Return -1
        End If

        Dim FMDllArray() As String = {}
        Dim VersionToArray() As String = {}

        FMDllArray = AppSetting("FMDllList").Split(CChar(","))
        VersionToArray = AppSetting("VersionTo").Split(CChar(","))

        If bPreValidation Then
            ' Only the file name, not its path, is compared against the comma-separated FMDllList,
            ' and the match is exact, so spaces after the commas in the setting would prevent a
            ' match.
            If Not FMDllArray.Contains(New FileInfo(strFile).Name) Then
                Environment.ExitCode = -1
                WriteToLogFile(strLogFile, "Error: This is not a valid migration file for this release.", Not bSilent)
                WriteToLogFile(strLogFile, "Exit Code:-1", False)
                Return -1
            End If

            'Get the file version of this migration file
            Dim oFileVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(strFile)

            If Not VersionToArray.Contains(oFileVersionInfo.FileVersion) Then
                Environment.ExitCode = -1
                WriteToLogFile(strLogFile, "Error: The migration file version(" & oFileVersionInfo.FileVersion & ") is invalid.", Not bSilent)
                WriteToLogFile(strLogFile, "Exit Code:-1", False)
                Return -1
            End If

        End If

        Dim strConnStr As String

        ' When both credentials are empty, Windows authentication is used; otherwise the SQL login
        ' values are inserted into the string as given.
        If (strUserId = "") And (strPassword = "") Then
            strConnStr = "server=" & strServer & ";Trusted_Connection=Yes;database=" & strDatabase
        Else
            strConnStr = "server=" & strServer & ";uid=" & strUserId & ";pwd= " & strPassword & ";database=" & strDatabase
        End If
        If Boolean.Parse(AppSetting("TrustServerCertificate")) Then strConnStr += ";TrustServerCertificate=True"

        Dim strCPArchiving As String = String.Empty


        ' This is the shared argument prefix; each tag from FMExecOrder is appended to it for one
        ' run, e.g. prefix + "--tag=PreMigration".
        Dim strArguments As String = " --conn """ & strConnStr & """" & " --timeout=" & iTimeout.ToString() & " --provider " & AppSetting("SqlProvider") & " --assembly """ & strFile & """ "

        Dim ProcessTagArray() As String = {}
        Dim ProcessExecutionOrder As String

        ProcessTagArray = New String() {}
        ProcessExecutionOrder = AppSetting("FMExecOrder")

        ' This direct connection reads one flag before any migrator runs, so a connection string
        ' that cannot open fails here, before anything is applied.
        Using connection As SqlConnection = New SqlConnection(strConnStr)
            connection.Open()

            Using sqlcmd As SqlCommand = New SqlCommand("SELECT ISArcDB FROM ServerSettings", connection)

                Using reader As SqlDataReader = sqlcmd.ExecuteReader()
                    ' Only the first row of ServerSettings is used; if there is no row, reading
                    ' reader(0) throws.
                    reader.Read()
                    If Convert.ToBoolean(reader(0)) Then
                        ' When archiving is on and CPArchiving already appears past position 0,
                        ' the order is kept. Otherwise the tag is inserted right after
                        ' PreMigration, which needs the exact text "--tag=PreMigration," in
                        ' FMExecOrder.
                        If ProcessExecutionOrder.IndexOf("CPArchiving") > 0 Then
                        Else
                            ProcessExecutionOrder = ProcessExecutionOrder.Replace("--tag=PreMigration,", "--tag=PreMigration,--tag=CPArchiving,")
                        End If
                    Else
                        ' With archiving off, the tag is removed only when a comma follows it, so
                        ' it stays if it is the last item.
                        ProcessExecutionOrder = ProcessExecutionOrder.Replace("--tag=CPArchiving,", "")
                    End If
                End Using
            End Using
        End Using

        ' For example, "--tag=PreMigration,--tag=CPArchiving,--tag=Main" yields three runs in that
        ' order.
        ProcessTagArray = ProcessExecutionOrder.Split(CChar(","))

        For i As Integer = 0 To ProcessTagArray.Count - 1
            Dim strProcessMigrator As String
            strProcessMigrator = strArguments & ProcessTagArray.GetValue(i)
            WriteToLogFile(MainApp.msLogFile, "Processing " & ProcessTagArray.GetValue(i) & "...")
            ' A return of 1 means success, including the case where no migrations were found; any
            ' other value aborts the remaining tags.
            If ExecuteMigrator(strProcessMigrator, strLogFile, bSilent) <> 1 Then
                Environment.ExitCode = -1
                WriteToLogFile(strLogFile, "Importing Albezo SQL code failed.", False)
                WriteToLogFile(MainApp.msLogFile, "Exit Code:-1", False)
                Return -1
            End If
        Next

        WriteToLogFile(strLogFile, "Update [" & strDatabase & "] database completed successfully.", Not bSilent)
        WriteToLogFile(strLogFile, "Exit Code:" & Environment.ExitCode.ToString(), False)

        Return Environment.ExitCode

    End Function


    ''' <summary>
    ''' Returns 1 on success, or when the only error output is the no-migrations message, and -1
    ''' otherwise; the same value is stored in Environment.ExitCode. Exceptions are logged rather
    ''' than rethrown.
    ''' </summary>
    Public Function ExecuteMigrator(strArguments As String, strLogFile As String, Optional bSilent As Boolean = False) As Integer
        Try
            Using oProcess As Process = New Process

                Dim strFMPackage As String
                strFMPackage = AppSetting("FMPackage")

                'create new Process object to run migrator
                If Not String.IsNullOrEmpty(strFMPackage) Then
                    ' FMPackage is appended directly to the startup path, so it needs a leading
                    ' backslash, e.g. "\Tools\migrate.exe".
                    oProcess.StartInfo.FileName = Application.StartupPath & strFMPackage
                Else
                    oProcess.StartInfo.FileName = Application.StartupPath & "\Tools\migrate.exe"
                End If

                If Not File.Exists(oProcess.StartInfo.FileName) Then
                    WriteToLogFile(strLogFile, "Could not find migrate.exe under folder: " & Application.StartupPath, Not bSilent)
                    Environment.ExitCode = -1
                    Return -1
                End If

                oProcess.StartInfo.CreateNoWindow = True                'dont display a new window
                oProcess.StartInfo.UseShellExecute = False              'must be false for I/O redirection
                oProcess.StartInfo.RedirectStandardOutput = True        'redirect i/o to the
                oProcess.StartInfo.RedirectStandardError = True         '  Process object
                ' The working directory is the folder of FMPackage, found by removing
                ' "migrate.exe" from it; when FMPackage is empty, this is just the startup path.
                oProcess.StartInfo.WorkingDirectory = Application.StartupPath & strFMPackage.Replace("migrate.exe", "")
                oProcess.StartInfo.Arguments = strArguments             'pass in command line arguments

                oProcess.Start()

                'create new instances of my class (there are two instances of MyStreamReader because
                'we need to create two instances and two threads ONE if each for StandardOutput and StandardError)
                Dim processOutputReader As MyStreamReader
                Dim processErrorReader As MyStreamReader

                ' Each stream is read on its own thread so that a child filling one pipe buffer
                ' cannot block while the parent waits on the other.
                processOutputReader = New MyStreamReader(oProcess.StandardOutput)           'instantiate one of those classes for Output
                processErrorReader = New MyStreamReader(oProcess.StandardError)             'instantiate another for Errors/warnings

                'create/start the threads to run the stream readers (at this line, both threads are running)
                Dim processOutpultReaderThread As Thread = New Thread(AddressOf processOutputReader.Go)
                Dim processErrorReaderThread As Thread = New Thread(AddressOf processErrorReader.Go)
                processOutpultReaderThread.Start()
                processErrorReaderThread.Start()

                'Because both threads must be running at the same time, they must be joined to this (the main) thread
                'for synchronization
                processOutpultReaderThread.Join()
                processErrorReaderThread.Join()                             'Join the threads to the primary thread

                ' This is reached only after both readers have seen the end of their streams, and
                ' it makes ExitCode available for the check below.
                oProcess.WaitForExit()

                Dim strOutput As String = processOutputReader.Text
                Dim strErrors As String = processErrorReader.Text

                WriteToLogFile(strLogFile, strOutput, False)

                If (strErrors.Length > 0) Or (oProcess.ExitCode <> 0) Then

                    ' Only an exact match counts as success: this message with a trailing CRLF and
                    ' nothing else.
                    If strErrors = "!!! No migrations found" & vbCrLf Then
                        Environment.ExitCode = 1
                    Else
                        Environment.ExitCode = -1
                    End If

                    If strErrors.Contains("!!!") Then
                        ' Keeps only the text from the last "!!!" marker onward, e.g. "warn... !!!
                        ' Error X" logs "!!! Error X".
                        strErrors = strErrors.Substring(strErrors.LastIndexOf("!!!"))
                    End If
                    ' Nothing to apply is no error: no message box for it (a silent run must not stop on one).
                    WriteToLogFile(strLogFile, strErrors, CBool(IIf(Environment.ExitCode = 1, False, Not bSilent)))
                Else
                    Environment.ExitCode = 1
                End If
            End Using
        Catch ex As Exception
            Environment.ExitCode = -1
            WriteToLogFile(strLogFile, ex.Message, Not bSilent)
        End Try

        Return Environment.ExitCode

    End Function

    Private Function AppSetting(ByVal Key As String) As String
        ' Only the first value of a key is used. An empty value shows a message box but is still
        ' returned, while a missing key makes GetValues return Nothing, so the index throws.
        If String.IsNullOrEmpty(ConfigurationManager.AppSettings.GetValues(Key)(0)) Then MessageBox.Show("Invalid App.Config key:" & Key)

        Return ConfigurationManager.AppSettings.GetValues(Key)(0)
    End Function

End Module

''' <summary>
''' Wraps one StreamReader so that its whole content can be read on a separate thread; Text stays
''' Nothing until Go finishes, so it must be read only after that thread is joined.
''' </summary>
Class MyStreamReader
    Private _sr As StreamReader = Nothing

    Private _text As String = Nothing
    Public ReadOnly Property Text() As String
        Get
            Return _text
        End Get
    End Property

    Public Sub New(ByVal sr As StreamReader)
        _sr = sr
    End Sub

    Public Sub Go()
        ' Blocks until the child process closes this pipe, then keeps everything it wrote.
        _text = _sr.ReadToEnd()
    End Sub
End Class
