' Validates an expense before it is saved and fills in defaults from its project, expense type and
' tax settings. It also turns changed trace ids into display names, looks up exchange rates, and
' saves or validates user-defined fields. Each method clones mCPEx into a local ApiException and
' records warnings and errors there instead of throwing. In its Finally block the method copies
' that local exception back into mCPEx, so callers read the outcome from mCPEx. The methods share
' the entity's properties, the mCPCon connection, mAction and the _b…Input flags. ValidateProject
' can fill WorkLocationGroup and WorkLocation, and ValidateAndSetDefaultValue can reset Quantity
' and UnitPrice; ValidateAndSetExpenseTax later reads all four.
Imports System.Data.Common
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Shared.CommandObjects
Imports Albezo.BusinessServices.BusinessServices
Imports Albezo.CommonServices.Globalization
Imports Albezo.CommonServices.Collections
Imports Albezo.CommonServices.Crypto
Imports Albezo.CommonServices.SSO
Imports System.Web
Imports Albezo.Base.UIBase
Imports Albezo.Base.BusinessBase

Partial Public Class ApiExpense
	Inherits APIEntityBase

	Implements Base.BusinessBase.IExpenseBase

#Region "Private Constants"

#End Region

#Region "Private Fields"

#End Region

#Region " Private Methods "

	''' <summary>
	''' Only category, type and currency values that differ between _ohtOrgTrace and _ohtNewTrace
	''' are sent to API_GetDescForTrace. AssignValueForTrace then puts the returned names into both
	''' maps, while unchanged fields keep their stored value. For example, if only the currency
	''' changed, the XML root holds exactly two EXPCURRENCY elements.
	''' </summary>
	Private Sub SetDescForTrace()
		' The StackFrame is created inside this method, so SetSource records this method as the
		' source of any log entry.
		Dim oStackTrace As New StackFrame
		Dim oException As ApiException = mCPEx.Clone()
		Dim oDescForTrace As XElement = Nothing
		Dim oElement As XElement = Nothing
		Dim ds As DataSet = Nothing
		Dim oLookup As ApiLookup = Nothing
		Dim params As ArrayList

		Try
			oException.SetSource(oStackTrace)
			oStackTrace = Nothing

			'find description for category, expense type and currency
			oDescForTrace = XElement.Parse("<root></root>")

			If _ohtOrgTrace(EXPCATEGORY).ToString <> _ohtNewTrace(EXPCATEGORY).ToString Then
				' The third argument is "0" for the original value and "1" for the new one.
				' AssignValueForTrace uses the same pair of flags in its inew column to choose
				' which map to update.
				oElement = COMUtility.CreateElement(EXPCATEGORY, _ohtOrgTrace(EXPCATEGORY).ToString, "0")
				' CreateElement may return Nothing, and that side is then simply left out of the
				' XML.
				If Not oElement Is Nothing Then oDescForTrace.Add(oElement)
				oElement = COMUtility.CreateElement(EXPCATEGORY, _ohtNewTrace(EXPCATEGORY).ToString, "1")
				If Not oElement Is Nothing Then oDescForTrace.Add(oElement)
			End If

			If _ohtOrgTrace(EXPTYPE).ToString <> _ohtNewTrace(EXPTYPE).ToString Then
				oElement = COMUtility.CreateElement(EXPTYPE, _ohtOrgTrace(EXPTYPE).ToString, "0")
				If Not oElement Is Nothing Then oDescForTrace.Add(oElement)
				oElement = COMUtility.CreateElement(EXPTYPE, _ohtNewTrace(EXPTYPE).ToString, "1")
				If Not oElement Is Nothing Then oDescForTrace.Add(oElement)
			End If

			If _ohtOrgTrace(EXPCURRENCY).ToString <> _ohtNewTrace(EXPCURRENCY).ToString Then
				oElement = COMUtility.CreateElement(EXPCURRENCY, _ohtOrgTrace(EXPCURRENCY).ToString, "0")
				If Not oElement Is Nothing Then oDescForTrace.Add(oElement)
				oElement = COMUtility.CreateElement(EXPCURRENCY, _ohtNewTrace(EXPCURRENCY).ToString, "1")
				If Not oElement Is Nothing Then oDescForTrace.Add(oElement)
			End If

			' When nothing changed, the root has no children and no database call is made.
			If Not oDescForTrace Is Nothing AndAlso oDescForTrace.HasElements Then
				oLookup = New ApiLookup()
				oLookup.CPConnection = mCPCon
				params = New ArrayList
				params.Add(New CPDBParameter("@XMLString", DbType.String, oDescForTrace.ToString))
				ds = oLookup.executeDataSet("API_GetDescForTrace", params, CommandType.StoredProcedure)
				If Not ds Is Nothing AndAlso ds.Tables.Count > 0 And ds.Tables(0).Rows.Count > 0 Then
					AssignValueForTrace(ds)
				End If
			End If
		Catch ex As Exception
			' Exceptions are recorded on the local clone and not rethrown, so a failed lookup
			' leaves the trace maps holding ids.
			oException.CopyError(ex, True)
		Finally
			' This runs on success and on failure: it merges the local warnings and errors into
			' mCPEx and writes its logs.
			mCPEx.CopyError(oException, False)
			mCPEx.WriteLogs(False)
			oException.Dispose()
			If Not oLookup Is Nothing Then oLookup = Nothing
			If Not ds Is Nothing Then ds = Nothing
			params = Nothing
		End Try
	End Sub

	''' <summary>
	''' Each row of the first table carries tagname, id, name and inew. A row's name replaces the
	''' value in the new map when inew is "1", and otherwise replaces it in the original map. Rows
	''' whose tagname matches none of the three constants are ignored.
	''' </summary>
	Private Sub AssignValueForTrace(ByVal dsDesc As DataSet)
		Dim oException As ApiException = mCPEx.Clone()
		Dim sID As String = String.Empty
		Dim sTagName As String = String.Empty
		Dim sName As String = String.Empty
		Dim sNew As String
		Dim i As Int16

		Try
			'if original value doesn't exist, return nothing
			If Not dsDesc Is Nothing AndAlso dsDesc.Tables.Count > 0 AndAlso dsDesc.Tables(0).Rows.Count > 0 Then
				For i = 0 To dsDesc.Tables(0).Rows.Count - 1
					sTagName = dsDesc.Tables(0).Rows(i)("tagname").ToString
					sID = dsDesc.Tables(0).Rows(i)("id").ToString
					sName = dsDesc.Tables(0).Rows(i)("name").ToString
					sNew = dsDesc.Tables(0).Rows(i)("inew").ToString

					' "multirow" and "norow" are sentinel ids. They raise warning -11 or -10 and
					' leave that tag's trace value unchanged.
					If sID = "multirow" Then
						oException.SetWarnings(-11, "Can't get name/description for [" & sTagName & "] because duplicate name/description exists in Albezo")
					ElseIf sID = "norow" Then
						oException.SetWarnings(-10, "Can't get name/description for [" & sTagName & "] because id doesn't exist in Albezo")
					Else
						Select Case sTagName
							Case EXPCATEGORY
								If sNew = "1" Then
									_ohtNewTrace(EXPCATEGORY) = sName
								Else
									_ohtOrgTrace(EXPCATEGORY) = sName
								End If
							Case EXPTYPE
								If sNew = "1" Then
									_ohtNewTrace(EXPTYPE) = sName
								Else
									_ohtOrgTrace(EXPTYPE) = sName
								End If
							Case EXPCURRENCY
								If sNew = "1" Then
									_ohtNewTrace(EXPCURRENCY) = sName
								Else
									_ohtOrgTrace(EXPCURRENCY) = sName
								End If
						End Select
					End If
				Next
			End If

		Catch ex As Exception
			oException.CopyError(ex, True)
		Finally
			mCPEx.CopyError(oException, False)
			mCPEx.WriteLogs(False)
			oException.Dispose()
		End Try
	End Sub

	''' <summary>
	''' Returns True only when exactly one row comes back for this resource and project, and only
	''' then are any fields defaulted. On the billable flag: if the project forbids expense override
	''' and its billable value differs, the project's value wins with warning -1527. If override is
	''' allowed, a CREATE with no billable input takes the project value silently. For example,
	''' project Billable False with no override and expense Billable True gives Billable False plus
	''' the warning.
	''' </summary>
	Private Function ValidateProject(ByVal bolSameProject As Boolean) As Boolean
		Dim bRet As Boolean
		Dim oException As ApiException = mCPEx.Clone()
		Dim sCateId As String = String.Empty
		Dim sTypeId As String = String.Empty

		oException.SetSource(New StackFrame)
		oException.SetLogs(CPLogLevelType.Full, "Validate project", "[ValidateProject]")
		Try
			Dim sSQL As String
			Dim paramList As New ArrayList
			Dim oExpLookup As New ApiLookup
			Dim ds As DataSet = New DataSet

			' The two ? placeholders are bound by position in the order the parameters are added:
			' ResourceId goes to the function argument and ProjectId to the WHERE filter.
			sSQL = "SELECT F.ProjectId, P.Billable, P.AllowExpenseOveride, W.AllowExpenseLocOverride, W.WorkLocationGroupID, W.WorkLocationID, W.WorkCodeCategoryID,W.WorkCodeID FROM dbo.FT_GetExpenseableProjects(?) F INNER JOIN Project P WITH (NOLOCK) ON F.ProjectId = P.ProjectId AND F.enableProject = CAST(1 AS BIT) INNER JOIN ProjectWorkDefaults W WITH (NOLOCK) ON F.ProjectId = W.ProjectId WHERE F.ProjectId = ?"
			paramList.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(Resource.Id, False)))
			paramList.Add(New CPDBParameter("@ProjectId", DbType.Guid, COMUtility.String2Guid(Project.Id, False)))

			oExpLookup.CPConnection = mCPCon
			ds = oExpLookup.executeDataSet(sSQL, paramList, CommandType.Text)

			' No row (the project is not expenseable for this resource, or is disabled) or several
			' rows return False without changing any field.
			If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count = 1 Then
				If Not ds.Tables(0).Rows(0)("AllowExpenseOveride") AndAlso ds.Tables(0).Rows(0)(EXPBILLABLE) <> Billable Then
					Billable = ds.Tables(0).Rows(0)(EXPBILLABLE)
					' Each field defaulted from the project has its assigned flag in mCPVars
					' cleared, the same way the other defaults below do.
					mCPVars.SetValueAssigned(EXPBILLABLE, False)
					oException.SetWarnings(-1527, "")
				ElseIf Not _bBillableInput AndAlso mAction = CPObjectAction.CREATE Then
					Billable = ds.Tables(0).Rows(0)(EXPBILLABLE)
				End If
				Me.bAllowExpenseLocOverride = CBool(ds.Tables(0).Rows(0)("AllowExpenseLocOverride"))
				Me.sWorkLocationGroupId = ds.Tables(0).Rows(0)("WorkLocationGroupID").ToString
				Me.sWorkLocationId = ds.Tables(0).Rows(0)("WorkLocationID").ToString
				sCateId = ds.Tables(0).Rows(0)("WorkCodeCategoryID").ToString
				sTypeId = ds.Tables(0).Rows(0)("WorkCodeID").ToString
				' Work location defaults fill empty ids on any action. Work code category and work
				' code are filled only on CREATE.
				If WorkLocationGroup.Id = String.Empty Then
					WorkLocationGroup.Id = Me.sWorkLocationGroupId
					mCPVars.SetValueAssigned("WorkLocationGroup", False)
				End If
				If WorkLocation.Id = String.Empty Then
					WorkLocation.Id = sWorkLocationId
					mCPVars.SetValueAssigned("WorkLocation", False)
				End If
				If mAction = CPObjectAction.CREATE Then
					If WorkCodeCategory.Id = String.Empty Then
						WorkCodeCategory.Id = sCateId
						mCPVars.SetValueAssigned("WorkCodeCategory", False)
					End If
					If WorkCode.Id = String.Empty Then
						WorkCode.Id = sTypeId
						mCPVars.SetValueAssigned("WorkCode", False)
					End If
				End If
				bRet = True
			Else
				bRet = False
			End If
			paramList = Nothing
			ds = Nothing

		Catch ex As Exception
			' An exception returns False. Logs are written only when the local exception holds an
			' error.
			bRet = False
			oException.CopyError(ex, True)
		Finally
			mCPEx.CopyError(oException, False)
			If oException.HasError() Then
				oException.WriteLogs(False)
			End If
			oException = Nothing
		End Try
		Return bRet
	End Function

	''' <summary>
	''' Returns the rate from Currency.Id to _sBaseCurrency for the resource on ExpenseDate. When no
	''' rate is found, or on any exception, it returns -1 instead, so callers must test for -1. The
	''' initial 1 is overwritten on every path.
	''' </summary>
	Private Function FindExchangeRate() As Decimal
		Dim dblRate As Decimal = 1
		Dim oException As ApiException = mCPEx.Clone()

		oException.SetSource(New StackFrame)
		oException.SetLogs(CPLogLevelType.Full, "Find Exchange Rate", "[FindExchangeRate]")
		Try
			validateConnection()

			' New Guid throws when Resource.Id is not a Guid; that case lands in the Catch and
			' yields -1.
			If CheckCommand.GetExchangeRate(New System.Guid(Resource.Id), Currency.Id, _sBaseCurrency, ExpenseDate).Found Then
				dblRate = CheckCommand.GetExchangeRate(New System.Guid(Resource.Id), Currency.Id, _sBaseCurrency, ExpenseDate).ReturnAmount
			Else
				dblRate = -1
			End If
		Catch ex As Exception
			dblRate = -1
			oException.CopyError(ex, True)
		Finally
			mCPEx.CopyError(oException, False)
			oException.WriteLogs(False)
			oException = Nothing
		End Try
		Return dblRate
	End Function

	''' <summary>
	''' Reads only the first row of ExpenseGetTax for the work location, category, type and date. If
	''' the reader is missing or closed, error -1519 is set; if there is no row, nothing is changed.
	''' </summary>
	Private Sub ValidateAndSetExpenseTax(ByVal objOriginal As ApiExpense)
		Dim dbAdapter As New DBAccess(mCPCon.ConnectionString, "SqlClient")
		Dim paramList As New ArrayList
		Dim oDataReader As IDataReader = Nothing
		Dim oException As ApiException = mCPEx.Clone()
		Dim decExpTaxRate As Decimal = 0
		Dim decExpAmount As Decimal = 0
		Dim decUpdatedTax As Decimal = 0
		Dim decTaxAmount As Decimal = 0
		Dim bRecoverable As Boolean = False
		Dim bBillableTax As Boolean = False
		Dim sRetId As String = String.Empty

		oException.SetSource(New StackFrame)
		oException.SetLogs(CPLogLevelType.Full, "Find expense tax", "[ValidateAndSetExpenseTax]")
		Try
			validateConnection()
			paramList.Add(New CPDBParameter("@WLGroupId", DbType.Guid, COMUtility.String2Guid(WorkLocationGroup.Id, False)))
			paramList.Add(New CPDBParameter("@WLocationId", DbType.Guid, COMUtility.String2Guid(WorkLocation.Id, False)))
			paramList.Add(New CPDBParameter("@ECategoryId", DbType.Guid, COMUtility.String2Guid(Category.Id, False)))
			paramList.Add(New CPDBParameter("@ETypeId", DbType.Guid, COMUtility.String2Guid(ExpenseType.Id, False)))
			paramList.Add(New CPDBParameter("@ExpenseDate", DbType.Date, ExpenseDate))

			' SequentialAccess requires columns to be read in rising ordinal order. The code reads
			' column 0, then 2, 3 and 4, so reordering these Get calls would fail.
			oDataReader = dbAdapter.ExecuteReader("ExpenseGetTax", paramList, CommandType.StoredProcedure, CommandBehavior.SequentialAccess, 0)
			If Not oDataReader Is Nothing AndAlso Not oDataReader.IsClosed Then
				If oDataReader.Read() Then
					sRetId = oDataReader.GetGuid(0).ToString
					' A recoverable tax id already on the entity that differs from the looked-up
					' one triggers warning -1528 before it is replaced.
					If Not RecoverableTax.Id = "" AndAlso Not COMUtility.CompareGuid(sRetId, RecoverableTax.Id) Then
						oException.SetWarnings(-1528, "")
					End If
					RecoverableTax.Id = sRetId
					' decExpAmount is the gross amount rounded to 8 places and is the base for the
					' computed tax. decTaxAmount is the same product unrounded and serves as the
					' ceiling checked below.
					decExpAmount = FormatNumber(Quantity * UnitPrice, 8)
					decTaxAmount = UnitPrice * Quantity
					' A gross amount beyond ±99,999,999,999.99 warns -1529 and sets the ceiling to
					' 0. Any nonzero tax then fails the check below.
					If decTaxAmount > 99999999999.99 OrElse decTaxAmount < -99999999999.99 Then
						oException.SetWarnings(-1529, "")
						decTaxAmount = 0
					End If
					If Trim(RecoverableTax.Id).Length = 0 Then
						' Without a recoverable tax id, a nonzero tax amount is zeroed with
						' warning -1530.
						If Me.TaxAmount <> 0 Then
							Me.TaxAmount = 0
							oException.SetWarnings(-1530, "")
						End If
					Else
						decExpTaxRate = oDataReader.GetDecimal(2)
						bRecoverable = oDataReader.GetBoolean(3)
						bBillableTax = oDataReader.GetBoolean(4)
						' On update, _bTaxAmountInput is recomputed as "tax differs from the
						' original". With no original, the flag keeps whatever value it already
						' had.
						If Not objOriginal Is Nothing Then
							If TaxAmount = objOriginal.TaxAmount Then
								_bTaxAmountInput = False
							Else
								_bTaxAmountInput = True
							End If
						End If
						' For a tax-inclusive amount, tax = amount × rate / (rate + 100). For
						' example, rate 10 and 2 × 55 = 110 gives 10/110 = 0.09090909; 110 ×
						' 0.09090909 rounds to 10.00. The tax is recomputed unless the caller
						' supplied it and the tax is billable.
						If decExpTaxRate <> 0 AndAlso bRecoverable Then
							If Not _bTaxAmountInput OrElse Not bBillableTax Then
								decUpdatedTax = FormatNumber(Convert.ToDouble(decExpTaxRate) / FormatNumber(decExpTaxRate + 100, 4), 8)
								decUpdatedTax = FormatNumber(decExpAmount * decUpdatedTax, 2)
								If Me.TaxAmount <> decUpdatedTax Then
									Me.TaxAmount = decUpdatedTax
								End If
							End If
						ElseIf Not bRecoverable AndAlso _bTaxAmountInput AndAlso Not bBillableTax Then
							Me.TaxAmount = 0
							oException.SetWarnings(-1531, "")
						End If
						' The tax must be strictly smaller in magnitude than the gross amount and
						' have the same sign. For example, gross 110 with tax 110 sets error
						' -1532, and so does gross -50 with tax -50.
						If (Me.TaxAmount >= decTaxAmount AndAlso Me.TaxAmount > 0) OrElse (Me.TaxAmount <= decTaxAmount AndAlso Me.TaxAmount < 0) Then
							oException.SetError(-1532, "", True, "")
						End If
					End If
					oDataReader.Close()
				End If
			Else
				oException.SetError(-1519, "", True, "")
			End If

		Catch ex As Exception
			oException.CopyError(ex, True)
		Finally
			' Closes the reader when an exception skipped the Close inside the Try.
			If Not oDataReader Is Nothing AndAlso Not oDataReader.IsClosed Then oDataReader.Close()
			mCPEx.CopyError(oException, False)
			oException.WriteLogs(False)
			oException = Nothing
		End Try

	End Sub

	''' <summary>
	''' Requires exactly one ExpenseType row. For quantity and unit cost, a fixed value is forced
	''' whenever it differs, with warning -1533 naming the field. A value that is not fixed only
	''' fills in on CREATE when the caller gave none. Currency follows the same pattern: a disabled
	''' currency is forced to the type's default, compared case-insensitively, with warning -1537.
	''' An enabled currency is filled on CREATE only when it is empty.
	''' </summary>
	Private Sub ValidateAndSetDefaultValue(ByVal objOriginal As ApiExpense)
		Dim oException As ApiException = mCPEx.Clone()
		oException.SetSource(New StackFrame)
		oException.SetLogs(CPLogLevelType.Full, "Set not editabe default values", "[SetNotEditableDefaultValue]")

		Try
			validateConnection()

			Dim sSQL As String
			Dim paramList As ArrayList
			Dim ds As DataSet = New DataSet
			Dim oApiLookup As New ApiLookup

			' ISNULL makes DefaultCurrencyCode an empty string rather than DBNull, so the ToLower
			' calls and the empty check below work.
			sSQL = "SELECT Quantity, FixedQuantity, UnitCost, FixedUnitCost, ISNULL(DefaultCurrencyCode,'') DefaultCurrencyCode, EnableCurrency, EnableTax, RecoverableTaxId, AutoCalculateTax FROM ExpenseType WHERE ExpenseTypeId = ?"
			paramList = New ArrayList
			paramList.Add(New CPDBParameter("@ExpenseTypeId", DbType.Guid, COMUtility.String2Guid(ExpenseType.Id, False)))

			oApiLookup.CPConnection = mCPCon
			ds = oApiLookup.executeDataSet(sSQL, paramList, CommandType.Text)
			If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count = 1 Then
				If CBool(ds.Tables(0).Rows(0)("FixedQuantity")) Then
					' On update, the value is compared with both the original and the new
					' quantity, so a stored value that no longer matches the type is also reset.
					' For example, with a fixed quantity of 1, a caller sending 3 gets 1 plus the
					' warning.
					If (objOriginal Is Nothing AndAlso ds.Tables(0).Rows(0)(EXPQUANTITY) <> Quantity) OrElse (Not objOriginal Is Nothing AndAlso (ds.Tables(0).Rows(0)(EXPQUANTITY) <> objOriginal.Quantity OrElse ds.Tables(0).Rows(0)(EXPQUANTITY) <> Quantity)) Then
						Quantity = CDbl(ds.Tables(0).Rows(0)(EXPQUANTITY))
						oException.SetWarnings(-1533, "[QTY]")
					End If
				Else
					If Not _bQuantityInput AndAlso mAction = CPObjectAction.CREATE Then
						Quantity = CDbl(ds.Tables(0).Rows(0)(EXPQUANTITY))
					End If
				End If
				If CBool(ds.Tables(0).Rows(0)("FixedUnitCost")) Then
					If (objOriginal Is Nothing AndAlso ds.Tables(0).Rows(0)("UnitCost") <> UnitPrice) OrElse (Not objOriginal Is Nothing AndAlso (ds.Tables(0).Rows(0)("UnitCost") <> objOriginal.UnitPrice OrElse ds.Tables(0).Rows(0)("UnitCost") <> UnitPrice)) Then
						UnitPrice = CDbl(ds.Tables(0).Rows(0)("UnitCost"))
						oException.SetWarnings(-1533, "[UnitPrice]")
					End If
				Else
					If Not _bUnitPriceInput AndAlso mAction = CPObjectAction.CREATE Then
						UnitPrice = CDbl(ds.Tables(0).Rows(0)("UnitCost"))
					End If
				End If
				If Not ds.Tables(0).Rows(0)("EnableCurrency") Then
					If (objOriginal Is Nothing AndAlso ds.Tables(0).Rows(0)("DefaultCurrencyCode").ToLower <> Currency.Id.ToLower) OrElse (Not objOriginal Is Nothing AndAlso (ds.Tables(0).Rows(0)("DefaultCurrencyCode").ToLower <> objOriginal.Currency.Id.ToLower OrElse ds.Tables(0).Rows(0)("DefaultCurrencyCode").ToLower <> Currency.Id.ToLower)) Then
						Currency.Id = ds.Tables(0).Rows(0)("DefaultCurrencyCode")
						mCPVars.SetValueAssigned("Currency", False)
						' A type with no default currency falls back to _sBaseCurrency.
						If String.IsNullOrEmpty(Currency.Id) Then
							Currency.Id = _sBaseCurrency
						End If

						oException.SetWarnings(-1537, "[Currency]")
					End If
				Else
					If Currency.Id.Length = 0 AndAlso mAction = CPObjectAction.CREATE Then
						Currency.Id = ds.Tables(0).Rows(0)("DefaultCurrencyCode")
						mCPVars.SetValueAssigned("Currency", False)
					End If
				End If
			End If
			' ApiLookup keeps its errors on its own CPException instead of throwing, so they are
			' copied in explicitly.
			If oApiLookup.CPException.HasError() Then
				oException.CopyError(oApiLookup.CPException, False)
			End If

		Catch ex As Exception
			oException.CopyError(ex, True)
		Finally
			mCPEx.CopyError(oException, False)
			oException.WriteLogs(False)
			oException = Nothing
		End Try
	End Sub

	''' <summary>
	''' The stored procedure returns ValidTask and ValidFF flags for the resource and project. An
	''' invalid task or fixed fee is cleared, with warning -1541 or -1542.
	''' </summary>
	Private Sub ValidateTaskAndFixedFee()
		Dim oException As ApiException = mCPEx.Clone()
		Dim ds As New DataSet
		Dim oAPIExpense As ApiLookup
		Dim paramlist As ArrayList = New ArrayList

		oException.SetSource(New StackFrame)
		oException.SetLogs(CPLogLevelType.Full, "Validation if the task/fixedfee is associated with the project for the expense.", "[ValidateTaskAndFixedFee]")
		Try
			validateConnection()
			oAPIExpense = New ApiLookup()
			oAPIExpense.CPConnection = mCPCon
			paramlist.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(Resource.Id, False)))
			paramlist.Add(New CPDBParameter("@ProjectId", DbType.Guid, COMUtility.String2Guid(Project.Id, False)))
			paramlist.Add(New CPDBParameter("@TaskId", DbType.Guid, COMUtility.String2Guid(AssociatedTask.Id, True)))
			paramlist.Add(New CPDBParameter("@FixedFeeID", DbType.Guid, COMUtility.String2Guid(FixedFee.Id, True)))

			ds = oAPIExpense.executeDataSet("API_ValidateTaskAndFixedFee", paramlist, CommandType.StoredProcedure)
			' A lookup error ends the method early. Finally still runs, so that error still
			' reaches mCPEx.
			If oAPIExpense.CPException.HasError() Then
				oException.CopyError(oAPIExpense.CPException, False)
				Return
			End If
			If Not ds Is Nothing AndAlso ds.Tables.Count > 0 And ds.Tables(0).Rows.Count > 0 Then
				If Not ds.Tables(0).Rows(0)("ValidTask") Then
					AssociatedTask.Id = ""
					oException.SetWarnings(-1541, "")
				End If
				If Not ds.Tables(0).Rows(0)("ValidFF") Then
					FixedFee.Id = ""
					oException.SetWarnings(-1542, "")
				End If
			End If
		Catch ex As Exception
			oException.CopyError(ex, True)
		Finally
			mCPEx.CopyError(oException, False)
			oException.WriteLogs(False)
			oException = Nothing
			oAPIExpense = Nothing
			paramlist = Nothing
		End Try
	End Sub

	''' <summary>
	''' Saves the expense's user-defined fields through ApiUDF2 under entity 8 and ExpenseId, and
	''' returns Save's result or -1 on exception. An empty sUDF falls back to _sxmlUDF, and the same
	''' string is passed as both sxmlUDF and sxmlUDFFields.
	''' </summary>
	Private Function interSaveUDF(Optional ByVal sUDF As String = "", Optional ByVal bValidate As Boolean = False) As Integer
		Dim oException As ApiException = mCPEx.Clone()
		oException.SetSource(New StackFrame)
		Dim iRet As Integer

		Try
			oException.SetLogs(CPLogLevelType.Reference, sUDF, "sUDF:")
			oException.SetLogs(CPLogLevelType.Reference, CStr(bValidate), "bValidate:")
			If sUDF = "" Then
				sUDF = _sxmlUDF
			End If
			oException.SetLogs(CPLogLevelType.Full, sUDF, "UDF string for Save:")
			Dim apiUDF As New ApiUDF2
			apiUDF.Entity = 8
			apiUDF.EntityId = ExpenseId
			apiUDF.CPConnection = mCPCon
			apiUDF.CPClientCulture = mClientCulture
			apiUDF._Action = _Action
			apiUDF.sxmlUDF = sUDF
			apiUDF.sxmlUDFFields = sUDF
			apiUDF.MetadataCheck = BypassMetadataCheck

			iRet = apiUDF.Save(bValidate)
		Catch oExcept As Exception
			oException.CopyError(oExcept, False)
			iRet = -1
		Finally
			' Unlike the other methods here, errors reach mCPEx only when present, and no logs are
			' written.
			If oException.HasError() Then
				mCPEx.CopyError(oException, False)
			End If
			oException = Nothing
		End Try

		Return iRet
	End Function

	''' <summary>
	''' Runs ApiUDF2.Validate on _sxmlUDF with the same entity setup as interSaveUDF. It returns
	''' that result, or -1 on exception; the initial -9 is overwritten on every path.
	''' </summary>
	Private Function validateUDF() As Integer
		Dim oException As ApiException = mCPEx.Clone()
		oException.SetSource(New StackFrame)
		Dim iRet As Integer = -9

		Try
			Dim oApiUDF As New ApiUDF2
			oApiUDF.Entity = 8
			oApiUDF.EntityId = ExpenseId
			oApiUDF.CPConnection = mCPCon
			oApiUDF._Action = _Action
			oApiUDF.CPClientCulture = mClientCulture
			oApiUDF.sxmlUDF = _sxmlUDF
			oApiUDF.MetadataCheck = BypassMetadataCheck
			iRet = oApiUDF.Validate
			' ApiUDF2 reports validation problems on its own CPException, so they are copied into
			' the local exception.
			If oApiUDF.CPException.HasError() Then
				oException.CopyError(oApiUDF.CPException, False)
			End If
			oApiUDF = Nothing

		Catch oExcept As Exception
			iRet = -1
			oException.CopyError(oExcept, True)

		Finally
			mCPEx.CopyError(oException, False)
			mCPEx.WriteLogs(False)
			oException.Dispose()
		End Try
		oException = Nothing
		Return iRet
	End Function

#End Region

End Class
