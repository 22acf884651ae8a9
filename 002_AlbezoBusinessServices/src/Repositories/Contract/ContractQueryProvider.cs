/*
 * Supplies the T-SQL batches used to read contract data, stored in Engagement tables, as strings
 * for a caller to execute. Four batches are fixed and returned unchanged. Each of them opens with
 * an access check through F_AccessCheckEngagement and expects the caller to bind @ResourceId and
 * @ContractId. The contract list batch is a template that GetRetrievalQueryContracts fills from an
 * IEntityFilter, and it expects @LoggedInUserId. The class keeps no state beyond its constants, so
 * calls can come in any order and give the same text for the same filter output.
 */
using Albezo.BusinessServices.Repositories.EntityFilter;
using System;

namespace Albezo.BusinessServices.Repositories.Contract
{
    public class ContractQueryProvider : IContractQueryProvider
    {
        #region Consts
        /// <summary>
        /// Fallback sort used for placeholder {5} when the filter does not ask for recent-item
        /// order. The aliases en and c exist in both statements that receive it, the INSERT that
        /// fills the temp table and the final SELECT, so renaming either alias in the template
        /// breaks this clause. When {2} limits the rows the INSERT takes, this order also decides
        /// which contracts the limit keeps.
        /// </summary>
        private const string DefaultOrder = " ORDER BY en.[Name], c.[Name] ";
        /// <summary>
        /// Returns three result sets for one contract, which the caller reads in order: the billing
        /// office task restriction with the contract's request flags, the projected resource rows
        /// with their display names, and the skill requirements. The third set stacks categories
        /// (RecordTypeIndex 1, 'cat'), skills (2, 'skl') and competencies (3, 'cmp') into one
        /// column layout. A category row leaves the category and skill columns NULL, a skill row
        /// fills only the category pair, and a competency row fills both. On failed access only one
        /// empty set comes back, so a reader expecting three must cope with fewer.
        /// </summary>
        private const string RetrievalQueryProjectedResources = @"
IF(ISNULL((SELECT dbo.F_AccessCheckEngagement(@ResourceId, @ContractId, 0x00)), 0x00) = 0x00)
BEGIN
    SELECT 0 WHERE 0 = 1
    RETURN
END

SELECT
    boid.RestrictTaskAssignments as BillingOfficeEnableProjectTaskRestriction,
    e.OverrideTaskRestriction,
    e.AllowPrjResourceRequest as EnableResourceRequestProjectLevel,
    e.AllowTaskResourceRequest as EnableResourceRequestTaskLevel
FROM
    BillingOfficeInvoiceDefaults boid WITH (NOLOCK) 
    INNER JOIN Engagement e WITH (NOLOCK)  ON e.BillingOfficeId = boid.BillingOfficeId
WHERE
    e.EngagementId = @ContractId


SELECT 
    pr.ProjectedResourceId,
    pr.BillingRoleId,
    pr.StartDate,
    pr.FinishDate,
    pr.ResourceId,
    pr.CreatedOn,
    pr.CreatedBy as CreatedById,
    pr.UpdatedOn,
    pr.UpdatedBy as UpdatedById,
    pr.EstimatedHours,
    pr.Comments,
    pr.IgnoreRoleInSearch,
    pr.AllSkills,
    pr.TaskCreated,
    pr.TaskId,
    pr.RequestId,
    pr.FunctionId,
    pr.ResPlanningUpdated,
    pr.Capital,
    pr.SoftBooked,
    pr.BillingOfficeId,
    cb.Name as CreatedByName,
    ub.Name as UpdatedByName,
    r.Name as ResourceName,
    rpr.Name as RequestedResourceName,
    br.Description as BillingRoleDescription,
    f.Name as FunctionName,
    prr.RequestNumber,
    prr.CurrentStatus as RequestStatusCode,    
    [dbo].[F_GetResRqStatus](prr.RequestId) as RequestStatusDescription,
    bo.Description as BillingOfficeDescription,
    pr.RequestedResourceId,
    pr.EstimatedDays,
    pr.EstimatedFTE,
    isnull(ta.Name, '') as TaskName,
    prr.InitiatorId,
    rprr.Name AS InitiatorName,
    pr.ConversionToDay,
    pr.WorkingDays
FROM
    ProjectedResources pr WITH (NOLOCK) 
    LEFT OUTER JOIN Resources cb WITH (NOLOCK) ON pr.CreatedBy = cb.ResourceId
    LEFT OUTER JOIN Resources ub WITH (NOLOCK) ON pr.UpdatedBy = ub.ResourceId
    LEFT OUTER JOIN Resources r WITH (NOLOCK) ON pr.ResourceId = r.ResourceId
    LEFT OUTER JOIN Resources rpr WITH (NOLOCK) ON pr.RequestedResourceId = rpr.ResourceId
    INNER JOIN BillingRole br WITH (NOLOCK) ON pr.BillingRoleId = br.BillingRoleId
    LEFT OUTER JOIN FunctionDescription f WITH (NOLOCK) ON pr.Functionid = f.Functionid
    LEFT OUTER JOIN ProjectedResourcesRequest prr WITH (NOLOCK) ON pr.Requestid = prr.RequestId
    LEFT OUTER JOIN BillingOffice bo WITH (NOLOCK) ON pr.BillingOfficeId = bo.BillingOfficeId
    LEFT OUTER JOIN Tasks ta WITH (NOLOCK) ON pr.TaskId = ta.TaskId 
    LEFT OUTER JOIN Resources rprr WITH (NOLOCK) ON prr.InitiatorId = rprr.ResourceId
WHERE 
    pr.EngagementId = @ContractId


SELECT 
    prc.Entityid as ProjectedResourceId,
    1 as RecordTypeIndex,
    'cat' as RecordTypeDesc, -- Category
    NULL as SkillCategoryCode,
    NULL as SkillCategoryText,
    NULL as SkillCode,
    NULL as SkillText, 
    sc.Code,
    sc.Name,
    prc.Mandatory
FROM 
    SkillCategory sc WITH(NOLOCK) 
    INNER JOIN ProjectedResourceCategory prc WITH(NOLOCK) ON prc.CategoryCode = sc.Code AND prc.Deleted = 0x0
    INNER JOIN ProjectedResources pr WITH(NOLOCK) ON pr.ProjectedResourceID = prc.Entityid
WHERE 
    sc.Deleted = 0x0
    AND pr.EngagementId = @ContractId

UNION ALL

SELECT 
    ps.Entityid as ProjectedResourceId,
    2 as RecordTypeIndex,
    'skl' as RecordTypeDesc, -- Skill
    s.SkillCategoryCode,
    sc.Name as SkillCategoryText, 
    NULL as SkillCode,
    NULL as SkillText,
    s.SkillCode as Code,
    s.Name,
    ps.mandatory
FROM 
    Skill s WITH(NOLOCK) 
    INNER JOIN ProjectedResourceSkill ps WITH(NOLOCK) ON ps.SkillCode = s.SkillCode AND ps.Deleted = 0x0
    INNER JOIN SkillCategory sc WITH(NOLOCK) ON s.SkillCategoryCode = sc.Code AND sc.Deleted = 0x0
    INNER JOIN ProjectedResources pr WITH(NOLOCK) ON pr.ProjectedResourceID = ps.Entityid
WHERE 
    s.Deleted = 0x0
    AND pr.EngagementId = @ContractId

UNION ALL

SELECT 
    prc.Entityid as ProjectedResourceId,
    3 as RecordTypeIndex,
    'cmp' as RecordTypeDesc, -- Competency
    sco.SkillCategoryCode, 
    sc.Name as SkillCategoryText, 
    sco.SkillCode, 
    s.Name as SkillText, 
    sco.Code,
    sco.Name,
    prc.Mandatory
FROM 
    SkillCompetency sco WITH(NOLOCK) 
    INNER JOIN ProjectedResourceCompetency prc WITH(NOLOCK) ON prc.CompetencyCode = sco.Code AND prc.Deleted = 0x0
    INNER JOIN SkillCategory sc WITH(NOLOCK) on sco.SkillCategoryCode = sc.Code AND sc.Deleted = 0x0
    INNER JOIN Skill s WITH(NOLOCK) on sco.SkillCode = s.SkillCode AND s.Deleted = 0x0
    INNER JOIN ProjectedResources pr WITH(NOLOCK) ON pr.ProjectedResourceID = prc.Entityid
WHERE 
    sco.Deleted = 0x0
    AND pr.EngagementId = @ContractId
";
        /// <summary>
        /// Lists the SLA rows of one contract that have Deleted = 0, with display names. They are
        /// sorted by request type description, then product name, then newest effective date first.
        /// Unlike the projected resources batch, a failed access check returns no result set at
        /// all. Product, customer and engagement are inner joins, so an SLA row whose product or
        /// customer row is missing is left out. Creator, updater, priority, request type and time
        /// zone are outer joins and may come back NULL.
        /// </summary>
        private const string RetrievalQueryRequestSLA = @"
IF(ISNULL((SELECT dbo.F_AccessCheckEngagement(@ResourceId, @ContractId, 0x00)), 0x00) = 0x00)
BEGIN
    RETURN
END

SELECT sla.CustomerId,
    sla.EngagementId ContractId,
    sla.ProductId,
    sla.EngagementSLA ContractSLA,
    sla.EffectiveDate,
    sla.ExpiryDate,
    sla.Response,
    sla.Resolution,
    sla.Escalation,
    sla.Onsite,
    sla.By24x7,
    sla.StartDay,
    sla.StartTime,
    sla.EndDay,
    sla.EndTime,
    sla.License,
    sla.CreatedOn,
    sla.CreatedBy CreatedById,
    sla.UpdatedOn,
    sla.UpdatedBy UpdatedById,
    sla.TimeZone TimeZoneId,
    sla.Priority PriorityId,
    sla.RequestType RequestTypeId,
    cus.Name CustomerName,
    e.Name ContractName,
    p.ProductName,
    CB.Name CreatedByName,
    UB.Name UpdatedByName,
    RP.DESCRIPTION PriorityName,
    RT.DESCRIPTION RequestTypeName,
    TZ.Name TimeZoneName
FROM EngagementSLA sla WITH (NOLOCK)
    INNER JOIN Product p WITH (NOLOCK)
        ON sla.ProductId = p.ProductId
    INNER JOIN Customer cus WITH (NOLOCK)
        ON sla.CustomerId = cus.CustomerId
    INNER JOIN Engagement e WITH (NOLOCK)
        ON sla.EngagementId = e.EngagementId
    LEFT OUTER JOIN Resources CB WITH (NOLOCK)
        ON sla.CreatedBy = CB.ResourceId
    LEFT OUTER JOIN Resources UB WITH (NOLOCK)
        ON sla.UpdatedBy = UB.ResourceId
    LEFT OUTER JOIN RequestPriority RP WITH (NOLOCK)
        ON sla.Priority = RP.Code
    LEFT OUTER JOIN RequestType RT WITH (NOLOCK)
        ON sla.RequestType = RT.Code
    LEFT OUTER JOIN TimeZone TZ WITH (NOLOCK)
        ON sla.TimeZone = TZ.Code
WHERE sla.EngagementId = @ContractId
    AND sla.Deleted = 0
ORDER BY RT.DESCRIPTION, p.ProductName, sla.EffectiveDate DESC
";
        /// <summary>
        /// Reads the revenue recognition fields of one contract plus TotRevOnTime. The CROSS APPLY
        /// computes it as TotRev minus RROn times the sum of non-deleted fixed fee amounts with
        /// ScheduleItem 0 and non-deleted product quantity times negotiated cost. Example: TotRev
        /// 1000, RROn 1, one fee row of 300 and one product line of 2 × 100 gives 1000 − 1 × (300 +
        /// 200) = 500; with RROn 0 the result is 1000. The CASE turns negative or NULL results into
        /// 0, so 1000 − 1200 reports 0. Creator and updater names default to an empty string.
        /// </summary>
        private const string RetrievalQueryRevRecInfo = @"
IF(ISNULL((SELECT dbo.F_AccessCheckEngagement(@ResourceId, @ContractId, 0x00)), 0x00) = 0x00)
BEGIN
    RETURN
END

SELECT
    e.EngagementId 'ContractId',
    e.Name 'ContractName',
    e.CostCenterType,
    e.ExpenseGLA,
    exGLA.[Description] 'ExpenseGLAName',
    e.CRGLTime,
    crGL.GLACode 'CrGLTimeName',
    e.DRGLTime,
    drGL.GLACode 'DrGLTimeName',
    e.LM,
    e.RRAF,
    e.RRAfterDate,
    e.RRDel,
    e.RROn,
    e.TotRev,
    CASE WHEN TotRevOnTime > 0
    THEN TotRevOnTime
    ELSE 0
    END 'TotRevOnTime' ,
    e.CreatedBy,
    e.CreatedOn,
    e.UpdatedBy,
    e.UpdatedOn,
    e.RRChg,
    e.RRExpChg,
    e.RRTimeChg,
    isnull(r1.Name, '') CreatedByName,
    isnull(r2.Name, '') UpdatedByName                          
FROM   Engagement e WITH (NOLOCK)
    LEFT OUTER JOIN Resources r1 WITH (NOLOCK)
        ON r1.ResourceId = e.CreatedBy
    LEFT OUTER JOIN Resources r2 WITH (NOLOCK)
        ON r2.ResourceId = e.UpdatedBy
    LEFT OUTER JOIN GLACodes crGL WITH (NOLOCK)
                    ON e.CrGLTime = crGL.ID
    LEFT OUTER JOIN GLACodes drGL WITH (NOLOCK)
                    ON e.DrGLTime = drGL.ID
    LEFT OUTER JOIN ExpenseGLACenter exGLA WITH (NOLOCK)
                    ON e.ExpenseGLA = exGLA.Code
    CROSS APPLY (SELECT e.TotRev - e.RROn*(ISNULL(SUM(ffs.BillingAmount), 0.00) + ISNULL(SUM(ep.Quantity*ep.NegotiatedCost),0)) AS TotRevOnTime
        FROM Engagement e1 WITH (NOLOCK)
        LEFT OUTER JOIN FixedFeeSchedule ffs WITH (NOLOCK) ON e1.EngagementId = ffs.EngagementID AND ffs.ScheduleItem = 0x00 AND ffs.Deleted = 0x00
        LEFT OUTER JOIN EngagementProduct ep WITH (NOLOCK) ON e1.EngagementId = ep.EngagementId AND ep.Deleted = 0x00
        WHERE e.EngagementId = e1.EngagementId ) AS x
    WHERE  e.EngagementId = @ContractId
";

