/*
 * Builds the SQL text for reading requests and what is linked to them. Three methods return fixed
 * query strings unchanged, and two fill the numbered placeholders of a query template with filter
 * fragments chosen from the given filter. Every text binds its values by parameter name, such as
 * @RequestId, @ResourceId, @LoggedInUserId and @EntityId, so the caller supplies them when running
 * the query; list filters use the IN @Name form that Dapper expands. The multi-request query also
 * appends an attachments query taken from the knowledge item provider given at construction. That
 * provider is the only state, so each returned string depends only on the filter passed in.
 */
using Albezo.BusinessServices.Repositories.KnowledgeManagement;
using Albezo.BusinessServices.Repositories.NameValueLists;
using Albezo.BusinessServices.Request;
using System;
using System.Linq;
using Dapper;


namespace Albezo.BusinessServices.Repositories.Request
{
    /// <summary>
    /// The sql query provider of the request repository <see cref="IRequestQueryProvider" />.
    /// </summary>
    public class RequestQueryProvider : IRequestQueryProvider
    {
        /// <summary>
        /// The query to get contracts linked to a request.
        /// </summary>
        private const string RelatedContractsQuery = @"
SELECT  e.EngagementId ContractId,
        e.[Name] ContractName,
        e.BillingManagerId ManagerId, 
        r.[Name] ManagerName,
        e.HelpDeskId,
        hp.[Description] HelpDeskName,
        e.EngagementStatus StatusId,
        s.[Description] StatusName,
        e.CreatedOn,
        e.UpdatedOn
FROM RequestEntity re WITH (NOLOCK)
INNER JOIN Engagement e WITH (NOLOCK) 
    ON e.EngagementId = re.EntityId
INNER JOIN Resources r WITH (NOLOCK) 
    ON r.ResourceId = e.BillingManagerId
INNER JOIN HelpDesk hp WITH (NOLOCK) 
    ON hp.HelpDeskId = e.HelpDeskId
INNER JOIN EngagementStatus s WITH (NOLOCK) 
    ON s.Code = e.EngagementStatus
INNER JOIN AccessCheck_Engagement ae WITH (NOLOCK) 
    ON ae.EngagementId = re.EntityId
        AND ae.ResourceID = @ResourceId
        AND ae.Accessible = 0x01
WHERE   re.RequestId = @RequestId
    AND re.RequestEntityType = 'E'
    AND re.[Action] = 'C'
    AND e.Deleted = 0x00
ORDER BY e.CreatedOn DESC;
";

