Imports Xunit

''' <summary>Functions.asmx: a missing function description is answered with -10 in the reply.</summary>
Public Class FunctionsTests

    Private Const FunctionsNs As String = "http://albezo.com/albezo/BrareLia/Functions"

    <Theory>
    <InlineData("Add")>
    <InlineData("Update")>
    Public Sub MissingDescriptionComesBackAsTheReplysError(ByVal method As String)
        Dim reply = Call_("Functions.asmx", FunctionsNs, method, "")
        Assert.Null(Value(reply, "faultstring"))
        Assert.Equal("-10", Value(reply, "Number"))
    End Sub

End Class
