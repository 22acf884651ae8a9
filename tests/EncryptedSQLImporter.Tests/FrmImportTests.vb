Imports System.Data.SqlClient
Imports System.IO
Imports System.Linq
Imports EncryptedSQLImporter

''' <summary>frmImport as the user works it, and the package steps it starts.</summary>
Public Class FrmImportTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance of this class for each test and disposes it afterwards, so
    ''' every test starts with the exit code back at 0 even when the code under test set it to -1.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The code sets the process exit code; the test runner's own stays as it was.
        Environment.ExitCode = 0
    End Sub

    <Fact>
    Public Sub PickingTheMigrationFileChecksItsNameAndVersion()
        ' good keeps the migration file's name. otherName is the same file under a wrong name.
        ' otherVersion carries the right name but is a different assembly, so the name check
        ' passes and the version check fails.
        Dim good As String = CopyAs(MigrationDll, MigrationDll)
        Dim otherName As String = CopyAs(MigrationDll, "Other.dll")
        Dim otherVersion As String = CopyAs("xunit.abstractions.dll", MigrationDll)
        Using drv As New ModalDriver
            Using frm As New frmImport
                frm.Show()
                Dim info As Label = Ctl(Of Label)(frm, "lblDllInfo")
                Dim import As Button = Ctl(Of Button)(frm, "cmdImport")
                Dim browse As Button = Ctl(Of Button)(frm, "cmdSrcBrowse")

                ' The queued path answers the file dialog that cmdSrcBrowse opens, so the click
                ' runs without a user.
                drv.QueueFile(good)
                browse.PerformClick()
                Assert.Equal("Version: 1.0.0.0", info.Text)
                Assert.True(import.Enabled)
                ' The log path follows the chosen file: same folder and name, with a .log
                ' extension. The same value lands in MainApp's msLogFile field, which the later
                ' steps log to.
                Assert.Equal(Path.ChangeExtension(good, ".log"), Ctl(Of TextBox)(frm, "txtLogFile").Text)
                Assert.Equal(Path.ChangeExtension(good, ".log"), MainField("msLogFile"))

                drv.QueueFile(otherName)
                browse.PerformClick()
                Assert.Equal("Error: The migration file name is invalid.", info.Text)
                Assert.False(import.Enabled)

                drv.QueueFile(otherVersion)
                browse.PerformClick()
                Assert.Equal("Error: The migration file version(" & FileVersionInfo.GetVersionInfo(otherVersion).FileVersion & ") is invalid.", info.Text)
                Assert.False(import.Enabled)
                ' All three outcomes are reported only through lblDllInfo; none of them raises a
                ' message box.
                Assert.Empty(drv.Messages)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub StartUpdateRefusesEmptyFieldsAndLogsBesideTheMigrationFile()
        Dim dll As String = CopyAs(MigrationDll, MigrationDll)
        Dim log As String = Path.ChangeExtension(dll, ".log")
        Using drv As New ModalDriver
            Using frm As New frmImport
                frm.Show()
                drv.QueueFile(dll)
                Ctl(Of Button)(frm, "cmdSrcBrowse").PerformClick()

                ' The first click has an empty source field. The second has the file but no server
                ' name. Each is refused with its own message box.
                Ctl(Of TextBox)(frm, "txtSrcFile").Text = ""
                Ctl(Of Button)(frm, "cmdImport").PerformClick()
                Ctl(Of TextBox)(frm, "txtSrcFile").Text = dll
                Ctl(Of Button)(frm, "cmdImport").PerformClick()

                Assert.Equal({"The migration file name is empty.", "SQL server name is required."}, drv.Messages)
                ' Substring(20) drops each line's 19-character time stamp and its tab. The two
                ' refusals are followed by a single exit-code entry.
                Assert.Equal({"The migration file name is empty.", "SQL server name is required.", "Exit Code:-1"},
                             File.ReadAllLines(log).Select(Function(l) l.Substring(20)))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub StartUpdateWithWindowsLoginAsksForNoUserIdAndConnects()
        Dim dll As String = CopyAs(MigrationDll, MigrationDll)
        Using drv As New ModalDriver
            Using frm As New frmImport
                frm.Show()
                drv.QueueFile(dll)
                Ctl(Of Button)(frm, "cmdSrcBrowse").PerformClick()
                Ctl(Of TextBox)(frm, "txtServerName").Text = "127.0.0.1,1"
                Ctl(Of TextBox)(frm, "txtDatabase").Text = "Albezo"
                ' The Windows login option leaves the user id empty on purpose. The click must
                ' then get past the user id check and reach the connection.
                Ctl(Of RadioButton)(frm, "RadioButtonNTLM").Checked = True
                Ctl(Of Button)(frm, "cmdImport").PerformClick()

                ' No SQL Server answers here: the message is the connection's error.
                Assert.NotEqual("User Id is required.", Assert.Single(drv.Messages))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub InitPackageChecksThePackageThenConnects()
        Dim log As String = Path.Combine(NewFolder(), "init.log")
        Dim init As Func(Of String, Object) = Function(file) Run("SQLImpMain", "InitPackage", "127.0.0.1,1", "Albezo", "sa", "pw", file, log, True, "SQLImport", True)
        Dim otherVersion As String = CopyAs("xunit.abstractions.dll", MigrationDll)

        ' A fresh folder is empty, so this path names a file that does not exist.
        Assert.Equal(-1, init(Path.Combine(NewFolder(), MigrationDll)))
        Assert.Equal(-1, init(CopyAs(MigrationDll, "Other.dll")))
        Assert.Equal(-1, init(otherVersion))
        ' A failed check also sets the process exit code; Dispose puts it back.
        Assert.Equal(-1, Environment.ExitCode)
        Assert.Equal({"Error: Can not find the migration file.", "Exit Code:-1",
                      "Error: This is not a valid migration file for this release.", "Exit Code:-1",
                      "Error: The migration file version(" & FileVersionInfo.GetVersionInfo(otherVersion).FileVersion & ") is invalid.", "Exit Code:-1"},
                     File.ReadAllLines(log).Select(Function(l) l.Substring(20)))

        ' A package that passes goes to the database for ServerSettings.ISArcDB.
        Assert.Throws(Of SqlException)(Sub() init(Path.Combine(Bin, MigrationDll)))
    End Sub

    <Fact>
    Public Sub ExecuteMigratorRunsToolsMigrateExe()
        Dim log As String = Path.Combine(NewFolder(), "migrate.log")
        Dim arguments As String = " --conn ""server=127.0.0.1,1;uid=sa;pwd= pw;database=Albezo;Connect Timeout=2"" --timeout=30 --provider SqlServer2016 --assembly """ & Path.Combine(Bin, MigrationDll) & """ "

        ' The runner's folder (Application.StartupPath here) has no Tools\migrate.exe.
        Assert.Equal(-1, ExecuteMigratorWith("\Tools\migrate.exe", arguments & "--tag=CPScript", log))
        ' The first entry, after its 20-character stamp, names the folder where the tool was
        ' looked for.
        Assert.StartsWith("Could not find migrate.exe under folder: ", File.ReadAllLines(log)(0).Substring(20))

        ' FMPackage pointed from there to the tool beside these tests.
        Dim tool As String = String.Concat(Enumerable.Repeat("/..", Application.StartupPath.Split("/"c).Length)) & Bin & "/Tools/migrate.exe"
        ' A tag matching no migration makes the tool end with 1 and log "!!! No migrations found".
        ' A CPScript run against the dead port ends with -1.
        Assert.Equal(1, ExecuteMigratorWith(tool, arguments & "--tag=NoSuchTag", log))
        Assert.Contains(vbTab & "!!! No migrations found", File.ReadAllText(log))
        Assert.Equal(-1, ExecuteMigratorWith(tool, arguments & "--tag=CPScript", log))
        Assert.Equal(-1, Environment.ExitCode)
        Dim text As String = File.ReadAllText(log)
        ' The text after the log's last tab is the tool's own error line, which starts with "!!!
        ' ".
        Assert.StartsWith("!!! ", text.Substring(text.LastIndexOf(vbTab) + 1))
    End Sub

End Class
