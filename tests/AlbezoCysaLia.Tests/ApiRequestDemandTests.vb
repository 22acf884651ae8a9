Imports Xunit

''' <summary>
''' ApiRequestDemand.GetByRequestID: a malformed request id is refused before any lookup.
''' </summary>
Public Class ApiRequestDemandTests

    <Fact>
    Public Sub GetByRequestID_ReportsAMalformedId()
        Dim demand As New ApiRequestDemand()

        Assert.Equal(String.Empty, demand.GetByRequestID("not-a-guid"))
        Assert.Equal(-7, demand.CPException.Number)
    End Sub

End Class
