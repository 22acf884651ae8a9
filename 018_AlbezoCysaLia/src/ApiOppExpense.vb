' Wraps a single opportunity expense for the API layer. Property values live in the base class's
' mCPVars store. SetPropertiesByXML loads them from an XML request, ValidateMe checks them and
' AssignValues copies them onto a WrkExpenseEntity. Callers should parse, then validate, then
' assign, because parsing sets the Action and the two default flags that validation reads. During
' validation a given expense type can fill in a missing category, and, when flagged, the default
' quantity and unit cost through OpportunityCommand. The main methods copy their errors back into
' mCPEx, while the small lookup helpers only write their own logs and return False or leave values
' unchanged.
Imports System
Imports System.Collections
Imports System.Data
Imports System.Runtime.InteropServices
Imports System.Resources
Imports Albezo.BusinessServices.Opportunity
Imports Albezo.CommonServices.Shared
Imports Albezo.CommonServices.Shared.NameValueLists
Imports Albezo.CommonServices.DataAccess
Imports Albezo.Base.UIBase
Imports Albezo.Base.BusinessBase
Imports Albezo.CommonServices
Imports Csla.Data

<ClassInterface(ClassInterfaceType.AutoDual)> _
<System.Runtime.InteropServices.Guid("4BC3D76B-0A9F-460a-8B83-508D24FDE7A7")> _
Public Class ApiOppExpense
    Inherits APIBase
    Implements Base.BusinessBase.IOppExpenseBase

#Region "Entity Configuration"
    ''' <summary>
    ''' Same value as the class's Guid attribute.
    ''' </summary>
    Friend Const ClassId As String = "4BC3D76B-0A9F-460a-8B83-508D24FDE7A7"
    ''' <summary>
    ''' Returned by the read-only Entity property; ValidateMetadata passes CPEntity.OppExpense
    ''' directly rather than reading this constant.
    ''' </summary>
    Private Const _Entity As Albezo.CommonServices.Enumerations.CPEntity = Albezo.CommonServices.Enumerations.CPEntity.OppExpense
    Private Const _mVersion As String = "15.00"
    ''' <summary>
    ''' Compared against the billing office id in ValidateMe so that a null-GUID office is treated
    ''' like no office at all.
    ''' </summary>
    Private Const _NULLGUID As String = "{00000000-0000-0000-0000-000000000000}"
    ''' <summary>
    ''' The CreatedBy and UpdatedBy signatures are kept outside mCPVars, so AssignValues never
    ''' copies them; OnDeserialized replaces a Nothing value with a new Signature.
    ''' </summary>
    Private _CreatedBy As Albezo.CommonServices.DataTypes.Signature
    Private _UpdatedBy As Albezo.CommonServices.DataTypes.Signature
    Private _Deleted As Boolean
#End Region

    Private _oMetaData As ApiMetadata
    ''' <summary>
    ''' Kept outside mCPVars, so it is not part of the metadata check or of AssignValues. ValidateMe
    ''' and ValidateMetadata branch on it.
    ''' </summary>
    Private _Action As Base.BusinessBase.CPObjectAction
    Private _Lookup As ApiLookup
    ''' <summary>
    ''' True means ValidateMe should fetch the expense type's default unit cost. The UnitCost setter
    ''' clears it, so any explicit assignment wins over the default.
    ''' </summary>
    Private _bGetDefaultUnitCost As Boolean = True
    ''' <summary>
    ''' True means ValidateMe should fetch the expense type's default quantity. The Quantity setter
    ''' clears it, the same way the UnitCost setter clears the unit cost flag.
    ''' </summary>
    Private _bGetDefaultQuantity As Boolean = True
    ''' <summary>
    ''' Filled by GetBillingOfficeValues as short-date strings and read only by the date-range check
    ''' in ValidateMe.
    ''' </summary>
    Private _dtBillingOfficeStartDate As String
    Private _dtBillingOfficeEndDate As String

#Region "Implemented Properties"

    ''' <summary>
    ''' Set by SetPropertiesByXML through ConvertAction. It decides whether the id is required,
    ''' which metadata validation runs and whether quantity and unit cost defaults apply.
    ''' </summary>
    Public Property Action() As Base.BusinessBase.CPObjectAction Implements Base.BusinessBase.IOppExpenseBase.Action
        Set(ByVal Value As Base.BusinessBase.CPObjectAction)
            _Action = Value
        End Set
        Get
            Action = _Action
        End Get
    End Property
#End Region

#Region "Constructors and Initialization"
    Public Sub New()
        ' The exception object must exist before initial() runs, because initial() sets its
        ' source.
        mCPEx = New ApiException()
        initial()
    End Sub

    ''' <summary>
    ''' Resets the record to defaults. SetPropertiesByXML also calls it when bNotInitialize is
    ''' False.
    ''' </summary>
    Protected Overrides Sub initial()
        MyBase.initial()
        mCPEx.SetSource(New System.Diagnostics.StackFrame())
        _oMetaData = New ApiMetadata()
        _Lookup = New ApiLookup()
        ' Metadata is registered before the properties below are set, because every property
        ' setter writes into mCPVars under these names.
        setMetadataFields()
        'Set defaults
        Me.Category = New Albezo.CommonServices.DataTypes.Identity()
        Me.ExpenseType = New Albezo.CommonServices.DataTypes.Identity()
        ' The Quantity and UnitCost setters clear their default flags, so the flags are set back
        ' to True after these assignments. Swapping the order would stop a new record from ever
        ' receiving the expense type defaults.
        Me.Quantity = 0
        Me.UnitCost = 0
        _bGetDefaultQuantity = True
        _bGetDefaultUnitCost = True
        ' A new record starts with a multiplier of 100. SetPropertiesByXML reapplies this value
        ' for an Add request that leaves it blank.
        Me.ExpenseMultiplier = 100
        Me.ExpenseDate = Today
        Me.Comments = String.Empty
    End Sub

    ''' <summary>
    ''' Registers each property in mCPVars under its property name with two further names and a
    ''' DbType. ValidateMetadata later hands this store to ApiMetadata. OpportunityExpenseId is not
    ''' registered here; its setter adds it with a type.
    ''' </summary>
    Private Sub setMetadataFields()
        With Me.mCPVars
            .SetMetadata("Billable", "ExpBillable", "billable", DbType.Boolean)
            .SetMetadata("Capital", "ExpCapital", "capital", DbType.Boolean)
            .SetMetadata("Category", "ExpCategoryId", "category", DbType.Object)
            .SetMetadata("Comments", "ExpComments", "comments", DbType.String)
            .SetMetadata("ExpenseDate", "ExpExpenseDate", "expensedate", DbType.DateTime)
            .SetMetadata("ExpenseMultiplier", "ExpExpenseMultiplier", "expensemultiplier", DbType.Decimal)
            .SetMetadata("ExpenseType", "ExpExpenseTypeId", "expensetype", DbType.Object)
            .SetMetadata("Quantity", "ExpQuantity", "quantity", DbType.Decimal)
            .SetMetadata("UnitCost", "ExpUnitCost", "unitcost", DbType.Decimal)
        End With
    End Sub
