' Adds new engagements and checks whether an existing one is live, using a shared error and log
' object, mCPEx. Each method clones mCPEx, logs and records errors on the clone, then copies the
' errors back and writes the logs in its Finally block. Add validates and defaults the object's
' own fields and copies them into a new EngagementEntity. It saves that entity first, then loads,
' fills and saves its billing rates, products and fixed fees, and saves the UDF XML last. The file
' also holds private state fields, an empty XML skeleton of an engagement with its child
' collections, and a constructor that creates mCPEx before initial() runs.
Imports System.Text
Imports Albezo.Base.UIBase
Imports Albezo.Base.BusinessBase
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.Collections
Imports Albezo.CommonServices.DataAccess
Imports Albezo.LegacyUtilities

Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements IEngagementBase
#Region "Private Function"

    ''' <summary>
    ''' check if engagement exists and not deleted
    ''' </summary>
    Friend Function IsValidEngagement(ByVal sEngagementId As String) As Boolean
        ' Starts as False, so a bad id or a failed lookup both report the engagement as not valid.
        Dim bValidHere As Boolean
        ' Errors and logs go to a clone of mCPEx; the Finally block merges them back, so callers
        ' see this method's errors on the shared object.
        Dim mCPEx2 As ApiException = mCPEx.Clone
        mCPEx2.SetSource(New System.Diagnostics.StackFrame)
        Try
            mCPEx2.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Debug, sEngagementId, "sEngagementId:")
            ' A malformed id is recorded as error -7 on the clone before any database access is
            ' tried.
            If COMUtility.IsValidId(sEngagementId, False) = False Then
                mCPEx2.SetError(-7, "[sEngagementId]", True, "")
            End If
            ' The connection is checked before mCPCon is handed to the ApiLookup below.
            validateConnection()
            ' One row is enough for a match. The engagement, its customer and its billing office
            ' must all be joined rows with Deleted = 0, so a live engagement under a deleted
            ' customer or billing office counts as invalid.
            Dim sValidEngagementQuery As String = "SELECT 1 FROM Engagement e " & _
                "INNER JOIN customer c ON c.customerid = e.customerid AND c.deleted = 0 AND e.deleted = 0 " & _
                    "INNER JOIN BillingOffice bo ON bo.BillingOfficeId = e.Billingofficeid AND bo.Deleted = 0 " & _
            "WHERE e.EngagementId=?"
            Dim parameters As ArrayList = New ArrayList
            ' The query uses a positional ? placeholder, so this one parameter fills it; the id
            ' string is converted to a Guid to match the column's DbType.Guid.
            parameters.Add(New CPDBParameter("@EngagementId", DbType.Guid, COMUtility.String2Guid(sEngagementId, False)))
            ' The lookup runs on this object's current connection and reports whether the query
            ' returned any row.
            bValidHere = (New ApiLookup With {.CPConnection = mCPCon}).exists(sValidEngagementQuery, parameters)
            mCPEx2.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Information, bValidHere, "")
            parameters = Nothing
        Catch ex As Exception
            ' Any exception, including a conversion or connection failure, yields False, and the
            ' exception's error is kept on the clone.
            bValidHere = False
            mCPEx2.CopyError(ex, True)
        Finally
            ' Copies the clone's errors back to the shared mCPEx. This happens on both success and
            ' failure, so the caller can inspect them after the return.
            mCPEx.CopyError(mCPEx2, False)
            mCPEx2.WriteLogs(False)
            mCPEx2 = Nothing
        End Try
        Return bValidHere
    End Function

#End Region

#Region " Methods "

#Region " IManagedProperty "

    ''' <summary>
    ''' Inserts this object as a new engagement and returns a status code rather than iRet. It
    ''' returns 0 when the engagement, its child lists and the UDF all save, -9 when the save fails,
    ''' -1 on an unexpected exception, or the UDF save code. On success sId is set to the engagement
    ''' id; on failure it is set to "".
    ''' </summary>
    Public Overrides Function Add(Optional ByRef sId As String = "") As Integer

        Dim mCPEx2 As ApiException = mCPEx.Clone
        mCPEx2.SetSource(New System.Diagnostics.StackFrame)
        mCPEx2.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Debug, sId, "sId:")
        ' The action is marked as Add before any work, and it stays Add even if the insert fails.
        mAction = CPObjectAction.Add

        Dim mEntity As BusinessServices.Engagement.EngagementEntity
        Dim mFixedFees As BusinessServices.Engagement.FixedFeeEntityList = Nothing
        Dim mProducts As BusinessServices.Engagement.ProductEntityList = Nothing
        Dim mBillingRates As BusinessServices.Engagement.BillingRateEntityList = Nothing
        Dim iSaveUDF As Integer

        Try
            InitializeGlobalContext()
            Dim iRet As Integer
            ' -1 is the default result, so an exception before any save is attempted returns -1.
            iSaveUDF = -1
            ' A caller-supplied id is used as the engagement key after format validation; an empty
            ' one gets a fresh Guid converted by Guid2String.
            If sId.Length > 0 Then
                If COMUtility.IsValidId(sId, False) = False Then
                    mCPEx2.SetError(-7, "[sId]", True, "")
                End If
                EngagementId = sId
            Else
                EngagementId = COMUtility.Guid2String(System.Guid.NewGuid)
            End If

            validateConnection()

            ' When no valid creator is set, the creator becomes the connection's user. The action
            ' date is always reset to today's date with no time part.
            If COMUtility.IsValidId(_CreatedBy.ActionPerson.Id, False) = False Then
                _CreatedBy = New Signature(mCPCon.AlbezoUserId)
            End If
            _CreatedBy.ActionDate = DateAndTime.Today

            ' UDF XML is passed through AddActionForUDF only when some is present; an empty string
            ' is left as is.
            If (sxmlUDF <> "") Then
                sxmlUDF = COMUtility.AddActionForUDF(sxmlUDF, mCPEx)
            End If

            ' Field-level validation failure is recorded as error -14 before any
            ' revenue-recognition lookups or saves.
            If validateMe() = False Then
                mCPEx2.SetError(-14, "Validation failed.", True, "")
            End If

            ' CostCenterType is "1" when the Engagement_PL check finds a match and "0" otherwise;
            ' IIf returns an Object that is stored as that string.
            _CostCenterType = IIf(BusinessServices.Engagement.CheckCommand.Engagement_PL.Found, "1", "0")
            ' The debit and credit GL ids come from the CheckCommand lookups called with "T",
            ' stored as strings for PopulateRevRec.
            _DRGLTime = BusinessServices.Engagement.CheckCommand.DR_RevRec_GLA_Seg_1("T").ReturnId.ToString
            _CRGLTime = BusinessServices.Engagement.CheckCommand.CR_RevRec_GLA_Seg_1("T").ReturnId.ToString
            ' _RROn is the opposite of whether RecognizeRevenue finds a match for this billing
            ' office. A found row gives _RROn = False.
            _RROn = Not BusinessServices.Engagement.CheckCommand.RecognizeRevenue(New Guid(BillingOffice.Id)).Found
            mCPEx2.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Trace, "Successfully get Revenue Recognition Config.", "")

            'set default value for OT%
            If BillingType = "D" OrElse BillingType = "MD" Then
                ' For billing types "D" and "MD" the percentage follows the Overtime flag alone,
                ' 100 or 0, so any value the caller gave is replaced.
                If Overtime Then
                    OvertimePercentage = 100
                Else
                    OvertimePercentage = 0
                End If
            Else
                ' For other billing types, a percentage is only cleared when Overtime is off. With
                ' Overtime on, a caller value such as 50 stays 50.
                If Not Overtime Then
                    OvertimePercentage = 0
                End If
            End If

            'new engagement always recognize revenue
            _RRChg = True
            ' Starting state: recognize revenue on the whole engagement, with no time-only or
            ' expense-only flag set.
            _RRTimeChg = False
            _RRExpChg = False

            ' Fixed-fee billing moves recognition from the whole engagement to expenses only,
            ' leaving _RRChg False and _RRExpChg True.
            If BillingType = "F" Then
                If _RRChg Then
                    _RRChg = False
                    _RRExpChg = True
                ElseIf _RRTimeChg Then
                    _RRTimeChg = False
                End If
            End If

            ' Expense billing type "N" narrows recognition again. Billing "D" with expense "N"
            ' ends with only _RRTimeChg True. Billing "F" with expense "N" reaches the ElseIf and
            ' clears _RRExpChg, leaving all three flags False.
            If ExpenseBillingType = "N" Then
                If _RRChg Then
                    _RRChg = False
                    _RRTimeChg = True
                ElseIf _RRExpChg Then
                    _RRExpChg = False
                End If
            End If

            ' A missing or empty edit list turns AllowEditToAll on. A non-empty list leaves that
            ' flag as the caller set it.
            If ResourcesAllowedEdit Is Nothing OrElse (ResourcesAllowedEdit IsNot Nothing AndAlso ResourcesAllowedEdit.Length <= 0) Then AllowEditToAll = True
            ' Same rule for viewing: no listed resources means AvailableToAll is turned on.
            If ResourcesAllowedView Is Nothing OrElse (ResourcesAllowedView IsNot Nothing AndAlso ResourcesAllowedView.Length <= 0) Then AvailableToAll = True

            ' The split change date is today when split billing is on, and DBNull otherwise, so
            ' the field must accept an Object value.
            If SplitBilling Then
                _mSplitChangeDate = DateAndTime.Today
            Else
                _mSplitChangeDate = System.DBNull.Value
            End If
            ' For federal audit, today becomes the enable date only when no date was assigned or
            ' the date equals DateTime.MinValue. An explicit caller date is kept; without audit
            ' the date is DBNull.
            If FederalAudit Then
                If mCPVars("AuditEnabledDate").ValueAssigned = False _
                    OrElse (mCPVars("AuditEnabledDate").ValueAssigned AndAlso mCPVars("AuditEnabledDate").cpValue = DateTime.MinValue) Then
                    _mAuditEnabledDate = DateAndTime.Today
                End If
            Else
                _mAuditEnabledDate = System.DBNull.Value
            End If

            ' The entity is created with the same EngagementId that sId receives on success. The
            ' Populate calls then copy this object's fields, rev-rec flags, projected resources,
            ' request rules and SLAs into it before the entity is saved.
            mEntity = BusinessServices.Engagement.EngagementEntity.NewEngagement(New Guid(EngagementId))
            PopulateEngagementEntity(mEntity)
            PopulateRevRec(mEntity)
            PopulateProjectedResources(mEntity)
            PopulateRequestProcessingRules(mEntity)
            PopulateRequestSLAs(mEntity)

            ' Warning -853 is recorded whenever any of the four split-billing collections has
            ' items. The add continues either way.
            If (((Me.EngSplitBillingRules IsNot Nothing AndAlso Me.EngSplitBillingRules.Count > 0) Or (Me.EngFFSplitBillOverrides IsNot Nothing AndAlso Me.EngFFSplitBillOverrides.Count > 0) Or (Me.EngFFISplitBillOverrides IsNot Nothing AndAlso Me.EngFFISplitBillOverrides.Count > 0) Or (Me.EngProductSplitBillOverrides IsNot Nothing AndAlso Me.EngProductSplitBillOverrides.Count > 0))) Then
                mCPEx2.SetWarnings(-853, "")
            End If
            ' In CSLA, IsSavable requires the object to be valid. When it is not, the broken rules
            ' are listed as the error text in the Else branch.
            If mEntity.IsSavable Then
                Try
                    ' The engagement row is saved first. The billing rates, products and fixed
                    ' fees below are loaded by the same engagement id only after this call
                    ' returns.
                    mEntity.Save()

                    'Populate Billing Rates and Histories
                    mBillingRates = BusinessServices.Engagement.BillingRateEntityList.GetBillingRates(New Guid(EngagementId))
                    PopulateBillingRates(mEntity, mBillingRates)
                    PopulateBillingRateHistories(mEntity, mBillingRates)

                    ' An empty or Nothing list is skipped. An unsavable list only raises warning
                    ' -9, and only when the caller supplied billing rates or history; the
                    ' engagement stays saved and iRet can still become 0.
                    If mBillingRates IsNot Nothing AndAlso mBillingRates.Count > 0 Then
                        If Not mBillingRates.IsSavable Then
                            If (Me.EngBillingRates IsNot Nothing AndAlso Me.EngBillingRates.Count > 0) OrElse (Me.EngBillingRatesHistory IsNot Nothing AndAlso Me.EngBillingRatesHistory.Count > 0) Then mCPEx2.SetWarnings(-9, "Saving BillingRate and BillingRateHistory failed.")
                        Else
                            mBillingRates.Save()
                        End If
                    End If

                    'Populate and Save Products
                    mProducts = BusinessServices.Engagement.ProductEntityList.GetProducts(New Guid(EngagementId))
                    PopulateProducts(mProducts)
                    ' Same pattern for products: a warning when caller products exist but the list
                    ' cannot be saved, with no error and no change to iRet.
                    If mProducts IsNot Nothing AndAlso mProducts.Count > 0 Then
                        If Not mProducts.IsSavable Then
                            If (Me.EngProducts IsNot Nothing AndAlso Me.EngProducts.Count > 0) Then mCPEx2.SetWarnings(-9, "Saving product failed.")
                        Else
                            mProducts.Save()
                        End If
                    End If

                    'Populate and Save FixedFees
                    mFixedFees = BusinessServices.Engagement.FixedFeeEntityList.GetFixedFees(New Guid(EngagementId))
                    ' Fixed fees and their items are filled into one list before the single Save,
                    ' so the warning covers either collection.
                    PopulateFixedFees(mFixedFees)
                    PopulateFixedFeeItems(mFixedFees)
                    If mFixedFees IsNot Nothing AndAlso mFixedFees.Count > 0 Then
                        If Not mFixedFees.IsSavable Then
                            If (Me.EngFixedFees IsNot Nothing AndAlso Me.EngFixedFees.Count > 0) OrElse (Me.EngFixedFeeItems IsNot Nothing AndAlso Me.EngFixedFeeItems.Count > 0) Then mCPEx2.SetWarnings(-9, "Saving FixedFee and FixedFeeItem failed.")
                        Else
                            mFixedFees.Save()
                        End If
                    End If

                    ' Reached only when no save above threw. Child lists that were skipped with a
                    ' warning still leave iRet at 0.
                    iRet = 0
                    mCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Trace, "Successfully saved new engagement.", "")
                Catch ex As Exception
                    ' An exception from any save in this block lands here. mEntity.Save may
                    ' already have stored the engagement, and nothing in this method removes it.
                    iRet = -9 'failed
                    iSaveUDF = iRet
                    mCPEx2.CopyError(ex, True)
                End Try
            Else
                ' Failure from broken rules clears sId and sets both codes to -9, so the method
                ' returns -9.
                sId = ""
                iRet = -9 'failed
                iSaveUDF = -9 'set iSaveUDF to failed as well.
                Dim sbError As New System.Text.StringBuilder()

                For Each rule As Csla.Rules.BrokenRule In mEntity.GetAllBrokenRules()
                    ' Each rule becomes one line, for example "RuleName: X Description: Y", and
                    ' the whole text becomes the error message for code -9.
                    sbError.AppendFormat("RuleName: {0} Description: {1}", rule.RuleName, rule.Description)
                    sbError.AppendLine()
                Next

                mCPEx2.SetError(iRet, sbError.ToString, False, "")
            End If

            ' Only after a clean insert is sId given the new id and the UDF saved. A non-zero UDF
            ' result becomes the method's return value and is recorded as an error, though the
            ' engagement row stays inserted.
            If iRet = 0 Then
                mCPEx2.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Trace, iRet, "AddWithId returns:")
                sId = EngagementId
                iSaveUDF = interSaveUDF("", True)
                If iSaveUDF <> 0 Then
                    iRet = iSaveUDF
                    mCPEx2.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Warn, "Engagement [" & Me.Name & "] has been inserted, but save UDF failed.", "")
                    mCPEx2.SetError(iRet, "Save UDF failed.", True, "")
                End If
            Else
                ' Runs for both the broken-rule path and a save exception. It adds the general
                ' "Add Engagement failed." error -9 after the more specific error already
                ' recorded.
                sId = ""
                iRet = -9 'failed
                iSaveUDF = -9 'set iSaveUDF to failed as well.
                mCPEx2.SetError(-9, "Add Engagement failed.", True, "")
            End If

        Catch ex As Exception
            ' Unexpected exceptions, including validation errors raised before the save block,
            ' return -1 with sId cleared.
            iSaveUDF = -1
            sId = ""
            mCPEx2.CopyError(ex, True)
        Finally
            ' Errors gathered on the clone are merged into mCPEx whatever the outcome, and the
            ' clone's logs are written before it is dropped.
            mCPEx.CopyError(mCPEx2, False)
            mCPEx2.WriteLogs(False)
            mCPEx2 = Nothing
        End Try

        ' The result is iSaveUDF, not iRet, so success is 0 only when the UDF save also returned
        ' 0.
        Return iSaveUDF
    End Function

#End Region

#End Region

#Region "Variables"

    Private _Sub_EngId As String = String.Empty

    Private _NewSplitBillingPercentageTotal As Decimal = 0
    Private _NewFFSplitBillingPercentageTotal As Decimal = 0
    Private _NewProSplitBillingPercentageTotal As Decimal = 0

    Private _engRevRec As ApiEngRevRec = Nothing

    Private _bUpdateFromXML As Boolean = False
    Private sEngagementIdForRPR As String = String.Empty
    Private sEngagementIdForSBR As String = String.Empty
    Private sEngagementIdForSBF As String = String.Empty
    Private sEngagementIdForSBP As String = String.Empty
    Private sEngagementIdForSFI As String = String.Empty
    Private bUpdateEng As Boolean = False
    Private bUpdateEngInfoFromBillingRate As Boolean = False
    ''' <summary>
    ''' Declared Friend, so other types in the same assembly can read or set the lock flag directly.
    ''' </summary>
    Friend bRecordLocked As Boolean = False

    ''' <summary>
    ''' Empty XML skeleton of an engagement and its child collections. Every leaf is empty except
    ''' &lt;deleted&gt;false&lt;/deleted&gt;. Each repeating collection holds one empty sample
    ''' entry, for example engagementbillingrates with a single engagementbillingrate, and the work
    ''' code and work location sections embed their own &lt;root&gt; lists.
    ''' </summary>
    Private _EngagementXMLTemplate As String = _
       "<root><engagement>" & _
