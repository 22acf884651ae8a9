Imports Xunit

''' <summary>Opportunity.asmx: an invalid id is answered with -7 in the reply, not with a SOAP fault.</summary>
Public Class OpportunityTests

    <Fact>
    Public Sub DeleteOfAnInvalidIdComesBackAsTheReplysError()
        Dim reply = Call_("Opportunity.asmx", "http://albezo.com/albezo/BrareLia/Opportunity", "Delete", "", "sId", "not an id")
        Assert.Null(Value(reply, "faultstring"))
        Assert.Equal("-7", Value(reply, "Number"))
    End Sub

End Class
