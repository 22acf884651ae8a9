' Wraps invoice records for COM clients: soft-deleting an invoice and unwinding what it billed,
' reading invoice rows, updating chosen columns and inserting history rows. Each method builds
' parameterized SQL with positional ? placeholders and passes it, with an array of parameter
' descriptors, to MainExecute inherited from Executor. UpdateInvoiceStatus chains the others: it
' reads ids through GetInvoice, writes a history row through AddInvoiceHistory, then sets the
' status through UpdateInvoice on the same connection. The integer-returning methods use 0 for
' success, 1 for a blank required argument and -1 for an error logged through
' RaiseErrorToEventLog.
Option Explicit On
Option Strict Off
Imports ADODB


Namespace Invoice
''' <summary>
''' The COM attributes fix the class GUID and ProgId and expose an AutoDual interface, so COM
''' clients can create the class by ProgId and bind to its methods directly; changing them breaks
''' clients that are already registered.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.Guid("887d5826-45f7-4612-ba1f-866542305784"), _
System.Runtime.InteropServices.ProgId("ObraVan.Invoice")> _
Public Class Invoice
	Inherits Executor
	Private Const msOBJECT_NAME As String = "Albezo.Invoice.Main"

	''' <summary>
	''' Flags the invoice as deleted and, only when its Status is D or A, reverses every billed item
	''' it references and removes its child rows; dbBillPercent is the share subtracted from each
	''' item's SplitBillPercent. Returns 1 for a blank id or user, 0 on success (also when no
	''' invoice row is found) and -1 after an error.
	''' </summary>
	Public Function DeleteInvoice(ByVal oDBConnection As Object, ByVal sInvoiceId As String, _
                                  ByVal dbBillPercent As Double, ByVal sUpdatedBy As String) As Integer
		' The caller's connection is wrapped and then replaced by the helper, so every MainExecute
		' below runs through it. Each statement is preceded by StartTransactionIfNotStarted, so
		' the first one opens the transaction and the rest join it until CleanUp or ErrorHandler
		' ends it.
		Dim oTransactionHelper As TransactionHelper = New TransactionHelper(oDBConnection, msConnectionString)
		oDBConnection = oTransactionHelper
		Dim oRs As ADODB.Recordset
		Dim sSQL As String = String.Empty
		Dim bBill As Boolean
		Dim sEngagementId As String = String.Empty

		' No Id then exit
		On Error GoTo ErrorHandler


		' Returns before any transaction is started, so a blank argument leaves nothing open.
		If Len(Trim(sInvoiceId)) = 0 Or Len(Trim(sUpdatedBy)) = 0 Then
			DeleteInvoice = 1
			Exit Function
		End If

		bBill = True
		' A negative percent acts as a switch rather than an amount: the subtraction uses 1 and
		' the SplitBill* inserts are skipped. For example, -1 subtracts 1 and inserts nothing,
		' while 0.5 subtracts 0.5 and copies the items into the split-bill tables for the
		' invoice's engagement.
		If dbBillPercent < 0 Then
			dbBillPercent = 1
			bBill = False
		End If

		oRs = New ADODB.Recordset

		' The Deleted flag is set before the status is read, so it applies whatever the status is;
		' only the cascade below depends on the status.
		sSQL = "Update Invoice SET UpdatedOn =GetDate(), UpdatedBy = ?, Deleted = 1 WHERE InvoiceId = ?"
		' Each descriptor holds name, ADO type, direction, size and value, in the order of ADO's
		' CreateParameter arguments. Placeholders are bound by position, so the array order must
		' follow the order of the ? marks in the SQL.
		Dim oParam As Object = New Object(1) {}
		oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sUpdatedBy}
		oParam(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
		oTransactionHelper.StartTransactionIfNotStarted()
		MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)

		' This read runs inside the same transaction as the update above it.
		sSQL = "Select Status, EngagementId From Invoice Where InvoiceId=?"
		ReDim oParam(0)
		oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
		oTransactionHelper.StartTransactionIfNotStarted()
		oRs = MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)

		If Not oRs.EOF Then
			' The engagement id is kept before the recordset is closed because the split-bill
			' inserts need it.
			sEngagementId = CStr(oRs.Fields("EngagementId").Value)

			' The recordset is closed only on this branch; for any other status it stays open
			' until CleanUp closes it.
			If oRs.Fields("Status").Value = "D" Or oRs.Fields("Status").Value = "A" Then
				oRs.Close()

				'InvoiceTax.Delete invoicetax entries
				sSQL = "Delete InvoiceTax Where InvoiceId=?"
				ReDim oParam(0)
				oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
				oTransactionHelper.StartTransactionIfNotStarted()
				MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)
				'InvoiceTaxSchedules.Delete invoicetaxschedule entries
				sSQL = "Delete InvoiceTaxSchedules Where InvoiceId=?"
				ReDim oParam(0)
				oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
				oTransactionHelper.StartTransactionIfNotStarted()
				MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)

				'InvoicedTime
				sSQL = "UPDATE Time SET UpdatedOn=GetDate(), UpdatedBy=?, SplitBillPercent= SplitBillPercent - ?, InvoiceStatus= CASE WHEN SplitBillPercent - ? = 0 THEN 0 ELSE InvoiceStatus END WHERE TimeId IN (SELECT TimeId FROM InvoicedTime WHERE InvoiceId=?)"
				' The percent appears twice in the statement, so it is bound twice, as P2 and P3.
				ReDim oParam(3)
				oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sUpdatedBy}
				oParam(1) = New Object() {"P2", DataTypeEnum.adDouble, ParameterDirectionEnum.adParamInput, 0, dbBillPercent}
				oParam(2) = New Object() {"P3", DataTypeEnum.adDouble, ParameterDirectionEnum.adParamInput, 0, dbBillPercent}
				oParam(3) = New Object() {"P4", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
				oTransactionHelper.StartTransactionIfNotStarted()
				MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)
				sSQL = "Delete InvoicedTime Where InvoiceId=?"
				ReDim oParam(0)
				oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
				oTransactionHelper.StartTransactionIfNotStarted()
				MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)
				'WriteoffTime
				sSQL = "Delete WriteOffTime Where InvoiceId=?"
				ReDim oParam(0)
				oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
				oTransactionHelper.StartTransactionIfNotStarted()
				MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)

				'InvoicedExpense
				sSQL = "UPDATE Expense SET UpdatedOn=GetDate(), UpdatedBy=?, SplitBillPercent = SplitBillPercent - ?, InvoicedQuantity = CASE WHEN SplitBillPercent - ? = 0 THEN 0 ELSE InvoicedQuantity - (SELECT Quantity FROM InvoicedExpenses IE  WITH (NOLOCK) WHERE IE.ExpenseId=Expense.ExpenseId AND IE.InvoiceId=?) END, InvoiceStatus = CASE WHEN SplitBillPercent - ? = 0 THEN 0 ELSE InvoiceStatus END WHERE ExpenseId IN (SELECT ExpenseId FROM InvoicedExpenses WHERE InvoiceId=?)"
				ReDim oParam(5)

				oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sUpdatedBy}
				oParam(1) = New Object() {"P2", DataTypeEnum.adDouble, ParameterDirectionEnum.adParamInput, 0, dbBillPercent}
				oParam(2) = New Object() {"P3", DataTypeEnum.adDouble, ParameterDirectionEnum.adParamInput, 0, dbBillPercent}
				oParam(3) = New Object() {"P4", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
				oParam(4) = New Object() {"P5", DataTypeEnum.adDouble, ParameterDirectionEnum.adParamInput, 0, dbBillPercent}
				oParam(5) = New Object() {"P6", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}

				oTransactionHelper.StartTransactionIfNotStarted()
				MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)

				' Must run before the InvoicedExpenses delete below, because it selects the
				' expense ids from that table.
				If bBill Then
					sSQL = "Insert Into SplitBillExpense (SplitEngagementId, ExpenseId) Select ?, expenseid from invoicedexpenses  WITH (NOLOCK) Where InvoiceId=?"
					ReDim oParam(1)
					oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sEngagementId}
					oParam(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
					oTransactionHelper.StartTransactionIfNotStarted()
					MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)
				End If

				sSQL = "Delete InvoicedExpenses Where InvoiceId=?"
				ReDim oParam(0)
				oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
				oTransactionHelper.StartTransactionIfNotStarted()
				MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)

				sSQL = "Delete WriteOffExpenses Where InvoiceId=?"
				ReDim oParam(0)
				oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
				oTransactionHelper.StartTransactionIfNotStarted()
				MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)

				'InvoicedFixedFees
				sSQL = "UPDATE FixedFeeSchedule SET UpdatedOn=GetDate(), UpdatedBy=?, SplitBillPercent = SplitBillPercent - ?, InvoicedAmount = CASE WHEN SplitBillPercent - ? = 0 THEN 0 ELSE InvoicedAmount - (SELECT InvoicedAmount FROM InvoicedFixedFees iff  WITH (NOLOCK) WHERE FixedFeeSchedule.FixedFeeId=iff.FixedFeeId AND iff.InvoiceId=?) END, Billed = CASE WHEN SplitBillPercent - ? = 0 THEN 0 ELSE Billed END WHERE FixedFeeId IN (SELECT FixedFeeId FROM InvoicedFixedFees WHERE InvoiceId=?)"
				ReDim oParam(5)
				oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sUpdatedBy}
				oParam(1) = New Object() {"P2", DataTypeEnum.adDouble, ParameterDirectionEnum.adParamInput, 0, dbBillPercent}
				oParam(2) = New Object() {"P3", DataTypeEnum.adDouble, ParameterDirectionEnum.adParamInput, 0, dbBillPercent}
				oParam(3) = New Object() {"P4", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
				oParam(4) = New Object() {"P5", DataTypeEnum.adDouble, ParameterDirectionEnum.adParamInput, 0, dbBillPercent}
				oParam(5) = New Object() {"P6", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}

				oTransactionHelper.StartTransactionIfNotStarted()
				MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)

				' Reads InvoicedFixedFees, so it has to come before that table's rows for the
				' invoice are deleted.
				If bBill Then
					sSQL = "Insert Into SplitBillFixedFee (SplitEngagementId, FixedFeeId) Select ?, FixedFeeId From InvoicedFixedFees  WITH (NOLOCK) Where InvoiceId=?"
					ReDim oParam(1)
					oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sEngagementId}
					oParam(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
					oTransactionHelper.StartTransactionIfNotStarted()
					MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)
				End If

				sSQL = "Delete InvoicedFixedFees Where InvoiceId=?"
				ReDim oParam(0)
				oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
				oTransactionHelper.StartTransactionIfNotStarted()
				MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)

				'InvoicedProduct
				sSQL = "UPDATE Request SET UpdatedOn=GetDate(), UpdatedBy=?, SplitBillPercent = SplitBillPercent - ?, InvoicedQuantity = CASE WHEN SplitBillPercent - ? = 0 THEN 0 ELSE InvoicedQuantity - (SELECT Quantity FROM InvoicedProduct ip  WITH (NOLOCK) WHERE Request.RequestId=ip.RequestId AND ip.InvoiceId=? AND ip.EngagementProductId IS NULL) END, ProductBilled = CASE WHEN SplitBillPercent - ? = 0 THEN 0 ELSE ProductBilled END WHERE RequestId IN (SELECT RequestId FROM InvoicedProduct WHERE InvoiceId=? AND EngagementProductId IS NULL)"
				ReDim oParam(5)
				oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sUpdatedBy}
				oParam(1) = New Object() {"P2", DataTypeEnum.adDouble, ParameterDirectionEnum.adParamInput, 0, dbBillPercent}
				oParam(2) = New Object() {"P3", DataTypeEnum.adDouble, ParameterDirectionEnum.adParamInput, 0, dbBillPercent}
				oParam(3) = New Object() {"P4", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
				oParam(4) = New Object() {"P5", DataTypeEnum.adDouble, ParameterDirectionEnum.adParamInput, 0, dbBillPercent}
				oParam(5) = New Object() {"P6", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}

				oTransactionHelper.StartTransactionIfNotStarted()
				MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)

				If bBill Then
					' Copies only the request-based product lines of this invoice into
					' SplitBillProduct for the engagement.
					sSQL = "Insert Into SplitBillProduct (SplitEngagementId, EngagementProductId, RequestId) Select ?, '{00000000-0000-0000-0000-000000000000}', RequestId From InvoicedProduct  WITH (NOLOCK) Where InvoiceId=? and EngagementProductId is null "
					ReDim oParam(1)
					oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sEngagementId}
					oParam(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
					oTransactionHelper.StartTransactionIfNotStarted()
					MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)
				End If

				' Mirrors the Request update for engagement products, resetting Billed and
				' InvoicedQuantity once no share remains.
				sSQL = "UPDATE EngagementProduct SET UpdatedOn=GetDate(), UpdatedBy=?, SplitBillPercent = SplitBillPercent - ?, InvoicedQuantity = CASE WHEN SplitBillPercent - ? = 0 THEN 0 ELSE InvoicedQuantity - (SELECT Quantity FROM InvoicedProduct ip  WITH (NOLOCK) WHERE EngagementProduct.EngagementProductId=ip.EngagementProductId AND ip.InvoiceId=? AND ip.RequestId IS NULL) END, Billed = CASE WHEN SplitBillPercent - ? = 0 THEN 0 ELSE Billed END WHERE EngagementProductId IN (SELECT EngagementProductId FROM InvoicedProduct WHERE InvoiceId=? AND RequestId IS NULL)"
				ReDim oParam(5)
				oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sUpdatedBy}
				oParam(1) = New Object() {"P2", DataTypeEnum.adDouble, ParameterDirectionEnum.adParamInput, 0, dbBillPercent}
				oParam(2) = New Object() {"P3", DataTypeEnum.adDouble, ParameterDirectionEnum.adParamInput, 0, dbBillPercent}
				oParam(3) = New Object() {"P4", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
				oParam(4) = New Object() {"P5", DataTypeEnum.adDouble, ParameterDirectionEnum.adParamInput, 0, dbBillPercent}
				oParam(5) = New Object() {"P6", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}

				oTransactionHelper.StartTransactionIfNotStarted()
				MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)

				If bBill Then
					sSQL = "Insert Into SplitBillProduct (SplitEngagementId, EngagementProductId, RequestId) Select ?, EngagementProductId, '{00000000-0000-0000-0000-000000000000}' From InvoicedProduct  WITH (NOLOCK) Where InvoiceId=? and RequestId is null"
					ReDim oParam(1)
					oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sEngagementId}
					oParam(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
					oTransactionHelper.StartTransactionIfNotStarted()
					MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)
				End If

				' Both product UPDATEs and both SplitBillProduct inserts read InvoicedProduct, so
				' this delete must stay after all four.
				sSQL = "Delete InvoicedProduct Where InvoiceId=?"
				ReDim oParam(0)
				oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
				oTransactionHelper.StartTransactionIfNotStarted()
				MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)

				sSQL = "Delete WriteOffProduct Where InvoiceId=?"
				ReDim oParam(0)
				oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
				oTransactionHelper.StartTransactionIfNotStarted()
				MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)

				'InvoicedRequestTime
				sSQL = "Update RequestTime set UpdatedOn=GetDate(), UpdatedBy=?, SplitBillPercent= SplitBillPercent " & _
					"- ?, InvoiceStatus= Case when SplitBillPercent - ? = 0 then 0 Else InvoiceStatus End WHERE RequestTimeId IN " & _
					"(SELECT RequestTimeId FROM InvoicedRequestTime WHERE InvoiceId=?)"
				ReDim oParam(3)
				oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sUpdatedBy}
				oParam(1) = New Object() {"P2", DataTypeEnum.adDouble, ParameterDirectionEnum.adParamInput, 0, dbBillPercent}
				oParam(2) = New Object() {"P3", DataTypeEnum.adDouble, ParameterDirectionEnum.adParamInput, 0, dbBillPercent}
				oParam(3) = New Object() {"P4", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
				oTransactionHelper.StartTransactionIfNotStarted()
				MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)
				sSQL = "Delete InvoicedRequestTime Where InvoiceId=?"
				ReDim oParam(0)
				oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
				oTransactionHelper.StartTransactionIfNotStarted()
				MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)

				sSQL = "Delete WriteOffRequestTime Where InvoiceId=?"
				ReDim oParam(0)
				oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
				oTransactionHelper.StartTransactionIfNotStarted()
				MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)

				'AdditionalItems
				sSQL = "Delete AdditionalItems Where InvoiceId=?"
				ReDim oParam(0)
				oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
				oTransactionHelper.StartTransactionIfNotStarted()
				MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)
				'BatchInvoice
				sSQL = "Delete BatchInvoice Where InvoiceId=?"
				ReDim oParam(0)
				oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
				oTransactionHelper.StartTransactionIfNotStarted()
				MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)
				'InvoiceAudit
				sSQL = "Delete InvoiceAudit Where InvoiceId=?"
				ReDim oParam(0)
				oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sInvoiceId}
				oTransactionHelper.StartTransactionIfNotStarted()
				MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)
			End If
		End If

		' Success is also reported when no invoice row was found or its status was neither D nor
		' A.
		DeleteInvoice = 0