        /// <summary>
        /// Lists the split billing rules whose main contract is the given one. Each row carries the
        /// names of both contracts, the customer and the split contract's main contact. All joins
        /// are inner, so a rule whose split contract has no matching Contact row for its
        /// MainContact is not returned. A failed access check returns no result set.
        /// </summary>
        private const string RetrievalQuerySplitBillingInfo = @"
IF(ISNULL((SELECT dbo.F_AccessCheckEngagement(@ResourceId, @ContractId, 0x00)), 0x00) = 0x00)
BEGIN
    RETURN
END

SELECT
    sbr.MainEngagementId 'MainContractId',
    me.Name 'MainContractName',
    sbr.SplitEngagementId 'SplitContractId',
    se.Name 'SplitContractName',
    sbr.CustomerId 'CustomerId',
    c.Name 'CustomerName',
    sbr.[Percentage] 'Percentage',
    se.MainContact 'ContactId',
    ct.[Name] 'ContactName'
FROM SplitBillingRule sbr WITH (NOLOCK)
    INNER JOIN Engagement me WITH (NOLOCK)
    ON sbr.MainEngagementId = me.EngagementId
    INNER JOIN Customer c WITH (NOLOCK)
    ON sbr.CustomerId = c.CustomerId
    INNER JOIN Engagement se WITH (NOLOCK)
    ON sbr.SplitEngagementId = se.EngagementId
    INNER JOIN Contact ct WITH (NOLOCK)
    ON se.MainContact = ct.ContactId
WHERE sbr.MainEngagementId = @ContractId
ORDER BY 'Percentage' DESC,
    'CustomerName';
";

