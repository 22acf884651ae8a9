Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Test helper: the forms' controls and private state, by name.</summary>
Friend Module FormAccess
    ''' <summary>
    ''' Instance members of any visibility, so both designer controls exposed as properties and
    ''' private fields are found; static members are not.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

    ''' <summary>
    ''' A misspelled name makes GetProperty return Nothing, and the call then throws
    ''' NullReferenceException instead of failing an assertion.
    ''' </summary>
    Public Function Ctl(Of T)(ByVal owner As Object, ByVal name As String) As T
        Return CType(owner.GetType().GetProperty(name, Flags).GetValue(owner), T)
    End Function

    Public Sub SetField(ByVal owner As Object, ByVal name As String, ByVal value As Object)
        owner.GetType().GetField(name, Flags).SetValue(owner, value)
    End Sub

    ''' <summary>
    ''' Each call makes a new GUID-named folder under the temp path, so tests never share files.
    ''' </summary>
    Public Function NewFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "LoginSettings.Tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function
End Module