#End Region

#Region "MustInherit Replacement checks"
    ''' <summary>
    ''' Checks the parsed values and records each failure as a numbered error on a cloned exception,
    ''' which the Finally block copies into mCPEx. The return value is True whenever no exception
    ''' escapes, so callers must inspect mCPEx for validation errors. Validation can change the
    ''' record: it may set the category, quantity, unit cost or date. sFPBillingOfficeId must not be
    ''' Nothing, since its Length is read. orgOppExpense is passed on to the metadata check for
    ''' updates.
    ''' </summary>
    Friend Function ValidateMe(ByVal BypassMetadataCheck As CPMetadataCheck, ByVal sFPBillingOfficeId As String, Optional ByVal orgOppExpense As ApiOppExpense = Nothing) As Boolean
        Dim oTmpEx As ApiException
        Dim stk As New System.Diagnostics.StackFrame
        oTmpEx = mCPEx.Clone()
        oTmpEx.SetSource(New System.Diagnostics.StackFrame)

        Try
            oTmpEx.SetSource(stk)
            stk = Nothing
            oTmpEx.SetLogs(CPLogLevelType.LogDebug, "Initial Data Validation")
            ' An Add may come without an id; every other action needs a valid one (-948).
            If Not COMUtility.IsValidId(Me.OpportunityExpenseId) AndAlso Not Action = CPObjectAction.CPObjectActionAdd Then
                'error > OpportunityExpenseId is required
                oTmpEx.SetError(-948, "The OpportunityExpenseId is required.")
            End If

            'Check and validate expense type and category
            'Accepts either the category or the type or both
            'When the user provides both, we check if the type belongs
            'to the category.
            If (COMUtility.IsValidId(Me.ExpenseType.Id)) Then
                ' With only a type given, the category is looked up from the type. If that lookup
                ' fails, Category stays invalid and ValidateCategoryAndType returns False, so the
                ' request ends with -921.
                If (COMUtility.IsValidId(Me.Category.Id) = False) Then
                    GetExpenseCategoryByType(Me.ExpenseType.Id)
                End If
                ' Runs only when SetPropertiesByXML left a flag set, which happens only for an Add
                ' whose XML omitted or blanked quantity or unit cost.
                If (_bGetDefaultQuantity Or _bGetDefaultUnitCost) Then
                    GetExpenseTypeDefaultValues(Me.ExpenseType.Id)
                End If
                ' Checked after the category may have been filled in. A category filled in from
                ' the type should match it, so -921 mostly reports a category the caller supplied.
                If (ValidateCategoryAndType() = False) Then
                    oTmpEx.SetError(-921, "The selected expense type does not belong to selected expense category.")
                End If
            Else 'EndIf COMUtility.IsValidId (Me.ExpenseType.Id)
                ' Without a type, the category is mandatory (-1403) and must exist as a
                ' non-deleted row of ExpenseCategory (-1404). Any database failure in
                ' verifyIfIdExists also reads as -1404.
                If (COMUtility.IsValidId(Me.Category.Id) = False) Then
                    'error > The expense category is required
                    oTmpEx.SetError(-1403, "The expense category is required.")
                ElseIf (verifyIfIdExists(Me.Category.Id, DbType.Guid, "ExpenseCategory", "Id") = False) Then
                    'error > The expense category is invalid
                    oTmpEx.SetError(-1404, "The expense category is invalid.")
                End If
            End If

            ' Rejects comments that COMUtility.IsValidateString refuses. The error text names the
            ' pipe character.
            If (Not COMUtility.IsValidateString(Me.Comments)) Then
                'error > The comments cannot contain any of the following character(s): |
                oTmpEx.SetError(-931, "The comments cannot contain any of the following character(s): |.")
            End If

            'Validate the ExpenseDate
            If (Me.ExpenseDate = Nothing) Then
                ' An ExpenseDate equal to Nothing, the Date default, is replaced with today rather
                ' than rejected.
                Me.ExpenseDate = Today
            ElseIf (IsDate(Trim(Me.ExpenseDate)) = False) Then
                'Error: The Expense Date is not a valid date
                oTmpEx.SetError(-933, "The Expense Date is not a valid date.")
            End If 'EndIf (Me.ExpenseDate = Nothing) Then

            ' Allowed range is 0 to 999.99 inclusive. For example, 1000 or -1 gives -998, while 0
            ' and 999.99 both pass.
            If (Me.ExpenseMultiplier < 0) Then
                oTmpEx.SetError(-998, "The expense multiplier must be a positive number and cannot exceed 999.99.")
            ElseIf (Me.ExpenseMultiplier > 999.99) Then
                oTmpEx.SetError(-998, "The expense multiplier must be a positive number and cannot exceed 999.99.")
            End If

            ' Allowed range is -9999999.99 to 9999999.99. For example, 10000000 gives -905.
            If (Me.Quantity < -9999999.99) Then
                'error > The quantity must be a number between -9999999.99 and 9999999.99.
                oTmpEx.SetError(-905, "The quantity must be a number between -9999999.99 and 9999999.99.")
            ElseIf (Me.Quantity > 9999999.99) Then
                'error > The quantity must be a number between -9999999.99 and 9999999.99.
                oTmpEx.SetError(-905, "The quantity must be a number between -9999999.99 and 9999999.99.")
            End If

            ' Allowed range is -99999999999.9999 to 99999999999.9999, checked the same way as
            ' quantity with error -918.
            If (Me.UnitCost < -99999999999.9999) Then
                'error > The unit cost must be a number between -99999999999.9999 and 99999999999.9999.
                oTmpEx.SetError(-918, "The unit cost must be a number between -99999999999.9999 and 99999999999.9999.")
            ElseIf (Me.UnitCost > 99999999999.9999) Then
                'error > The unit cost must be a number between -99999999999.9999 and 99999999999.9999.
                oTmpEx.SetError(-918, "The unit cost must be a number between -99999999999.9999 and 99999999999.9999.")
            End If

            ' One negative factor is allowed, but not two. Quantity -2 with unit cost 5 passes;
            ' quantity -2 with unit cost -5 gives -919.
            If (Me.Quantity < 0 AndAlso Me.UnitCost < 0) Then
                'error > The quantity and unit cost cannot both be negative.
                oTmpEx.SetError(-919, "The quantity and unit cost cannot both be negative.")
            End If

            ' The billing office range check is skipped when the office id is empty or equals
            ' _NULLGUID. Otherwise the office dates are loaded and a date outside them gives -922.
            If (sFPBillingOfficeId.Length > 0 AndAlso Not sFPBillingOfficeId = _NULLGUID) Then
                GetBillingOfficeValues(sFPBillingOfficeId)
                If (Me.ExpenseDate < _dtBillingOfficeStartDate OrElse Me.ExpenseDate > _dtBillingOfficeEndDate) Then
                    'error > Expense Date must be between the start and end dates of the billing office associated
                    'with the project.
                    oTmpEx.SetError(-922)
                End If
            End If
            'Verify the custom fields here
            If Not oTmpEx.HasError And BypassMetadataCheck <> CPMetadataCheck.Bypass Then
                ' Custom field metadata is checked only when the built-in checks raised no error
                ' and the caller did not ask for Bypass. Every failing field is added as a log,
                ' followed by one summary error; for example, three failures give -89 with "3
                ' items failed."
                Dim oLogs As CPLogs
                oLogs = ValidateMetadata(BypassMetadataCheck, orgOppExpense)
                If oLogs.Count > 0 Then
                    For ix = 0 To oLogs.Count - 1
                        oTmpEx.AddLog(oLogs.Item(ix))
                    Next
                    oTmpEx.SetError(-89, oLogs.Count & " items failed.")
                End If

            End If
            Return True
        Catch ex As Exception
            ' An unexpected exception turns into an error on the clone and a False return. In both
            ' cases the Finally block copies the errors to mCPEx and writes the logs.
            oTmpEx.CopyError(ex)
            Return False
        Finally
            mCPEx.CopyError(oTmpEx)
            mCPEx.WriteLogs()
            oTmpEx.Dispose()
        End Try

    End Function