"<bypassmetadatacheck /><engagementid /><name /><alternatename /><additionalcontact><id /><name /><alternatename /><firstname /><lastname /><email1 /></additionalcontact><alllocations /><allowedittoall /><allowprjmgrbillcont /><allowprojectoverride /><allworkcodes /><altexpenseapprovaldelegated /><altexpenseapprover><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></altexpenseapprover><alttimeapprover><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></alttimeapprover><alttimeapproverdelegated /><associatedengagement><id /><name /><alternatename /><userdefinedid /></associatedengagement><associatedworkgroup><id /><name /><alternatename /><userdefinedid /></associatedworkgroup><auditdetail /><auditenableddate /><availabletoall /><billable /><billingaddress /><billingcurrency><id /><name /><alternatename /></billingcurrency><billingoffice><id /><name /><alternatename /></billingoffice><billingtype><id /><name /><alternatename /></billingtype><billtoworklocation><id /><name /><alternatename /><userdefinedid /></billtoworklocation><billtoworklocationgroup><id /><name /><alternatename /><userdefinedid /></billtoworklocationgroup><contractamount /><contractenddate /><contractnumber /><contractstartdate /><contracttype><id /><name /><alternatename /></contracttype><taxonsum /><groupbyprojectresourceandrate /><allitemsamountlimit /><rejectallitemsamount /><warnallitemsamount /><timeamountlimit /><rejecttimeamount /><warntimeamount /><timeeffortlimit /><rejecttimeeffort /><warntimeeffort /><requesttimeamountlimit /><rejectrequesttimeamount /><warnrequesttimeamount /><requesttimeeffortlimit /><rejectrequesttimeeffort /><warnrequesttimeeffort /><productamountlimit /><rejectproductamount /><warnproductamount /><productquantitylimit /><rejectproductquantity /><warnproductquantity /><expenseamountlimit /><rejectexpenseamount /><warnexpenseamount /><expensequantitylimit /><rejectexpensequantity /><warnexpensequantity /><fixedfeeamountlimit /><rejectfixedfeeamount /><warnfixedfeeamount /><additionalitemsamountlimit /><rejectadditionalitemsamount /><warnadditionalitemsamount /><timeglaid><id /><name /><alternatename /><userdefinedid /></timeglaid><requesttimeglaid><id /><name /><alternatename /><userdefinedid /></requesttimeglaid><expenseglaid><id /><name /><alternatename /><userdefinedid /></expenseglaid><requestproductglaid><id /><name /><alternatename /><userdefinedid /></requestproductglaid><additionalitemsglaid><id /><name /><alternatename /><userdefinedid /></additionalitemsglaid><invoiceemailto /><invoiceemailcc /><invoiceemailsubject /><invoiceemailcomment /><costcenter><id /><name /><alternatename /></costcenter><createdbyid /><customer><id /><name /><alternatename /><userdefinedid /></customer><defaultbillingrole><id /><name /><alternatename /></defaultbillingrole><delegatealtexpenseapprover><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></delegatealtexpenseapprover><delegatealttimeapprover><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></delegatealttimeapprover><delegateexpenseapprover><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></delegateexpenseapprover><delegatetimeapprover><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></delegatetimeapprover><deleted>false</deleted><description /><enableautoupdatecost /><enableautoupdaterate /><enablebatchinvoice /><enableprojecttimeapproval /><engagementmanager><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></engagementmanager><engagementstatus><id /><name /><alternatename /></engagementstatus><expenseapprovaldelegated /><expenseapprover><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></expenseapprover><expensebillingpercentage /><expensebillingtype><id /><name /><alternatename /></expensebillingtype><expensegla><id /><name /><alternatename /></expensegla><expenseminimum /><federalaudit /><forcefixedfeeselection /><internalcontact><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></internalcontact><invoicecomments /><invoiceformat><id /><name /><alternatename /></invoiceformat><invoicemaximum /><lineofbusiness><id /><name /><alternatename /></lineofbusiness><maincontact><id /><name /><alternatename /><firstname /><lastname /><email1 /></maincontact><maximumamount /><opportunity><id /><name /><alternatename /></opportunity><otherbillinginformation /><overridetaskrestriction /><overtime /><overtimepercentage /><paymentterms><id /><name /><alternatename /></paymentterms><preventtaxchanges /><remittoaddress><id /><name /><alternatename /></remittoaddress><removeallfixedfee /><removeallproduct /><request><id /><name /><alternatename /></request><requesttimecapital /><resourcesallowededit><resourceallowededit><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></resourceallowededit></resourcesallowededit><resourcesallowedview><resourceallowedview><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></resourceallowedview></resourcesallowedview><secondlevelapprover><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></secondlevelapprover><splitbilling /><splitchangedate /><supportdesk><id /><name /><alternatename /></supportdesk><supportdeskoverride /><udf /><taxonrecorddate /><template /><timeapprovaldelegated /><timeapprover><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></timeapprover><updatedbyid /><userdefinedengagementid /><usetwolevelapproval /><usetwoleveloncontractoverage /><usetwolevelonwoffs /><workperformedfor><id /><name /><alternatename /><userdefinedid /></workperformedfor>" & _
"<usebodailyconversion /><action />" & _
"<engagementbillingrates><engagementbillingrate><billingrateindex /><engagement><id /><name /><alternatename /><userdefinedid /></engagement><rateid /><billingcurrency><id /><name /><alternatename /></billingcurrency><billingoffice><id /><name /><alternatename /></billingoffice><billingofficerateid /><billingrole><id /><name /><alternatename /></billingrole><bypassmetadatacheck /><costcenter><id /><name /><alternatename /></costcenter><costcurrency><id /><name /><alternatename /></costcurrency><costrate /><createdbyid /><defaultbillingrole><id /><name /><alternatename /></defaultbillingrole><discountpercentage /><enableautoupdatecost /><enableautoupdaterate /><expenseminimum /><negotiatedrate /><otcostrate /><overtime /><overtimepercentage /><requestonly /><resource><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></resource><standardrate /><updateenginforequired /><updatedbyid /><action /></engagementbillingrate></engagementbillingrates>" & _
"<engagementbillingrateshistory>" & _
     "<engagementbillingratehistory>" & _
        "<billingrateindex />" & _
        "<bypassmetadatacheck />" & _
        "<active />" & _
        "<billingcurrency><id /><name /><alternatename /></billingcurrency>" & _
        "<billingofficerateid />" & _
        "<billingrate />" & _
        "<billingrateid />" & _
        "<billingrateseffectivedatesid />" & _
        "<billingroleid />" & _
     "<bypassmetadatcheck />" & _
        "<commenthistory />" & _
        "<comments />" & _
        "<costcurrency><id /><name /><alternatename /></costcurrency>" & _
        "<costrate />" & _
        "<createdbyid />" & _
        "<discountpercentage />" & _
        "<effectivedate />" & _
        "<otcostrate />" & _
        "<requestonly />" & _
        "<resource><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></resource>" & _
        "<updatedbyid />" & _
        "<action />" & _
     "</engagementbillingratehistory>" & _
  "</engagementbillingrateshistory>" & _