        /// <summary>
        /// The query to get tasks linked to a request.
        /// </summary>
        private const string RelatedTasksQuery = @"
DECLARE @tTaskId UNIQUEIDENTIFIER,  @WorkgroupId UniqueIdentifier, @obs VARCHAR(900);

DECLARE @tTask TABLE
(TaskId    UNIQUEIDENTIFIER
 PRIMARY KEY, 
 ProjectId UNIQUEIDENTIFIER
);

DECLARE @tTask1 TABLE
(TaskId    UNIQUEIDENTIFIER
 PRIMARY KEY, 
 ProjectId UNIQUEIDENTIFIER
);

DECLARE @tTaskList TABLE
(TaskId UNIQUEIDENTIFIER
 PRIMARY KEY
);

DECLARE @tPIdFromOBS TABLE(ProjectId UNIQUEIDENTIFIER);

Select @WorkgroupId = WorkgroupId From WorkgroupMember With (NOLOCK) Where ResourceId = @Resourceid ANd Historical = 0x0

--get related task list

INSERT INTO @tTask
(TaskId, 
 ProjectId
)
       SELECT DISTINCT 
              t.TaskId, 
              t.ProjectId
       FROM RequestEntity re WITH(NOLOCK)
            INNER JOIN Tasks t WITH(NOLOCK) ON t.TaskId = re.EntityId
       WHERE re.RequestId = @Requestid
             AND UPPER(re.RequestEntityType) = 'T'
             AND UPPER(re.ACTION) = 'C'
             AND t.Deleted = 0x0;

--get the available related task list

INSERT INTO @tTaskList(TaskId)
       SELECT t.TaskId
       FROM TaskAssignment ta WITH(NOLOCK)
            INNER JOIN @tTask t ON ta.Deleted = 0x0
                                   AND t.TaskId = ta.TaskId
            INNER JOIN project p WITH(NOLOCK) ON p.Deleted = 0x0
                                                 AND t.projectid = p.projectid
       WHERE ta.Resourceid = @Resourceid	
       --get sub-tasks for the task which is summary task assignee and with any of the corresponding options (add/edit/delete) and the user have Edit Project feature
       UNION
       SELECT t.TaskId
       FROM @tTask t
            INNER JOIN Project p WITH(NOLOCK) ON p.Deleted = 0x0
                                                 AND t.ProjectId = p.ProjectId
       WHERE(dbo.[F_CheckSumTaskAssignee](@Resourceid, t.TaskId, 0) IN(2, 3))
       AND @MTKFeature = 1
       UNION
       SELECT t.TaskId
       FROM @tTask t
            INNER JOIN Project p WITH(NOLOCK) ON p.ProjectId = t.ProjectId
                                                 AND p.Deleted = 0x0
            INNER JOIN Engagement E WITH(NOLOCK) ON E.EngagementId = P.EngagementId
            LEFT OUTER JOIN BoComanageres bo WITH(NOLOCK) ON bo.BillingofficeId = e.BillingofficeId
                                                             AND ResourceId = @ResourceId
            LEFT OUTER JOIN BoComanagewkgrp bow WITH(NOLOCK) ON bow.BillingofficeId = e.BillingofficeId
                                                                AND bow.WorkgroupId = @WorkgroupId
            LEFT OUTER JOIN ProjectAvailableTo pa WITH(NOLOCK) ON p.projectid = pa.projectid
                                                                  AND pa.resourceid = @Resourceid
            LEFT OUTER JOIN ManageMember mm WITH(NOLOCK) ON p.projectid = mm.projectid
                                                            AND mm.resourceid = @Resourceid
            LEFT OUTER JOIN ProjectComanageMember procm WITH(NOLOCK) ON procm.ProjectId = P.ProjectId
                                                                        AND procm.ResourceId = @ResourceId
       WHERE(MM.Resourceid IS NOT NULL
             OR ((BO.BillingOfficeId IS NOT NULL
                  OR BOW.WorkgroupId IS NOT NULL)
                 AND (@MTKFeature = 0x1
                      OR @VPJFeature = 0x1))
             OR (ProCM.ProjectId IS NOT NULL
                 AND @MTKFeature = 0x1)
             OR (PA.ProjectID IS NOT NULL
                 AND @VPJFeature = 0x1));

-- check if Display SubProject is true for this tasks/projects		

INSERT INTO @tTask1
(TaskId, 
 ProjectId
)
       SELECT TaskId, 
              ProjectId
       FROM @tTask t
       WHERE NOT EXISTS
       (
           SELECT TOP 1 1
           FROM @tTaskList tt
           WHERE tt.TaskId = t.TaskId
       );

WHILE EXISTS
(
    SELECT TOP 1 1
    FROM @tTask1
)
    BEGIN
        SELECT TOP 1 @tTaskId = tt.TaskId, 
                     @obs = t.OBS
        FROM @tTask1 tt
             LEFT OUTER JOIN Tasks t WITH(NOLOCK) ON t.TaskId = tt.TaskId
                                                AND t.Deleted = 0x0;
        DELETE @tPIdFromOBS;
        INSERT INTO @tPIdFromOBS(ProjectId)
               SELECT ProjectId
               FROM F_GetProjectIdFromOBS(@obs);
        IF EXISTS
        (
            SELECT TOP 1 P.ProjectId
            FROM Project P WITH(NOLOCK)
                 INNER JOIN @tPIdFromOBS P2 ON p.projectId = P2.projectId
            WHERE P.DisplaysubProject = 0x1
                  AND P.Deleted = 0x0
                  AND EXISTS
            (
                SELECT TOP 1 1
                FROM ManageMember mm WITH(NOLOCK)
                WHERE mm.ProjectId = p.ProjectId
                      AND mm.ResourceId = @ResourceId
                UNION ALL
                SELECT TOP 1 1
                FROM CoManageMember cm WITH(NOLOCK)
                WHERE cm.ProjectId = p.ProjectId
                      AND cm.ResourceId = @ResourceId
                      AND @MTKFeature = 0x1
                UNION ALL
                SELECT TOP 1 1
                FROM ProjectAvailableTo pat WITH(NOLOCK)
                WHERE pat.ProjectId = p.ProjectId
                      AND pat.ResourceId = @ResourceId
                      AND (@VPJFeature = 0x1
                           OR @EPJFeature = 0x1)
                UNION ALL
                SELECT TOP 1 1
                FROM Engagement e WITH(NOLOCK)
                     INNER JOIN BoComanageres bo WITH(NOLOCK) ON e.EngagementId = p.EngagementId
                                                                 AND e.Deleted = CAST(0 AS BIT)
                                                                 AND bo.BillingofficeId = e.BillingofficeId
                     INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON wm.Resourceid = bo.Resourceid
                                                                   AND wm.Historical = CAST(0 AS BIT)
                WHERE wm.ResourceId = @ResourceId
                      AND @VPJFeature = 0x1
                UNION ALL
                SELECT TOP 1 1
                FROM Engagement e WITH(NOLOCK)
                     INNER JOIN BoComanagewkgrp bow WITH(NOLOCK) ON e.EngagementId = p.EngagementId
                                                                    AND e.Deleted = CAST(0 AS BIT)
                                                                    AND bow.BillingofficeId = e.BillingofficeId
                     INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON wm.WorkgroupId = bow.WorkgroupId
                                                                   AND wm.Historical = CAST(0 AS BIT)
                WHERE wm.Resourceid = @ResourceId
                      AND @VPJFeature = 0x1
            )
        )
            BEGIN
                --Display SubProject is true for the task/project
                INSERT INTO @tTaskList(TaskId)
                       SELECT t.TaskId
                       FROM @tTask1 t
                            INNER JOIN Project p WITH(NOLOCK) ON p.ProjectId = t.ProjectId
                                                                 AND p.deleted = 0x0
                                                                 AND t.TaskId = @tTaskId
                       WHERE NOT EXISTS
                       (
                           SELECT TOP 1 1
                           FROM @tTaskList tt
                           WHERE tt.TaskId = t.TaskId
                       );
        END;
        DELETE @tTask1
        WHERE TaskId = @tTaskId;
    END;

--get the available related task information

SELECT t.ProjectId, 
       p.Name ProjectName, 
       t.TaskId, 
       t.Name TaskName, 
       t.PlannedStart, 
       t.PlannedFinish, 
       t.PlannedHours, 
       r.ResourceId ManagerId, 
       r.Name ManagerName
FROM @tTaskList tt
     INNER JOIN Tasks t WITH(NOLOCK) ON tt.Taskid = t.Taskid
                                        AND t.Deleted = 0x0
     INNER JOIN Project p WITH(NOLOCK) ON t.ProjectId = p.ProjectId
                                          AND p.Deleted = 0x0
     INNER JOIN ManageMember mm WITH(NOLOCK) ON p.ProjectId = mm.ProjectId
     INNER JOIN Resources r WITH(NOLOCK) ON mm.ResourceId = r.ResourceId
                                            AND r.Deleted = 0x0
ORDER BY t.PlannedFinish DESC;";

