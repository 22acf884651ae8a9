' Copies the API engagement's values onto a business-services EngagementEntity so the entity can
' be saved. PopulateEngagementEntity writes the fields inside one With block. Identifier strings
' become IdentityField wrappers around a Guid only when they are non-empty. Numeric -1 and
' Date.MinValue act as "not supplied" markers, and DBNull values pass through the COMUtility
' converters. The result depends on state the rest of the partial class must set first: mAction
' (Added or Edited), mCPVars, change flags such as _bSplitChanged and _bBillingOfficeChanged, and
' the private _RR*, _CRGLTime and _DRGLTime fields.
Option Explicit On

Imports System.Data.SqlClient
Imports Albezo.PLV.BusinessBase
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.BusinessBase.BusinessMessageIds

Imports System.Xml.XPath

Imports Albezo.BusinessServices
Imports Albezo.CommonServices.SSO
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.BO.BusinessServices
Imports Albezo.CommonServices.BO.CPMessageResult
Imports Albezo.CommonServices.BO.DataTypes
Imports Albezo.CommonServices.BO.StandardCommands
Imports Csla
Imports Albezo.Base.BusinessTier
Imports Albezo.BusinessServices.AutoMatchEngine
Imports Albezo.CommonServices.Enumerations.Enumerations
Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.IEngagementBase
#Region "Friend Members"

    ''' <summary>
    ''' Fills the passed entity in place. mAction must already be Added or Edited, because several
    ''' blocks seed creation defaults or send change flags only for one of those. Any non-empty id
    ''' string that is not a valid GUID makes New Guid throw, which stops the population part-way.
    ''' Fields skipped because their source is empty keep whatever value the entity already held.
    ''' </summary>
    Private Sub PopulateEngagementEntity(ByRef mEngagement As BusinessServices.Engagement.EngagementEntity)
        ' Filled only in the Added branch near the end, from the new-engagement taxation result.
        Dim sWorkCodeCategoryID As String
        Dim sWorkCodeID As String

        With mEngagement
            .ExternalClient = True
            ' Marks the entity as coming from an external client and asks for every metadata check
            ' (CheckAll) before anything else is assigned.
            .SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.CheckAll)

            ' The customer is assigned only when adding, so an edit never sends a customer id;
            ' Customer.Id must then hold a valid GUID string.
            If mAction = CPObjectAction.Added Then
                .CustomerId = New IdentityField(Of Guid)(New Guid(Customer.Id))
            End If
            .Name = Trim(Name)
            ' An empty opportunity id is replaced by NullId before Empty2IdentityField converts
            ' it, and the result is cast to IdentityField(Of Guid).
            .OpportunityId = CType(COMUtility.Empty2IdentityField(CStr(IIf(Opportunity.Id = "", NullId, Opportunity.Id))), Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid))
            .AlternateName = COMUtility.Empty2Nothing(AlternateName, DbType.String)
            ' Optional references follow one pattern: an empty Id skips the assignment rather than
            ' writing an empty or null identity.
            If (Not String.IsNullOrEmpty(MainContact.Id)) Then
                .MainContact = New IdentityField(Of Guid?)(New Guid(MainContact.Id))
            End If

            If (Not String.IsNullOrEmpty(BillingOffice.Id)) Then
                .BillingOfficeId = New IdentityField(Of Guid?)(New Guid(BillingOffice.Id))
            End If
            ' EngagementStatus is trimmed and sent as a string identity, not a Guid.
            .EngagementStatus = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of String)(Trim(EngagementStatus))
            If (Not String.IsNullOrEmpty(LineOfBusiness.Id)) Then
                .LineOfBusiness = New IdentityField(Of Guid?)(New Guid(LineOfBusiness.Id))
            End If
            If (Not String.IsNullOrEmpty(EngagementManager.Id)) Then
                .BillingManagerId = New IdentityField(Of Guid?)(New Guid(EngagementManager.Id))
            End If
            .UserDefinedEngagementId = UserDefinedEngagementId
            If (Not String.IsNullOrEmpty(AssociatedWorkGroup.Id)) Then
                .AssociatedWorkgroup = New IdentityField(Of Guid?)(New Guid(AssociatedWorkGroup.Id))
            End If
            If (Not String.IsNullOrEmpty(AssociatedEngagement.Id)) Then
                .AssociatedEngagement = New IdentityField(Of Guid?)(New Guid(AssociatedEngagement.Id))
            End If
            .UseTwoLevelApproval = UseTwoLevelApproval
            .UseTwoLevelOnContractOverage = UseTwoLevelOnContractOverage
            If (Not String.IsNullOrEmpty(SecondLevelApprover.Id)) Then
                .SecondLevelApprover = New IdentityField(Of Guid?)(New Guid(SecondLevelApprover.Id))
            End If

            .UseTwoLevelOnWOffs = UseTwoLevelOnWOffs
            .FedAudit = FederalAudit
            ' DBNull2Nothing turns a DBNull audit date into Nothing before the cast to SmartDate.
            .AuditEnabledDate = CType(COMUtility.DBNull2Nothing(_mAuditEnabledDate), SmartDate)
            .ContractNumber = COMUtility.Empty2Nothing(Trim(ContractNumber), DbType.String)
            ' Date.MinValue means no start date was given; for example, an unset ContractStartDate
            ' leaves EffectiveDate untouched.
            If ContractStartDate.Date <> Date.MinValue Then
                .EffectiveDate = ContractStartDate.Date
            End If
            ' -1 marks an amount the caller did not supply, so the entity's ContractAmount is left
            ' as is.
            If (ContractAmount <> -1) Then
                .ContractAmount = ContractAmount
            End If
            If ContractEndDate.Date <> Date.MinValue Then
                .ContractEndDate = ContractEndDate.Date
            End If
            If (String.IsNullOrEmpty(ContractType) = False) Then
                .ContractType = New IdentityField(Of Guid?)(New Guid(ContractType))
            End If
            .BillingCurrency = New IdentityField(Of String)(BillingCurrency)

            .Billable = Billable
            .EnableBatchInvoice = EnableBatchInvoice
            .TaxOnSum = COMUtility.DBNull2Nothing(TaxOnSum)
            ' For billing types "MD" and "D", compared exactly as stored, the grouping flag is
            ' honoured only when UseBODailyConversion is True; for example, BillingType "D" with
            ' UseBODailyConversion False always sends GroupByProjectResourceAndRate = False.
            If BillingType = "MD" OrElse BillingType = "D" Then
                If UseBODailyConversion = True Then
                    .GroupByProjectResourceAndRate = COMUtility.DBNull2Nothing(GroupByProjectResourceAndRate)
                Else
                    .GroupByProjectResourceAndRate = False
                End If
            Else
                .GroupByProjectResourceAndRate = COMUtility.DBNull2Nothing(GroupByProjectResourceAndRate)
            End If
            ' Each limit group works the same way: the limit is copied only when it is not DBNull,
            ' while its Reject and Warn flags are converted and copied every time.
            If COMUtility.DBNull2Nothing(AllItemsAmountLimit) IsNot Nothing Then
                .AllItemsAmountLimit = AllItemsAmountLimit
            End If
            .RejectAllItemsAmount = COMUtility.DBNull2Nothing(RejectAllItemsAmount)
            .WarnAllItemsAmount = COMUtility.DBNull2Nothing(WarnAllItemsAmount)
            If COMUtility.DBNull2Nothing(TimeAmountLimit) IsNot Nothing Then
                .TimeAmountLimit = TimeAmountLimit
            End If
            .RejectTimeAmount = COMUtility.DBNull2Nothing(RejectTimeAmount)
            .WarnTimeAmount = COMUtility.DBNull2Nothing(WarnTimeAmount)
            If COMUtility.DBNull2Nothing(TimeEffortLimit) IsNot Nothing Then
                .TimeEffortLimit = TimeEffortLimit
            End If
            .RejectTimeEffort = COMUtility.DBNull2Nothing(RejectTimeEffort)
            .WarnTimeEffort = COMUtility.DBNull2Nothing(WarnTimeEffort)

            ' Request-time amount and effort limits use the same copy-if-present rule as the time
            ' limits above.
            If COMUtility.DBNull2Nothing(RequestTimeAmountLimit) IsNot Nothing Then
                .RequestTimeAmountLimit = RequestTimeAmountLimit
            End If
            .RejectRequestTimeAmount = COMUtility.DBNull2Nothing(RejectRequestTimeAmount)
            .WarnRequestTimeAmount = COMUtility.DBNull2Nothing(WarnRequestTimeAmount)
            If COMUtility.DBNull2Nothing(RequestTimeEffortLimit) IsNot Nothing Then
                .RequestTimeEffortLimit = RequestTimeEffortLimit
            End If
            .RejectRequestTimeEffort = COMUtility.DBNull2Nothing(RejectRequestTimeEffort)
            .WarnRequestTimeEffort = COMUtility.DBNull2Nothing(WarnRequestTimeEffort)

            ' Product, expense, fixed-fee and additional-items limits repeat the same limit,
            ' Reject and Warn pattern.
            If COMUtility.DBNull2Nothing(ProductAmountLimit) IsNot Nothing Then
                .ProductAmountLimit = ProductAmountLimit
            End If
            .RejectProductAmount = COMUtility.DBNull2Nothing(RejectProductAmount)
            .WarnProductAmount = COMUtility.DBNull2Nothing(WarnProductAmount)
            If COMUtility.DBNull2Nothing(ProductQuantityLimit) IsNot Nothing Then
                .ProductQuantityLimit = ProductQuantityLimit
            End If
            .RejectProductQuantity = COMUtility.DBNull2Nothing(RejectProductQuantity)
            .WarnProductQuantity = COMUtility.DBNull2Nothing(WarnProductQuantity)
            If COMUtility.DBNull2Nothing(ExpenseAmountLimit) IsNot Nothing Then
                .ExpenseAmountLimit = ExpenseAmountLimit
            End If
            .RejectExpenseAmount = COMUtility.DBNull2Nothing(RejectExpenseAmount)
            .WarnExpenseAmount = COMUtility.DBNull2Nothing(WarnExpenseAmount)
            If COMUtility.DBNull2Nothing(ExpenseQuantityLimit) IsNot Nothing Then
                .ExpenseQuantityLimit = ExpenseQuantityLimit
            End If
            .RejectExpenseQuantity = COMUtility.DBNull2Nothing(RejectExpenseQuantity)
            .WarnExpenseQuantity = COMUtility.DBNull2Nothing(WarnExpenseQuantity)
            If COMUtility.DBNull2Nothing(FixedFeeAmountLimit) IsNot Nothing Then
                .FixedFeeAmountLimit = FixedFeeAmountLimit
            End If
            .RejectFixedFeeAmount = COMUtility.DBNull2Nothing(RejectFixedFeeAmount)
            .WarnFixedFeeAmount = COMUtility.DBNull2Nothing(WarnFixedFeeAmount)
            If COMUtility.DBNull2Nothing(AdditionalItemsAmountLimit) IsNot Nothing Then
                .AdditionalItemsAmountLimit = AdditionalItemsAmountLimit
            End If
            .RejectAdditionalItemsAmount = COMUtility.DBNull2Nothing(RejectAdditionalItemsAmount)
            .WarnAdditionalItemsAmount = COMUtility.DBNull2Nothing(WarnAdditionalItemsAmount)
            ' GL account references are assigned only when their Id text is non-empty.
            If (String.IsNullOrEmpty(TimeGLAId.Id) = False) Then
                .TimeGLAId = New IdentityField(Of Guid?)(New Guid(TimeGLAId.Id))
            End If
            If (String.IsNullOrEmpty(RequestTimeGLAId.Id) = False) Then
                .RequestTimeGLAId = New IdentityField(Of Guid?)(New Guid(RequestTimeGLAId.Id))
            End If

            If (String.IsNullOrEmpty(ExpenseGLAId.Id) = False) Then
                .ExpenseGLAId = New IdentityField(Of Guid?)(New Guid(ExpenseGLAId.Id))
            End If
            If (String.IsNullOrEmpty(RequestProductGLAId.Id) = False) Then
                .RequestProductGLAId = New IdentityField(Of Guid?)(New Guid(RequestProductGLAId.Id))
            End If
            If (String.IsNullOrEmpty(AdditionalItemsGLAId.Id) = False) Then
                .AdditionalItemsGLAId = New IdentityField(Of Guid?)(New Guid(AdditionalItemsGLAId.Id))
            End If
            ' Email fields use DBNull2Empty, so a DBNull reaches the entity as an empty string
            ' instead of Nothing.
            .InvoiceEmailTo = COMUtility.DBNull2Empty(InvoiceEmailTo, DbType.String)
            .InvoiceEmailCc = COMUtility.DBNull2Empty(InvoiceEmailCc, DbType.String)
            .InvoiceEmailSubject = COMUtility.DBNull2Empty(InvoiceEmailSubject, DbType.String)
            .InvoiceEmailComment = COMUtility.DBNull2Empty(InvoiceEmailComment, DbType.String)
            .SplitBilling = SplitBilling
            ' A stored split-change date is copied when present, but the Edited branch below
            ' replaces it with Today. For example, an edit with a stored split date still sends
            ' today's date.
            If COMUtility.DBNull2Nothing(_mSplitChangeDate) IsNot Nothing Then
                .SplitChangeDate = CType(_mSplitChangeDate, Date)
            End If
            If mAction = CPObjectAction.Edited Then
                ' Passes the class-level split-change flag, so the entity can tell whether split
                ' billing actually changed in this edit.
                .SplitBillingChanged = _bSplitChanged
                .SplitChangeDate = CType(Today, SmartDate)
            End If
            ' The main engagement id is always set from NullId_Value, whatever the action.
            .MainEngagementId = New IdentityField(Of Guid)(New Guid(NullId_Value))
            .AllowProjectOveride = AllowProjectOverride
            .AllowPrjMgrBillCont = AllowPrjMgrBillCont

            .BillingType = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of String)(Trim(BillingType))
            'Actually this has a default value after the update from previous versions.
            'Due to CSR 23479, we need to set an initial value for this field 
            'for the client, which is also when the client's engagement setup defaults are set.
            If Not mCPVars("UseBODailyConversion").ValueAssigned AndAlso mAction = CPObjectAction.Added Then
                ' Runs only when adding and the caller never assigned UseBODailyConversion. The
                ' billing type is trimmed and upper-cased, so " md " counts as "MD". For D or MD
                ' with a billing office, the value is whether that office has a daily rate setup
                ' (Found). With no office the value is True, and any other billing type gives
                ' False.
                If Trim(BillingType).ToUpper = "D" OrElse Trim(BillingType).ToUpper = "MD" Then
                    If Not String.IsNullOrEmpty(BillingOffice.Id) Then
                        .UseBODailyConversion = BusinessServices.Engagement.CheckCommand.IsBOHasDailyRateSetup(New Guid(BillingOffice.Id)).Found
                    Else
                        .UseBODailyConversion = True
                    End If
                Else
                    .UseBODailyConversion = False
                End If
            Else
                ' Otherwise the caller's own value is sent unchanged, including on every edit.
                .UseBODailyConversion = UseBODailyConversion
            End If

            .ForceFixedFeeSelection = ForceFixedFeeSelection
            .ExpenseBillingType = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of String)(Trim(ExpenseBillingType))
            ' -1 again means not supplied for the expense percentage and the maximum amount.
            If (ExpenseBillingPercentage <> -1) Then
                .ExpenseBillingPercentage = ExpenseBillingPercentage
            End If
            If (MaximumAmount <> -1) Then
                .MaximumAmount = MaximumAmount
            End If

            .InvoiceMaximum = InvoiceMaximum
            .TaxOnRecordDate = TaxOnRecordDate
            If (String.IsNullOrEmpty(PaymentTerms) = False) Then
                .PaymentTerms = New IdentityField(Of Guid?)(New Guid(PaymentTerms))
            End If

            'handle for the case when the customer has just one billing address
            If BillingAddress <> Integer.MinValue AndAlso BillingAddress <> 0 Then
                ' Integer.MinValue and 0 both fall to the Else branch, so an unset or zero
                ' BillingAddress is sent as address 1.
                .UseAddress = BillingAddress
            Else
                .UseAddress = 1
            End If

            If (String.IsNullOrEmpty(InvoiceFormat.Id) = False) Then
                .Invoiceformatid = New IdentityField(Of Guid?)(New Guid(InvoiceFormat.Id))
            End If
            .ExpenseGLA = New IdentityField(Of String)(ExpenseGLA)
            .PreventTaxChanges = PreventTaxChanges
            If (String.IsNullOrEmpty(TimeApprover.Id) = False) Then
                ' Approver references use non-nullable IdentityField(Of Guid), unlike the nullable
                ' wrappers used for most references above.
                .TimeApproverID = New IdentityField(Of Guid)(New Guid(TimeApprover.Id))
            End If
            .PreventTaxChanges = PreventTaxChanges


            If (String.IsNullOrEmpty(DelegateTimeApprover.Id) = False) Then
                .DelegateTimeApproverId = New IdentityField(Of Guid)(New Guid(DelegateTimeApprover.Id))
            End If
            If (String.IsNullOrEmpty(AltTimeApprover.Id) = False) Then
                .AltTimeApproverID = New IdentityField(Of Guid)(New Guid(AltTimeApprover.Id))
            End If
            If (String.IsNullOrEmpty(DelegateAltTimeApprover.Id) = False) Then
                .DelegateAltTimeApproverId = New IdentityField(Of Guid)(New Guid(DelegateAltTimeApprover.Id))
            End If
            If (String.IsNullOrEmpty(DelegateExpenseApprover.Id) = False) Then
                .DelegateExpenseApproverId = New IdentityField(Of Guid)(New Guid(DelegateExpenseApprover.Id))
            End If
            If (String.IsNullOrEmpty(ExpenseApprover.Id) = False) Then
                .ExpenseApproverId = New IdentityField(Of Guid)(New Guid(ExpenseApprover.Id))
            End If
            If (String.IsNullOrEmpty(AltExpenseApprover.Id) = False) Then
                .AltExpenseApprover = New IdentityField(Of Guid)(New Guid(AltExpenseApprover.Id))
            End If
            If (String.IsNullOrEmpty(DelegateAltExpenseApprover.Id) = False) Then
                .DelegateAltExpenseApproverId = New IdentityField(Of Guid)(New Guid(DelegateAltExpenseApprover.Id))
            End If
            ' The access list is filled by updateAccessList on this same entity instance, after
            ' the approver ids have been set.
            updateAccessList(mEngagement)

            .AvailableToAll = AvailableToAll
            .AllowEditToAll = AllowEditToAll
            .EnableProjectTimeApproval = EnableProjectTimeApproval

            .Template = Template
            If (String.IsNullOrEmpty(SupportDesk.Id) = False) Then
                .HelpDeskId = New IdentityField(Of Guid?)(New Guid(SupportDesk.Id))
            End If
            .AllowHDOverride = SupportDeskOverride
            If (String.IsNullOrEmpty(WorkPerformedFor.Id) = False) Then
                .WorkPerformedFor = New IdentityField(Of Guid)(New Guid(WorkPerformedFor.Id))
            End If

            .InvoiceComments = InvoiceComments
            If (String.IsNullOrEmpty(AdditionalContact.Id) = False) Then
                .AdditionalContactId = New IdentityField(Of Guid)(New Guid(AdditionalContact.Id))
            End If
            If (String.IsNullOrEmpty(InternalContact.Id) = False) Then
                .InternalContactId = New IdentityField(Of Guid)(New Guid(InternalContact.Id))
            End If
            .Overtime = Overtime
            .ShowNetTax = False
            If mAction = CPObjectAction.Added Then
                ' Creation defaults are set only for new engagements: not deleted, no approval
                ' delegation, all locations and work codes, Lm 0, Rraf 100, RRDel True and RROn
                ' from the class field. An edit leaves these fields as the entity already holds
                ' them.
                .Deleted = False
                .TimeApprovalDelegated = False
                .AltTimeApproverDelegated = False
                .ExpenseApprovalDelegated = False
                .AltExpenseApprovalDelegated = False
                .AllLocations = True
                .AllWorkCodes = True
                .Lm = 0
                .Rraf = 100
                .RROn = _RROn
                .RRDel = True
                ' The credit and debit time GL ids come from class fields and are assigned only
                ' when non-empty.
                If String.IsNullOrEmpty(_CRGLTime) = False Then
                    .CrGLTime = New IdentityField(Of Guid)(New Guid(_CRGLTime))
                End If
                If String.IsNullOrEmpty(_DRGLTime) = False Then
                    .DrGLTime = New IdentityField(Of Guid)(New Guid(_DRGLTime))
                End If

            End If
            .TotRev = ContractAmount
            ' The RRChg, RRTimeChg and RRExpChg values are copied from class fields on both add
            ' and edit.
            .RRChg = _RRChg
            .RRTimeChg = _RRTimeChg
            .RRExpChg = _RRExpChg


            .CostCenterType = _CostCenterType
            .Description = Description
            .OtherBillingInformation = OtherBillingInformation
            If (String.IsNullOrEmpty(RemitToAddress.Id) = False) Then
                .RemitToAddress = New IdentityField(Of Guid)(New Guid(RemitToAddress.Id))
            End If
            If (ExpenseMinimum <> -1) Then
                .ExpenseMinimum = ExpenseMinimum
            End If

            .OvertimePercentage = OvertimePercentage
            ' The default billing role is also skipped when its Id equals NullId, a check the
            ' other references do not make.
            If (Not String.IsNullOrEmpty(DefaultBillingRole.Id)) AndAlso DefaultBillingRole.Id <> NullId Then
                .DefaultBillingRole = New IdentityField(Of Guid?)(New Guid(DefaultBillingRole.Id))
            End If
            If (String.IsNullOrEmpty(CostCenter.Id) = False) Then
                .CostCenterId = New IdentityField(Of Guid)(New Guid(CostCenter.Id))
            End If
            .EnableAutoUpdateCost = EnableAutoUpdateCost
            .EnableAutoUpdateRate = EnableAutoUpdateRate


            'Rule from WCM, this should work unless the rule creator deleted the workcode method rule on SaveEng which is impossible
            If mAction = CPObjectAction.Added Then
                ' On add, the work code category and work code come from the new-engagement
                ' taxation result. When that result is Nothing, both ids fall back to NullId and
                ' then go through the same non-empty check before conversion.
                Dim temp As BusinessServices.Engagement.EngagementEntity.NewEngagementTaxationResult = BusinessServices.Engagement.EngagementEntity.GetNewEngagementTaxationResult
                If temp Is Nothing Then
                    sWorkCodeCategoryID = NullId
                    sWorkCodeID = NullId
                Else
                    sWorkCodeCategoryID = temp.WorkcodeCategoryid.ToString
                    sWorkCodeID = temp.workcodeid.ToString
                End If
                If (String.IsNullOrEmpty(sWorkCodeCategoryID) = False) Then
                    .WorkCodeCategoryId = New IdentityField(Of Guid?)(New Guid(sWorkCodeCategoryID))
                End If
                If (String.IsNullOrEmpty(sWorkCodeID) = False) Then
                    .WorkCodeId = New IdentityField(Of Guid?)(New Guid(sWorkCodeID))
                End If
            End If

            If (Not String.IsNullOrEmpty(BillToWorkLocationGroup.Id)) Then
                .BillToWorkLocationGroupId = New IdentityField(Of Guid?)(New Guid(BillToWorkLocationGroup.Id))
            End If
            If (Not String.IsNullOrEmpty(BillToWorkLocation.Id)) Then
                .BillToWorkLocationId = New IdentityField(Of Guid?)(New Guid(BillToWorkLocation.Id))
            End If
            If mAction = CPObjectAction.Edited Then
                ' On edit, UpdateBOs mirrors the billing-office change flag. A changed office also
                ' sets RemoveAllServicesRates to True, but nothing here sets it to False, so an
                ' unchanged office leaves that flag as the entity held it.
                .UpdateBOs = _bBillingOfficeChanged
                If (_bBillingOfficeChanged = True) Then
                    .RemoveAllServicesRates = True
                End If
                ' The remove-all flags for fixed fees and products are sent only on edit.
                .RemoveAllFixedFee = RemoveAllFixedFee
                .RemoveAllProduct = RemoveAllProduct
            End If
            ' OverrideTaskRestriction is copied for both actions as the last assignment.
            .OverrideTaskRestriction = OverrideTaskRestriction
        End With

    End Sub
#End Region

End Class
