' Represents one expense report as a COM-visible object. Scalar properties hold the report header,
' and index-based properties hold parallel arrays of expense lines and GL account totals that grow
' as they are written. GetExpenseReport reads a report through the legacy ExpenseReport component
' and the Utility query helper, fills a fresh instance field by field, and returns it.
' GetExpenseReports lists reports by whether they appear in APIBatches, and
' MarkExpenseReportAsBatched adds a report to that table. Each public method clones mCPEx into a
' local cpEx, records failures there, then copies it back and writes logs in Finally, so callers
' read errors from the shared exception object rather than catching exceptions.
Option Explicit On

Imports ADODB

Imports CPTimeLib = Albezo.LegacyInterface
Imports CPTimeObjCollection = Albezo.LegacyInterface

''' <summary>
''' AutoDual exposes every public member to COM clients for both early and late binding. The Guid
''' here and the ClassId constant below carry the same text and must be kept equal so both identify
''' this class.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), System.Runtime.InteropServices.Guid("AEF46822-7044-4316-9007-7C03F201ABDF")> _
Public Class ApiExpenseReport
	Inherits APIBase
#Region "Class Sepecific Variables"
	Friend Const ClassId As String = "AEF46822-7044-4316-9007-7C03F201ABDF"

	''' <summary>
	''' Header fields, filled one to one from the ExpenseReport row and the name lookup in
	''' GetExpenseReport.
	''' </summary>
	Private msFinanceApproverId As String
	Private msFinanceApproverName As String
	Private msManagerId As String
	Private msManagerName As String
	Private msResourceId As String
	Private msResourceName As String
	Private msExpenseReportId As String
	Private mlExpenseReportNumber As Integer
	Private mdaResourceSubmissionDate As Date
	Private mdaManagerActionDate As Date
	Private mdaFinanceActionDate As Date
	''' <summary>
	''' These three hold the ReturnCash, ReturnedCurrency and ReturnedCurrencyAmount columns as
	''' read.
	''' </summary>
	Private mdReturnCash As Decimal
	Private msReturnedCurrency As String
	Private mdReturnedAmount As Decimal
	Private mExpenseTotal As Decimal
	Private msGlobalWorkgroupid As String
	Private msGlobalWorkgroupName As String
	Private msWorkgroupid As String
	Private msWorkgroupName As String
	Private msComments As String
	Private msEngagementId As String
	Private msEngagementName As String
	''' <summary>
	''' Holds the ExpenseReportStatusId column converted to a string, not a status name.
	''' </summary>
	Private msStatus As String
	Private mdAdvance As Decimal
	Private msCurrency As String

	''' <summary>
	''' The expense-line arrays are parallel: slot i in each describes the same row returned by
	''' GetExpensesOnReport. They start unallocated and grow only through their property setters.
	''' mlExpenseCount is assigned separately and is not checked against their sizes.
	''' </summary>
	Private mlExpenseCount As Integer
	Private msExpenseId() As String
	Private msDescription() As String
	''' <summary>
	''' Holds the amount derived in GetExpenseReport from exchange rate, unit price and quantity,
	''' not a stored column.
	''' </summary>
	Private mdExpenseAmount() As Decimal
	Private msExpenseCurrency() As String
	Private mdExpenseDate() As Date
	Private mBillable() As Boolean
	Private mReimbursable() As Boolean
	Private msProjectId() As String
	Private msCategoryId() As String
	Private msTypeid() As String
	Private mdQuantity() As Double
	Private mdPrice() As Decimal
	Private mdTaxAmount() As Decimal
	Private mdExchangeRate() As Decimal
	Private msProjectName() As String
	Private msCategoryName() As String
	Private msTypeName() As String

	''' <summary>
	''' The GLA arrays are parallel per row of GetCategoryGLAs, and mlGLACount is the number of rows
	''' written into them.
	''' </summary>
	Private mlGLACount As Integer
	Private msBillableGLAId() As String
	Private msNonBilableGLAId() As String
	Private msGLACode() As String
	Private msGLAIndex() As String
	Private msGLADescription() As String
	Private mGLABillable() As Boolean
	Private mGLAReimbursable() As Boolean
	Private mdGLAAmount() As Decimal
#End Region

