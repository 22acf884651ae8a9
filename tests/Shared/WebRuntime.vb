Imports System.Configuration
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Web

''' <summary>Test helper shared by the VB tests that reach System.Web outside a web host (linked into their projects).</summary>
Friend Module WebRuntime

    ''' <summary>
    ''' Starts System.Web's runtime, as a call that reaches HttpRuntime (its cache, a response, HttpUtility)
    ''' does. On Mono, the runtime puts its web configuration system in the place of the client one when it
    ''' starts, and outside a web host that one has no appSettings: the client system, which reads the test
    ''' assembly's config, is put back.
    ''' </summary>
    Friend Sub StartWebRuntime()
        Dim field As FieldInfo = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.Static Or BindingFlags.NonPublic)
        Dim clientSystem As Object = field?.GetValue(Nothing)
        RuntimeHelpers.RunClassConstructor(GetType(HttpRuntime).TypeHandle)
        If clientSystem IsNot Nothing Then field.SetValue(Nothing, clientSystem)
    End Sub

End Module
