Imports ADODB
Imports Xunit

Public Class DatabaseTests

    ''' <summary>
    ''' A COM method hands its connection (an encrypted connection string) to COMUtils, which
    ''' decrypts it with the connection-string key and opens it over ADODB: the failure then comes
    ''' from SqlClient opening the server, with the parameters already built. A string encrypted
    ''' under another key never decrypts and never reaches a server.
    ''' </summary>
    <Fact>
    Public Sub EncryptedConnectionIsDecryptedAndOpened()
        Dim oExecutor As Object = CreateObject("CPUtility.Main")
        Dim avParameters(0) As Object
        avParameters(0) = New Object() {"p1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, "{00000000-0000-0000-0000-000000000001}"}

        Dim opened = Assert.ThrowsAny(Of Exception)(Function() oExecutor.Execute(Encrypt(ConnectionKey, UnreachableServer), "SELECT Name FROM Resources WHERE ResourceId = ?", avParameters))
        Assert.Contains("SqlClient Data Provider", opened.Message)

        ' So does a method that reads FOR XML output.
        Dim oTaxLink As Object = CreateObject("CPTax.TaxLink")
        Dim xmlRead = Assert.ThrowsAny(Of Exception)(Function() oTaxLink.LoadXMLbySP(Encrypt(ConnectionKey, UnreachableServer), "{00000000-0000-0000-0000-000000000004}", "XML_GetTaxLink"))
        Assert.Contains("SqlClient Data Provider", xmlRead.Message)

        Dim undecrypted = Assert.ThrowsAny(Of Exception)(Function() oExecutor.Execute(Encrypt("{ANOTHER-KEY}", UnreachableServer), "SELECT 1"))
        Assert.DoesNotContain("SqlClient Data Provider", undecrypted.Message)
    End Sub

    ''' <summary>
    ''' A TransactionHelper wrapped before its owner starts joins the owner when the wrapper
    ''' starts: the owner then opens its connection, here failing at the server.
    ''' </summary>
    <Fact>
    Public Sub AWrapperStartedBeforeItsOwnerOpensTheOwnersConnection()
        Dim tHelper As Type = GetType(Albezo.LegacyInterface.Executor).Assembly.GetType("Albezo.LegacyInterface.TransactionHelper", True)
        Dim oOwner As Object = Activator.CreateInstance(tHelper, "", Encrypt(ConnectionKey, UnreachableServer))
        Dim oWrapper As Object = Activator.CreateInstance(tHelper, oOwner, "")

        Assert.ThrowsAny(Of System.Data.SqlClient.SqlException)(Function() oWrapper.StartTransactionIfNotStarted())
    End Sub

    ''' <summary>
    ''' A call handed no connection falls back on the session's DSN, which outside a COM+ context
    ''' comes from the program's settings, and gets as far as opening it.
    ''' </summary>
    <Fact>
    Public Sub ACallWithoutAConnectionOpensTheSessionDsn()
        Dim opened = Assert.ThrowsAny(Of Exception)(Function() CreateObject("CPUtility.Main").Execute("", "SELECT 1"))
        Assert.Contains("SqlClient Data Provider", opened.Message)
    End Sub

    ''' <summary>
    ''' A text whose string cannot be read comes back empty from GetDString instead of raising.
    ''' </summary>
    <Fact>
    Public Sub DStringIsEmptyWhenItsStringCannotBeRead()
        Assert.Equal("", CreateObject("Globalization.GetString").GetDString("E", "Test", "12345", "x"))
    End Sub

    ''' <summary>
    ''' The checks the COM methods make before they reach the database.
    ''' </summary>
    <Fact>
    Public Sub ArgumentsAreCheckedBeforeTheDatabase()
        Dim oPortfolio As Object = CreateObject("CPPM.PortfolioManagement")
        Dim caption As Object = Nothing
        Assert.Equal(-1, oPortfolio.GetCodeTextCaptions(Nothing, "Project", "", caption, caption, caption, caption, caption, caption))
        Assert.Equal(-1, oPortfolio.IsCodeTextUnUsed(Nothing, "", "E", caption, caption, caption, caption, caption, caption))

        Dim oMain As Object = CreateObject("CPUtility.Main")
        Assert.Equal(-1, oMain.SPXML(Nothing, ""))
        Assert.Null(oMain.Execute(Nothing, ""))
        Assert.Null(oMain.ExecuteSP(Nothing, ""))
    End Sub

    ''' <summary>
    ''' The expense report readers hand their error code back through ErrorValue.
    ''' </summary>
    <Fact>
    Public Sub ExpenseReadersReportAMissingReportId()
        Dim oReport As Object = CreateObject("CPExpense.ExpenseReport")
        Dim errorValue As Integer = 0
        Assert.Null(oReport.GetExpensesOnReport(Nothing, "", errorValue))
        Assert.Equal(1, errorValue)
        errorValue = 0
        Assert.Null(oReport.GetCategoryGLAs(Nothing, "", errorValue))
        Assert.Equal(1, errorValue)
    End Sub

    ''' <summary>
    ''' BuildTree reads its rows from the session's database; when that fails it logs the error
    ''' and raises it to the caller.
    ''' </summary>
    <Fact>
    Public Sub BuildTreeRaisesWithoutItsRows()
        Dim oTree As Object = CreateObject("DesubmitTime.BuildTree")
        Dim noRows = Assert.ThrowsAny(Of Exception)(Function() oTree.LoadTreeViewByTypes("{00000000-0000-0000-0000-000000000001}", "{00000000-0000-0000-0000-000000000002}", "Client", 0, #1/1/2024#, #1/31/2024#))
        Assert.Contains("SqlClient Data Provider", noRows.Message)
    End Sub

    ''' <summary>
    ''' The import raises through its own error chain, each step adding its tag.
    ''' </summary>
    <Fact>
    Public Sub ImportReportsEachFailingStep()
        Dim oImport As Object = CreateObject("CPExportImport.Import")
        ' A customer field without "name!value" form.
        Dim badFields = Assert.ThrowsAny(Of Exception)(Function() oImport.ImportSingleCustomer("", "<import><customerfields>Name</customerfields></import>"))
        Assert.Contains("<ImportSingleCustomer>", badFields.Message)

        ' A file import starts by reading its field settings from the database.
        Dim noDatabase = Assert.ThrowsAny(Of Exception)(Function() oImport.ImportFile("", "", "{00000000-0000-0000-0000-000000000003}", 5, False, "127.0.0.1", "C"))
        Assert.Contains("<ImportFile>: <SubInit>", noDatabase.Message)
    End Sub

End Class
