/*
 * Supplies the string keys grouped under Contract. Each read-only static property returns a
 * literal spelled exactly like the property, so callers name a key through a member the compiler
 * checks instead of retyping the text. There is no field, constructor or shared state, so the
 * getters can be read in any order, from any thread, with the same result. Because they are
 * properties rather than const fields, the values are read at run time instead of being copied
 * into calling code. They also cannot be used where C# requires a constant, such as case labels,
 * attribute arguments or default parameter values. Members are listed in alphabetical order that
 * ignores case.
 */
namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
    /// <summary>
    /// Declared static, so it cannot be instantiated or derived from; Contract.Name is read
    /// straight off the type and yields "Name".
    /// </summary>
    public static class Contract
    {
        /// <summary>
        /// Every property has this shape: the getter returns a literal equal to the member name,
        /// character for character. A rename through tooling changes only the identifier, so the
        /// literal has to be edited as well; otherwise a property renamed to NewContact would still
        /// return "AddContact".
        /// </summary>
        public static string AddContact { get { return "AddContact"; } }
        /// <summary>
        /// Names here form eleven stems, each with a Limit key, a Warn key and a Reject key. For
        /// example, TimeAmountLimit goes with WarnTimeAmount and RejectTimeAmount, and the Warn and
        /// Reject values drop the Limit suffix.
        /// </summary>
        public static string AddItemsAmountLimit { get { return "AddItemsAmountLimit"; } }
        public static string AllItemsAmountLimit { get { return "AllItemsAmountLimit"; } }
        public static string AllowPMOver { get { return "AllowPMOver"; } }
        public static string AllowPrjResourceRequest { get { return "AllowPrjResourceRequest"; } }
        public static string AllowReqCodeOver { get { return "AllowReqCodeOver"; } }
        public static string AllowReqLocOver { get { return "AllowReqLocOver"; } }
        public static string AllowTaskResourceRequest { get { return "AllowTaskResourceRequest"; } }
        /// <summary>
        /// The ordering ignores case and compares letter by letter, so AlternateName comes before
        /// AltExpApp. Both begin "Alt", the fourth letters e and E compare equal, and then r sorts
        /// before x.
        /// </summary>
        public static string AlternateName { get { return "AlternateName"; } }
        public static string AltExpApp { get { return "AltExpApp"; } }
        public static string AltTimeApp { get { return "AltTimeApp"; } }
        public static string AssociatedEng { get { return "AssociatedEng"; } }
        public static string AssociatedWG { get { return "AssociatedWG"; } }
        public static string AutoUpdateCost { get { return "AutoUpdateCost"; } }
        public static string AutoUpdateRate { get { return "AutoUpdateRate"; } }
        public static string AvailableToAll { get { return "AvailableToAll"; } }
        public static string BatchInvoicing { get { return "BatchInvoicing"; } }
        /// <summary>
        /// Billable is also declared in Expense with the same value, so the string "Billable" alone
        /// cannot tell which class supplied it; only the class qualifier does.
        /// </summary>
        public static string Billable { get { return "Billable"; } }
        public static string BillingAddress { get { return "BillingAddress"; } }
        public static string BillingOffice { get { return "BillingOffice"; } }
        public static string BillingType { get { return "BillingType"; } }
        public static string BRBillCurr { get { return "BRBillCurr"; } }
        /// <summary>
        /// BrBillingOffice is the only BR key with a lower-case r. Under an ordinal comparison,
        /// "BRBillingOffice" does not equal its value; only a case-insensitive comparison matches
        /// them. The case-insensitive sort is also why it sits between BRBillCurr and
        /// BRBillingRole, whereas an ordinal sort would move it after BRStdRate, since 'r' is above
        /// 'R'.
        /// </summary>
        public static string BrBillingOffice { get { return "BrBillingOffice"; } }
        public static string BRBillingRole { get { return "BRBillingRole"; } }
        public static string BRComments { get { return "BRComments"; } }
        public static string BRCostCurr { get { return "BRCostCurr"; } }
        public static string BRCostRate { get { return "BRCostRate"; } }
        public static string BRDiscount { get { return "BRDiscount"; } }
        public static string BREffDate { get { return "BREffDate"; } }
        public static string BRNegRate { get { return "BRNegRate"; } }
        public static string BROTCostRate { get { return "BROTCostRate"; } }
        public static string BRRequestOnly { get { return "BRRequestOnly"; } }
        public static string BRResource { get { return "BRResource"; } }
        public static string BRStdRate { get { return "BRStdRate"; } }
        /// <summary>
        /// Twenty-two keys start with Card. Eight of them also exist in Customer with identical
        /// values: CardConfigurableFields, CardGeneral, CardRecordHistory, CardRelatedInvoices,
        /// CardRelatedKnowledge, CardRelatedProjects, CardRelatedReports and CardTeamFolders.
        /// </summary>
        public static string CardBillingInfo { get { return "CardBillingInfo"; } }
        public static string CardBillingRolesAndRates { get { return "CardBillingRolesAndRates"; } }
        public static string CardConfigurableFields { get { return "CardConfigurableFields"; } }
        public static string CardContractLimits { get { return "CardContractLimits"; } }
        public static string CardFixedFees { get { return "CardFixedFees"; } }
        public static string CardGeneral { get { return "CardGeneral"; } }
        public static string CardProducts { get { return "CardProducts"; } }
        public static string CardProjectedResources { get { return "CardProjectedResources"; } }
        public static string CardRecordHistory { get { return "CardRecordHistory"; } }
        public static string CardRelatedBudgetRevisions { get { return "CardRelatedBudgetRevisions"; } }
        public static string CardRelatedInvoices { get { return "CardRelatedInvoices"; } }
        public static string CardRelatedKnowledge { get { return "CardRelatedKnowledge"; } }
        public static string CardRelatedProjects { get { return "CardRelatedProjects"; } }
        /// <summary>
        /// CardRelatedProjects is a prefix of this value, so StartsWith("CardRelatedProjects")
        /// matches both keys; only exact equality tells them apart.
        /// </summary>
        public static string CardRelatedProjectsUdf { get { return "CardRelatedProjectsUdf"; } }
        public static string CardRelatedReports { get { return "CardRelatedReports"; } }
        public static string CardRequestProcessingRules { get { return "CardRequestProcessingRules"; } }
        public static string CardRequestSLA { get { return "CardRequestSLA"; } }
        public static string CardRevenueRecognition { get { return "CardRevenueRecognition"; } }
        public static string CardSplitBilling { get { return "CardSplitBilling"; } }
        public static string CardTeamFolders { get { return "CardTeamFolders"; } }
        public static string CardTimeExpense { get { return "CardTimeExpense"; } }
        public static string CardWorkTaxationInfo { get { return "CardWorkTaxationInfo"; } }
        public static string ContractAmt { get { return "ContractAmt"; } }
        public static string ContractEndDate { get { return "ContractEndDate"; } }
        public static string ContractNum { get { return "ContractNum"; } }
        public static string ContractStartDate { get { return "ContractStartDate"; } }
        public static string ContractType { get { return "ContractType"; } }
        public static string CostCenter { get { return "CostCenter"; } }
        public static string Currency { get { return "Currency"; } }
        /// <summary>
        /// Inside this class, the simple name Customer resolves to this property rather than to the
        /// Customer class of the same namespace, because member lookup checks the enclosing type
        /// first. Code added here must qualify the class to reach it.
        /// </summary>
        public static string Customer { get { return "Customer"; } }
        /// <summary>
        /// The eight Def keys keep their prefix in the value: DefWorkCat returns "DefWorkCat",
        /// never "WorkCat". They therefore do not collide with Expense.WorkCat or the FFWork keys
        /// despite the shared suffixes.
        /// </summary>
        public static string DefBillGrp { get { return "DefBillGrp"; } }
        public static string DefBillLoc { get { return "DefBillLoc"; } }
        public static string DefBillRole { get { return "DefBillRole"; } }
        public static string DefInvoiceComments { get { return "DefInvoiceComments"; } }
        public static string DefWorkCat { get { return "DefWorkCat"; } }
        public static string DefWorkCode { get { return "DefWorkCode"; } }
        public static string DefWorkGrp { get { return "DefWorkGrp"; } }
        public static string DefWorkLoc { get { return "DefWorkLoc"; } }
        /// <summary>
        /// Description, Name and Status are also declared in Customer, and Description in Expense,
        /// all with the same text as here.
        /// </summary>
        public static string Description { get { return "Description"; } }
        public static string EnforceInvoiceMax { get { return "EnforceInvoiceMax"; } }
        /// <summary>
        /// ExpenseReport.EngagementId returns the same "EngagementId", while Expense uses
        /// "Engagement" without the Id suffix, so those two values are not interchangeable.
        /// </summary>
        public static string EngagementId { get { return "EngagementId"; } }
        public static string ExpApp { get { return "ExpApp"; } }
        public static string ExpBilling { get { return "ExpBilling"; } }
        public static string ExpBillingPer { get { return "ExpBillingPer"; } }
        public static string ExpenseAmountLimit { get { return "ExpenseAmountLimit"; } }
        public static string ExpenseQuantityLimit { get { return "ExpenseQuantityLimit"; } }
        public static string ExpGLA { get { return "ExpGLA"; } }
        public static string ExpMax { get { return "ExpMax"; } }
        public static string FedAudit { get { return "FedAudit"; } }
        /// <summary>
        /// Nineteen keys carry the FF prefix and nineteen the Prod prefix, with many shared
        /// suffixes, but the suffixes are not uniform. FFRevMethod pairs with ProdRevMeth, so
        /// swapping "FF" for "Prod" gives "ProdRevMethod", which matches no key here.
        /// </summary>
        public static string FFAllowTaskLink { get { return "FFAllowTaskLink"; } }
        public static string FFBillingAmount { get { return "FFBillingAmount"; } }
        public static string FFBillingDate { get { return "FFBillingDate"; } }
        public static string FFCapital { get { return "FFCapital"; } }
        public static string FFCrGL { get { return "FFCrGL"; } }
        public static string FFDeliverable { get { return "FFDeliverable"; } }
        public static string FFDoNotInvoice { get { return "FFDoNotInvoice"; } }
        public static string FFDrGL { get { return "FFDrGL"; } }
        /// <summary>
        /// FFInvoiceGLAId sorts before FFInvWhenTaskCompleted because, after the common "FFInv", o
        /// comes before W once case is ignored.
        /// </summary>
        public static string FFInvoiceGLAId { get { return "FFInvoiceGLAId"; } }
        public static string FFInvWhenTaskCompleted { get { return "FFInvWhenTaskCompleted"; } }
        public static string FFParentFixedFee { get { return "FFParentFixedFee"; } }
        public static string FFPPC { get { return "FFPPC"; } }
        public static string FFPrePaid { get { return "FFPrePaid"; } }
        public static string FFRevAdj { get { return "FFRevAdj"; } }
        public static string FFRevMethod { get { return "FFRevMethod"; } }
        public static string FFWorkCat { get { return "FFWorkCat"; } }
        public static string FFWorkCode { get { return "FFWorkCode"; } }
        public static string FFWorkGrp { get { return "FFWorkGrp"; } }
        public static string FFWorkLoc { get { return "FFWorkLoc"; } }
        public static string FixedFeeAmountLimit { get { return "FixedFeeAmountLimit"; } }
        /// <summary>
        /// FixedFeeId is also declared in Expense with the same value.
        /// </summary>
        public static string FixedFeeId { get { return "FixedFeeId"; } }
        public static string ForceFixedFeeSelection { get { return "ForceFixedFeeSelection"; } }
        public static string GrantEdit { get { return "GrantEdit"; } }
        public static string GroupByProjectResource { get { return "GroupByProjectResource"; } }
        public static string IncludeOT { get { return "IncludeOT"; } }
        public static string IntContact { get { return "IntContact"; } }
        /// <summary>
        /// Seven keys end in GLAId: this one, InvoiceExpenseGLAId, InvoiceReqProductGLAId,
        /// InvoiceRequestTimeGLAId, InvoiceTimeGLAId, FFInvoiceGLAId and ProdInvoiceGLAId. Their
        /// middles are spelled differently, with Req in one and Request in another, so each has to
        /// be referenced through its own member rather than built from parts.
        /// </summary>
        public static string InvoiceAddItemsGLAId { get { return "InvoiceAddItemsGLAId"; } }
        public static string InvoiceEmailCc { get { return "InvoiceEmailCc"; } }
        public static string InvoiceEmailComment { get { return "InvoiceEmailComment"; } }
        public static string InvoiceEmailSubject { get { return "InvoiceEmailSubject"; } }
        public static string InvoiceEmailTo { get { return "InvoiceEmailTo"; } }
        public static string InvoiceExpenseGLAId { get { return "InvoiceExpenseGLAId"; } }
        public static string InvoiceFormat { get { return "InvoiceFormat"; } }
        public static string InvoiceMax { get { return "InvoiceMax"; } }
        public static string InvoiceReqProductGLAId { get { return "InvoiceReqProductGLAId"; } }
        public static string InvoiceRequestTimeGLAId { get { return "InvoiceRequestTimeGLAId"; } }
        public static string InvoiceTimeGLAId { get { return "InvoiceTimeGLAId"; } }
        public static string LanguagePreference { get { return "LanguagePreference"; } }
        public static string LineOfBusiness { get { return "LineOfBusiness"; } }
        public static string MainContact { get { return "MainContact"; } }
        public static string Manager { get { return "Manager"; } }
        public static string Name { get { return "Name"; } }
        public static string Opportunity { get { return "Opportunity"; } }
        public static string OtherInf { get { return "OtherInf"; } }
        public static string PaymentTerms { get { return "PaymentTerms"; } }
        public static string PMBillingContact { get { return "PMBillingContact"; } }
        public static string PMTimeApp { get { return "PMTimeApp"; } }
        public static string PreventTaxChanges { get { return "PreventTaxChanges"; } }
        /// <summary>
        /// A prefix test for "Prod" matches twenty-three keys: the nineteen Prod ones plus Product,
        /// ProductAmountLimit, ProductNegotiatedCost and ProductQuantityLimit, which begin with the
        /// same four letters.
        /// </summary>
        public static string ProdAllowTaskLink { get { return "ProdAllowTaskLink"; } }
        public static string ProdBillableStatus { get { return "ProdBillableStatus"; } }
        public static string ProdBillingDate { get { return "ProdBillingDate"; } }
        public static string ProdCapital { get { return "ProdCapital"; } }
        public static string ProdCrGL { get { return "ProdCrGL"; } }
        public static string ProdDesc { get { return "ProdDesc"; } }
        public static string ProdDoNotInvoice { get { return "ProdDoNotInvoice"; } }
        public static string ProdDrGL { get { return "ProdDrGL"; } }
        public static string ProdInvoiceGLAId { get { return "ProdInvoiceGLAId"; } }
        public static string ProdNegPrice { get { return "ProdNegPrice"; } }
        public static string ProdParentEngProd { get { return "ProdParentEngProd"; } }
        public static string ProdPPC { get { return "ProdPPC"; } }
        public static string ProdProject { get { return "ProdProject"; } }
        public static string ProdQty { get { return "ProdQty"; } }
        public static string ProdRevAdj { get { return "ProdRevAdj"; } }
        public static string ProdRevMeth { get { return "ProdRevMeth"; } }
        public static string ProdShipGrp { get { return "ProdShipGrp"; } }
        public static string ProdShipLoc { get { return "ProdShipLoc"; } }
        public static string ProdStdPrice { get { return "ProdStdPrice"; } }
        /// <summary>
        /// Product follows ProdStdPrice because, after "Prod", u sorts after S when case is
        /// ignored.
        /// </summary>
        public static string Product { get { return "Product"; } }
        public static string ProductAmountLimit { get { return "ProductAmountLimit"; } }
        public static string ProductNegotiatedCost { get { return "ProductNegotiatedCost"; } }
        public static string ProductQuantityLimit { get { return "ProductQuantityLimit"; } }
        /// <summary>
        /// Twelve keys begin with Proj. ProjRequestedResource precedes ProjResource because, after
        /// the shared "ProjRe", q sorts before s.
        /// </summary>
        public static string ProjBillingOffice { get { return "ProjBillingOffice"; } }
        public static string ProjBillingRole { get { return "ProjBillingRole"; } }
        public static string ProjCapital { get { return "ProjCapital"; } }
        public static string ProjComments { get { return "ProjComments"; } }
        public static string ProjEstDays { get { return "ProjEstDays"; } }
        public static string ProjEstFTE { get { return "ProjEstFTE"; } }
        public static string ProjEstHrs { get { return "ProjEstHrs"; } }
        public static string ProjFinish { get { return "ProjFinish"; } }
        public static string ProjFunction { get { return "ProjFunction"; } }
        public static string ProjRequestedResource { get { return "ProjRequestedResource"; } }
        public static string ProjResource { get { return "ProjResource"; } }
        public static string ProjStart { get { return "ProjStart"; } }
        /// <summary>
        /// Ten keys begin with RB. RBSLARequired is a prefix of RBSLARequiredToEnterprise and
        /// RBSLARequiredToGuest, so StartsWith("RBSLARequired") matches three keys.
        /// </summary>
        public static string RBAvailToEnterprise { get { return "RBAvailToEnterprise"; } }
        public static string RBAvailToGuest { get { return "RBAvailToGuest"; } }
        public static string RBBillingRole { get { return "RBBillingRole"; } }
        public static string RBFixedFee { get { return "RBFixedFee"; } }
        public static string RBRequestBillingType { get { return "RBRequestBillingType"; } }
        public static string RBRequestType { get { return "RBRequestType"; } }
        public static string RBSLARequired { get { return "RBSLARequired"; } }
        public static string RBSLARequiredToEnterprise { get { return "RBSLARequiredToEnterprise"; } }
        public static string RBSLARequiredToGuest { get { return "RBSLARequiredToGuest"; } }
        public static string RBTrackSLA { get { return "RBTrackSLA"; } }
        /// <summary>
        /// The eleven Reject keys run in the same stem order as the Warn keys, from AddItemsAmount
        /// to TimeEffort, because both blocks share a prefix and are sorted by the same
        /// case-insensitive rule.
        /// </summary>
        public static string RejectAddItemsAmount { get { return "RejectAddItemsAmount"; } }
        public static string RejectAllItemsAmount { get { return "RejectAllItemsAmount"; } }
        public static string RejectExpenseAmount { get { return "RejectExpenseAmount"; } }
        public static string RejectExpenseQuantity { get { return "RejectExpenseQuantity"; } }
        public static string RejectFixedFeeAmount { get { return "RejectFixedFeeAmount"; } }
        public static string RejectProductAmount { get { return "RejectProductAmount"; } }
        public static string RejectProductQuantity { get { return "RejectProductQuantity"; } }
        public static string RejectRequestTimeAmount { get { return "RejectRequestTimeAmount"; } }
        public static string RejectRequestTimeEffort { get { return "RejectRequestTimeEffort"; } }
        public static string RejectTimeAmount { get { return "RejectTimeAmount"; } }
        public static string RejectTimeEffort { get { return "RejectTimeEffort"; } }
        public static string RemitToAddress { get { return "RemitToAddress"; } }
        public static string ReqTCapital { get { return "ReqTCapital"; } }
        public static string RequestTimeAmountLimit { get { return "RequestTimeAmountLimit"; } }
        public static string RequestTimeEffortLimit { get { return "RequestTimeEffortLimit"; } }
        public static string ResourceId { get { return "ResourceId"; } }
        public static string RestrictEdit { get { return "RestrictEdit"; } }
        /// <summary>
        /// Fourteen keys begin with RR. RRAF and RRAfterDate differ only in case over their first
        /// four letters, so a case-insensitive StartsWith("RRAF") matches both, while an ordinal
        /// one matches only RRAF.
        /// </summary>
        public static string RRAF { get { return "RRAF"; } }
        public static string RRAfterDate { get { return "RRAfterDate"; } }
        public static string RRChg { get { return "RRChg"; } }
        public static string RRCostCenterType { get { return "RRCostCenterType"; } }
        public static string RRCrGLTime { get { return "RRCrGLTime"; } }
        public static string RRDel { get { return "RRDel"; } }
        public static string RRDrGLTime { get { return "RRDrGLTime"; } }
        public static string RRExpChg { get { return "RRExpChg"; } }
        public static string RRLM { get { return "RRLM"; } }
        public static string RRLockDeSubmitTime { get { return "RRLockDeSubmitTime"; } }
        public static string RRLockTEXfer { get { return "RRLockTEXfer"; } }
        public static string RROn { get { return "RROn"; } }
        public static string RRTimeChg { get { return "RRTimeChg"; } }
        public static string RRTotRev { get { return "RRTotRev"; } }
        public static string SecondLevelApp { get { return "SecondLevelApp"; } }
        public static string ShowMainContact { get { return "ShowMainContact"; } }
        public static string SplitBilling { get { return "SplitBilling"; } }
        public static string Status { get { return "Status"; } }
        /// <summary>
        /// Seventeen keys start with "Supp", and SupportDesk makes eighteen for a
        /// StartsWith("Supp") test. Supp247 heads the group because digits sort before letters.
        /// </summary>
        public static string Supp247 { get { return "Supp247"; } }
        public static string SuppEffDate { get { return "SuppEffDate"; } }
        public static string SuppEndDay { get { return "SuppEndDay"; } }
        public static string SuppEndTime { get { return "SuppEndTime"; } }
        public static string SuppEscalation { get { return "SuppEscalation"; } }
        public static string SuppExpDate { get { return "SuppExpDate"; } }
        public static string SuppLicense { get { return "SuppLicense"; } }
        public static string SuppOnsite { get { return "SuppOnsite"; } }
        /// <summary>
        /// SupportDesk lies between SuppOnsite and SuppOverride because, after "Supp" and an O, the
        /// next letters n, r and v compare in that order once case is ignored.
        /// </summary>
        public static string SupportDesk { get { return "SupportDesk"; } }
        public static string SuppOverride { get { return "SuppOverride"; } }
        public static string SuppPriority { get { return "SuppPriority"; } }
        public static string SuppProduct { get { return "SuppProduct"; } }
        public static string SuppRequestType { get { return "SuppRequestType"; } }
        public static string SuppResolution { get { return "SuppResolution"; } }
        public static string SuppResponse { get { return "SuppResponse"; } }
        public static string SuppStartDay { get { return "SuppStartDay"; } }
        public static string SuppStartTime { get { return "SuppStartTime"; } }
        public static string SuppTimeZone { get { return "SuppTimeZone"; } }
        public static string TaskRestriction { get { return "TaskRestriction"; } }
        public static string TaxOnRecordDate { get { return "TaxOnRecordDate"; } }
        public static string TaxOnSum { get { return "TaxOnSum"; } }
        public static string Template { get { return "Template"; } }
        /// <summary>
        /// TimeAmountLimit precedes TimeApp because, after "TimeA", m sorts before p.
        /// </summary>
        public static string TimeAmountLimit { get { return "TimeAmountLimit"; } }
        public static string TimeApp { get { return "TimeApp"; } }
        public static string TimeEffortLimit { get { return "TimeEffortLimit"; } }
        /// <summary>
        /// TwoLevelApp, TwoLevelOnOverage and TwoLevelWriteOff share the TwoLevel prefix, while
        /// SecondLevelApp is a separate value that no TwoLevel prefix test reaches.
        /// </summary>
        public static string TwoLevelApp { get { return "TwoLevelApp"; } }
        public static string TwoLevelOnOverage { get { return "TwoLevelOnOverage"; } }
        public static string TwoLevelWriteOff { get { return "TwoLevelWriteOff"; } }
        public static string Updates { get { return "Updates"; } }
        public static string UseBODailyConversion { get { return "UseBODailyConversion"; } }
        /// <summary>
        /// The Warn stems match the Reject stems one for one. The Limit keys are scattered through
        /// the list instead of forming a block, so a new stem has to be placed separately in all
        /// three positions to keep the order.
        /// </summary>
        public static string WarnAddItemsAmount { get { return "WarnAddItemsAmount"; } }
        public static string WarnAllItemsAmount { get { return "WarnAllItemsAmount"; } }
        public static string WarnExpenseAmount { get { return "WarnExpenseAmount"; } }
        public static string WarnExpenseQuantity { get { return "WarnExpenseQuantity"; } }
        public static string WarnFixedFeeAmount { get { return "WarnFixedFeeAmount"; } }
        public static string WarnProductAmount { get { return "WarnProductAmount"; } }
        public static string WarnProductQuantity { get { return "WarnProductQuantity"; } }
        public static string WarnRequestTimeAmount { get { return "WarnRequestTimeAmount"; } }
        public static string WarnRequestTimeEffort { get { return "WarnRequestTimeEffort"; } }
        public static string WarnTimeAmount { get { return "WarnTimeAmount"; } }
        public static string WarnTimeEffort { get { return "WarnTimeEffort"; } }
        /// <summary>
        /// WorkPerformedFor is last in the ordering, so any key sorting after it goes below. The
        /// compiler rejects two members with the same name but not two members returning the same
        /// text, so duplicate values are caught only by reading the list.
        /// </summary>
        public static string WorkPerformedFor { get { return "WorkPerformedFor"; } }
    }
}