        private const string RetrievalQueryContracts = @"
{0}

CREATE TABLE #AccessibleContracts (EngagementId UNIQUEIDENTIFIER PRIMARY KEY);

{1};

INSERT INTO #AccessibleContracts(EngagementId)
SELECT {2} en.EngagementId
FROM Engagement en WITH (NOLOCK)
    {3}
    INNER JOIN AccessCheck_Engagement ae WITH (NOLOCK) ON ae.EngagementId = en.EngagementId
                                                    AND ae.ResourceId = @LoggedInUserId
                                                    AND ae.Accessible = 0x1
    INNER JOIN Customer c WITH (NOLOCK) ON c.CustomerId = en.CustomerId
    INNER JOIN Resources bm WITH (NOLOCK) ON en.BillingManagerId = bm.ResourceId
    LEFT OUTER JOIN Contact mc WITH (NOLOCK) ON en.MainContact = mc.ContactId 
WHERE en.Deleted = 0x0
{4}
{5};

SELECT en.EngagementId AS ContractId,
    en.[Name] AS ContractName,
    ISNULL(en.AlternateName, '') AS ContractAlternateName,
    en.AdditionalContactId,
    ISNULL(adc.[Name], '') AS AdditionalContactName,
    en.AllLocations,
    en.AllowEditToAll,
    en.AllowHDOverride,
    en.AllowPrjMgrBillCont,
    en.AllowPrjResourceRequest,
    en.AllowProjectOveride,
    en.AllowTaskResourceRequest,
    en.AllWorkCodes,
    en.AssociatedEngagement AS AssociatedContractId,
    ISNULL(ae.[Name], '') AS AssociatedContractName,
    ISNULL(ae.AlternateName, '') AS AssociatedContractAlternateName,
    en.AssociatedWorkgroup AS AssociatedWorkgroupId,
    w.[Name] AS AssociatedWorkgroupName,
    ISNULL(w.AlternateName, '') AS AssociatedWorkgroupAlternateName,
    en.AvailableToAll,
    en.Billable,
    en.BillingOfficeId,
    bo.[Description] AS BillingOfficeName,
    en.BillingType AS BillingTypeId,
    bt.[Description] AS BillingTypeName,
    wd.BillToWorkLocationGroupId,
    ISNULL(wlg.[Name], '') AS BillToWorkLocationGroupName,
    wd.BillToWorkLocationId,
    ISNULL(wl.[Name], '') AS BillToWorkLocationName,
    en.ContractAmount,
    en.BillingCurrency AS ContractCurrencyId,
    cd.[Description] AS ContractCurrencyName,
    en.ContractEndDate,
    en.BillingManagerId AS ContractManagerId,
    bm.[Name] AS ContractManagerName,
    ISNULL(bm.AlternateName, '') AS ContractManagerAlternateName,
    en.ContractNumber,
    en.ContractType AS ContractTypeId,
    ISNULL(ct.[Description],'') AS ContractTypeName,
    en.CostCenterId,
    ISNULL(cc.[Name], '') AS CostCenterName,
    en.CreatedBy AS CreatedById,
    cb.[Name] AS CreatedByName,
    ISNULL(cb.AlternateName, '') AS CreatedByAlternateName,
    en.CreatedOn,
    en.CustomerId,
    c.[Name] AS CustomerName,
    ISNULL(c.AlternateName, '') AS CustomerAlternateName,
    en.DefaultBillingRole AS DefaultBillingRoleId,
    ISNULL(br.[Description], '') AS DefaultBillingRoleName,
    en.[Description],
    en.EffectiveDate,
    en.EnableAutoUpdateCost,
    en.EnableAutoUpdateRate,
    en.EnableBatchInvoice,
    en.EnableProjectTimeApproval,
    en.ExpenseBillingPercentage,
    en.ExpenseBillingType AS ExpenseBillingTypeId,
    ebt.[Description] AS ExpenseBillingTypeName,
    en.FedAudit,
    en.ForceFixedFeeSelection,
    en.GroupByProjectResourceAndRate,
    en.HelpDeskId,
    ISNULL(hd.[Description], '') AS HelpDeskName,
    en.InternalContactId,
    ISNULL(internalcontact.[Name], '') AS InternalContactName,
    ISNULL(internalcontact.AlternateName, '') AS InternalContactAlternateName,
    en.InvoiceComments,
    en.InvoiceFormatId,
    invf.[Description] AS InvoiceFormatName,
    en.InvoiceMaximum,
    en.LanguagePreference AS LanguagePreferenceId,
    ISNULL(clang.LanguageDescription, '') AS LanguagePreferenceName,
    en.LineOfBusiness AS LineOfBusinessId,
    ISNULL(lb.[Description], '') AS LineOfBusinessName,
    en.MainContact AS MainContactId,
    ISNULL(mc.[Name], '') AS MainContactName,
    en.MaximumAmount,
    en.OpportunityId,
    en.OpportunityId,
    ISNULL(opp.[Name], '') AS OpportunityName,
    ISNULL(opp.AlternateName, '') AS OpportunityAlternateName,
    en.OtherBillingInformation,
    en.OverrideTaskRestriction,
    en.Overtime,
    en.OvertimePercentage,
    en.PaymentTerms AS PaymentTermsId,
    ISNULL(pt.[Description], '') AS PaymentTermsName,
    en.PreventTaxChanges,
    en.RemitToAddress AS RemitToAddressId,
    ISNULL(remitto.[Name], '') AS RemitToAddressName,
    rt.RequestId,
    ISNULL(r.RequestNum, '') AS RequestName,
    en.RequestTimeCapital,
    en.ShowMainContact,
    en.SplitBilling,
    en.EngagementStatus AS StatusId,
    es.[Description] AS StatusName,
    en.TaxOnRecordDate,
    en.TaxOnSum,
    en.Template,
    en.UpdatedBy AS UpdatedById,
    ISNULL(ub.[Name], '') AS UpdatedByName,
    ISNULL(ub.AlternateName, '') AS UpdatedByAlternateName,
    en.UpdatedOn,
    en.UseAddress,
    en.UseBODailyConversion,
    en.UserDefinedEngagementId AS UserDefinedContractId,
    en.UseTwoLevelApproval,
    en.UseTwoLevelOnContractOverage,
    en.UseTwoLevelOnWOffs,
    wd.WorkCodeCategoryId,
    ISNULL(wcc.[Name], '') AS WorkCodeCategoryName,
    wd.WorkCodeId,
    ISNULL(wc.[Name], '') AS WorkCodeName,
    en.WorkPerformedFor AS WorkPerformedForId,
    ISNULL(wpc.[Name], '') AS WorkPerformedForName,
    ISNULL(wpc.AlternateName, '') AS WorkPerformedForAlternateName
FROM #AccessibleContracts ac
    INNER JOIN Engagement en WITH (NOLOCK) ON en.EngagementId = ac.EngagementId
    {3}
    INNER JOIN Customer c WITH (NOLOCK) ON c.CustomerId = en.CustomerId
    INNER JOIN Workgroup w WITH (NOLOCK) ON en.AssociatedWorkgroup = w.WorkgroupId
    INNER JOIN BillingOffice bo WITH (NOLOCK) ON en.BillingOfficeId = bo.BillingOfficeId
    INNER JOIN BillingType bt WITH (NOLOCK) ON en.BillingType = bt.Code
    INNER JOIN Resources cb WITH (NOLOCK) ON en.CreatedBy = cb.ResourceId
    INNER JOIN HelpDesk hd WITH (NOLOCK) ON en.HelpDeskId = hd.HelpDeskId
    INNER JOIN InvoiceFormats invf WITH (NOLOCK) ON en.Invoiceformatid = invf.InvoiceFormatId
    LEFT OUTER JOIN Resources bm WITH (NOLOCK) ON en.BillingManagerId = bm.ResourceId
    LEFT OUTER JOIN EngagementStatus es WITH (NOLOCK) ON en.EngagementStatus = es.Code
    LEFT OUTER JOIN LineOfBusiness lb WITH (NOLOCK) ON en.LineOfBusiness = lb.Code
    LEFT OUTER JOIN ContractType ct WITH (NOLOCK) ON en.ContractType = ct.Code
    LEFT OUTER JOIN CurrencyDescription cd WITH (NOLOCK) ON en.BillingCurrency = cd.Code
    LEFT OUTER JOIN Contact mc WITH (NOLOCK) ON en.MainContact = mc.ContactId 
    LEFT OUTER JOIN Contact adc WITH (NOLOCK) ON en.AdditionalContactId = adc.ContactId 
    LEFT OUTER JOIN Engagement ae WITH (NOLOCK) ON en.AssociatedEngagement = ae.EngagementId 
    LEFT OUTER JOIN EngagementWorkDefaults wd WITH (NOLOCK) ON en.EngagementId = wd.EngagementId
    LEFT OUTER JOIN WorkLocationGroups wlg WITH (NOLOCK) ON wd.BillToWorkLocationGroupId = wlg.WorkLocationGroupId AND wlg.Deleted = 0x0
    LEFT OUTER JOIN WorkLocations wl WITH (NOLOCK) ON wd.BillToWorkLocationGroupId = wl.WorkLocationGroupId AND wd.BillToWorkLocationId = wl.WorkLocationId AND wl.Deleted = 0x0
    LEFT OUTER JOIN WorkCodeCategories wcc WITH (NOLOCK) ON wd.WorkCodeCategoryId = wcc.WorkCodeCategoryId AND wcc.Deleted = 0x0
    LEFT OUTER JOIN WorkCodes wc WITH (NOLOCK) ON wd.WorkCodeCategoryId = wc.WorkCodeCategoryId AND wd.WorkCodeId = wc.WorkCodeId AND wc.Deleted = 0x0
    LEFT OUTER JOIN CostCenters cc WITH (NOLOCK) ON en.CostCenterId = cc.CostCenter
    LEFT OUTER JOIN BillingRole br WITH (NOLOCK) ON en.DefaultBillingRole = br.BillingRoleId
    LEFT OUTER JOIN ExpenseBillingType ebt WITH (NOLOCK) ON en.ExpenseBillingType = ebt.Code
    LEFT OUTER JOIN Resources internalcontact WITH (NOLOCK) ON en.InternalContactId = internalcontact.ResourceId
    LEFT OUTER JOIN CountryLanguage clang WITH (NOLOCK) ON en.LanguagePreference = clang.[Language] AND clang.Active=0x1
    LEFT OUTER JOIN Opportunity opp WITH (NOLOCK) ON en.OpportunityId = opp.OpportunityId
    LEFT OUTER JOIN PaymentTerms pt WITH (NOLOCK) ON en.PaymentTerms = pt.Code
    LEFT OUTER JOIN RemitTo WITH (NOLOCK) ON en.RemitToAddress = remitto.Id
    LEFT OUTER JOIN RequestEntity rt WITH (NOLOCK) ON en.EngagementId = rt.EntityId AND UPPER(rt.Requestentitytype) = 'E' AND UPPER(rt.ACTION) = 'C'
    LEFT OUTER JOIN Request r WITH (NOLOCK) ON rt.RequestId = r.RequestId
    LEFT OUTER JOIN Resources ub WITH (NOLOCK) ON en.UpdatedBy = ub.ResourceId
    LEFT OUTER JOIN Customer wpc WITH (NOLOCK) ON en.WorkPerformedFor = wpc.CustomerId
{5};

DROP TABLE #AccessibleContracts
";
        #endregion Consts

