Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Threading.Tasks

''' <summary>The program as started from the command line (mono EncryptedSQLImporter.exe ...).</summary>
Public Class ProgramTests

    <Fact>
    Public Sub HelpPrintsTheUsage()
        ' "/?" prints the usage on standard output and then keeps the process alive behind a usage
        ' box.
        Using p As Process = Start("/?")
            Try
                Dim lines As New List(Of String)
                ' The usage box then waits for OK: the run is ended once the usage is printed.
                Dim reading As Task = Task.Run(
                    Sub()
                        ' The loop ends at end of stream or at the usage's last line, so the test
                        ' never waits on the box.
                        Do
                            Dim line As String = p.StandardOutput.ReadLine()
                            If line Is Nothing Then Exit Do
                            ' lines is filled on the task's thread and read on the test thread.
                            SyncLock lines
                                lines.Add(line)
                            End SyncLock
                            If line.Contains("[log=LOGFILE]") Then Exit Do
                        Loop
                    End Sub)
                Assert.True(reading.Wait(60000))
                Assert.Contains("  EncryptedSQLImporter [-?] DLL_file server=SERVER database=DATABASE", lines)
                Assert.Contains("            [userid=USER NAME] [password=PASSWORD] [log=LOGFILE]", lines)
            Finally
                ' The process never ends on its own while the box is open, so it is killed.
                If Not p.HasExited Then p.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub WithoutArgumentsTheFormWaitsForTheUser()
        Using p As Process = Start("")
            Try
                ' Still running after five seconds shows the form is waiting rather than failing
                ' at start.
                Assert.False(p.WaitForExit(5000))
            Finally
                If Not p.HasExited Then p.Kill()
            End Try
            ' Mono's X11 driver now and then warns "Could not set X locale modifiers" under Xvfb: not the program's.
            Assert.Equal("", p.StandardError.ReadToEnd().Replace("Could not set X locale modifiers" & vbLf, ""))
        End Using
    End Sub

    <Fact>
    Public Sub SilentRunChecksTheLoginAndEndsWithMinusOne()
        Dim log As String = Path.Combine(NewFolder(), "run.log")
        Dim dll As String = Path.Combine(Bin, MigrationDll)
        Using p As Process = Start("""" & dll & """ server=127.0.0.1,1 database=Albezo userid=sa log=""" & log & """")
            Assert.True(p.WaitForExit(60000))
            ' The program ends with -1. The operating system keeps only the low byte of the exit
            ' code, which reads back as 255.
            Assert.Equal(255, p.ExitCode)
        End Using
        Assert.Equal({"Password is required.", "Exit Code:-1"}, LogEntries(log))

        ' The login check connects to the server named (nothing listens on that port).
        Using p As Process = Start("""" & dll & """ server=127.0.0.1,1 database=Albezo userid=sa password=pw log=""" & log & """")
            Assert.True(p.WaitForExit(120000))
            Assert.Equal(255, p.ExitCode)
        End Using
        Dim logged As String() = LogEntries(log)
        Assert.Equal(4, logged.Length)
        Assert.Equal("Exit Code:-1", logged(3))
    End Sub

    <Fact>
    Public Sub AMissingPrevalidationSettingEndsTheRun()
        Dim dir As String = NewFolder()
        Dim exe As String = Path.Combine(dir, "EncryptedSQLImporter.exe")
        File.Copy(Path.Combine(Bin, "EncryptedSQLImporter.exe"), exe)
        ' A copy of the program beside its own config with empty appSettings, so the Prevalidation
        ' key cannot be read.
        File.WriteAllText(exe & ".config", "<configuration><appSettings /></configuration>")
        Dim log As String = Path.Combine(dir, "run.log")
        Using p As Process = Start("x.dll server=S database=D log=""" & log & """", exe)
            Assert.True(p.WaitForExit(60000))
            Assert.Equal(255, p.ExitCode)
        End Using
        ' Only the setting's error is logged, so the run stops there, before the nonexistent x.dll
        ' or server S is examined.
        Assert.Equal({"Could not get value of the key: Prevalidation", "Exit Code:-1"}, LogEntries(log))
    End Sub

    ''' <summary>The log's entries: the text after each line's time stamp.</summary>
    Private Shared Function LogEntries(ByVal log As String) As String()
        ' Only lines with a tab at index 19 count as entries, after a 19-character time stamp.
        ' Lines without one are dropped.
        Return File.ReadAllLines(log).Where(Function(l) l.Length > 20 AndAlso l(19) = vbTab).Select(Function(l) l.Substring(20)).ToArray()
    End Function

End Class
