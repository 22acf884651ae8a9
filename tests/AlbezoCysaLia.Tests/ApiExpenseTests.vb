Imports Xunit

''' <summary>
''' ApiExpense: the configurable-field code options of an expense go through 002's UDF transport to
''' the database that SQLSettings names (here a server that does not answer).
''' </summary>
Public Class ApiExpenseTests

    <Fact>
    Public Sub GetUDFCodeOptions_LeavesItsErrorInTheExpensesOwnErrorHolder()
        Dim api As New ApiExpense()
        api.CPConnection = ConnectedAsWebService()
        Dim holder As ApiException = api.CPException
        api.ExpenseId = "{6F9619FF-8B86-D011-B42D-00C04FC964FF}"

        Assert.ThrowsAny(Of Exception)(Function() api.GetUDFCodeOptions("ExpenseCode1"))

        ' The failure is read where every other call of the object puts its errors.
        Assert.Same(holder, api.CPException)
        Assert.True(api.CPException.HasError())
    End Sub

End Class
