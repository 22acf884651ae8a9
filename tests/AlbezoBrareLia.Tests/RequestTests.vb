Imports Xunit

''' <summary>Request.asmx: a missing XML argument comes back as the error of the reply, not as a SOAP fault.</summary>
Public Class RequestTests

    Private Const RequestNs As String = "http://albezo.com/albezo/BrareLia/Request"

    <Theory>
    <InlineData("CreateByXML", "sId")>
    <InlineData("UpdateByXML", "sRequestId")>
    Public Sub MissingXmlComesBackAsTheReplysError(ByVal method As String, ByVal parameter As String)
        Dim reply = Call_("Request.asmx", RequestNs, method, "", parameter, "")
        Assert.Null(Value(reply, "faultstring"))
        Assert.Equal("true", Value(reply, "HaveErrors"))
        Assert.Equal("-1", Value(reply, "Number"))
    End Sub

End Class