#End Region

#Region "Metadata Functions "
    ''' <summary>
    ''' Runs the ApiMetadata check for Add or Update against the current mCPVars. For other actions
    ''' it returns the empty CPLogs created here, which ValidateMe treats as no failures. Errors
    ''' from the check itself go to mCPEx; field failures come back in the returned collection.
    ''' </summary>
    Private Function ValidateMetadata(ByVal BypassMetadataCheck As CPMetadataCheck, Optional ByVal orgOppExpense As ApiOppExpense = Nothing) As Albezo.CommonServices.DataTypes.CPLogs

        Dim oTmpEx As ApiException
        oTmpEx = mCPEx.Clone
        Dim stk As New System.Diagnostics.StackFrame
        Dim oLogsTmp As New Albezo.CommonServices.DataTypes.CPLogs
        Try
            oTmpEx.SetSource(stk)
            stk = Nothing
            oTmpEx.SetLogs(CPLogLevelType.LogDebug, "validateMetadata")
            ' ApiMetadata needs the current connection before Validate is called.
            _oMetaData.CPConnection = mCPCon
            If Me.Action = CPObjectAction.CPObjectActionAdd Then
                oLogsTmp = _oMetaData.Validate(CPEntity.OppExpense, Me.mCPVars, BypassMetadataCheck, Me.Action)

            End If
            'Update
            If Me.Action = CPObjectAction.CPObjectActionUpdate Then
                ' An update also passes the record id and the original record's mCPVars, so
                ' orgOppExpense is dereferenced here and must be supplied for updates.
                oLogsTmp = _oMetaData.Validate(CPEntity.OppExpense, Me.mCPVars, BypassMetadataCheck, Me.Action, Me.OpportunityExpenseId, orgOppExpense.mCPVars)
            End If
            If oLogsTmp IsNot Nothing Then
                Dim iCount As Integer = oLogsTmp.Count
                If iCount = 0 Then
                    oTmpEx.SetLogs(CPLogLevelType.LogInfo, "Validate Metadata successfully.")
                Else
                    ' Logs the failure count and appends the failing entries to the clone's logs,
                    ' as well as returning them.
                    oTmpEx.SetLogs(CPLogLevelType.LogInfo, CStr(iCount), "Total not valid fields:")
                    oTmpEx.Logs.Append(oLogsTmp)
                End If
            End If

        Catch ex As Exception
            oTmpEx.CopyError(ex)
        Finally
            mCPEx.CopyError(oTmpEx)
            oTmpEx.WriteLogs(False)
            oTmpEx.Dispose()
        End Try
        Return oLogsTmp

    End Function

#End Region

#Region "FP Exception Synchronization "
    ''' <summary>
    ''' Asks OpportunityCommand whether the expense type belongs to the category. The result is
    ''' False when either id is invalid or the call throws; the exception is only logged, never
    ''' copied to mCPEx.
    ''' </summary>
    Private Function ValidateCategoryAndType() As Boolean
        Dim oTmp As ApiException
        oTmp = mCPEx.Clone()
        oTmp.SetSource(New Diagnostics.StackFrame)

        ValidateCategoryAndType = False

        Try
            ' Both ids are converted with New Guid, so they must be valid GUID strings before this
            ' call.
            If COMUtility.IsValidId(Me.Category.Id) And COMUtility.IsValidId(Me.ExpenseType.Id) Then
                ValidateCategoryAndType = OpportunityCommand.IsExpenseCategoryType(New Guid(Me.Category.Id), New Guid(Me.ExpenseType.Id)).bReturn
            End If

        Catch ex As Exception
            ValidateCategoryAndType = False
            oTmp.CopyError(ex, True)
        Finally
            If (oTmp.HasError) Then oTmp.WriteLogs()
            oTmp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reports whether a non-deleted row exists in sTableName whose sFilterId column equals sId.
    ''' The table and column names are placed into the SQL text, while the id travels as the single
    ''' positional parameter. Any failure is logged and returns False, which the caller cannot tell
    ''' apart from a missing row.
    ''' </summary>
    Private Function verifyIfIdExists(ByVal sId As String, ByVal iDbType As Integer, ByVal sTableName As String, ByVal sFilterId As String) As Boolean
        Dim oTmp As ApiException
        oTmp = mCPEx.Clone()
        oTmp.SetSource(New System.Diagnostics.StackFrame)
        oTmp.SetLogs(CPLogLevelType.LogVerbose, sId, "sId:")
        oTmp.SetLogs(CPLogLevelType.LogVerbose, sTableName, "sTableName:")
        Try
            Dim bIdExists As Boolean
            Dim sSql As String
            Dim oParams As ArrayList = New ArrayList
            Dim oLookup As ApiLookup = New ApiLookup
            ' Build up the query
            sSql = "SELECT 1 FROM " & sTableName & " WITH (NOLOCK) WHERE Deleted=0 AND " & sFilterId & "=?"
            ' Handle field types
            If iDbType = DbType.Guid Then
                ' For a Guid column the string id is converted with COMUtility.String2Guid before
                ' binding; any other type is bound as the raw string.
                oParams.Add(New CPDBParameter("@Id", iDbType, COMUtility.String2Guid(sId)))
            Else
                oParams.Add(New CPDBParameter("@Id", iDbType, sId))
            End If
            ' Check if the id exists
            oLookup.CPConnection = mCPCon
            bIdExists = oLookup.exists(sSql, oParams)
            oTmp.SetLogs(CPLogLevelType.LogInfo, bIdExists)
            oParams = Nothing
            oLookup = Nothing

            Return bIdExists
        Catch ex As Exception
            oTmp.CopyError(ex, True)
            Return False
        Finally
            If (oTmp.HasError) Then oTmp.WriteLogs()
            oTmp = Nothing
        End Try
    End Function
