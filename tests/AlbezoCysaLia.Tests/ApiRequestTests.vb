Imports Xunit

''' <summary>
''' ApiRequest, as Request.asmx creates it: a new object reads its id, so a malformed id is refused
''' with the request's own error code before any lookup.
''' </summary>
Public Class ApiRequestTests

    <Fact>
    Public Sub GetById_OfANewRequestRefusesAMalformedId()
        Using request As New ApiRequest()
            Assert.Equal(CInt(ApiErrors.RequestRefErr), request.GetById("not-a-guid"))
        End Using
    End Sub

End Class
