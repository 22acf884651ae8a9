Imports Xunit

''' <summary>Expense.asmx: a missing argument comes back as the error of the reply, not as a SOAP fault.</summary>
Public Class ExpenseTests

    Private Const ExpenseNs As String = "http://albezo.com/albezo/BrareLia/Expense"

    <Theory>
    <InlineData("Add", "sId", "")>
    <InlineData("CreateByXML", "sId", "")>
    <InlineData("UpdateByXML", "sExpenseId", "")>
    <InlineData("PopulateCreditCardTable", "sErrorXml", "")>
    Public Sub MissingArgumentComesBackAsTheReplysError(ByVal method As String, ByVal parameter As String, ByVal text As String)
        ' The argument checked first (sId's object, sXML, CreditCardTransactions) is left out.
        Dim reply = Call_("Expense.asmx", ExpenseNs, method, "", parameter, text)
        Assert.Null(Value(reply, "faultstring"))
        Assert.Equal("true", Value(reply, "HaveErrors"))
    End Sub

End Class