        /// <summary>
        /// The Sql that gets the Request workflow status.
        /// </summary>
        private readonly string RequestWorkflowStatus = @"
DECLARE @WFDefinitionProcessId UNIQUEIDENTIFIER = (SELECT WFDefinitionProcessId FROM WorkflowProcessInstance WITH(NOLOCK) WHERE EntityId = @RequestId AND Completed=0x0);

IF @WFDefinitionProcessId IS NOT NULL
BEGIN
    SELECT 
        CAST(WorkflowProcessDefinitionId AS NVARCHAR(36)) AS StatusId, 
        [Name] AS StatusName 
    FROM WorkflowProcessDefinition WITH(NOLOCK) 
    WHERE WorkflowProcessDefinitionId = @WFDefinitionProcessId;
END
ELSE
BEGIN
    --Get the State Definition
    DECLARE @WFStateDefinitionId AS UNIQUEIDENTIFIER;
    EXEC WFGetMatchingStateDefinition @RequestId, 'Request', @WFStateDefinitionId OUT;

    SELECT 
        ISNULL(wss.Code, '') AS StatusId,
        ISNULL(wss.[Name], '') AS StatusName
    FROM Request r WITH (NOLOCK)
        LEFT OUTER JOIN WorkflowStateStep wss WITH (NOLOCK) ON wss.code = r.RequestStatus
            AND wss.WorkflowStateDefinitionId = @WFStateDefinitionId 
        WHERE r.RequestId = @RequestId;
END
";
        /// <summary>
        /// The query to get requests.
        /// </summary>
        private const string RetrievalQuery = @"
SELECT
    r.RequestId,
    r.RequestType as TypeCode,
    rt.Description as TypeDescription,
    r.RequestPriority as PriorityId,
    rp.Description as PriorityDescription,
    r.RequestStatus as StatusCode,
    rs.Description as StatusDescription,
    r.RequestNum,
    r.Initiator as InitiatorId,
    ISNULL(resIni.Name, contInitiator.Name) as InitiatorName,
    r.ResourceId,
    resResource.Name as ResourceName,
    r.QueueId,
    q.QueueName,
    r.Description,
    r.CreatedOn,
    r.CreatedBy as CreatedById,
    ISNULL(resCreated.Name, contCreated.name) as CreatedByName,
    r.UpdatedOn,
    r.UpdatedBy as UpdatedById,
    ISNULL(resUpdated.Name, contUpdated.name) as UpdatedByName,
    c.CustomerId,
    c.Name as CustomerName,
    e.EngagementId,
    e.Name as EngagementName,
    CASE WHEN r.RequestStatus IN ({0}) OR r.[Suspend] = 1 THEN CAST(0 as bit) ELSE CAST(1 as bit) END as IsOpen,
    CASE WHEN contInitiator.ContactId IS NULL THEN CAST(0 as bit) ELSE CAST(1 as bit) END IsInitiatorContact,
    CASE WHEN contCreated.ContactId IS NULL THEN CAST(0 as bit) ELSE CAST(1 as bit) END IsCreatedByContact,
    CASE WHEN contUpdated.ContactId IS NULL THEN CAST(0 as bit) ELSE CAST(1 as bit) END IsUpdatedByContact
FROM
    Request r WITH(NOLOCK)
    INNER JOIN Customer c WITH(NOLOCK) ON c.CustomerId = r.CustomerId
    INNER JOIN Engagement e WITH(NOLOCK) on e.EngagementId = r.EngagementId
    {1}
    INNER JOIN RequestType rt WITH(NOLOCK) ON rt.Code = r.RequestType
    LEFT OUTER JOIN RequestPriority rp WITH(NOLOCK) ON rp.Code = r.RequestPriority
    LEFT OUTER JOIN RequestStatus rs WITH(NOLOCK) ON rs.Code = r.RequestStatus
    LEFT OUTER JOIN Resources resIni WITH(NOLOCK) ON resIni.ResourceId = r.Initiator
    LEFT OUTER JOIN Resources resResource WITH(NOLOCK) ON resResource.ResourceId = r.ResourceId
    LEFT OUTER JOIN Queue q WITH(NOLOCK) ON q.QueueId = r.QueueId
    LEFT OUTER JOIN Resources resCreated WITH(NOLOCK) ON resCreated.ResourceId = r.CreatedBy
    LEFT OUTER JOIN Resources resUpdated WITH(NOLOCK) ON resUpdated.ResourceId = r.UpdatedBy
    LEFT OUTER JOIN Contact contInitiator WITH(NOLOCK) ON contInitiator.ContactId = r.Initiator
    LEFT OUTER JOIN Contact contCreated WITH(NOLOCK) ON contCreated.ContactId = r.CreatedBy
    LEFT OUTER JOIN Contact contUpdated WITH(NOLOCK) ON contUpdated.ContactId = r.UpdatedBy
WHERE
    dbo.F_IsReqAvail(@LoggedInUserId, r.RequestId, r.HelpdeskId, r.QueueId, 0) > 0  
    {2} 
    {3}
    {4}
    {5}
    {6}
    {7}
    {8}
    {9}
    {10}
    {11}
    {12}
ORDER BY 
    r.CreatedOn DESC";