#End Region

#Region "Primary Methods(Implemented ) "

    ''' <summary>
    ''' Copies onto the entity only the fields for which mCPVars reports a value. Fields the request
    ''' never set stay as they are on the entity, which lets an update change just a few properties.
    ''' Errors reach mCPEx only if the copy throws.
    ''' </summary>
    Friend Sub AssignValues(ByRef cpOppExpense As WrkExpenseEntity)
        Dim oTmp As ApiException
        oTmp = mCPEx.Clone
        oTmp.SetSource(New System.Diagnostics.StackFrame())
        Try

            With cpOppExpense
                If mCPVars.HasValue("OpportunityExpenseId") Then .OpportunityExpensesId = COMUtility.GetGUID(OpportunityExpenseId)
                If mCPVars.HasValue("Billable") Then .Billable = Me.Billable
                If mCPVars.HasValue("Capital") Then .Capital = Me.Capital
                If mCPVars.HasValue("Comments") Then .Comments = Me.Comments
                ' Category uses COMUtility.Empty2IdentityField while ExpenseType uses
                ' Empty2IdentityFieldNullable.
                If mCPVars.HasValue("Category") Then .CategoryId = COMUtility.Empty2IdentityField(Me.Category.Id)
                If mCPVars.HasValue("ExpenseType") Then .ExpenseTypeId = COMUtility.Empty2IdentityFieldNullable(Me.ExpenseType.Id)
                If mCPVars.HasValue("ExpenseDate") Then .ExpenseDate = Me.ExpenseDate
                If mCPVars.HasValue("ExpenseMultiplier") Then .ExpenseMultiplier = Me.ExpenseMultiplier
                If mCPVars.HasValue("Quantity") Then .Quantity = Me.Quantity
                If mCPVars.HasValue("UnitCost") Then .UnitCost = Me.UnitCost
                ' Set to False for every record passed through this method, whether or not any
                ' field was copied.
                .ManualRecord = False
            End With

        Catch ex As Exception
            oTmp.CopyError(ex)
        End Try
        If oTmp.HasError Then
            mCPEx.CopyError(oTmp)
            oTmp.WriteLogs(False)
        End If
        oTmp.Dispose()

    End Sub

#End Region

#Region "Helper methods"
    ''' <summary>
    ''' Stores the office's start and end dates as short-date strings for ValidateMe. It calls
    ''' OpportunityCommand.GetBillingOfficeDates once for each date, and New Guid throws on a
    ''' malformed id. Unlike the other helpers it has no Try block, so a failure propagates to
    ''' ValidateMe's Catch.
    ''' </summary>
    Private Sub GetBillingOfficeValues(ByVal sFPBillingOfficeId As String)
        If sFPBillingOfficeId.Length > 0 Then

            _dtBillingOfficeStartDate = FormatDateTime(OpportunityCommand.GetBillingOfficeDates(New Guid(sFPBillingOfficeId)).StartDate, DateFormat.ShortDate)

            _dtBillingOfficeEndDate = FormatDateTime(OpportunityCommand.GetBillingOfficeDates(New Guid(sFPBillingOfficeId)).EndDate, DateFormat.ShortDate)

        End If
    End Sub

    Private Sub GetExpenseTypeDefaultValues(ByVal sExpenseTypeId As String)
        Dim oTmp As ApiException
        oTmp = mCPEx.Clone()
        oTmp.SetSource(New System.Diagnostics.StackFrame)
        Try

            If (COMUtility.IsValidId(sExpenseTypeId)) Then
                ' Each assignment goes through its setter, which clears its default flag.
                If _bGetDefaultQuantity Then Me.Quantity = OpportunityCommand.GetExpenseTypeDefaultValues(New Guid(sExpenseTypeId)).Quantity
                ' This is a separate check from the one above: setting Quantity clears only the
                ' quantity flag. Each default makes its own
                ' OpportunityCommand.GetExpenseTypeDefaultValues call.
                If _bGetDefaultUnitCost Then Me.UnitCost = OpportunityCommand.GetExpenseTypeDefaultValues(New Guid(sExpenseTypeId)).UnitCost
            End If

        Catch ex As Exception
            oTmp.CopyError(ex, True)
        Finally
            If (oTmp.HasError) Then oTmp.WriteLogs()
            oTmp = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Replaces Category.Id with the category that OpportunityCommand reports for the type. On
    ''' failure it only logs, leaving the category unchanged.
    ''' </summary>
    Private Sub GetExpenseCategoryByType(ByVal sTypeId As String)
        Dim oTmp As ApiException
        oTmp = mCPEx.Clone()
        oTmp.SetSource(New System.Diagnostics.StackFrame)
        Try

            If (COMUtility.IsValidId(sTypeId)) Then
                Me.Category.Id = OpportunityCommand.GetExpenseCategoryByType(New Guid(sTypeId)).CategoryId.ToString
            End If

        Catch ex As Exception
            oTmp.CopyError(ex, True)
        Finally
            If (oTmp.HasError) Then oTmp.WriteLogs()
            oTmp = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Maps a request action to CPObjectAction. Numeric input accepts codes 1 Add, 2 Update, 3
    ''' Delete and 9 Undelete. Text input is matched case-insensitively against the enum member
    ''' names, so "cpobjectactionupdate" selects Update. Anything else sets -987, which is copied to
    ''' mCPEx.
    ''' </summary>
    Private Function ConvertAction(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As Base.BusinessBase.CPObjectAction
        Dim stk As New System.Diagnostics.StackFrame
        Dim oTmpEx As ApiException
        oTmpEx = mCPEx.Clone
        oTmpEx.SetSource(stk)
        stk = Nothing
        If bisInputNumeric Then
            Select Case CStr(oSwitchSetting)
                Case "1"
                    ConvertAction = CPObjectAction.CPObjectActionAdd
                Case "2"
                    ConvertAction = CPObjectAction.CPObjectActionUpdate
                Case "3"
                    ConvertAction = CPObjectAction.CPObjectActionDelete
                Case "9"
                    ConvertAction = CPObjectAction.CPObjectActionUndelete
                Case Else
                    ' error > Invalid Action. 
                    oTmpEx.SetError(-987)
            End Select
        Else
            ' Each Case lowercases the enum's own name, so the accepted words follow the enum
            ' member names exactly.
            Select Case oSwitchSetting.ToString.ToLower
                Case CPObjectAction.CPObjectActionAdd.ToString.ToLower
                    ConvertAction = CPObjectAction.CPObjectActionAdd
                Case CPObjectAction.CPObjectActionUpdate.ToString.ToLower
                    ConvertAction = CPObjectAction.CPObjectActionUpdate
                Case CPObjectAction.CPObjectActionDelete.ToString.ToLower
                    ConvertAction = CPObjectAction.CPObjectActionDelete
                Case CPObjectAction.CPObjectActionUndelete.ToString.ToLower
                    ConvertAction = CPObjectAction.CPObjectActionUndelete
                Case Else
                    ' error > Invalid Action. 
                    oTmpEx.SetError(-987)
            End Select
        End If
        If oTmpEx.HasError Then mCPEx.CopyError(oTmpEx)

    End Function

    ''' <summary>
    ''' Returns True only for a valid id that OpportunityCommand reports as an existing opportunity
    ''' expense. An empty or malformed id returns False without a lookup, and errors are only
    ''' logged.
    ''' </summary>
    Friend Function Exists(Optional ByVal sId As String = "") As Boolean
        Dim oTmp As ApiException
        oTmp = mCPEx.Clone()
        oTmp.SetSource(New System.Diagnostics.StackFrame)
        Exists = False

        Try
            If (COMUtility.IsValidId(sId)) Then
                Exists = OpportunityCommand.IsOpportunityExpenseId(New Guid(sId)).bReturn
            End If

        Catch ex As Exception
            Exists = False
            oTmp.CopyError(ex, True)
        Finally
            If (oTmp.HasError) Then oTmp.WriteLogs()
            oTmp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the expenses of one opportunity as a DataSet. sOpportunityId is converted with
    ''' String2Guid, and iRetRows is passed through unchanged. Each row is projected to a fixed set
    ''' of columns, with CategoryName renamed ExpenseCategoryName. On failure the result is Nothing
    ''' and the error is copied to mCPEx.
    ''' </summary>
    Public Function GetList(ByVal sOpportunityId As String, Optional ByVal iRetRows As Short = -1) As DataSet
        Dim oTmp As ApiException
        oTmp = mCPEx.Clone()
        oTmp.SetSource(New System.Diagnostics.StackFrame)
        Dim ds As New DataSet
        Dim adp As New ObjectAdapter
        Dim source As Object = Nothing

        GetList = Nothing

        Try
            source = (From item In OpportunityExpensesNameValueList.GetList(COMUtility.String2Guid(sOpportunityId), iRetRows)
                      Select item.Value.OpportunityExpensesId, item.Value.OpportunityId, item.Value.OpportunityName,
                          item.Value.CustomerId, item.Value.CustomerName, item.Value.CategoryId,
                          ExpenseCategoryName = item.Value.CategoryName, item.Value.ExpenseTypeId, item.Value.ExpenseTypeName,
                          item.Value.Comments, item.Value.ExpenseDate, item.Value.Billable, item.Value.Capital,
                          item.Value.Quantity, item.Value.UnitCost, item.Value.ExpenseMultiplier).ToList
            ' ObjectAdapter builds the DataSet's table from the projected list, so the column
            ' names come from the projection above.
            adp.Fill(ds, source)
            GetList = ds
        Catch ex As Exception
            GetList = Nothing
            oTmp.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oTmp)
            oTmp.WriteLogs(False)
            oTmp = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Loads an XML request into this object and returns a status code. The code is 0 on success,
    ''' -10 when an update names an id that no longer exists, and -9 for a malformed id or an
    ''' unexpected exception, since iRet starts at -9. The default bNotInitialize of True keeps the
    ''' current values; passing False resets them through initial() before the XML is applied.
    ''' Errors are copied to mCPEx in the Finally block.
    ''' </summary>
    Friend Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Integer
        Dim oTmpEx As ApiException
        oTmpEx = mCPEx.Clone()

        Dim stk As New System.Diagnostics.StackFrame
        Dim oRequestDoc As New Xml.XmlDocument
        Dim doc As New Xml.XmlDocument
        Dim strOppExpenseId As String = String.Empty
        Dim iRet As Integer = -9

        Try
            oTmpEx.SetSource(stk)
            stk = Nothing

            ' A root wrapper is stripped only when "/root" appears after the first character. The
            ' element is then reached by the "//" searches below either way.
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If
            doc.LoadXml(COMUtility.CleanXMLString(sXML))
            If Not bNotInitialize Then Me.initial()

            'Get the action
            If doc.SelectSingleNode("//opportunityexpense/action") Is Nothing Then
                'error > Invalid XML String ; no action specified;no OpportunityExpense entry exists in the sXML string.
                oTmpEx.SetError(-941)
            Else
                Dim tmpAction As String = String.Empty
                Dim bContinue As Boolean = True
                ' Passed to ConvertAction as the numeric-input flag, so "2" takes the numeric
                ' branch and "CPObjectActionUpdate" takes the name branch. A missing action node
                ' gives -941, but parsing goes on.
                tmpAction = doc.SelectSingleNode("//opportunityexpense/action").InnerText
                If Not IsNumeric(tmpAction) Then bContinue = False
                Me.Action = ConvertAction(tmpAction, bContinue)

            End If

            'OpportunityExpenseId is not mandatory for Update and Delete call. 
            'We need to check whether the decoded id is valid or empty in case a value is specified. 
            If doc.SelectSingleNode("//opportunityexpenseid") IsNot Nothing Then
                ' An id node that is present but blank on an update falls back to the id already
                ' held by this object. For other actions a blank id is simply skipped.
                strOppExpenseId = doc.SelectSingleNode("//opportunityexpenseid").InnerText
                'Check if opportunityexpenseId is empty
                'Use OpportunityExpenseId property for update and delete call
                If Trim(strOppExpenseId).Length = 0 AndAlso Me.Action = CPObjectAction.CPObjectActionUpdate Then
                    strOppExpenseId = Me.OpportunityExpenseId
                End If
                If strOppExpenseId.Length > 0 Then
                    'Check the opportunityexpenseId
                    If COMUtility.IsValidId(strOppExpenseId, True) Then
                        If Me.Action = CPObjectAction.CPObjectActionUpdate Then
                            ' Existence is checked only for updates, so Add, Delete and Undelete
                            ' accept any well-formed id here.
                            If Not Exists(strOppExpenseId) Then
                                '-10 Record is no longer is database	
                                oTmpEx.SetError(-10, "Invalid OpportunityExpenseId.", False)
                                iRet = -10
                                ' Exit Try skips the remaining assignments but still runs Finally.
                                ' The status set just before is the one returned.
                                Exit Try
                            End If
                        End If
                        'Set the OpportunityExpenseId
                        Me.OpportunityExpenseId = strOppExpenseId
                    Else
                        '- 9 Invalid Id
                        oTmpEx.SetError(-9, "Invalid OpportunityExpenseId.")
                        iRet = -9
                        Exit Try
                    End If
                End If

            End If
            'Assign schema values
            Me.xmlNodeToEntity(doc.SelectSingleNode("//opportunityexpense"), False)
            'In update case, if only a few properties were set, we still need to set ID.
            If Me.Action = CPObjectAction.CPObjectActionUpdate AndAlso Len(Me.OpportunityExpenseId) = 0 Then Me.OpportunityExpenseId = strOppExpenseId
            ' Filter quantity , unit cost and expense multiplier information
            ' We shouldnt assign any values if user does not give
            ' any information for ADD operation
            ' We choose to ignore values for update functionality
            If Me.Action = CPObjectAction.CPObjectActionAdd Then
                ' The default flags are recomputed after the entity assignment, so they reflect
                ' the XML rather than whatever the assignment left in them. For an Add, a missing
                ' or blank quantity means ValidateMe fetches the type default; any given value,
                ' even 0, is kept. For any other action the flag is False, so no default is ever
                ' fetched.
                If doc.SelectSingleNode("//opportunityexpense/quantity") Is Nothing OrElse Trim(doc.SelectSingleNode("//opportunityexpense/quantity").InnerText) = "" Then
                    ' Set quantity as true
                    _bGetDefaultQuantity = True
                Else
                    _bGetDefaultQuantity = False
                End If
            Else
                _bGetDefaultQuantity = False
            End If

            If Me.Action = CPObjectAction.CPObjectActionAdd Then
                ' Unit cost follows the same rule as quantity: defaults are only for an Add that
                ' omits or blanks the value.
                If doc.SelectSingleNode("//opportunityexpense/unitcost") Is Nothing OrElse Trim(doc.SelectSingleNode("//opportunityexpense/unitcost").InnerText) = "" Then
                    'Set unitcost as true
                    _bGetDefaultUnitCost = True
                Else
                    _bGetDefaultUnitCost = False
                End If

            Else
                _bGetDefaultUnitCost = False
            End If

            If Me.Action = CPObjectAction.CPObjectActionAdd Then
                If doc.SelectSingleNode("//opportunityexpense/expensemultiplier") Is Nothing OrElse Trim(doc.SelectSingleNode("//opportunityexpense/expensemultiplier").InnerText) = "" Then
                    ' For an Add without a multiplier, 100 is put back, matching initial().
                    ' Updates keep whatever the record or the XML supplies.
                    Me.ExpenseMultiplier = 100
                End If
            End If

            iRet = 0

        Catch ex As Exception
            oTmpEx.CopyError(ex)
        Finally
            mCPEx.CopyError(oTmpEx)
            mCPEx.WriteLogs(False)
            oTmpEx.Dispose()
        End Try
        Return iRet
    End Function

    ''' <summary>
    ''' Returns every expense category as a DataSet with Id and Name columns built from the
    ''' name-value list's key and value. Errors yield Nothing and are copied to mCPEx.
    ''' </summary>
    Public Function GetExpenseCategories() As DataSet
        Dim oTmp As ApiException
        oTmp = mCPEx.Clone()
        oTmp.SetSource(New System.Diagnostics.StackFrame)
        Dim ds As New DataSet
        Dim adp As New ObjectAdapter
        Dim source As Object = Nothing

        GetExpenseCategories = Nothing

        Try
            ' The arguments "", 10000 and True are passed to ExpenseCategoryNameValueList.GetList
            ' unchanged.
            source = (From item In ExpenseCategoryNameValueList.GetList("", 10000, True) Select Id = item.Key, Name = item.Value).ToList
            adp.Fill(ds, source)
            GetExpenseCategories = ds
        Catch ex As Exception
            GetExpenseCategories = Nothing
            oTmp.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oTmp)
            oTmp.WriteLogs(False)
            oTmp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the expense types of one category as a DataSet with ExpenseTypeId and Description
    ''' columns. sCategoryId is converted with String2Guid, and errors yield Nothing and are copied
    ''' to mCPEx.
    ''' </summary>
    Public Function GetExpenseTypesByCategory(ByVal sCategoryId As String) As DataSet
        Dim oTmp As ApiException
        oTmp = mCPEx.Clone()
        oTmp.SetSource(New System.Diagnostics.StackFrame)
        Dim ds As New DataSet
        Dim adp As New ObjectAdapter
        Dim source As Object = Nothing
        GetExpenseTypesByCategory = Nothing

        Try
            source = (From item In ExpenseTypeNameValueList.GetList(COMUtility.String2Guid(sCategoryId)) Select ExpenseTypeId = item.Value.TypeId, Description = item.Value.TypeName).ToList
            adp.Fill(ds, source)
            GetExpenseTypesByCategory = ds

        Catch ex As Exception
            GetExpenseTypesByCategory = Nothing
            oTmp.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oTmp)
            oTmp.WriteLogs(False)
            oTmp = Nothing
        End Try
    End Function
