Imports System.IO
Imports System.Reflection
Imports EncryptedSQLImporter

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Test helper: 026's modules (Friend) and files, the way the program reaches them.</summary>
Friend Module Importer
    Private Const Flags As BindingFlags = BindingFlags.Static Or BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

    Public ReadOnly Bin As String = Path.GetDirectoryName(GetType(Importer).Assembly.Location)
    Public Const MigrationDll As String = "Albezo.DatabaseServices.DBMigrations.dll"

    Private Function [Module](ByVal name As String) As Type
        Return GetType(frmImport).Assembly.GetType("EncryptedSQLImporter." & name)
    End Function

    Public Function Run(ByVal moduleName As String, ByVal method As String, ParamArray args As Object()) As Object
        Try
            Return [Module](moduleName).GetMethod(method, Flags).Invoke(Nothing, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Public Function MainField(ByVal name As String) As Object
        Return [Module]("MainApp").GetField(name, Flags).GetValue(Nothing)
    End Function

    Public Function Ctl(Of T)(ByVal owner As Object, ByVal name As String) As T
        Return CType(owner.GetType().GetProperty(name, Flags).GetValue(owner), T)
    End Function

    Public Function NewFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "EncryptedSQLImporter.Tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>A copy of a file of the test folder under another name, in a new folder.</summary>
    Public Function CopyAs(ByVal source As String, ByVal name As String) As String
        Dim target As String = Path.Combine(NewFolder(), name)
        File.Copy(Path.Combine(Bin, source), target)
        Return target
    End Function

    ''' <summary>
    ''' Runs SQLImpMain.ExecuteMigrator (silent) in an application domain of its own, whose config
    ''' holds the FMPackage given: the program reads the migrator under its folder
    ''' (Application.StartupPath), which here is the test runner's. No message box may show.
    ''' </summary>
    Public Function ExecuteMigratorWith(ByVal fmPackage As String, ByVal arguments As String, ByVal log As String) As Integer
        Dim config As String = Path.Combine(NewFolder(), "migrate.config")
        File.WriteAllText(config, "<configuration><appSettings><add key=""FMPackage"" value=""" & fmPackage & """ /></appSettings></configuration>")
        Dim domain As AppDomain = AppDomain.CreateDomain("ExecuteMigrator", Nothing, New AppDomainSetup With {.ApplicationBase = Bin, .ConfigurationFile = config})
        Try
            domain.SetData("arguments", {arguments, log})
            domain.DoCallBack(AddressOf ExecuteMigratorHere)
            ' A silent run shows no message box.
            Assert.Empty(CType(domain.GetData("messages"), String()))
            Return CInt(domain.GetData("result"))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Function

    Private Sub ExecuteMigratorHere()
        Dim arguments As String() = CType(AppDomain.CurrentDomain.GetData("arguments"), String())
        Using drv As New ModalDriver
            AppDomain.CurrentDomain.SetData("result", Run("SQLImpMain", "ExecuteMigrator", arguments(0), arguments(1), True))
            AppDomain.CurrentDomain.SetData("messages", drv.Messages.ToArray())
        End Using
    End Sub

    ''' <summary>Starts the program (mono EncryptedSQLImporter.exe) from the test folder.</summary>
    Public Function Start(ByVal arguments As String, Optional ByVal exe As String = Nothing) As Process
        Dim info As New ProcessStartInfo("mono", """" & If(exe, Path.Combine(Bin, "EncryptedSQLImporter.exe")) & """ " & arguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        info.WorkingDirectory = Bin
        Return Process.Start(info)
    End Function
End Module
