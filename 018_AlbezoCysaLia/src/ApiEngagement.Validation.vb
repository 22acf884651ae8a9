' Validates an engagement before it is saved, recording rule failures as error codes on one
' ApiException while the checks run in sequence without returning early. validateMe is the entry
' point: it checks required fields, looks up referenced ids and codes through verifyIfIdExists,
' and on a modification compares current values with objOriginal through the verify...Change
' helpers. It also rewrites a few values during validation and sets change flags and saved
' original values on the object. Each helper clones mCPEx for its own logging and returns an error
' code or a flag, and validateMe copies its gathered errors back into mCPEx at the end.
Imports System
Imports System.Collections
Imports System.Data.SqlClient
Imports System.Linq

Imports Albezo.CysaLia.COMUtility
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess

Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.IEngagementBase

    ''' <summary>
    ''' Returns True when the checks ran to the end and False only when an exception escaped them;
    ''' rule failures do not change the result and are reported only through the errors copied into
    ''' mCPEx. Fields are checked first, then changes against objOriginal on Modify, then
    ''' cross-field rules, approvers, access lists and user-defined fields.
    ''' </summary>
    Private Function validateMe() As Boolean
        ' iCnt and i are reused: first for lookup counts, later as the loop index and count in the
        ' access-list loops.
        Dim oEx As ApiException, iCnt, i As Integer
        Dim bResourceManagerExist, bAltResourceManagerExist As Boolean
        Dim bExpMgrExist, bAltExpMgrExist As Boolean
        ' Works on a clone so errors gather separately and reach mCPEx only in the Finally block,
        ' once validation is over.
        oEx = mCPEx.Clone
        oEx.SetSource(New System.Diagnostics.StackFrame)
        Try
            ' An id is required only for existing engagements; on AddNew the EngagementId may
            ' still be blank or invalid.
            If Not COMUtility.IsValidId(EngagementId) _
                            AndAlso mAction <> Albezo.Base.BusinessBase.CPObjectAction.AddNew Then
                oEx.SetError(-239, , True)
            End If

            If Trim(Name).Length = 0 Then
                oEx.SetError(-240, , True)
            End If

            ' Each reference field below follows one pattern: blank gives a field-specific code,
            ' while a malformed id or one not found by verifyIfIdExists gives -13 tagged with the
            ' field name. Id fields pass type 9 and code fields pass 16. Example: a Customer.Id of
            ' spaces gives -281, while a well-formed id missing from Customer gives -13 with
            ' "[Customer.Id]".
            If Trim(Customer.Id).Length = 0 Then
                oEx.SetError(-281, , True)
            Else
                ' OrElse skips the database lookup when the id is malformed, so no query runs for
                ' it.
                If Not COMUtility.IsValidId(Customer.Id) _
                                        OrElse Not (verifyIfIdExists(Customer.Id, 9, "Customer", "CustomerId")) Then
                    oEx.SetError(-13, "[Customer.Id]", True)
                End If
            End If


            If Trim(EngagementStatus).Length = 0 Then
                oEx.SetError(-806, , True)
            ElseIf Not (verifyIfIdExists(EngagementStatus, 16, "EngagementStatus", "Code")) Then
                oEx.SetError(-13, "[EngagementStatus]", True)
            End If

            If Trim(EngagementManager.Id).Length = 0 Then
                oEx.SetError(-807, , True)
            ElseIf Not COMUtility.IsValidId(EngagementManager.Id) _
                                    OrElse Not (verifyIfIdExists(EngagementManager.Id, 9, "Resources", "ResourceId")) Then
                oEx.SetError(-13, "[EngagementManager.Id]", True)
            End If

            If Trim(BillingOffice.Id).Length = 0 Then
                oEx.SetError(-808, , True)
            ElseIf Not COMUtility.IsValidId(BillingOffice.Id) _
                                    OrElse Not (verifyIfIdExists(BillingOffice.Id, 9, "BillingOffice", "BillingOfficeId")) Then
                oEx.SetError(-13, "[BillingOffice.Id]", True)
            End If

            If Trim(BillingCurrency).Length = 0 Then
                oEx.SetError(-852, , True)
            ElseIf Not (verifyIfIdExists(BillingCurrency, 16, "Currency", "Code")) Then
                oEx.SetError(-13, "[BillingCurrency]", True)
            End If

            If Trim(SupportDesk.Id).Length = 0 Then
                oEx.SetError(-809, , True)
            ElseIf Not COMUtility.IsValidId(SupportDesk.Id) _
                                    OrElse Not (verifyIfIdExists(SupportDesk.Id, 9, "HelpDesk", "HelpDeskId")) Then
                oEx.SetError(-13, "[SupportDesk.Id]", True)
            End If

            If Trim(AssociatedWorkGroup.Id).Length = 0 Then
                oEx.SetError(-810, , True)
            ElseIf Not COMUtility.IsValidId(AssociatedWorkGroup.Id) _
                                    OrElse Not (verifyIfIdExists(AssociatedWorkGroup.Id, 9, "Workgroup", "WorkgroupId")) Then
                oEx.SetError(-13, "[AssociatedWorkGroup.Id]", True)
            End If

            If Trim(BillingType).Length = 0 Then
                oEx.SetError(-811, , True)
            ElseIf Not (verifyIfIdExists(BillingType, 16, "BillingType", "Code")) Then
                oEx.SetError(-13, "[BillingType]", True)
            End If

            If Trim(InvoiceFormat.Id).Length = 0 Then
                oEx.SetError(-812, , True)
            ElseIf Not COMUtility.IsValidId(InvoiceFormat.Id) _
                                    OrElse Not (verifyIfIdExists(InvoiceFormat.Id, 9, "InvoiceFormats", "InvoiceFormatId")) Then
                oEx.SetError(-13, "[InvoiceFormat.Id]", True)
            End If

            If Trim(ExpenseBillingType).Length = 0 Then
                oEx.SetError(-813, , True)
            ElseIf Not (verifyIfIdExists(ExpenseBillingType, 16, "ExpenseBillingType", "Code")) Then
                oEx.SetError(-13, "[ExpenseBillingType]", True)
            End If

            ' The default billing role is optional; it is checked only when present, non-empty and
            ' not NullId, and a zero Found count from the service gives -1800. New Guid throws on
            ' a malformed string, which lands in the Catch and makes validateMe return False.
            If Not DefaultBillingRole Is Nothing AndAlso DefaultBillingRole.Id.Length > 0 AndAlso DefaultBillingRole.Id <> NullId Then
                iCnt = Albezo.BusinessServices.Engagement.CheckCommand.CheckDefaultBillingRole(New Guid(EngagementId), New Guid(DefaultBillingRole.Id)).Found
                If iCnt = 0 Then
                    oEx.SetError(-1800, , True)
                End If
            End If

            ' This step changes the object as well as checking it: type A forces the percentage to
            ' 100 and N forces it to 0, case-insensitively, so any entered value is discarded.
            ' Other types keep the entered value, which must lie in 0 to 999.99; for example 1000
            ' gives -271.
            If ExpenseBillingType.ToUpper = "A" Then
                ExpenseBillingPercentage = 100
            ElseIf ExpenseBillingType.ToUpper = "N" Then
                ExpenseBillingPercentage = 0
            Else
                If ExpenseBillingPercentage < 0 Or ExpenseBillingPercentage > 999.99 Then
                    oEx.SetError(-271, , True)
                End If
            End If

            If Trim(ExpenseGLA).Length = 0 Then
                oEx.SetError(-814, , True)
            ElseIf Not (verifyIfIdExists(ExpenseGLA, 16, "ExpenseGLACenter", "Code")) Then
                oEx.SetError(-13, "[ExpenseGLA]", True)
            End If

            If Trim(BillToWorkLocationGroup.Id).Length = 0 Then
                oEx.SetError(-815, , True)
            ElseIf Not COMUtility.IsValidId(BillToWorkLocationGroup.Id) _
                                    OrElse Not (verifyIfIdExists(BillToWorkLocationGroup.Id, 9, "WorkLocationGroups", "WorkLocationGroupId")) Then
                oEx.SetError(-13, "[BillToWorkLocationGroup.Id]", True)
            End If

            If Trim(BillToWorkLocation.Id).Length = 0 Then
                oEx.SetError(-816, , True)
            ElseIf Not COMUtility.IsValidId(BillToWorkLocation.Id) _
                                    OrElse Not (verifyIfIdExists(BillToWorkLocation.Id, 9, "Worklocations", "WorkLocationId")) Then
                oEx.SetError(-13, "[BillToWorkLocation.Id]", True)
            End If

            ' Change rules apply only on Modify, where objOriginal holds the stored state to
            ' compare with.
            If mAction = Albezo.Base.BusinessBase.CPObjectAction.Modify Then
                Dim iErr As Integer
                ' Only a switch from billable to non-billable is checked; switching billing on is
                ' not checked here.
                If Billable <> objOriginal.Billable AndAlso Billable = False Then
                    iErr = verifyBillableChange(EngagementId, SplitBilling, AllowProjectOverride)
                    If iErr <> 0 Then oEx.SetError(iErr, "[Billable]", True)
                End If

                If BillingCurrency <> objOriginal.BillingCurrency Then
                    iErr = verifyBillingCurrencyChange(EngagementId)
                    If iErr <> 0 Then oEx.SetError(iErr, "[BillingCurrency]", True)
                End If

                ' _bBillingOfficeChanged is set only when verifyBillingOfficeChange returned 0, so
                ' a rejected office change never raises the flag.
                If BillingOffice.Id <> objOriginal.BillingOffice.Id Then
                    iErr = verifyBillingOfficeChange(EngagementId)
                    If iErr <> 0 Then
                        oEx.SetError(iErr, "[BillingOffice.Id]", True)
                    Else
                        _bBillingOfficeChanged = True
                    End If
                End If

                If BillingType <> objOriginal.BillingType Then
                    iErr = verifyBillingTypeChange(EngagementId, objOriginal.BillingType, BillingType)
                    If iErr <> 0 Then oEx.SetError(iErr, "[BillingType]", True)
                End If

                If EngagementStatus <> objOriginal.EngagementStatus Then
                    iErr = verifyEngStatusChange(EngagementId, EngagementStatus)
                    If iErr <> 0 Then oEx.SetError(iErr, "[EngagementStatus]", True)
                End If

                ' The split-billing flag is set with no check; any change is accepted here.
                If SplitBilling <> objOriginal.SplitBilling Then _bSplitChanged = True

                ' The original contract, contact, billing address, tax date and customer values
                ' are kept in fields; only some of them are compared in the audit rule below.
                _mOldContractAmount = objOriginal.ContractAmount
                _mOldContractNumber = objOriginal.ContractNumber
                _mOldContractStartDate = objOriginal.ContractStartDate
                _mOldContractEndDate = objOriginal.ContractEndDate
                _mOldContractType = objOriginal.ContractType
                _mOldMainContactId = objOriginal.MainContact.Id
                _mOldBillingAddress = objOriginal.BillingAddress
                _mOldTaxOnRecordDate = objOriginal.TaxOnRecordDate
                _mOldCustomerId = objOriginal.Customer.Id

                ' Under federal audit, a change to any listed contract or contact field needs
                ' AuditDetail text. Example: FederalAudit True, ContractNumber changed and
                ' AuditDetail blank gives -805; the same change with FederalAudit False passes.
                ' ContractAmount is compared with NumberEqual rather than <>, so amounts
                ' NumberEqual treats as equal do not count as a change.
                If (MainContact.Id <> _mOldMainContactId _
                               Or Not COMUtility.NumberEqual(ContractAmount, _mOldContractAmount) _
                               Or ContractNumber <> _mOldContractNumber _
                               Or ContractStartDate <> _mOldContractStartDate _
                               Or ContractEndDate <> _mOldContractEndDate _
                               Or ContractType <> _mOldContractType _
                               Or BillingAddress <> _mOldBillingAddress) AndAlso (FederalAudit _
                               And Trim(AuditDetail).Length = 0) Then
                    oEx.SetError(-805, "[AuditDetail]", True)
                End If

            End If

            ' Runs when a new engagement turns the override on or an existing one changes it. If
            ' TaskRestrict for the billing office reports False, the value is put back (False for
            ' new, the original for modified) and -883 is raised as a warning rather than an
            ' error.
            If (mAction = Albezo.Base.BusinessBase.CPObjectAction.AddNew AndAlso OverrideTaskRestriction) _
                    OrElse (mAction = Albezo.Base.BusinessBase.CPObjectAction.Modify AndAlso OverrideTaskRestriction <> objOriginal.OverrideTaskRestriction) Then

                If Not Albezo.BusinessServices.Engagement.CheckCommand.TaskRestrict(New Guid(BillingOffice.Id)).TaskRestriction Then
                    If mAction = Albezo.Base.BusinessBase.CPObjectAction.AddNew Then
                        OverrideTaskRestriction = False
                    Else
                        OverrideTaskRestriction = objOriginal.OverrideTaskRestriction
                    End If
                    oEx.SetWarnings(-883)
                End If
            End If

            ' validateMetadata runs unless BypassMetadataCheck equals DontBypassCheck; each
            ' returned log is attached and one -89 error summarizes them, so three logs give "3
            ' items failed.".
            If BypassMetadataCheck <> Albezo.Base.UIBase.CPMetadataCheck.DontBypassCheck Then
                Dim oLogs As Albezo.CommonServices.DataTypes.CPLogs = validateMetadata()
                If oLogs.Count > 0 Then
                    For i = 0 To oLogs.Count - 1
                        oEx.AddLog(oLogs(i))
                    Next
                    oEx.SetError(-89, CStr(oLogs.Count) & " items failed.", True)
                End If
            End If

            ' Runs for every engagement, so EngagementManager.Id must convert to a Guid even if an
            ' earlier check already flagged it; a zero Found count gives -362.
            iCnt = Albezo.BusinessServices.Engagement.CheckCommand.IsResourceUnassigned(New Guid(EngagementManager.Id)).Found
            If iCnt = 0 Then oEx.SetError(-362, , True)

            ' An engagement may not name itself as its associated engagement (-262), and
            ' WorkPerformedFor may not be the engagement's own customer (-264).
            If Not AssociatedEngagement Is Nothing AndAlso AssociatedEngagement.Id = EngagementId Then
                oEx.SetError(-262, , True)
            End If

            If Not WorkPerformedFor Is Nothing AndAlso WorkPerformedFor.Id = Customer.Id Then
                oEx.SetError(-264, , True)
            End If

            ' Date.MinValue means no end date, so the order check is skipped. Only the date parts
            ' are compared: an end one day before the start gives -267, while an end on the same
            ' day passes even if earlier in that day.
            If ContractEndDate.Date <> Date.MinValue Then
                If ContractEndDate.Date < ContractStartDate.Date Then
                    oEx.SetError(-267, , True)
                End If
            End If

            If Billable And Not COMUtility.IsValidId(MainContact.Id) Then
                oEx.SetError(-268, , True)
            End If

            ' Both amounts are bounded to 0 through 999999999999999999999.99; a negative contract
            ' amount gives -269 and a negative maximum gives -270.
            If ContractAmount < 0 Or ContractAmount > 999999999999999999999.99 Then
                oEx.SetError(-269, , True)
            End If

            If MaximumAmount < 0 Or MaximumAmount > 999999999999999999999.99 Then
                oEx.SetError(-270, , True)
            End If

            ' An approver id counts as present when it is non-blank and not NullId, and a
            ' non-blank id failing IsValidId gives -13. Both present and equal gives -274, only
            ' the primary gives -272, only the alternate gives -273, and neither gives no error.
            bResourceManagerExist = False
            bAltResourceManagerExist = False
            If (Trim(TimeApprover.Id).Length > 0 And Not COMUtility.IsValidId(TimeApprover.Id, True)) Then
                oEx.SetError(-13, "[TimeApprover.Id]", True)
            End If
            If Trim(TimeApprover.Id).Length > 0 And TimeApprover.Id <> NullId Then
                bResourceManagerExist = True
            End If

            If (Trim(AltTimeApprover.Id).Length > 0 And Not COMUtility.IsValidId(AltTimeApprover.Id, True)) Then
                oEx.SetError(-13, "[AltTimeApprover.Id]", True)
            End If
            If Trim(AltTimeApprover.Id).Length > 0 And AltTimeApprover.Id <> NullId Then
                bAltResourceManagerExist = True
            End If

            If bResourceManagerExist Then
                If bAltResourceManagerExist Then
                    If TimeApprover.Id = AltTimeApprover.Id Then
                        oEx.SetError(-274, , True)
                    End If
                Else
                    oEx.SetError(-272, , True)
                End If
            Else
                If bAltResourceManagerExist Then
                    oEx.SetError(-273, , True)
                End If
            End If

            ' Expense approvers follow the same pairing rule, with -277 for equal ids, -275 for a
            ' missing alternate and -276 for a missing primary.
            bExpMgrExist = False
            bAltExpMgrExist = False
            If (Trim(ExpenseApprover.Id).Length > 0 And Not COMUtility.IsValidId(ExpenseApprover.Id, True)) Then
                oEx.SetError(-13, "[ExpenseApprover.Id]", True)
            End If
            If Trim(ExpenseApprover.Id).Length > 0 And ExpenseApprover.Id <> NullId Then
                bExpMgrExist = True
            End If

            If (Trim(AltExpenseApprover.Id).Length > 0 And Not COMUtility.IsValidId(AltExpenseApprover.Id, True)) Then
                oEx.SetError(-13, "[AltExpenseApprover.Id]", True)
            End If
            If Trim(AltExpenseApprover.Id).Length > 0 And AltExpenseApprover.Id <> NullId Then
                bAltExpMgrExist = True
            End If

            If bExpMgrExist Then
                If bAltExpMgrExist Then
                    If ExpenseApprover.Id = AltExpenseApprover.Id Then
                        oEx.SetError(-277, , True)
                    End If
                Else
                    oEx.SetError(-275, , True)
                End If
            Else
                If bAltExpMgrExist Then
                    oEx.SetError(-276, , True)
                End If
            End If

            ' Not bExpMgrExist is -1 (all bits set) when no approver exists, so the integer And
            ' keeps iCnt whole; any nonzero pending-expense count without an expense approver
            ' gives -261, and with an approver the And yields 0.
            iCnt = Albezo.BusinessServices.Engagement.CheckCommand.CheckPendingExpense(New Guid(EngagementId)).Found
            If iCnt And Not bExpMgrExist Then
                oEx.SetError(-261, , True)
            End If

            ' A second-level approver is optional but, if given, must pass IsValidId and differ
            ' from the engagement manager (-279).
            If Trim(SecondLevelApprover.Id).Length > 0 Then
                If COMUtility.IsValidId(SecondLevelApprover.Id, True) Then
                    If SecondLevelApprover.Id = EngagementManager.Id Then
                        oEx.SetError(-279, , True)
                    End If
                Else
                    oEx.SetError(-13, "[SecondLevelApprover.Id]", True)
                End If
            End If

            ' Any of the three two-level options needs a second-level approver (-278); Or and And
            ' here do not short-circuit, so every operand is evaluated.
            If (UseTwoLevelApproval Or UseTwoLevelOnContractOverage Or UseTwoLevelOnWOffs) _
                And Trim(SecondLevelApprover.Id).Length = 0 Then
                oEx.SetError(-278, , True)
            End If

            ' Contract-overage approval needs a positive ContractAmount, so zero also gives -252.
            If UseTwoLevelOnContractOverage _
                    And ContractAmount <= 0 Then
                oEx.SetError(-252, , True)
            End If

            ' Federal audit engagements must carry invoice comments.
            If FederalAudit And Trim(InvoiceComments).Length = 0 Then
                oEx.SetError(-253, , True)
            End If

            ' An invoice maximum needs a positive MaximumAmount; zero gives -366.
            If InvoiceMaximum And MaximumAmount <= 0 Then
                oEx.SetError(-366, , True)
            End If

            ' Each resource in the edit list is checked on its own, so several bad resources
            ' repeat -361 or the feature errors. With AllowEditToAll a resource needs feature CE
            ' or ME; otherwise it needs ME alone.
            If (ResourcesAllowedEdit IsNot Nothing) AndAlso (ResourcesAllowedEdit.Length > 0) Then
                For iCnt = 0 To ResourcesAllowedEdit.Length - 1
                    i = Albezo.BusinessServices.Engagement.CheckCommand.IsResourceUnassigned(New Guid(ResourcesAllowedEdit(iCnt).Id)).Found
                    If i = 0 Then
                        oEx.SetError(-361, , True)
                    End If
                    If AllowEditToAll Then
                        If Not CPFeatures.CheckFeature(ResourcesAllowedEdit(iCnt).Id.ToString(), "CE") _
                                And Not CPFeatures.CheckFeature(ResourcesAllowedEdit(iCnt).Id.ToString(), "ME") Then
                            oEx.SetError(-360, , True)
                        End If
                    Else
                        If Not CPFeatures.CheckFeature(ResourcesAllowedEdit(iCnt).Id.ToString(), "ME") Then
                            oEx.SetError(-359, , True)
                        End If
                    End If
                Next
            End If

            ' View-list resources get the same -361 check and need feature VE or ME, else -358.
            If (ResourcesAllowedView IsNot Nothing) AndAlso (ResourcesAllowedView.Length > 0) Then
                For iCnt = 0 To ResourcesAllowedView.Length - 1
                    i = Albezo.BusinessServices.Engagement.CheckCommand.IsResourceUnassigned(New Guid(ResourcesAllowedView(iCnt).Id)).Found
                    If i = 0 Then
                        oEx.SetError(-361, , True)
                    End If
                    If Not CPFeatures.CheckFeature(ResourcesAllowedView(iCnt).Id.ToString(), "VE") _
                            And Not CPFeatures.CheckFeature(ResourcesAllowedView(iCnt).Id.ToString(), "ME") Then
                        oEx.SetError(-358, , True)
                    End If
                Next
            End If

            ' validateUDF returns 0 on success; any other value is recorded as the error code,
            ' including -1 when the UDF check threw.
            iCnt = validateUDF()
            If iCnt <> 0 Then
                oEx.SetError(iCnt, "Validate UDF failed.", True)
            End If

            ' Reached only if nothing threw; recorded rule errors do not make this False.
            validateMe = True
        Catch cpEx As Exception
            validateMe = False
            ' The exception is copied into the clone so the Finally block passes it to mCPEx
            ' together with the rule errors.
            oEx.CopyError(cpEx, True)
        Finally
            ' Runs on both paths: the gathered errors and warnings move to mCPEx and its logs are
            ' written, so mCPEx carries the outcome.
            mCPEx.CopyError(oEx)
            mCPEx.WriteLogs()
            oEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Hands the engagement's UDF XML to ApiUDF, keyed by engagement id with the billing office as
    ''' additional id and using this object's connection and metadata setting, and returns its
    ''' Validate result.
    ''' </summary>
    Private Function validateUDF() As Integer
        Dim oEx As ApiException
        oEx = mCPEx.Clone
        oEx.SetSource(New System.Diagnostics.StackFrame)
        validateUDF = -9
        Try
            Dim oAUDF As New ApiUDF
            With oAUDF
                .Entity = CPEntity.Engagement
                .EntityId = EngagementId
                .AdditionalId = BillingOffice.Id
                .CPConnection = mCPCon
                .sxmlUDF = _sxmlUDF
                .MetadataCheck = BypassMetadataCheck
                validateUDF = .Validate()
            End With
        Catch cpEx As Exception
            ' An exception becomes -1, which validateMe records as an error because it is nonzero.
            validateUDF = -1
            oEx.CopyError(cpEx, True)
        Finally
            If oEx.HasError Then oEx.WriteLogs()
            oEx = Nothing
        End Try
    End Function

    Private Function verifyIfIdExists(ByVal sId As String, ByVal iDbType As Integer, ByVal sTableName As String, ByVal sFilterId As String) As Boolean
        Dim oEx As ApiException, lapi As ApiLookup, sbSql As String, params As ArrayList
        oEx = mCPEx.Clone
        oEx.SetSource(New System.Diagnostics.StackFrame)
        oEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.MethodInputOutput, sId, "sId:")
        oEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.MethodInputOutput, sTableName, "sTableName:")
        Try
            params = New ArrayList

            lapi = New ApiLookup

            ' ExpenseGLACenter is queried without the Deleted=0 filter; every other table counts
            ' only rows with Deleted=0.
            If (sTableName = "ExpenseGLACenter") Then
                sbSql = "SELECT 1 FROM " & sTableName & " WITH (NOLOCK) WHERE " & sFilterId & "=?"
            Else
                sbSql = "SELECT 1 FROM " & sTableName & " WITH (NOLOCK) WHERE Deleted=0 AND " & sFilterId & "=?"
            End If

            ' Type 9 equals DbType.Guid, so id strings are converted with String2Guid; code
            ' columns, passed as 16 (DbType.String), bind the string unchanged.
            If iDbType = Data.DbType.Guid Then
                params.Add(New CPDBParameter("@Id", iDbType, String2Guid(sId)))
            Else
                params.Add(New CPDBParameter("@Id", iDbType, sId))
            End If

            lapi.CPConnection = mCPCon
            verifyIfIdExists = lapi.exists(sbSql, params)
            oEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.MethodOutput, verifyIfIdExists)
        Catch cpEx As Exception
            ' A failed lookup returns False, which callers report as -13, the same as a missing
            ' id.
            verifyIfIdExists = False
            oEx.CopyError(cpEx, True)
        Finally
            If oEx.HasError Then oEx.WriteLogs()
            oEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the first blocking condition for turning billing off: -307 for a non-committed
    ''' invoice, then -308 for split billing, then -309 for project override, or 0 when none apply.
    ''' Exit Try stops at the first hit, so split billing and override both True gives -308.
    ''' </summary>
    Private Function verifyBillableChange(ByVal sEngagementId As String,
                                  ByVal bSplitBilling As Boolean,
                                  ByVal bAllowProjectOveride As Boolean) As Integer
        Dim oEx As ApiException
        oEx = mCPEx.Clone
        oEx.SetSource(New System.Diagnostics.StackFrame)
        oEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.MethodInputOutput, sEngagementId, "sEngagementId:")
        oEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.MethodInputOutput, bSplitBilling, "bSplitBilling:")
        oEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.MethodInputOutput, bAllowProjectOveride, "bAllowProjectOveride:")
        Try
            ' The context and connection are set up before any CheckCommand call.
            InitializeGlobalContext()
            validateConnection()

            If Albezo.BusinessServices.Engagement.CheckCommand.HasNonCommittedInvoice(New Guid(sEngagementId)).Found Then
                verifyBillableChange = -307
                Exit Try
            End If

            If bSplitBilling Then
                verifyBillableChange = -308
                Exit Try
            End If

            If bAllowProjectOveride Then
                verifyBillableChange = -309
                Exit Try
            End If
        Catch cpEx As Exception
            verifyBillableChange = -1
            oEx.CopyError(cpEx, True)
        Finally
            If oEx.HasError Then oEx.WriteLogs()
            oEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns -310 when CheckIfRecognized finds a record for the engagement, otherwise the Integer
    ''' default of 0, which lets the currency change pass.
    ''' </summary>
    Private Function verifyBillingCurrencyChange(ByVal sEngagementId As String) As Integer
        Dim oEx As ApiException
        oEx = mCPEx.Clone
        oEx.SetSource(New System.Diagnostics.StackFrame)
        oEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.MethodInputOutput, sEngagementId, "sEngagementId:")
        Try
            InitializeGlobalContext()
            validateConnection()

            If Albezo.BusinessServices.Engagement.CheckCommand.CheckIfRecognized(New Guid(sEngagementId)).Found Then
                verifyBillingCurrencyChange = -310
            End If
        Catch cpEx As Exception
            verifyBillingCurrencyChange = -1
            oEx.CopyError(cpEx, True)
        Finally
            If oEx.HasError Then oEx.WriteLogs()
            oEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Both conditions are tested with no early exit, so when a non-committed invoice and services
    ''' rates both exist the later assignment wins and -305 is returned; with neither the result is
    ''' 0.
    ''' </summary>
    Private Function verifyBillingOfficeChange(ByVal sEngagementId As String) As Integer
        Dim oEx As ApiException
        oEx = mCPEx.Clone
        oEx.SetSource(New System.Diagnostics.StackFrame)
        oEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.MethodInputOutput, sEngagementId, "sEngagementId:")
        Try
            InitializeGlobalContext()
            validateConnection()

            If Albezo.BusinessServices.Engagement.CheckCommand.HasNonCommittedInvoice(New Guid(sEngagementId)).Found Then
                verifyBillingOfficeChange = -304
            End If

            If Albezo.BusinessServices.Engagement.CheckCommand.HasServicesRates(New Guid(sEngagementId)).Found Then
                verifyBillingOfficeChange = -305
            End If
        Catch cpEx As Exception
            ' The -1 returned on exception is nonzero, so validateMe records it as a BillingOffice
            ' error and leaves _bBillingOfficeChanged unset.
            verifyBillingOfficeChange = -1
            oEx.CopyError(cpEx, True)
        Finally
            If oEx.HasError Then oEx.WriteLogs()
            oEx = Nothing
        End Try
    End Function
End Class