#End Region

#Region "Serialization methods"

    ''' <summary>
    ''' After deserialization, Nothing values of both signatures, Comments and OpportunityExpenseId
    ''' are replaced with empty objects or strings, so later string and property access does not
    ''' meet Nothing.
    ''' </summary>
    <Runtime.Serialization.OnDeserialized()> _
    Private Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
        If _CreatedBy Is Nothing Then
            _CreatedBy = New Albezo.CommonServices.DataTypes.Signature
        End If
        If _UpdatedBy Is Nothing Then
            _UpdatedBy = New Albezo.CommonServices.DataTypes.Signature
        End If
        If Comments Is Nothing Then
            Comments = String.Empty
        End If
        If OpportunityExpenseId Is Nothing Then
            OpportunityExpenseId = String.Empty
        End If
    End Sub

#End Region


#Region "Implemented procedures"
    Public Property CreatedBy() As Albezo.CommonServices.DataTypes.Signature Implements Albezo.Base.BusinessBase.IBusinessPropertyBase.CreatedBy
        Get
            Return _CreatedBy
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Signature)
            _CreatedBy = Value
        End Set
    End Property
    ''' <summary>
    ''' Held in a plain field, so neither AssignValues nor the metadata check sees it.
    ''' </summary>
    Property Deleted() As Boolean Implements Base.BusinessBase.IBusinessPropertyBase.Deleted
        Get
            Return _Deleted
        End Get
        Set(ByVal Value As Boolean)
            _Deleted = Value
        End Set
    End Property
    ReadOnly Property Entity() As Albezo.CommonServices.Enumerations.CPEntity Implements Base.BusinessBase.IBusinessPropertyBase.Entity
        Get
            Entity = _Entity
        End Get
    End Property
    ReadOnly Property mVersion() As String Implements Base.BusinessBase.IBusinessPropertyBase.mVersion
        Get
            mVersion = _mVersion
        End Get
    End Property
    Public Property UpdatedBy() As Albezo.CommonServices.DataTypes.Signature Implements Albezo.Base.BusinessBase.IBusinessPropertyBase.UpdatedBy
        Get
            Return _UpdatedBy
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Signature)
            _UpdatedBy = Value
        End Set
    End Property

    ''' <summary>
    ''' This and the following record properties read and write mCPVars under the names registered
    ''' in setMetadataFields. That store is what HasValue in AssignValues and the metadata check
    ''' work on.
    ''' </summary>
    Public Property Billable() As Boolean Implements Base.BusinessBase.IOppExpenseBase.Billable
        Get
            Return mCPVars.GetProperty("Billable")
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("Billable", DbType.Boolean, value)
        End Set
    End Property

    Public Property Capital() As Boolean Implements Base.BusinessBase.IOppExpenseBase.Capital
        Get
            Return mCPVars.GetProperty("Capital")
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("Capital", DbType.Boolean, value)
        End Set
    End Property

    ''' <summary>
    ''' Category and ExpenseType are stored without a DbType. ValidateMe and
    ''' GetExpenseCategoryByType change Category.Id on the returned Identity rather than assigning a
    ''' new one.
    ''' </summary>
    Public Property Category As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IOppExpenseBase.Category
        Get
            Return mCPVars.GetProperty("Category")
        End Get
        Set(value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("Category", value)
        End Set
    End Property

    Public Property Comments() As String Implements Base.BusinessBase.IOppExpenseBase.Comments
        Get
            Return mCPVars.GetProperty("Comments")
        End Get
        Set(value As String)
            mCPVars.SetProperty("Comments", DbType.String, value)
        End Set
    End Property

    Public Property ExpenseDate() As Date Implements Base.BusinessBase.IOppExpenseBase.ExpenseDate
        Get
            Return mCPVars.GetProperty("ExpenseDate")
        End Get
        Set(value As Date)
            mCPVars.SetProperty("ExpenseDate", DbType.DateTime, value)
        End Set
    End Property

    Public Property ExpenseMultiplier() As Decimal Implements Base.BusinessBase.IOppExpenseBase.ExpenseMultiplier
        Get
            Return mCPVars.GetProperty("ExpenseMultiplier")
        End Get
        Set(value As Decimal)
            mCPVars.SetProperty("ExpenseMultiplier", DbType.Decimal, value)
        End Set
    End Property

    Public Property ExpenseType As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IOppExpenseBase.ExpenseType
        Get
            Return mCPVars.GetProperty("ExpenseType")
        End Get
        Set(value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("ExpenseType", value)
        End Set
    End Property

    ''' <summary>
    ''' Not registered in setMetadataFields; this setter adds it to mCPVars as a String.
    ''' AssignValues converts it with COMUtility.GetGUID.
    ''' </summary>
    Public Property OpportunityExpenseId() As String Implements Base.BusinessBase.IOppExpenseBase.OpportunityExpenseId
        Get
            Return mCPVars.GetProperty("OpportunityExpenseId")
        End Get
        Set(value As String)
            mCPVars.SetProperty("OpportunityExpenseId", DbType.String, value)
        End Set
    End Property

    Public Property Quantity() As Decimal Implements Base.BusinessBase.IOppExpenseBase.Quantity
        Get
            Return mCPVars.GetProperty("Quantity")
        End Get
        Set(value As Decimal)
            mCPVars.SetProperty("Quantity", DbType.Decimal, value)
            ' Clearing the flag marks the quantity as set explicitly, so ValidateMe will not
            ' overwrite it with the expense type default. This is why initial() sets the flag back
            ' to True after assigning 0.
            _bGetDefaultQuantity = False
        End Set
    End Property

    Public Property UnitCost() As Decimal Implements Base.BusinessBase.IOppExpenseBase.UnitCost
        Get
            Return mCPVars.GetProperty("UnitCost")
        End Get
        Set(value As Decimal)
            mCPVars.SetProperty("UnitCost", DbType.Decimal, value)
            ' Clears the unit cost default flag for the same reason as Quantity.
            ' GetExpenseTypeDefaultValues relies on this to fetch each default at most once.
            _bGetDefaultUnitCost = False
        End Set
    End Property

#End Region


End Class
