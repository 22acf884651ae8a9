Imports Xunit

''' <summary>Resource.asmx: argument errors come back in the reply the method returns.</summary>
Public Class ResourceTests

    Private Const ResourceNs As String = "http://albezo.com/albezo/BrareLia/Resource"

    ''' <summary>
    ''' Three bad arguments: an id that is not a GUID, an empty id and empty XML; each expects -7.
    ''' </summary>
    <Theory>
    <InlineData("Delete", "sId", "not an id")>
    <InlineData("Exists", "sId", "")>
    <InlineData("SetPropertiesByXml", "sXML", "")>
    Public Sub InvalidArgumentComesBackAsTheReplysError(ByVal method As String, ByVal parameter As String, ByVal text As String)
        ' No token is sent, yet -7 comes back rather than -25: arguments are checked first.
        Dim reply = Call_("Resource.asmx", ResourceNs, method, "", parameter, text)
        Assert.Null(Value(reply, "faultstring"))
        Assert.Equal("-7", Value(reply, "Number"))
    End Sub

End Class