#Region "Class initial, New, Let and Get Routines "

	''' <summary>
	''' Query helper created in initial() and replaced in MarkExpenseReportAsBatched.
	''' GetExpenseReports and GetExpenseReport use whichever instance is current.
	''' </summary>
	Private oUtility As CPTimeLib.Utility.Main

	Public Property EngagementId() As String
		Get
			EngagementId = msEngagementId
		End Get
		Set(ByVal Value As String)
			msEngagementId = Value
		End Set
	End Property

	''' <summary>
	''' After GetExpenseReport, valid indexes for the expense-line properties run from 0 to
	''' ExpenseCount - 1. With a count of 0 the arrays are unallocated, and any indexed read raises
	''' an error.
	''' </summary>
	Public Property ExpenseCount() As Integer
		Get
			ExpenseCount = mlExpenseCount
		End Get
		Set(ByVal Value As Integer)
			mlExpenseCount = Value
		End Set
	End Property

	Public Property GLACount() As Integer
		Get
			GLACount = mlGLACount
		End Get
		Set(ByVal Value As Integer)
			mlGLACount = Value
		End Set
	End Property

	Public Property ReportCurrency() As String
		Get
			ReportCurrency = msCurrency
		End Get
		Set(ByVal Value As String)
			msCurrency = Value
		End Set
	End Property

	Public Property EngagementName() As String
		Get
			EngagementName = msEngagementName
		End Get
		Set(ByVal Value As String)
			msEngagementName = Value
		End Set
	End Property

	Public Property WorkgroupName() As String
		Get
			WorkgroupName = msWorkgroupName
		End Get
		Set(ByVal Value As String)
			msWorkgroupName = Value
		End Set
	End Property
	Public Property GlobalWorkGroupName() As String
		Get
			GlobalWorkGroupName = msGlobalWorkgroupName
		End Get
		Set(ByVal Value As String)
			msGlobalWorkgroupName = Value
		End Set
	End Property

	Public Property Status() As String
		Get
			Status = msStatus
		End Get
		Set(ByVal Value As String)
			msStatus = Value
		End Set
	End Property

	''' <summary>
	''' As the Default property, obj(i) means obj.ExpenseId(i). The getter raises
	''' subscript-out-of-range if the array is unallocated or Index is past its end.
	''' </summary>
	Default Public Property ExpenseId(ByVal Index As Short) As String
		Get
			ExpenseId = msExpenseId(Index)
		End Get
		Set(ByVal Value As String)
			' If the array was never allocated, UBound raises error 9. The handler then allocates
			' one slot, and Resume Next continues with the assignment line. Otherwise an Index
			' past the upper bound resizes to exactly Index + 1 slots and keeps existing values,
			' so writing 0, 1, 2 in order gives sizes 1, 2, 3. Every indexed setter below follows
			' this scheme.
			On Error GoTo ExpenseId_Err
			If UBound(msExpenseId) < Index Then ReDim Preserve msExpenseId(Index)
			msExpenseId(Index) = Value
			Exit Property
ExpenseId_Err:
			' Only error 9 triggers a reallocation. Any other error is skipped by Resume Next
			' without changing the array.
			If Err.Number = 9 Then
				ReDim msExpenseId(0)
			End If
			Resume Next
		End Set
	End Property
	Public Property ExpReportTypeName(ByVal Index As Short) As String
		Get
			ExpReportTypeName = msTypeName(Index)
		End Get
		Set(ByVal Value As String)
			On Error GoTo ExpReportTypeName_Err
			If UBound(msTypeName) < Index Then ReDim Preserve msTypeName(Index)
			msTypeName(Index) = Value
			Exit Property
ExpReportTypeName_Err:
			If Err.Number = 9 Then
				ReDim msTypeName(0)
			End If
			Resume Next
		End Set
	End Property
	Public Property CategoryName(ByVal Index As Short) As String
		Get
			CategoryName = msCategoryName(Index)
		End Get
		Set(ByVal Value As String)
			On Error GoTo CategoryName_Err
			If UBound(msCategoryName) < Index Then ReDim Preserve msCategoryName(Index)
			msCategoryName(Index) = Value
			Exit Property
CategoryName_Err:
			If Err.Number = 9 Then
				ReDim msCategoryName(0)
			End If
			Resume Next
		End Set
	End Property

	Public Property ProjectName(ByVal Index As Short) As String
		Get
			ProjectName = msProjectName(Index)
		End Get
		Set(ByVal Value As String)
			On Error GoTo ProjectName_Err
			If UBound(msProjectName) < Index Then ReDim Preserve msProjectName(Index)
			msProjectName(Index) = Value
			Exit Property
ProjectName_Err:
			If Err.Number = 9 Then
				ReDim msProjectName(0)
			End If
			Resume Next
		End Set
	End Property
	Public Property ExpenseDate(ByVal Index As Short) As Date
		Get
			ExpenseDate = mdExpenseDate(Index)
		End Get
		Set(ByVal Value As Date)
			On Error GoTo ExpenseDate_Err
			If UBound(mdExpenseDate) < Index Then ReDim Preserve mdExpenseDate(Index)
			mdExpenseDate(Index) = Value
			Exit Property
ExpenseDate_Err:
			If Err.Number = 9 Then
				ReDim mdExpenseDate(0)
			End If
			Resume Next
		End Set
	End Property
	Public Property ExpenseReportId() As String
		Get
			ExpenseReportId = msExpenseReportId
		End Get
		Set(ByVal Value As String)
			msExpenseReportId = Value
		End Set
	End Property
	Public Property Comments() As String
		Get
			Comments = msComments
		End Get
		Set(ByVal Value As String)
			msComments = Value
		End Set
	End Property
	Public Property Description(ByVal Index As Short) As String
		Get
			Description = msDescription(Index)
		End Get
		Set(ByVal Value As String)
			On Error GoTo Description_Err
			If UBound(msDescription) < Index Then ReDim Preserve msDescription(Index)
			msDescription(Index) = Value
			Exit Property
Description_Err:
			If Err.Number = 9 Then
				ReDim msDescription(0)
			End If
			Resume Next
		End Set
	End Property
	Public Property Price(ByVal Index As Short) As Decimal
		Get
			Price = mdPrice(Index)
		End Get
		Set(ByVal Value As Decimal)
			On Error GoTo Price_Err
			If UBound(mdPrice) < Index Then ReDim Preserve mdPrice(Index)
			mdPrice(Index) = Value
			Exit Property
Price_Err:
			If Err.Number = 9 Then
				ReDim mdPrice(0)
			End If
			Resume Next
		End Set
	End Property
	Public Property ExchangeRate(ByVal Index As Short) As Decimal
		Get
			ExchangeRate = mdExchangeRate(Index)
		End Get
		Set(ByVal Value As Decimal)
			On Error GoTo ExchangeRate_Err
			If UBound(mdExchangeRate) < Index Then ReDim Preserve mdExchangeRate(Index)
			mdExchangeRate(Index) = Value
			Exit Property
ExchangeRate_Err:
			If Err.Number = 9 Then
				ReDim mdExchangeRate(0)
			End If
			Resume Next
		End Set
	End Property
	Public Property TaxAmount(ByVal Index As Short) As Decimal
		Get
			TaxAmount = mdTaxAmount(Index)
		End Get
		Set(ByVal Value As Decimal)
			On Error GoTo TaxAmount_Err
			If UBound(mdTaxAmount) < Index Then ReDim Preserve mdTaxAmount(Index)
			mdTaxAmount(Index) = Value
			Exit Property
TaxAmount_Err:
			If Err.Number = 9 Then
				ReDim mdTaxAmount(0)
			End If
			Resume Next
		End Set
	End Property
	Public Property Quantity(ByVal Index As Short) As Double
		Get
			Quantity = mdQuantity(Index)
		End Get
		Set(ByVal Value As Double)
			On Error GoTo Quantity_Err
			If UBound(mdQuantity) < Index Then ReDim Preserve mdQuantity(Index)
			mdQuantity(Index) = Value
			Exit Property
Quantity_Err:
			If Err.Number = 9 Then
				ReDim mdQuantity(0)
			End If
			Resume Next
		End Set
	End Property

	Public Property CategoryId(ByVal Index As Short) As String
		Get
			CategoryId = msCategoryId(Index)
		End Get
		Set(ByVal Value As String)
			On Error GoTo CategoryId_Err
			If UBound(msCategoryId) < Index Then ReDim Preserve msCategoryId(Index)
			msCategoryId(Index) = Value
			Exit Property
CategoryId_Err:
			If Err.Number = 9 Then
				ReDim msCategoryId(0)
			End If
			Resume Next
		End Set
	End Property
	Public Property TypeId(ByVal Index As Short) As String
		Get
			TypeId = msTypeid(Index)
		End Get
		Set(ByVal Value As String)
			On Error GoTo TypeId_Err
			If UBound(msTypeid) < Index Then ReDim Preserve msTypeid(Index)
			msTypeid(Index) = Value
			Exit Property
TypeId_Err:
			If Err.Number = 9 Then
				ReDim msTypeid(0)
			End If
			Resume Next
		End Set
	End Property
	Public Property ProjectId(ByVal Index As Short) As String
		Get
			ProjectId = msProjectId(Index)
		End Get
		Set(ByVal Value As String)
			On Error GoTo ProjectId_Err
			If UBound(msProjectId) < Index Then ReDim Preserve msProjectId(Index)
			msProjectId(Index) = Value
			Exit Property
ProjectId_Err:
			If Err.Number = 9 Then
				ReDim msProjectId(0)
			End If
			Resume Next
		End Set
	End Property
	Public Property ExpenseCurrency(ByVal Index As Short) As String
		Get
			ExpenseCurrency = msExpenseCurrency(Index)
		End Get
		Set(ByVal Value As String)
			On Error GoTo ExpenseCurrency_Err
			If UBound(msExpenseCurrency) < Index Then ReDim Preserve msExpenseCurrency(Index)
			msExpenseCurrency(Index) = Value
			Exit Property
ExpenseCurrency_Err:
			If Err.Number = 9 Then
				ReDim msExpenseCurrency(0)
			End If
			Resume Next
		End Set
	End Property
	Public Property ExpenseReportNumber() As Integer
		Get
			ExpenseReportNumber = mlExpenseReportNumber
		End Get
		Set(ByVal Value As Integer)
			mlExpenseReportNumber = Value
		End Set
	End Property
	Public Property ManagerId() As String
		Get
			ManagerId = msManagerId
		End Get
		Set(ByVal Value As String)
			msManagerId = Value
		End Set
	End Property
	''' <summary>
	''' Same growth scheme, applied to the GLA arrays that GetExpenseReport fills row by row.
	''' </summary>
	Public Property GLACode(ByVal Index As Short) As String
		Get
			GLACode = msGLACode(Index)
		End Get
		Set(ByVal Value As String)
			On Error GoTo GLACode_Err
			If UBound(msGLACode) < Index Then ReDim Preserve msGLACode(Index)
			msGLACode(Index) = Value
			Exit Property