' Reached on success and, through Resume, after an error; on the error path the handler has
' already called AbortTransactionIfActive.
CleanUp:
		oTransactionHelper.CompleteTransactionIfActive()
		If oRs.State = ADODB.ObjectStateEnum.adStateOpen Then oRs.Close()
		Exit Function

' Closes the recordset, aborts the transaction opened by the first statement, sets -1 and logs the
' error; Resume clears the error state before CleanUp runs.
ErrorHandler:
		If Not oRs Is Nothing Then
			If oRs.State = ADODB.ObjectStateEnum.adStateOpen Then oRs.Close()
			oRs = Nothing
		End If
		oTransactionHelper.AbortTransactionIfActive()
		DeleteInvoice = -1
		RaiseErrorToEventLog(True)
		Resume CleanUp
	End Function
	''' <summary>
	''' Returns the recordset produced by MainExecute, or Nothing for a blank id or an error.
	''' Passing "CustomerId", "EngagementId" gives SELECT [CustomerId], [EngagementId] FROM Invoice
	''' WHERE InvoiceId = ?.
	''' </summary>
	Public Function GetInvoice(ByVal oDBConnection As Object, ByVal sInvoiceId As String, ByVal ParamArray avColumnNames() As Object) As ADODB.Recordset
		' This function will return selected columns of the invoices. 
		' If there are no column names specified then, this method
		' will return complete record of the invoice.
		' The first parameters is the databse connection and the second parameter is
		' the Invoice id
		Dim sSQL As String = String.Empty
		Dim sColumn As String = String.Empty
		Dim iIndex As Short
		Dim oParam(0) As Object

		'No Id then exit
		On Error GoTo ErrorHandler
		If Len(Trim(sInvoiceId)) = 0 Then
			GetInvoice = Nothing
			Exit Function
		End If

		'See if you have any columns to get
		If UBound(avColumnNames) > -1 Then
			' Every name but the last gets a trailing ", " and the last is appended alone. With a
			' single name the loop runs from 0 to -1, so it does nothing; with no names UBound is
			' -1 and the whole block is skipped.
			For iIndex = CShort(LBound(avColumnNames)) To CShort(UBound(avColumnNames) - 1)
				sColumn = sColumn & QuoteColumnName(CStr(avColumnNames(iIndex))) & ", "
			Next
			sColumn = sColumn & QuoteColumnName(CStr(avColumnNames(UBound(avColumnNames))))
		End If

		'Select specified columns, otherwise the complete record
		If Len(sColumn) Then
			' Under Option Strict Off a nonzero Len converts to True, so any column list selects
			' this branch.
			sSQL = "SELECT " & sColumn & " FROM Invoice WHERE InvoiceId = ?"
		Else
			' The inner joins mean an invoice whose Customer or Engagement row is missing yields
			' an empty recordset. The NOLOCK hints let the read proceed without waiting on other
			' transactions' locks.
			sSQL = "SELECT I.*, C.Name as CustomerName, C.AlternateName as CustAltName, E.Name as EngagementName, E.AlternateName as EngAltName FROM Invoice I  WITH (NOLOCK) inner join Customer C  WITH (NOLOCK)" & _
				" on I.CustomerId=C.CustomerId inner join Engagement E  WITH (NOLOCK) on I.EngagementId=E.EngagementId WHERE I.InvoiceId = ?"
		End If

		'The parameter is the id of the invoice for 'WHERE' clause.
		oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sInvoiceId}

		'Now send this information to the call the SQLExecute with the SQL statement
		GetInvoice = MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)

CleanUp:
		Exit Function

ErrorHandler:
		RaiseErrorToEventLog(True)
		GetInvoice = Nothing
		Resume CleanUp
	End Function
	''' <summary>
	''' Records the status change in InvoiceHistory before setting Invoice.Status. It returns 1 for
	''' a blank id or user, 0 when the steps run and -1 on an error here; the results of
	''' AddInvoiceHistory and UpdateInvoice are not checked.
	''' </summary>
	Public Function UpdateInvoiceStatus(ByVal oDBConnection As Object, ByVal sInvoiceId As String, ByVal sUpdatedBy As String, ByVal sStatus As String) As Integer
		' This function updates the invoice status and records the change in the invoice history.
		' Parameters :
		'	1.  Database connection object
		'	2.	Invoice Id of the invoice to be updated.
		'	3.	User by whome the invoice was last updated.
		'   4. Status to be updated
		' No Id then exit

		On Error GoTo ErrorHandler

		Dim oRs As ADODB.Recordset
		Dim sCustomerId As String = String.Empty
		Dim sEngagementId As String = String.Empty
		Dim sBillingOfficeId As String = String.Empty

		If Len(Trim(sInvoiceId)) = 0 Or Len(Trim(sUpdatedBy)) = 0 Then
			UpdateInvoiceStatus = 1
			Exit Function
		End If

		oRs = New ADODB.Recordset
		' If no invoice row is found the three ids stay empty, so AddInvoiceHistory returns
		' without inserting, yet UpdateInvoice below still runs.
		oRs = GetInvoice(oDBConnection, sInvoiceId, "CustomerId", "EngagementId", "BillingOfficeId")
		If Not oRs.EOF Then
			sEngagementId = CStr(oRs.Fields("EngagementId").Value)
			sBillingOfficeId = CStr(oRs.Fields("BillingOfficeId").Value)
			sCustomerId = CStr(oRs.Fields("CustomerId").Value)
		End If
		oRs.Close()
		oRs = Nothing

		' Each entry is a four-element array of column, ADO type, third value and value, converted
		' later by ASPParmTOADOParm; the third value is 3 for the varchar Status and Nothing for
		' the GUID.
		AddInvoiceHistory(oDBConnection, sCustomerId, sEngagementId, sBillingOfficeId, sInvoiceId, _
		                  New Object() {"Status", DataTypeEnum.adVarChar, 3, sStatus}, _
						  New Object() {"StatusChangedBy", DataTypeEnum.adGUID, Nothing, sUpdatedBy})

		UpdateInvoice(oDBConnection, sInvoiceId, sUpdatedBy, _
		                  New Object() {"Status", DataTypeEnum.adVarChar, 3, sStatus})

		UpdateInvoiceStatus = 0

