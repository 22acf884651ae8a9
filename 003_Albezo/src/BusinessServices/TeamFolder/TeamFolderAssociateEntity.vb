' Supplies the lookup data used to associate team folders with other records: the entity types a
' resource may pick, the matching records of a chosen type, the display name of an associated
' record, and knowledge-management subcategories. Each public method only forwards to a private
' worker of the same name with a leading underscore. The type list is built in memory and gated
' per resource by feature checks, two of which go through the database check in
' _ResourceCheckFeature. The other workers each create a DBAccess, run one parameterised query or
' stored procedure, and dispose it in a Finally block. The three-letter codes produced by the type
' list are the keys the entry search switches on, so the two lists must stay in step; the caption
' lookup instead takes lower-case table-style names.
Imports System

Imports Albezo.CommonServices
Imports Albezo.CommonServices.Extensions
Imports Albezo.CommonServices.Utility
Imports Albezo.CommonServices.DataAccess

Namespace BusinessServices.TeamFolder
Public Class TeamFolderAssociateEntity


   ''' <summary>
   ''' Get the list of entity types that teamfolders can be associated to
   ''' </summary>
   Public Function getTFEntities(ByVal sResourceID As String, ByVal hcolStrings As Hashtable, ByVal hcolCaption As Hashtable) As DataSet
      ' hcolStrings supplies most labels by numeric key and hcolCaption supplies the Product,
      ' Customer, Resource and Engagement captions; sResourceID decides which optional types are
      ' listed.
      Return _getTFEntities(sResourceID, hcolStrings, hcolCaption)
   End Function

   ''' <summary>
   ''' Get the list of entries for the specificed entity type
   ''' </summary>
   Public Function getTFEntityEntries(ByVal sEntityType As String, ByVal sResourceId As String, ByVal sInput As String) As DataSet
      ' sEntityType must be one of the codes produced by getTFEntities, and sInput is matched
      ' anywhere inside the searched name columns.
      Return _getTFEntityEntries(sEntityType, sResourceId, sInput)
   End Function

   ''' <summary>
   ''' Expects a case-insensitive entity or table name such as contact or company, not the
   ''' three-letter codes used by getTFEntities.
   ''' </summary>
   Public Function getEntityCaption(ByVal sEntityType As String, ByVal sEntityId As String) As String
      Return _getEntityCaption(sEntityType, sEntityId)
   End Function

   ''' <summary>
   ''' Looks up the team folder's associated record and returns its caption, or an empty string when
   ''' the folder is not found.
   ''' </summary>
   Public Function getEntityCaption(ByVal sTeamFolderId As String) As String
      Return _getEntityCaption(sTeamFolderId)
   End Function

   ''' <summary>
   ''' sFirstElement becomes the text of an extra leading row whose id is an empty GUID.
   ''' </summary>
   Public Function GetSubCategory(ByVal sResourceId As String, ByVal sCategoryID As String, ByVal sFirstElement As String) As DataSet
      Return _GetSubCategory(sResourceId, sCategoryID, sFirstElement)
   End Function

   ''' <summary>
   ''' Builds a two-column table of type codes and labels, adds one row per type the resource may
   ''' use, then returns the rows sorted by label in a new DataSet.
   ''' </summary>
   Private Function _getTFEntities(ByVal sResourceID As String, ByVal hcolStrings As Hashtable, ByVal hcolCaption As Hashtable) As DataSet
      Dim dsEntities As New DataSet
      Dim dt As DataTable
      Dim dc As New DataColumn
      Dim drEntities As DataRow
      ' CStr on a missing caption key yields Nothing without throwing, whereas the hcolStrings
      ' lookups below call ToString on the result and throw NullReferenceException when a key is
      ' missing.
      Dim ProductCaption As String = CStr(hcolCaption("Product"))
      Dim CustomerCaption As String = CStr(hcolCaption("Customer"))
      Dim ResourceCaption As String = CStr(hcolCaption("Resource"))
      Dim EngagementCaption As String = CStr(hcolCaption("Engagement"))

      Try
         ' The name EntityType carries through the Merge below and becomes the table name in the
         ' returned DataSet.
         dt = New DataTable("EntityType")
         dc.DataType = Type.GetType("System.String")
         dc.ColumnName = "Entity"
         dt.Columns.Add(dc)
         ' A fresh DataColumn is needed because a column object can belong to only one table and
         ' cannot be added to the same table twice.
         dc = New DataColumn
         dc.DataType = Type.GetType("System.String")
         dc.ColumnName = "EntityDescription"
         dt.Columns.Add(dc)

         'Add blank
         drEntities = dt.NewRow()
         ' The blank row gives an empty first choice; because its description is empty it sorts
         ' ahead of every labelled row after the final sort.
         drEntities("Entity") = String.Empty
         drEntities("EntityDescription") = String.Empty
         dt.Rows.Add(drEntities)

         ' Adding Contact based on the " Access " permission Start
         If Albezo.CommonServices.CPFeatures.CheckFeature(sResourceID, "VCC") Then
            drEntities = dt.NewRow()
            drEntities("Entity") = "CON"
            drEntities("EntityDescription") = hcolStrings("95890").ToString
            dt.Rows.Add(drEntities)
         End If

         ' Adding Customer based on the " Access " permission Start
         If Albezo.CommonServices.CPFeatures.CheckFeature(sResourceID, "VCC") Then
            drEntities = dt.NewRow()
            drEntities("Entity") = "CUS"
            drEntities("EntityDescription") = CustomerCaption
            dt.Rows.Add(drEntities)
         End If
         ' Adding Engagement based on the " access " permission Start
         If _ResourceCheckFeature(sResourceID, "VE") Then
            drEntities = dt.NewRow()
            drEntities("Entity") = "ENG"
            drEntities("EntityDescription") = EngagementCaption
            dt.Rows.Add(drEntities)
         End If

         ' Funding source is always listed; its entry search returns rows only when the resource
         ' holds the MFS feature.
         drEntities = dt.NewRow()
         drEntities("Entity") = "FSR"
         drEntities("EntityDescription") = hcolStrings("60592").ToString
         dt.Rows.Add(drEntities)

         'Knowledgebase Start
         If Albezo.CommonServices.CPFeatures.CheckFeature(sResourceID, "VKM") Then
            drEntities = dt.NewRow()
            drEntities("Entity") = "KNI"
            drEntities("EntityDescription") = hcolStrings("60593").ToString
            dt.Rows.Add(drEntities)
         End If

         'Adding Opportunity
         If Albezo.CommonServices.CPFeatures.CheckFeature(sResourceID, "VO") Then
            drEntities = dt.NewRow()
            drEntities("Entity") = "OPP"
            drEntities("EntityDescription") = hcolStrings("63225").ToString
            dt.Rows.Add(drEntities)
         End If

         'Portfolio based on the PFV permission Start
         If _ResourceCheckFeature(sResourceID, "PFV") Then
            drEntities = dt.NewRow()
            drEntities("Entity") = "POR"
            drEntities("EntityDescription") = hcolStrings("60594").ToString
            dt.Rows.Add(drEntities)
         End If

         'Product based on the VPR permission Start
         If Albezo.CommonServices.CPFeatures.CheckFeature(sResourceID, "VPR") Then
            drEntities = dt.NewRow()
            drEntities("Entity") = "PRD"
            drEntities("EntityDescription") = ProductCaption
            dt.Rows.Add(drEntities)
         End If

         'Project
         drEntities = dt.NewRow()
         drEntities("Entity") = "PRJ"
         drEntities("EntityDescription") = hcolStrings("98494").ToString
         dt.Rows.Add(drEntities)

         'Request
         drEntities = dt.NewRow()
         drEntities("Entity") = "REQ"
         drEntities("EntityDescription") = hcolStrings("70458").ToString
         dt.Rows.Add(drEntities)

         'Resource
         drEntities = dt.NewRow()
         drEntities("Entity") = "RES"
         drEntities("EntityDescription") = ResourceCaption
         dt.Rows.Add(drEntities)

         'Task
         drEntities = dt.NewRow()
         drEntities("Entity") = "TSK"
         drEntities("EntityDescription") = hcolStrings("96302").ToString
         dt.Rows.Add(drEntities)

         'Available Scenario
         drEntities = dt.NewRow()
         ' The four scenario types are always listed; only the first of them is further restricted
         ' by a feature check inside its entry search.
         drEntities("Entity") = "ADS"
         drEntities("EntityDescription") = hcolStrings("60638").ToString
         dt.Rows.Add(drEntities)

         'Available Request Scenario
         drEntities = dt.NewRow()
         drEntities("Entity") = "ARS"
         drEntities("EntityDescription") = hcolStrings("60639").ToString
         dt.Rows.Add(drEntities)

         'Available Opportunity Scenario
         drEntities = dt.NewRow()
         drEntities("Entity") = "ACS"
         drEntities("EntityDescription") = hcolStrings("60640").ToString
         dt.Rows.Add(drEntities)

         're: #13829 - Available Project Scenario
         drEntities = dt.NewRow()
         drEntities("Entity") = "APS"
         drEntities("EntityDescription") = hcolStrings("60641").ToString
         dt.Rows.Add(drEntities)

         ' Select with the always-true filter "1=1" returns every row sorted ascending by
         ' EntityDescription, and Merge copies them into the empty DataSet in that order. With
         ' none of the optional features the result has 10 rows (blank, FSR, PRJ, REQ, RES, TSK
         ' and the four scenario types); with all of them it has 17.
         dsEntities.Merge(dt.Select("1=1", "EntityDescription ASC"))

         Return dsEntities
      Catch ex As Exception
         Throw ex
      End Try
   End Function

   ''' <summary>
   ''' Builds one SELECT per entity code, always returning the record id as the first column and its
   ''' name columns after it, then runs it as text; the column names differ by type.
   ''' </summary>
   Private Function _getTFEntityEntries(ByVal sEntityType As String, ByVal sResourceId As String, ByVal sInput As String) As DataSet
      Dim db As New DBAccess
      Dim sSql As New Text.StringBuilder
      Dim params As New Collections.ArrayList()
      Dim strJoin As String = String.Empty

      Try
         Select Case sEntityType
            'Customer
            Case "CUS"
               ' Adding Access Check (CR# - 20032)
               sSql.Append("SELECT c.CustomerId, c.Name, c.AlternateName ")

               ' JIRA 11008 modification
               sSql.Append("FROM Customer c WITH (NOLOCK) INNER JOIN [dbo].[AccessCheck_Customer] ac ON ac.CustomerId = c.CustomerId AND ac.ResourceId = @ResourceId AND ac.Accessible = 0x1 ")
               ' ESCAPE '|' means a literal %, _, [ or | in the search text must be prefixed with
               ' | by the caller, because sInput is wrapped in % here but not escaped; for example
               ' "ab" becomes "%ab%" and matches "Lab report".
               sSql.Append("WHERE ((c.Name) like @Name ESCAPE '|' OR ")
               sSql.Append("(c.AlternateName) like @Name ESCAPE '|' OR ")
               ' Customers are the only type also matched on their user-defined id.
               sSql.Append("(c.UserDefinedCustomerId) like @Name ESCAPE '|' ) ")
               sSql.Append("ORDER BY c.Name")
               With params
                  ' The inner join keeps a customer only when AccessCheck_Customer has a row for
                  ' it and this resource with Accessible = 1; the contact, engagement,
                  ' opportunity, resource, project, product, task, request and portfolio cases
                  ' follow the same pattern with their own access tables.
                  .Add(New CPDBParameter("@ResourceId", DbType.Guid, Utility.GetGUID(sResourceId)))
                  .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
               End With
            Case "CON"
               ' Adding Access Check (CR# - 20032)
               sSql.Append("SELECT c.ContactId, c.Name ")

               ' JIRA 11008 modification
               sSql.Append("FROM Contact c WITH (NOLOCK) INNER JOIN [dbo].[AccessCheck_Contact] ac ON ac.ContactId = c.ContactId AND ac.ResourceId = @ResourceId AND ac.Accessible = 0x1 ")
               sSql.Append("WHERE ((c.Name) like @Name ESCAPE '|' ) ORDER BY c.Name")
               With params
                  .Add(New CPDBParameter("@ResourceId", DbType.Guid, Utility.GetGUID(sResourceId)))
                  .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
               End With
            'Engagement
            Case "ENG"
               ' Adding Access Check (CR# - 20032)
               sSql.Append("Select en.EngagementId, en.Name, en.AlternateName ")

               ' JIRA 11008 modification
               sSql.Append("From Engagement en  WITH (NOLOCK) INNER JOIN [dbo].[AccessCheck_Engagement] ac ON ac.EngagementId = en.EngagementId AND ac.ResourceId = @ResourceId AND ac.Accessible = 0x1 ")
               sSql.Append("Where ((en.Name) like @Name ESCAPE '|' OR (en.AlternateName) like @Name ESCAPE '|' ) Order By en.Name ")
               With params
                  .Add(New CPDBParameter("@ResourceId", DbType.Guid, Utility.GetGUID(sResourceId)))
                  .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
               End With
            'Opportunity
            Case "OPP"
               ' Adding Access Check (CR# - 20032)
               sSql.Append("SELECT o.OpportunityId, o.Name ")

               ' JIRA 11008 modification
               sSql.Append("FROM opportunity o WITH (NOLOCK) INNER JOIN [dbo].[AccessCheck_Opportunity] ac ON ac.OpportunityId = o.OpportunityId AND ac.ResourceId = @ResourceId AND ac.Accessible = 0x1  ")
               sSql.Append("WHERE ((o.Name) like @Name ESCAPE '|' ) ")
               sSql.Append("ORDER BY o.name")
               With params
                  .Add(New CPDBParameter("@ResourceId", DbType.Guid, Utility.GetGUID(sResourceId)))
                  .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
               End With
            'Resource
            Case "RES"
               ' Adding Access Check (CR# - 20032)
               sSql.Append("select r.resourceid, r.name, r.alternatename from resources r WITH (NOLOCK) INNER JOIN [dbo].[AccessCheck_Resource] ac ON ac.EntityId = r.ResourceId AND ac.ResourceId = @ResourceId AND ac.Accessible = 0x1 ")
               sSql.Append("WHERE ((r.Name) like @Name ESCAPE '|' OR (r.AlternateName) like @Name ESCAPE '|' ) ")
               sSql.Append("order by r.Name")
               With params
                  .Add(New CPDBParameter("@ResourceId", DbType.Guid, Utility.GetGUID(sResourceId)))
                  .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
               End With
            'Project
            Case "PRJ"
               ' Adding Access Check (CR# - 20032)
               sSql.Append(" SELECT p.ProjectId, p.Name, p.AlternateName ")

               ' JIRA 11008 modification
               sSql.Append("FROM Project p WITH (NOLOCK) INNER JOIN [dbo].[AccessCheck_Project] ac ON ac.ProjectId = p.ProjectId AND ac.ResourceId = @ResourceId AND ac.Accessible = 0x1 ")
               sSql.Append(" WHERE ((p.Name) like @Name ESCAPE '|' OR")
               sSql.Append(" (p.AlternateName) like @Name ESCAPE '|' )")
               sSql.Append(" ORDER BY p.Name")
               With params
                  .Add(New CPDBParameter("@ResourceId", DbType.Guid, Utility.GetGUID(sResourceId)))
                  .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
               End With
            'Product
            Case "PRD"
               ' Adding Access Check (CR# - 20032)
               sSql.Append("SELECT p.ProductId, p.ProductName ")

               ' JIRA 11008 modification
               sSql.Append("FROM Product p WITH (NOLOCK) INNER JOIN [dbo].[AccessCheck_Product] ac ON ac.ProductId = p.ProductId AND ac.ResourceId = @ResourceId AND ac.Accessible = 0x1 ")
               sSql.Append("WHERE ((p.ProductName) like @Name ESCAPE '|' ) ")
               sSql.Append("ORDER BY p.ProductName")
               With params
                  .Add(New CPDBParameter("@ResourceId", DbType.Guid, Utility.GetGUID(sResourceId)))
                  .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
               End With
            'Task
            Case "TSK"
               ' Adding Access Check (CR# - 20032)
               sSql.Append("SELECT t.taskid, t.name ")

               ' JIRA 11008 modification
               sSql.Append("FROM tasks t WITH (NOLOCK) INNER JOIN [dbo].[AccessCheck_Task] ac ON ac.TaskId = t.TaskId AND ac.ResourceId = @ResourceId AND ac.Accessible = 0x1 ")
               sSql.Append("WHERE ((t.Name) LIKE @Name ESCAPE '|' ) ")
               sSql.Append("ORDER BY t.Name")
               With params
                  .Add(New CPDBParameter("@ResourceID", DbType.Guid, Utility.GetGUID(sResourceId)))
                  .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
               End With
            'Request Number
            Case "REQ"
               ' Adding Access Check (CR# - 20032)
               sSql.Append("SELECT r.RequestId, r.requestnum ")

               ' JIRA 11008 modification
               sSql.Append("FROM Request r  WITH (NOLOCK) INNER JOIN [dbo].[AccessCheck_Request] ac ON ac.RequestId = r.RequestId AND ac.ResourceId = @ResourceId AND ac.Accessible = 0x1  ")
               ' Requests are searched and sorted by request number, so sInput is matched against
               ' numbers rather than names.
               sSql.Append("WHERE ((r.requestnum) LIKE @Name ESCAPE '|' ) ORDER BY r.requestnum")
               With params
                  .Add(New CPDBParameter("@ResourceID", DbType.Guid, Utility.GetGUID(sResourceId)))
                  .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
               End With
            'Portfolio
            Case "POR"
               ' Adding Access Check (CR# - 20032)
               sSql.Append("SELECT p.PortfolioId, p.Name ")

               ' JIRA 11008 modification
               sSql.Append("FROM Portfolio p WITH (NOLOCK) INNER JOIN [dbo].[AccessCheck_Portfolio] ac ON ac.PortfolioId = p.PortfolioId AND ac.ResourceId = @ResourceId AND ac.Accessible = 0x1 ")
               sSql.Append("WHERE ((p.Name) like @Name ESCAPE '|' ) ")
               sSql.Append("ORDER BY p.Name")
               With params
                  .Add(New CPDBParameter("@ResourceID", DbType.Guid, Utility.GetGUID(sResourceId)))
                  .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
               End With
            'funding source
            Case "FSR"
               ' Funding sources have no per-record access table: the MFS feature check applies to
               ' the whole list, so a resource without it gets no rows, and deleted sources are
               ' excluded.
               sSql.Append("SELECT FundingSourceId, SourceName FROM IP_FundingSource WITH (NOLOCK) WHERE ")
               sSql.Append("(SourceName like @Name ESCAPE '|' ) AND ")
               sSql.Append("(dbo.F_FindResourceFeature(@ResourceId, 'MFS') = 1) AND ")
               sSql.Append("Deleted = 0x0 order by SourceName")
               With params
                  .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
                  .Add(New CPDBParameter("@ResourceID", DbType.Guid, Utility.GetGUID(sResourceId)))
               End With
            'Knowledgebase
            Case "KNI"
               ' An attachment qualifies when its title matches, it is shared or created by the
               ' resource, the resource holds MKM or VKM or created or owns it, it is not deleted,
               ' and the visibility block below holds.
               sSql.Append("SELECT km.AttachmentId, km.Title ")
               sSql.Append("FROM KMAttachment KM WITH (NOLOCK) ")
               sSql.Append("WHERE ((KM.Title) like @Name ESCAPE '|' ) ")
               sSql.Append("AND (KM.Shared=1 OR KM.CreatedBy=@ResourceId) ")
               sSql.Append("AND ((dbo.F_FindResourceFeature(@ResourceId, 'MKM') = 1) or (dbo.F_FindResourceFeature(@ResourceId, 'VKM') = 1) or (KM.CreatedBy = @ResourceId) or (KM.ResourceId = @ResourceId)) ")
               sSql.Append("AND KM.Deleted=0 ")
               ' First visibility path: the attachment is made available or editable to the
               ' resource directly or to its workgroup.
               sSql.Append("AND (exists(Select KMAvailableToType from KMAvailableTo  WITH (NOLOCK) where AvailableTo=@ResourceId ")
               sSql.Append("and AttachmentId=KM.AttachmentId and KMAvailableToType='RES' ")
               sSql.Append("Union ")
               ' The = comparison against this WorkgroupMember subquery requires at most one
               ' non-historical workgroup row per resource; several rows make SQL Server raise a
               ' subquery error.
               sSql.Append("Select KMAvailableToType from KMAvailableTo  WITH (NOLOCK) where AvailableTo=(Select workgroupid from WorkgroupMember  ")
               sSql.Append("WITH (NOLOCK) where resourceid=@ResourceId and historical=0) ")
               sSql.Append("and AttachmentId=KM.AttachmentId and KMAvailableToType='WG' ")
               sSql.Append("Union ")
               sSql.Append("Select KMAllowEditToType from KMAllowEditTo  WITH (NOLOCK) where AllowEditTo=@ResourceId and AttachmentId=KM.AttachmentId ")
               sSql.Append("Union ")
               sSql.Append("Select KMAllowEditToType from KMAllowEditTo  WITH (NOLOCK) where AllowEditTo=(Select workgroupid from WorkgroupMember  ")
               sSql.Append("WITH (NOLOCK) where resourceid=@ResourceId and historical=0) and AttachmentId=KM.AttachmentId) or ")
               ' Second path: a resource holding VKM or MKM, directly or through a role, sees
               ' attachments that have no availability or edit restrictions at all.
               sSql.Append("(exists( Select ResourceId from ResourceFeature  WITH (NOLOCK)  where (FeatureCode='VKM' or FeatureCode='MKM') ")
               sSql.Append("and ResourceId=@ResourceId Union Select distinct rr.ResourceId from rolefeature r WITH (NOLOCK) , ")
               sSql.Append("resourcerole rr WITH (NOLOCK)  where (r.FeatureCode='VKM' or r.FeatureCode ='MKM')  AND ")
               sSql.Append("r.roleid=rr.roleid AND rr.resourceid=@ResourceId) ")
               sSql.Append("and not exists(Select KMAvailableToType from KMAvailableTo WITH (NOLOCK)  where AttachmentId=KM.AttachmentId and KMAvailableToType in ('RES','WG') ")
               sSql.Append("Union ")
               sSql.Append("Select KMAllowEditToType from KMAllowEditTo  WITH (NOLOCK) where AttachmentId=KM.AttachmentId )) ")
               ' Third path: the creator always sees the attachment regardless of the restrictions
               ' above.
               sSql.Append("or KM.createdby=@ResourceId) ")
               sSql.Append("ORDER BY KM.Title")
               With params
                  .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
                  .Add(New CPDBParameter("@ResourceId", DbType.Guid, Utility.GetGUID(sResourceId)))
               End With
            'Available Scenario
            Case "ADS"
               ' Available scenarios are DEM scenarios joined to demand rows whose status is not T
               ' and require the RMM feature; a scenario with several such demand rows appears
               ' once per row.
               sSql.Append("SELECT s.ScenarioId, s.Name ")
               sSql.Append("FROM Scenario s WITH (NOLOCK) ")
               sSql.Append("INNER JOIN ScenarioDemand sd WITH (NOLOCK) ON s.ScenarioId = sd.ResScenarioId AND sd.Status <> 'T' ")
               sSql.Append("WHERE s.Type = 'DEM' ")
               sSql.Append("AND (dbo.F_FindResourceFeature(@ResourceId, 'RMM') = 1) ")
               sSql.Append("AND (s.Name like @Name ESCAPE '|' ) ")
               sSql.Append("ORDER BY s.Name")
               With params
                  .Add(New CPDBParameter("@ResourceID", DbType.Guid, Utility.GetGUID(sResourceId)))
                  .Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
               End With
            'Available Request Scenario
            Case "ARS"
               ' Request, opportunity and project scenarios are filtered only by type and name,
               ' with no resource parameter, so every matching scenario is returned to any caller.
               sSql.Append("SELECT s.ScenarioId, s.Name ")
               sSql.Append("FROM Scenario s WITH (NOLOCK) ")
               sSql.Append("WHERE s.Type = 'REQ' ")
               sSql.Append("AND (s.Name like @Name ESCAPE '|' ) ")
               sSql.Append("ORDER BY s.Name")
               params.Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
            'Available Oppoprtunity Scenario
            Case "ACS"
               sSql.Append("SELECT s.ScenarioId, s.Name ")
               sSql.Append("FROM Scenario s WITH (NOLOCK) ")
               sSql.Append("WHERE s.Type = 'OPP' ")
               sSql.Append("AND (s.Name like @Name ESCAPE '|' ) ")
               sSql.Append("ORDER BY s.Name")
               params.Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
            're: #13829 - Available Project Scenario
            Case "APS"
               sSql.Append("SELECT s.ScenarioId, s.Name ")
               sSql.Append("FROM Scenario s WITH (NOLOCK) ")
               sSql.Append("WHERE s.Type = 'PRJ' ")
               sSql.Append("AND (s.Name like @Name ESCAPE '|' ) ")
               sSql.Append("ORDER BY s.Name")
               params.Add(New CPDBParameter("@Name", DbType.String, "%" & sInput & "%"))
         End Select

         ' All parameters for the chosen case were collected in params, and the SQL refers to them
         ' by name.
         Return db.ExecuteDataSet(sSql.ToString(), params, CommandType.Text, MissingSchemaAction.Add, 0)
      Catch ex As Exception
         Throw ex
      Finally
         ' Disposing in Finally releases the DBAccess whether the query succeeds or throws.
         db.Dispose()
      End Try
   End Function

   ''' <summary>
   ''' Maps an entity name to a single-value query for its display name and returns that value as
   ''' text, or an empty string when no row is found.
   ''' </summary>
   Private Function _getEntityCaption(ByVal sEntityType As String, ByVal sEntityId As String) As String
      Dim db As New DBAccess
      Dim args As New Collections.ArrayList
      Dim sSql As New Text.StringBuilder
      Try
         'Get Appropriate SQL statement according to the Entity '
         Select Case sEntityType.ToLower
            Case "contact"
               ' Each query has one ? marker, filled by the single GUID argument added below it.
               sSql.Append("select Name from Contact WITH (NOLOCK) where ContactId = ?")
               args.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
            Case "company"
               ' The name company resolves to the Customer table.
               sSql.Append("select name from Customer WITH (NOLOCK) where CustomerId = ?")
               args.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
            Case "competitor"
               sSql.Append("select name from Competitors WITH (NOLOCK) where CompetitorId = ?")
               args.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
            Case "product"
               sSql.Append("select Productname from Product WITH (NOLOCK) where ProductId = ?")
               args.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
            Case "resource"
               ' ISNULL keeps a missing alternate name from nulling the whole result; Name "North"
               ' with AlternateName "East" yields "NorthEast", and with a null AlternateName just
               ' "North".
               sSql.Append("select Name + ISNULL(AlternateName, '') From Resources WITH (NOLOCK) where Resourceid = ?")
               args.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
            Case "task"
               sSql.Append("select name from Tasks where Taskid = ?")
               args.Add(New CPDBParameter("@ResourceID", DbType.Guid, Utility.GetGUID(sEntityId)))
            ' All four scenario kinds are stored in the one Scenario table and differ only in the
            ' name used to ask.
            Case "candidatescenario", "requestscenario", "projportfolioscenario", "resdemandscenario"
               sSql.Append("select name from scenario where scenarioId=?")
               args.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
            Case "wfstep"
               sSql.Append("select Name from WorkflowProcessStep where ProcessStepId=?")
               args.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
            Case "resourcerequest"
               sSql.Append("select RequestNumber from projectedResourcesRequest where RequestId=?")
               args.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
            Case "request"
               sSql.Append("select RequestNum from Request where RequestId=?")
               args.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
            Case Else
               ' Any other non-empty name is taken as a table whose id column is the name plus
               ' "id"; for example "Project" gives select name from [Project] where [Projectid]=
               ' ?. An empty name adds no SQL and no argument.
               If sEntityType.Length > 0 Then
                  ' Doubling ] keeps the name inside the bracketed identifier; "a]b" becomes
                  ' [a]]b].
                  Dim sQuotedName As String = sEntityType.Replace("]", "]]")
                  sSql.Append("select name from [" & sQuotedName & "] where [" & sQuotedName & "id]= ?")
                  args.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
               End If
         End Select

         ' ExecuteScalar returns the first column of the first row.
         Dim oVal As Object = db.ExecuteScalar(sSql.ToString(), args, CommandType.Text, 0)
         ' A DBNull result passes this check and converts to an empty string through ToString, so
         ' both a missing row and a null name give an empty caption.
         If Not oVal Is Nothing Then
            Return oVal.ToString
         Else
            Return String.Empty
         End If
      Catch ex As Exception
         Throw ex
      Finally
         db.Dispose()
      End Try
   End Function

   ''' <summary>
   ''' Resolves a team folder to the table and id of its associated record, then delegates to the
   ''' two-argument overload to read that record's name.
   ''' </summary>
   Private Function _getEntityCaption(ByVal sTeamFolderId As String) As String
      Dim db As New DBAccess
      Dim args As New Collections.ArrayList
      Dim sSql As New Text.StringBuilder
      Dim dr As IDataReader
      Dim sTableName As String = String.Empty
      Dim sEntityId As String = String.Empty
      Dim sEntityDesc As String = String.Empty
      Try
         'Get Appropriate SQL statement according to the Entity '
         sSql.Append("SELECT ta.TableName, tf.EntityId ")
         sSql.Append("FROM TeamFolder tf WITH (NOLOCK) INNER JOIN TableAbbrev ta WITH (NOLOCK) ")
         sSql.Append("ON tf.EntityType = ta.Abbreviation WHERE tf.TeamFolderId=?")
         args.Add(New CPDBParameter("@TeamFolderId", DbType.Guid, Utility.GetGUID(sTeamFolderId)))

         ' CommandBehavior.CloseConnection ties the connection's lifetime to the reader.
         dr = db.ExecuteReader(sSql.ToString(), args, CommandType.Text, CommandBehavior.CloseConnection, 0)
         If dr.Read Then
            ' A null table name or entity id leaves the empty default; an empty table name makes
            ' the other overload build no SQL at all.
            If Not dr.IsDBNull(0) Then sTableName = dr.GetString(0)
            If Not dr.IsDBNull(1) Then sEntityId = dr.GetGuid(1).ToString
            ' The table name goes through the lower-case switch, so "Contact" hits the contact
            ' case and any table not listed falls to the generic name-and-id query.
            Return _getEntityCaption(sTableName, sEntityId)
         Else
            Return String.Empty
         End If
      Catch ex As Exception
         Throw ex
      Finally
         db.Dispose()
      End Try
   End Function

   ''' <summary>
   ''' Loads the knowledge-management subcategories of a category for a resource and returns them
   ''' with an extra leading entry whose id is Guid.Empty and whose text is sFirstElement.
   ''' </summary>
   Private Function _GetSubCategory(ByVal sResourceID As String, ByVal sCategoryID As String, ByVal sFirstElement As String) As DataSet
      Dim db As New DBAccess
      Dim dsSubCategories As DataSet = Nothing
      Dim dsSubCategoriesToSend As DataSet = Nothing
      Dim dr As DataRow = Nothing
      Dim args As New Collections.ArrayList

      Try
         args.Add(New CPDBParameter("@ResourceID", DbType.Guid, Utility.GetGUID(sResourceID)))
         args.Add(New CPDBParameter("@CategoryID", DbType.Guid, Utility.GetGUID(sCategoryID)))
         ' The stored procedure LoadKMSubCategory receives the resource and category as GUID
         ' parameters.
         dsSubCategories = db.ExecuteDataSet("LoadKMSubCategory", args, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)

         'Copy the original dataset structure,  
         dsSubCategoriesToSend = dsSubCategories.Clone

         'insert first row
         Dim dt As DataTable = dsSubCategoriesToSend.Tables(0)
         ' Clone copies only the schema, so this placeholder becomes the first row; column 0 must
         ' accept a Guid and column 1 a string.
         dr = dt.NewRow
         dt.Rows.Add(dr)
         dr(0) = Guid.Empty
         dr(1) = sFirstElement
         ' Merge brings the loaded rows in after the placeholder, so for two loaded subcategories
         ' the result holds three rows with sFirstElement first.
         dsSubCategoriesToSend.Merge(dsSubCategories)
         If Not dsSubCategories Is Nothing Then
            Return dsSubCategoriesToSend
         Else
            Return Nothing
         End If
      Catch ex As Exception
         Throw ex
      Finally
         db.Dispose()
      End Try

   End Function

   ''' <summary>
   ''' Asks the database function F_FindResourceFeature whether the resource holds a feature code
   ''' and returns that answer as a Boolean.
   ''' </summary>
   Private Function _ResourceCheckFeature(ByVal sResourceId As String, ByVal sFeatureCode As String) As Boolean
      Dim db As New DBAccess
      Dim args As New Collections.ArrayList
      Dim sSql As New Text.StringBuilder
      Dim dr As IDataReader
      Try
         ' The two ? markers are filled in order by the resource GUID and then the feature code
         ' added below.
         sSql.Append("SELECT dbo.F_FindResourceFeature(?, ?) as Access")
         args.Add(New CPDBParameter("@ResourceId", DbType.Guid, Utility.GetGUID(sResourceId)))
         args.Add(New CPDBParameter("@FeatureCode", DbType.String, sFeatureCode))
         dr = db.ExecuteReader(sSql.ToString(), args, CommandType.Text, CommandBehavior.CloseConnection, 0)
         If dr.Read Then
            ' GetBoolean reads the single Access column; when no row comes back the method returns
            ' False.
            Return dr.GetBoolean(0)
         Else
            Return False
         End If
      Catch ex As Exception
         Throw ex
      Finally
         db.Dispose()
      End Try
   End Function


End Class

End Namespace
