Imports System.IO
Imports Xunit

' The tests share the process-wide event log setting and AldaNo's module state: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Points Mono's event log at a fresh local store (MONO_EVENTLOG_TYPE=local:folder) and reads back
''' what was written there.
''' </summary>
Friend Class EventLogStore
    Implements IDisposable

    Friend ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "AldaNoTests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly mPrevious As String = Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE")

    Friend Sub New()
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Folder)
    End Sub

    Friend ReadOnly Property Text As String
        Get
            If Not Directory.Exists(Folder) Then Return String.Empty
            Return String.Join(vbLf, Directory.GetFiles(Folder, "*.log", SearchOption.AllDirectories).Select(Function(f) File.ReadAllText(f)))
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", mPrevious)
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
    End Sub

End Class