CleanUp:
		Exit Function

ErrorHandler:
		UpdateInvoiceStatus = -1
		If Not oRs Is Nothing Then
			If oRs.State = ADODB.ObjectStateEnum.adStateOpen Then oRs.Close()
			oRs = Nothing
		End If
		RaiseErrorToEventLog(True)
		Resume CleanUp
	End Function

	''' <summary>
	''' Each ParamArray entry's first element becomes a bracketed SET column. A single Status entry
	''' gives UPDATE Invoice SET [Status] = ?, UpdatedBy = ?, UpdatedOn = GetDate() WHERE InvoiceId
	''' = ? with three parameters. An empty ParamArray returns 0 without touching the database, so
	''' UpdatedOn is not changed.
	''' </summary>
	Public Function UpdateInvoice(ByVal oDBConnection As Object, ByVal sInvoiceId As String, ByVal sUpdatedBy As String, ByVal ParamArray avParameters() As Object) As Integer
		' This method will update the invoice with by given parameters values with
		' the given conditions.
		' 1. db Connection
		' 2. Invoice Id
		' 3. User by whome the invoice was updated
		' 4. Name or Name and Value pair.

		On Error GoTo ErrorHandler

		Dim sSQL As String = String.Empty
		Dim iIndex As Short
		Dim oParam As Object
		Dim iLen As Short

		If Len(Trim(sInvoiceId)) = 0 Or Len(Trim(sUpdatedBy)) = 0 Then
			UpdateInvoice = 1
			Exit Function
		End If
		'Build the sql statement

		If UBound(avParameters) > -1 Then
			For iIndex = CShort(LBound(avParameters)) To CShort(UBound(avParameters))
				iLen = iLen + 1
				sSQL = sSQL & QuoteColumnName(CStr(avParameters(iIndex)(0))) & " = ?, "
			Next
			sSQL = "UPDATE Invoice SET " & sSQL & "UpdatedBy = ?, UpdatedOn = GetDate() WHERE InvoiceId = ? "
		End If

		'Nothing to update then exit
		If Len(sSQL) = 0 Then
			UpdateInvoice = 0
			Exit Function
		End If

		'Build Parameter Array
		oParam = ASPParmTOADOParm(avParameters)
		' The user and invoice id descriptors are appended after the converted column values
		' because their placeholders come last in the statement.
		iLen = CShort(UBound(oParam))
		ReDim Preserve oParam(iLen + 2)

		oParam(iLen + 1) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sUpdatedBy}
		oParam(iLen + 2) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sInvoiceId}

		'Now send this information to the call the SQLExecute with the SQL statement
		MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)

		UpdateInvoice = 0