        /// <summary>
        /// The query to get requests.
        /// </summary>
        private const string RetrieveQueryRequests = @"
DECLARE @AccessibleRequests TABLE
(RequestId  UNIQUEIDENTIFIER, 
 Accessible TINYINT
);

CREATE Table #MatchedRequests
(RequestId  UNIQUEIDENTIFIER, CreatedOn DateTime
);

{0}

INSERT INTO #MatchedRequests
(RequestId, CreatedOn
)
SELECT
r.RequestId,
r.CreatedOn
FROM Request r WITH(NOLOCK)
{2}
INNER JOIN Customer c WITH(NOLOCK) ON c.CustomerId = r.CustomerId
LEFT OUTER JOIN Resources resResource WITH(NOLOCK) ON resResource.ResourceId = r.ResourceId
LEFT OUTER JOIN [Queue] q WITH(NOLOCK) ON q.QueueId = r.QueueId
LEFT OUTER JOIN RequestStatus rs WITH(NOLOCK) ON rs.Code = r.RequestStatus 
                                                        AND rs.Deleted = 0x0
WHERE c.deleted = 0x0
{3}
{4}
{5};


INSERT INTO @AccessibleRequests
(RequestId, 
 Accessible
)
SELECT
    {1} 
    r.RequestId, 
    ac.Accessible
FROM #MatchedRequests r WITH(NOLOCK)
{2}
INNER JOIN AccessCheck_Request ac WITH(NOLOCK) ON ac.RequestId = r.RequestId
                                                        AND ac.ResourceID = @LoggedInUserId
WHERE ac.Accessible > 0
{6};

WITH cte_EngRequestBillingRule(RequestId, 
                               EngRequestBillingRuleId, 
                               RequestBillingType, 
                               TrackSLA, 
                               SLARequiredToEnterprise)
     AS (SELECT r.RequestId, 
                ebr.EngRequestBillingRuleId, 
                ebr.RequestBillingType, 
                TrackSLA, 
                SLARequiredToEnterprise
         FROM Request r WITH(NOLOCK)
              INNER JOIN EngRequestBillingRule ebr WITH(NOLOCK) ON r.EngagementId = ebr.EngagementId
                                                                   AND r.RequestType = ebr.RequestType
                                                                   AND ebr.Deleted = 0x0
         UNION
         SELECT r.RequestId, 
                ebr.EngRequestBillingRuleId, 
                RequestBillingType, 
                TrackSLA, 
                SLARequiredToEnterprise
         FROM Request r WITH(NOLOCK)
              INNER JOIN EngRequestBillingRule ebr WITH(NOLOCK) ON r.EngagementId = ebr.EngagementId
                                                                   AND ebr.RequestType IS NULL
                                                                   AND ebr.Deleted = 0x0
                                                                   AND NOT EXISTS
         (
             SELECT TOP 1 1
             FROM EngRequestBillingRule er WITH(NOLOCK)
             WHERE er.EngagementId = ebr.EngagementId
                   AND r.RequestType = er.RequestType
                   AND er.Deleted = 0x0
         )),
     cte_invoiceRequest(RequestId)
     AS (SELECT RequestId
         FROM InvoicedrequestTime WITH(NOLOCK)
         UNION
         SELECT Requestid
         FROM InvoicedProduct WITH(NOLOCK)
         UNION
         SELECT Requestid
         FROM WriteoffRequesttime WITH(NOLOCK)
         UNION
         SELECT Requestid
         FROM WriteoffProduct WITH(NOLOCK)
         UNION
         SELECT RequestId
         FROM RequestTime WITH(NOLOCK))
     SELECT r.RequestId, 
            r.RequestType AS TypeCode, 
            rt.DESCRIPTION AS TypeDescription, 
            r.RequestPriority AS PriorityId, 
            rp.DESCRIPTION AS PriorityDescription, 
            r.RequestStatus AS StatusCode, 
            rs.DESCRIPTION AS StatusDescription, 
            r.RequestNum, 
            r.HelpDeskId, 
            hd.DESCRIPTION AS HelpDeskDescription, 
            r.ResourceId, 
            resass.Name AS ResourceName, 
            resass.FullName AS ResourceFullName, 
            resass.AlternateName AS ResourceAlternateName, 
            r.QueueId, 
            q.QueueName AS QueueName, 
            r.Initiator AS InitiatorId, 
            inires.Name AS InitiatorName, 
            inires.FullName AS InitiatorFullName, 
            inires.AlternateName AS InitiatorAlternateName, 
            r.Product AS ProductId, 
            p.ProductName AS ProductName, 
            r.Cause AS Reason, 
            r.ReferenceNumber, 
            r.Solution AS Resolution, 
            r.DESCRIPTION, 
            r.CreatedBy AS CreatedById, 
            cb.Name AS CreatedByName, 
            cb.FullName AS CreatedByFullName, 
            cb.AlternateName AS CreatedByAlternateName, 
            r.CreatedOn, 
            r.UpdatedBy AS UpdatedById, 
            ub.Name AS UpdatedByName, 
            ub.FullName AS UpdatedByFullName, 
            ub.AlternateName AS UpdatedByAlternateName, 
            r.UpdatedOn, 
            c.CustomerId, 
            c.Name AS CustomerName, 
            c.FullName AS CustomerFullName, 
            c.AlternateName AS CustomerAlternateName, 
            e.EngagementId, 
            e.Name AS EngagementName, 
            e.FullName AS EngagmentFullName, 
            e.AlternateName AS EngagementAlternateName,
            CASE
                WHEN r.RequestStatus IN('CAN', 'CLO', 'CPV', 'REJ')
                     OR r.[Suspend] = 1
                THEN CAST(0 AS BIT)
                ELSE CAST(1 AS BIT)
            END AS IsOpen, 
            ISNULL(e.AllowHDOverride, 1) AS AllowHelpDeskOverride, 
            er.RequestBillingType AS BillingType, 
            rbt.DESCRIPTION AS BillingTypeDescription, 
            ER.TrackSLA AS TrackSLA, 
            ER.SLARequiredToEnterprise AS SLARequired, 
            re.EntityId AS ProjectId, 
            proj.Name AS ProjectName, 
            proj.FullName AS ProjectFullName, 
            proj.AlternateName AS ProjectAlternateName,
            ISNULL(ree.Existed, CAST(0 AS BIT)) AS ExistInRelatedEntities,
            CASE
                WHEN ctei.RequestId IS NULL
                THEN CAST(0 AS BIT)
                ELSE CAST(1 AS BIT)
            END AS InvoiceOrTimeExists, 
            ISNULL(ac.Accessible, 0) AS LoggedInUserAccess, 
            dbo.F_CheckTimeEntryStatus(r.RequestType, r.RequestStatus, @LoggedInUserId) AS CanBookTime, 
            hd.[Description] AS HelpDeskName, 
            ISNULL(inicon.Name, inires.Name) AS InitiatorName, 
            ISNULL(inires.FullName, inires.FullName) AS InitiatorFullName, 
            ISNULL(inires.AlternateName, '') AS InitiatorAlternateName,
            CASE
                WHEN inicon.ContactId IS NULL
                THEN CAST(0 AS BIT)
                ELSE CAST(1 AS BIT)
            END AS IsInitiatorContact, 
            CASE
                WHEN cbcon.ContactId IS NULL
                THEN CAST(0 AS BIT)
                ELSE CAST(1 AS BIT)
            END IsCreatedByContact,
            CASE
                WHEN ubcon.ContactId IS NULL
                THEN CAST(0 AS BIT)
                ELSE CAST(1 AS BIT)
            END IsUpdatedByContact,
            p.ProductName AS ProductName,
            CASE
                WHEN r.RequestType = 'PR'
                THEN opptype.DESCRIPTION
                ELSE rqcat.DESCRIPTION
            END AS RequestCategoryName, 
            rqsubcat.DESCRIPTION AS RequestSubCategoryName, 
            resp.Name AS ResponsibleName, 
            resp.FullName AS ResponsibleFullName, 
            resp.AlternateName AS ResponsibleAlternateName, 
            proj.Name AS ProjectName, 
            Proj.FullName AS ProjectFullName, 
            proj.AlternateName AS ProjectAlternateName, 
            r.RequestCategory AS RequestCategoryId, 
            rc.[Description] AS RequestCategoryDescription, 
            r.RequestSubCategory AS RequestSubCategoryId, 
            rsc.[Description] AS RequestsSubCategoryDescription, 
            r.ProductBilled, 
            r.DateRequired, 
            r.CreatedTimezone, 
            r.ParentRequestId, 
            pr.RequestNum AS ParentRequestNum, 
            r.SplitBillPercent, 
            r.InvoicedQuantity, 
            r.Responsible AS ResponsibleId, 
            resp.Name AS ResponsibleName, 
            resp.FullName AS ResponsibleFullName, 
            resp.AlternateName AS ResponseAlternateName, 
            r.EstimatedHours, 
            r.ServicesCost AS ServiceCost, 
            r.ProductCost, 
            r.ExpenseCost,
            r.Quantity,
            r.RequestTemplateId,
            ISNULL(rte.TemplateName, '') AS RequestTemplateName,
            rt.EnableResDemandInfo AS EnableResourceDemandInformation,
            r.Suspend AS Suspended
     FROM Request r WITH(NOLOCK)
          {2}
          INNER JOIN @AccessibleRequests ac ON ac.RequestId = R.RequestId
          INNER JOIN Engagement e WITH(NOLOCK) ON r.EngagementId = e.EngagementId
          LEFT OUTER JOIN cte_EngRequestBillingRule er WITH(NOLOCK) ON er.RequestId = r.RequestId
          LEFT OUTER JOIN RequestBillingType rbt WITH(NOLOCK) ON er.RequestBillingType = rbt.RequestBillingType
          LEFT OUTER JOIN Request pr WITH(NOLOCK) ON r.ParentRequestId = pr.RequestId
          LEFT OUTER JOIN RequestEntity re WITH(NOLOCK) ON re.RequestId = r.RequestId
                                                           AND re.RequestEntityType = 'P'
                                                           AND re.ACTION = 'R'
          LEFT OUTER JOIN Resources cb WITH(NOLOCK) ON r.CreatedBy = cb.ResourceId
          LEFT OUTER JOIN Resources ub WITH(NOLOCK) ON r.UpdatedBy = ub.ResourceId
          LEFT OUTER JOIN Contact cbcon WITH(NOLOCK) ON r.CreatedBy = cbcon.ContactId
          LEFT OUTER JOIN Contact ubcon WITH(NOLOCK) ON r.UpdatedBy = ubcon.ContactId
          LEFT OUTER JOIN Customer c WITH(NOLOCK) ON r.CustomerId = c.CustomerId
          LEFT OUTER JOIN RequestPriority rp WITH(NOLOCK) ON r.RequestPriority = rp.Code
          LEFT OUTER JOIN Helpdesk hd WITH(NOLOCK) ON r.HelpDeskId = hd.HelpDeskId
          LEFT OUTER JOIN Resources resass WITH(NOLOCK) ON r.ResourceId = resass.ResourceId
          LEFT OUTER JOIN Resources resp WITH(NOLOCK) ON r.Responsible = resp.ResourceId
          LEFT OUTER JOIN QUEUE q WITH(NOLOCK) ON r.QueueId = q.QueueId
          LEFT OUTER JOIN Contact inicon WITH(NOLOCK) ON r.Initiator = inicon.ContactId
          LEFT OUTER JOIN Resources inires WITH(NOLOCK) ON r.Initiator = inires.ResourceId
          LEFT OUTER JOIN [Product] p WITH(NOLOCK) ON r.Product = p.ProductId
          LEFT OUTER JOIN RequestCategory rqcat WITH(NOLOCK) ON r.RequestCategory = rqcat.Code
          LEFT OUTER JOIN OpportunityType opptype WITH(NOLOCK) ON r.RequestCategory = opptype.Code
          LEFT OUTER JOIN RequestSubCategory rqsubcat WITH(NOLOCK) ON r.RequestSubCategory = rqsubcat.Code
          LEFT OUTER JOIN Project proj WITH(NOLOCK) ON re.EntityId = proj.ProjectId
          LEFT OUTER JOIN RequestType rt WITH(NOLOCK) ON r.RequestType = rt.Code
          LEFT OUTER JOIN RequestStatus rs WITH(NOLOCK) ON r.RequestStatus = rs.Code
          LEFT OUTER JOIN cte_invoiceRequest ctei WITH(NOLOCK) ON ctei.RequestId = r.RequestId
          LEFT OUTER JOIN RequestCategory rc WITH(NOLOCK) ON rc.Code = r.RequestCategory
          LEFT OUTER JOIN RequestSubCategory rsc WITH(NOLOCK) ON rsc.Code = r.RequestSubCategory
          LEFT OUTER JOIN RequestTemplateSettings rte WITH(NOLOCK) ON rte.RequestTemplateId = r.RequestTemplateId
          OUTER APPLY (
             SELECT TOP 1 CAST(1 AS BIT) AS Existed
             FROM RequestEntity re WITH(NOLOCK)
             WHERE re.RequestId = r.RequestId) AS ree
     {6};

--Request Demand
DECLARE @UnitUsed AS VARCHAR(1);

SELECT @UnitUsed = dbo.F_GetEntityUnitUsedByResource(@LoggedInUserId, 'RQD');

SELECT DISTINCT 
       rd.RequestDemandId, 
       rd.RequestId, 
       rd.ResourceId, 
       rd.WorkgroupId, 
       rd.FunctionId, 
       rd.StartDate, 
       rd.EndDate,
       CASE
           WHEN @UnitUsed = 'D'
           THEN rd.EffortDays
           WHEN @UnitUsed = 'F'
           THEN rd.EffortFTE
           WHEN @UnitUsed = 'H'
           THEN rd.Effort
       END Effort, 
       rd.CreatedOn, 
       rd.CreatedBy, 
       rd.UpdatedOn, 
       rd.UpdatedBy, 
       rd.ResPlanningUpdated AS ResourcePlanningUpdated, 
       rd.Softbooked, 
       rd.UpdateAvailability, 
       rd.ShowOnTimesheet, 
       rd.ConversionToDay, 
       rd.WorkingDays, 
       rd.Effort EffortHours, 
       r.Name ResourceName, 
       r.AlternateName ResourceAlternateName, 
       w.Name WorkgroupName, 
       w.AlternateName WorkgroupAlternateName, 
       f.Name FunctionName,
       CASE
           WHEN l.RequestDemandSourceLinkId IS NOT NULL
           THEN CAST(1 AS BIT)
           ELSE CAST(0 AS BIT)
       END IsLinkedToFundingSource, 
       cb.Name CreatedByName, 
       cb.AlternateName CreatedByAlternateName, 
       ub.Name UpdatedByName, 
       ub.AlternateName UpdatedByAlternateName, 
       rq.RequestNum AS RequestNumber
FROM RequestDemand rd WITH(NOLOCK)
     INNER JOIN @AccessibleRequests ac ON ac.RequestId = rd.RequestId
     INNER JOIN Workgroup w WITH(NOLOCK) ON rd.WorkgroupId = w.WorkgroupId
     INNER JOIN Request rq WITH(NOLOCK) ON rd.RequestId = rq.RequestId
     LEFT OUTER JOIN Resources r WITH(NOLOCK) ON rd.ResourceId = r.ResourceId
     LEFT OUTER JOIN FunctionDescription f WITH(NOLOCK) ON rd.FunctionId = F.FunctionId
     LEFT JOIN IP_RequestDemandSourceLink l WITH(NOLOCK) ON rd.RequestDemandId = l.RequestDemandId
     LEFT OUTER JOIN Resources cb WITH(NOLOCK) ON rd.CreatedBy = cb.ResourceId
     LEFT OUTER JOIN Resources ub WITH(NOLOCK) ON rd.UpdatedBy = ub.ResourceId
ORDER BY rd.RequestId;

--Knowledge Items
     {7};
";

