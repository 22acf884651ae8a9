' Supplies lookup data for knowledge-management records: a sorted list of entity types a user may
' pick, a search over the records of one chosen type, and the display caption of a single record.
' The type list produces strings such as Customer or Task, and _getKMEntityEntries matches them
' against its Case labels. Caption lookup lowercases its type and also accepts any plain table
' name. Each query is built as SQL text with ? placeholders and run through a new DBAccess that a
' Finally block disposes. The attachment and version caption lookups first read a ReferenceTable,
' ReferenceId and ProjectId row, then pass those values to the type-based caption lookup.
Option Strict On
Option Explicit On
Imports Albezo.CommonServices.Cryptography
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports System.Text
Imports System.Text.RegularExpressions
Imports Albezo.CommonServices.MemCache

Namespace BusinessServices.KnowledgeManagement
''' <summary>
''' Each public method passes its arguments to a private method of the same name with a leading
''' underscore. The class holds no fields, so calls share no state, and each query method opens and
''' disposes its own DBAccess.
''' </summary>
Public Class KnowledgeManagementEntity
    ''' <summary>
    ''' Returns a DataSet holding one table, EntityType, with string columns Entity and
    ''' EntityDescription. hcolStrings supplies labels by numeric key; hcolCaption supplies the
    ''' Product, Customer, Resource and Engagement captions.
    ''' </summary>
    Function getKMEntities(ByVal sResourceID As String, ByVal hcolStrings As Hashtable, ByVal hcolCaption As Hashtable) As DataSet
        Return _getKMEntities(sResourceID, hcolStrings, hcolCaption)
    End Function
    ''' <summary>
    ''' sEntityType should equal one of the Entity values produced by getKMEntities. sInput is the
    ''' search text, and sResourceId is the GUID string of the user whose access rules filter the
    ''' rows.
    ''' </summary>
    Function getKMEntityEntries(ByVal sEntityType As String, ByVal sResourceId As String, ByVal sInput As String) As DataSet
        Return _getKMEntityEntries(sEntityType, sResourceId, sInput)
    End Function
    ''' <summary>
    ''' Only the two portfolio metric types read sProjectId, where it supplies the portfolio item
    ''' id. Every other type ignores it, so the empty default is enough for them.
    ''' </summary>
    Function getEntityCaption(ByVal sEntityType As String, ByVal sEntityId As String, Optional ByVal sProjectId As String = "") As String
        Return _getEntityCaption(sEntityType, sEntityId, sProjectId)
    End Function
    ''' <summary>
    ''' Finds the record an attachment refers to and returns that record's caption.
    ''' </summary>
    Function getEntityCaption(ByVal sAttachmentId As String) As String
        Return _getEntityCaption(sAttachmentId)
    End Function
    ''' <summary>
    ''' Works like the attachment overload, but resolves the reference through a version row
    ''' instead.
    ''' </summary>
    Function getEntityCaptionByVersion(ByVal sVersionID As String) As String
        Return _getEntityCaptionByVersion(sVersionID)
    End Function

    ''' <summary>
    ''' Builds the type list in memory without a database query. A gated entry is added only when
    ''' CheckFeature returns True for its feature code and sResourceID. The remaining entries are
    ''' added for every caller.
    ''' </summary>
    Private Function _getKMEntities(ByVal sResourceID As String, ByVal hcolStrings As Hashtable, ByVal hcolCaption As Hashtable) As DataSet

        Dim dsEntity As New DataSet
        Dim colType As DataTable = Nothing
        Dim colTypeName As New DataColumn
        Dim drType As DataRow

        Dim sProduct As String
        Dim sCustomer As String
        Dim sResource As String
        Dim sEngagement As String

        ' CStr of a missing key gives Nothing rather than an exception. The hcolStrings lookups
        ' below call ToString instead, so every key they use must be present, or a
        ' NullReferenceException ends the method.
        sProduct = CStr(hcolCaption("Product"))
        sCustomer = CStr(hcolCaption("Customer"))
        sResource = CStr(hcolCaption("Resource"))
        sEngagement = CStr(hcolCaption("Engagement"))

        Try

            'Declaring the DataTable for Entity related information
            colType = New DataTable("EntityType")

            'Declaring the DataColumns for Entity 
            colTypeName.DataType = System.Type.GetType("System.String")
            ' Both columns are typed String, so every Entity and EntityDescription value is stored
            ' as text.
            colTypeName.ColumnName = "Entity"

            colType.Columns.Add(colTypeName)

            ' A fresh DataColumn is required because one column instance can belong to only one
            ' table and cannot be added to it twice.
            colTypeName = New DataColumn
            colTypeName.DataType = System.Type.GetType("System.String")
            colTypeName.ColumnName = "EntityDescription"

            colType.Columns.Add(colTypeName)

            '----------------- ALl ----------------
            drType = colType.NewRow
            ' This row is added before any feature check, so it is present even when the user
            ' holds none of the gated features.
            drType("Entity") = String.Empty
            drType("EntityDescription") = hcolStrings("63589").ToString
            colType.Rows.Add(drType)

            'Campaign
            If Albezo.CommonServices.CPFeatures.CheckFeature(sResourceID, "VCP", False, True) = True Then
                drType = colType.NewRow
                drType("Entity") = "Campaign"
                drType("EntityDescription") = hcolStrings("97819").ToString
                colType.Rows.Add(drType)
            End If

            'Customer
            If Albezo.CommonServices.CPFeatures.CheckFeature(sResourceID, "VCC", False, True) = True Then
                drType = colType.NewRow
                drType("Entity") = "Customer"
                ' Customer, Engagement, Product and Resource take their descriptions from
                ' hcolCaption rather than from hcolStrings.
                drType("EntityDescription") = sCustomer
                colType.Rows.Add(drType)
            End If

            'Competitor
            If Albezo.CommonServices.CPFeatures.CheckFeature(sResourceID, "CV", False, True) = True Then
                drType = colType.NewRow
                drType("Entity") = "Competitor"
                drType("EntityDescription") = hcolStrings("97816").ToString
                colType.Rows.Add(drType)
            End If

            'Contact
            If Albezo.CommonServices.CPFeatures.CheckFeature(sResourceID, "VCC", False, True) = True Then
                drType = colType.NewRow
                drType("Entity") = "Contact"
                drType("EntityDescription") = hcolStrings("95890").ToString
                colType.Rows.Add(drType)
            End If

            'Engagement
            If Albezo.CommonServices.CPFeatures.CheckFeature(sResourceID, "VE", False, True) = True Then
                drType = colType.NewRow
                drType("Entity") = "Engagement"
                drType("EntityDescription") = sEngagement
                colType.Rows.Add(drType)
            End If

            'Opportunity
            If Albezo.CommonServices.CPFeatures.CheckFeature(sResourceID, "VO", False, True) = True Then
                drType = colType.NewRow
                drType("Entity") = "Opportunity"
                drType("EntityDescription") = hcolStrings("63225").ToString
                colType.Rows.Add(drType)
            End If

            'Scenario
            If Albezo.CommonServices.CPFeatures.CheckFeature(sResourceID, "ACS", False, True) = True Then
                drType = colType.NewRow
                ' The stored value is CandidateScenario. It must stay identical to the Case label
                ' in _getKMEntityEntries and, once lowercased, to the label in _getEntityCaption.
                drType("Entity") = "CandidateScenario"
                drType("EntityDescription") = hcolStrings("98378").ToString
                colType.Rows.Add(drType)
            End If
            ' Unlike the other scenario types, ProjPortfolioScenario is added without a feature
            ' check.
            drType = colType.NewRow
            drType("Entity") = "ProjPortfolioScenario"
            drType("EntityDescription") = hcolStrings("99125").ToString
            colType.Rows.Add(drType)

            'Product
            If Albezo.CommonServices.CPFeatures.CheckFeature(sResourceID, "VPR", False, True) = True Then
                drType = colType.NewRow
                drType("Entity") = "Product"
                drType("EntityDescription") = sProduct
                colType.Rows.Add(drType)
            End If

            'Project
            drType = colType.NewRow
            ' Project, Request, Resource, ResDemandScenario, ResourceRequest and Task are also
            ' added unconditionally.
            drType("Entity") = "Project"
            drType("EntityDescription") = hcolStrings("98494").ToString
            colType.Rows.Add(drType)

            'Portfolio Items Metrics
            If Albezo.CommonServices.CPFeatures.CheckFeature(sResourceID, "PFV", False, True) = True Then
                drType = colType.NewRow
                drType("Entity") = "PortfolioItemMetrics"
                drType("EntityDescription") = hcolStrings("98614").ToString
                colType.Rows.Add(drType)
            End If

            'Request (time management)
            drType = colType.NewRow
            drType("Entity") = "Request"
            drType("EntityDescription") = hcolStrings("70458").ToString
            colType.Rows.Add(drType)

            'Request Scenario
            If Albezo.CommonServices.CPFeatures.CheckFeature(sResourceID, "ARS", False, True) = True Then
                drType = colType.NewRow
                drType("Entity") = "RequestScenario"
                drType("EntityDescription") = hcolStrings("98379").ToString
                colType.Rows.Add(drType)
            End If

            ' Resource
            drType = colType.NewRow
            drType("Entity") = "Resource"
            drType("EntityDescription") = sResource
            colType.Rows.Add(drType)

            'Demand Scenario
            drType = colType.NewRow
            ' In _getKMEntityEntries this value maps to scenario type DEM, which adds engagement
            ' and opportunity access filters.
            drType("Entity") = "ResDemandScenario"
            drType("EntityDescription") = hcolStrings("98697").ToString
            colType.Rows.Add(drType)

            'Resource Request
            drType = colType.NewRow
            drType("Entity") = "ResourceRequest"
            drType("EntityDescription") = hcolStrings("70035").ToString
            colType.Rows.Add(drType)

            'Portfolio Items RollupMetrics
            If Albezo.CommonServices.CPFeatures.CheckFeature(sResourceID, "PFV", False, True) = True Then
                drType = colType.NewRow
                drType("Entity") = "RollupPortfolioItemMetrics"
                drType("EntityDescription") = hcolStrings("95219").ToString
                colType.Rows.Add(drType)
            End If

            'Task
            drType = colType.NewRow
            drType("Entity") = "Task"
            drType("EntityDescription") = hcolStrings("96302").ToString
            colType.Rows.Add(drType)

            'Workflow AUTOMATION step
            If CPFeatures.CheckFeature(sResourceID, "WFA", False, True) = True Then
                drType = colType.NewRow
                drType("Entity") = "WFStep"
                ' Each Entity value here has a matching branch in _getKMEntityEntries, so a
                ' selected type can be searched directly.
                drType("EntityDescription") = hcolStrings("90302").ToString
                colType.Rows.Add(drType)
            End If

            'only capture tables in dropdown menu that we also support capturing with the XML load process

            dsEntity.Merge(colType.Select("1=1", "Entity ASC"))

            ' Before this return, Select with the always-true filter 1=1 takes every row sorted by
            ' Entity ascending. Merge then copies those rows into dsEntity as a table named
            ' EntityType, so the caller receives the rows alphabetically whatever order they were
            ' added in above.
            Return dsEntity

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Returns rows of one entity type whose searched column contains sInput; every LIKE declares
    ''' ESCAPE '|'. Each ? placeholder takes the parameter at the same position in colParameters, so
    ''' parameter names are only labels, and the order of Add calls must follow the order of ? in
    ''' the SQL text.
    ''' </summary>
    Private Function _getKMEntityEntries(ByVal sEntityType As String, ByVal sResourceId As String, ByVal sInput As String) As DataSet

        Dim dbAccess As New DBAccess
        Dim sbQuery As New StringBuilder
        Dim colParameters As New ArrayList
        ' Only the scenario branch sets this value. There it becomes the Scenario.type value and
        ' selects which extra access filters are appended.
        Dim sKeyPrefix As String = String.Empty

        Try
            ' Each Case label is one of the Entity strings that _getKMEntities emits.
            Select Case sEntityType
                Case "Customer"
                    ' A customer is returned when the access function marks it accessible and the
                    ' user created it, it is available to all, or CustomerAvailableTo lists the
                    ' user. Its name, alternate name or user-defined id must also match.
                    sbQuery.Append("SELECT DISTINCT c.CustomerId, c.Name, c.AlternateName ")
                    sbQuery.Append("FROM Customer c WITH (NOLOCK) ")
                    sbQuery.Append("CROSS APPLY FT_AccessCheckResourceToCustomer(? ,c.CustomerId) f  ")
                    sbQuery.Append("WHERE f.Accessible = 0x1 ")
                    'BEGIN: Added code for TQ510018
                    sbQuery.Append("AND (c.CreatedBy = ? OR c.AvailableToAll = 0x1 OR ")
                    sbQuery.Append("(EXISTS(SELECT top 1 1 FROM CustomerAvailableTo CA WITH (NOLOCK) WHERE CA.ResourceId = ? AND CA.CustomerId = C.CustomerId))) ")
                    'END: Added code for TQ510018
                    sbQuery.Append("AND ((c.Name) like ? ESCAPE '|' OR ")
                    sbQuery.Append("(c.AlternateName) like ? ESCAPE '|' OR ")
                    sbQuery.Append("(c.UserDefinedCustomerId) like ? ESCAPE '|' ) ")
                    sbQuery.Append("AND c.Deleted = 0x0 ORDER BY c.Name")

                    ' The same resource id fills three GUID parameters because the query refers to
                    ' the user three times: in the access function, as creator, and in
                    ' CustomerAvailableTo.
                    With colParameters
                        .Add(New CPDBParameter("@UserId", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@ResourceId", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
                        .Add(New CPDBParameter("@AlternateName", DbType.String, "%" & sInput & "%"))
                        ' Only a leading % is added here, so the user-defined id must end with
                        ' sInput. For sInput 123, the pattern %123 matches A-0123 but not 1234,
                        ' while the name patterns %123% match both.
                        .Add(New CPDBParameter("@UserDefinedCustomerId", DbType.String, "%" & sInput))
                    End With
                Case "Contact"
                    ' A contact is filtered by access to its parent customer, then by the same
                    ' availability rules as a customer, with a contains match on Name only.
                    sbQuery.Append("SELECT c.ContactId, c.Name FROM Contact c WITH (NOLOCK) ")
                    sbQuery.Append("CROSS APPLY FT_AccessCheckResourceToCustomer(? ,c.CustomerId) f  ")
                    sbQuery.Append("WHERE f.Accessible=0x1 ")
                    sbQuery.Append("AND (exists (SELECT top 1 1 FROM ContactAvailableTo ca WITH (NOLOCK) WHERE ")
                    sbQuery.Append("c.ContactId= ca.ContactId and ca.ResourceId = ?) or c.CreatedBy = ? or c.AvailableToAll =0x1 ) ")
                    sbQuery.Append("AND ((c.Name) like ? ESCAPE '|' ) ")
                    sbQuery.Append("AND c.Deleted = 0x0 ORDER BY c.Name")

                    ' The order follows the SQL: access function, ContactAvailableTo, CreatedBy,
                    ' then Name. ResourceId therefore comes before CreatedBy here, the reverse of
                    ' the Customer branch.
                    With colParameters
                        .Add(New CPDBParameter("@UserId", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@ResourceId", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
                    End With
                Case "Engagement"
                    ' An engagement must pass the availability test, match on name or alternate
                    ' name, not be deleted, pass the engagement access function, and have a
                    ' MainEngagementId equal to the last parameter.
                    sbQuery.Append("Select en.EngagementId, en.Name, en.AlternateName From Engagement en  WITH (NOLOCK) ")
                    sbQuery.Append("CROSS APPLY FT_AccessCheckResourceToEngagement(?,en.EngagementId) f ")
                    sbQuery.Append("Where (exists (Select top 1 1 ")
                    sbQuery.Append("From EngagementAvailableTo ea WITH (NOLOCK) Where en.EngagementId= ea.EngagementId and ea.ResourceId=?) or en.AvailableToAll=0x1 ")
                    sbQuery.Append("Or en.CreatedBy=?) ")
                    sbQuery.Append("AND ((en.Name) like ? ESCAPE '|' OR ")
                    sbQuery.Append("(en.AlternateName) like ? ESCAPE '|' ) ")
                    sbQuery.Append("And en.deleted=0x0 AND ")
                    sbQuery.Append("f.Accessible = 0x1 AND ")
                    sbQuery.Append("EN.MainEngagementId=? Order By en.Name ")
                    With colParameters
                        .Add(New CPDBParameter("@UserId", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@ResourceId", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
                        .Add(New CPDBParameter("@AlternateName", DbType.String, "%" & sInput & "%"))
                        ' This sixth parameter feeds MainEngagementId = ?. It is a constant GUID,
                        ' not derived from sResourceId or sInput.
                        .Add(New CPDBParameter("@EngId", DbType.Guid, Utility.GetGUID("{00000000-0000-0000-0000-000000000000}")))
                    End With
                Case "Opportunity"
                    ' An opportunity is kept only if its customer is accessible to the user and
                    ' the billing office condition on the next line holds.
                    sbQuery.Append("select o.OpportunityId,o.Name from opportunity o WITH (NOLOCK) ")
                    sbQuery.Append("CROSS APPLY FT_AccessCheckResourceToCustomer(? ,o.CustomerId) f  ")
                    sbQuery.Append("where f.Accessible = 0x1 ")
                    ' AND binds tighter than OR in SQL, so this reads as (office set and office
                    ' accessible) or office null. An opportunity without a billing office skips
                    ' that check.
                    sbQuery.Append("AND (o.BillingOfficeId IS NOT NULL AND dbo.F_AccessCheckBillingOffice(?, o.BillingOfficeId, 0) = 0x1 OR o.BillingOfficeId IS NULL) ")
                    sbQuery.Append("AND (exists (select om.OpportunityId from opportunitymembers om WITH (NOLOCK) where ")
                    sbQuery.Append("o.OpportunityId= om.OpportunityId and om.resourceid = ?) or ")
                    'Below is the temporary solution to fix a reported problem and a related problem TQ429339
                    'An opportunity should be retrieved if it is available to all users, it is created by that users or the user has membership in the project, the following statement include the search referred by the problem above
                    sbQuery.Append("o.createdby = ? or AvailableToAll = 0x1) ")
                    ' Within the group that opens before exists, membership, creation or
                    ' AvailableToAll each admit the row. The name match then applies on top of
                    ' that group.
                    sbQuery.Append("AND ((o.Name) like ? ESCAPE '|' ) ")
                    sbQuery.Append("and o.deleted =0x0 order by o.name")

                    ' Four GUID parameters carry the same id, in the order the SQL uses it:
                    ' customer access, billing office access, membership, then creator.
                    With colParameters
                        .Add(New CPDBParameter("@UserId1", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@UserId2", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@ResourceId", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
                    End With

                Case "Resource"
                    ' The first half lists resources with a current (historical=0) membership in a
                    ' workgroup that FT_GetAccessibleWorkGroups returns for the user. The second
                    ' half adds the user's own row, so users find themselves by name even without
                    ' such a membership. UNION drops the duplicate when both halves return the
                    ' same row.
                    sbQuery.Append("select resourceid,name,alternatename from resources r WITH (NOLOCK) where ")
                    sbQuery.Append("exists (select top 1 historical from workgroupmember wm WITH (NOLOCK) where r.resourceid=wm.resourceid and historical=0 ")
                    sbQuery.Append("and workgroupid in (select workgroupid from dbo.FT_GetAccessibleWorkGroups(?, 1, 0, 0, null))) ")
                    sbQuery.Append("AND ((Name) like ? ESCAPE '|' OR ")
                    sbQuery.Append("(AlternateName) like ? ESCAPE '|' ) ")
                    sbQuery.Append("Union ")
                    sbQuery.Append("select resourceid,name,alternatename from Resources r WITH (NOLOCK) where ResourceId=? ")
                    sbQuery.Append("AND ((Name) like ? ESCAPE '|' OR ")
                    sbQuery.Append("(AlternateName) like ? ESCAPE '|' ) ")
                    sbQuery.Append("order by name")

                    ' Six parameters: the first three feed the workgroup half, and the last three
                    ' repeat them for the self half.
                    With colParameters
                        .Add(New CPDBParameter("@ResourceId", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
                        .Add(New CPDBParameter("@AlternateName", DbType.String, "%" & sInput & "%"))
                        .Add(New CPDBParameter("@ResourceId2", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@Name2", DbType.String, "%" & sInput & "%"))
                        .Add(New CPDBParameter("@AlternateName2", DbType.String, "%" & sInput & "%"))
                    End With
                Case "Project"
                    ' Five UNION branches collect projects that the user created, manages,
                    ' co-manages, is listed for in ProjectAvailableTo, or has task assignments in.
                    ' The last two branches also require F_FindResourceFeature to report VPJ for
                    ' the user. UNION removes projects found by more than one branch, and ORDER BY
                    ' sorts the combined result.
                    sbQuery.Append(" SELECT ProjectId, Name, AlternateName FROM Project WITH (NOLOCK) ")
                    sbQuery.Append(" WHERE Deleted = 0x0 AND CreatedBy = ?")
                    sbQuery.Append(" AND ((Name) like ? ESCAPE '|' OR")
                    sbQuery.Append(" (AlternateName) like ? ESCAPE '|' )")
                    sbQuery.Append(" Union")
                    sbQuery.Append(" select p.projectid, p.Name, AlternateName from managemember mm WITH (NOLOCK), project p WITH (NOLOCK) ")
                    sbQuery.Append(" Where p.projectid = mm.projectid")
                    sbQuery.Append(" AND ((Name) like ? ESCAPE '|' OR")
                    sbQuery.Append(" (AlternateName) like ? ESCAPE '|' )")
                    sbQuery.Append(" and mm.resourceid = ?")
                    sbQuery.Append(" and p.deleted = 0x0")
                    sbQuery.Append(" Union")
                    sbQuery.Append(" select p.projectid, p.Name, AlternateName from comanagemember cmm WITH (NOLOCK), project p WITH (NOLOCK) ")
                    sbQuery.Append(" Where p.projectid = cmm.projectid")
                    sbQuery.Append(" and cmm.resourceid = ?")
                    sbQuery.Append(" AND ((Name) like ? ESCAPE '|' OR")
                    sbQuery.Append(" (AlternateName) like ? ESCAPE '|' )")
                    sbQuery.Append(" and p.deleted = 0x0 ")
                    sbQuery.Append(" Union")
                    sbQuery.Append(" select p.ProjectId, p.Name, p.AlternateName FROM Project p WITH (NOLOCK) ")
                    sbQuery.Append(" inner join ProjectAvailableTo pa WITH (NOLOCK) on p.deleted = 0 and p.projectid = pa.projectid ")
                    sbQuery.Append(" and pa.resourceid = ? and dbo.F_FindResourceFeature(?,'VPJ') = 1 ")
                    sbQuery.Append(" where ((p.Name) like ? ESCAPE '|' OR (p.AlternateName) like ? ESCAPE '|' ) ")
                    sbQuery.Append(" Union")
                    sbQuery.Append(" SELECT Distinct p.ProjectId, p.Name, p.AlternateName FROM TaskAssignment ta WITH (NOLOCK) ")
                    sbQuery.Append(" inner join Tasks t WITH (NOLOCK) on ta.deleted = 0 and t.taskid = ta.taskid and t.deleted = 0 ")
                    sbQuery.Append(" inner join Project p WITH (NOLOCK) on p.deleted = 0 and t.projectid = p.projectid and (p.name like ? ESCAPE '|' OR p.AlternateName like ? ESCAPE '|' ) ")
                    sbQuery.Append(" WHERE ta.resourceid = ? and dbo.F_FindResourceFeature(?,'VPJ')=1 ")
                    sbQuery.Append(" ORDER BY Name ")

                    ' There are seventeen parameters for seventeen placeholders, interleaved as
                    ' the branches use them. For example, the second branch takes Name1 and
                    ' AlternateName1 before ResourceId2 because its LIKE tests come before
                    ' mm.resourceid. The fourth branch takes two resource ids, for
                    ' ProjectAvailableTo and then the feature check, before its patterns.
                    With colParameters
                        .Add(New CPDBParameter("@ResourceId", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
                        .Add(New CPDBParameter("@AlternateName", DbType.String, "%" & sInput & "%"))
                        .Add(New CPDBParameter("@Name1", DbType.String, "%" & sInput & "%"))
                        .Add(New CPDBParameter("@AlternateName1", DbType.String, "%" & sInput & "%"))
                        .Add(New CPDBParameter("@ResourceId2", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@ResourceId3", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@Name2", DbType.String, "%" & sInput & "%"))
                        .Add(New CPDBParameter("@AlternateName2", DbType.String, "%" & sInput & "%"))
                        .Add(New CPDBParameter("@ResourceId4", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@ResourceId5", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@Name3", DbType.String, "%" & sInput & "%"))
                        .Add(New CPDBParameter("@AlternateName3", DbType.String, "%" & sInput & "%"))
                        .Add(New CPDBParameter("@Name4", DbType.String, "%" & sInput & "%"))
                        .Add(New CPDBParameter("@AlternateName4", DbType.String, "%" & sInput & "%"))
                        .Add(New CPDBParameter("@ResourceId6", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@ResourceId7", DbType.Guid, Utility.GetGUID(sResourceId)))
                    End With

                Case "Campaign"
                    ' The Campaign, Competitor and Product searches apply no per-user access
                    ' filter. They match the name column and exclude deleted rows.
                    sbQuery.Append("SELECT CampaignId, Name FROM Campaign WITH (NOLOCK) WHERE ")
                    sbQuery.Append("((Name) like ? ESCAPE '|' ) AND ")
                    sbQuery.Append("Deleted = 0x0 order by name")
                    colParameters.Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
                Case "Competitor"
                    sbQuery.Append("SELECT CompetitorId, Name FROM Competitors WITH (NOLOCK) WHERE ")
                    sbQuery.Append("((Name) like ? ESCAPE '|' ) AND ")
                    sbQuery.Append("Deleted = 0x0 order by name")
                    colParameters.Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
                Case "Product"
                    ' Product is matched and sorted on ProductName, which is also the label column
                    ' returned.
                    sbQuery.Append("SELECT ProductId,ProductName FROM Product WITH (NOLOCK) WHERE ")
                    sbQuery.Append("((ProductName) like ? ESCAPE '|' ) AND ")
                    sbQuery.Append("Deleted = 0x0 order by ProductName")
                    colParameters.Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
                Case "Task"
                    ' Collects the user's own non-deleted assignments plus every non-deleted task
                    ' in projects the user manages or co-manages. UNION removes tasks reached by
                    ' more than one route.
                    sbQuery.Append("select t.taskid,name from tasks t WITH (NOLOCK) ,taskassignment ta WITH (NOLOCK) where ")
                    sbQuery.Append("t.taskid = ta.taskid and t.deleted = 0x0 and ta.deleted=0x0 and ")
                    sbQuery.Append("ta.resourceid = ? and ")
                    sbQuery.Append("((Name) like ? ESCAPE '|' ) ")
                    sbQuery.Append("union ")
                    ' TQ514000 - Included Co-Managed Tasks.
                    sbQuery.Append("select t.Taskid, t.name from Tasks t WITH (NOLOCK),managemember m WITH (NOLOCK) where ")
                    sbQuery.Append("t.deleted = 0x0 and ")
                    sbQuery.Append("t.projectid = m.projectid and m.resourceid = ? and ")
                    sbQuery.Append("((Name) like ? ESCAPE '|' ) ")
                    sbQuery.Append("union ")
                    sbQuery.Append("select t.Taskid, t.name  from Tasks t WITH (NOLOCK),comanagemember m WITH (NOLOCK) where ")
                    sbQuery.Append("t.deleted = 0x0 and ")
                    sbQuery.Append("t.projectid = m.projectid and m.resourceid = ? and ")
                    sbQuery.Append("((Name) like ? ESCAPE '|' ) AND ")
                    ' The final ORDER BY Name sorts the whole union, not only the third SELECT.
                    sbQuery.Append("Deleted = 0x0 order by Name")
                    ' Every branch takes the resource id first and then the name pattern, so the
                    ' pairs are added in branch order.
                    With colParameters
                        .Add(New CPDBParameter("@ResourceID", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
                        .Add(New CPDBParameter("@ResourceID2", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@Name2", DbType.String, "%" & sInput & "%"))
                        .Add(New CPDBParameter("@ResourceID3", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@Name3", DbType.String, "%" & sInput & "%"))
                    End With
                Case "CandidateScenario", "RequestScenario", "ProjPortfolioScenario", "ResDemandScenario"
                    ' Chained single-line Ifs map the four scenario names to OPP, REQ, PRJ or DEM.
                    ' For example, RequestScenario fails the first test and sets REQ at the
                    ' second.
                    If sEntityType = "CandidateScenario" Then sKeyPrefix = "OPP" Else _
                        If sEntityType = "RequestScenario" Then sKeyPrefix = "REQ" Else _
                       If sEntityType = "ProjPortfolioScenario" Then sKeyPrefix = "PRJ" Else _
                           If sEntityType = "ResDemandScenario" Then sKeyPrefix = "DEM"
                    ' Scenario.type is compared with sKeyPrefix, so only scenarios of the selected
                    ' kind are returned.
                    sbQuery.Append("select s.ScenarioId, s.name from Scenario s  WITH (NOLOCK) where s.deleted=0x0 and s.type=? and ")
                    sbQuery.Append("(s.Name) like ? ESCAPE '|' ")
                    ' An OPP scenario is hidden if any member opportunity has an inaccessible
                    ' customer or a billing office that fails its check. One such member is enough
                    ' to hide the whole scenario.
                    If sKeyPrefix = "OPP" Then
                        sbQuery.Append("and not exists(select sm.ScenarioId from ScenarioMember sm  WITH (NOLOCK) ")
                        sbQuery.Append("INNER JOIN Opportunity o ON sm.ScenarioMemberId = o.OpportunityId ")
                        sbQuery.Append("CROSS APPLY FT_AccessCheckResourceToCustomer(? ,o.CustomerId) f ")
                        sbQuery.Append("WHERE s.ScenarioId = sm.ScenarioId AND (f.Accessible = 0x0 ")
                        sbQuery.Append("OR o.Billingofficeid is not null and  dbo.F_AccessCheckBillingOffice(?, o.BillingOfficeId, 0) = 0x0)) ")

                    ElseIf sKeyPrefix = "DEM" Then
                        ' A DEM scenario is hidden if any linked engagement fails the engagement
                        ' access check, or any linked opportunity fails the customer or billing
                        ' office check. REQ and PRJ get no extra filter.
                        sbQuery.Append("and not exists(SELECT TOP 1 1 FROM ScenarioEngagement SE  WITH (NOLOCK) ")
                        sbQuery.Append("INNER JOIN Engagement E  WITH (NOLOCK) ON SE.EngagementId = E.EngagementId ")
                        sbQuery.Append("CROSS APPLY FT_AccessCheckResourceToEngagement(?,E.EngagementId) f ")
                        sbQuery.Append("WHERE s.ScenarioId = SE.ResScenarioId ")
                        sbQuery.Append("AND f.Accessible = 0x0) ")

                        sbQuery.Append("and not exists(SELECT TOP 1 1 FROM ScenarioOpportunity SO  WITH (NOLOCK) ")
                        sbQuery.Append("INNER JOIN Opportunity O  WITH (NOLOCK) ON SO.OpportunityId = O.OpportunityId ")
                        sbQuery.Append("CROSS APPLY FT_AccessCheckResourceToCustomer(? ,O.CustomerId) f   ")
                        sbQuery.Append("WHERE s.ScenarioId = SO.ResScenarioId ")
                        sbQuery.Append("AND (f.Accessible = 0x0 ")
                        sbQuery.Append("OR O.BillingofficeId IS NOT NULL AND dbo.F_AccessCheckBillingOffice(?, O.BillingOfficeId, 0) = 0x0)) ")
                    End If
                    ' Appended after whichever filters apply, so it always ends the statement.
                    sbQuery.Append("order by s.Name")

                    ' Set parameters
                    With colParameters
                        ' Parameter counts follow the filters above. OPP uses four (type, name,
                        ' customer access, billing office), DEM uses five (type, name, engagement
                        ' access, customer access, billing office), and REQ and PRJ use two.
                        If sKeyPrefix = "OPP" Then
                            .Add(New CPDBParameter("@EntityType", DbType.String, sKeyPrefix))
                            .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
                            .Add(New CPDBParameter("@UserId1", DbType.Guid, Utility.GetGUID(sResourceId)))
                            .Add(New CPDBParameter("@UserId2", DbType.Guid, Utility.GetGUID(sResourceId)))
                        ElseIf sKeyPrefix = "DEM" Then
                            .Add(New CPDBParameter("@EntityType", DbType.String, sKeyPrefix))
                            .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
                            .Add(New CPDBParameter("@UserId1", DbType.Guid, Utility.GetGUID(sResourceId)))
                            .Add(New CPDBParameter("@UserId2", DbType.Guid, Utility.GetGUID(sResourceId)))
                            .Add(New CPDBParameter("@UserId3", DbType.Guid, Utility.GetGUID(sResourceId)))
                        Else
                            .Add(New CPDBParameter("@EntityType", DbType.String, sKeyPrefix))
                            .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
                        End If
                    End With
                Case "PortfolioItemMetrics"
                    ' The first column joins the metric id and the portfolio item id, each cast to
                    ' 36 characters, with a semicolon between them. This gives one key per
                    ' metric-and-item pair, shaped metric;item. Portfolioid is returned as a third
                    ' column.
                    sbQuery.Append("select distinct cast(i.metricid as char(36))+ ';' + cast(i.portfolioitemid as char(36)) ,p.name || ' -- ' || pr.name || ' -- ' || m.name as name,i.Portfolioid ")
                    sbQuery.Append("from portfolio p WITH (NOLOCK) join portfolioitemmetrics i WITH (NOLOCK) on p.portfolioid=i.portfolioid ")
                    sbQuery.Append("join project pr WITH (NOLOCK) on pr.projectid=i.portfolioitemid ")
                    sbQuery.Append("join ipimetric m WITH (NOLOCK) on m.metricid=i.metricid ")
                    ' The first half admits portfolios the user may view at access level V, either
                    ' directly (RES) or through a workgroup (WG). The half after the union admits
                    ' portfolios that have no portfolioaccess rows at all.
                    sbQuery.Append("where p.deleted=0x0 and (p.Name) like ? ESCAPE '|' ")
                    sbQuery.Append("and exists (select portfolioid from portfolioaccess pi WITH (NOLOCK) where i.portfolioid= pi.portfolioid and useraccessid =? and (PortfolioAccessType)='RES' and (Accesslevel)='V' ")
                    ' The workgroup is compared with =, so this subquery must yield at most one
                    ' current workgroup for the user.
                    sbQuery.Append("union all select portfolioid from portfolioaccess pa WITH (NOLOCK) where i.portfolioid= pa.portfolioid and useraccessid = (Select workgroupid from WorkgroupMember WITH (NOLOCK) where resourceid=? and historical=0) ")
                    sbQuery.Append("and (PortfolioAccessType)='WG' and (Accesslevel)='V') ")
                    sbQuery.Append("union ")
                    sbQuery.Append("select distinct cast(i.metricid as char(36))+ ';' + cast(i.portfolioitemid as char(36)) , p.name || ' -- ' || pr.name || ' -- ' || m.name as name,i.Portfolioid ")
                    sbQuery.Append("from portfolio p WITH (NOLOCK) join portfolioitemmetrics i WITH (NOLOCK) on p.portfolioid=i.portfolioid ")
                    sbQuery.Append("join project pr WITH (NOLOCK) on pr.projectid=i.portfolioitemid ")
                    sbQuery.Append("join ipimetric m WITH (NOLOCK) on m.metricid=i.metricid ")
                    sbQuery.Append("where p.deleted=0x0 and (p.Name) like ? ESCAPE '|' ")
                    sbQuery.Append("and NOT EXISTS(select top 1 1 from portfolioaccess WITH (NOLOCK) where portfolioid=i.portfolioid) ")
                    sbQuery.Append("group by i.Portfolioid,i.portfolioitemid,i.metricid,p.name,pr.name,m.name ")
                    sbQuery.Append("order by name")
                    ' The order is: name pattern for the first half, resource id for RES access,
                    ' resource id for the workgroup lookup, then name pattern for the second half.
                    With colParameters
                        .Add(New CPDBParameter("@p1", DbType.String, "%" & sInput & "%"))
                        .Add(New CPDBParameter("@ResourceID", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@ResourceID2", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@p2", DbType.String, "%" & sInput & "%"))
                    End With

                Case "RollupPortfolioItemMetrics"
                    ' Same shape as PortfolioItemMetrics, but limited to rollup portfolios
                    ' (rollupportfolio = 1). Items come from portfolioitems, and each item is
                    ' itself a portfolio, joined as po; the key pairs the metric id with that
                    ' child portfolio id. Neither the rollup nor the child portfolio may be
                    ' deleted.
                    sbQuery.Append("select distinct cast(i.metricid as char(36))+ ';' + cast(pr.portfolioitemid as char(36)) ,p.name || ' -- ' || po.name || ' -- ' || m.name as name,i.Portfolioid ")
                    sbQuery.Append("from portfolio p WITH (NOLOCK) join portfolioitemmetrics i WITH (NOLOCK) on p.portfolioid=i.portfolioid ")
                    sbQuery.Append("join portfolioitems pr WITH (NOLOCK) on pr.portfolioid=i.portfolioid ")
                    sbQuery.Append("join portfolio po WITH (NOLOCK) on po.portfolioid=pr.portfolioitemid ")
                    sbQuery.Append("join ipimetric m WITH (NOLOCK) on m.metricid=i.metricid ")
                    sbQuery.Append("where p.rollupportfolio = 1 and p.deleted=0x0 and po.deleted = 0x0 and (p.Name) like ? ESCAPE '|' ")
                    sbQuery.Append("and exists (select top 1 1 from portfolioaccess pa WITH (NOLOCK) where i.portfolioid=pa.portfolioid and useraccessid =? and (PortfolioAccessType)='RES' and (Accesslevel)='V' ")
                    sbQuery.Append("union all select top 1 1  from portfolioaccess pi where i.portfolioid=pi.portfolioid and useraccessid = (Select workgroupid from WorkgroupMember where resourceid=? and historical=0) ")
                    sbQuery.Append("and (PortfolioAccessType)='WG' and (Accesslevel)='V') ")
                    sbQuery.Append("union ")
                    sbQuery.Append("select distinct cast(i.metricid as char(36))+ ';' + cast(pr.portfolioitemid as char(36)) , p.name || ' -- ' || po.name || ' -- ' || m.name as name,i.Portfolioid ")
                    sbQuery.Append("from portfolio p WITH (NOLOCK) join portfolioitemmetrics i WITH (NOLOCK) on p.portfolioid=i.portfolioid ")
                    sbQuery.Append("join portfolioitems pr WITH (NOLOCK) on pr.portfolioid=i.portfolioid ")
                    sbQuery.Append("join portfolio po WITH (NOLOCK) on po.portfolioid=pr.portfolioitemid ")
                    sbQuery.Append("join ipimetric m WITH (NOLOCK) on m.metricid=i.metricid ")
                    sbQuery.Append("where p.rollupportfolio = 1 and p.deleted=0x0 and po.deleted = 0x0 and (p.Name) like ? ESCAPE '|' ")
                    sbQuery.Append("and NOT EXISTS(select top 1 1 from portfolioaccess where portfolioid=i.portfolioid) ")
                    sbQuery.Append("group by i.Portfolioid,pr.portfolioitemid,i.metricid,p.name,po.name,m.name ")
                    sbQuery.Append("order by name")
                    ' The parameter order matches the PortfolioItemMetrics branch: pattern, RES
                    ' resource id, workgroup resource id, pattern.
                    With colParameters
                        .Add(New CPDBParameter("@p1", DbType.String, "%" & sInput & "%"))
                        .Add(New CPDBParameter("@ResourceID", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@ResourceID2", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@p2", DbType.String, "%" & sInput & "%"))
                    End With
                Case "WFStep"
                    ' A workflow step is matched on name among non-deleted steps; the query
                    ' returns its processstepid and name.
                    sbQuery.Append("select processstepid,name from workflowprocessstep WITH (NOLOCK) ")
                    sbQuery.Append("where ((Name) like ? ESCAPE '|' ) and deleted = 0x0 order by name")
                    colParameters.Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
                Case "ResourceRequest"
                    ' Matched and sorted on RequestNumber. This branch has no per-user filter.
                    sbQuery.Append("select RequestId, RequestNumber from projectedResourcesRequest WITH (NOLOCK) ")
                    sbQuery.Append("where ((RequestNumber) like ? ESCAPE '|' ) order by RequestNumber")
                    colParameters.Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
                Case "Request"
                    ' A request is kept only when F_IsReqAvail returns a positive value for the
                    ' user together with the request's id, help desk and queue. requestnum is the
                    ' searched and sorted column.
                    sbQuery.Append("select r.RequestId, r.requestnum from Request r  WITH (NOLOCK) ")
                    sbQuery.Append("where dbo.F_IsReqAvail(?, r.requestid, r.helpdeskid, r.queueid, 0)>0 and ((r.requestnum) like ? ESCAPE '|' ) order by r.requestnum")
                    With colParameters
                        .Add(New CPDBParameter("@ResourceID", DbType.Guid, Utility.GetGUID(sResourceId)))
                        .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
                    End With
            End Select

            ' Runs the assembled text as CommandType.Text with the collected parameters. The
            ' Finally block disposes dbAccess whether this call succeeds or throws.
            Return dbAccess.ExecuteDataSet(sbQuery.ToString(), colParameters, CommandType.Text, MissingSchemaAction.Add, 0)

        Catch ex As Exception
            Throw ex
        Finally
            dbAccess.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one display string for one record. sEntityType is lowercased first, so Contact and
    ''' contact take the same branch. A type that matches no label and is not a plain identifier
    ''' returns an empty string without running a query.
    ''' </summary>
    Private Function _getEntityCaption(ByVal sEntityType As String, ByVal sEntityId As String, ByVal sProjectId As String) As String
        Dim dbAccess As New DBAccess
        Dim colParameters As New ArrayList
        Dim sbQuery As New StringBuilder
        Dim ObjScalar As Object

        Try
            'Create and populate the parameter collection
            Select Case sEntityType.ToLower
                Case "contact"
                    sbQuery.Append("select Name from Contact WITH (NOLOCK) where ContactId = ?")
                    colParameters.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
                ' company reads the Customer table. The type Customer from _getKMEntities instead
                ' falls to Case Else, which builds select name from Customer where Customerid= ?.
                Case "company"
                    sbQuery.Append("select name from Customer WITH (NOLOCK) where CustomerId = ?")
                    colParameters.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
                Case "competitor"
                    sbQuery.Append("select name from Competitors WITH (NOLOCK) where CompetitorId = ?")
                    colParameters.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
                Case "product"
                    sbQuery.Append("select Productname from Product WITH (NOLOCK) where ProductId = ?")
                    colParameters.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
                Case "resource"
                    ' A resource's caption is its FullName rather than a Name column.
                    sbQuery.Append("select FullName From Resources WITH (NOLOCK) where Resourceid = ?")
                    colParameters.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
                Case "task"
                    sbQuery.Append("select name from Tasks where Taskid = ?")
                    ' The name @ResourceID is only a label. The value is the task id, and it binds
                    ' by position.
                    colParameters.Add(New CPDBParameter("@ResourceID", DbType.Guid, Utility.GetGUID(sEntityId)))
                    'Changes added for - Request #: RALTETRA-687
                    'TQ512552 add support for new scenario entity types
                Case "candidatescenario", "requestscenario", "projportfolioscenario", "resdemandscenario"
                    ' All four scenario types read the same Scenario table by id. The type only
                    ' routes the call here and does not filter by scenario kind.
                    sbQuery.Append("select name from scenario where scenarioId=?")
                    colParameters.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
                Case "portfolioitemmetrics"
                    ' Joins the portfolio, project and metric names with --. The first placeholder
                    ' takes the item id from sProjectId and the second takes the metric id from
                    ' sEntityId, so the two Add calls must stay in this order.
                    sbQuery.Append("select pf.name + '--' + p.name + '--' + m.name ")
                    sbQuery.Append("from PortfolioItemMetrics i join Project p on p.projectId=i.PortfolioItemId ")
                    sbQuery.Append("join Portfolio pf on i.portfolioid=pf.portfolioid and pf.deleted=0 ")
                    sbQuery.Append("join IPIMetric m on m.metricid=i.metricid ")
                    sbQuery.Append("where i.PortfolioItemId=? and i.metricId=?")
                    colParameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, Utility.GetGUID(sProjectId)))
                    colParameters.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
                Case "rollupportfolioitemmetrics"
                    sbQuery.Append("select pf.name + '--' + p.name + '--' + m.name ")
                    ' For rollups the portfolio item is itself a portfolio, so p joins Portfolio
                    ' on PortfolioItemId, and sProjectId carries that child portfolio id.
                    sbQuery.Append("from PortfolioItemMetrics i join Portfolio p on p.portfolioid=i.PortfolioItemId ")
                    sbQuery.Append("join Portfolio pf on i.portfolioid=pf.portfolioid and pf.deleted=0 ")
                    sbQuery.Append("join IPIMetric m on m.metricid=i.metricid ")
                    sbQuery.Append("where i.PortfolioItemId=? and i.metricId=?")
                    colParameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, Utility.GetGUID(sProjectId)))
                    colParameters.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
                Case "wfstep"
                    sbQuery.Append("select Name from WorkflowProcessStep where ProcessStepId=?")
                    colParameters.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
                Case "resourcerequest"
                    sbQuery.Append("select RequestNumber from projectedResourcesRequest where RequestId=?")
                    colParameters.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
                Case "request"
                    sbQuery.Append("select RequestNum from Request where RequestId=?")
                    colParameters.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
                Case Else
                    'Only plain identifiers may be used as table names
                    If sEntityType.Length > 0 AndAlso Regex.IsMatch(sEntityType, "^[A-Za-z_][A-Za-z0-9_]*$") Then
                        sbQuery.Append("select name from " & sEntityType & " where " & sEntityType & "id= ?")
                        colParameters.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
                    Else
                        Return String.Empty
                    End If
            End Select

            ' Reads one value, taken from the first column of the first row.
            ObjScalar = dbAccess.ExecuteScalar(sbQuery.ToString(), colParameters, CommandType.Text, 0)

            ' A Nothing result becomes an empty string; any other result is returned through
            ' ToString.
            If Not ObjScalar Is Nothing Then
                Return ObjScalar.ToString()
            Else
                Return String.Empty
            End If
        Catch ex As Exception
            Throw ex
        Finally
            dbAccess.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Attachments store the referenced type in ReferenceTable and its id in ReferenceId, so the
    ''' caption comes from the same type-and-id lookup as a direct call.
    ''' </summary>
    Private Function _getEntityCaption(ByVal sAttachmentId As String) As String
        Dim dbAccess As New DBAccess
        Dim colParameters As New ArrayList
        Dim sbQuery As New StringBuilder
        Dim rdrScalar As IDataReader
        Dim sReferenceTable As String = String.Empty
        Dim sReferenceId As String = String.Empty
        Dim sProjectId As String = String.Empty

        Try
            sbQuery.Append("SELECT ReferenceTable, ReferenceId, ProjectId FROM KMAttachment WITH (NOLOCK) where AttachmentId=?")
            colParameters.Add(New CPDBParameter("@AttachmentId", DbType.Guid, Utility.GetGUID(sAttachmentId)))

            ' With CloseConnection, closing the reader also closes its connection.
            rdrScalar = dbAccess.ExecuteReader(sbQuery.ToString(), colParameters, CommandType.Text, CommandBehavior.CloseConnection, 0)

            If rdrScalar.Read Then
                ' A null column leaves its variable empty. An empty ReferenceTable matches no
                ' label and fails the Length check in _getEntityCaption, so the caption is an
                ' empty string. ReferenceId and ProjectId are read with GetGuid, so those columns
                ' must hold GUID values.
                If Not rdrScalar.IsDBNull(0) Then sReferenceTable = rdrScalar.GetString(0)
                If Not rdrScalar.IsDBNull(1) Then sReferenceId = rdrScalar.GetGuid(1).ToString()
                If Not rdrScalar.IsDBNull(2) Then sProjectId = rdrScalar.GetGuid(2).ToString()
                ' Only the first row is used. The nested call opens its own DBAccess while this
                ' one stays open until the Finally block.
                Return _getEntityCaption(sReferenceTable, sReferenceId, sProjectId)
            Else
                ' An unknown attachment id gives an empty caption rather than an error.
                Return String.Empty
            End If
        Catch ex As Exception
            Throw ex
        Finally
            dbAccess.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Follows the same steps as the attachment overload, but reads KMversion by VersionId.
    ''' </summary>
    Private Function _getEntityCaptionByVersion(ByVal sVerionsID As String) As String
        Dim dbAccess As New DBAccess
        Dim colParameters As New ArrayList
        Dim sbQuery As New StringBuilder
        Dim rdrScalar As IDataReader
        Dim sReferenceTable As String = String.Empty
        Dim sReferenceId As String = String.Empty
        Dim sProjectId As String = String.Empty

        Try
            sbQuery.Append("SELECT ReferenceTable, ReferenceId, ProjectId FROM KMversion WITH (NOLOCK) where VersionId=?")
            colParameters.Add(New CPDBParameter("@VersionId", DbType.Guid, Utility.GetGUID(sVerionsID)))

            rdrScalar = dbAccess.ExecuteReader(sbQuery.ToString(), colParameters, CommandType.Text, CommandBehavior.CloseConnection, 0)

            ' A missing version row returns an empty string; otherwise the row's null columns stay
            ' empty before the delegated lookup.
            If rdrScalar.Read Then
                If Not rdrScalar.IsDBNull(0) Then sReferenceTable = rdrScalar.GetString(0)
                If Not rdrScalar.IsDBNull(1) Then sReferenceId = rdrScalar.GetGuid(1).ToString()
                If Not rdrScalar.IsDBNull(2) Then sProjectId = rdrScalar.GetGuid(2).ToString()
                ' Uses the same type-and-id lookup as the attachment overload, so every type rule
                ' there applies to versions too.
                Return _getEntityCaption(sReferenceTable, sReferenceId, sProjectId)
            Else
                Return String.Empty
            End If
        Catch ex As Exception
            Throw ex
        Finally
            dbAccess.Dispose()
        End Try
    End Function

End Class
End Namespace