"<engagementfixedfees><engagementfixedfee><bypassmetadatacheck /><engagement><id /><name /><alternatename /><userdefinedid /></engagement><fixedfeeid /><billed /><billingamount /><billingdate /><createdbyid /><crgl /><crgldescription /><deliverable /><drgl /><drgldescription /><parentfixedfeeid /><ppc /><prepaid /><revadj /><revmethdescription /><revmethod /><revrec /><revtent /><rrupdate /><updatedbyid /><userdefinedfixedfeeid /><workcode><id /><name /><alternatename /><userdefinedid /></workcode><workcodecategory><id /><name /><alternatename /><userdefinedid /></workcodecategory><worklocation><id /><name /><alternatename /><userdefinedid /></worklocation><worklocationgroup><id /><name /><alternatename /><userdefinedid /></worklocationgroup><action /><invoicewhentaskcompleted /><donotinvoice /><invoiceglaid><id /><name /><alternatename /><userdefinedid /></invoiceglaid><allowtasklink /></engagementfixedfee></engagementfixedfees><engagementfixedfeeitems><engagementfixedfeeitem><bypassmetadatacheck /><parentfixedfee><id /><name /><alternatename /><userdefinedid /></parentfixedfee><parentbillingamount /><billed /><billingamount /><billingdate /><createdbyid /><deliverable /><fixedfeeid /><hasused /><prepaid /><revrec /><updatedbyid /><userdefinedfixedfeeid /><workcode><id /><name /><alternatename /><userdefinedid /></workcode><workcodecategory><id /><name /><alternatename /><userdefinedid /></workcodecategory><worklocation><id /><name /><alternatename /><userdefinedid /></worklocation><worklocationgroup><id /><name /><alternatename /><userdefinedid /></worklocationgroup><action /><invoicewhentaskcompleted /><donotinvoice /><invoiceglaid><id /><name /><alternatename /><userdefinedid /></invoiceglaid><allowtasklink /></engagementfixedfeeitem></engagementfixedfeeitems><engagementproducts><engagementproduct><bypassmetadatacheck /><engagement><id /><name /><alternatename /><userdefinedid /></engagement><engagementproductid /><billed /><createdbyid /><crgl /><crgldescription /><description /><drgl /><drgldescription /><fixedcost /><fixedcostoverride /><negotiatedprice /><ppc /><product><id /><name /><alternatename /></product><productdate /><productnegotiatedcost /><project><id /><name /><alternatename /><userdefinedid /></project><quantity /><resource><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></resource><revadj /><revmethdescription /><revmethod /><revrec /><revtent /><rrupdate /><standardcost /><updatedbyid /><worklocation><id /><name /><alternatename /><userdefinedid /></worklocation><worklocationgroup><id /><name /><alternatename /><userdefinedid /></worklocationgroup><action /><allowtasklink /><islinkedtotask /><billablestatus><id /><name /><alternatename /><userdefinedid /></billablestatus><invoiceglaid><id /><name /><alternatename /><userdefinedid /></invoiceglaid><donotinvoice /><allowtasklink /></engagementproduct></engagementproducts><engagementprojectedresources><engagementprojectedresource><bypassmetadatacheck /><engagement><id /><name /><alternatename /><userdefinedid /></engagement><projectedresourceid /><billingoffice><id /><name /><alternatename /></billingoffice><billingrole><id /><name /><alternatename /></billingrole><comments /><cpfunction><id /><name /><alternatename /></cpfunction><createdbyid /><currentstatus /><estimatedhours /><finishdate /><initiatorid /><requestid /><requestnumber /><resource><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></resource><requestedresource><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></requestedresource><softbooked /><startdate /><task><id /><name /><alternatename /></task><taskcreated /><updatedbyid /><action /></engagementprojectedresource></engagementprojectedresources><engagementrequestprocessingrules><bypassmetadatacheck /><engagement><id /><name /><alternatename /><userdefinedid /></engagement><engagementrequestprocessingrule><engrequestbillingruleid /><availtoenterprise /><availtoguest /><billingrole><id /><name /><alternatename /></billingrole><createdbyid /><fixedfee><id /><name /><alternatename /><userdefinedid /></fixedfee><requestbillingtype /><requestbillingtypedescription /><requesttype /><requesttypedescription /><slarequiredtoenterprise /><slarequiredtoguest /><tracksla /><updatedbyid /><action /></engagementrequestprocessingrule></engagementrequestprocessingrules><engagementrequestslas><engagementrequestsla><bypassmetadatacheck /><engagementslaid /><engagement><id /><name /><alternatename /><userdefinedid /></engagement><by24x7 /><createdbyid /><effectivedate /><endday /><endtime /><escalationhours /><expirydate /><invoiced /><license /><onsite /><priority><id /><name /><alternatename /></priority><product><id /><name /><alternatename /></product><requesttype /><requesttypename /><resolutionhours /><responsehours /><startday /><starttime /><timezone /><timezonename /><updatedbyid /><action /></engagementrequestsla></engagementrequestslas><engagementrevrec><engagement><id /><name /><alternatename /><userdefinedid /></engagement><bypassmetadatacheck /><costcentertype /><createdbyid /><crgltime><id /><name /><alternatename /></crgltime><drgltime><id /><name /><alternatename /></drgltime><lm /><revrecmethod /><rraf /><rrafterdate /><rrchg /><rrdel /><rrexpchg /><rron /><rrtimechg /><totrev /><updatedbyid /><action /></engagementrevrec><engagementsplitbillingrules><mainengagement><id /><name /><alternatename /><userdefinedid /></mainengagement><engagementsplitbillingrule><splitengagementid /><createdbyid /><customer><id /><name /><alternatename /><userdefinedid /></customer><maincontact><id /><name /><alternatename /><firstname /><lastname /><email1 /></maincontact><percentage /><updatedbyid /><action /></engagementsplitbillingrule></engagementsplitbillingrules><engagementworkcode><createdbyid /><engagement><id /><name /><alternatename /><userdefinedid /></engagement><allowrtcodeoverride />" & _
"<allworkcodes />" & _
"<bypassmetadatacheck />" & _
"<defaultworkcode><id /><name /><alternatename /><userdefinedid /></defaultworkcode>" & _
"<defaultworkcodecategory><id /><name /><alternatename /><userdefinedid /></defaultworkcodecategory>" & _
"<updatedbyid /><action />" & _
"<sxmlworkcodes><root><engworkcode><workcodecategoryid/><userdefinedworkcategoryid/><workcodecategory/><workcodeid/><userdefinedworkcodeid/><workcode/><selected/></engworkcode></root></sxmlworkcodes>" & _
"</engagementworkcode><engagementworklocation><createdbyid /><engagement><id /><name /><alternatename /><userdefinedid /></engagement>" & _
"<alllocations />" & _
"<allowrtlocoverride />" & _
"<bypassmetadatacheck />" & _
"" & _
"<defaultworklocation><id /><name /><alternatename /><userdefinedid /></defaultworklocation>" & _
"<defaultworklocationgroup><id /><name /><alternatename /><userdefinedid /></defaultworklocationgroup>" & _
"" & _
"<updatedbyid /><action />" & _
"<sxmlworklocations><root><engworklocation><worklocationgroupid/><userdefinedwlgid/><worklocationgroup/><worklocationid/><userdefinedwlid/><worklocation/><selected/></engworklocation></root></sxmlworklocations>" & _
"</engagementworklocation><engagementproductsplitbilloverrides><mainengagement><id /><name /><alternatename /><userdefinedid /></mainengagement><engagementproductsplitbilloverride><splitengagementid /><engagementproduct><id /><name /><alternatename /></engagementproduct><createdbyid /><customer><id /><name /><alternatename /><userdefinedid /></customer><maincontact><id /><name /><alternatename /><firstname /><lastname /><email1 /></maincontact><percentage /><splitbyamount /><amount /><updatedbyid /><action /></engagementproductsplitbilloverride></engagementproductsplitbilloverrides><engagementfixedfeesplitbilloverrides><mainengagement><id /><name /><alternatename /><userdefinedid /></mainengagement><engagementfixedfeesplitbilloverride><splitengagementid /><engagementfixedfee><id /><name /><alternatename /><userdefinedid /></engagementfixedfee><createdbyid /><customer><id /><name /><alternatename /><userdefinedid /></customer><maincontact><id /><name /><alternatename /><firstname /><lastname /><email1 /></maincontact><percentage /><splitbyamount /><amount /><updatedbyid /><action /></engagementfixedfeesplitbilloverride></engagementfixedfeesplitbilloverrides><engagementfixedfeeitemsplitbilloverrides><mainengagement><id /><name /><alternatename /><userdefinedid /></mainengagement><engagementfixedfeeitemsplitbilloverride><parentfixedfee><id /><name /><alternatename /><userdefinedid /></parentfixedfee><splitengagementid /><engagementfixedfee><id /><name /><alternatename /><userdefinedid /></engagementfixedfee><createdbyid /><customer><id /><name /><alternatename /><userdefinedid /></customer><maincontact><id /><name /><alternatename /><firstname /><lastname /><email1 /></maincontact><percentage /><splitbyamount /><amount /><updatedbyid /><action /></engagementfixedfeeitemsplitbilloverride></engagementfixedfeeitemsplitbilloverrides>" & _
        "</engagement></root>"

#End Region

#Region "Constructor"

    ''' <summary>
    ''' mCPEx is created before initial() runs, so the shared error object exists before Add or
    ''' IsValidEngagement clone it.
    ''' </summary>
    Public Sub New()
        mCPEx = New ApiException
        initial()
    End Sub

#End Region

End Class
