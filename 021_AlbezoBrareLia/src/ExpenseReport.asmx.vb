Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Albezo.CysaLia
Imports System.Diagnostics
Imports System.Reflection
Imports Albezo.CommonServices


''' <summary>
''' This namespace URI appears in the WSDL and in every SOAP message, so changing it breaks
''' clients generated against it.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://albezo.com/albezo/BrareLia/ExpenseReport")> _
Public Class ExpenseReport
    Inherits WSBase
    ''' <summary>
    ''' This is a field but is set to Nothing in each method's Finally, so no API object
    ''' outlives a call.
    ''' </summary>
    Private apiObj As ApiExpenseReport

#Region " Web Services Designer Generated Code"

    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()
    End Sub

    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region "Web Methods"
    ''' <summary>
    ''' PROD-69544. Return a list of all expense reports with a status of “Approved”
    '''     and with Batched flag set to BatchedFalse. 
    ''' </summary>
    <WebMethodAttribute()> _
    Public Function GetExpenseReports(ByVal bBatched As Boolean) As WSDataSet
        Dim wsDs As New WSDataSet
        Dim e As System.Exception
        ' Records the calling method so that logged errors name the web method that raised
        ' them.
        mWSEx.SetSource(New Diagnostics.StackFrame)
        Try
            apiObj = New ApiExpenseReport
            apiObj.CPConnection = getConnection()
            wsDs.value = apiObj.GetExpenseReports(bBatched)
            ' The API reports its failures through CPException rather than by throwing, so
            ' they must be copied here or the caller never sees them.
            mWSEx.CopyError(apiObj.CPException, False)
        Catch e
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            ' This runs in Finally so the returned object carries every error collected,
            ' whether it came from the API or was thrown.
            wsDs.WSException.CopyError(mWSEx, False)
            ' Logs are written last so they include errors from both the Try and the Catch
            ' paths.
            mWSEx.WriteLogs(False)
        End Try
        Return wsDs
    End Function
    ''' <summary>
    ''' PROD-79075. Retrieve a single expense report by validating the input parameter
    '''     of expense report id.
    ''' </summary>
    ''' <param name="ExpenseReportId">Unique identifer for the expense report.</param>
    <WebMethodAttribute()> _
    Public Function GetExpenseReport(ByVal ExpenseReportId As String) As WSExpenseReport
        Dim wsOut As New WSExpenseReport
        Dim e As System.Exception
        mWSEx.SetSource(New Diagnostics.StackFrame)
        Try
            'Check for appropriate parameters
            If Not COMUtility.IsValidId(ExpenseReportId, True) Then
                ' Code -7 with this message is the same invalid-id error that
                ' MarkExpenseReportAsBatched reports.
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")
            End If
            apiObj = New ApiExpenseReport
            apiObj.CPConnection = getConnection()
            wsOut.value = apiObj.GetExpenseReport(ExpenseReportId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch e
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            wsOut.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return wsOut
    End Function
    ''' <summary>
    ''' PROD-120556. Given an expense report id, mark the tag in the doc to Batched = -1.
    ''' </summary>
    ''' <param name="ExpenseReportId">Unique expense report id that will be marked as batched.</param>
    ''' <returns>1 if succeed, 0 or negative value if failed.</returns>
    <WebMethodAttribute()> _
    Public Function MarkExpenseReportAsBatched(ByVal ExpenseReportId As String) As WSInt32
        Dim wsOut As New WSInt32
        Dim e As System.Exception
        mWSEx.SetSource(New Diagnostics.StackFrame)
        Try
            'Check for appropriate parameters
            If Not COMUtility.IsValidId(ExpenseReportId, True) Then
                wsOut.value = Base.UIBase.ErrorNumber.Missing_Invalid_Parameter
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")
            End If
            apiObj = New ApiExpenseReport
            apiObj.CPConnection = getConnection()
            wsOut.value = apiObj.MarkExpenseReportAsBatched(ExpenseReportId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch e
            mWSEx.CopyError(e, False)
        Finally
            apiObj = Nothing
            wsOut.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return wsOut
    End Function
#End Region

#Region "Returns"
    ''' <summary>
    ''' This wraps the report for the SOAP response, and WSException, which comes from
    ''' WSReturnBase, carries any errors to the client.
    ''' </summary>
    Public Class WSExpenseReport
        Inherits WSReturnBase
        Private _value As ApiExpenseReport
        Public Property value() As ApiExpenseReport
            Get
                Return _value
            End Get
            Set(ByVal Value As ApiExpenseReport)
                _value = Value
            End Set
        End Property
    End Class
#End Region

End Class
