Imports System.EnterpriseServices
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Web

Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.BusinessServices.Customer
Imports Albezo.BusinessServices.UDF
Imports Albezo.BusinessServices.Engagement
Imports Albezo.BusinessServices.Request
Imports Albezo.BusinessServices.Data
Imports Albezo.BusinessServices.Company
Imports CBase = Albezo.Base.BusinessBase
Imports cp = Albezo.CommonServices.CPControlWS

Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements Base.BusinessBase.IEngagementBase

#Region "Methods"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Method to get Engagement by Id
    ''' </summary>
    ''' <param name="sId"></param>
    ''' <returns>The method returns a system integer that denotes whether the method was successful. 0 indicates successful and a negative error code indicates failure</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function GetById(Optional ByVal sId As String = "") As System.Int32 Implements Base.BusinessBase.IEngagementBase.GetById
        ' Errors for this call are gathered on a clone of the shared exception object. The Finally
        ' block copies them back and writes the logs on every path, including when an exception
        ' escapes.
        Dim oEx As ApiException = mCPEx.Clone
        ' New StackFrame with no arguments captures the frame of the method that creates it, so
        ' the clone records GetById itself as the source. This call comes before any SetError or
        ' SetLogs on the clone, so those entries carry that origin.
        oEx.SetSource(New System.Diagnostics.StackFrame)
        ' iRet starts at 0, the success code from the summary. Only the id check, the connection
        ' check and the not-found Catch change it. An exception handled by the outer Catch leaves
        ' iRet untouched, so such a failure is reported through the exception objects while the
        ' return value can still be 0.
        Dim iRet As Integer = 0
        Try
            ' A blank or whitespace-only argument keeps the current EngagementId, so GetById()
            ' with no argument reloads the engagement already held.
            If Trim(sId).Length > 0 Then Me.EngagementId = sId
            ' This parameter entry goes to the shared mCPEx, not to the clone. It is written after
            ' the optional assignment, so it shows the id that will actually be used. For example,
            ' GetById("") on an object already holding an id logs that held id.
            mCPEx.SetLogs(CPLogLevelType.MethodParameter, Me.EngagementId, "EngagementId:")
            ' An invalid id sets the return code and logs an error on the clone. Later steps still
            ' run, and the caller sees whichever code was assigned last.
            If Not IsValidId(EngagementId) Then
                ' The enum member is converted to its integer value so the same number serves as
                ' the return code and as the code passed to SetError.
                iRet = CInt(CPObjectError.ID_NOT_INITIALIZED)
                ' Validation does not stop the method here. If the id is also not in a form New
                ' Guid accepts, the load below throws FormatException. That is not a
                ' DataPortalException, so it reaches the outer Catch, and iRet stays at
                ' ID_NOT_INITIALIZED.
                oEx.SetError(iRet, "EngagementId:", True)
            End If

            ' InitializeGlobalContext runs on every call, whatever the id check decided, before
            ' the connection is validated and before any data access below.
            InitializeGlobalContext()

            ' A failed connection check records TOKEN_NOT_INITIALIZED directly on the shared
            ' exception object. The load is still attempted afterwards.
            If ValidateConnection() = False Then
                iRet = CInt(CPObjectError.TOKEN_NOT_INITIALIZED)
                ' Only the code is passed here, with no message text, while the id and not-found
                ' errors go to the clone with a message. If both the id and the connection checks
                ' fail, iRet ends at TOKEN_NOT_INITIALIZED because it is assigned later.
                mCPEx.SetError(iRet)
            End If

            ' The When clause is evaluated before this Catch is chosen. A DataPortalException
            ' whose BusinessException is any other type is therefore not caught here and unwinds
            ' to the outer Catch.
            Try
                ' Only a missing record is mapped to PARENT_NOT_FOUND. Any other data portal
                ' failure leaves this block and is handled by the outer Catch.
                _oEngagement = EngagementEntity.GetEngagement(New System.Guid(Me.EngagementId), True)  'to avoid loading resource availability for all resources (can.reports and timesheet.process)

            Catch ex As Csla.DataPortalException When TypeOf ex.BusinessException Is CommonServices.BO.RecordNotFoundException
                ' PARENT_NOT_FOUND overwrites any code set by the id or connection checks, so a
                ' missing record always returns this code.
                iRet = CInt(CPObjectError.PARENT_NOT_FOUND)
                oEx.SetError(iRet, "The Engagement does not exist.", False)
                ' Returning from inside the Try still runs the Finally, so the clone's error is
                ' copied to mCPEx and the logs are written before the caller receives the code.
                ' None of the properties mapped below are touched on this path, and the success
                ' log entry is skipped.
                Return iRet
            End Try

            ' The id is taken from the loaded entity rather than the caller's input, so every
            ' later lookup by EngagementId uses the entity's own string form.
            Me.EngagementId = Me._oEngagement.EngagementId.ToString
            ' Name, AlternateName and Description go through DBNull2Nothing without a presence
            ' test, so each is overwritten on every successful load. The reference properties
            ' further down keep a prior value when absent.
            Me.Name = COMUtility.DBNull2Nothing(Me._oEngagement.Name)
            Me.AlternateName = COMUtility.DBNull2Nothing(_oEngagement.AlternateName)
            Me.Description = COMUtility.DBNull2Nothing(_oEngagement.Description)

            ' The user-defined engagement id follows the same unconditional rule as the name
            ' fields and is replaced on every successful load.
            Me.UserDefinedEngagementId = COMUtility.DBNull2Nothing(_oEngagement.UserDefinedEngagementId)
            ' Reference properties are set only when the source value is present. When it is
            ' absent, the property keeps what it held before, so an object reused across loads can
            ' still show an earlier engagement's value.
            If COMUtility.DBNull2Nothing(_oEngagement.CustomerId) IsNot Nothing Then
                ' The customer identity has three parts: the reference's string form as the id,
                ' its name and its alternate name. The same three-part customer identity is
                ' rebuilt for the SLAs, request processing rules and fixed fees loaded later.
                Me.Customer = New Albezo.CommonServices.DataTypes.Identity(_oEngagement.CustomerId.ToString, _oEngagement.CustomerId.Name, _oEngagement.CustomerId.AlternateName)
            End If
            If COMUtility.DBNull2Nothing(Me._oEngagement.BillingOfficeId) IsNot Nothing Then
                ' The billing office identity carries only an id and a name; no alternate name is
                ' passed for it.
                Me.BillingOffice = New Albezo.CommonServices.DataTypes.Identity(_oEngagement.BillingOfficeId.ToString, _oEngagement.BillingOfficeId.Name)
            End If
            ' Id.ToString is evaluated before DBNull2Empty is called, so the helper receives a
            ' string and CStr leaves it a string. The status is stored as its id text, not its
            ' name. Contract type, billing currency, billing type, expense billing type and
            ' payment terms use the same pattern.
            Me.EngagementStatus = CStr(COMUtility.DBNull2Empty(Me._oEngagement.EngagementStatus.Id.ToString))
            If COMUtility.DBNull2Nothing(Me._oEngagement.LineOfBusiness) IsNot Nothing Then
                ' Line of business is kept as an id and name pair built from the reference's
                ' string form and its Name.
                Me.LineOfBusiness = New Albezo.CommonServices.DataTypes.Identity(_oEngagement.LineOfBusiness.ToString, _oEngagement.LineOfBusiness.Name)
            End If

            If COMUtility.DBNull2Nothing(Me._oEngagement.BillingManagerId) IsNot Nothing Then
                ' The entity field BillingManagerId fills the EngagementManager property, so any
                ' change to this mapping has to account for both names.
                Me.EngagementManager = New Albezo.CommonServices.DataTypes.Identity(_oEngagement.BillingManagerId.ToString, _oEngagement.BillingManagerId.Name)
            End If
            If COMUtility.DBNull2Nothing(Me._oEngagement.AdditionalContactId) IsNot Nothing Then
                ' The additional, main and internal contacts each follow the present-only rule and
                ' otherwise keep what they held.
                Me.AdditionalContact = New Albezo.CommonServices.DataTypes.Identity(_oEngagement.AdditionalContactId.ToString, _oEngagement.AdditionalContactId.Name)
            End If
            If COMUtility.DBNull2Nothing(Me._oEngagement.MainContact) IsNot Nothing Then
                Me.MainContact = New Identity(Me._oEngagement.MainContact.ToString, Me._oEngagement.MainContact.Name)
            End If
            If COMUtility.DBNull2Nothing(Me._oEngagement.InternalContactId) IsNot Nothing Then
                Me.InternalContact = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.InternalContactId.ToString, Me._oEngagement.InternalContactId.Name)
            End If
            If COMUtility.DBNull2Nothing(Me._oEngagement.AssociatedEngagement) IsNot Nothing Then
                ' The associated engagement is stored as an id and name pair, while the associated
                ' workgroup below also carries an alternate name.
                Me.AssociatedEngagement = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.AssociatedEngagement.ToString, Me._oEngagement.AssociatedEngagement.Name)
            End If
            If COMUtility.DBNull2Nothing(Me._oEngagement.AssociatedWorkgroup) IsNot Nothing Then
                Me.AssociatedWorkGroup = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.AssociatedWorkgroup.ToString, Me._oEngagement.AssociatedWorkgroup.Name, Me._oEngagement.AssociatedWorkgroup.AlternateName)
            End If
            ' Taking .Date drops the time of day; the other date fields in this method follow the
            ' same rule.
            Me.AuditEnabledDate = COMUtility.DBNull2Nothing(Me._oEngagement.AuditEnabledDate.Date)
            ' FedAudit is copied here into FederalAudit and again into the _FederalAudit field of
            ' every billing rate loaded later, so both places read the same entity value.
            Me.FederalAudit = COMUtility.DBNull2Nothing(Me._oEngagement.FedAudit)
            If COMUtility.DBNull2Nothing(Me._oEngagement.OpportunityId) IsNot Nothing Then
                ' The opportunity and request references keep their prior value when absent, like
                ' the other identities.
                Me.Opportunity = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.OpportunityId.ToString, _oEngagement.OpportunityId.Name)
            End If
            If COMUtility.DBNull2Nothing(Me._oEngagement.RequestId) IsNot Nothing Then
                Me.Request = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.RequestId.ToString, _oEngagement.RequestId.Name)
            End If
            If COMUtility.DBNull2Nothing(Me._oEngagement.HelpDeskId) IsNot Nothing Then
                ' The entity's HelpDeskId fills SupportDesk, and AllowHDOverride fills
                ' SupportDeskOverride just below.
                Me.SupportDesk = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.HelpDeskId.ToString, Me._oEngagement.HelpDeskId.Name)
            End If
            Me.SupportDeskOverride = COMUtility.DBNull2Nothing(Me._oEngagement.AllowHDOverride)
            ' The two-level approval flags are copied unconditionally. The second-level approver
            ' identity is set only when present, so the flags always come from this load while the
            ' approver may not.
            Me.UseTwoLevelApproval = COMUtility.DBNull2Nothing(_oEngagement.UseTwoLevelApproval)
            If COMUtility.DBNull2Nothing(Me._oEngagement.SecondLevelApprover) IsNot Nothing Then
                Me.SecondLevelApprover = New Albezo.CommonServices.DataTypes.Identity(_oEngagement.SecondLevelApprover.ToString, _oEngagement.SecondLevelApprover.Name)
            End If
            ' The contract overage and write-off approval flags are copied the same way as
            ' UseTwoLevelApproval.
            Me.UseTwoLevelOnContractOverage = COMUtility.DBNull2Nothing(_oEngagement.UseTwoLevelOnContractOverage)
            Me.UseTwoLevelOnWOffs = COMUtility.DBNull2Nothing(Me._oEngagement.UseTwoLevelOnWOffs)

            If COMUtility.DBNull2Nothing(Me._oEngagement.WorkPerformedFor) IsNot Nothing Then
                ' WorkPerformedFor is an id and name pair taken from the entity's reference of the
                ' same name.
                Me.WorkPerformedFor = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.WorkPerformedFor.ToString, Me._oEngagement.WorkPerformedFor.Name)
            End If
            ' Template is copied through DBNull2Nothing without a presence test.
            Me.Template = COMUtility.DBNull2Nothing(Me._oEngagement.Template)


            ' ContractNumber goes through DBNull2Empty and CStr rather than DBNull2Nothing, so it
            ' is assigned as a string on every load.
            Me.ContractNumber = CStr(COMUtility.DBNull2Empty(_oEngagement.ContractNumber))
            ' The contract type is stored as the id text of the entity's ContractType reference.
            Me.ContractType = CStr(COMUtility.DBNull2Empty(_oEngagement.ContractType.Id.ToString))
            ' CType of Nothing to Decimal yields 0, so a missing contract amount becomes 0. The
            ' limits below are assigned only when present and otherwise keep their prior value, so
            ' there an absent limit and a limit of 0 stay distinct.
            Me.ContractAmount = CType(COMUtility.DBNull2Nothing(_oEngagement.ContractAmount), System.Decimal)
            ' The entity's EffectiveDate supplies ContractStartDate, and its ContractEndDate
            ' supplies the end date; both keep only the date part.
            Me.ContractStartDate = COMUtility.DBNull2Nothing(Me._oEngagement.EffectiveDate.Date)
            Me.ContractEndDate = COMUtility.DBNull2Nothing(Me._oEngagement.ContractEndDate.Date)

            ' TaxOnSum and GroupByProjectResourceAndRate are copied without a presence test.
            Me.TaxOnSum = COMUtility.DBNull2Nothing(Me._oEngagement.TaxOnSum)
            Me.GroupByProjectResourceAndRate = COMUtility.DBNull2Nothing(Me._oEngagement.GroupByProjectResourceAndRate)

            ' Each limit is assigned only when the source is present. The Reject and Warn flags
            ' that follow are copied unconditionally and may be Nothing.
            If COMUtility.DBNull2Nothing(Me._oEngagement.AllItemsAmountLimit) IsNot Nothing Then
                ' Once presence is confirmed, the raw property is cast directly. A limit of 500.75
                ' becomes 500.75D, and a stored 0 passes the test and is assigned as 0.
                Me.AllItemsAmountLimit = CType(Me._oEngagement.AllItemsAmountLimit, Decimal)
            End If
            ' RejectAllItemsAmount and WarnAllItemsAmount are set from separate entity fields.
            ' This method does not check them against each other, so both can be set at once.
            Me.RejectAllItemsAmount = COMUtility.DBNull2Nothing(Me._oEngagement.RejectAllItemsAmount)
            Me.WarnAllItemsAmount = COMUtility.DBNull2Nothing(Me._oEngagement.WarnAllItemsAmount)

            If COMUtility.DBNull2Nothing(Me._oEngagement.TimeAmountLimit) IsNot Nothing Then
                ' The time amount limit uses the same present-only cast, with its Reject and Warn
                ' flags copied unconditionally after it.
                Me.TimeAmountLimit = CType(Me._oEngagement.TimeAmountLimit, Decimal)
            End If
            Me.RejectTimeAmount = COMUtility.DBNull2Nothing(Me._oEngagement.RejectTimeAmount)
            Me.WarnTimeAmount = COMUtility.DBNull2Nothing(Me._oEngagement.WarnTimeAmount)

            If COMUtility.DBNull2Nothing(Me._oEngagement.TimeEffortLimit) IsNot Nothing Then
                ' The time effort limit is kept apart from the time amount limit above, each with
                ' its own Reject and Warn pair.
                Me.TimeEffortLimit = CType(Me._oEngagement.TimeEffortLimit, Decimal)
            End If
            Me.RejectTimeEffort = COMUtility.DBNull2Nothing(Me._oEngagement.RejectTimeEffort)
            Me.WarnTimeEffort = COMUtility.DBNull2Nothing(Me._oEngagement.WarnTimeEffort)

            If COMUtility.DBNull2Nothing(Me._oEngagement.RequestTimeAmountLimit) IsNot Nothing Then
                ' Request time limits come from separate entity fields from the general time
                ' limits, so each pair can hold different values.
                Me.RequestTimeAmountLimit = CType(Me._oEngagement.RequestTimeAmountLimit, Decimal)
            End If
            Me.RejectRequestTimeAmount = COMUtility.DBNull2Nothing(Me._oEngagement.RejectRequestTimeAmount)
            Me.WarnRequestTimeAmount = COMUtility.DBNull2Nothing(Me._oEngagement.WarnRequestTimeAmount)

            If COMUtility.DBNull2Nothing(Me._oEngagement.RequestTimeEffortLimit) IsNot Nothing Then
                ' The request time effort limit follows the same present-only rule as the request
                ' time amount limit.
                Me.RequestTimeEffortLimit = CType(Me._oEngagement.RequestTimeEffortLimit, Decimal)
            End If
            Me.RejectRequestTimeEffort = COMUtility.DBNull2Nothing(Me._oEngagement.RejectRequestTimeEffort)
            Me.WarnRequestTimeEffort = COMUtility.DBNull2Nothing(Me._oEngagement.WarnRequestTimeEffort)

            If COMUtility.DBNull2Nothing(Me._oEngagement.ProductAmountLimit) IsNot Nothing Then
                ' The product amount limit uses the same pattern, with RejectProductAmount and
                ' WarnProductAmount after it.
                Me.ProductAmountLimit = CType(Me._oEngagement.ProductAmountLimit, Decimal)
            End If
            Me.RejectProductAmount = COMUtility.DBNull2Nothing(Me._oEngagement.RejectProductAmount)
            Me.WarnProductAmount = COMUtility.DBNull2Nothing(Me._oEngagement.WarnProductAmount)

            If COMUtility.DBNull2Nothing(Me._oEngagement.ProductQuantityLimit) IsNot Nothing Then
                ' The product quantity limit is also cast to Decimal, so a fractional quantity
                ' such as 2.5 is kept rather than rounded.
                Me.ProductQuantityLimit = CType(Me._oEngagement.ProductQuantityLimit, Decimal)
            End If
            Me.RejectProductQuantity = COMUtility.DBNull2Nothing(Me._oEngagement.RejectProductQuantity)
            Me.WarnProductQuantity = COMUtility.DBNull2Nothing(Me._oEngagement.WarnProductQuantity)

            If COMUtility.DBNull2Nothing(Me._oEngagement.ExpenseAmountLimit) IsNot Nothing Then
                ' The expense amount limit follows the same present-only cast and unconditional
                ' flag copies.
                Me.ExpenseAmountLimit = CType(Me._oEngagement.ExpenseAmountLimit, Decimal)
            End If
            Me.RejectExpenseAmount = COMUtility.DBNull2Nothing(Me._oEngagement.RejectExpenseAmount)
            Me.WarnExpenseAmount = COMUtility.DBNull2Nothing(Me._oEngagement.WarnExpenseAmount)

            If COMUtility.DBNull2Nothing(Me._oEngagement.ExpenseQuantityLimit) IsNot Nothing Then
                ' The expense quantity limit is a Decimal like the product quantity limit.
                Me.ExpenseQuantityLimit = CType(Me._oEngagement.ExpenseQuantityLimit, Decimal)
            End If
            Me.RejectExpenseQuantity = COMUtility.DBNull2Nothing(Me._oEngagement.RejectExpenseQuantity)
            Me.WarnExpenseQuantity = COMUtility.DBNull2Nothing(Me._oEngagement.WarnExpenseQuantity)

            If COMUtility.DBNull2Nothing(Me._oEngagement.FixedFeeAmountLimit) IsNot Nothing Then
                ' The fixed fee amount limit has its own Reject and Warn flags, separate from the
                ' product and expense ones.
                Me.FixedFeeAmountLimit = CType(Me._oEngagement.FixedFeeAmountLimit, Decimal)
            End If
            Me.RejectFixedFeeAmount = COMUtility.DBNull2Nothing(Me._oEngagement.RejectFixedFeeAmount)
            Me.WarnFixedFeeAmount = COMUtility.DBNull2Nothing(Me._oEngagement.WarnFixedFeeAmount)

            If COMUtility.DBNull2Nothing(Me._oEngagement.AdditionalItemsAmountLimit) IsNot Nothing Then
                ' The additional items amount limit is the last of the limit groups and follows
                ' the same pattern.
                Me.AdditionalItemsAmountLimit = CType(Me._oEngagement.AdditionalItemsAmountLimit, Decimal)
            End If
            Me.RejectAdditionalItemsAmount = COMUtility.DBNull2Nothing(Me._oEngagement.RejectAdditionalItemsAmount)
            Me.WarnAdditionalItemsAmount = COMUtility.DBNull2Nothing(Me._oEngagement.WarnAdditionalItemsAmount)

            If COMUtility.DBNull2Nothing(Me._oEngagement.TimeGLAId) IsNot Nothing Then
                ' The GL account identities take their id from the reference's Id.ToString, while
                ' most other identities in this method call ToString on the reference itself.
                Me.TimeGLAId = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.TimeGLAId.Id.ToString, _oEngagement.TimeGLAId.Name)
            End If

            If COMUtility.DBNull2Nothing(Me._oEngagement.RequestTimeGLAId) IsNot Nothing Then
                ' The request time, expense, request product and additional items GL accounts
                ' follow the same present-only rule and Id.ToString form.
                Me.RequestTimeGLAId = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.RequestTimeGLAId.Id.ToString, _oEngagement.RequestTimeGLAId.Name)
            End If
            If COMUtility.DBNull2Nothing(Me._oEngagement.ExpenseGLAId) IsNot Nothing Then
                Me.ExpenseGLAId = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.ExpenseGLAId.Id.ToString, _oEngagement.ExpenseGLAId.Name)
            End If
            If COMUtility.DBNull2Nothing(Me._oEngagement.RequestProductGLAId) IsNot Nothing Then
                Me.RequestProductGLAId = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.RequestProductGLAId.Id.ToString, _oEngagement.RequestProductGLAId.Name)
            End If
            If COMUtility.DBNull2Nothing(Me._oEngagement.AdditionalItemsGLAId) IsNot Nothing Then
                Me.AdditionalItemsGLAId = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.AdditionalItemsGLAId.Id.ToString, _oEngagement.AdditionalItemsGLAId.Name)
            End If

            ' The four invoice email fields come from DBNull2Empty and CStr, so each is assigned
            ' as a string on every load.
            Me.InvoiceEmailTo = CStr(COMUtility.DBNull2Empty(Me._oEngagement.InvoiceEmailTo))
            Me.InvoiceEmailCc = CStr(COMUtility.DBNull2Empty(Me._oEngagement.InvoiceEmailCc))
            Me.InvoiceEmailSubject = CStr(COMUtility.DBNull2Empty(Me._oEngagement.InvoiceEmailSubject))
            Me.InvoiceEmailComment = CStr(COMUtility.DBNull2Empty(Me._oEngagement.InvoiceEmailComment))
            ' The entity property spelled AllowProjectOveride feeds AllowProjectOverride; renaming
            ' either side has to keep this mapping.
            Me.AllowProjectOverride = COMUtility.DBNull2Nothing(Me._oEngagement.AllowProjectOveride)
            Me.AllowPrjMgrBillCont = COMUtility.DBNull2Nothing(Me._oEngagement.AllowPrjMgrBillCont)
            ' Billable is copied without a presence test.
            Me.Billable = COMUtility.DBNull2Nothing(Me._oEngagement.Billable)
            ' A missing address selection converts to 0.
            Me.BillingAddress = CType(COMUtility.DBNull2Nothing(_oEngagement.UseAddress), System.Int32)
            ' BillingCurrency and BillingType are written without Me but are members of this
            ' object. Both hold the id text of the engagement's reference.
            BillingCurrency = CStr(COMUtility.DBNull2Empty(_oEngagement.BillingCurrency.Id.ToString))
            BillingType = CStr(COMUtility.DBNull2Empty(_oEngagement.BillingType.Id.ToString))
            ' UseBODailyConversion is copied without a presence test.
            Me.UseBODailyConversion = COMUtility.DBNull2Nothing(Me._oEngagement.UseBODailyConversion)
            If COMUtility.DBNull2Nothing(Me._oEngagement.DefaultBillingRole) IsNot Nothing Then
                ' The default billing role is set here and again on every billing rate, each time
                ' from the same entity reference.
                Me.DefaultBillingRole = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.DefaultBillingRole.ToString, Me._oEngagement.DefaultBillingRole.Name)
            End If

            Me.EnableBatchInvoice = COMUtility.DBNull2Nothing(Me._oEngagement.EnableBatchInvoice)
            Me.EnableAutoUpdateCost = COMUtility.DBNull2Nothing(Me._oEngagement.EnableAutoUpdateCost)
            ' EnableAutoUpdateCost and EnableAutoUpdateRate are copied here and again onto every
            ' billing rate loaded later.
            Me.EnableAutoUpdateRate = COMUtility.DBNull2Nothing(_oEngagement.EnableAutoUpdateRate)
            ' The expense billing type is kept as id text, while the percentage and minimum below
            ' are set only when present.
            Me.ExpenseBillingType = CStr(COMUtility.DBNull2Empty(Me._oEngagement.ExpenseBillingType.Id.ToString))

            If COMUtility.DBNull2Nothing(Me._oEngagement.ExpenseBillingPercentage) IsNot Nothing Then
                ' The entity property is read through DBNull2Nothing twice, once for the test and
                ' once for the cast. Both reads see the same value.
                Me.ExpenseBillingPercentage = CType(COMUtility.DBNull2Nothing(Me._oEngagement.ExpenseBillingPercentage), System.Decimal)
            End If
            If COMUtility.DBNull2Nothing(Me._oEngagement.ExpenseMinimum) IsNot Nothing Then
                ' ExpenseMinimum is cast from the raw property after the test. The same engagement
                ' value is copied onto each billing rate later.
                Me.ExpenseMinimum = CType(Me._oEngagement.ExpenseMinimum, Decimal)
            End If

            Me.ForceFixedFeeSelection = COMUtility.DBNull2Nothing(Me._oEngagement.ForceFixedFeeSelection)
            ' InvoiceComments goes through DBNull2Empty and CStr, so it is assigned as a string on
            ' every load.
            Me.InvoiceComments = CStr(COMUtility.DBNull2Empty(_oEngagement.InvoiceComments))

            If COMUtility.DBNull2Nothing(Me._oEngagement.Invoiceformatid) IsNot Nothing Then
                ' The entity's Invoiceformatid fills InvoiceFormat as an id and name pair.
                Me.InvoiceFormat = New Albezo.CommonServices.DataTypes.Identity(_oEngagement.Invoiceformatid.ToString, _oEngagement.Invoiceformatid.Name)
            End If

            ' InvoiceMaximum is copied unconditionally, while MaximumAmount below is set only when
            ' present.
            Me.InvoiceMaximum = COMUtility.DBNull2Nothing(Me._oEngagement.InvoiceMaximum)
            If COMUtility.DBNull2Nothing(Me._oEngagement.MaximumAmount) IsNot Nothing Then
                Me.MaximumAmount = CType(COMUtility.DBNull2Nothing(Me._oEngagement.MaximumAmount), Decimal)
            End If
            Me.OtherBillingInformation = CStr(COMUtility.DBNull2Empty(Me._oEngagement.OtherBillingInformation))

            Me.OverrideTaskRestriction = COMUtility.DBNull2Nothing(Me._oEngagement.OverrideTaskRestriction)

            ' Overtime and OvertimePercentage are copied here and again onto each billing rate,
            ' into both public properties and underscore fields.
            Me.Overtime = COMUtility.DBNull2Nothing(Me._oEngagement.Overtime)
            If COMUtility.DBNull2Nothing(Me._oEngagement.OvertimePercentage) IsNot Nothing Then
                Me.OvertimePercentage = CType(COMUtility.DBNull2Nothing(Me._oEngagement.OvertimePercentage), Decimal)
            End If

            ' Payment terms are stored as the id text of the PaymentTerms reference.
            Me.PaymentTerms = CStr(COMUtility.DBNull2Empty(Me._oEngagement.PaymentTerms.Id.ToString))
            Me.PreventTaxChanges = COMUtility.DBNull2Nothing(Me._oEngagement.PreventTaxChanges)
            If COMUtility.DBNull2Nothing(Me._oEngagement.RemitToAddress) IsNot Nothing Then
                ' The remit-to address is an id and name pair set only when present.
                Me.RemitToAddress = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.RemitToAddress.ToString, Me._oEngagement.RemitToAddress.Name)
            End If
            ' SplitBilling is copied unconditionally; the split billing rules themselves are
            ' loaded later from the SplitBillingRule collection.
            Me.SplitBilling = COMUtility.DBNull2Nothing(Me._oEngagement.SplitBilling)
            ' SplitChangeDate keeps only its date part, while TaxOnRecordDate on the next line is
            ' copied as read, without .Date.
            Me.SplitChangeDate = COMUtility.DBNull2Nothing(Me._oEngagement.SplitChangeDate.Date)
            Me.TaxOnRecordDate = COMUtility.DBNull2Nothing(Me._oEngagement.TaxOnRecordDate)
            If COMUtility.DBNull2Nothing(Me._oEngagement.AltExpenseApprover) IsNot Nothing Then
                ' The alternate approvers and the four delegate approvers follow the present-only
                ' rule, while each Delegated flag is copied unconditionally.
                Me.AltExpenseApprover = New Albezo.CommonServices.DataTypes.Identity(_oEngagement.AltExpenseApprover.ToString, _oEngagement.AltExpenseApprover.Name)
            End If
            Me.AltExpenseApprovalDelegated = COMUtility.DBNull2Nothing(Me._oEngagement.AltExpenseApprovalDelegated)
            If COMUtility.DBNull2Nothing(Me._oEngagement.AltTimeApproverID) IsNot Nothing Then
                ' The entity's AltTimeApproverID fills AltTimeApprover.
                Me.AltTimeApprover = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.AltTimeApproverID.ToString, Me._oEngagement.AltTimeApproverID.Name)
            End If
            Me.AltTimeApproverDelegated = COMUtility.DBNull2Nothing(Me._oEngagement.AltTimeApproverDelegated)
            If COMUtility.DBNull2Nothing(Me._oEngagement.DelegateAltExpenseApproverId) IsNot Nothing Then
                Me.DelegateAltExpenseApprover = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.DelegateAltExpenseApproverId.ToString, Me._oEngagement.DelegateAltExpenseApproverId.Name)
            End If
            If COMUtility.DBNull2Nothing(Me._oEngagement.DelegateAltTimeApproverId) IsNot Nothing Then
                Me.DelegateAltTimeApprover = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.DelegateAltTimeApproverId.ToString, Me._oEngagement.DelegateAltTimeApproverId.Name)
            End If
            If COMUtility.DBNull2Nothing(Me._oEngagement.DelegateExpenseApproverId) IsNot Nothing Then
                Me.DelegateExpenseApprover = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.DelegateExpenseApproverId.ToString, Me._oEngagement.DelegateExpenseApproverId.Name)
            End If
            If COMUtility.DBNull2Nothing(Me._oEngagement.DelegateTimeApproverId) IsNot Nothing Then
                Me.DelegateTimeApprover = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.DelegateTimeApproverId.ToString, Me._oEngagement.DelegateTimeApproverId.Name)
            End If
            ' EnableProjectTimeApproval is copied without a presence test.
            Me.EnableProjectTimeApproval = COMUtility.DBNull2Nothing(Me._oEngagement.EnableProjectTimeApproval)
            If COMUtility.DBNull2Nothing(Me._oEngagement.ExpenseApproverId) IsNot Nothing Then
                ' The expense approver identity is set only when present; ExpenseApprovalDelegated
                ' follows unconditionally.
                Me.ExpenseApprover = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.ExpenseApproverId.ToString, Me._oEngagement.ExpenseApproverId.Name)
            End If
            Me.ExpenseApprovalDelegated = COMUtility.DBNull2Nothing(Me._oEngagement.ExpenseApprovalDelegated)
            ' ExpenseGLA is a string set on every load. It is distinct from the ExpenseGLAId
            ' identity set earlier.
            Me.ExpenseGLA = CType(COMUtility.DBNull2Empty(Me._oEngagement.ExpenseGLA), String)
            If COMUtility.DBNull2Nothing(Me._oEngagement.TimeApproverID) IsNot Nothing Then
                ' TimeApprover is assigned without Me but is still this object's property.
                TimeApprover = New Albezo.CommonServices.DataTypes.Identity(_oEngagement.TimeApproverID.ToString, _oEngagement.TimeApproverID.Name)
            End If
            Me.TimeApprovalDelegated = COMUtility.DBNull2Nothing(Me._oEngagement.TimeApprovalDelegated)
            ' AllowEditToAll and AvailableToAll are plain flags; the resource arrays loaded below
            ' hold the individual resources.
            Me.AllowEditToAll = COMUtility.DBNull2Nothing(Me._oEngagement.AllowEditToAll)
            Me.AvailableToAll = COMUtility.DBNull2Nothing(Me._oEngagement.AvailableToAll)
            If COMUtility.DBNull2Nothing(Me._oEngagement.CreatedBy) IsNot Nothing Then
                ' The signature combines the creator's id, name and alternate name with the date
                ' part of CreatedOn. Most child objects below reuse this shape from their own
                ' entity.
                Me.CreatedBy = New Albezo.CommonServices.DataTypes.Signature(Me._oEngagement.CreatedBy.ToString,
                                                                Me._oEngagement.CreatedBy.Name,
                                                                Me._oEngagement.CreatedBy.AlternateName,
                                                                COMUtility.DBNull2Nothing(_oEngagement.CreatedOn.Date))
            End If

            ' UpdatedBy mirrors CreatedBy, using UpdatedOn for the date.
            If COMUtility.DBNull2Nothing(Me._oEngagement.UpdatedBy) IsNot Nothing Then
                Me.UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(Me._oEngagement.UpdatedBy.ToString,
                                                                Me._oEngagement.UpdatedBy.Name,
                                                                Me._oEngagement.UpdatedBy.AlternateName,
                                                                COMUtility.DBNull2Nothing(_oEngagement.UpdatedOn.Date))
            End If

            ' One counter serves both resource loops and is reset to 0 before each, so each array
            ' is filled from index 0.
            Dim i As Integer

            If _oEngagement.EngagementAllowEditTo.Count > 0 Then
                ' Items of both the edit list and the view list are read as
                ' EngagementAvailableToEntity.
                Dim oEng As BusinessServices.Engagement.EngagementAvailableToEntity
                i = 0

                ' The count is read once to size the array before the loop fills it.
                Dim iArrResSize As Integer = _oEngagement.EngagementAllowEditTo.Count

                ' The array is sized to the list count, so three entries give indices 0 to 2. When
                ' the list is empty the array is not touched and keeps any earlier contents.
                ReDim _arrResAllowedEdit(iArrResSize - 1)
                For Each oEng In _oEngagement.EngagementAllowEditTo
                    ' Each resource becomes an Identity of id, name and alternate name.
                    _arrResAllowedEdit(i) = New Albezo.CommonServices.DataTypes.Identity(COMUtility.DBNull2Empty(oEng.Resource.DBValue.ToString), COMUtility.DBNull2Empty(oEng.Resource.Name.ToString), COMUtility.DBNull2Empty(oEng.Resource.AlternateName.ToString))
                    ' The counter advances after each assignment, so after the loop it equals the
                    ' list count.
                    i = i + 1
                Next
            End If

            If _oEngagement.EngagementAvailableTo.Count > 0 Then
                Dim oEng As BusinessServices.Engagement.EngagementAvailableToEntity
                i = 0

                Dim iArrResSize As Integer = _oEngagement.EngagementAvailableTo.Count

                ' The view list uses the same sizing rule as the edit list: an empty source leaves
                ' the earlier array in place.
                ReDim _arrResAllowdView(iArrResSize - 1)
                For Each oEng In _oEngagement.EngagementAvailableTo
                    ' Each view entry uses its resource's DBValue, Name and AlternateName, in the
                    ' same way as the edit entries.
                    _arrResAllowdView(i) = New Albezo.CommonServices.DataTypes.Identity(COMUtility.DBNull2Empty(oEng.Resource.DBValue.ToString), COMUtility.DBNull2Empty(oEng.Resource.Name.ToString), COMUtility.DBNull2Empty(oEng.Resource.AlternateName.ToString))
                    i = i + 1
                Next
            End If

            ' CostCenter is also copied onto every billing rate, together with its id text in
            ' _EngCostCenterId.
            If COMUtility.DBNull2Nothing(Me._oEngagement.CostCenterId) IsNot Nothing Then
                Me.CostCenter = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.CostCenterId.ToString, Me._oEngagement.CostCenterId.Name)
            End If

            ' AllWorkCodes and AllLocations are kept as Booleans in the property bag. They are
            ' also copied onto the work code and work location objects below.
            Me.mCPVars.SetProperty("AllWorkCodes", DbType.Boolean, COMUtility.DBNull2Nothing(Me._oEngagement.AllWorkCodes))
            Me.mCPVars.SetProperty("AllLocations", DbType.Boolean, COMUtility.DBNull2Nothing(Me._oEngagement.AllLocations))

            If COMUtility.DBNull2Nothing(Me._oEngagement.BillToWorkLocationGroupId) IsNot Nothing Then
                ' The bill-to work location group and location are separate references, each set
                ' only when present.
                Me.BillToWorkLocationGroup = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.BillToWorkLocationGroupId.ToString, Me._oEngagement.BillToWorkLocationGroupId.Name)
            End If
            If COMUtility.DBNull2Nothing(Me._oEngagement.BillToWorkLocationId) IsNot Nothing Then
                Me.BillToWorkLocation = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.BillToWorkLocationId.ToString, Me._oEngagement.BillToWorkLocationId.Name)
            End If

            ' The work location, work code and revenue recognition sub-objects are all filled from
            ' the same engagement entity and carry its created and updated signatures.
            With Me.EngWorkLocation
                ' The work location object gets a three-part engagement identity built from the
                ' entity. EngagementId was already reset from the same entity, so both agree.
                .Engagement = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.EngagementId.ToString, _oEngagement.Name, _oEngagement.AlternateName)
                .AllLocations = COMUtility.DBNull2Nothing(Me._oEngagement.AllLocations)
                ' The default location group and location come from the entity's
                ' EngagementTaxation sub-object, not from the engagement's own fields.
                If COMUtility.DBNull2Nothing(Me._oEngagement.EngagementTaxation.DefaultLocationGroup) IsNot Nothing Then
                    .DefaultWorkLocationGroup = New Albezo.CommonServices.DataTypes.Identity(_oEngagement.EngagementTaxation.DefaultLocationGroup.ToString, _oEngagement.EngagementTaxation.DefaultLocationGroup.Name)
                End If
                If COMUtility.DBNull2Nothing(Me._oEngagement.EngagementTaxation.DefaultLocation) IsNot Nothing Then
                    .DefaultWorkLocation = New Albezo.CommonServices.DataTypes.Identity(_oEngagement.EngagementTaxation.DefaultLocation.ToString, _oEngagement.EngagementTaxation.DefaultLocation.Name)
                End If
                ' AllLocOver fills AllowRTLocOverride and is copied without a presence test.
                .AllowRTLocOverride = COMUtility.DBNull2Nothing(_oEngagement.EngagementTaxation.AllLocOver)

                If COMUtility.DBNull2Nothing(Me._oEngagement.CreatedBy) IsNot Nothing Then
                    ' This sub-object carries the engagement's own created signature.
                    .CreatedBy = New Albezo.CommonServices.DataTypes.Signature(Me._oEngagement.CreatedBy.ToString, _oEngagement.CreatedBy.Name, _oEngagement.CreatedBy.AlternateName, COMUtility.DBNull2Nothing(Me._oEngagement.CreatedOn.Date))
                End If
                If COMUtility.DBNull2Nothing(_oEngagement.UpdatedBy) IsNot Nothing Then
                    .UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(Me._oEngagement.UpdatedBy.ToString, _oEngagement.UpdatedBy.Name, _oEngagement.UpdatedBy.AlternateName, COMUtility.DBNull2Nothing(Me._oEngagement.UpdatedOn.Date))
                End If
                Dim ds As New DataSet
                ' Rows fetched with the "l" selector feed the work location XML; the same call
                ' with "c" feeds the work codes below. Both use the EngagementId set from the
                ' loaded entity.
                ds = BusinessServices.Engagement.EngagementEntity.GetEngagementTaxations(Me.EngagementId, "l")
                ' datasetToXML is called on the work location object itself and turns the returned
                ' rows into the string held in sxmlWorkLocations.
                .sxmlWorkLocations = .datasetToXML(ds)
            End With

            With Me.EngWorkCode
                ' The work code object gets the same engagement identity as the work location
                ' object.
                .Engagement = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.EngagementId.ToString, _oEngagement.Name, _oEngagement.AlternateName)
                .AllWorkCodes = COMUtility.DBNull2Nothing(Me._oEngagement.AllWorkCodes)
                ' DefaultCodeCategory and DefaultCode also come from EngagementTaxation.
                If COMUtility.DBNull2Nothing(Me._oEngagement.EngagementTaxation.DefaultCodeCategory) IsNot Nothing Then
                    .DefaultWorkCodeCategory = New Albezo.CommonServices.DataTypes.Identity(_oEngagement.EngagementTaxation.DefaultCodeCategory.ToString, _oEngagement.EngagementTaxation.DefaultCodeCategory.Name)
                End If
                If COMUtility.DBNull2Nothing(Me._oEngagement.EngagementTaxation.DefaultCode) IsNot Nothing Then
                    .DefaultWorkCode = New Albezo.CommonServices.DataTypes.Identity(_oEngagement.EngagementTaxation.DefaultCode.ToString, _oEngagement.EngagementTaxation.DefaultCode.Name)
                End If
                ' AllCodeOver fills AllowRTCodeOverride and is copied without a presence test.
                .AllowRTCodeOverride = COMUtility.DBNull2Nothing(Me._oEngagement.EngagementTaxation.AllCodeOver)
                If COMUtility.DBNull2Nothing(Me._oEngagement.CreatedBy) IsNot Nothing Then
                    .CreatedBy = New Albezo.CommonServices.DataTypes.Signature(Me._oEngagement.CreatedBy.ToString, _oEngagement.CreatedBy.Name, _oEngagement.CreatedBy.AlternateName, COMUtility.DBNull2Nothing(Me._oEngagement.CreatedOn.Date))
                End If
                If COMUtility.DBNull2Nothing(_oEngagement.UpdatedBy) IsNot Nothing Then
                    .UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(Me._oEngagement.UpdatedBy.ToString, _oEngagement.UpdatedBy.Name, _oEngagement.UpdatedBy.AlternateName, COMUtility.DBNull2Nothing(Me._oEngagement.UpdatedOn.Date))
                End If
                Dim ds As New DataSet
                ' This "c" call is separate from the "l" call above, so GetEngagementTaxations is
                ' called twice during each full load.
                ds = BusinessServices.Engagement.EngagementEntity.GetEngagementTaxations(Me.EngagementId, "c")
                ' The work code rows become the XML string in sxmlWorkCodes.
                .sxmlWorkCodes = .datasetToXML(ds)
            End With

            ' The revenue recognition object gets the engagement id as read from the entity.
            With Me.EngRevRec
                ' EngagementId here is the entity's string form, passed through DBNull2Nothing.
                .EngagementId = COMUtility.DBNull2Nothing(Me._oEngagement.EngagementId.ToString)
                ' CostCenterType is copied as read.
                .CostCenterType = COMUtility.DBNull2Nothing(Me._oEngagement.CostCenterType)
                ' The credit and debit time GL values are the id texts of CrGLTime and DrGLTime.
                .CRGLTime = CStr(COMUtility.DBNull2Empty(Me._oEngagement.CrGLTime.Id.ToString))
                .DRGLTime = CStr(COMUtility.DBNull2Empty(Me._oEngagement.DrGLTime.Id.ToString))
                ' LM, RRAF and TotRev are assigned only when present, so an absent value is not
                ' turned into 0.
                If COMUtility.DBNull2Nothing(_oEngagement.Lm) IsNot Nothing Then
                    .LM = CType(COMUtility.DBNull2Nothing(_oEngagement.Lm), Decimal)
                End If
                If COMUtility.DBNull2Nothing(Me._oEngagement.Rraf) IsNot Nothing Then
                    .RRAF = CType(COMUtility.DBNull2Nothing(_oEngagement.Rraf), Decimal)
                End If
                ' RRAfterDate keeps only the date part, while RRDel and RROn are copied as read.
                .RRAfterDate = COMUtility.DBNull2Nothing(Me._oEngagement.RRAfterDate.Date)
                .RRDel = COMUtility.DBNull2Nothing(Me._oEngagement.RRDel)
                .RROn = COMUtility.DBNull2Nothing(Me._oEngagement.RROn)
                If COMUtility.DBNull2Nothing(Me._oEngagement.TotRev) IsNot Nothing Then
                    .TotRev = CType(COMUtility.DBNull2Nothing(Me._oEngagement.TotRev), Decimal)
                End If
                If COMUtility.DBNull2Nothing(Me._oEngagement.CreatedBy) IsNot Nothing Then
                    .CreatedBy = New Albezo.CommonServices.DataTypes.Signature(Me._oEngagement.CreatedBy.ToString, _oEngagement.CreatedBy.Name, _oEngagement.CreatedBy.AlternateName, COMUtility.DBNull2Nothing(Me._oEngagement.CreatedOn.Date))
                End If
                If COMUtility.DBNull2Nothing(_oEngagement.UpdatedBy) IsNot Nothing Then
                    .UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(Me._oEngagement.UpdatedBy.ToString, _oEngagement.UpdatedBy.Name, _oEngagement.UpdatedBy.AlternateName, COMUtility.DBNull2Nothing(Me._oEngagement.UpdatedOn.Date))
                End If
                ' The three change flags are written to the object first. The method-selection
                ' tests below read them back from the object, not from the entity.
                .RRChg = COMUtility.DBNull2Nothing(Me._oEngagement.RRChg)
                .RRExpChg = COMUtility.DBNull2Nothing(Me._oEngagement.RRExpChg)
                .RRTimeChg = COMUtility.DBNull2Nothing(Me._oEngagement.RRTimeChg)
                ' The three flags are tested in order and each later match overwrites the earlier
                ' one, so time wins over expense and expense wins over product. For example, RRChg
                ' and RRTimeChg both set gives RevRecMethodTime. Reordering these lines changes
                ' which method is reported when more than one flag is set.
                If .RRChg Then .RevRecMethod = CPRevRecMethod.RevRecMethodProduct
                If .RRExpChg Then .RevRecMethod = CPRevRecMethod.RevRecMethodExpense
                If .RRTimeChg Then .RevRecMethod = CPRevRecMethod.RevRecMethodTime
                ' RevRecMethodTE is used only when none of the three flags is set.
                If Not (CBool(.RRChg Or .RRExpChg Or .RRTimeChg)) Then .RevRecMethod = CPRevRecMethod.RevRecMethodTE
            End With

            ' Each SLA entity becomes a new ApiEngRequestSLA, appended to EngRequestSLAs in the
            ' order the entity's SLA collection yields them.
            If Me._oEngagement.SLA.Count > 0 Then
                For Each sla As BusinessServices.Engagement.SLAEntity In Me._oEngagement.SLA
                    Dim ReqSLA As New ApiEngRequestSLA
                    With ReqSLA
                        ' EngagementSLAId is ValidatedId applied to the string form of the SLA's
                        ' key. That value is passed to hasSLAInvoiced below.
                        .EngagementSLAId = ValidatedId(sla.EngagementSLA.ToString)
                        ' Each SLA carries the engagement's own customer and engagement
                        ' identities, rebuilt for every child.
                        .Customer = New Albezo.CommonServices.DataTypes.Identity(_oEngagement.CustomerId.ToString, _oEngagement.CustomerId.Name, _oEngagement.CustomerId.AlternateName)
                        .Engagement = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.EngagementId.ToString, Me._oEngagement.Name, Me._oEngagement.AlternateName)


                        .CPConnection = Me.mCPCon

                        ' The connection and EngagementSLAId are both assigned above, before
                        ' hasSLAInvoiced is called on the same object.
                        .Invoiced = .hasSLAInvoiced(.EngagementSLAId)
                        ' CBool of Nothing gives False, so an SLA with no value here is treated as
                        ' not around the clock.
                        .By24x7 = COMUtility.DBNull2Nothing(sla.By24x7)
                        ' EffectiveDate keeps only the date part through DBNull2Nothing.
                        .EffectiveDate = COMUtility.DBNull2Nothing(sla.EffectiveDate.Date)
                        If COMUtility.DBNull2Nothing(sla.EndDay) IsNot Nothing Then
                            ' CShort throws OverflowException outside -32768 to 32767. The outer
                            ' Catch then records it, and the remaining children are not loaded.
                            .EndDay = CShort(sla.EndDay.Value)
                        End If
                        ' EndTime is copied without conversion, as StartTime is below.
                        .EndTime = sla.EndTime
                        If COMUtility.DBNull2Nothing(sla.Escalation) IsNot Nothing Then
                            ' Escalation fills EscalationHours. Resolution and response below use
                            ' the same present-only cast.
                            .EscalationHours = CType(sla.Escalation, Decimal)
                        End If
                        ' A minimum date is kept as Date.MinValue; any other expiry keeps only its
                        ' date part.
                        If sla.ExpiryDate.Date = Date.MinValue Then
                            .ExpiryDate = Date.MinValue
                        Else
                            .ExpiryDate = sla.ExpiryDate.Date
                        End If
                        ' License and Onsite are copied without a presence test.
                        .License = COMUtility.DBNull2Nothing(sla.License)
                        .Onsite = COMUtility.DBNull2Nothing(sla.Onsite)
                        If COMUtility.DBNull2Nothing(sla.Priority) IsNot Nothing Then
                            ' Priority is an id and name pair set only when present; Product below
                            ' follows the same rule.
                            .Priority = New Albezo.CommonServices.DataTypes.Identity(sla.Priority.ToString, sla.Priority.Name)
                        End If
                        If COMUtility.DBNull2Nothing(sla.ProductId) IsNot Nothing Then
                            .Product = New Albezo.CommonServices.DataTypes.Identity(sla.ProductId.ToString, sla.ProductId.Name)
                        End If
                        ' The request type's id and name are read without a presence test, as are
                        ' the time zone's below.
                        .RequestType = sla.RequestType.Id.ToString
                        .RequestTypeName = sla.RequestType.Name.ToString
                        If COMUtility.DBNull2Nothing(sla.Resolution) IsNot Nothing Then
                            .ResolutionHours = CType(sla.Resolution, Decimal)
                        End If
                        If COMUtility.DBNull2Nothing(sla.Response) IsNot Nothing Then
                            .ResponseHours = CType(sla.Response, Decimal)
                        End If
                        If COMUtility.DBNull2Nothing(sla.StartDay) IsNot Nothing Then
                            ' StartDay uses the same Short conversion as EndDay, with the same
                            ' range of -32768 to 32767.
                            .StartDay = CShort(sla.StartDay.Value)
                        End If
                        .StartTime = sla.StartTime                               'already stored as string in db.
                        ' The time zone is stored as id text, with its name kept separately in
                        ' TimeZoneName.
                        .TimeZone = sla.TimeZone.Id.ToString
                        .TimeZoneName = sla.TimeZone.Name
                        If COMUtility.DBNull2Nothing(sla.CreatedBy) IsNot Nothing Then
                            ' SLA signatures come from the SLA's own created and updated values.
                            .CreatedBy = New Albezo.CommonServices.DataTypes.Signature(sla.CreatedBy.ToString, sla.CreatedBy.Name, sla.CreatedBy.AlternateName, COMUtility.DBNull2Nothing(sla.CreatedOn.Date))
                        End If
                        If COMUtility.DBNull2Nothing(sla.UpdatedBy) IsNot Nothing Then
                            .UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(sla.UpdatedBy.ToString, sla.UpdatedBy.Name, sla.UpdatedBy.AlternateName, COMUtility.DBNull2Nothing(sla.UpdatedOn.Date))
                        End If

                    End With

                    ' ReqSLA is created with New and not reassigned, so every SLA reaches the Add.
                    If ReqSLA IsNot Nothing Then
                        Me.EngRequestSLAs.Add(ReqSLA)
                    End If
                Next

            End If

            'Request Processing Rule
            If Me._oEngagement.RequestBillingRule.Count > 0 Then
                ' Each request billing rule entity becomes an ApiEngRequestProcessingRule added to
                ' EngRequestProcessingRules.
                For Each SLn As BusinessServices.Engagement.RequestBillingRuleEntity In Me._oEngagement.RequestBillingRule
                    Dim ReqProRule As New ApiEngRequestProcessingRule
                    With ReqProRule
                        ' The rule id goes through ValidatedId like the other child ids.
                        .EngRequestBillingRuleId = ValidatedId(SLn.EngRequestBillingRuleId.ToString)
                        If COMUtility.DBNull2Nothing(Me._oEngagement.EngagementId) IsNot Nothing Then
                            ' Here the engagement and customer identities are attached only when
                            ' present on the engagement entity, while the SLA loop sets them
                            ' without this test.
                            .Engagement = New Albezo.CommonServices.DataTypes.Identity(_oEngagement.EngagementId.ToString, _oEngagement.Name, _oEngagement.AlternateName)
                        End If
                        If COMUtility.DBNull2Nothing(Me._oEngagement.CustomerId) IsNot Nothing Then
                            .Customer = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.CustomerId.ToString, Me._oEngagement.CustomerId.Name, Me._oEngagement.CustomerId.AlternateName)
                        End If
                        ' CShort of Nothing gives 0 when the billing type id is missing.
                        .RequestBillingType = CShort(COMUtility.DBNull2Nothing(SLn.RequestBillingType.Id))
                        ' The billing type description, request type id and request type
                        ' description each go through DBNull2Nothing.
                        .RequestBillingTypeDescription = COMUtility.DBNull2Nothing(SLn.RequestBillingType.Name)
                        .RequestType = COMUtility.DBNull2Nothing(SLn.RequestType.Id.ToString)
                        .RequestTypeDescription = COMUtility.DBNull2Nothing(SLn.RequestType.Name)
                        If COMUtility.DBNull2Nothing(SLn.BillingRoleId) IsNot Nothing Then
                            ' The rule's billing role and fixed fee references are optional and
                            ' set only when present.
                            .BillingRole = New Albezo.CommonServices.DataTypes.Identity(SLn.BillingRoleId.ToString, SLn.BillingRoleId.Name)
                        End If
                        If COMUtility.DBNull2Nothing(SLn.FixedFeeId) IsNot Nothing Then
                            .FixedFee = New Albezo.CommonServices.DataTypes.Identity(SLn.FixedFeeId.ToString, SLn.FixedFeeId.Name)
                        End If
                        ' The two availability flags, the two SLA-required flags and TrackSLA are
                        ' copied without presence tests.
                        .AvailToEnterprise = COMUtility.DBNull2Nothing(SLn.AvailToEnterprise)
                        .AvailtoGuest = COMUtility.DBNull2Nothing(SLn.AvailToGuest)
                        .SLARequiredToEnterprise = COMUtility.DBNull2Nothing(SLn.SLARequiredToEnterprise)
                        .SLARequiredToGuest = COMUtility.DBNull2Nothing(SLn.SLARequiredToGuest)
                        .TrackSLA = COMUtility.DBNull2Nothing(SLn.TrackSLA)

                        If COMUtility.DBNull2Nothing(SLn.CreatedBy) IsNot Nothing Then
                            ' The constructor takes the creator id from CreatedBy.Id and the date
                            ' part of CreatedOn. The next line then sets ActionDate again through
                            ' DBNull2Nothing from the same date.
                            .CreatedBy = New Albezo.CommonServices.DataTypes.Signature(SLn.CreatedBy.Id.ToString, SLn.CreatedBy.Name, SLn.CreatedBy.AlternateName, SLn.CreatedOn.Date)
                        End If
                        .CreatedBy.ActionDate = COMUtility.DBNull2Nothing(SLn.CreatedOn.Date)


                        If COMUtility.DBNull2Nothing(SLn.UpdatedBy) IsNot Nothing Then
                            ' UpdatedBy follows the same two-step pattern with UpdatedOn.
                            .UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(SLn.UpdatedBy.Id.ToString, SLn.UpdatedBy.Name, SLn.UpdatedBy.AlternateName, SLn.UpdatedOn.Date)
                        End If
                        .UpdatedBy.ActionDate = COMUtility.DBNull2Nothing(SLn.UpdatedOn.Date)

                    End With

                    If ReqProRule IsNot Nothing Then
                        Me.EngRequestProcessingRules.Add(ReqProRule)
                    End If

                Next
            End If

            'Projected resources
            If Me._oEngagement.ProjectedResource.Count > 0 Then
                ' Each projected resource entity becomes an ApiEngProjectedResource in
                ' EngProjectedResources.
                For Each PRe As BusinessServices.Engagement.ProjectedResourceEntity In Me._oEngagement.ProjectedResource
                    Dim EngProRe As New ApiEngProjectedResource
                    With EngProRe
                        ' ProjectedResourceId goes through ValidatedId.
                        .ProjectedResourceId = ValidatedId(PRe.ProjectedResourceID.ToString)
                        .Engagement = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.EngagementId.ToString, Me._oEngagement.Name, Me._oEngagement.AlternateName)
                        ' The billing office is built without a presence test, unlike the billing
                        ' role, function and resource below.
                        .BillingOffice = New Albezo.CommonServices.DataTypes.Identity(PRe.BillingOfficeId.ToString, PRe.BillingOfficeId.Name)
                        If COMUtility.DBNull2Nothing(PRe.BillingRoleId) IsNot Nothing Then
                            .BillingRole = New Albezo.CommonServices.DataTypes.Identity(PRe.BillingRoleId.ToString, PRe.BillingRoleId.Name)
                        End If
                        If COMUtility.DBNull2Nothing(PRe.FunctionId) IsNot Nothing Then
                            ' The entity's FunctionId fills CPFunction.
                            .CPFunction = New Albezo.CommonServices.DataTypes.Identity(PRe.FunctionId.ToString, PRe.FunctionId.Name)
                        End If
                        If COMUtility.DBNull2Nothing(PRe.ResourceId) IsNot Nothing Then
                            ' Resource and requested resource are both three-part identities and
                            ' are set only when present.
                            .Resource = New Albezo.CommonServices.DataTypes.Identity(PRe.ResourceId.ToString, PRe.ResourceId.Name, PRe.ResourceId.AlternateName)
                        End If

                        If COMUtility.DBNull2Nothing(PRe.RequestedResourceId) IsNot Nothing Then
                            .RequestedResource = New Albezo.CommonServices.DataTypes.Identity(PRe.RequestedResourceId.ToString, PRe.RequestedResourceId.Name, PRe.RequestedResourceId.AlternateName)
                        End If

                        ' TaskCreated is copied without a presence test.
                        .TaskCreated = COMUtility.DBNull2Nothing(PRe.TaskCreated)

                        ' The task identity is built from TaskID and TaskName with no presence
                        ' test.
                        .Task = New Albezo.CommonServices.DataTypes.Identity(PRe.TaskID.ToString, PRe.TaskName)
                        If COMUtility.DBNull2Nothing(PRe.EstimatedHours) IsNot Nothing Then
                            ' EstimatedHours is cast to Decimal only when present.
                            .EstimatedHours = CType(PRe.EstimatedHours, Decimal)
                        End If

                        ' StartDate and FinishDate take the date part directly, without
                        ' DBNull2Nothing.
                        .StartDate = PRe.StartDate.Date
                        .FinishDate = PRe.FinishDate.Date
                        .Comments = COMUtility.DBNull2Nothing(PRe.Comments)
                        .SoftBooked = COMUtility.DBNull2Nothing(PRe.SoftBooked)
                        If COMUtility.DBNull2Nothing(PRe.RequestID) IsNot Nothing Then
                            ' The request id uses the reference's Id.ToString. The reference's
                            ' AlternateName and Name supply the request number and status.
                            .RequestId = ValidatedId(PRe.RequestID.Id.ToString)
                            'ASR-11955 
                            If (String.Compare(PRe.RequestID.AlternateName, "s", True) = 0) Then
                                .RequestNumber = String.Empty
                            Else
                                .RequestNumber = PRe.RequestID.AlternateName
                            End If
                            ' CurrentStatus comes from the request reference's Name.
                            .CurrentStatus = PRe.RequestID.Name
                        End If
                        If COMUtility.DBNull2Nothing(PRe.InitiatorId) IsNot Nothing Then
                            ' InitiatorId goes through ValidatedId only when present.
                            .InitiatorId = ValidatedId(PRe.InitiatorId.ToString)
                        End If
                        If COMUtility.DBNull2Nothing(PRe.CreatedBy) IsNot Nothing Then
                            .CreatedBy = New Albezo.CommonServices.DataTypes.Signature(PRe.CreatedBy.ToString, PRe.CreatedBy.Name, PRe.CreatedBy.AlternateName, COMUtility.DBNull2Nothing(PRe.CreatedOn.Date))
                        End If

                        If COMUtility.DBNull2Nothing(PRe.UpdatedBy) IsNot Nothing Then
                            .UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(PRe.UpdatedBy.ToString, PRe.UpdatedBy.Name, PRe.UpdatedBy.AlternateName, COMUtility.DBNull2Nothing(PRe.UpdatedOn.Date))
                        End If
                    End With
                    If EngProRe IsNot Nothing Then
                        Me.EngProjectedResources.Add(EngProRe)
                    End If
                Next
            End If

            'Loading Split Billing Rules
            If Me._oEngagement.SplitBillingRule.Count() > 0 Then
                ' Each split billing rule becomes an ApiEngSplitBillingRule, with this engagement
                ' as MainEngagement.
                For Each SplRule As BusinessServices.Engagement.SplitBillingRuleEntity In Me._oEngagement.SplitBillingRule
                    Dim EngSpbRule As New ApiEngSplitBillingRule
                    With EngSpbRule
                        ' SplitEngagementId passes through ValidatedId. The customer and main
                        ' contact below come from the rule itself and are built without presence
                        ' tests.
                        .SplitEngagementId = ValidatedId(SplRule.SplitEngagementId.ToString)
                        .Customer = New Albezo.CommonServices.DataTypes.Identity(SplRule.CustomerId.ToString, SplRule.CustomerId.Name, SplRule.CustomerId.AlternateName)
                        .MainContact = New Albezo.CommonServices.DataTypes.Identity(SplRule.MainContactId.ToString, SplRule.MainContactId.Name)
                        .MainEngagement = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.EngagementId.ToString, Me._oEngagement.Name, Me._oEngagement.AlternateName)
                        ' Percentage is copied as read, with no conversion or range check in this
                        ' method.
                        .Percentage = SplRule.Percentage

                        ' Split billing rule signatures come from the engagement's created and
                        ' updated values, not from the rule itself.
                        If COMUtility.DBNull2Nothing(_oEngagement.CreatedBy) IsNot Nothing Then
                            .CreatedBy = New Albezo.CommonServices.DataTypes.Signature(_oEngagement.CreatedBy.ToString, _oEngagement.CreatedBy.Name, _oEngagement.CreatedBy.AlternateName, COMUtility.DBNull2Nothing(_oEngagement.CreatedOn.Date))
                        End If

                        If COMUtility.DBNull2Nothing(_oEngagement.UpdatedBy) IsNot Nothing Then
                            .UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(_oEngagement.UpdatedBy.ToString, _oEngagement.UpdatedBy.Name, _oEngagement.UpdatedBy.AlternateName, COMUtility.DBNull2Nothing(_oEngagement.UpdatedOn.Date))
                        End If

                        ' Every loaded rule starts as not deleted.
                        .Deleted = False
                    End With
                    If EngSpbRule IsNot Nothing Then
                        Me.EngSplitBillingRules.Add(EngSpbRule)
                    End If
                Next
            End If

            'Billing Rates
            Dim EngBilRates As BillingRateEntityList = BillingRateEntityList.GetBillingRates(New System.Guid(Me.EngagementId))

            ' Rates, products and fixed fees are read through their own list loads keyed by
            ' EngagementId, not from collections on the engagement entity.
            If EngBilRates.Count > 0 Then
                ' One ApiEngBillingRate is built per rate entity, and its history is loaded right
                ' after it is added. Rates and histories go to separate lists.
                For Each engBrt As BillingRateEntity In EngBilRates
                    Dim EngBilRate As ApiEngBillingRate
                    ' Each of these Dims has an initializer, so the locals are reset to empty at
                    ' the start of every rate. A rate without a resource or role does not carry
                    ' the previous rate's values into its history rows.
                    Dim sRateId As String = String.Empty
                    Dim sBillingRoleId As String = String.Empty
                    Dim sResourceId As String = String.Empty
                    Dim sResourceName As String = String.Empty
                    Dim sResourceAltName As String = String.Empty

                    ' A fresh rate object is created for each entity, so no value carries over
                    ' between rates.
                    EngBilRate = New ApiEngBillingRate
                    With EngBilRate


                        ' The customer is stored through the property bag rather than a typed
                        ' property.
                        .mCPVars.SetProperty("Customer", New Albezo.CommonServices.DataTypes.Identity(engBrt.CustomerId.ToString, engBrt.CustomerName, engBrt.CustomerAltName))
                        If COMUtility.DBNull2Nothing(engBrt.EngagementId) IsNot Nothing Then
                            ' The rate's engagement identity comes from the rate entity's own
                            ' EngagementId, name and alternate name, and is set only when present.
                            .Engagement = New Albezo.CommonServices.DataTypes.Identity(engBrt.EngagementId.ToString, engBrt.EngagementName, engBrt.EngagementAltName)
                        End If
                        ' RateId is later used as the history lookup key through sRateId.
                        .RateId = ValidatedId(engBrt.BillingRateId.ToString)
                        ' The rate id, billing role and resource are kept in locals because the
                        ' history loop below runs after this With block has closed. If the rate
                        ' has no resource or billing role, these stay empty strings, and the
                        ' history rows get an empty resource and role.
                        sRateId = .RateId
                        If COMUtility.DBNull2Nothing(engBrt.BillingOfficeId) IsNot Nothing Then
                            ' The office identity and BillingOfficeRateId are set under the same
                            ' presence test.
                            .BillingOffice = New Albezo.CommonServices.DataTypes.Identity(engBrt.BillingOfficeId.ToString, engBrt.BillingOfficeId.Name)
                        End If
                        ' BillingOfficeRateId is set only when the rate has a billing office.
                        If COMUtility.DBNull2Nothing(engBrt.BillingOfficeId) IsNot Nothing Then
                            ' BillingOfficeRateId is stored in the property bag as a string after
                            ' ValidatedId.
                            .mCPVars.SetProperty("BillingOfficeRateId", DbType.String, ValidatedId(engBrt.BillingOfficeRateId.ToString))
                        End If
                        If COMUtility.DBNull2Nothing(engBrt.BillingRoleId) IsNot Nothing Then
                            .BillingRole = New Albezo.CommonServices.DataTypes.Identity(engBrt.BillingRoleId.ToString, engBrt.BillingRoleId.Name)
                            ' sBillingRoleId is read back from the identity just built, so it
                            ' holds the same id text the rate shows.
                            sBillingRoleId = .BillingRole.Id.ToString
                        End If
                        ' BillingCurrency passes through DBNull2Nothing, while CostCurrency below
                        ' is copied directly.
                        .BillingCurrency = COMUtility.DBNull2Nothing(engBrt.BillingCurrency)
                        If COMUtility.DBNull2Nothing(engBrt.ResourceId) IsNot Nothing Then
                            .Resource = New Albezo.CommonServices.DataTypes.Identity(engBrt.ResourceId.ToString, engBrt.ResourceId.Name, engBrt.ResourceId.AlternateName)
                            ' The resource id, name and alternate name are all captured for the
                            ' history rows.
                            sResourceId = .Resource.Id.ToString
                            sResourceName = .Resource.Name
                            sResourceAltName = .Resource.AlternateName
                        End If
                        If COMUtility.DBNull2Nothing(engBrt.CostRate) IsNot Nothing Then
                            ' CostRate is copied without conversion once present; OTCostRate below
                            ' follows the same rule.
                            .CostRate = engBrt.CostRate
                        End If
                        .CostCurrency = engBrt.CostCurrency
                        If COMUtility.DBNull2Nothing(engBrt.Discount) IsNot Nothing Then
                            ' The rate's Discount fills DiscountPercentage as a Decimal.
                            .DiscountPercentage = CType(engBrt.Discount, Decimal)
                        End If
                        If COMUtility.DBNull2Nothing(engBrt.NegotiatedRate) IsNot Nothing Then
                            ' NegotiatedRate and StandardRate live in the property bag with
                            ' DbType.Decimal, not in typed properties.
                            .mCPVars.SetProperty("NegotiatedRate", DbType.Decimal, COMUtility.DBNull2Nothing(engBrt.NegotiatedRate))
                        End If
                        If COMUtility.DBNull2Nothing(engBrt.OTCostRate) IsNot Nothing Then
                            .OTCostRate = engBrt.OTCostRate
                        End If
                        ' RequestOnly is copied without a presence test.
                        .RequestOnly = COMUtility.DBNull2Nothing(engBrt.RequestOnly)
                        If COMUtility.DBNull2Nothing(engBrt.StandardRate) IsNot Nothing Then
                            .mCPVars.SetProperty("StandardRate", DbType.Decimal, COMUtility.DBNull2Nothing(engBrt.StandardRate))
                        End If
                        If COMUtility.DBNull2Nothing(engBrt.CreatedBy) IsNot Nothing Then
                            ' This constructor call receives the full CreatedOn value cast to
                            ' Date.
                            .CreatedBy = New Albezo.CommonServices.DataTypes.Signature(engBrt.CreatedBy.Id.ToString, engBrt.CreatedBy.Name, engBrt.CreatedBy.AlternateName, CType(engBrt.CreatedOn, Date))
                        End If
                        ' This replaces the action date given to the constructor, which kept the
                        ' time of day, with the date part only.
                        .CreatedBy.ActionDate = COMUtility.DBNull2Nothing(engBrt.CreatedOn.Date)
                        If COMUtility.DBNull2Nothing(engBrt.UpdatedBy) IsNot Nothing Then
                            ' The updated signature receives the date part directly, and its
                            ' ActionDate is not reassigned afterwards.
                            .UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(engBrt.UpdatedBy.Id.ToString, engBrt.UpdatedBy.Name, engBrt.UpdatedBy.AlternateName, engBrt.UpdatedOn.Date)
                        End If
                        ' Engagement-level settings are copied onto every rate, both into public
                        ' properties and into the underscore fields, so each rate carries its own
                        ' copy of the engagement context.
                        ._FederalAudit = COMUtility.DBNull2Nothing(Me._oEngagement.FedAudit)
                        If COMUtility.DBNull2Nothing(_oEngagement.CostCenterId) IsNot Nothing Then
                            .CostCenter = New Albezo.CommonServices.DataTypes.Identity(_oEngagement.CostCenterId.ToString, _oEngagement.CostCenterId.Name)
                            ' _EngCostCenterId holds the cost center's Id text alongside the
                            ' CostCenter identity.
                            ._EngCostCenterId = _oEngagement.CostCenterId.Id.ToString
                        End If
                        If COMUtility.DBNull2Nothing(_oEngagement.DefaultBillingRole) IsNot Nothing Then
                            .DefaultBillingRole = New Albezo.CommonServices.DataTypes.Identity(_oEngagement.DefaultBillingRole.ToString, _oEngagement.DefaultBillingRole.Name)
                        End If
                        ' The engagement's auto-update flags are copied onto each rate without a
                        ' presence test.
                        .EnableAutoUpdateCost = COMUtility.DBNull2Nothing(_oEngagement.EnableAutoUpdateCost)
                        .EnableAutoUpdateRate = COMUtility.DBNull2Nothing(_oEngagement.EnableAutoUpdateRate)
                        If COMUtility.DBNull2Nothing(_oEngagement.ExpenseMinimum) IsNot Nothing Then
                            .ExpenseMinimum = CType(COMUtility.DBNull2Nothing(_oEngagement.ExpenseMinimum), Decimal)
                        End If
                        ' The public and underscore overtime fields are set from the same source
                        ' and must be changed together.
                        .Overtime = COMUtility.DBNull2Nothing(_oEngagement.Overtime)
                        ._Overtime = COMUtility.DBNull2Nothing(_oEngagement.Overtime)
                        If COMUtility.DBNull2Nothing(_oEngagement.OvertimePercentage) IsNot Nothing Then
                            .OvertimePercentage = CType(COMUtility.DBNull2Nothing(_oEngagement.OvertimePercentage), Decimal)
                            ' Both overtime percentage fields receive the same value, and only
                            ' when it is present.
                            ._OvertimePercentage = CType(COMUtility.DBNull2Nothing(_oEngagement.OvertimePercentage), Decimal)
                        End If

                        ' _EngCustomerId is the customer's id text passed through FormatGuid with
                        ' False. It is set without a presence test.
                        ._EngCustomerId = COMUtility.FormatGuid(_oEngagement.CustomerId.Id.ToString, False)
                        If COMUtility.DBNull2Nothing(_oEngagement.BillingCurrency) IsNot Nothing Then
                            ' The billing currency and billing type id texts go into the
                            ' underscore fields only when present on the engagement.
                            ._EngBillingCurrency = _oEngagement.BillingCurrency.Id.ToString
                        End If

                        If COMUtility.DBNull2Nothing(_oEngagement.BillingType) IsNot Nothing Then
                            ._EngBillingType = _oEngagement.BillingType.Id.ToString
                        End If

                    End With
                    If EngBilRate IsNot Nothing Then
                        ' The rate is added before its history is read, so EngBillingRates already
                        ' holds it when the history loop runs.
                        Me.EngBillingRates.Add(EngBilRate)
                    End If

                    ' History is looked up on the rate list by the current rate's id. New Guid
                    ' throws FormatException if sRateId is not a GUID string, and the outer Catch
                    ' then records the failure.
                    Dim EngBilRateHistoryList As BillingRateHistoryEntityList = EngBilRates.FindBillingRateHistoryList(New System.Guid(sRateId))
                    ' Each history entity becomes one ApiEngBillingRateHistory in the flat
                    ' EngBillingRatesHistory list. The only link back to its rate is the
                    ' BillingRateId value.
                    If EngBilRateHistoryList.Count > 0 Then
                        For Each engBrtH As BillingRateHistoryEntity In EngBilRateHistoryList
                            Dim EngBilRateHistory As ApiEngBillingRateHistory
                            EngBilRateHistory = New ApiEngBillingRateHistory
                            With EngBilRateHistory
                                ' History rows take their customer, engagement, resource and
                                ' billing role from this object and from the parent rate, not from
                                ' the history entity. Customer, EngagementId, Name and
                                ' AlternateName must be filled before this loop runs.
                                ._CustomerId = ValidatedId(Customer.Id.ToString)
                                .mCPVars.SetProperty("Engagement", New Albezo.CommonServices.DataTypes.Identity(EngagementId, Name, AlternateName))
                                ' The parent rate id is written onto the history entity before it
                                ' is read back. Every history row therefore reports the rate it
                                ' was found under.
                                engBrtH.BillingRateId = New System.Guid(sRateId)
                                ' The value is read back after the assignment above, so
                                ' BillingRateId is sRateId passed through ValidatedId.
                                .BillingRateId = ValidatedId(engBrtH.BillingRateId.ToString)
                                ' The effective dates id goes through ValidatedId like the other
                                ' child ids.
                                .BillingRatesEffectiveDatesID = ValidatedId(engBrtH.BillingRatesEffectiveDatesID.ToString)
                                ' The history entry's own BillingOfficeId is stored under the same
                                ' BillingOfficeRateId key that the parent rate uses.
                                .mCPVars.SetProperty("BillingOfficeRateId", DbType.String, ValidatedId(engBrtH.BillingOfficeId.ToString))
                                ' The history entry's negotiated rate is exposed as BillingRate.
                                .mCPVars.SetProperty("BillingRate", DbType.Decimal, COMUtility.DBNull2Nothing(engBrtH.NegotiatedRate))
                                ' BillingCurrency and CostCurrency are the id texts of the history
                                ' entity's currency references.
                                .BillingCurrency = COMUtility.DBNull2Nothing(engBrtH.BillingCurrency.Id.ToString)

                                ' CType of Nothing to Decimal gives 0, so a missing history cost
                                ' rate or overtime cost rate reads as 0. The discount below is
                                ' different: it is assigned only when present.
                                .CostRate = CType(COMUtility.DBNull2Nothing(engBrtH.CostRate), Decimal)
                                .CostCurrency = COMUtility.DBNull2Nothing(engBrtH.CostCurrency.Id.ToString)
                                .OTCostRate = CType(COMUtility.DBNull2Nothing(engBrtH.OTCostRate), Decimal)

                                If COMUtility.DBNull2Nothing(engBrtH.Discount) IsNot Nothing Then
                                    .DiscountPercentage = CType(COMUtility.DBNull2Nothing(engBrtH.Discount), Decimal)
                                End If

                                ' EffectiveDate keeps only the date part.
                                .EffectiveDate = COMUtility.DBNull2Nothing(engBrtH.EffectiveDate.Date)
                                ' HistoryComments is stored under CommentHistory with
                                ' DbType.Object.
                                .mCPVars.SetProperty("CommentHistory", DbType.Object, COMUtility.DBNull2Nothing(engBrtH.HistoryComments))
                                ' The resource identity comes from the locals captured on the
                                ' parent rate, not from the history entity.
                                .mCPVars.SetProperty("Resource", New Albezo.CommonServices.DataTypes.Identity(COMUtility.DBNull2Nothing(sResourceId), sResourceName, sResourceAltName))
                                ' Active and RequestOnly come from the history entity itself.
                                .Active = COMUtility.DBNull2Nothing(engBrtH.Active)
                                .RequestOnly = COMUtility.DBNull2Nothing(engBrtH.RequestOnly)
                                ' BillingRoleId comes from the parent rate through ValidatedId and
                                ' is empty text before that call when the rate had no role.
                                .mCPVars.SetProperty("BillingRoleId", DbType.String, ValidatedId(sBillingRoleId))
                                If COMUtility.DBNull2Nothing(engBrtH.CreatedBy) IsNot Nothing Then
                                    ' The history rows use the same two-step signature pattern as
                                    ' the request rules, setting ActionDate again after
                                    ' construction.
                                    .CreatedBy = New Albezo.CommonServices.DataTypes.Signature(engBrtH.CreatedBy.Id.ToString, engBrtH.CreatedBy.Name, engBrtH.CreatedBy.AlternateName, engBrtH.CreatedOn.Date)
                                End If
                                .CreatedBy.ActionDate = COMUtility.DBNull2Nothing(engBrtH.CreatedOn.Date)
                                If COMUtility.DBNull2Nothing(engBrtH.UpdatedBy) IsNot Nothing Then
                                    .UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(engBrtH.UpdatedBy.Id.ToString, engBrtH.UpdatedBy.Name, engBrtH.UpdatedBy.AlternateName, engBrtH.UpdatedOn.Date)
                                End If
                                .UpdatedBy.ActionDate = COMUtility.DBNull2Nothing(engBrtH.UpdatedOn.Date)

                            End With
                            If EngBilRateHistory IsNot Nothing Then
                                Me.EngBillingRatesHistory.Add(EngBilRateHistory)
                            End If

                        Next
                    End If

                Next

            End If

            'Products
            Dim strEngProductId As String = String.Empty
            ' Products are read through ProductEntityList.GetProducts, keyed by the GUID parsed
            ' from the entity-derived EngagementId.
            Dim EngProducts As ProductEntityList = ProductEntityList.GetProducts(New System.Guid(Me.EngagementId))

            If EngProducts.Count > 0 Then
                For Each engPrd As ProductEntity In EngProducts
                    Dim EngProduct As New ApiEngProduct
                    With EngProduct

                        ' EngProductId goes through ValidatedId.
                        .EngProductId = ValidatedId(engPrd.EngagementProductId.ToString)
                        ' The product id is kept in a local so its split bill overrides can be
                        ' looked up after this With block.
                        strEngProductId = .EngProductId
                        .Engagement = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.EngagementId.ToString, Me._oEngagement.Name, Me._oEngagement.AlternateName)
                        ' The product's Comments fill Description.
                        .Description = COMUtility.DBNull2Nothing(engPrd.Comments)
                        .FixedCost = COMUtility.DBNull2Nothing(engPrd.FixedCost)
                        ' The entity's EngagementFixed flag fills FixedCostOverride.
                        .FixedCostOverride = COMUtility.DBNull2Nothing(engPrd.EngagementFixed)
                        .Billed = COMUtility.DBNull2Nothing(engPrd.Billed)

                        If COMUtility.DBNull2Nothing(engPrd.ProductId) IsNot Nothing Then
                            .Product = New Albezo.CommonServices.DataTypes.Identity(engPrd.ProductId.ToString, engPrd.ProductId.Name)
                        End If

                        ' ProductDate takes the date part directly, without DBNull2Nothing.
                        .ProductDate = engPrd.ProductDate.Date

                        If COMUtility.DBNull2Nothing(engPrd.NegotiatedPrice) IsNot Nothing Then
                            .NegotiatedPrice = CType(engPrd.NegotiatedPrice, Decimal)
                        End If
                        If COMUtility.DBNull2Nothing(engPrd.StandardPrice) IsNot Nothing Then
                            ' The entity's StandardPrice fills StandardCost.
                            .StandardCost = CType(engPrd.StandardPrice, Decimal)
                        End If
                        If COMUtility.DBNull2Nothing(engPrd.Quantity) IsNot Nothing Then
                            ' Quantity is a Decimal, so 1.5 units stay 1.5.
                            .Quantity = CType(engPrd.Quantity, Decimal)
                        End If

                        If COMUtility.DBNull2Nothing(engPrd.ProductNegotiatedCost) IsNot Nothing Then
                            ' ProductNegotiatedCost is copied without conversion once present.
                            .ProductNegotiatedCost = engPrd.ProductNegotiatedCost
                        End If

                        ' This replaces the Product set above with one that also carries the
                        ' alternate name.
                        If COMUtility.DBNull2Nothing(engPrd.ProductId) IsNot Nothing Then
                            .Product = New Albezo.CommonServices.DataTypes.Identity(engPrd.ProductId.ToString, engPrd.ProductId.Name, engPrd.ProductId.AlternateName)
                        End If

                        If COMUtility.DBNull2Nothing(engPrd.ProjectId) IsNot Nothing Then
                            ' Project and Resource are three-part identities set only when
                            ' present.
                            .Project = New Albezo.CommonServices.DataTypes.Identity(engPrd.ProjectId.ToString, engPrd.ProjectId.Name, engPrd.ProjectId.AlternateName)
                        End If

                        If COMUtility.DBNull2Nothing(engPrd.ResourceId) IsNot Nothing Then
                            .Resource = New Albezo.CommonServices.DataTypes.Identity(engPrd.ResourceId.ToString, engPrd.ResourceId.Name, engPrd.ResourceId.AlternateName)
                        End If
                        If COMUtility.DBNull2Nothing(engPrd.ShipToWorkLocationGroupId) IsNot Nothing Then
                            ' The ship-to group and location fill WorkLocationGroup and
                            ' WorkLocation.
                            .WorkLocationGroup = New Albezo.CommonServices.DataTypes.Identity(engPrd.ShipToWorkLocationGroupId.ToString, engPrd.ShipToWorkLocationGroupId.Name)
                        End If
                        If COMUtility.DBNull2Nothing(engPrd.ShipToWorkLocationId) IsNot Nothing Then
                            .WorkLocation = New Albezo.CommonServices.DataTypes.Identity(engPrd.ShipToWorkLocationId.ToString, engPrd.ShipToWorkLocationId.Name)
                        End If

                        If COMUtility.DBNull2Nothing(engPrd.CrGL) IsNot Nothing Then
                            ' CRGL is the credit GL id text through ValidatedId, with its Name as
                            ' the description. DRGL below follows the same rule.
                            .CRGL = ValidatedId(engPrd.CrGL.Id.ToString)
                            .CRGLDescription = COMUtility.DBNull2Nothing(engPrd.CrGL.Name)
                        End If

                        If COMUtility.DBNull2Nothing(engPrd.DrGL) IsNot Nothing Then
                            .DRGL = ValidatedId(engPrd.DrGL.Id.ToString)
                            .DRGLDescription = COMUtility.DBNull2Nothing(engPrd.DrGL.Name)
                        End If

                        If COMUtility.DBNull2Nothing(engPrd.Ppc) IsNot Nothing Then
                            ' Ppc fills PPC, and RevAdj below is cast the same way.
                            .PPC = CType(engPrd.Ppc, Decimal)
                        End If

                        If COMUtility.DBNull2Nothing(engPrd.RevAdj) IsNot Nothing Then
                            .RevAdj = CType(engPrd.RevAdj, Decimal)
                        End If
                        If COMUtility.DBNull2Nothing(engPrd.RevenueMethod) IsNot Nothing Then
                            ' RevMethod is the integer form of the revenue method's Id, and
                            ' RevMethDescription is its Name.
                            .RevMethod = CInt(COMUtility.DBNull2Nothing(engPrd.RevenueMethod.Id))
                            .RevMethDescription = engPrd.RevenueMethod.Name
                        End If
                        ' _TmpRevRec is written only when RevRec is present, and the next step
                        ' sets _RevenueRecognized from it. When RevRec is absent, the flag keeps
                        ' its prior value.
                        If COMUtility.DBNull2Nothing(engPrd.RevRec) IsNot Nothing Then
                            ._TmpRevRec = engPrd.RevRec
                        End If
                        If Not (IsDBNull(._TmpRevRec)) Then
                            ._RevenueRecognized = True
                        End If
                        If COMUtility.DBNull2Nothing(engPrd.RevRec) IsNot Nothing Then
                            ' RevRec uses the same present-only test as _TmpRevRec above.
                            .RevRec = CType(engPrd.RevRec, Decimal)
                        End If

                        If COMUtility.DBNull2Nothing(engPrd.RevTent) IsNot Nothing Then
                            ' RevTent is cast to Decimal only when present.
                            .RevTent = CType(engPrd.RevTent, Decimal)
                        End If

                        ' RRUpdate is copied without a presence test.
                        .RRUpdate = COMUtility.DBNull2Nothing(engPrd.RRUpdate)

                        If COMUtility.DBNull2Nothing(engPrd.CreatedBy) IsNot Nothing Then
                            ' Product signatures come from the product entity's own created and
                            ' updated values.
                            .CreatedBy = New Albezo.CommonServices.DataTypes.Signature(engPrd.CreatedBy.ToString, engPrd.CreatedBy.Name, engPrd.CreatedBy.AlternateName, COMUtility.DBNull2Nothing(engPrd.CreatedOn.Date))
                        End If

                        If COMUtility.DBNull2Nothing(engPrd.UpdatedBy) IsNot Nothing Then
                            .UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(engPrd.UpdatedBy.ToString, engPrd.UpdatedBy.Name, engPrd.UpdatedBy.AlternateName, COMUtility.DBNull2Nothing(engPrd.UpdatedOn.Date))
                        End If

                        ' AllowTaskLink and IsLinkedToTask are copied without presence tests.
                        .AllowTaskLink = COMUtility.DBNull2Nothing(engPrd.AllowTaskLink)
                        .IsLinkedToTask = COMUtility.DBNull2Nothing(engPrd.IsLinkedToTask)

                        If COMUtility.DBNull2Nothing(engPrd.BillableStatus) IsNot Nothing Then
                            ' BillableStatus uses the reference's Id.ToString as its id.
                            .BillableStatus = New Albezo.CommonServices.DataTypes.Identity(engPrd.BillableStatus.Id.ToString, engPrd.BillableStatus.Name)
                        End If
                        If COMUtility.DBNull2Nothing(engPrd.InvoiceGLAId) IsNot Nothing Then
                            ' InvoiceGLAId uses Id.ToString, like the engagement-level GL
                            ' identities.
                            .InvoiceGLAId = New Albezo.CommonServices.DataTypes.Identity(engPrd.InvoiceGLAId.Id.ToString, engPrd.InvoiceGLAId.Name)
                        End If
                        .DoNotInvoice = COMUtility.DBNull2Nothing(engPrd.DoNotInvoice)

                        .AllowTaskLink = COMUtility.DBNull2Nothing(engPrd.AllowTaskLink)
                    End With
                    If EngProduct IsNot Nothing Then
                        ' The product is added before its overrides are read.
                        Me.EngProducts.Add(EngProduct)
                    End If

                    'Product Split Bill Overrides
                    Dim engPrdSBOverrideList As ProductSplitBillOverrideEntityList = EngProducts.FindProductSplitBillOverrideList(New System.Guid(strEngProductId))

                    ' Overrides are found on the product list by the id captured in
                    ' strEngProductId. New Guid throws FormatException if that id is not a GUID
                    ' string, and the outer Catch records it.
                    If engPrdSBOverrideList.Count > 0 Then
                        For Each engPrdSBO As ProductSplitBillOverrideEntity In engPrdSBOverrideList
                            Dim EngProductSplitBillOverride As ApiEngProductSplitBillOverride
                            EngProductSplitBillOverride = New ApiEngProductSplitBillOverride
                            With EngProductSplitBillOverride
                                ' Each override names this engagement as MainEngagement.
                                .MainEngagement = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.EngagementId.ToString, Me._oEngagement.Name, Me._oEngagement.AlternateName)
                                .SplitEngagementId = ValidatedId(engPrdSBO.SplitEngagementId.ToString)
                                ' Customer and main contact use Id.ToString of the override's
                                ' references, with no presence test.
                                .Customer = New Albezo.CommonServices.DataTypes.Identity(engPrdSBO.CustomerId.Id.ToString, engPrdSBO.CustomerId.Name, engPrdSBO.CustomerId.AlternateName)
                                .MainContact = New Albezo.CommonServices.DataTypes.Identity(engPrdSBO.MainContactId.Id.ToString, engPrdSBO.MainContactId.Name)
                                ' EngagementProduct is built from the override's
                                ' EngagementProductID and EngagementProductName.
                                .EngagementProduct = New Albezo.CommonServices.DataTypes.Identity(engPrdSBO.EngagementProductID.ToString, engPrdSBO.EngagementProductName)
                                ' Percentage, SplitByAmount and Amount are copied as read; this
                                ' method does not reconcile them.
                                .Percentage = engPrdSBO.Percentage
                                .SplitByAmount = engPrdSBO.SplitByAmount
                                .Amount = engPrdSBO.Amount

                                If COMUtility.DBNull2Nothing(engPrdSBO.CreatedBy) IsNot Nothing Then
                                    .CreatedBy = New Albezo.CommonServices.DataTypes.Signature(engPrdSBO.CreatedBy.ToString, engPrdSBO.CreatedBy.Name, engPrdSBO.CreatedBy.AlternateName, COMUtility.DBNull2Nothing(engPrdSBO.CreatedOn.Date))
                                End If

                                If COMUtility.DBNull2Nothing(engPrdSBO.UpdatedBy) IsNot Nothing Then
                                    .UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(engPrdSBO.UpdatedBy.ToString, engPrdSBO.UpdatedBy.Name, engPrdSBO.UpdatedBy.AlternateName, COMUtility.DBNull2Nothing(engPrdSBO.UpdatedOn.Date))
                                End If

                                ' Every loaded override starts as not deleted.
                                .Deleted = False
                            End With
                            If EngProductSplitBillOverride IsNot Nothing Then
                                Me.EngProductSplitBillOverrides.Add(EngProductSplitBillOverride)
                            End If

                        Next
                    End If

                Next

            End If

            'Fixed Fee
            Dim strEngFixedFeeId As String = String.Empty
            ' Fixed fees are read through FixedFeeEntityList.GetFixedFees, keyed by the same
            ' engagement GUID.
            Dim EngFixedFees As FixedFeeEntityList = FixedFeeEntityList.GetFixedFees(New System.Guid(Me.EngagementId))

            If EngFixedFees.Count > 0 Then
                For Each efe As FixedFeeEntity In EngFixedFees
                    Dim EngFixedFee As New ApiEngFixedFee

                    With EngFixedFee

                        ' FixedFeeId goes through ValidatedId.
                        .FixedFeeId = ValidatedId(efe.FixedFeeID.ToString)
                        ' The fixed fee id is kept for the split bill override and schedule
                        ' lookups below, which run after this With block.
                        strEngFixedFeeId = .FixedFeeId
                        ' The customer and engagement for each fixed fee come from this
                        ' engagement, not from the fee entity.
                        .Customer = New Albezo.CommonServices.DataTypes.Identity(_oEngagement.CustomerId.ToString, _oEngagement.CustomerId.Name, _oEngagement.CustomerId.AlternateName)
                        .Engagement = New Albezo.CommonServices.DataTypes.Identity(_oEngagement.EngagementId.ToString, _oEngagement.Name, _oEngagement.AlternateName)
                        .Billed = COMUtility.DBNull2Nothing(efe.Billed)
                        ' A missing billing amount converts to 0.
                        .BillingAmount = CType(COMUtility.DBNull2Nothing(efe.BillingAmount), Decimal)
                        ' BillingDate keeps only the date part.
                        .BillingDate = COMUtility.DBNull2Nothing(efe.BillingDate.Date)
                        .Deliverable = COMUtility.DBNull2Nothing(efe.Deliverable)
                        ' ParentFixedFeeId uses ValidatedId with True as a second argument, as do
                        ' the fee's GL ids below; the product GL ids use one argument.
                        .ParentFixedFeeId = ValidatedId(efe.ParentFixedFeeId.Id.ToString, True)
                        .Prepaid = COMUtility.DBNull2Nothing(efe.Prepaid)
                        .UserDefinedFixedFeeId = COMUtility.DBNull2Nothing(efe.UserDefinedFixedFeeID)

                        If COMUtility.DBNull2Nothing(efe.WorkLocationGroupId) IsNot Nothing Then
                            ' The work location group, location, code category and code are each
                            ' set only when present.
                            .WorkLocationGroup = New Albezo.CommonServices.DataTypes.Identity(efe.WorkLocationGroupId.ToString, efe.WorkLocationGroupId.Name)
                        End If

                        If COMUtility.DBNull2Nothing(efe.WorkLocationId) IsNot Nothing Then
                            .WorkLocation = New Albezo.CommonServices.DataTypes.Identity(efe.WorkLocationId.ToString(), efe.WorkLocationId.Name)
                        End If

                        If COMUtility.DBNull2Nothing(efe.WorkCodeCategoryID) IsNot Nothing Then
                            .WorkCodeCategory = New Albezo.CommonServices.DataTypes.Identity(efe.WorkCodeCategoryID.ToString, efe.WorkCodeCategoryID.Name)
                        End If

                        If COMUtility.DBNull2Nothing(efe.WorkCodeID) IsNot Nothing Then
                            .WorkCode = New Albezo.CommonServices.DataTypes.Identity(efe.WorkCodeID.ToString, efe.WorkCodeID.Name)
                        End If
                        If COMUtility.DBNull2Nothing(efe.CrGL) IsNot Nothing Then
                            ' CRGL and DRGL use ValidatedId with True, with each description taken
                            ' from the reference's Name.
                            .CRGL = ValidatedId(efe.CrGL.Id.ToString, True)
                            .CRGLDescription = COMUtility.DBNull2Nothing(efe.CrGL.Name)
                        End If

                        If COMUtility.DBNull2Nothing(efe.DrGL) IsNot Nothing Then
                            .DRGL = ValidatedId(efe.DrGL.Id.ToString, True)
                            .DRGLDescription = COMUtility.DBNull2Nothing(efe.DrGL.Name)
                        End If

                        If COMUtility.DBNull2Nothing(efe.Ppc) IsNot Nothing Then
                            .PPC = CType(efe.Ppc, Decimal)
                        End If

                        If COMUtility.DBNull2Nothing(efe.RevAdj) IsNot Nothing Then
                            .RevAdj = CType(efe.RevAdj, Decimal)
                        End If

                        If COMUtility.DBNull2Nothing(efe.RevenueMethod) IsNot Nothing Then
                            ' RevMethod is the integer of the revenue method's Id, and its Name
                            ' goes through DBNull2Nothing.
                            .RevMethod = CInt(COMUtility.DBNull2Nothing(efe.RevenueMethod.Id))
                            .RevMethDescription = COMUtility.DBNull2Nothing(efe.RevenueMethod.Name)
                        End If

                        ' For fixed fees, the revenue recognized flag is set together with RevRec
                        ' and only when RevRec is present.
                        If COMUtility.DBNull2Nothing(efe.RevRec) IsNot Nothing Then
                            .RevRec = CType(COMUtility.DBNull2Nothing(efe.RevRec), Decimal)
                            ._RevenueRecognized = True
                        End If


                        If COMUtility.DBNull2Nothing(efe.RevTent) IsNot Nothing Then
                            .RevTent = CType(efe.RevTent, Decimal)
                        End If

                        ' RRUpdate is copied without a presence test.
                        .RRUpdate = COMUtility.DBNull2Nothing(efe.RRUpdate)

                        If COMUtility.DBNull2Nothing(efe.CreatedBy) IsNot Nothing Then
                            .CreatedBy = New Albezo.CommonServices.DataTypes.Signature(efe.CreatedBy.ToString, efe.CreatedBy.Name, efe.CreatedBy.AlternateName, COMUtility.DBNull2Nothing(efe.CreatedOn.Date))
                        End If

                        If COMUtility.DBNull2Nothing(efe.UpdatedBy) IsNot Nothing Then
                            .UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(efe.UpdatedBy.ToString, efe.UpdatedBy.Name, efe.UpdatedBy.AlternateName, COMUtility.DBNull2Nothing(efe.UpdatedOn.Date))
                        End If

                        ' InvoiceWhenTaskCompleted is copied without a presence test.
                        .InvoiceWhenTaskCompleted = COMUtility.DBNull2Nothing(efe.InvoiceWhenTaskCompleted)
                        If COMUtility.DBNull2Nothing(efe.InvoiceGLAId) IsNot Nothing Then
                            .InvoiceGLAId = New Albezo.CommonServices.DataTypes.Identity(efe.InvoiceGLAId.Id.ToString, efe.InvoiceGLAId.Name)
                        End If
                        .DoNotInvoice = COMUtility.DBNull2Nothing(efe.DoNotInvoice)

                        .AllowTaskLink = COMUtility.DBNull2Nothing(efe.AllowTaskLink)

                    End With
                    If EngFixedFee IsNot Nothing Then
                        ' The fee is added before its overrides and schedule items are read.
                        Me.EngFixedFees.Add(EngFixedFee)
                    End If

                    'Fixed Fee Split Bill Overrides
                    Dim engFFISBOverrideList As FixedFeeSplitBillOverrideEntityList = EngFixedFees.FindFixedFeeSplitBillOverrideList(New System.Guid(strEngFixedFeeId))

                    ' Fixed fee overrides are found by strEngFixedFeeId on the fixed fee list.
                    If engFFISBOverrideList.Count > 0 Then
                        For Each engFFSBO As FixedFeeSplitBillOverrideEntity In engFFISBOverrideList
                            Dim EngFixedFeeSplitBillOverride As ApiEngFixedFeeSplitBillOverride
                            EngFixedFeeSplitBillOverride = New ApiEngFixedFeeSplitBillOverride
                            With EngFixedFeeSplitBillOverride
                                .MainEngagement = New Albezo.CommonServices.DataTypes.Identity(_oEngagement.EngagementId.ToString, _oEngagement.Name, _oEngagement.AlternateName)
                                .SplitEngagementId = ValidatedId(engFFSBO.SplitEngagementId.ToString)
                                .Customer = New Albezo.CommonServices.DataTypes.Identity(engFFSBO.CustomerId.Id.ToString, engFFSBO.CustomerId.Name, engFFSBO.CustomerId.AlternateName)
                                .MainContact = New Albezo.CommonServices.DataTypes.Identity(engFFSBO.MainContactId.Id.ToString, engFFSBO.MainContactId.Name)
                                ' EngagementFixedFee is built from the override's
                                ' EngagementFixedFeeId and EngagementFixedFeeName.
                                .EngagementFixedFee = New Albezo.CommonServices.DataTypes.Identity(engFFSBO.EngagementFixedFeeId.ToString, engFFSBO.EngagementFixedFeeName)
                                .Percentage = engFFSBO.Percentage
                                .SplitByAmount = engFFSBO.SplitByAmount
                                .Amount = engFFSBO.Amount

                                If COMUtility.DBNull2Nothing(engFFSBO.CreatedBy) IsNot Nothing Then
                                    .CreatedBy = New Albezo.CommonServices.DataTypes.Signature(engFFSBO.CreatedBy.ToString, engFFSBO.CreatedBy.Name, engFFSBO.CreatedBy.AlternateName, COMUtility.DBNull2Nothing(engFFSBO.CreatedOn.Date))
                                End If

                                If COMUtility.DBNull2Nothing(engFFSBO.UpdatedBy) IsNot Nothing Then
                                    .UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(engFFSBO.UpdatedBy.ToString, engFFSBO.UpdatedBy.Name, engFFSBO.UpdatedBy.AlternateName, COMUtility.DBNull2Nothing(engFFSBO.UpdatedOn.Date))
                                End If
                                ' UpdatedBy's ActionDate is set again through DBNull2Nothing from
                                ' UpdatedOn, while CreatedBy's is not.
                                .UpdatedBy.ActionDate = COMUtility.DBNull2Nothing(engFFSBO.UpdatedOn.Date)

                                ' Every loaded fixed fee override starts as not deleted.
                                .Deleted = False
                            End With

                            If EngFixedFeeSplitBillOverride IsNot Nothing Then
                                Me.EngFFSplitBillOverrides.Add(EngFixedFeeSplitBillOverride)
                            End If
                        Next
                    End If

                    'Fixed Fee Item Blocks of a Parent
                    Dim strEngFixedFeeItemId As String = String.Empty
                    ' Both ids are declared per fee and filled per schedule item below.
                    Dim strEngParentFFIId As String = String.Empty
                    ' These are the schedule items belonging to the current fixed fee.
                    Dim engFFIList As FixedFeeScheduleEntityList = EngFixedFees.FindFixedFeeScheduleList(New System.Guid(strEngFixedFeeId))

                    ' Each schedule item becomes an ApiEngFixedFeeItem in the flat
                    ' EngFixedFeeItems list. Its link to the fee is ParentFixedFeeId.
                    If engFFIList.Count > 0 Then
                        For Each engFFI As FixedFeeScheduleEntity In engFFIList
                            Dim EngFixedFeeItem As New ApiEngFixedFeeItem
                            Dim engFFIBOverrideList As FixedFeeSplitBillOverrideEntityList = Nothing
                            Dim engFFILlist As FixedFeeScheduleEntityList = Nothing

                            With EngFixedFeeItem
                                .Engagement = New Albezo.CommonServices.DataTypes.Identity(Me._oEngagement.EngagementId.ToString, Me._oEngagement.Name, Me._oEngagement.AlternateName)
                                ' The item's own FixedFeeId is captured for the override lookup
                                ' below.
                                .FixedFeeId = ValidatedId(engFFI.FixedFeeID.ToString)
                                strEngFixedFeeItemId = .FixedFeeId
                                .ParentFixedFeeId = ValidatedId(engFFI.ParentFixedFeeId.Id.ToString)
                                ' The parent id is captured here for the override lookup after
                                ' this block.
                                strEngParentFFIId = .ParentFixedFeeId
                                .Billed = COMUtility.DBNull2Nothing(engFFI.Billed)
                                ' A missing item billing amount converts to 0, as it does for the
                                ' parent fixed fee.
                                .BillingAmount = CType(COMUtility.DBNull2Nothing(engFFI.BillingAmount), Decimal)
                                ' BillingDate keeps only the date part.
                                .BillingDate = COMUtility.DBNull2Nothing(engFFI.BillingDate.Date)
                                .Deliverable = COMUtility.DBNull2Nothing(engFFI.Deliverable)
                                .Prepaid = COMUtility.DBNull2Nothing(engFFI.Prepaid)
                                ' RevRec is set only when present. Unlike the parent fee, no
                                ' _RevenueRecognized flag is set here.
                                If COMUtility.DBNull2Nothing(engFFI.RevRec) IsNot Nothing Then
                                    .RevRec = CType(COMUtility.DBNull2Nothing(engFFI.RevRec), Decimal)
                                End If
                                ' UserDefinedFixedFeeId is copied without a presence test.
                                .UserDefinedFixedFeeId = COMUtility.DBNull2Nothing(engFFI.UserDefinedFixedFeeID)
                                If COMUtility.DBNull2Nothing(engFFI.WorkLocationGroupId) IsNot Nothing Then
                                    .WorkLocationGroup = New Albezo.CommonServices.DataTypes.Identity(engFFI.WorkLocationGroupId.ToString, engFFI.WorkLocationGroupId.Name)
                                End If
                                If COMUtility.DBNull2Nothing(engFFI.WorkLocationId) IsNot Nothing Then
                                    .WorkLocation = New Albezo.CommonServices.DataTypes.Identity(engFFI.WorkLocationId.ToString, engFFI.WorkLocationId.Name)
                                End If
                                If COMUtility.DBNull2Nothing(engFFI.WorkCodeCategoryID) IsNot Nothing Then
                                    .WorkCodeCategory = New Albezo.CommonServices.DataTypes.Identity(engFFI.WorkCodeCategoryID.ToString, engFFI.WorkCodeCategoryID.Name)
                                End If
                                If COMUtility.DBNull2Nothing(engFFI.WorkCodeID) IsNot Nothing Then
                                    .WorkCode = New Albezo.CommonServices.DataTypes.Identity(engFFI.WorkCodeID.ToString, engFFI.WorkCodeID.Name)
                                End If
                                ' The item is marked not deleted before its signatures are set.
                                .Deleted = False
                                If COMUtility.DBNull2Nothing(engFFI.CreatedBy) IsNot Nothing Then
                                    .CreatedBy = New Albezo.CommonServices.DataTypes.Signature(engFFI.CreatedBy.ToString, engFFI.CreatedBy.Name, engFFI.CreatedBy.AlternateName, COMUtility.DBNull2Nothing(engFFI.CreatedOn.Date))
                                End If
                                If COMUtility.DBNull2Nothing(engFFI.UpdatedBy) IsNot Nothing Then
                                    .UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(engFFI.UpdatedBy.ToString, engFFI.UpdatedBy.Name, engFFI.UpdatedBy.AlternateName, COMUtility.DBNull2Nothing(engFFI.UpdatedOn.Date))
                                End If

                                ' InvoiceWhenTaskCompleted, DoNotInvoice and AllowTaskLink are
                                ' copied without presence tests.
                                .InvoiceWhenTaskCompleted = COMUtility.DBNull2Nothing(engFFI.InvoiceWhenTaskCompleted)
                                If COMUtility.DBNull2Nothing(engFFI.InvoiceGLAId) IsNot Nothing Then
                                    .InvoiceGLAId = New Albezo.CommonServices.DataTypes.Identity(engFFI.InvoiceGLAId.Id.ToString, engFFI.InvoiceGLAId.Name)
                                End If
                                .DoNotInvoice = COMUtility.DBNull2Nothing(engFFI.DoNotInvoice)

                                .AllowTaskLink = COMUtility.DBNull2Nothing(engFFI.AllowTaskLink)

                            End With
                            If EngFixedFeeItem IsNot Nothing Then
                                Me.EngFixedFeeItems.Add(EngFixedFeeItem)
                            End If

                            'Split Bill Overrides for Fixed Fee Item
                            engFFIBOverrideList = Nothing
                            engFFILlist = Nothing
                            If Not EngFixedFees Is Nothing Then
                                ' Split bill overrides for a schedule item are found in two steps.
                                ' First the schedule list of the item's parent fixed fee is
                                ' fetched, then the overrides in that list for this item's own id.
                                ' Both ids come from the With block above, so that block must run
                                ' before this lookup.
                                engFFILlist = EngFixedFees.FindFixedFeeScheduleList(New System.Guid(strEngParentFFIId))
                            End If
                            ' If either lookup returns Nothing, the override list stays Nothing
                            ' and the item is kept without overrides.
                            If Not engFFILlist Is Nothing Then
                                ' The override lookup is keyed by the item's own id within its
                                ' parent's schedule list.
                                engFFIBOverrideList = engFFILlist.FindScheduleSplitBillOverrideList(New System.Guid(strEngFixedFeeItemId))
                            End If

                            If Not engFFIBOverrideList Is Nothing Then
                                ' Count is tested only after the Nothing check above.
                                If engFFIBOverrideList.Count > 0 Then
                                    For Each engFFISBO As FixedFeeSplitBillOverrideEntity In engFFIBOverrideList
                                        Dim EngFFFItemSplitBillOverride As New ApiEngFixedFeeItemSplitBillOverride
                                        With EngFFFItemSplitBillOverride
                                            .MainEngagement = New Albezo.CommonServices.DataTypes.Identity(_oEngagement.EngagementId.ToString, _oEngagement.Name, _oEngagement.AlternateName)
                                            ' The item override's ids and amounts are copied in
                                            ' the same way as the fee-level overrides.
                                            .SplitEngagementId = ValidatedId(engFFISBO.SplitEngagementId.ToString)
                                            .Customer = New Albezo.CommonServices.DataTypes.Identity(engFFISBO.CustomerId.Id.ToString, engFFISBO.CustomerId.Name, engFFISBO.CustomerId.AlternateName)
                                            .MainContact = New Albezo.CommonServices.DataTypes.Identity(engFFISBO.MainContactId.Id.ToString, engFFISBO.MainContactId.Name)
                                            .EngagementFixedFee = New Albezo.CommonServices.DataTypes.Identity(engFFISBO.EngagementFixedFeeId.ToString, engFFISBO.EngagementFixedFeeName)
                                            .Percentage = engFFISBO.Percentage
                                            .SplitByAmount = engFFISBO.SplitByAmount
                                            .Amount = engFFISBO.Amount

                                            ' ParentFixedFee is built from the override's own
                                            ' ParentFixedFeeId id and name.
                                            .ParentFixedFee = New Albezo.CommonServices.DataTypes.Identity(engFFISBO.ParentFixedFeeId.Id.ToString, engFFISBO.ParentFixedFeeId.Name)

                                            If COMUtility.DBNull2Nothing(engFFISBO.CreatedBy) IsNot Nothing Then
                                                .CreatedBy = New Albezo.CommonServices.DataTypes.Signature(engFFISBO.CreatedBy.ToString, engFFISBO.CreatedBy.Name, engFFISBO.CreatedBy.AlternateName, COMUtility.DBNull2Nothing(engFFISBO.CreatedOn.Date))
                                            End If

                                            If COMUtility.DBNull2Nothing(engFFISBO.UpdatedBy) IsNot Nothing Then
                                                .UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(engFFISBO.UpdatedBy.ToString, engFFISBO.UpdatedBy.Name, engFFISBO.UpdatedBy.AlternateName, COMUtility.DBNull2Nothing(engFFISBO.UpdatedOn.Date))
                                            End If
                                            .Deleted = False
                                        End With
                                        If EngFFFItemSplitBillOverride IsNot Nothing Then
                                            ' Item overrides go to the flat
                                            ' EngFFISplitBillOverrides list, separate from the
                                            ' fee-level overrides.
                                            Me.EngFFISplitBillOverrides.Add(EngFFFItemSplitBillOverride)
                                        End If
                                    Next
                                End If

                            End If
                        Next

                    End If

                Next

            End If

            ' UDF XML is loaded last, after EngagementId holds the value read from the entity.
            Me._sxmlUDF = GetUDF(CPUDFReturnType.XMLReturn)

            ' This is reached only when no exception was thrown during the load.
            oEx.SetLogs(CPLogLevelType.Info, "Get Engagement successfully.")

        Catch ex As Exception
            ' Any exception raised while loading, including conversion and lookup failures in the
            ' child loops, is copied into the clone here.
            oEx.CopyError(ex, True)
        Finally
            ' This runs on success and failure alike, so the shared exception object always
            ' receives this call's errors and the logs are written once.
            mCPEx.CopyError(oEx)
            ' The logs are written after the errors are copied, so mCPEx already holds this call's
            ' errors when they are written.
            oEx.WriteLogs()
            ' The clone reference is released; only iRet is used after this point.
            oEx = Nothing
        End Try

        ' Returns 0 unless a check above assigned an error code. When several apply, the last one
        ' assigned is returned; for example, PARENT_NOT_FOUND replaces an earlier
        ' ID_NOT_INITIALIZED.
        Return iRet
    End Function

#End Region
End Class