GLACode_Err:
			If Err.Number = 9 Then
				ReDim msGLACode(0)
			End If
			Resume Next
		End Set
	End Property
	Public Property GLAAmount(ByVal Index As Short) As Decimal
		Get
			GLAAmount = mdGLAAmount(Index)
		End Get
		Set(ByVal Value As Decimal)
			On Error GoTo GLAAmount_Err
			If UBound(mdGLAAmount) < Index Then ReDim Preserve mdGLAAmount(Index)
			mdGLAAmount(Index) = Value
			Exit Property
GLAAmount_Err:
			If Err.Number = 9 Then
				ReDim mdGLAAmount(0)
			End If
			Resume Next
		End Set
	End Property
	Public Property GLABillable(ByVal Index As Short) As Boolean
		Get
			GLABillable = mGLABillable(Index)
		End Get
		Set(ByVal Value As Boolean)
			On Error GoTo GLABillable_Err
			If UBound(mGLABillable) < Index Then ReDim Preserve mGLABillable(Index)
			mGLABillable(Index) = Value
			Exit Property
GLABillable_Err:
			If Err.Number = 9 Then
				ReDim mGLABillable(0)
			End If
			Resume Next
		End Set
	End Property
	Public Property GLAReimbursable(ByVal Index As Short) As Boolean
		Get
			GLAReimbursable = mGLAReimbursable(Index)
		End Get
		Set(ByVal Value As Boolean)
			On Error GoTo GLAReimbursable_Err
			If UBound(mGLAReimbursable) < Index Then ReDim Preserve mGLAReimbursable(Index)
			mGLAReimbursable(Index) = Value
			Exit Property
