Imports Xunit

''' <summary>
''' One web method of each service area, as a client calls it: every one asks WSBase.getConnection
''' for its connection. Without a logged-in user's token there is none (-25, "No connection to the
''' database."); with one, the call goes on to its API object, which reaches its data access (no SQL
''' Server here) or answers by itself.
''' </summary>
Public Class ServiceAreaTests

    Private Const User As String = "6A1C2D3E-4F50-4A7B-8C9D-0E1F2A3B4C5D"
    Private Const SomeId As String = "7B2D3E4F-5061-4B8C-9DAE-1F2A3B4C5D6E"

    <Theory>
    <InlineData("ApiCustomer.asmx", "http://albezo.com/albezo/BrareLia/Customer", "Exists", "sId")>
    <InlineData("Contact.asmx", "http://albezo.com/albezo/BrareLia/Contact", "Exists", "sId")>
    <InlineData("Engagement.asmx", "http://webservices.example/BrareLia/Engagement", "Exists", "sId")>
    <InlineData("Opportunity.asmx", "http://albezo.com/albezo/BrareLia/Opportunity", "GetCustomers", "sSearchString")>
    <InlineData("Project.asmx", "http://albezo.com/albezo/BrareLia/Project", "GetById", "sId")>
    <InlineData("Task.asmx", "http://vendor.example/BrareLia/Task", "GetById", "sId")>
    <InlineData("TaskAssignment.asmx", "http://albezo.com/albezo/BrareLia/TaskAssignment", "GetById", "sId")>
    <InlineData("Resource.asmx", "http://albezo.com/albezo/BrareLia/Resource", "Exists", "sId")>
    <InlineData("Time.asmx", "http://timeservice.example/webservice/BrareLia/Time", "GetById", "TimeId")>
    <InlineData("BrareLia.asmx", "http://vendor.example/BrareLia/RequestTime", "GetXMLStructure", "")>
    <InlineData("Request.asmx", "http://albezo.com/albezo/BrareLia/Request", "Exists", "sRequestId")>
    <InlineData("Expense.asmx", "http://albezo.com/albezo/BrareLia/Expense", "Exists", "sId")>
    <InlineData("Invoice.asmx", "http://albezo.com/albezo/BrareLia/Invoice", "GetInvoice", "sInvoiceNumber")>
    <InlineData("Product.asmx", "http://services.example/service/BrareLia/Product", "GetProductIdByName", "sName")>
    <InlineData("KnowledgeManagement.asmx", "http://albezo.com/albezo/BrareLia/KnowledgeManagement", "GetCPLinkList", "sRefType")>
    <InlineData("Functions.asmx", "http://albezo.com/albezo/BrareLia/Functions", "GetFunction", "sFunctionId")>
    Public Sub WebMethodTakesItsConnectionFromTheLoggedInUser(ByVal asmx As String, ByVal ns As String, ByVal method As String, ByVal parameter As String)
        Dim args As String() = If(parameter.Length = 0, New String() {}, New String() {parameter, SomeId})

        Dim anonymous = Call_(asmx, ns, method, "", args)
        Assert.Equal("-25", Value(anonymous, "Number"))

        Dim token As String = SiteHost.Site.LogIn("{" & User & "}", "web password", Date.Now)
        Dim loggedIn = Call_(asmx, ns, method, UsernameToken(User, token), args)
        Assert.Null(Value(loggedIn, "faultstring"))
        Assert.NotEqual("-25", Value(loggedIn, "Number"))
        Assert.EndsWith("." & method, Value(loggedIn, "Source"))
    End Sub

End Class