        /// <summary>
        /// Where clause to get requests by the contact id.
        /// </summary>
        private const string WhereForContactId = " AND r.Initiator = @EntityId ";

        /// <summary>
        /// Where clause to get requests by the customer id.
        /// </summary>
        private const string WhereForCustomerId = " AND r.CustomerId = @EntityId ";

        /// <summary>
        /// Where clause to get requests by the engagement id.
        /// </summary>
        private const string WhereForEngagementId = " AND r.EngagementId = @EntityId ";

        /// <summary>
        /// Where clause to get requests by the parent request id.
        /// </summary>
        private const string WhereForParentRequestId = " AND r.ParentRequestId = @EntityId ";

        /// <summary>
        /// Where clause to get requests by the product id.
        /// </summary>
        private const string WhereForProductId = " AND r.Product = @EntityId ";

        /// <summary>
        /// Where clause to get requests by the request entity id, such as project or task id.
        /// </summary>
        private const string WhereForRequestEntity = " AND re.EntityId = @EntityId AND re.RequestEntityType = '{0}' {1}";

        /// <summary>
        /// And clause to get project specific requests from request entity.
        /// </summary>
        private const string AndForProjectProfileRequestEntity = " AND UPPER(re.ACTION) = 'R'";

        /// <summary>
        /// Filters requests for those that are closed.
        /// </summary>
        private readonly string StatusFilterClosed = " AND (r.RequestStatus IN ( 'CAN', 'CLO', 'CPV', 'REJ') OR r.[Suspend] = 1)";