GLAReimbursable_Err:
			If Err.Number = 9 Then
				ReDim mGLAReimbursable(0)
			End If
			Resume Next
		End Set
	End Property
	Public Property GLAIndex(ByVal Index As Short) As String
		Get
			GLAIndex = msGLAIndex(Index)
		End Get
		Set(ByVal Value As String)
			On Error GoTo GLAIndex_Err
			If UBound(msGLAIndex) < Index Then ReDim Preserve msGLAIndex(Index)
			msGLAIndex(Index) = Value
			Exit Property
GLAIndex_Err:
			If Err.Number = 9 Then
				ReDim msGLAIndex(0)
			End If
			Resume Next
		End Set
	End Property
	Public Property GLADescription(ByVal Index As Short) As String
		Get
			GLADescription = msGLADescription(Index)
		End Get
		Set(ByVal Value As String)
			On Error GoTo GLADescription_Err
			If UBound(msGLADescription) < Index Then ReDim Preserve msGLADescription(Index)
			msGLADescription(Index) = Value
			Exit Property
GLADescription_Err:
			If Err.Number = 9 Then
				ReDim msGLADescription(0)
			End If
			Resume Next
		End Set
	End Property
	Public Property Billable(ByVal Index As Short) As Boolean
		Get
			Billable = mBillable(Index)
		End Get
		Set(ByVal Value As Boolean)
			On Error GoTo Billable_Err
			If UBound(mBillable) < Index Then ReDim Preserve mBillable(Index)
			mBillable(Index) = Value
			Exit Property
Billable_Err:
			If Err.Number = 9 Then
				ReDim mBillable(0)
			End If
			Resume Next
		End Set
	End Property
	Public Property Reimbursable(ByVal Index As Short) As Boolean
		Get
			Reimbursable = mReimbursable(Index)
		End Get
		Set(ByVal Value As Boolean)
			On Error GoTo Reimbursable_Err
			If UBound(mReimbursable) < Index Then ReDim Preserve mReimbursable(Index)
			mReimbursable(Index) = Value
			Exit Property
