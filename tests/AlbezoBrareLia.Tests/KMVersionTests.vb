Imports Xunit

''' <summary>KMVersion.asmx: a missing version object is answered with its own error, -1.</summary>
Public Class KMVersionTests

    <Fact>
    Public Sub KMUpdateVersionWithoutAVersionComesBackAsItsOwnError()
        Dim reply = Call_("KMVersion.asmx", "http://albezo.com/albezo/BrareLia/KMVersion", "KMUpdateVersion", "", "AttachUpdate", "false")
        Assert.Null(Value(reply, "faultstring"))
        Assert.Equal("-1", Value(reply, "Number"))
        Assert.Equal("General error.", Value(reply, "Message"))
    End Sub

End Class
