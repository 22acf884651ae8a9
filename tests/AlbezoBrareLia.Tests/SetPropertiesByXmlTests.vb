Imports Xunit

''' <summary>
''' SetPropertiesByXml of the Customer, Contact, ResourceAddress, ResourcePayroll and ResourceRate
''' services: the errors of the call come back in the reply it returns.
''' </summary>
Public Class SetPropertiesByXmlTests

    <Theory>
    <InlineData("ApiCustomer.asmx", "Customer", "SetPropertiesByXml", False)>
    <InlineData("Contact.asmx", "Contact", "SetPropertiesByXml", False)>
    <InlineData("ResourceAddress.asmx", "ResourceAddress", "SetPropertiesByXML", True)>
    <InlineData("ResourcePayroll.asmx", "ResourcePayroll", "SetPropertiesByXML", True)>
    <InlineData("ResourceRate.asmx", "ResourceRate", "SetPropertiesByXML", True)>
    Public Sub EmptyXmlComesBackWithItsError(ByVal asmx As String, ByVal service As String, ByVal method As String, ByVal takesInitialize As Boolean)
        Dim args As String() = If(takesInitialize, {"sXML", "", "bNotInitialize", "false"}, {"sXML", ""})
        Dim reply = Call_(asmx, "http://albezo.com/albezo/BrareLia/" & service, method, "", args)
        Assert.Equal("true", Value(reply, "HaveErrors"))
        Assert.Equal("-7", Value(reply, "Number"))
    End Sub

End Class
