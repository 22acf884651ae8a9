Imports Xunit

''' <summary>Product.asmx: a missing product is answered in the reply; the currency list asks with the user's connection.</summary>
Public Class ProductTests

    Private Const ProductNs As String = "http://services.example/service/BrareLia/Product"
    Private Const User As String = "B2C3D4E5-F607-4B8C-9DAE-1F2A3B4C5D6F"

    <Fact>
    Public Sub AddTeamMemberWithoutAProductComesBackAsTheReplysError()
        Dim reply = Call_("Product.asmx", ProductNs, "AddTeamMember", "", "sResourceId", Guid.NewGuid().ToString())
        Assert.Null(Value(reply, "faultstring"))
        Assert.Equal("-1", Value(reply, "Number"))
    End Sub

    <Fact>
    Public Sub GetProdCurGoesOnWithTheLoggedInUsersConnection()
        Dim token As String = SiteHost.Site.LogIn("{" & User & "}", "web password", Date.Now)
        Dim reply = Call_("Product.asmx", ProductNs, "GetProdCur", UsernameToken(User, token), "sLang", "ENU")
        Assert.Null(Value(reply, "faultstring"))
        ' With the user's connection the list is asked of the data portal (no SQL Server here).
        Assert.StartsWith("DataPortal.Fetch failed", Value(reply, "Message"))
    End Sub

End Class