        /// <summary>
        /// Filters requests for those that are open.
        /// </summary>
        private readonly string StatusFilterOpen = " AND (r.RequestStatus NOT IN ( 'CAN', 'CLO', 'CPV', 'REJ') AND ISNULL(r.[Suspend], 0) = 0)";

        /// <summary>
        /// Statuses to exclude.
        /// </summary>
        private const string ExcludedStatusFilter = " AND r.RequestStatus NOT IN @ExcludedStatuses ";

        /// <summary>
        /// Filter by request statuses.
        /// </summary>
        private const string StatusFilter = " AND r.RequestStatus IN @Statuses ";

        /// <summary>
        /// Filter by request types.
        /// </summary>
        private const string TypeFilter = " AND r.RequestType IN @Types ";

        /// <summary>
        /// Filter by excluded types.
        /// </summary>
        private const string ExcludedTypeFilter = " AND r.RequestType NOT IN @ExcludedTypes ";

        /// <summary>
        /// The default ordering.
        /// </summary>
        private const string DefaultOrder = " ORDER BY r.CreatedOn DESC ";

        /// <summary>
        /// Join to the request entity table, used to filter by the related entity.
        /// </summary>
        private const string JoinForRequestEntity = " INNER JOIN RequestEntity re WITH(NOLOCK) ON re.RequestId = r.RequestId ";

