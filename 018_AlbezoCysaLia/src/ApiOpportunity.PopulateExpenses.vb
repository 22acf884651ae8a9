' Applies the API caller's expense entries to the opportunity's working expense records.
' PopulateExpenses first calls InsertTmpExpensesForGrid for the opportunity, billing office and
' login user. It then rejects duplicate expense ids and creates, edits or marks for deletion one
' WrkExpense per entry, saving each one that passes its rules. Errors and warnings collect on a
' clone of mCPEx and are copied back into it at the end. NormalizedExpenseKey gives the grouping
' key for the duplicate check.
Imports System.Text
Imports Albezo.Base.BusinessBase
Imports Albezo.BusinessServices.Opportunity
Imports Albezo.CysaLia.Enumerations
Imports Albezo.CysaLia.Validator
Imports Albezo.CommonServices
Imports Albezo.CommonServices.BO.DataTypes
Imports Albezo.LegacyInterface

Partial Public Class ApiOpportunity
    Inherits APIEntityBase
    Implements IOpportunityBase

#Region "Private functions"

    ''' <summary>
    ''' mOpportunity supplies the existing Expenses for the duplicate check and the OpportunityId
    ''' for the ownership checks. Its bSaveExpenses flag is set when any entry is saved or deleted.
    ''' bFPChanged is only passed on to InsertTmpExpensesForGrid.
    ''' </summary>
    Private Sub PopulateExpenses(ByRef mOpportunity As BusinessServices.Opportunity.OpportunityEntity, bFPChanged As Boolean)
        Dim mOppExpense As BusinessServices.Opportunity.WrkExpenseEntity = Nothing
        Dim oppExpenseID, itemGuid As Guid
        Dim oppExpenseList As List(Of ApiOppExpense)
        Dim distinctOppExpenseList As List(Of ApiOppExpense)
        Dim apiExpenseList As New List(Of ApiOppExpense)
        Dim apiExpenseItem As ApiOppExpense
        Dim oErrMsg As New StringBuilder
        ' Errors go on a separate clone so they can be merged into mCPEx in one step at the end of
        ' the method.
        Dim opportunityAPIException As ApiException = mCPEx.Clone
        opportunityAPIException.SetSource(New StackFrame())
        If OppExpenses.Count > 0 Then
            ' The office id falls back to Guid.Empty when it is an empty string, the all-zero
            ' Guid, or rejected by IsValidId.
            If FPBillingOffice.Id.Length > 0 Then
                If New Guid(FPBillingOffice.Id) <> Guid.Empty Then
                    If COMUtility.IsValidId(FPBillingOffice.Id, False) Then
                        BusinessServices.Opportunity.WrkExpenseFiscalPeriodEntityList.InsertTmpExpensesForGrid(COMUtility.GetGUID(OpportunityId), COMUtility.GetGUID(FPBillingOffice.Id), COMUtility.GetGUID(mCPCon.LoginUser.UserId), bFPChanged)
                    Else
                        'set office Guid to nothing
                        BusinessServices.Opportunity.WrkExpenseFiscalPeriodEntityList.InsertTmpExpensesForGrid(COMUtility.GetGUID(OpportunityId), Guid.Empty, COMUtility.GetGUID(mCPCon.LoginUser.UserId), bFPChanged)
                    End If
                Else
                    'set office Guid to nothing
                    BusinessServices.Opportunity.WrkExpenseFiscalPeriodEntityList.InsertTmpExpensesForGrid(COMUtility.GetGUID(OpportunityId), Guid.Empty, COMUtility.GetGUID(mCPCon.LoginUser.UserId), bFPChanged)
                End If
            Else
                'set office Guid to nothing
                BusinessServices.Opportunity.WrkExpenseFiscalPeriodEntityList.InsertTmpExpensesForGrid(COMUtility.GetGUID(OpportunityId), Guid.Empty, COMUtility.GetGUID(mCPCon.LoginUser.UserId), bFPChanged)
            End If

            ' Only entries with a real id enter the duplicate check. A blank id, or the empty Guid
            ' in bare or braced form, gets a fresh Guid when added below, so it cannot clash.
            oppExpenseList = OppExpenses.Where(Function(a) If(String.IsNullOrEmpty(a.OpportunityExpenseId), False, a.OpportunityExpenseId <> Guid.Empty.ToString AndAlso a.OpportunityExpenseId <> ("{" & Guid.Empty.ToString & "}"))).ToList()
            For Each item In oppExpenseList
                apiExpenseList.Add(item)
                ' An Add whose id already belongs to one of the opportunity's expenses gets a
                ' second placeholder entry with that id. This makes its group count 2, so it is
                ' reported as a duplicate even when it appears only once in the request.
                If item.Action = CPObjectAction.Add AndAlso Guid.TryParse(item.OpportunityExpenseId, oppExpenseID) Then
                    If mOpportunity.Expenses.Where(Function(p) p.OpportunityExpensesId.Equals(oppExpenseID)).Any Then
                        apiExpenseItem = New ApiOppExpense
                        apiExpenseItem.OpportunityExpenseId = COMUtility.ValidatedId(oppExpenseID.ToString, False, False)
                        apiExpenseList.Add(apiExpenseItem)
                    End If
                End If
            Next

            'Check for duplicate OppExpenseId entries
            Dim groupedExpList = apiExpenseList.GroupBy(Function(b) NormalizedExpenseKey(b.OpportunityExpenseId)).Where(Function(c) c.Count > 1)
            ' Grouping uses the normalized key, so "{1B4E...}" and "1b4e..." fall into one group
            ' and count as duplicates.
            distinctOppExpenseList = groupedExpList.Select(Function(grp) New ApiOppExpense With {.OpportunityExpenseId = grp.Key}).ToList()
            For Each item In distinctOppExpenseList
                If Guid.TryParse(item.OpportunityExpenseId, oppExpenseID) Then
                    ' A duplicate is recorded as an error, but the loop below still processes the
                    ' entries.
                    opportunityAPIException.SetError(-2813, "The OpportunityExpenseId cannot be duplicated: " & oppExpenseID.ToString, True, "")
                End If
            Next

            ' Each entry is handled by its Action. Add, Edit and Delete each leave mOppExpense set
            ' or Nothing, and the shared save step at the end of the loop uses it.
            For Each item In OppExpenses
                mOppExpense = Nothing
                If item.Action = CPObjectAction.Add Then
                    If String.IsNullOrEmpty(item.OpportunityExpenseId) OrElse item.OpportunityExpenseId = Guid.Empty.ToString OrElse item.OpportunityExpenseId = ("{" & Guid.Empty.ToString & "}") Then
                        ' A blank or empty-Guid id on Add means the caller wants the server to
                        ' assign a new id.
                        itemGuid = Guid.NewGuid()
                    Else
                        If Guid.TryParse(item.OpportunityExpenseId, oppExpenseID) Then
                            itemGuid = oppExpenseID
                        Else
                            ' An unparseable id records error -7 and skips the entry, so no entity
                            ' is built or saved for it.
                            opportunityAPIException.SetError(-7, String.Format("Invalid OpportunityExpenseId: {0} ", item.OpportunityExpenseId), True, "")
                            Continue For
                        End If
                    End If
                    mOppExpense = BusinessServices.Opportunity.WrkExpenseEntity.NewWrkExpense(COMUtility.GetGUID(OpportunityId), itemGuid)
                    mOppExpense.ExternalClient = True
                    mOppExpense.SetMetaDataCheck(1)
                    mOppExpense.EditPastFiscal = True
                    mOppExpense.OpportunityId = mOpportunity.OpportunityId
                    mOppExpense.CategoryId = COMUtility.GetGUID(item.Category.Id)
                    mOppExpense.ExpenseTypeId = COMUtility.GetGUID(item.ExpenseType.Id)
                    ' DateTime.MinValue is treated as "no date supplied," so the new entity keeps
                    ' its own default.
                    If item.ExpenseDate <> System.DateTime.MinValue Then
                        mOppExpense.ExpenseDate = item.ExpenseDate
                    End If
                    mOppExpense.UserResourceId = COMUtility.GetGUID(mCPCon.LoginUser.UserId)
                    mOppExpense.UnitCost = item.UnitCost
                    mOppExpense.Quantity = item.Quantity
                    mOppExpense.Billable = item.Billable
                    mOppExpense.ExpenseMultiplier = item.ExpenseMultiplier
                    mOppExpense.Capital = item.Capital
                    mOppExpense.Comments = item.Comments
                    If Not String.IsNullOrEmpty(FPBillingOffice.Id) Then
                        ' The office id is taken from the opportunity-level FPBillingOffice, not
                        ' from the expense entry.
                        mOppExpense.FPBillingOfficeId = COMUtility.Empty2IdentityFieldNullable(FPBillingOffice.Id)
                    End If
                    mOppExpense.ManualRecord = False
                    mOppExpense.UserAction = "I"
                ElseIf item.Action = CPObjectAction.Edit Then
                    ' Edit looks up the existing record by the validated id.
                    Dim oppExpenseIdString As String = COMUtility.ValidatedId(item.OpportunityExpenseId, False, False)

                    mOppExpense = BusinessServices.Opportunity.WrkExpenseEntity.GetWrkExpense(New Guid(oppExpenseIdString))
                    ' A record that belongs to another opportunity is dropped, so it is neither
                    ' updated nor saved.
                    If Not mOppExpense Is Nothing AndAlso Not mOppExpense.OpportunityId.Equals(mOpportunity.OpportunityId) Then
                        mOppExpense = Nothing
                    End If
                    If Not mOppExpense Is Nothing Then
                        mOppExpense.ExternalClient = True
                        mOppExpense.SetMetaDataCheck(1)
                        mOppExpense.EditPastFiscal = True

                        'Updating fields
                        If Not String.IsNullOrEmpty(item.Category.Id) Then mOppExpense.CategoryId = COMUtility.GetGUID(item.Category.Id)
                        If Not String.IsNullOrEmpty(item.ExpenseType.Id) Then mOppExpense.ExpenseTypeId = COMUtility.GetGUID(item.ExpenseType.Id)
                        If item.ExpenseDate <> System.DateTime.MinValue Then mOppExpense.ExpenseDate = item.ExpenseDate
                        ' Edit is a partial update: zero or negative numbers, False flags and
                        ' empty strings count as "not supplied." As a result, this path cannot set
                        ' Billable or Capital back to False or set Quantity to 0.
                        If item.Quantity > 0 Then mOppExpense.Quantity = item.Quantity
                        If item.UnitCost > 0 Then mOppExpense.UnitCost = item.UnitCost
                        If item.Billable Then mOppExpense.Billable = item.Billable
                        If item.ExpenseMultiplier > 0 Then mOppExpense.ExpenseMultiplier = item.ExpenseMultiplier
                        If Not String.IsNullOrEmpty(FPBillingOffice.Id) Then mOppExpense.FPBillingOfficeId = COMUtility.Empty2IdentityFieldNullable(FPBillingOffice.Id)
                        If item.Capital Then mOppExpense.Capital = item.Capital
                        If Not String.IsNullOrEmpty(item.Comments) Then mOppExpense.Comments = item.Comments
                        mOppExpense.UserAction = "U"
                        mOppExpense.ManualRecord = False
                        mOppExpense.UserResourceId = COMUtility.GetGUID(mCPCon.LoginUser.UserId)

                    End If
                ElseIf item.Action = CPObjectAction.Delete Then
                    Dim oppExpenseIdString As String = COMUtility.ValidatedId(item.OpportunityExpenseId, False, False)
                    ' Delete uses the same lookup and the same ownership check as Edit.
                    mOppExpense = BusinessServices.Opportunity.WrkExpenseEntity.GetWrkExpense(New Guid(oppExpenseIdString))
                    If Not mOppExpense Is Nothing AndAlso Not mOppExpense.OpportunityId.Equals(mOpportunity.OpportunityId) Then
                        mOppExpense = Nothing
                    End If
                    If Not mOppExpense Is Nothing Then
                        ' The "D" action is applied by the same Save call below, and only if
                        ' IsSavable passes.
                        mOpportunity.bSaveExpenses = True
                        mOppExpense.UserAction = "D"
                    End If
                End If

                If Not mOppExpense Is Nothing Then
                    ' Entities that fail their rules are not saved. Their broken rules become a
                    ' warning rather than an error.
                    If mOppExpense.IsSavable Then
                        mOpportunity.bSaveExpenses = True
                        mOppExpense.Save()
                    Else
                        ' oErrMsg is not cleared between entries, so each SetWarnings call passes
                        ' the text for every failing entry so far.
                        oErrMsg.AppendFormat("The opportunity expense can not be added/updated.")
                        oErrMsg.AppendLine()
                        For Each brokenRule In mOppExpense.GetAllBrokenRules
                            oErrMsg.AppendFormat("RuleName: {0} Description: {1}", brokenRule.RuleName, brokenRule.Description)
                            oErrMsg.AppendLine()
                        Next
                        opportunityAPIException.SetWarnings(oErrMsg.ToString)
                    End If
                End If
            Next
        End If
        ' This runs even when OppExpenses is empty, so mCPEx always receives the clone's state and
        ' the logs are written.
        mCPEx.CopyError(opportunityAPIException, False)
        opportunityAPIException.WriteLogs(False)

    End Sub

    ''' <summary>
    ''' A parseable id becomes Guid.ToString() in lowercase hyphenated form without braces, so
    ''' "{ABC...}" and "abc..." match. An unparseable id is returned unchanged.
    ''' </summary>
    Private Shared Function NormalizedExpenseKey(id As String) As String
        Dim parsed As Guid
        If Guid.TryParse(id, parsed) Then Return parsed.ToString()
        Return id
    End Function
#End Region

End Class
