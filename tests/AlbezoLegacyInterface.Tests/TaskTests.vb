''' <summary>
''' CPTask.Task: its results are 0 for success and anything else for an error.
''' </summary>
Public Class TaskTests

    Private Const TaskId As String = "{00000000-0000-0000-0000-000000000011}"
    Private Const ProjectId As String = "{00000000-0000-0000-0000-000000000012}"
    Private Const UserId As String = "{00000000-0000-0000-0000-000000000013}"

    ''' <summary>
    ''' A call that writes nothing (no columns to insert or update, or an id missing) reports
    ''' failure before it reaches the database.
    ''' </summary>
    <Xunit.Fact>
    Public Sub ACallThatWritesNothingReportsFailure()
        Dim oTask As Object = CreateObject("CPTask.Task")
        Xunit.Assert.Equal(-1, CInt(oTask.Add(Nothing, TaskId, "{00000000-0000-0000-0000-000000000014}", "{00000000-0000-0000-0000-000000000015}", ProjectId, UserId, 1)))
        Xunit.Assert.Equal(-1, CInt(oTask.Update(Nothing, TaskId, UserId)))
        Xunit.Assert.Equal(-1, CInt(oTask.Update(Nothing, "", UserId)))
        Xunit.Assert.Equal(-1, CInt(oTask.Delete(Nothing, ProjectId, TaskId, "", "1")))
    End Sub

End Class
