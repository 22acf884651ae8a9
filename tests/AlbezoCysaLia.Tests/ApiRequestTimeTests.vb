Imports Xunit

''' <summary>
''' ApiRequestTime.Submit checks its arguments before the bulk submit reaches the database.
''' </summary>
Public Class ApiRequestTimeTests

    <Fact>
    Public Sub Submit_ReturnsTheArgumentErrorWithoutRunningTheBulkSubmit()
        Dim resourceId As String = "{6F9619FF-8B86-D011-B42D-00C04FC964FF}"

        Dim badResource As New ApiRequestTime()
        Assert.Equal(-7, badResource.Submit("not-a-guid", Today, Today))
        Assert.Equal(-7, badResource.CPException.Number)

        Dim reversed As New ApiRequestTime()
        Assert.Equal(-556, reversed.Submit(resourceId, Today, Today.AddDays(-1)))
        Assert.Equal(-556, reversed.CPException.Number)
    End Sub

End Class
