Imports System.Collections.Generic
Imports System.Reflection

''' <summary>
''' Test helper: answers the modal windows that a click opens while the click runs, so that no
''' dialog is ever left open. A message box is read (Messages) and closed with its first button; a
''' file dialog is given the next queued path (or cancelled when none is queued); a form of the
''' program goes to the handler registered for its type (or is cancelled). Forms shown modeless are
''' left alone.
''' </summary>
Friend NotInheritable Class ModalDriver
    Implements IDisposable

    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
    Private ReadOnly _timer As New Timer With {.Interval = 50}
    ' Modal forms answered while shown, and the forms watched for hiding.
    Private ReadOnly _answered As New HashSet(Of Form)
    Private ReadOnly _watched As New HashSet(Of Form)
    Private ReadOnly _files As New Queue(Of String)
    Private ReadOnly _handlers As New Dictionary(Of Type, Action(Of Form))
    Public ReadOnly Messages As New List(Of String)

    Public Sub New()
        AddHandler _timer.Tick, AddressOf OnTick
        _timer.Start()
    End Sub

    Public Sub QueueFile(ByVal path As String)
        _files.Enqueue(path)
    End Sub

    Public Sub Handle(Of T As Form)(ByVal action As Action(Of T))
        _handlers(GetType(T)) = Sub(f) action(DirectCast(f, T))
    End Sub

    Private Sub OnTick(ByVal sender As Object, ByVal e As EventArgs)
        Dim open As New List(Of Form)
        For Each f As Form In Application.OpenForms
            If f.Visible AndAlso f.Modal AndAlso Not _answered.Contains(f) Then open.Add(f)
        Next
        For Each f As Form In open
            _answered.Add(f)
            ' A dialog's form may be shown again (a file dialog keeps its form): once hidden, it is
            ' answered again the next time.
            If _watched.Add(f) Then AddHandler f.VisibleChanged, Sub(s, a) If Not CType(s, Form).Visible Then _answered.Remove(CType(s, Form))
            Dim target As Form = f
            If _handlers.ContainsKey(f.GetType()) Then
                ' A form of the program may open further dialogs: its handler runs from the message
                ' loop, so that this timer goes on answering them.
                f.BeginInvoke(New MethodInvoker(Sub() _handlers(target.GetType())(target)))
            Else
                Answer(f)
            End If
        Next
    End Sub

    Private Sub Answer(ByVal f As Form)
        Dim t As Type = f.GetType()
        If t.FullName = "System.Windows.Forms.MessageBox+MessageBoxForm" Then
            Messages.Add(CStr(t.GetField("msgbox_text", Flags).GetValue(f)))
            CType(t.GetField("buttons", Flags).GetValue(f), Button())(0).PerformClick()
        ElseIf t.FullName.StartsWith("System.Windows.Forms.CommonDialog+") Then
            Dim dialog As Object = t.GetField("owner", Flags).GetValue(f)
            Dim fd As Type = GetType(FileDialog)
            If _files.Count > 0 Then
                CType(fd.GetField("fileNameComboBox", Flags).GetValue(dialog), ComboBox).Text = _files.Dequeue()
                CType(fd.GetField("openSaveButton", Flags).GetValue(dialog), Button).PerformClick()
            Else
                CType(fd.GetField("cancelButton", Flags).GetValue(dialog), Button).PerformClick()
            End If
        Else
            f.DialogResult = DialogResult.Cancel
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Stop()
        _timer.Dispose()
    End Sub
End Class