CleanUp:
		Exit Function

ErrorHandler:
		UpdateInvoice = -1
		RaiseErrorToEventLog(True)
		Resume CleanUp

	End Function

	''' <summary>
	''' Inserts one InvoiceHistory row and returns its newly generated id. The result is the empty
	''' string when any of the four ids is blank; after an error the function returns without
	''' assigning a result. One Status entry gives INSERT INTO InvoiceHistory ([Status], CustomerId,
	''' EngagementId, BillingOfficeid,InvoiceId, InvoiceHistoryId, StatusChangedDate) VALUES (?, ?,
	''' ?, ?, ?, ?, GetDate() ).
	''' </summary>
	Public Function AddInvoiceHistory(ByVal oDBConnection As Object, ByVal sCustomerId As String, ByVal sEngagementId As String, ByVal sBillingOfficeId As String, ByVal sInvoiceId As String, ByVal ParamArray avParameters() As Object) As String
		' This method will insert the invoice history record with passed values.
		' Parameters will be name value pair
		' Name is the column name of the table
		' value is the value of the column.
		' The first 4 parameters are foreign keys for customer, engagement, billing office and invoice.

		Dim sSQL As String = String.Empty
		Dim iIndex As Short
		Dim oParam As Object
		Dim iLen As Short
		Dim sValues As String = String.Empty
		Dim sInvoiceHistoryId As String = String.Empty

		On Error GoTo ErrorHandler

		If Len(Trim(sCustomerId)) = 0 Or Len(Trim(sEngagementId)) = 0 Or Len(Trim(sBillingOfficeId)) = 0 Or Len(Trim(sInvoiceId)) = 0 Then
			'Ids are mandatory values.
			AddInvoiceHistory = ""
			Exit Function
		End If

		'Build the sql statement
		sSQL = "("

		sValues = "("
		If UBound(avParameters) > -1 Then
			For iIndex = CShort(LBound(avParameters)) To CShort(UBound(avParameters))
				iLen = iLen + 1
				' Caller columns come first in both lists, so their ? marks line up with the
				' converted parameters that head the array.
				sSQL = sSQL & QuoteColumnName(CStr(avParameters(iIndex)(0))) & ", "
				sValues = sValues & "?, "
			Next
		End If
		sSQL = sSQL & "CustomerId, EngagementId, BillingOfficeid,InvoiceId, InvoiceHistoryId, StatusChangedDate)"
		sValues = sValues & "?, ?, ?, ?, ?, GetDate() )"

		sSQL = "INSERT INTO InvoiceHistory " & sSQL & " VALUES " & sValues

		' The id is created before the insert so the same value can be bound as a parameter and
		' returned to the caller.
		sInvoiceHistoryId = GetUniqueId()

		'Build Parameter Array
		oParam = ASPParmTOADOParm(avParameters)
		iLen = CShort(UBound(oParam))

		' Five slots are added for the fixed columns, filled in their listed order: customer,
		' engagement, billing office, invoice, history id.
		ReDim Preserve oParam(iLen + 5)
		oParam(iLen + 1) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sCustomerId}
		oParam(iLen + 2) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sEngagementId}
		oParam(iLen + 3) = New Object() {"P3", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sBillingOfficeId}
		oParam(iLen + 4) = New Object() {"P4", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sInvoiceId}
		oParam(iLen + 5) = New Object() {"P5", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sInvoiceHistoryId}

		'Now send this information to the call the SQLExecute with the SQL statement
		MainExecute(oDBConnection, msConnectionString, True, sSQL, oParam)

		AddInvoiceHistory = sInvoiceHistoryId

CleanUp:
		Exit Function

ErrorHandler:
		RaiseErrorToEventLog(True)
		Resume CleanUp
	End Function

	''' <summary>
	''' Wraps a column name in brackets and doubles each closing bracket, so the whole name stays
	''' one SQL Server delimited identifier; a]b becomes [a]]b].
	''' </summary>
	Private Function QuoteColumnName(ByVal sColumnName As String) As String
		Return "[" & Replace(sColumnName, "]", "]]") & "]"
	End Function

End Class
End Namespace