        /// <summary>
        /// Filter to the requests of the logged in user.
        /// </summary>
        private const string MyRequestsFilter = " AND r.ResourceId = @LoggedInUserId";

        /// <summary>
        /// Filter to a given queue.
        /// </summary>
        private const string RequestQueueFilter = " AND q.QueueId = @RequestQueueId";

        /// <summary>
        /// The repository that deals with knowledge items.
        /// </summary>
        private readonly IKnowledgeItemsQueryProvider _knowledgeManagementQueryProvider;

        /// <summary>
        /// The join clause on attachments to users relevant requests.
        /// </summary>
        private const string AttachmentsAccessibleInnerJoin = " INNER JOIN @AccessibleRequests ac ON ac.RequestId ";

        /// <summary>
        /// Statuses that are closed.
        /// </summary>
        private const string ClosedStatuses = " 'CAN', 'CLO', 'CPV', 'REJ'";

        /// <summary>
        /// Instantiate a new instance of <see cref="RequestQueryProvider" />.
        /// </summary>
        /// <param name="knowledgeManagementQueryProvider">The repository that deals with
        /// knowledge items.</param>
        public RequestQueryProvider(IKnowledgeItemsQueryProvider knowledgeManagementQueryProvider)
        {
            // The provider is used only later, when GetRetrievalRequestsQuery builds the knowledge
            // items part of its batch. Rejecting null here makes a missing dependency fail when
            // the object is created, instead of failing on the first multi-request retrieval.
            // Because of this check, code that reads the field later can rely on it being set.
            if (knowledgeManagementQueryProvider == null)
            {
                // The parameter name is written as a literal, so renaming the constructor
                // parameter means this string has to be changed by hand to keep the exception
                // accurate.
                throw new ArgumentNullException("knowledgeManagementQueryProvider");
            }

            // The field is readonly and is set only here, so it keeps pointing at the same
            // provider for the lifetime of this object. GetRetrievalRequestsQuery passes it the
            // entity name "Request" and a join fragment on @AccessibleRequests, and it inserts
            // whatever text comes back as the last statement of the batch.
            _knowledgeManagementQueryProvider = knowledgeManagementQueryProvider;
        }

        /// <summary>
        /// Gets the SQL that will get related contracts for a request.
        /// </summary>
        /// <returns>The SQL related contracts for a request.</returns>
        public string GetRelatedContractsQuery()
        {
            // Returns the contracts text unchanged. The caller binds @RequestId and @ResourceId. A
            // contract is returned only when a RequestEntity row links it to the request with type
            // 'E' and action 'C', it is not deleted, and AccessCheck_Engagement marks it
            // accessible to the given resource. Manager, help desk and status are inner joins, so
            // an engagement without a matching row in any of those tables is left out. Rows come
            // newest first by CreatedOn.
            return RelatedContractsQuery;
        }

        /// <summary>
        /// Gets the SQL that will get related tasks for a request.
        /// </summary>
        /// <returns>The SQL related tasks for a request.</returns>
        public string GetRelatedTasksQuery()
        {
            // Returns the related tasks batch unchanged. It needs @RequestId, @ResourceId,
            // @MTKFeature, @VPJFeature and @EPJFeature bound. First it collects the undeleted
            // tasks linked to the request with type 'T' and action 'C'. It keeps the tasks the
            // resource is assigned to, or can reach through summary-task, manage, co-manage,
            // billing office or availability rules that the feature flags switch on. It then loops
            // over the remaining tasks one at a time, keeping those whose OBS projects display
            // sub-projects to a managing resource. The final inner join on ManageMember gives one
            // row per manager row of each task's project, latest PlannedFinish first.
            return RelatedTasksQuery;
        }

        /// <summary>
        /// Returns the SQL that retrieves request status.
        /// </summary>
        /// <returns>The SQL that retrieves request status.</returns>
        public string GetRequestWorkflowStatus()
        {
            // Returns the status batch unchanged; only @RequestId is bound. If the request has an
            // uncompleted workflow process instance, the status is that process definition's id
            // cast to text plus its name. Otherwise the WFGetMatchingStateDefinition procedure
            // picks a state definition, and the step whose code equals the request status supplies
            // the values, with empty strings when no step matches. Both branches return the
            // columns StatusId and StatusName, so one mapping reads either result. The instance is
            // read by a scalar subquery, so more than one uncompleted instance for a request
            // raises an error.
            return RequestWorkflowStatus;
        }