        /// <summary>
        /// Builds the contract list batch for one filter by placing the filter's SQL fragments into
        /// the template's six slots. The fragments are inserted verbatim, so each must be valid
        /// T-SQL at its position. The {4} text directly follows the condition en.Deleted = 0x0, so
        /// a non-empty fragment must continue that WHERE clause, for example by starting with AND.
        /// </summary>
        public string GetRetrievalQueryContracts(IEntityFilter filter)
        {
            // Without this check a null filter would fail with a NullReferenceException on the
            // first fragment call; throwing here names the parameter instead.
            if (filter == null)
            {
                throw new ArgumentNullException(nameof(filter));
            }

            // Slot mapping: {0} runs before the temp table is created, and {1}, the recent-access
            // fetch for "ENG", runs before the INSERT. {2} sits right after SELECT in the INSERT,
            // {3} is a join used in both the INSERT and the final SELECT, {4} extends the INSERT's
            // WHERE, and {5} ends both statements. The ordering text goes into both places, so
            // when IntersectRecent is true the recent-item order must be valid against the aliases
            // of both statements.
            return string.Format(RetrievalQueryContracts,
                filter.GetServerSettingsQuery(),
                filter.GetRecentAccessFetch("ENG"),
                filter.GetTopRecords(),
                filter.GetRecentAccessJoin("en.EngagementId"),
                filter.GetFilterSql(),
                filter.IntersectRecent
                    ? filter.GetRecentItemOrder()
                    : DefaultOrder);
        }

        public string GetRetrievalQueryProjectedResources() => RetrievalQueryProjectedResources;
        /// <summary>
        /// Returned unchanged; gives one result set, or none when the access check fails.
        /// </summary>
        public string GetRetrievalQueryRequestSLA() => RetrievalQueryRequestSLA;
        /// <summary>
        /// Returned unchanged; needs the same two parameters and gives no result set on failed
        /// access.
        /// </summary>
        public string GetRetrievalQueryRevRecInfo() => RetrievalQueryRevRecInfo;
        /// <summary>
        /// Returned unchanged; needs the same two parameters and gives no result set on failed
        /// access.
        /// </summary>
        public string GetRetrievalQuerySplitBillingInfo() => RetrievalQuerySplitBillingInfo;
    }
}
