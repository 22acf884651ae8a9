Imports Xunit

''' <summary>The WCF services over basicHttpBinding (WCF/*.svc): each hands on to its .asmx class.</summary>
Public Class WcfTests

    <Fact>
    Public Sub WcfServicesAnswerAndDelegateToTheWebServiceClasses()
        Dim version = CallWcf("WSLogin.svc", "http://albezo.com/albezo/BrareLia/WSLogin", "IWSLogin", "GetVersion")
        Assert.StartsWith("Welcome to Albezo Web Service. Web Service version ", Value(version, "GetVersionResult"))

        ' basicHttpBinding carries no user for this contract: the customer service's Exists gets no connection.
        Dim exists = CallWcf("Customer.svc", "http://albezo.com/albezo/BrareLia/Customer", "ICustomer", "Exists", "sId", Guid.NewGuid().ToString())
        Assert.Equal("-25", Value(exists, "Number"))
        Assert.Equal("Albezo.BrareLia.Customer.Exists", Value(exists, "Source"))
    End Sub

End Class
