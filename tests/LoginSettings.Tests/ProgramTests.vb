Imports System.IO

Public Class ProgramTests

    ''' <summary>mono LoginSettings.exe: the application framework opens frmMain and waits for the user.</summary>
    <Fact>
    Public Sub TheProgramOpensItsMainForm()
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(Path.GetDirectoryName(GetType(Login_Settings.frmMain).Assembly.Location), "LoginSettings.exe") & """")
        info.UseShellExecute = False
        info.RedirectStandardError = True
        Using p As Process = Process.Start(info)
            Try
                Assert.False(p.WaitForExit(5000))
            Finally
                If Not p.HasExited Then p.Kill()
            End Try
            ' Mono's X11 driver now and then warns "Could not set X locale modifiers" under Xvfb: not the program's.
            Assert.Equal("", p.StandardError.ReadToEnd().Replace("Could not set X locale modifiers" & vbLf, ""))
        End Using
    End Sub

End Class