        public string GetRetrievalRequestQuery(RequestFilter filter)
        {
            // Checked before any property is read, because every argument of the format call below
            // dereferences the filter.
            if (filter == null)
            {
                // Throws with the parameter name as a literal, matching the other null checks in
                // this class.
                throw new ArgumentNullException("filter");
            }

            // Trace: with EntityType Project, Open true and a non-empty Types list, {1} adds the
            // RequestEntity join, {2} becomes " AND re.EntityId = @EntityId AND
            // re.RequestEntityType = 'P'  AND UPPER(re.ACTION) = 'R'", {10} adds the open filter
            // and {11} adds "IN @Types". For Task the type is 'T' and there is no action
            // condition. EntityType holds one value, so at most one entity filter is emitted.
            // Lists that are null or empty add no clause. If Open is neither true nor false (for
            // example null), {10} stays empty. ClosedStatuses fills {0} for the IsOpen column, so
            // it has to list the same four codes as the open and closed filters.
            return string.Format(
                RetrievalQuery,
                ClosedStatuses,
                filter.EntityType == RequestFilterEntityType.Project || filter.EntityType == RequestFilterEntityType.Task ? JoinForRequestEntity : string.Empty, /* Join with request entity */
                filter.EntityType == RequestFilterEntityType.Project || filter.EntityType == RequestFilterEntityType.Task ?
                    string.Format(WhereForRequestEntity, filter.EntityType == RequestFilterEntityType.Project ? "P" : "T", filter.EntityType == RequestFilterEntityType.Project ? AndForProjectProfileRequestEntity : string.Empty) :
                    string.Empty, /* Filter for Request Entity */
                filter.EntityType == RequestFilterEntityType.Engagement ? WhereForEngagementId : string.Empty, /* Filter for engagement Id */
                filter.EntityType == RequestFilterEntityType.Customer ? WhereForCustomerId : string.Empty, /* Filter for customer id */
                filter.EntityType == RequestFilterEntityType.Contact ? WhereForContactId : string.Empty, /* Filter for Contact Id */
                filter.EntityType == RequestFilterEntityType.Product ? WhereForProductId : string.Empty, /* Filter for Product Id */
                filter.EntityType == RequestFilterEntityType.ParentRequest ? WhereForParentRequestId : string.Empty, /* Filter for Parent Request Id */
                filter.Statuses != null && filter.Statuses.Any() ? StatusFilter : string.Empty, /* Filter by statuses */
                filter.ExcludedStatuses != null && filter.ExcludedStatuses.Any() ? ExcludedStatusFilter : string.Empty, /* Filter by excluded statuses */
                filter.Open == true ? StatusFilterOpen : filter.Open == false ? StatusFilterClosed : string.Empty, /* Filter open and closed */
                filter.Types != null && filter.Types.Any() ? TypeFilter : string.Empty, /* Filter by type */
                filter.ExcludedTypes != null && filter.ExcludedTypes.Any() ? ExcludedTypeFilter : string.Empty /* Filter by excluded types */);

        }

        /// <summary>
        /// Gets the SQL to get a set of requests.
        /// </summary>
        /// <param name="filter">Filter for the data loaded.</param>
        /// <returns>the SQL to get a set of requests.</returns>
        public string GetRetrievalRequestsQuery(IRequestFilter filter)
        {
            // Checked first, because every placeholder value below calls a method or reads a
            // property on the filter.
            if (filter == null)
            {
                // Throws with the parameter name as a literal, the same way as the other null
                // checks here.
                throw new ArgumentNullException("filter");
            }

            // Recent-items mode applies only when IntersectRecent is set and IntersectMyRequests
            // is not, so the my-requests filter wins when both are set. Both true gives false and
            // no recent join. IntersectRecent alone gives true. IntersectMyRequests alone gives
            // false with the my-requests filter. The flag then controls three placeholders, the
            // fetch, the join and the order, so they are switched on or off together.
            var isRecent = !filter.IntersectMyRequests && filter.IntersectRecent;

            // Fills eight placeholders. {0} (recent fetch for "REQ" items) runs before the
            // matching insert. {2}, the recent join on r.RequestId, is used in three places: the
            // match, the access check and the final select. {3}, {4} and {5} narrow the match, and
            // {4} needs @RequestQueueId bound. The text from GetTopRecords sits between SELECT and
            // the columns of the access insert, and {6} orders both that insert and the final
            // select, so with DefaultOrder a TOP keeps the newest accessible matches. The join
            // fragment passed for {7} ends after "ac.RequestId", so the attachments SQL completes
            // the condition and has to run in this same batch, which declares @AccessibleRequests.
            // Result sets come back in order: requests, demand rows, then attachments.
            return string.Format(
                RetrieveQueryRequests,
                isRecent ? filter.GetRecentAccessFetch(new[] { "REQ" }) : string.Empty,
                filter.GetTopRecords(),
                isRecent ? filter.GetRecentAccessJoin("r.RequestId") : string.Empty,
                filter.IntersectMyRequests ? MyRequestsFilter : string.Empty,
                filter.RequestQueueId == null ? string.Empty : RequestQueueFilter,
                filter.GetFilterSql(),
                isRecent ? filter.GetRecentItemOrder() : DefaultOrder,
                _knowledgeManagementQueryProvider.GetRetrievalAttachmentsQuery("Request", AttachmentsAccessibleInnerJoin));
        }
    }
}