Reimbursable_Err:
			If Err.Number = 9 Then
				ReDim mReimbursable(0)
			End If
			Resume Next
		End Set
	End Property
	''' <summary>
	''' Taken from the TotalExpenses column; it is not summed from the ExpenseAmount slots.
	''' </summary>
	Public Property ExpenseTotal() As Decimal
		Get
			ExpenseTotal = mExpenseTotal
		End Get
		Set(ByVal Value As Decimal)
			mExpenseTotal = Value
		End Set
	End Property
	''' <summary>
	''' Stores whatever value the caller supplies. It is not recomputed when Price, Quantity or
	''' ExchangeRate change.
	''' </summary>
	Public Property ExpenseAmount(ByVal Index As Short) As Decimal
		Get
			ExpenseAmount = mdExpenseAmount(Index)
		End Get
		Set(ByVal Value As Decimal)
			On Error GoTo ExpenseAmount_Err
			If UBound(mdExpenseAmount) < Index Then ReDim Preserve mdExpenseAmount(Index)
			mdExpenseAmount(Index) = Value
			Exit Property
ExpenseAmount_Err:
			If Err.Number = 9 Then
				ReDim mdExpenseAmount(0)
			End If
			Resume Next
		End Set
	End Property
	Public Property GlobalWorkgroupId() As String
		Get
			GlobalWorkgroupId = msGlobalWorkgroupid
		End Get
		Set(ByVal Value As String)
			msGlobalWorkgroupid = Value
		End Set
	End Property
	Public Property WorkgroupId() As String
		Get
			WorkgroupId = msWorkgroupid
		End Get
		Set(ByVal Value As String)
			msWorkgroupid = Value
		End Set
	End Property
	Public Property ManagerName() As String
		Get
			ManagerName = msManagerName
		End Get
		Set(ByVal Value As String)
			msManagerName = Value
		End Set
	End Property
	Public Property ResourceId() As String
		Get
			ResourceId = msResourceId
		End Get
		Set(ByVal Value As String)
			msResourceId = Value
		End Set
	End Property
	Public Property ResourceName() As String
		Get
			ResourceName = msResourceName
		End Get
		Set(ByVal Value As String)
			msResourceName = Value
		End Set
	End Property
	Public Property ResourceSubmissionDate() As Date
		Get
			ResourceSubmissionDate = mdaResourceSubmissionDate
		End Get
		Set(ByVal Value As Date)
			mdaResourceSubmissionDate = Value
		End Set
	End Property
	Public Property ManagerActionDate() As Date
		Get
			ManagerActionDate = mdaManagerActionDate
		End Get
		Set(ByVal Value As Date)
			mdaManagerActionDate = Value
		End Set
	End Property
	Public Property FinanceApproverId() As String
		Get
			FinanceApproverId = msFinanceApproverId
		End Get
		Set(ByVal Value As String)
			msFinanceApproverId = Value
		End Set
	End Property
	Public Property FinanceApproverName() As String
		Get
			FinanceApproverName = msFinanceApproverName
		End Get
		Set(ByVal Value As String)
			msFinanceApproverName = Value
		End Set
	End Property
	Public Property FinanceActionDate() As Date
		Get
			FinanceActionDate = mdaFinanceActionDate
		End Get
		Set(ByVal Value As Date)
			mdaFinanceActionDate = Value
		End Set
	End Property
	Public Property ReturnCash() As Decimal
		Get
			ReturnCash = mdReturnCash
		End Get
		Set(ByVal Value As Decimal)
			mdReturnCash = Value
		End Set
	End Property
	Public Property Advance() As Decimal
		Get
			Advance = mdAdvance
		End Get
		Set(ByVal Value As Decimal)
			mdAdvance = Value
		End Set
	End Property
	Public Property ReturnedCurrency() As String
		Get
			ReturnedCurrency = msReturnedCurrency
		End Get
		Set(ByVal Value As String)
			msReturnedCurrency = Value
		End Set
	End Property
	Public Property ReturnedAmount() As Decimal
		Get
			ReturnedAmount = mdReturnedAmount
		End Get
		Set(ByVal Value As Decimal)
			mdReturnedAmount = Value
		End Set
	End Property

	''' <summary>
	''' The exception object must exist before initial() runs, since every method clones it.
	''' initial() then supplies oUtility and the connection that the queries depend on.
	''' </summary>
	Public Sub New()
		MyBase.New()

		mCPEx = New ApiException
		initial()

	End Sub

	''' <summary>
	''' Adds the report id to APIBatches with batch type ExpenseReport, the server time and the
	''' connection's AlbezoUserId. Returns 0 on success, or a negative code: -234 for an empty id,
	''' -10 for a badly formed id, -373 when the id is already present, -1 for a caught exception,
	''' and CPERR_CONNECTION_NOT_VALID from the connection check.
	''' </summary>
	Public Function MarkExpenseReportAsBatched(ByVal ExpenseReportId As String) As Integer

		Dim RS As ADODB.Recordset
		' -9 is the starting value and remains the result when the insert returns no recordset.
		MarkExpenseReportAsBatched = -9
		Dim objStack As New System.Diagnostics.StackFrame
		' Errors go into this copy first, and Finally merges it back into mCPEx so every exit path
		' is logged once.
		Dim cpEx As ApiException = mCPEx.Clone()

		Try
			mCPEx.SetSource(objStack)
			'don't need a reference to the objStack after we set it, let it clear for performance.
			objStack = Nothing

			' The method stops with CPERR_CONNECTION_NOT_VALID whenever ValidateConnection returns
			' True.
			If mCPCon.ValidateConnection() Then
				MarkExpenseReportAsBatched = CPERR_CONNECTION_NOT_VALID
				cpEx.SetError(MarkExpenseReportAsBatched, "", True, "")
				Exit Try
			End If

			' A Nothing id throws here on .Length, and the Catch block turns that into -1.
			If ExpenseReportId.Length = 0 Then
				MarkExpenseReportAsBatched = -234
				cpEx.SetError(MarkExpenseReportAsBatched, "", True, "")
				Exit Try
			End If

			'validate that the id parameter is in the correct format
			If Not COMUtility.IsValidId(ExpenseReportId, True) Then
				MarkExpenseReportAsBatched = -10
				cpEx.SetError(MarkExpenseReportAsBatched, "", True, "")
				Exit Try
			End If

			' A fresh helper replaces the one made by initial(). Later calls to the other methods
			' on this object use this new instance.
			oUtility = New Albezo.LegacyInterface.Utility.Main

			' The lookup matches on ID alone, whatever the BatchType, so an id already batched
			' under any type yields -373 and nothing is inserted.
			RS = oUtility.Execute(mCPCon.ADOConnectionString, "Select ID from APIBatches WITH (NOLOCK) where ID = ?", "Id", ADODB.DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, ExpenseReportId)

			If RS IsNot Nothing Then
				If Not RS.EOF Then
					MarkExpenseReportAsBatched = -373
					cpEx.SetError(MarkExpenseReportAsBatched, "", False, "")
					Exit Try
				End If
			End If

			' Each parameter array gives name, ADO type, direction, size and value, in the order
			' of the three placeholders. The varchar size is Len("ExpenseReport") = 13, which fits
			' the literal exactly. BatchDate comes from the server's GetDate(), not from the
			' client clock.
			RS = oUtility.Execute(mCPCon.ADOConnectionString, "INSERT APIBatches(Id, BatchType, BatchDate, BatchedBy) VALUES(?,?,GetDate(),?)", New Object() {"Id", ADODB.DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, ExpenseReportId}, New String() {"Batchtype", CStr(ADODB.DataTypeEnum.adVarChar), CStr(ParameterDirectionEnum.adParamInput), CStr(Len("ExpenseReport")), "ExpenseReport"}, New String() {"UserId", CStr(ADODB.DataTypeEnum.adGUID), CStr(ParameterDirectionEnum.adParamInput), Nothing, mCPCon.AlbezoUserId})

			If RS Is Nothing Then Exit Try 'cperror set inside oUtility.Execute, which will come up in the finally blcok

			MarkExpenseReportAsBatched = 0

		Catch ex As System.Exception
			'Call a common error handler
			cpEx.CopyError(ex, True)
			' Any exception overrides whatever code was set before it.
			MarkExpenseReportAsBatched = -1

		Finally
			' Runs after Exit Try as well as after normal completion, so early validation failures
			' are also copied and logged.
			mCPEx.CopyError(cpEx, False)
			mCPEx.WriteLogs(False)
		End Try

	End Function

	''' <summary>
	''' Returns a DataSet whose table "NewTable" lists ExpenseReportId and ExpenseReportNumber of
	''' non-deleted reports, ordered by number. On any error the DataSet created at the start is
	''' returned empty.
	''' </summary>
	Public Function GetExpenseReports(ByVal Batched As Boolean) As DataSet

		Dim rs As ADODB.Recordset = New ADODB.Recordset
		Dim strBatched As String

		Dim objStack As New System.Diagnostics.StackFrame
		Dim cpEx As ApiException = mCPEx.Clone()
		Dim ds As New System.Data.DataSet

		Try
			mCPEx.SetSource(objStack)
			'don't need a reference to the objStack after we set it, let it clear for performance.
			objStack = Nothing

			' Exits with CPERR_CONNECTION_NOT_VALID whenever ValidateConnection returns True, as
			' the other methods do.
			If mCPCon.ValidateConnection() Then
				cpEx.SetError(CPERR_CONNECTION_NOT_VALID, "", True, "")
				Exit Try
			End If

			' Batched = True yields "... and ExpenseReportId in (select id ...)", and False
			' inserts "not " to give "not in". Only APIBatches rows with BatchType 'ExpenseReport'
			' count here, unlike the type-blind duplicate check in MarkExpenseReportAsBatched.
			strBatched = "SELECT ExpenseReportId, ExpenseReportNumber FROM ExpenseReport WITH (NOLOCK) " & _
			   "WHERE deleted = 0 and ExpenseReportId "
			If Not (Batched) Then
				strBatched = strBatched & "not "
			End If
			strBatched = strBatched & "in (select id from APIBatches WITH (NOLOCK) where BatchType = 'ExpenseReport') ORDER BY ExpenseReportNumber"

			' The SQL has no caller-supplied text, so it is run without parameters.
			rs = oUtility.Execute(mCPCon.ADOConnectionString, strBatched)
			If rs Is Nothing Then Exit Try 'cperror set inside oUtility.Execute, which will come up in the finally blcok
			ds = COMUtility.Recordset2DataSet(rs, "NewTable")
		Catch ex As System.Exception
			'Call a common error handler
			cpEx.CopyError(ex, True)
		Finally
			mCPEx.CopyError(cpEx, False)
			mCPEx.WriteLogs(False)
		End Try
		Return ds

	End Function

	''' <summary>
	''' Builds and returns a new ApiExpenseReport instead of filling Me; the calling instance only
	''' receives errors through mCPEx. Error codes are -234 for an empty id, -10 for a bad format,
	''' -235 for a missing report, and -236, -237 and -238 when the names, lines or GLA queries
	''' return nothing.
	''' </summary>
	Public Function GetExpenseReport(ByVal sExpenseReportid As String) As ApiExpenseReport


		Dim Index As Integer
		Dim rs As ADODB.Recordset
		Dim oExpRep As New Albezo.LegacyInterface.Expense.ExpenseReport
		' Created before the Try block so that even an early exit returns an object holding
		' initial() defaults rather than Nothing.
		Dim ExpRep As New ApiExpenseReport
		Dim gla As ADODB.Recordset
		' Short matches the indexed properties' parameter type. A report with more than 32767
		' lines overflows at i += 1, and the Catch block records that error.
		Dim i As Short = 0

		Dim objStack As New System.Diagnostics.StackFrame
		Dim cpEx As ApiException = mCPEx.Clone()

		Try
			mCPEx.SetSource(objStack)
			'don't need a reference to the objStack after we set it, let it clear for performance.
			objStack = Nothing

			If mCPCon.ValidateConnection() Then
				cpEx.SetError(CPERR_CONNECTION_NOT_VALID, "", True, "")
				Exit Try
			End If

			If sExpenseReportid.Length = 0 Then
				cpEx.SetError(-234, "", True, "")
				Exit Try
			End If

			'validate that the id parameter is in the correct format
			If Not COMUtility.IsValidId(sExpenseReportid, True) Then
				cpEx.SetError(-10, "", True, "")
				Exit Try
			End If

			' Header query. A Nothing recordset and an empty one both end with -235.
			rs = oExpRep.GetExpenseReport(mCPCon.ADOConnectionString, sExpenseReportid, False)
			If rs Is Nothing Then
				'cpEx was set in oUtl.Execute()
				cpEx.SetError(-235, "", False, "")
				Exit Try
			End If

			If Not rs.EOF Then
				' Replaces the placeholder. If a later query fails, the caller gets this instance
				' with the header filled but the names or lines incomplete.
				ExpRep = New ApiExpenseReport
				With ExpRep
					' Nullable columns pass through DBNull2Nothing before conversion. The id
					' columns and ExpenseReportNumber are cast directly, so a null in them throws
					' and is caught below.
					.Comments = CStr(COMUtility.DBNull2Nothing(rs.Fields("Comments").Value))
					.ExpenseReportId = CType(rs.Fields("ExpenseReportId").Value, String)
					.ExpenseReportNumber = CType(rs.Fields("ExpenseReportNumber").Value, Integer)
					.ResourceId = CType(rs.Fields("ResourceId").Value, String)
					.GlobalWorkgroupId = CType(rs.Fields("GlobalWorkgroupId").Value, String)
					.WorkgroupId = CType(rs.Fields("WorkgroupId").Value, String)
					.EngagementId = CType(rs.Fields("EngagementId").Value, String)
					.ManagerId = CStr(COMUtility.DBNull2Nothing(rs.Fields("ManagerId").Value))
					.FinanceApproverId = CStr(COMUtility.DBNull2Nothing(rs.Fields("Financeid").Value))
					.FinanceActionDate = CDate(COMUtility.DBNull2Nothing(rs.Fields("FinanceActionDate").Value))
					.ManagerActionDate = CDate(COMUtility.DBNull2Nothing(rs.Fields("ManagerActionDate").Value))
					.ReturnCash = CDec(COMUtility.DBNull2Nothing(rs.Fields("ReturnCash").Value))
					.ReturnedCurrency = CStr(COMUtility.DBNull2Nothing(rs.Fields("ReturnedCurrency").Value))
					.ReturnedAmount = CDec(COMUtility.DBNull2Nothing(rs.Fields("ReturnedCurrencyAmount").Value))
					.Advance = CDec(COMUtility.DBNull2Nothing(rs.Fields("Advance").Value))
					.ExpenseTotal = CDec(COMUtility.DBNull2Nothing(rs.Fields("TotalExpenses").Value))
					.ReportCurrency = CStr(COMUtility.DBNull2Nothing(rs.Fields("Currency").Value))
					.ResourceSubmissionDate = CDate(COMUtility.DBNull2Nothing(rs.Fields("ResourceSubmitDate").Value))
					.Status = CStr(COMUtility.DBNull2Nothing(rs.Fields("ExpenseReportStatusId").Value))

					' The engagement, resource, workgroup and global workgroup joins are inner, so
					' a missing row in any of them returns no row. The manager and finance joins
					' are left outer, so those names may come back null.
					gla = oUtility.Execute(mCPCon.ADOConnectionString, "Select E.Name as EName, R.Name As RName, GW.Name as GWName, W.Name as WName, r2.Name as MName, r3.name as FName from ExpenseReport ER WITH (NOLOCK) Join Engagement e WITH (NOLOCK) on E.EngagementID = ER.EngagementID join resources r WITH (NOLOCK) on r.Resourceid = ER.resourceid join Workgroup w WITH (NOLOCK) on w.workgroupid = ER.workgroupid join GlobalWorkgroup GW WITH (NOLOCK) on GW.Globalworkgroupid = Er.Globalworkgroupid left outer join resources r2 WITH (NOLOCK) on r2.Resourceid = er.ManagerID left outer join resources r3 WITH (NOLOCK) on r3.Resourceid = Er.Financeid where Er.ExpenseReportId = ?", "ExpenseReportId", ADODB.DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, COMUtility.DBNull2Empty(rs.Fields("ExpenseReportId").Value, DbType.String).ToString)
					If gla Is Nothing Then 'cpEx was set in oUtl.Execute()
						cpEx.SetError(-236, "", False, "")
						Exit Try
					End If

					If Not gla.EOF Then
						.EngagementName = CType(gla.Fields("Ename").Value, String)
						.ResourceName = CType(gla.Fields("RName").Value, String)
						.WorkgroupName = CType(gla.Fields("WName").Value, String)
						.GlobalWorkGroupName = CType(gla.Fields("GWName").Value, String)
						' MName and FName can be null from the outer joins, so only these two go
						' through DBNull2Nothing.
						.ManagerName = CStr(COMUtility.DBNull2Nothing(gla.Fields("MName").Value))
						.FinanceApproverName = CStr(COMUtility.DBNull2Nothing(gla.Fields("FName").Value))

					Else
						' When the name lookup finds no row, each name property falls back to its
						' id, so callers still get a non-empty label.
						.EngagementName = .EngagementId
						.ResourceName = .ResourceId
						.WorkgroupName = .WorkgroupId
						.GlobalWorkGroupName = .GlobalWorkgroupId
						.ManagerName = .ManagerId
						.FinanceApproverName = .FinanceApproverId
					End If

					' Index is passed at its initial value 0, here and in the GLA query below.
					gla = oExpRep.GetExpensesOnReport(mCPCon.ADOConnectionString, COMUtility.DBNull2Empty(rs.Fields("ExpenseReportId").Value, DbType.String).ToString, Index)

					' The component is released here and a new instance is created before the GLA
					' query.
					oExpRep = Nothing

					If gla Is Nothing Then  'CPError was set inside of Execute() method. Object does not exist
						cpEx.SetError(-237, "", False, "")
						Exit Try
					End If

					' Rows are written at i = 0, 1, 2…, so each setter grows its array by one
					' slot. When the loop ends, i equals the number of rows.
					i = 0
					While Not gla.EOF

						.ExpenseId(i) = gla.Fields("ExpenseId").Value.ToString
						.ExpenseDate(i) = CType(gla.Fields("ExpenseDate").Value, Date)
						' A stored 0 maps to False and any other value to True. The Reimbursable
						' flags below use the same rule.
						.Billable(i) = CType(IIf(gla.Fields("Billable").Value = 0, False, True), Boolean)
						.Description(i) = CType(gla.Fields("Description").Value, String)
						.Reimbursable(i) = CType(IIf(gla.Fields("ReimbursableExpense").Value = 0, False, True), Boolean)
						.ExpenseCurrency(i) = CType(gla.Fields("CurrencyCode").Value, String)
						' Late-bound product of the row's fields, for example ExchangeRate 1.25 ×
						' UnitPrice 40 × Quantity 2 = 100. TaxAmount is not included in it.
						.ExpenseAmount(i) = gla.Fields("ExchangeRate").Value * gla.Fields("UnitPRice").Value * gla.Fields("Quantity").Value
						.ProjectId(i) = gla.Fields("ProjectId").Value.ToString
						.CategoryId(i) = gla.Fields("CategoryId").Value.ToString
						.TypeId(i) = gla.Fields("ExpenseType").Value.ToString
						.Quantity(i) = CType(gla.Fields("Quantity").Value, Double)
						.Price(i) = CType(gla.Fields("UnitPRice").Value, Decimal)
						.TaxAmount(i) = CType(gla.Fields("TaxAmount").Value, Decimal)
						.ExchangeRate(i) = CType(gla.Fields("ExchangeRate").Value, Decimal)

						' Only the name columns pass through DBNull2Empty. A null in any other
						' column of the row throws on its cast.
						.ExpReportTypeName(i) = CStr(COMUtility.DBNull2Empty(gla.Fields("ETName").Value, DbType.String))
						.CategoryName(i) = CStr(COMUtility.DBNull2Empty(gla.Fields("ECName").Value, DbType.String))
						.ProjectName(i) = CStr(COMUtility.DBNull2Empty(gla.Fields("pName").Value, DbType.String))
						i += 1
						gla.MoveNext()
					End While

					' With zero rows this is 0 and the expense-line arrays stay unallocated.
					.ExpenseCount = i


					oExpRep = New Albezo.LegacyInterface.Expense.ExpenseReport

					gla = oExpRep.GetCategoryGLAs(mCPCon.ADOConnectionString, CType(rs.Fields("ExpenseReportId").Value, String), Index)

					If gla Is Nothing Then   'CPError was set inside of Execute() method. Object does not exist
						cpEx.SetError(-238, CStr(False), False, "")
						Exit Try
					End If
					i = 0
					While Not gla.EOF
						.GLACode(i) = CStr(COMUtility.DBNull2Empty(gla.Fields("GLACode").Value, DbType.String))
						.GLADescription(i) = CStr(COMUtility.DBNull2Empty(gla.Fields("Description").Value, DbType.String))
						.GLAIndex(i) = CStr(COMUtility.DBNull2Empty(gla.Fields("GLAIndex").Value, DbType.String))
						' GLA fields go through DBNull2Empty, but the Billable and Reimbursable
						' flags below are compared without a null check.
						.GLAAmount(i) = CDec(COMUtility.DBNull2Empty(gla.Fields("Total").Value, DbType.Decimal))
						.GLABillable(i) = CType(IIf(gla.Fields("Billable").Value = 0, False, True), Boolean)
						.GLAReimbursable(i) = CType(IIf(gla.Fields("Reimbursable").Value = 0, False, True), Boolean)
						i += 1
						gla.MoveNext()
					End While
					.GLACount = i


				End With
			Else
				' A header query with no rows uses the same -235 as a Nothing recordset.
				cpEx.SetError(-235, "", False, "")
			End If

			' Exit Try still runs the Finally block, so the result is logged before returning.
			Exit Try

		Catch ex As System.Exception
			'Call a common error handler
			cpEx.CopyError(ex, True)
		Finally
			mCPEx.CopyError(cpEx, False)
			mCPEx.WriteLogs(False)
		End Try

		Return ExpRep

	End Function

	''' <summary>
	''' Resets the header fields to empty strings, zeros and default dates. It leaves the arrays and
	''' mlExpenseCount untouched; on a new instance the arrays are still unallocated. It also
	''' creates the query helper and a new ApiConnection, which replaces any earlier mCPCon.
	''' </summary>
	Protected Overrides Sub initial()
		msFinanceApproverId = ""
		msFinanceApproverName = ""
		msManagerId = ""
		msManagerName = ""
		msResourceId = ""
		msResourceName = ""
		msExpenseReportId = ""
		mlExpenseReportNumber = 0
		' Assigning Nothing to a Date stores its default value, midnight on 1 January of year 1.
		mdaResourceSubmissionDate = Nothing
		mdaManagerActionDate = Nothing
		mdaFinanceActionDate = Nothing
		mdReturnCash = 0
		msReturnedCurrency = ""
		mdReturnedAmount = 0
		mExpenseTotal = 0
		msGlobalWorkgroupid = ""
		msGlobalWorkgroupName = ""
		msWorkgroupid = ""
		msWorkgroupName = ""
		msComments = ""
		msEngagementId = ""
		msEngagementName = ""
		msStatus = ""
		mdAdvance = 0
		msCurrency = ""
		mlGLACount = 0
		oUtility = New Albezo.LegacyInterface.Utility.Main
		mCPCon = New ApiConnection
	End Sub


#End Region
End Class
