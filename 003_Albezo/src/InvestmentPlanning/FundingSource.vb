Imports System
Imports System.Text
Imports System.Data
Imports System.Xml
Imports Albezo.InvestmentPlanning.FundingSource
Imports Albezo.CommonServices
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.DataAccess
Imports Albezo.BusinessServices.ConfigurableFields.DataController
Imports System.Data.SqlClient

Namespace InvestmentPlanning

  ''' <summary>
  ''' Each instance keeps one funding source's column values in oFundingSource, and create and
  ''' update write only the columns that have been set. Each method opens its own DBAccess for the
  ''' call.
  ''' </summary>
  Public Class FundingSource

#Region "Declare objects and Declare roperty variables "

#Region "Declare structure"
    'Structure for Funding Source properties
    Public Structure CPStructure
      ''' <summary>
      ''' The column name is also used as the dictionary key. CPDataType is the DbType of the
      ''' parameter sent for CPValue.
      ''' </summary>
      Public CPColumnName As String
      'Column Name
      Public CPDataType As System.Data.DbType
      'Datatype
      Public CPValue As Object
    End Structure
#End Region

    'Declare Private Variables
    Private miCommandTimeout As Int32 = 0
    ''' <summary>
    ''' If this has fewer than two characters, as after the parameterless constructor, methods fall
    ''' back to the parameterless DBAccess.
    ''' </summary>
    Private msConnectionString As String = String.Empty
    Private msProvider As String = String.Empty
    ''' <summary>
    ''' Holds one entry per column whose property setter has run, keyed by the column name. Create
    ''' and update build their column lists, "?" markers and parameters in the same pass over this
    ''' dictionary, so the SQL text and the values stay aligned whatever order the entries come out
    ''' in. A column that was never set is absent, not null, and so is left out of the statement
    ''' entirely.
    ''' </summary>
    Private oFundingSource As New Dictionary(Of String, CPStructure)
    Private sFundingSubSourceXML As String = String.Empty
    ''' <summary>
    ''' Filled only by GetFundingSourceByFundingSourceId, from the EntityName column produced by the
    ''' CROSS APPLY, and only when the row's EntityId is not the empty Guid.
    ''' </summary>
    Private _entityName As String
    ''' <summary>
    ''' Filled by the load from the Resources FullName join, and only when the source has a
    ''' non-empty ResourceId and the joined name is not DBNull.
    ''' </summary>
    Private _resourceName As String
    'Constants
    Private Const querySubSources As String = "SELECT FundingSourceId FROM IP_FundingSource WITH (NOLOCK) WHERE ParentCategoryId = @ParentCategoryId AND ParentSourceId = @ParentSourceId AND Deleted = 0x0"
    ''' <summary>
    ''' This is the string form of Guid.Empty. A stored id equal to it means none, for example a
    ''' source with no parent.
    ''' </summary>
    Private Const sEmptyGuid As String = "00000000-0000-0000-0000-000000000000"
    '========= Funding Source Properties
    'Column Names
    Private Const S_AvailableFrom As String = "AvailableFrom"
    ''' <summary>
    ''' Each column constant is used three ways: as the dictionary key, as the column name placed
    ''' into INSERT and UPDATE text, and as the DataRow column name read back by the load. Renaming
    ''' one changes all three together.
    ''' </summary>
    Private Const S_AvailableTo As String = "AvailableTo"
    Private Const S_Description As String = "Description"

    ''' <summary>
    ''' EntityId and EntityType together name the linked entity. The load passes both to
    ''' FT_FundingSourceEntity, and the EntityType codes are the same abbreviations that GetEntity
    ''' switches on.
    ''' </summary>
    Private Const S_EntityId As String = "EntityId"
    Private Const S_EntityType As String = "EntityType"
    ''' <summary>
    ''' FundingCategoryId is the source's own category. ParentCategoryId and ParentSourceId place a
    ''' sub-source under its parent, and the rollup procedures and allocation rollups all read these
    ''' three together.
    ''' </summary>
    Private Const S_FundingCategoryId As String = "FundingCategoryId"
    Private Const S_FundingClassificationId As String = "FundingClassificationId"
    Private Const S_FundingSourceId As String = "FundingSourceId"
    ''' <summary>
    ''' The property is FundingSourceName, but the column, the dictionary key and the DataRow field
    ''' are all "SourceName".
    ''' </summary>
    Private Const S_FundingSourceName As String = "SourceName"
    Private Const S_ParentCategoryId As String = "ParentCategoryId"
    Private Const S_ParentSourceId As String = "ParentSourceId"
    Private Const S_ResourceId As String = "ResourceId"
#End Region

#Region "Procedures for initialising"

    '---------------------------------------------------------------------------
    ' Create an instance of the FundingSource Class
    '---------------------------------------------------------------------------
    Public Sub New()

    End Sub
    '---------------------------------------------------------------------------
    ' Create an instance of the FundingSource Class and initialise db connection settings
    '---------------------------------------------------------------------------
    Public Sub New(ByVal sProvider As String, ByVal sConnectionString As String, ByVal sCommandTimeout As String)

      ' The constructor only stores the settings. No connection is opened until a method builds
      ' its own DBAccess from them.
      msProvider = sProvider
      msConnectionString = sConnectionString
      ' An empty or non-numeric timeout string throws InvalidCastException here.
      miCommandTimeout = CType(sCommandTimeout, Int32)

    End Sub
#End Region

#Region "Properties"

    ''' <summary>
    ''' This reads DateTime.MinValue when the date was never set or was loaded as NULL. Create and
    ''' update take that value to mean no date.
    ''' </summary>
    Public Property AvailableFrom() As DateTime
      Get
        ' CDate of Nothing yields the default Date, which is how an unset entry becomes
        ' DateTime.MinValue.
        Return CDate(GetFundingSourceProperty(S_AvailableFrom))
      End Get
      Set(ByVal value As DateTime)
        ' Assigning any value, including DateTime.MinValue, adds or replaces the entry. The column
        ' is then written on the next create or update, where MinValue is treated as no date.
        SetFundingSourceProperty(S_AvailableFrom, System.Data.DbType.DateTime, value)
      End Set
    End Property

    ''' <summary>
    ''' Behaves the same as AvailableFrom. It reads DateTime.MinValue when unset, create omits a
    ''' MinValue date, and update writes NULL for it.
    ''' </summary>
    Public Property AvailableTo() As DateTime
      Get
        Return CDate(GetFundingSourceProperty(S_AvailableTo))
      End Get
      Set(ByVal value As DateTime)
        SetFundingSourceProperty(S_AvailableTo, System.Data.DbType.DateTime, value)
      End Set
    End Property

    Public Property Description() As String
      Get
        Return CStr(GetFundingSourceProperty(S_Description))
      End Get
      Set(ByVal value As String)
        ' Setting the description, even to an empty string, marks the column for writing with
        ' DbType.String. Only a property that was never assigned stays out of the statement.
        SetFundingSourceProperty(S_Description, System.Data.DbType.String, value)
      End Set
    End Property

    ''' <summary>
    ''' Guid properties read Guid.Empty when unset, because CType(Nothing, Guid) gives the default
    ''' value.
    ''' </summary>
    Public Property EntityId() As Guid
      Get
        ' The stored value is unboxed back to a Guid. The load assigns row values through the
        ' Guid-typed setter, so the conversion to Guid happens when the value is set, not here.
        Return CType(GetFundingSourceProperty(S_EntityId), Guid)
      End Get
      Set(ByVal value As Guid)
        SetFundingSourceProperty(S_EntityId, System.Data.DbType.Guid, value)
      End Set
    End Property

    ''' <summary>
    ''' EntityName and ResourceName are plain fields outside the dictionary, so create and update
    ''' never write them.
    ''' </summary>
    Public Property EntityName() As String
      Get
        Return _entityName
      End Get
      Set(ByVal value As String)
        _entityName = value
      End Set
    End Property

    ''' <summary>
    ''' EntityType is kept as a string code. The load assigns it whenever the column is not DBNull,
    ''' including an empty string.
    ''' </summary>
    Public Property EntityType() As String
      Get
        Return CStr(GetFundingSourceProperty(S_EntityType))
      End Get
      Set(ByVal value As String)
        SetFundingSourceProperty(S_EntityType, System.Data.DbType.String, value)
      End Set
    End Property

    Public Property FundingCategoryId() As Guid
      Get
        Return CType(GetFundingSourceProperty(S_FundingCategoryId), Guid)
      End Get
      Set(ByVal value As Guid)
        SetFundingSourceProperty(S_FundingCategoryId, System.Data.DbType.Guid, value)
      End Set
    End Property

    ''' <summary>
    ''' GetClassificationFundingSourceId looks sub-sources up by this value. Several queries treat
    ''' an empty classification id as a plain, unclassified source.
    ''' </summary>
    Public Property FundingClassificationId() As Guid
      Get
        Return CType(GetFundingSourceProperty(S_FundingClassificationId), Guid)
      End Get
      Set(ByVal value As Guid)
        SetFundingSourceProperty(S_FundingClassificationId, System.Data.DbType.Guid, value)
      End Set
    End Property

    ''' <summary>
    ''' This returns the live dictionary, not a copy. Changes made through it are exactly what
    ''' create and update write.
    ''' </summary>
    Public ReadOnly Property FundingSourceDictionary() As Dictionary(Of String, CPStructure)
      Get
        Return oFundingSource
      End Get
    End Property

    ''' <summary>
    ''' CreateFundingSource reads the key from here, both for the INSERT and for the rollup
    ''' procedure. UpdateFundingSource and DeleteFundingSource instead take the key as an argument.
    ''' </summary>
    Public Property FundingSourceId() As Guid
      Get
        Return CType(GetFundingSourceProperty(S_FundingSourceId), Guid)
      End Get
      Set(ByVal value As Guid)
        SetFundingSourceProperty(S_FundingSourceId, System.Data.DbType.Guid, value)
      End Set
    End Property

    ''' <summary>
    ''' The property is named FundingSourceName, but the value is stored in the SourceName column.
    ''' </summary>
    Public Property FundingSourceName() As String
      Get
        Return CStr(GetFundingSourceProperty(S_FundingSourceName))
      End Get
      Set(ByVal value As String)
        SetFundingSourceProperty(S_FundingSourceName, System.Data.DbType.String, value)
      End Set
    End Property

    Public Property FundingSubSourceXML() As String
      Get
        Return sFundingSubSourceXML
      End Get
      Set(ByVal value As String)
        sFundingSubSourceXML = value
      End Set
    End Property

    Public Property ParentCategoryId() As Guid
      Get
        Return CType(GetFundingSourceProperty(S_ParentCategoryId), Guid)
      End Get
      Set(ByVal value As Guid)
        SetFundingSourceProperty(S_ParentCategoryId, System.Data.DbType.Guid, value)
      End Set
    End Property

    ''' <summary>
    ''' Reads Guid.Empty for a top-level source, either because the load skipped an empty value or
    ''' because it was never set. UpdateFundingAllocation uses that to skip the parent rollup.
    ''' </summary>
    Public Property ParentSourceId() As Guid
      Get
        Return CType(GetFundingSourceProperty(S_ParentSourceId), Guid)
      End Get
      Set(ByVal value As Guid)
        SetFundingSourceProperty(S_ParentSourceId, System.Data.DbType.Guid, value)
      End Set
    End Property

    ''' <summary>
    ''' The load fills ResourceName only alongside a non-empty ResourceId.
    ''' </summary>
    Public Property ResourceId() As Guid
      Get
        Return CType(GetFundingSourceProperty(S_ResourceId), Guid)
      End Get
      Set(ByVal value As Guid)
        SetFundingSourceProperty(S_ResourceId, System.Data.DbType.Guid, value)
      End Set
    End Property

    ''' <summary>
    ''' Plain field, never written by create or update.
    ''' </summary>
    Public Property ResourceName() As String
      Get
        Return _resourceName
      End Get
      Set(ByVal value As String)
        _resourceName = value
      End Set
    End Property

#End Region


#Region "Procedures for Get"
    '---------------------------------------------------------------------------------------------------
    ' Get Entity from Entity Type
    '---------------------------------------------------------------------------------------------------
    Public Function GetEntity(ByVal sResourceId As String, ByVal sEntityType As String, ByVal sCriteria As String, ByRef strError As String, Optional ByVal sLanguage As String = "E", Optional ByVal bITD As Boolean = False, Optional ByVal code As String = "") As DataSet

      ' Declared as Nothing so the Finally block can tell whether construction succeeded before
      ' releasing.
      Dim objDataAccess As DBAccess = Nothing
      Dim arParams As New ArrayList
      Dim dsEntity As New DataSet
      Dim sSQLText As String = String.Empty

      ' Cleared on entry, so a successful call leaves the ByRef error empty. On failure it holds
      ' the prefixed message while the exception is also thrown.
      strError = String.Empty
      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If
        ' Markers are positional "?", and parameters are matched by order, not by name. Adding a
        ' marker means adding its parameter at the same position.
        Select Case sEntityType
          Case "BDG"
            ' Only rows with an accessible AccessCheck entry for this resource are returned. Most
            ' other cases use the same rule.
            sSQLText = "select b.BudgetId, b.BudgetName from Budget b WITH (NOLOCK) INNER JOIN [dbo].[AccessCheck_Budget] ac ON ac.BudgetId = b.BudgetId AND ac.ResourceId = ? AND ac.Accessible = 0x1 WHERE b.BudgetName like ? ORDER BY b.BudgetName"
            ' New Guid throws FormatException for a resource id that is not a GUID. That happens
            ' before any query runs, and the Catch below wraps it.
            arParams.Add(New CPDBParameter("@ResourceId", System.Data.DbType.Guid, New Guid(sResourceId)))
            ' Searches are prefix matches because the criteria gets a trailing "%". A "%" or "_"
            ' inside the criteria still acts as a wildcard; only RES declares '|' as the escape
            ' character.
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))

          ' Campaigns, competitors, metrics, scenarios, GL codes, cost centres, roles and
          ' projected requests are searched without any AccessCheck join, so every user sees the
          ' same rows.
          Case "CAM"
            sSQLText = "select CampaignId, name from Campaign WITH (NOLOCK) where Deleted=0 and Name like ? Order By name"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))

          Case "COM"
            sSQLText = "select CompetitorId, Name from Competitors WITH (NOLOCK) where Deleted=0 and Name like ? Order By name"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))

          Case "CON"
            sSQLText = "select c.ContactId, c.Name from Contact c WITH (NOLOCK) INNER JOIN [dbo].[AccessCheck_Contact] ac ON ac.ContactId = c.ContactId AND ac.ResourceId = ? AND ac.Accessible = 0x1 WHERE c.Name like ? ORDER BY c.Name"
            arParams.Add(New CPDBParameter("@ResourceId", System.Data.DbType.Guid, New Guid(sResourceId)))
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))

          Case "CUS"
            sSQLText = "select c.CustomerId, c.Name from Customer c WITH (NOLOCK) INNER JOIN [dbo].[AccessCheck_Customer] ac ON ac.CustomerId = c.CustomerId AND ac.ResourceId = ? AND ac.Accessible = 0x1 WHERE c.Name like ? ORDER BY c.Name"
            arParams.Add(New CPDBParameter("@ResourceId", System.Data.DbType.Guid, New Guid(sResourceId)))
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))

          Case "ENG"
            sSQLText = "select e.EngagementId, e.Name from Engagement e WITH (NOLOCK) INNER JOIN [dbo].[AccessCheck_Engagement] ac ON ac.EngagementId = e.EngagementId AND ac.ResourceId = ? AND ac.Accessible = 0x1 WHERE e.Name like ? ORDER BY e.Name"
            arParams.Add(New CPDBParameter("@ResourceId", System.Data.DbType.Guid, New Guid(sResourceId)))
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))

          Case "INV"
            ' Invoices are matched on DisplayInvoiceId, the shown number, rather than on a name
            ' column.
            sSQLText = "select i.InvoiceId, i.DisplayInvoiceID from Invoice i WITH (NOLOCK) INNER JOIN [dbo].[AccessCheck_Invoice] ac ON ac.InvoiceId = i.InvoiceId AND ac.ResourceId = ? AND ac.Accessible = 0x1 WHERE i.DisplayInvoiceId like ? ORDER BY i.DisplayInvoiceId"
            arParams.Add(New CPDBParameter("@ResourceId", System.Data.DbType.Guid, New Guid(sResourceId)))
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))

          ' Metrics must also be Active, in addition to not being deleted.
          Case "IPM"
            sSQLText = "select MetricId, Name from IPIMetric WITH (NOLOCK) where Deleted=0 and Active=1 and Name like ? Order by name"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))

          Case "KMA"
            ' KMA and KMV call the SearchKm stored procedure with named parameters and the raw
            ' criteria, with no "%" added.
            arParams.Add(New CPDBParameter("@userId", System.Data.DbType.Guid, New Guid(sResourceId)))
            arParams.Add(New CPDBParameter("@SearchFor", System.Data.DbType.String, sCriteria))
            sSQLText = "SearchKm"

          ' KMV builds exactly the same call as KMA, and both are routed to the stored-procedure
          ' branch below.
          Case "KMV"
            arParams.Add(New CPDBParameter("@userId", System.Data.DbType.Guid, New Guid(sResourceId)))
            arParams.Add(New CPDBParameter("@SearchFor", System.Data.DbType.String, sCriteria))
            sSQLText = "SearchKm"

          Case "KNB"
            ' The title marker comes before the creator marker here, so the criteria parameter is
            ' added first. This is the reverse of the AccessCheck cases, which add the resource id
            ' first.
            sSQLText = "SELECT KBId, Title FROM KnowledgeBase WITH (nolock) WHERE Deleted = 0 AND Title like ? AND ((Approved=1 AND isPublic=1) OR CreatedBy=?) order by  Title "
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))
            arParams.Add(New CPDBParameter("@resourceId", System.Data.DbType.Guid, New Guid(sResourceId)))

          Case "MTR"
            ' Without any of these features no query is set, and no rows are returned.
            If (CPFeatures.CheckFeature(sResourceId, "VM")) Or CPFeatures.CheckFeature(sResourceId, "CMT") Or CPFeatures.CheckFeature(sResourceId, "MM") Then
              ' The display name is built in SQL. For a material with no reference number and no
              ' description it reads "ProductName(ProjectName, dd/mm/yyyy)", because style 103
              ' formats the date that way. With a description, its first 20 characters are
              ' appended inside the brackets, and a reference number is prefixed with a space.
              sSQLText = "SELECT M.MaterialId, 'MName'= CASE " &
              "WHEN ReferenceNum IS NULL and M.Description is null THEN P.ProductName + '(' + j.Name + ', ' + convert(varchar(20), M.MaterialDate, 103) + ')' " &
              "WHEN ReferenceNum IS NULL and M.Description is NOT null THEN P.ProductName + '(' + j.Name + ', ' + convert(varchar(20), M.MaterialDate, 103) +', ' + SUBSTRING(M.Description, 1, 20) + ')' " &
              "WHEN ReferenceNum IS NOT NULL and M.Description is NOT null THEN ReferenceNum + ' ' + P.ProductName + '(' + j.Name + ', ' + convert(varchar(20), M.MaterialDate, 103) +', ' + SUBSTRING(M.Description, 1, 20) + ')' " &
              "ELSE ReferenceNum + ' ' + P.ProductName + '(' + j.Name + ', ' + convert(varchar(20), M.MaterialDate, 103) + ')' End " &
              "FROM Materials M WITH (NOLOCK) INNER JOIN Product P WITH (NOLOCK) ON M.ProductId = P.ProductId " &
              "INNER JOIN [dbo].[AccessCheck_Project] ac ON ac.ProjectId = m.ProjectId AND ac.ResourceId = ? AND ac.Accessible = 0x1 " &
              "INNER JOIN Project j WITH (NOLOCK) ON ac.ProjectId = j.ProjectId " &
              "WHERE M.Deleted=0 and (P.ProductName like ? or ReferenceNum like ?) ORDER BY MName "
              ' The three markers are, in order, the resource id in the AccessCheck join, the
              ' product-name pattern and the reference-number pattern. The same pattern value
              ' fills both of the last two.
              arParams.Add(New CPDBParameter("@ResourceId", System.Data.DbType.Guid, New Guid(sResourceId)))
              arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))
              arParams.Add(New CPDBParameter("@criteria1", System.Data.DbType.String, sCriteria & "%"))
            End If

          Case "OPP"
            sSQLText = "select o.OpportunityId, o.Name from Opportunity o WITH (NOLOCK) INNER JOIN [dbo].[AccessCheck_Opportunity] ac ON ac.OpportunityId = o.OpportunityId AND ac.ResourceId = ? AND ac.Accessible = 0x1 WHERE o.Name like ? ORDER BY o.Name"
            arParams.Add(New CPDBParameter("@ResourceId", System.Data.DbType.Guid, New Guid(sResourceId)))
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))

          Case "PRJ"
            sSQLText = "select p.ProjectId, p.Name from Project p WITH (NOLOCK) INNER JOIN [dbo].[AccessCheck_Project] ac ON ac.ProjectId = p.ProjectId AND ac.ResourceId = ? AND ac.Accessible = 0x1 WHERE p.Name like ? ORDER BY p.Name "
            arParams.Add(New CPDBParameter("@ResourceId", System.Data.DbType.Guid, New Guid(sResourceId)))
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))

          Case "POR"
            sSQLText = "select p.PortfolioId, p.Name from Portfolio p WITH (NOLOCK) INNER JOIN [dbo].[AccessCheck_Portfolio] ac ON ac.PortfolioId = p.PortfolioId AND ac.ResourceId = ? AND ac.Accessible = 0x1 WHERE p.Name like ? ORDER BY p.Name "
            arParams.Add(New CPDBParameter("@ResourceId", System.Data.DbType.Guid, New Guid(sResourceId)))
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))

          Case "PRD"
            sSQLText = "select p.ProductId, p.ProductName from Product p WITH (NOLOCK) INNER JOIN [dbo].[AccessCheck_Product] ac ON ac.ProductId = p.ProductId AND ac.ResourceId = ? AND ac.Accessible = 0x1 WHERE p.ProductName like ? ORDER BY p.ProductName"
            arParams.Add(New CPDBParameter("@ResourceId", System.Data.DbType.Guid, New Guid(sResourceId)))
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))

          Case "RPT"
            ' The first half lists DTC-category report definitions that the resource reaches
            ' through a role or a direct assignment. The second half lists reports that are not
            ' portal reports and not pending save, and that the resource created or reaches the
            ' same ways. UNION removes duplicate rows, and both halves name the display column
            ' RName.
            sSQLText = "SELECT distinct rdd.ReportIdentifier, rdd.Name RName " &
                        "FROM ReportCategories rc, ReportDefinitionDescription rdd " &
                        "WHERE(rc.ReportCategory = rdd.ReportCategory) and " &
                        "(rdd.ReportIdentifier in (select mpr.Id from multipurposeroles mpr WHERE mpr.RoleId IN (select rr.RoleId from resourcerole rr where rr.resourceid = ?)) or " &
                        "(rdd.ReportIdentifier in (SELECT mp.Id FROM MultiPurposeResource mp WHERE mp.resourceid = ?))) and " &
                        "upper(rc.Category) = 'DTC' and " &
                        "rdd.Name like ? " &
                        "union " &
                        "SELECT Rdd.ReportId, CASE WHEN rdd.NamePCId IS NULL THEN rdd.Name ELSE dbo.F_GetStringLookUp(?, rdd.NamePCId, ?) END as RName " &
                        "FROM Report rdd left outer join pagecontent pg on rdd.namePCId = pg.pagecontentid and pg.code = ? " &
                        "WHERE(Rdd.Portal = 0 And Rdd.PendingSave = 0) and " &
                        "(Rdd.CreatedBy = ? or " &
                        "(Rdd.ReportId in (select mpr.Id from multipurposeroles mpr WHERE mpr.RoleId IN (select rr.RoleId from resourcerole rr where rr.resourceid = ?))) or " &
                        "(rdd.Reportid in (SELECT mp.Id FROM MultiPurposeResource mp WHERE mp.resourceid = ?))) " &
                        "and (rdd.NamePCId like ? or dbo.F_GetStringLookUp('E', rdd.NamePCId, 0) like ?) " &
                        "order by RName"

            ' The eleven parameters fill the eleven markers in text order: two resource ids, the
            ' name criteria, language, ITD flag, page-content code, three resource ids and two
            ' criteria.
            arParams.Add(New CPDBParameter("@resourceId", System.Data.DbType.Guid, New Guid(sResourceId)))
            arParams.Add(New CPDBParameter("@resourceId1", System.Data.DbType.Guid, New Guid(sResourceId)))
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))
            ' The language and ITD flag feed only the F_GetStringLookUp call in the select list.
            ' The second name test in the WHERE clause calls the same function with fixed 'E' and
            ' 0.
            arParams.Add(New CPDBParameter("@Lang", System.Data.DbType.String, sLanguage))
            arParams.Add(New CPDBParameter("@ITDFlag", System.Data.DbType.Boolean, bITD))
            arParams.Add(New CPDBParameter("@Code", System.Data.DbType.String, code))
            arParams.Add(New CPDBParameter("@resourceId2", System.Data.DbType.Guid, New Guid(sResourceId)))
            arParams.Add(New CPDBParameter("@resourceId3", System.Data.DbType.Guid, New Guid(sResourceId)))
            arParams.Add(New CPDBParameter("@resourceId4", System.Data.DbType.Guid, New Guid(sResourceId)))
            arParams.Add(New CPDBParameter("@criteria1", System.Data.DbType.String, sCriteria & "%"))
            arParams.Add(New CPDBParameter("@criteria2", System.Data.DbType.String, sCriteria & "%"))

          Case "REQ"
            ' Requests are matched on RequestNum, through the same AccessCheck pattern as the
            ' other secured entities.
            sSQLText = "select r.RequestId, r.RequestNum from Request r WITH (NOLOCK) INNER JOIN [dbo].[AccessCheck_Request] ac ON ac.RequestId = r.RequestId AND ac.ResourceId = ? AND ac.Accessible = 0x1 WHERE r.RequestNum like ? ORDER BY r.RequestNum"
            arParams.Add(New CPDBParameter("@ResourceId", System.Data.DbType.Guid, New Guid(sResourceId)))
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))

          Case "RSQ"
            ' Projected resource requests have no Deleted filter and no access filter.
            sSQLText = "select RequestId, RequestNumber from ProjectedResourcesRequest WITH (NOLOCK) where RequestNumber like ? Order by RequestNumber"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))

          Case "RES"
            ' Only licensed resources are searched, and a match on either Name or AlternateName
            ' qualifies. This case returns three columns instead of the usual two.
            sSQLText = "SELECT R.ResourceId, R.Name, R.AlternateName FROM Resources R  WITH (NOLOCK) " &
                       "INNER JOIN [dbo].[AccessCheck_Resource] ac ON ac.EntityId = r.ResourceId AND ac.ResourceId = ? AND ac.Accessible = 0x1 " &
                       " WHERE R.Licensed = 0x1 AND  (R.Name like ? ESCAPE '|' " &
                       " OR R.AlternateName like ? ESCAPE '|' )" &
                       " ORDER BY R.Name, R.AlternateName"

            arParams.Add(New CPDBParameter("@ResourceId", System.Data.DbType.Guid, New Guid(sResourceId)))
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))
            arParams.Add(New CPDBParameter("@criteria1", System.Data.DbType.String, sCriteria & "%"))

          Case "ROL"
            ' Roles have no Deleted filter, so every role whose name matches is listed.
            sSQLText = "select RoleId, Name from Role WITH (NOLOCK) Where Name like ? Order by Name"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))

          Case "SUR"
            ' SVA sees every non-deleted survey. SVC, SVR and SVT see surveys where they hold E or
            ' V access, plus surveys with no access rows at all. Anyone else gets nothing.
            If CPFeatures.CheckFeature(sResourceId, "SVA") Then
              ' This branch has no ORDER BY, so rows are not sorted by name, unlike the restricted
              ' branch below.
              sSQLText = "SELECT SurveyId, SurveyName" &
                           " FROM Survey S" &
                           " WHERE S.Deleted = 0 AND S.SurveyName like ? "

              arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))
            Else
              ' VB's Or evaluates every operand, so all three feature checks run even when the
              ' first one already succeeds.
              If CPFeatures.CheckFeature(sResourceId, "SVC") Or CPFeatures.CheckFeature(sResourceId, "SVR") Or CPFeatures.CheckFeature(sResourceId, "SVT") Then

                sSQLText = "SELECT SurveyId, SurveyName" &
                          " FROM Survey S" &
                          " WHERE S.Deleted = 0 AND S.SurveyName like ? AND (S.SurveyId IN (SELECT DISTINCT A.SurveyId" &
                          " FROM SurveyAccess A" &
                          " WHERE A.OperatorId=?" &
                          " AND A.Deleted = 0" &
                          " AND UPPER(A.AccessCode) IN ('E', 'V')) OR NOT EXISTS(SELECT DISTINCT A.SurveyId" &
                          " FROM SurveyAccess A WHERE A.SurveyId = S.SurveyId))" &
                          " order by SurveyName"
                ' The name marker comes before OperatorId in the text, so criteria is added before
                ' the resource id.
                arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))
                arParams.Add(New CPDBParameter("@resourceId", System.Data.DbType.Guid, New Guid(sResourceId)))

              End If
            End If

          Case "TSK"
            sSQLText = "select t.TaskId, t.Name from Tasks t WITH (NOLOCK) INNER JOIN [dbo].[AccessCheck_Task] ac ON ac.TaskId = t.TaskId AND ac.ResourceId = ? AND ac.Accessible = 0x1 WHERE t.Name like ? ORDER BY t.Name"
            arParams.Add(New CPDBParameter("@ResourceId", System.Data.DbType.Guid, New Guid(sResourceId)))
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))

          Case "TMF"
            ' Only folders that the resource is a member of are returned. The name test runs in
            ' the subquery, and the membership join can repeat a folder once per matching member
            ' row.
            sSQLText = "SELECT tf.TeamFolderId,tf.Name FROM TeamFolder tf, TeamMembers tm WHERE(tf.TeamFolderId = tm.TeamFolderId) AND tf.TeamFolderId IN (SELECT TeamFolderId FROM TeamFolder WHERE upper(Name) like ?) AND tf.Deleted=0 and tm.ResourceId = ? ORDER BY tf.Name"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))
            arParams.Add(New CPDBParameter("@resourceId", System.Data.DbType.Guid, New Guid(sResourceId)))

          Case "WKG"
            sSQLText = "select w.WorkgroupId, w.Name from Workgroup w WITH (NOLOCK) INNER JOIN [dbo].[AccessCheck_Workgroup] ac ON ac.WorkgroupId = w.WorkgroupId AND ac.ResourceId = ? AND ac.Accessible = 0x1 WHERE w.Name like ? ORDER BY w.Name"
            arParams.Add(New CPDBParameter("@ResourceId", System.Data.DbType.Guid, New Guid(sResourceId)))
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))

          Case "GLA"
            ' GL codes and cost centres return their code or key column as the first column, in
            ' place of a Guid named Id. For cost centres that column is CostCenter itself.
            sSQLText = "select ID, GLACode from GLACodes WITH (NOLOCK) where Deleted=0x0 AND GLACode like ? ORDER BY GLACode"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))

          Case "CTC"
            sSQLText = "select CostCenter, Name from CostCenters WITH (NOLOCK) where Deleted=0x0 AND Name like ? ORDER BY Name"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))

          Case "SCE"
            sSQLText = "select ScenarioId, Name from Scenario WITH (NOLOCK) where Deleted=0x0 AND Name like ? ORDER BY Name"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))

            'Funding Entity Selection
          Case "FSR"
            ' Funding-source search is available only with the MFS feature. Without it no query is
            ' set, and the empty DataSet is returned.
            If CPFeatures.CheckFeature(sResourceId, "MFS") Then
              ' Sub-sources are shown as "Parent-Child". The outer join together with "p.Deleted
              ' is null" keeps top-level sources that have no parent row.
              sSQLText = "SELECT s.FundingSourceId, Case When s.ParentSourceId<>'00000000-0000-0000-0000-000000000000' Then p.SourceName + '-' + s.SourceName" &
                         vbTab & "Else s.SourceName End as SourceName" &
                         " FROM IP_FundingSource AS s WITH (NOLOCK)" &
                         " Left OUter JOIN IP_FundingSource AS p WITH (NOLOCK) ON s.ParentSourceId = p.FundingSourceId" &
                         " WHERE s.Deleted=0 and (p.Deleted=0 or p.Deleted is null) and (s.SourceName like ? or p.SourceName like ?)ORDER BY SourceName"
              ' Both patterns are the same text, so a search matches either the sub-source's own
              ' name or its parent's name. Searching "Gr" lists child "Alpha" under parent
              ' "Grants" as "Grants-Alpha".
              arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.String, sCriteria & "%"))
              arParams.Add(New CPDBParameter("@criteria1", System.Data.DbType.String, sCriteria & "%"))
            End If
        End Select

        ' For an unknown type, or a failed feature check, no query runs and the empty DataSet
        ' created above is returned rather than Nothing.
        If sEntityType <> "" And sSQLText <> "" Then
          ' Only the KMA and KMV cases name a stored procedure. Every other case is sent as
          ' command text with positional markers.
          If sEntityType = "KMA" Or sEntityType = "KMV" Then

            dsEntity = objDataAccess.ExecuteDataSet(sSQLText, arParams, CommandType.StoredProcedure, MissingSchemaAction.Add, Me.miCommandTimeout)

          Else


            dsEntity = objDataAccess.ExecuteDataSet(sSQLText, arParams, CommandType.Text, MissingSchemaAction.Add, Me.miCommandTimeout)

          End If
        End If

      Catch ex As Exception
        strError = "GetEntity --> " & ex.Message.ToString()
        Throw New Exception(strError, ex.InnerException)
      Finally
        ' Runs whether the query succeeded, returned nothing or threw, so each call's DBAccess is
        ' released exactly once.
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        arParams = Nothing
      End Try

      Return (dsEntity)

    End Function
    '---------------------------------------------------------------------------------------------------
    ' Get entity by EntityId
    '---------------------------------------------------------------------------------------------------
    Public Function GetEntityByEntityId(ByVal sEntityType As String, ByVal EntityId As Guid, ByRef strError As String, Optional ByVal sLanguage As String = "E", Optional ByVal bITD As Boolean = False) As DataSet

      Dim objDataAccess As DBAccess = Nothing
      Dim arParams As New ArrayList
      Dim dsEntity As DataSet = Nothing
      Dim sSQLText As String = String.Empty

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' Lookups by id apply no AccessCheck join and no Deleted filter, unlike GetEntity.
        Select Case sEntityType
          ' Each case except RPT binds the single id under the label @criteria. With positional
          ' markers, that label has no effect on matching.
          Case "BDG"
            sSQLText = "select BudgetId, BudgetName from Budget WITH (NOLOCK) WHERE BudgetId=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "CAM"
            sSQLText = "select CampaignId, name from Campaign WITH (NOLOCK) where CampaignId=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "COM"
            sSQLText = "select CompetitorId, Name from Competitors WITH (NOLOCK) where CompetitorId=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "CON"
            sSQLText = "select ContactId, Name from Contact WITH (NOLOCK) WHERE ContactId=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "CUS"
            sSQLText = "select CustomerId, Name from Customer WITH (NOLOCK) WHERE CustomerId=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "ENG"
            sSQLText = "select EngagementId, Name from Engagement WITH (NOLOCK) WHERE EngagementId=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "INV"
            sSQLText = "select InvoiceId, DisplayInvoiceID from Invoice WITH (NOLOCK) WHERE InvoiceId=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "IPM"
            sSQLText = "select MetricId, Name from IPIMetric WITH (NOLOCK) where MetricId=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "KMA"
            ' Both knowledge-management codes read KMattachment directly with a text query here,
            ' unlike the SearchKm procedure that GetEntity uses.
            sSQLText = "select AttachmentId, Title from KMattachment WITH (NOLOCK) where AttachmentId=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "KMV"
            sSQLText = "select AttachmentId, Title from KMattachment WITH (NOLOCK) where AttachmentId=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "KNB"
            sSQLText = "SELECT KBId, Title FROM KnowledgeBase WITH (NOLOCK) WHERE KBId=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "MTR"
            ' Product and project are joined in the WHERE clause, which acts as an inner join. A
            ' material missing either one returns no row. The display name uses the same CASE as
            ' the search.
            sSQLText = "SELECT M.MaterialId, 'MName' = CASE WHEN ReferenceNum IS NULL and M.Description is null THEN P.ProductName + '(' + j.Name + ', ' + convert(varchar(20), M.MaterialDate, 103) + ')'" &
                       "WHEN ReferenceNum IS NULL and M.Description is NOT null THEN P.ProductName + '(' + j.Name + ', ' + convert(varchar(20), M.MaterialDate, 103) +', ' + SUBSTRING(M.Description, 1, 20) + ')' " &
                       "WHEN ReferenceNum IS NOT NULL and M.Description is NOT null THEN ReferenceNum + ' ' + P.ProductName + '(' + j.Name + ', ' + convert(varchar(20), M.MaterialDate, 103) +', ' + SUBSTRING(M.Description, 1, 20) + ')' " &
                       "ELSE ReferenceNum + ' ' + P.ProductName + '(' + j.Name + ', ' + convert(varchar(20), M.MaterialDate, 103) + ')' End " &
                       "FROM Materials M WITH (NOLOCK), Product P WITH (NOLOCK), Project j WITH (NOLOCK) " &
                       "WHERE(M.ProductId = P.ProductId And j.ProjectId = M.ProjectId) AND M.MaterialId=? "
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "OPP"
            sSQLText = "select OpportunityId, Name from Opportunity WITH (NOLOCK) WHERE OpportunityId=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "PRJ"
            sSQLText = "select ProjectId, Name from Project WITH (NOLOCK) WHERE ProjectId=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "POR"
            sSQLText = "select PortfolioId, Name from Portfolio WITH (NOLOCK) WHERE PortfolioId=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "PRD"
            sSQLText = "select ProductId, ProductName from Product WITH (NOLOCK) WHERE ProductId=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "RPT"
            ' The same id is tried both as a DTC report identifier and as a ReportId, and UNION
            ' merges the results. There is no access restriction here.
            sSQLText = "SELECT distinct rdd.ReportIdentifier, rdd.Name RName " &
                       "FROM ReportCategories rc, ReportDefinitionDescription rdd " &
                       "WHERE(rc.ReportCategory = rdd.ReportCategory) and " &
                        "upper(rc.Category) = 'DTC' and rdd.ReportIdentifier=? " &
                       "union " &
                       "SELECT Rdd.ReportId, CASE WHEN rdd.NamePCId IS NULL THEN rdd.Name ELSE dbo.F_GetStringLookUp(?, rdd.NamePCId, ?) END as RName " &
                       "FROM Report rdd " &
                       "WHERE Rdd.ReportId=? "


            ' There are four markers, in order: report identifier, language, ITD flag and report
            ' id.
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))
            arParams.Add(New CPDBParameter("@Lang", System.Data.DbType.String, sLanguage))
            arParams.Add(New CPDBParameter("@ITDFlag", System.Data.DbType.Boolean, bITD))
            arParams.Add(New CPDBParameter("@criteria1", System.Data.DbType.Guid, EntityId))

          Case "REQ"
            sSQLText = "select RequestId, RequestNum from Request WITH (NOLOCK) WHERE RequestId=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "RSQ"
            sSQLText = "select RequestId, RequestNumber from ProjectedResourcesRequest WITH (NOLOCK) where RequestId=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "RES"
            ' Returns only ResourceId and Name, without AlternateName and without the Licensed
            ' filter used in the search.
            sSQLText = "SELECT ResourceId, Name FROM Resources WITH (NOLOCK) WHERE ResourceId=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "ROL"
            sSQLText = "select RoleId, Name from Role WITH (NOLOCK) Where RoleId=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "SUR"
            sSQLText = "SELECT SurveyId, SurveyName" &
                         " FROM Survey WHERE SurveyId=? "
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "TSK"
            sSQLText = "select TaskId, Name from Tasks WITH (NOLOCK) WHERE TaskId=? "
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "TMF"
            sSQLText = "SELECT TeamFolderId, Name FROM TeamFolder WHERE TeamFolderId=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "WKG"
            sSQLText = "select WorkgroupId, Name from Workgroup WITH (NOLOCK) WHERE WorkgroupId=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "GLA"
            sSQLText = "select ID, GLACode from GLACodes WITH (NOLOCK) where ID=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "CTC"
            sSQLText = "select CostCenter, Name from CostCenters WITH (NOLOCK) where CostCenter=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

          Case "SCE"
            sSQLText = "select ScenarioId, Name from Scenario WITH (NOLOCK) where ScenarioId=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))

            'Funding Entity Selection
          Case "FSR"
            ' The FSR lookup does not require the MFS feature that GetEntity checks before
            ' searching. The parent name prefix is built the same way.
            sSQLText = "SELECT s.FundingSourceId, Case When s.ParentSourceId<>'00000000-0000-0000-0000-000000000000' Then p.SourceName + '-' + s.SourceName" &
                        vbTab & "Else s.SourceName End as SourceName" &
                        " FROM IP_FundingSource AS s WITH (NOLOCK)" &
                        " Left OUter JOIN IP_FundingSource AS p WITH (NOLOCK) ON s.ParentSourceId = p.FundingSourceId WHERE s.FundingSourceId=?"
            arParams.Add(New CPDBParameter("@criteria", System.Data.DbType.Guid, EntityId))
        End Select

        ' An unknown type returns Nothing, not an empty DataSet.
        If sEntityType <> "" And sSQLText <> "" Then
          ' Every case here, including KMA and KMV, runs as command text.
          dsEntity = objDataAccess.ExecuteDataSet(sSQLText, arParams, CommandType.Text, MissingSchemaAction.Add, Me.miCommandTimeout)
        End If

      Catch ex As Exception
        strError = "GetEntityByEntityId --> " & ex.Message.ToString()
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        arParams = Nothing
      End Try

      Return (dsEntity)

    End Function
    '---------------------------------------------------------------------------------------------------
    ' Get Entity Status
    '---------------------------------------------------------------------------------------------------
    Public Function GetEntityStatus(ByVal sEntityType As String) As DataSet

      Dim objDataAccess As DBAccess = Nothing
      Dim dsStatus As DataSet = Nothing
      Dim sSQLText As String = String.Empty

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' Only PRJ, OPP and REQ are handled. REQ lists only statuses used by at least one request.
        Select Case sEntityType
          Case "PRJ"
            ' DISTINCT over Code and Description lists each non-deleted status once.
            sSQLText = "SELECT distinct Code, Description FROM ProjectStatus WITH (NOLOCK) WHERE Deleted=0"

          Case "OPP"
            sSQLText = "SELECT distinct Code, Description FROM OpportunityStatus WITH (NOLOCK) WHERE Deleted=0"

          Case "REQ"
            ' This lists request statuses actually in use, by joining Request to RequestStatus on
            ' the code.
            sSQLText = "SELECT distinct Request.RequestStatus as Code, RequestStatus.Description as Description FROM Request WITH (NOLOCK) INNER JOIN RequestStatus WITH (NOLOCK) ON Request.RequestStatus=RequestStatus.Code"

        End Select

        ' Runs with no parameters and a timeout of 0 rather than miCommandTimeout.
        dsStatus = objDataAccess.ExecuteDataSet(sSQLText, Nothing, CommandType.Text, MissingSchemaAction.Add, 0)
      Catch ex As Exception
        Throw ex.InnerException
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
      End Try

      Return (dsStatus)

    End Function
    '---------------------------------------------------------------------------------------------------
    ' Get fundingsource by sFundingSourceId
    '---------------------------------------------------------------------------------------------------
    Public Sub GetFundingSourceByFundingSourceId(ByVal sFundingSourceId As String, ByRef strError As String)
      Dim arParams As New ArrayList
      Dim sql As New Text.StringBuilder
      strError = String.Empty

      Try
        ' This method always uses the parameterless DBAccess, whatever connection string this
        ' instance was given.
        Using objDataAccess As New DBAccess

          ' Reads one non-deleted source together with its resource's full name and an entity name
          ' from FT_FundingSourceEntity. The language and ITD flag come from the CSLA context, not
          ' from arguments.
          sql.AppendLine("SELECT fs.SourceName, fs.FundingSourceId, fs.FundingCategoryId, fs.ParentCategoryId, fs.ParentSourceId, fs.FundingClassificationId,fs.EntityType,")
          sql.AppendLine("fs.EntityId, fs.ResourceId, r.FullName as [ResourceName], fs.AvailableFrom, fs.AvailableTo, fs.[Description], fs.CreatedOn, fs.CreatedBy,")
          sql.AppendLine("fs.UpdatedOn, fs.UpdatedBy, fs.Deleted, Entity.EntityName ")
          sql.AppendLine("FROM   IP_FundingSource fs WITH (NOLOCK)")
          ' LEFT OUTER keeps sources with no resource. ResourceName is then DBNull and is not
          ' assigned.
          sql.AppendLine("LEFT OUTER JOIN Resources r ON fs.ResourceId = r.ResourceId")
          ' CROSS APPLY returns the source row only when the function yields a row for its entity.
          ' If the function yields none, the source reads as not found and nothing is loaded.
          sql.AppendLine("CROSS APPLY [dbo].[FT_FundingSourceEntity](fs.EntityId,fs.EntityType,@Lang,@Itd) as  Entity")
          sql.AppendLine("WHERE (fs.Deleted = 0) AND (fs.FundingSourceId = @FundingSourceId) ")

          ' The id string must parse as a GUID. Otherwise New Guid throws here, and the Catch
          ' wraps the error.
          arParams.Add(New CPDBParameter("@FundingSourceId", DbType.Guid, New Guid(sFundingSourceId)))
          ' "Language" must be present in the CSLA GlobalContext, or ToString throws. The ITD flag
          ' is True only when CompanyProfile equals "ITD".
          arParams.Add(New CPDBParameter("@Lang", DbType.String, Csla.ApplicationContext.GlobalContext("Language").ToString))
          arParams.Add(New CPDBParameter("@ITD", DbType.Boolean, Csla.ApplicationContext.GlobalContext("CompanyProfile") = "ITD"))

          ' The Using blocks dispose the DataSet and the DBAccess in reverse order, even when an
          ' assignment below throws.
          Using dsFundingSource = objDataAccess.ExecuteDataSet(sql.ToString, arParams, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)
            If dsFundingSource IsNot Nothing Then
              ' If no non-deleted row matches, the instance is left unchanged and no error is
              ' raised.
              If dsFundingSource.Tables(0).Rows.Count > 0 Then
                ' Values equal to the empty Guid, and DBNull dates and text, are not assigned, so
                ' they read back as defaults. Everything assigned here joins the dictionary and
                ' will be written by a later UpdateFundingSource on this instance.
                If dsFundingSource.Tables(0).Rows(0)(S_FundingSourceName).ToString <> sEmptyGuid Then
                  ' Every assignment goes through a property setter, so each loaded value enters
                  ' the dictionary with its DbType, exactly as if the caller had set it.
                  Me.FundingSourceName = dsFundingSource.Tables(0).Rows(0)(S_FundingSourceName)
                End If
                ' Ids are compared in their string form against sEmptyGuid, so only the all-zero
                ' value is skipped.
                If dsFundingSource.Tables(0).Rows(0)(S_ParentCategoryId).ToString <> sEmptyGuid Then
                  Me.ParentCategoryId = dsFundingSource.Tables(0).Rows(0)(S_ParentCategoryId)
                End If
                If dsFundingSource.Tables(0).Rows(0)(S_ParentSourceId).ToString <> sEmptyGuid Then
                  Me.ParentSourceId = dsFundingSource.Tables(0).Rows(0)(S_ParentSourceId)
                End If
                If dsFundingSource.Tables(0).Rows(0)(S_FundingCategoryId).ToString <> sEmptyGuid Then
                  Me.FundingCategoryId = dsFundingSource.Tables(0).Rows(0)(S_FundingCategoryId)
                End If
                If dsFundingSource.Tables(0).Rows(0)(S_FundingClassificationId).ToString <> sEmptyGuid Then
                  Me.FundingClassificationId = dsFundingSource.Tables(0).Rows(0)(S_FundingClassificationId)
                End If
                ' EntityType and the text and date columns are tested against DBNull instead of
                ' against the empty Guid.
                If dsFundingSource.Tables(0).Rows(0)(S_EntityType) IsNot DBNull.Value Then
                  Me.EntityType = dsFundingSource.Tables(0).Rows(0)(S_EntityType)
                End If
                If dsFundingSource.Tables(0).Rows(0)(S_EntityId).ToString <> sEmptyGuid Then
                  Me.EntityId = dsFundingSource.Tables(0).Rows(0)(S_EntityId)
                  ' EntityName and ResourceName are loaded only together with a non-empty id.
                  Me.EntityName = dsFundingSource.Tables(0).Rows(0)("EntityName")
                End If
                If dsFundingSource.Tables(0).Rows(0)(S_ResourceId).ToString <> sEmptyGuid Then
                  Me.ResourceId = dsFundingSource.Tables(0).Rows(0)(S_ResourceId)
                  If dsFundingSource.Tables(0).Rows(0)("ResourceName") IsNot DBNull.Value Then
                    Me.ResourceName = dsFundingSource.Tables(0).Rows(0)("ResourceName")
                  End If

                End If
                If dsFundingSource.Tables(0).Rows(0)(S_AvailableFrom) IsNot DBNull.Value Then
                  ' The date is converted to a string and then parsed back with
                  ' Convert.ToDateTime, so it passes through the current culture's date format.
                  Me.AvailableFrom = Convert.ToDateTime(dsFundingSource.Tables(0).Rows(0)(S_AvailableFrom).ToString)
                End If
                If dsFundingSource.Tables(0).Rows(0)(S_AvailableTo) IsNot DBNull.Value Then
                  Me.AvailableTo = Convert.ToDateTime(dsFundingSource.Tables(0).Rows(0)(S_AvailableTo).ToString)
                End If
                If dsFundingSource.Tables(0).Rows(0)(S_Description) IsNot DBNull.Value Then
                  Me.Description = dsFundingSource.Tables(0).Rows(0)(S_Description)
                End If
              End If
            End If
          End Using
        End Using

        ' Returning from inside Try still runs the Finally block.
        Return

      Catch ex As Exception
        strError = "GetFundingSourceByFundingSourceId --> " & ex.Message.ToString()
        Throw New Exception(strError, ex.InnerException)
      Finally
        arParams = Nothing
      End Try

    End Sub
#End Region

#Region "Procedures for insertion"
    '--------------------------------------------------------------------------------------
    ' Saves a new item into the database
    '--------------------------------------------------------------------------------------
    Public Function CreateFundingSource(ByVal sCreatedBy As Guid, ByRef strError As String) As Boolean
      Dim objDataAccess As DBAccess = Nothing
      ' Set to True only after the insert, rollup, commit and both UDF steps. Any failure throws
      ' instead, so a caller never receives False.
      Dim bRetVal As Boolean = False
      Dim sqlText As New Text.StringBuilder
      Dim busqlcolumn As New StringBuilder
      Dim arParams As New ArrayList

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' CreatedBy and CreatedOn are always the first two columns and values. Each later column
        ' adds one name, one "?" and one parameter in the same order.
        sqlText.Append("INSERT INTO IP_FundingSource(CreatedBy, CreatedOn")
        ' Holds the VALUES list while sqlText holds the column list. The two are joined once the
        ' loop has finished.
        busqlcolumn.Append(" VALUES (?,?")
        arParams.Add(New CPDBParameter("@CreatedBy", System.Data.DbType.Guid, sCreatedBy))
        ' CreatedOn is the application server's local time from Now, not the database clock.
        arParams.Add(New CPDBParameter("@CreatedOn", System.Data.DbType.DateTime, Now))
        Dim kvObject As KeyValuePair(Of String, CPStructure)
        If oFundingSource.Count > 0 Then
          For Each kvObject In oFundingSource
            ' An unset or cleared date is left out of the INSERT. DateTime.MinValue lies below the
            ' SQL Server datetime range.
            If kvObject.Value.CPColumnName = S_AvailableFrom Or kvObject.Value.CPColumnName = S_AvailableTo Then
              If kvObject.Value.CPValue <> DateTime.MinValue Then
                sqlText.Append(", " & kvObject.Value.CPColumnName)
                busqlcolumn.Append(",?")
                arParams.Add(New CPDBParameter("@" & kvObject.Value.CPColumnName, kvObject.Value.CPDataType, kvObject.Value.CPValue))
              End If
            Else
              sqlText.Append(", " & kvObject.Value.CPColumnName)
              busqlcolumn.Append(",?")
              arParams.Add(New CPDBParameter("@" & kvObject.Value.CPColumnName, kvObject.Value.CPDataType, kvObject.Value.CPValue))
            End If

          Next
          ' For a dictionary holding SourceName and then FundingSourceId, this produces "INSERT
          ' INTO IP_FundingSource(CreatedBy, CreatedOn, SourceName, FundingSourceId ) VALUES
          ' (?,?,?,?)". The parameters are CreatedBy, CreatedOn, SourceName and FundingSourceId,
          ' in that order.
          sqlText.Append(" )").Append(busqlcolumn.ToString).Append(")")
        End If

        ' FundingSourceId reaches the INSERT only through the dictionary, so it must be set before
        ' calling. The rollup procedure below uses the same value.
        objDataAccess.ExecuteWithTran(sqlText.ToString(), arParams, CommandType.Text, Me.miCommandTimeout)

        Dim strsql As String
        arParams.Clear()
        strsql = "IP_CreateFundingSourceRollupRolldown"
        ' The ids are read through the getters, so any id not set on this instance goes to the
        ' procedure as Guid.Empty.
        arParams.Add(New CPDBParameter("@fundingSourceId", System.Data.DbType.Guid, Me.FundingSourceId))
        arParams.Add(New CPDBParameter("@fundingCategoryId", System.Data.DbType.Guid, Me.FundingCategoryId))
        arParams.Add(New CPDBParameter("@parentCategoryId", System.Data.DbType.Guid, Me.ParentCategoryId))
        arParams.Add(New CPDBParameter("@parentSourceId", System.Data.DbType.Guid, Me.ParentSourceId))
        ' The creator's id is passed to the procedure as @resourceId.
        arParams.Add(New CPDBParameter("@resourceId", System.Data.DbType.Guid, sCreatedBy))
        ' The insert and the rollup both run through ExecuteWithTran on the same DBAccess and are
        ' committed by the single CommitTran below.
        objDataAccess.ExecuteWithTran(strsql, arParams, CommandType.StoredProcedure, Me.miCommandTimeout)
        objDataAccess.CommitTran()

        ' The access object is released here, before the UDF steps, which open their own
        ' connections.
        objDataAccess.ReleaseObjects()
        ' Clearing the reference means that an error from the UDF steps, which run after the
        ' commit, skips RollbackTran in the Catch and skips the second release in the Finally.
        objDataAccess = Nothing

        'update calculated udfs (bug 20204)
        UDFDataAccess.UpdateCalculatedUDF(UDFEntity.FUNDSOURCE, Me.FundingSourceId)

        ' Sub-source UDF creation logs its own errors and does not rethrow, so it cannot change
        ' the result.
        CreateFundingSourceSubSourceUDFs(sCreatedBy, Me.FundingCategoryId, Me.FundingSourceId)

        ' Reached only after both UDF steps return without throwing.
        bRetVal = True

      Catch ex As Exception
        If Not objDataAccess Is Nothing Then
          ' Rolls back only when the failure came before the commit, because only then is
          ' objDataAccess still set.
          objDataAccess.RollbackTran()
        End If
        strError = "CreateFundingSource --> " & ex.Message.ToString
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        If Not arParams Is Nothing Then
          arParams.Clear()
          arParams = Nothing
        End If
        sqlText = Nothing
        busqlcolumn = Nothing
      End Try

      Return bRetVal

    End Function
#End Region


#Region "Procedures for Update"
    '-------------------------------------------------------------------------------------------------
    ' Updates fundingsource bytFundingSourceId
    '-------------------------------------------------------------------------------------------------
    Public Function UpdateFundingSource(ByVal sFundingSourceId As Guid, ByVal sUpdatedBy As Guid, ByRef strError As String) As Boolean
      Dim objDataAccess As DBAccess = Nothing
      Dim bRetVal As Boolean = False
      Dim sqlText As New Text.StringBuilder
      Dim sqlDefinedDate As New Text.StringBuilder
      Dim sqlWithAvailableTo As New Text.StringBuilder
      Dim arParams As New ArrayList
      Dim arAdditionalParams As New ArrayList
      Dim intCount As Int16
      ' A separate instance is used only to read the stored dates. Its own dictionary keeps the
      ' load from adding entries to this instance.
      Dim oOrgFundingSource As New FundingSource
      Dim sFundingSourceErr As String = String.Empty
      ' These start as the empty Guid string and change only if the matching column is in this
      ' instance's dictionary. Despite the "Org" prefix, they end up holding the values being
      ' written.
      Dim sOrgParentCategoryId As String = sEmptyGuid
      Dim sOrgParentSourceId As String = sEmptyGuid
      Dim sOrgFundingCategoryId As String = sEmptyGuid
      ' dAvailableFrom and dAvailableTo stay DateTime.MinValue unless the dictionary holds a real
      ' date for that column. The cascades below test them against MinValue.
      Dim dAvailableFrom As DateTime = DateTime.MinValue
      Dim dAvailableTo As DateTime = DateTime.MinValue
      Dim dOriginalAvailableFrom As DateTime = DateTime.MinValue
      Dim dOriginalAvailableTo As DateTime = DateTime.MinValue


      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        'Get Original funding source Info
        oOrgFundingSource.GetFundingSourceByFundingSourceId(sFundingSourceId.ToString, sFundingSourceErr)
        With oOrgFundingSource
          .FundingCategoryId.ToString()
          ' An original NULL date is never loaded, so it reads back here as DateTime.MinValue. The
          ' cascades below take MinValue to mean the source had no date.
          dOriginalAvailableFrom = .AvailableFrom
          dOriginalAvailableTo = .AvailableTo
        End With
        ' The original instance is dropped once its two dates have been copied.
        oOrgFundingSource = Nothing

        sqlText.Append("Update IP_FundingSource ")

        Dim kvObject As KeyValuePair(Of String, CPStructure)
        If oFundingSource.Count > 0 Then

          ' Each column's SQL text and its parameter are appended in the same pass, which keeps
          ' every "?" aligned with its value. Every entry in the dictionary is written, including
          ' columns filled by an earlier load on this instance.
          For Each kvObject In oFundingSource
            ' intCount decides whether each column starts with SET or with a comma. For SourceName
            ' and then AvailableFrom, the text becomes "Update IP_FundingSource  SET SourceName =?
            ' , AvailableFrom =? ,UpdatedOn=?, UpdatedBy=? WHERE FundingSourceId= ?".
            If intCount = 0 Then
              sqlText.Append(String.Format(" SET {0} =? ", kvObject.Value.CPColumnName))
            Else
              sqlText.Append(String.Format(", {0} =? ", kvObject.Value.CPColumnName))
            End If

            If kvObject.Value.CPColumnName = S_AvailableFrom Or kvObject.Value.CPColumnName = S_AvailableTo Then

              'change for bug 20314
              If kvObject.Value.CPValue = DateTime.MinValue Then
                ' A MinValue date is written as DBNull, so clearing a date stores NULL. Create, by
                ' contrast, leaves the column out.
                arAdditionalParams.Add(New CPDBParameter("@" & kvObject.Value.CPColumnName, kvObject.Value.CPDataType, DBNull.Value))
              Else
                arAdditionalParams.Add(New CPDBParameter("@" & kvObject.Value.CPColumnName, kvObject.Value.CPDataType, kvObject.Value.CPValue))
                ' Only a real, non-MinValue date is recorded for the cascade, so clearing a date
                ' never triggers one.
                If kvObject.Value.CPColumnName = S_AvailableFrom Then
                  dAvailableFrom = CDate(kvObject.Value.CPValue)
                ElseIf kvObject.Value.CPColumnName = S_AvailableTo Then
                  dAvailableTo = CDate(kvObject.Value.CPValue)
                End If
              End If

            Else
              arAdditionalParams.Add(New CPDBParameter("@" & kvObject.Value.CPColumnName, kvObject.Value.CPDataType, kvObject.Value.CPValue))
            End If
            intCount = intCount + 1
            If kvObject.Value.CPColumnName = S_ParentCategoryId Then
              ' The value is kept as a string and turned back into a Guid when the rollup
              ' parameters are built.
              sOrgParentCategoryId = kvObject.Value.CPValue.ToString()
            End If

            If kvObject.Value.CPColumnName = S_ParentSourceId Then
              sOrgParentSourceId = kvObject.Value.CPValue.ToString()
            End If

            If kvObject.Value.CPColumnName = S_FundingCategoryId Then
              sOrgFundingCategoryId = kvObject.Value.CPValue.ToString()
            End If

          Next

          ' These three markers always close the statement. Their parameters are appended after
          ' the rollup procedure runs, but still last in arAdditionalParams.
          sqlText.Append(",UpdatedOn=?, UpdatedBy=? WHERE FundingSourceId= ?")

        End If

        Dim strsql As String
        strsql = "IP_UpdateFundingSourceRollupRolldown"
        ' The procedure identifies the source by the method's argument, not by any FundingSourceId
        ' stored on this instance.
        arParams.Add(New CPDBParameter("@FundingSourceId", System.Data.DbType.Guid, sFundingSourceId))

        ' Any column not set on this instance is still sEmptyGuid here, so the procedure then
        ' receives Guid.Empty as the new parent category, parent source or category.
        arParams.Add(New CPDBParameter("@newParentCategoryId", System.Data.DbType.Guid, New Guid(sOrgParentCategoryId)))
        arParams.Add(New CPDBParameter("@newParentSourceId", System.Data.DbType.Guid, New Guid(sOrgParentSourceId)))
        arParams.Add(New CPDBParameter("@newCategoryId", System.Data.DbType.Guid, New Guid(sOrgFundingCategoryId)))
        ' The updating user is passed as @resourceId, matching what CreateFundingSource sends as
        ' the creator.
        arParams.Add(New CPDBParameter("@resourceId", System.Data.DbType.Guid, sUpdatedBy))

        ' The rollup procedure runs before the row itself is rewritten below. While it runs, the
        ' table still holds the old category and parents, and the new ones arrive only as
        ' parameters. Keep this order.
        objDataAccess.ExecuteWithTran(strsql, arParams, CommandType.StoredProcedure, Me.miCommandTimeout)

        ' These three are appended last because the UpdatedOn, UpdatedBy and WHERE markers close
        ' the statement text.
        arAdditionalParams.Add(New CPDBParameter("@UpdatedOn", System.Data.DbType.DateTime, Now))
        arAdditionalParams.Add(New CPDBParameter("@Updatedby", System.Data.DbType.Guid, sUpdatedBy))
        arAdditionalParams.Add(New CPDBParameter("@FundingSourceId", System.Data.DbType.Guid, sFundingSourceId))

        ' The row update runs on the same DBAccess as the rollup procedure, so the single commit
        ' below covers both.
        objDataAccess.ExecuteWithTran(sqlText.ToString(), arAdditionalParams, CommandType.Text, Me.miCommandTimeout)
        ' The list is cleared so it can be reused for the date cascades.
        arParams.Clear()

        ' This cascade runs only when the source had no AvailableFrom before and has one now.
        ' Sub-sources whose AvailableFrom is still NULL inherit the new date, and sub-sources that
        ' already have a date keep it. For example, child A with NULL takes the parent's new date
        ' while child B with its own date is left alone.
        If Date.Compare(dOriginalAvailableFrom, Date.MinValue) = 0 And Date.Compare(dAvailableFrom, Date.MinValue) <> 0 Then

          sqlDefinedDate.Append("UPDATE IP_FundingSource SET AvailableFrom=? where parentSourceId=? and Deleted=0 and AvailableFrom is null")
          ' The marker order is the new date first, then the parent id matched against
          ' parentSourceId.
          arParams.Add(New CPDBParameter("@date", DbType.DateTime, dAvailableFrom))
          arParams.Add(New CPDBParameter("@FundingSourceId", DbType.Guid, sFundingSourceId))
          objDataAccess.ExecuteWithTran(sqlDefinedDate.ToString(), arParams, CommandType.Text, Me.miCommandTimeout)
          arParams.Clear()

        End If

        ' This is the same cascade for AvailableTo. It fills only NULLs on non-deleted sub-sources
        ' and never overwrites a date they already hold.
        If Date.Compare(dOriginalAvailableTo, Date.MinValue) = 0 And Date.Compare(dAvailableTo, Date.MinValue) <> 0 Then

          sqlWithAvailableTo.Append("UPDATE IP_FundingSource SET AvailableTo=? where parentSourceId=? and Deleted=0 and AvailableTo is null")
          arParams.Add(New CPDBParameter("@date", DbType.DateTime, dAvailableTo))
          arParams.Add(New CPDBParameter("@FundingSourceId", DbType.Guid, sFundingSourceId))
          objDataAccess.ExecuteWithTran(sqlWithAvailableTo.ToString(), arParams, CommandType.Text, Me.miCommandTimeout)
        End If

        ' Set before the commit, but if the commit throws, the exception propagates and this value
        ' is never returned.
        bRetVal = True
        ' The commit comes before the UDF recalculation, so the saved row and rollups stay saved
        ' even if the recalculation fails.
        objDataAccess.CommitTran()

        'Changes for 20204
        UDFDataAccess.UpdateCalculatedUDF(UDFEntity.FUNDSOURCE, sFundingSourceId)

      Catch ex As UDFCalculationException
        ' UDF calculation errors are rethrown as their own type so callers can catch them. All
        ' other errors are wrapped with the method name.
        Throw ex
      Catch ex As Exception
        strError = "UpdateFundingSource --> " & ex.Message.ToString
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        If Not arParams Is Nothing Then
          arParams.Clear()
          arParams = Nothing
        End If
        If Not arAdditionalParams Is Nothing Then
          arAdditionalParams.Clear()
          arAdditionalParams = Nothing
        End If
        sqlText = Nothing
        sqlDefinedDate = Nothing
        sqlWithAvailableTo = Nothing
      End Try

      Return bRetVal

    End Function
#End Region

#Region "Procedure for Delete"
    '----------------------------------------------------------------------------------------
    ' Performes a logical delete on an fundingsource customer (deleted column set to true)
    '----------------------------------------------------------------------------------------
    Public Function DeleteFundingSource(ByVal sFundingSourceId As Guid, ByVal sUpdatedBy As Guid, ByRef strError As String) As Integer

      Dim objDataAccess As DBAccess = Nothing
      Dim arParams As New ArrayList
      Dim bRetVal As Boolean = False

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' The logical delete is left entirely to IP_DeleteFundingSource, which receives the source
        ' id and the acting user.
        arParams.Add(New CPDBParameter("@fundingSourceId", DbType.Guid, sFundingSourceId))
        arParams.Add(New CPDBParameter("@resourceid", DbType.Guid, sUpdatedBy))
        ' Runs through ExecuteNonQuery rather than the transaction methods, so no commit or
        ' rollback is called here.
        objDataAccess.ExecuteNonQuery("IP_DeleteFundingSource", arParams, CommandType.StoredProcedure, Me.miCommandTimeout)

        bRetVal = True
      Catch ex As Exception
        strError = "DeleteFundingSource --> " & ex.Message.ToString()
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        If Not arParams Is Nothing Then
          arParams.Clear()
          arParams = Nothing
        End If
      End Try

      ' The Boolean is converted to Integer on return, so success returns -1, which is VB's value
      ' for True. Failures throw instead of returning 0.
      Return (bRetVal)

    End Function
#End Region


#Region "Method Added for Allocation Spreadsheet"
    '------------------------------------------------------------------------------------------
    ' Methods related to "Funding Allocation"
    '------------------------------------------------------------------------------------------

    '----------------------------------------------------------------------------------------
    ' Updates the fundingsource allocation.
    '----------------------------------------------------------------------------------------
    Public Function UpdateFundingAllocation(ByVal sFundingSourceId As Guid, ByVal allHashtable As Hashtable, ByRef strError As String) As Boolean
      Dim objDataAccess As DBAccess = Nothing
      Dim bRetVal As Boolean = False
      Dim sqlText As New Text.StringBuilder
      Dim arParams As New ArrayList
      ' Despite its name, this local holds each outer Hashtable key as a Guid. Every callee
      ' receives it in its fiscal-year position.
      Dim FundingSourceId As Guid


      Try

        ' added to invoke getfundingsourceinstance
        GetFundingSourceByFundingSourceId(sFundingSourceId.ToString, strError)

        ' The load above sets FundingCategoryId, ParentCategoryId and ParentSourceId on this
        ' instance, and the rollup writes below depend on them. A top-level source leaves
        ' ParentSourceId unset, so it reads as Guid.Empty and the parent step is skipped.
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' Each outer key is a fiscal year id in GUID string form. Each value is a Hashtable of
        ' rollup amounts for that year, keyed by IP_FundingRollup column name.
        If Not allHashtable Is Nothing Then

          For Each ent As DictionaryEntry In allHashtable

            'Let's Get The IDs
            FundingSourceId = New Guid(ent.Key.ToString)
            ' The same row table feeds both paths. The update uses whatever keys it holds, while
            ' the insert reads the eight fixed amount keys by name.
            Dim rowHashtable As Hashtable = ent.Value

            ' The existence check opens its own DBAccess, so it does not run through this method's
            ' DBAccess or its transaction.
            If HasRecordInIPFundingRollup(sFundingSourceId, FundingSourceId) Then
              ' Execute update query to update the funding allocation table
              'Update Data
              UpdateFundingRollup(objDataAccess, rowHashtable, sFundingSourceId, FundingSourceId)
            Else
              ' A new child row is stamped with this instance's own category and its parent
              ' category and parent source. Those stamps let the parent sum find the row later.
              InsertFundingRollup(objDataAccess, rowHashtable, Me.FundingCategoryId, sFundingSourceId, FundingSourceId, Me.ParentCategoryId, Me.ParentSourceId)

            End If

            'Now Update Parent Rollup If Parent Source Is Not Empty
            If Me.ParentSourceId.ToString <> sEmptyGuid Then
              ' The child row for this year is written first, so the parent's sum can include it.
              ' The parent rollup is touched only when the source has a parent.
              If HasRecordInIPFundingRollup(Me.ParentSourceId, FundingSourceId) Then
                ' An existing parent row is recomputed by a stored procedure that receives only
                ' the parent ids and the year.
                UpdateParentFundingRollup(objDataAccess, rowHashtable, Me.ParentCategoryId, Me.ParentSourceId, FundingSourceId)
              Else
                ' A missing parent row is created by summing the child rows that name this parent
                ' for the year.
                InsertParentFundingRollup(objDataAccess, rowHashtable, Me.ParentCategoryId, Me.ParentSourceId, FundingSourceId)
              End If
            End If
          Next

          ' When the table is Nothing, nothing is written or committed and the method still
          ' returns True.
          objDataAccess.CommitTran()

        End If

        ' Set to True both after a commit and when no Hashtable was passed.
        bRetVal = True

      Catch ex As Exception
        If Not objDataAccess Is Nothing Then
          objDataAccess.RollbackTran()
        End If
        strError = "UpdateFundingAllocation --> " & ex.Message.ToString
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        If Not arParams Is Nothing Then
          arParams.Clear()
          arParams = Nothing
        End If
      End Try

      Return bRetVal

    End Function

    '----------------------------------------------------------------------------------------
    ' Check whether a fundingrollup record exists for the source and fiscal year
    '----------------------------------------------------------------------------------------
    Private Function HasRecordInIPFundingRollup(ByVal sFundingSourceId As Guid, ByVal sFiscalYearId As Guid) As Boolean
      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList
      Dim dsRollup As DataSet = Nothing
      Dim strSql As String = String.Empty
      Dim bRetVal As Boolean = False

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' Counts the rollup rows for this source and year pair, with NOLOCK, outside the caller's
        ' transaction.
        strSql = "SELECT count(FundingSourceId) as exist FROM IP_FundingRollup WITH (NOLOCK) WHERE (FundingSourceId = ?) AND (FiscalYearId = ?)"
        arrParams.Add(New CPDBParameter("@fundingSourceId", DbType.Guid, sFundingSourceId))
        arrParams.Add(New CPDBParameter("@fiscalYearId", DbType.Guid, sFiscalYearId))
        ' A count of 0 gives False. Any other count, including duplicates, gives True.
        bRetVal = Convert.ToBoolean(objDataAccess.ExecuteScalar(strSql, arrParams, CommandType.Text, Me.miCommandTimeout))

      Catch ex As Exception
        Throw New Exception("HasRecordInIPFundingRollup --> " & ex.Message.ToString(), ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        If Not dsRollup Is Nothing Then
          dsRollup = Nothing
        End If
        arrParams = Nothing
      End Try

      Return bRetVal

    End Function

    '----------------------------------------------------------------------------------------
    ' Insert New Row in fundingrollup section.
    '----------------------------------------------------------------------------------------
    Private Sub InsertFundingRollup(ByRef oDbAccess As DBAccess, ByVal rHashtable As Hashtable, ByVal sFundingCategoryId As Guid, ByVal sFundingSourceId As Guid, ByVal sFiscalYearId As Guid, ByVal sParentCategoryId As Guid, ByVal sParentSourceId As Guid)
      Dim sqlText As New Text.StringBuilder
      Dim sqlcolumn As New Text.StringBuilder
      Dim arParams As New ArrayList

      Try

        ' A missing key counts as 0 here, because CDec(Nothing) is 0 in VB. A year whose eight
        ' amounts are all zero gets no rollup row. UpdateFundingRollup has no such test, so an
        ' existing row can still be set to zero.
        If Convert.ToDouble(CDec(rHashtable("FixedFeeAmount"))) _
        = 0 And Convert.ToDouble(CDec(rHashtable("ServicesRevenue"))) = 0 And _
        Convert.ToDouble(CDec(rHashtable("ServicesCost"))) = 0 And _
        Convert.ToDouble(CDec(rHashtable("ServicesEffort"))) = 0 And _
        Convert.ToDouble(CDec(rHashtable("ExpenseRevenue"))) = 0 And _
        Convert.ToDouble(CDec(rHashtable("ExpenseCost"))) = 0 And _
        Convert.ToDouble(CDec(rHashtable("ProductRevenue"))) = 0 And _
        Convert.ToDouble(CDec(rHashtable("ProductCost"))) = 0 Then

          'Do Nothing    

        Else

          ' There are thirteen markers, filled by position from the thirteen parameters below in
          ' the same order.
          sqlText.Append("Insert into IP_Fundingrollup(FundingCategoryId, FundingSourceId, FiscalYearId, ParentFundingCategoryId, ParentFundingSourceId, FixedFeeAmount, ServicesRevenue, ServicesCost, ServicesEffort, ExpenseRevenue, ExpenseCost, ProductRevenue, ProductCost) values (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)")
          arParams.Add(New CPDBParameter("@fundingCategoryId", DbType.Guid, sFundingCategoryId))
          arParams.Add(New CPDBParameter("@fundingSourceId", DbType.Guid, sFundingSourceId))
          arParams.Add(New CPDBParameter("@fiscalYearId", DbType.Guid, sFiscalYearId))
          ' Child rows store the parent category and parent source, which is what
          ' InsertParentFundingRollup's WHERE clause matches on.
          arParams.Add(New CPDBParameter("@parentFundingCategoryId", DbType.Guid, sParentCategoryId))
          arParams.Add(New CPDBParameter("@parentFundingSourceId", DbType.Guid, sParentSourceId))
          ' Convert.ToDecimal turns a missing key, which reads as Nothing, into 0. A year that
          ' supplies only some amounts inserts zeros for the rest.
          arParams.Add(New CPDBParameter("@FixedFeeAmount", DbType.Decimal, Convert.ToDecimal(rHashtable("FixedFeeAmount"))))
          arParams.Add(New CPDBParameter("@ServicesRevenue", DbType.Decimal, Convert.ToDecimal(rHashtable("ServicesRevenue"))))
          arParams.Add(New CPDBParameter("@ServicesCost", DbType.Decimal, Convert.ToDecimal(rHashtable("ServicesCost"))))
          arParams.Add(New CPDBParameter("@ServicesEffort", DbType.Decimal, Convert.ToDecimal(rHashtable("ServicesEffort"))))
          arParams.Add(New CPDBParameter("@ExpenseRevenue", DbType.Decimal, Convert.ToDecimal(rHashtable("ExpenseRevenue"))))
          arParams.Add(New CPDBParameter("@ExpenseCost", DbType.Decimal, Convert.ToDecimal(rHashtable("ExpenseCost"))))
          arParams.Add(New CPDBParameter("@ProductRevenue", DbType.Decimal, Convert.ToDecimal(rHashtable("ProductRevenue"))))
          arParams.Add(New CPDBParameter("@ProductCost", DbType.Decimal, Convert.ToDecimal(rHashtable("ProductCost"))))

          ' Runs inside the caller's transaction, so it becomes permanent only when
          ' UpdateFundingAllocation commits.
          oDbAccess.ExecuteWithTran(sqlText.ToString, arParams, CommandType.Text, Me.miCommandTimeout)

        End If

      Catch ex As Exception
        Throw New Exception("InsertFundingRollup --> " & ex.Message.ToString, ex.InnerException)
      Finally
        If Not arParams Is Nothing Then
          arParams.Clear()
          arParams = Nothing
        End If
        sqlText = Nothing
      End Try

    End Sub

    '----------------------------------------------------------------------------------------
    ' Insert New Row in fundingrollup for Parent Source
    '----------------------------------------------------------------------------------------
    Private Sub InsertParentFundingRollup(ByRef oDbAccess As DBAccess, ByVal rHashtable As Hashtable, ByVal FundingCategoryId As Guid, ByVal FundingSourceId As Guid, ByVal sFiscalYearId As Guid)

      Dim sqlText As New Text.StringBuilder
      Dim sqlcolumn As New Text.StringBuilder
      Dim arParams As New ArrayList


      Try

        ' The skip test looks at the child's amounts, so an all-zero child year creates no parent
        ' row either.
        If Convert.ToDouble(CDec(rHashtable("FixedFeeAmount"))) _
        = 0 And Convert.ToDouble(CDec(rHashtable("ServicesRevenue"))) = 0 And _
        Convert.ToDouble(CDec(rHashtable("ServicesCost"))) = 0 And _
        Convert.ToDouble(CDec(rHashtable("ServicesEffort"))) = 0 And _
        Convert.ToDouble(CDec(rHashtable("ExpenseRevenue"))) = 0 And _
        Convert.ToDouble(CDec(rHashtable("ExpenseCost"))) = 0 And _
        Convert.ToDouble(CDec(rHashtable("ProductRevenue"))) = 0 And _
        Convert.ToDouble(CDec(rHashtable("ProductCost"))) = 0 Then

          'Do Nothing 

        Else

          ' This is an INSERT ... SELECT. The parent's row values come from the SELECT below, not
          ' from a VALUES list.
          sqlText.Append("Insert into IP_FundingRollup(FundingCategoryId, FundingSourceId, FiscalYearId, ")
          sqlText.Append("ParentFundingCategoryId, ParentFundingSourceId, FixedFeeAmount, ServicesRevenue, ")
          sqlText.Append("ServicesCost, ServicesEffort, ExpenseRevenue, ExpenseCost, ProductRevenue, ")
          sqlText.Append("ProductCost) ")
          ' The parent's amounts are summed from the rollup rows that name this parent for the
          ' same fiscal year; they are not copied from rHashtable. For example, children with
          ' FixedFeeAmount 100 and 250 give the parent row 350.
          sqlText.Append("select ?, ?, ?,?, ?, Sum(FixedFeeAmount) as FixedFeeAmount, ")
          sqlText.Append("Sum(ServicesRevenue) as ServicesRevenue, Sum(ServicesCost) as ServicesCost, ")
          sqlText.Append("Sum(ServicesEffort) as ServicesEffort, Sum(ExpenseRevenue) as ExpenseRevenue, ")
          sqlText.Append("Sum(ExpenseCost) as ExpenseCost, Sum(ProductRevenue) as ProductRevenue, ")
          sqlText.Append("Sum(ProductCost) as ProductCost from IP_FundingRollup WITH (NOLOCK) ")
          ' The aggregate has no GROUP BY, so the SELECT always yields exactly one row, and each
          ' call inserts one parent row.
          sqlText.Append("where ParentFundingCategoryId=? and ParentFundingSourceId=? and FiscalYearId=?")
          ' The first five values fill the inserted id columns and the last three fill the WHERE
          ' clause. Parameter names are labels only, because the markers are positional.
          arParams.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, FundingCategoryId))
          arParams.Add(New CPDBParameter("@FundingSourceId", DbType.Guid, FundingSourceId))
          arParams.Add(New CPDBParameter("@fiscalYearId", DbType.Guid, sFiscalYearId))
          ' The parent's own rollup row is written with empty parent ids.
          arParams.Add(New CPDBParameter("@parentFundingCategoryId", DbType.Guid, New Guid(sEmptyGuid)))
          arParams.Add(New CPDBParameter("@parentFundingSourceId", DbType.Guid, New Guid(sEmptyGuid)))
          arParams.Add(New CPDBParameter("@FundingCategoryId1", DbType.Guid, FundingCategoryId))
          arParams.Add(New CPDBParameter("@FundingSourceId1", DbType.Guid, FundingSourceId))
          arParams.Add(New CPDBParameter("@fiscalYearId1", DbType.Guid, sFiscalYearId))

          oDbAccess.ExecuteWithTran(sqlText.ToString, arParams, CommandType.Text, Me.miCommandTimeout)

        End If

      Catch ex As Exception
        ' The shared transaction is rolled back here before the wrapped error reaches
        ' UpdateFundingAllocation.
        oDbAccess.RollbackTran()
        Throw New Exception("InsertParentFundingRollup --> " & ex.Message.ToString, ex.InnerException)
      Finally
        If Not arParams Is Nothing Then
          arParams.Clear()
          arParams = Nothing
        End If
        sqlText = Nothing
      End Try

    End Sub

    '----------------------------------------------------------------------------------------
    ' Update the existing records in fundingrollup section.
    '----------------------------------------------------------------------------------------
    Private Sub UpdateFundingRollup(ByRef oDbAccess As DBAccess, ByVal rHashtable As Hashtable, ByVal sFundingSourceId As Guid, ByVal sFiscalYearId As Guid)

      Dim strSql As New Text.StringBuilder
      Dim arParams As New ArrayList
      Dim strExcludeColumsnList As String = String.Empty
      Dim strName As String = String.Empty

      Try
        ' The text starts with "SET" and no trailing space, because each appended column begins
        ' with its own space.
        strSql.Append("Update IP_Fundingrollup SET")

        ' Hashtable keys go into the SQL text as column names, so they must be IP_FundingRollup
        ' columns. Each value must convert to Decimal. Parameters follow the key order of the same
        ' enumeration, so markers and values stay aligned.
        For Each entry As DictionaryEntry In rHashtable
          strSql.Append(String.Format(" {0} =?, ", entry.Key))
          ' CType to Decimal throws for any value that cannot convert. The Catch then rolls back
          ' the shared transaction.
          arParams.Add(New CPDBParameter("@" & entry.Key, DbType.Decimal, CType(entry.Value, Decimal)))
        Next
        ' This removes the trailing comma but keeps the space before "where". For example, "
        ' FixedFeeAmount =?, ServicesCost =?, " becomes " FixedFeeAmount =?, ServicesCost =? ",
        ' followed by "where ...".
        strSql.Remove(strSql.Length - 2, 1)
        ' Only the amount columns supplied in the Hashtable change. The row is located by source
        ' and fiscal year.
        strSql.Append("where FundingSourceId=? and FiscalYearId= ?")
        arParams.Add(New CPDBParameter("@fundingSourceId", DbType.Guid, sFundingSourceId))
        arParams.Add(New CPDBParameter("@FiscalYearId", DbType.Guid, sFiscalYearId))

        oDbAccess.ExecuteWithTran(strSql.ToString, arParams, CommandType.Text, Me.miCommandTimeout)

      Catch ex As Exception
        ' Rolls back the transaction shared with UpdateFundingAllocation before rethrowing.
        oDbAccess.RollbackTran()
        Throw New Exception("UpdateFundingRollup --> " & ex.Message.ToString, ex.InnerException)
      Finally
        If Not arParams Is Nothing Then
          arParams.Clear()
          arParams = Nothing
        End If
        strSql = Nothing
      End Try

    End Sub

    ''' <summary>
    ''' Only the parent category, parent source and fiscal year are passed to the stored procedure;
    ''' the row amounts are not.
    ''' </summary>
    Private Sub UpdateParentFundingRollup(ByRef oDbAccess As DBAccess, ByVal rHashtable As Hashtable, ByVal FundingCategoryId As Guid, ByVal FundingSourceId As Guid, ByVal sFiscalYearId As Guid)

      Dim arParams As New ArrayList

      Try

        arParams.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, FundingCategoryId))
        arParams.Add(New CPDBParameter("@FundingSourceId", DbType.Guid, FundingSourceId))
        arParams.Add(New CPDBParameter("@fiscalYearId", DbType.Guid, sFiscalYearId))
        ' Runs in the caller's transaction, and the procedure decides how the parent row is
        ' recomputed.
        oDbAccess.ExecuteWithTran("IP_UpdateParentFundingRollup", arParams, CommandType.StoredProcedure, Me.miCommandTimeout)

      Catch ex As Exception
        oDbAccess.RollbackTran()
        Throw New Exception("UpdateParentFundingRollup --> " & ex.Message.ToString, ex.InnerException)
      Finally
        If Not arParams Is Nothing Then
          arParams.Clear()
          arParams = Nothing
        End If
      End Try

    End Sub

#End Region

#Region "Procedures for Others"
    '--------------------------------------------------------------------------------------------------
    ' Set funding source properties 
    '--------------------------------------------------------------------------------------------------
    Private Sub SetFundingSourceProperty(ByVal ColumnName As String, ByVal DataType As DbType, ByVal Value As Object)

      Dim info As CPStructure

      ' CPStructure is a value type, so the dictionary stores its own copy. Changing a stored
      ' entry therefore means storing a whole new structure, as the Else branch does.
      info = New CPStructure()
      info.CPColumnName = ColumnName
      info.CPDataType = DataType
      info.CPValue = Value

      ' The key is the column name, so a column appears at most once in an INSERT or UPDATE.
      ' Entries are never removed, so a property set once is written on every later create or
      ' update by this instance.
      If Not oFundingSource.ContainsKey(ColumnName) Then
        oFundingSource.Add(ColumnName, info)
      Else
        oFundingSource(ColumnName) = info
      End If

    End Sub
    '--------------------------------------------------------------------------------------------------
    ' Get funding source properties 
    '--------------------------------------------------------------------------------------------------
    Private Function GetFundingSourceProperty(ByVal ColumnName As String) As Object

      Dim val As Object
      ' ContainsKey guards the indexer, which would throw KeyNotFoundException for a column that
      ' was never set.
      If oFundingSource.ContainsKey(ColumnName) Then
        val = oFundingSource(ColumnName).CPValue
      Else
        ' An unset column returns Nothing. The getters turn that into Guid.Empty,
        ' DateTime.MinValue or a Nothing string.
        val = Nothing
      End If

      Return val

    End Function

#End Region

#Region "Procedures for Validation"
    '--------------------------------------------------------------------------------------------------
    ' Check Whether the Distribution tab has to show or not
    '--------------------------------------------------------------------------------------------------
    Public Function IsDistributionTabShow(ByVal sFundingSourceId As String, ByVal sCategoryId As String, ByRef strError As String) As Boolean
      Dim objDataAccess As New DBAccess
      Dim arParams As New ArrayList
      Dim strSql As String = String.Empty
      Dim bRetVal As Boolean = False

      ' An empty category id returns False without querying. This method always uses the
      ' parameterless DBAccess.
      If sCategoryId <> "" Then
        Try
          ' The CASE turns the row count into 1 or 0 so the scalar converts directly to True or
          ' False.
          strSql = "select Case When Count(FundingSourceId)>0 Then 1 else 0 end " & _
                   "from IP_FundingSourceEffectiveDates WITH (NOLOCK) " & _
                   "WHERE ParentSourceId = ? and ParentCategoryId=?"
          ' The source id is matched as ParentSourceId, so the tab shows when effective-date rows
          ' already exist with this source as parent in the given category.
          arParams.Add(New CPDBParameter("@parentSourceId", DbType.Guid, New Guid(sFundingSourceId)))
          arParams.Add(New CPDBParameter("@parentCategoryId", DbType.Guid, New Guid(sCategoryId)))
          bRetVal = objDataAccess.ExecuteScalar(strSql, arParams, CommandType.Text, 0)

        Catch ex As Exception
          strError = "IsDistributionTabShow --> " & ex.Message.ToString()
          Throw New Exception(strError, ex.InnerException)
        Finally
          If Not objDataAccess Is Nothing Then
            objDataAccess.ReleaseObjects()
            objDataAccess = Nothing
          End If
          If Not arParams Is Nothing Then
            arParams.Clear()
            arParams = Nothing
          End If
        End Try
      End If
      Return bRetVal

    End Function


#End Region

#Region "Methods Added For AutoComplete Control"
    '--------------------------------------------------------------------------------------------------
    ' Get default distribution of the sub sources
    '--------------------------------------------------------------------------------------------------

    Public Function GetDefaultSubSourcesDistribution(ByVal sFundingCategoryId As String, ByVal sParentSourceId As String, ByRef strError As String) As DataSet

      Dim objDataAccess As DBAccess = Nothing
      Dim arParams As New ArrayList
      Dim dsdistributon As DataSet = Nothing
      Dim sSQLText As String = String.Empty

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' The constant columns give the same shape as GetSubSourcesByFundingSourceEffectiveDateId
        ' (SourceName, FundingSourceId, Percentage, Deleted, SourceMoved), with every share set to
        ' 0.
        sSQLText = "SELECT SourceName, FundingSourceId, 0 AS Percentage, 0 AS Deleted, 0 AS SourceMoved " & _
                   "FROM IP_FundingSource WITH (NOLOCK) WHERE FundingCategoryId = ? AND ParentSourceId = ? AND Deleted = 0x0 ORDER BY SourceName"
        ' Lists the non-deleted direct children of the parent within one category, sorted by name,
        ' with a timeout of 0.
        arParams.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
        arParams.Add(New CPDBParameter("@ParentSourceId", DbType.Guid, New Guid(sParentSourceId)))
        dsdistributon = objDataAccess.ExecuteDataSet(sSQLText, arParams, CommandType.Text, MissingSchemaAction.Add, 0)

      Catch ex As Exception
        strError = "GetDefaultSubSourcesDistribution --> " & ex.Message.ToString()
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        If Not arParams Is Nothing Then
          arParams.Clear()
          arParams = Nothing
        End If
      End Try

      Return (dsdistributon)

    End Function
#End Region

#Region "Methods Added For Info Tab"

    '--------------------------------------------------------------------------------------------------
    ' Check Whether fundingSource can be deleted
    '--------------------------------------------------------------------------------------------------
    Public Function CheckFundingSourceDeletable(ByVal sFundingSourceId As Guid, ByRef strError As String) As DataSet

      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList
      Dim dsDeletable As DataSet = Nothing
      Dim StrSql As String = String.Empty

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        arrParams.Add(New CPDBParameter("@fundingSourceId", DbType.Guid, sFundingSourceId))
        ' The shape and meaning of the returned rows are defined by
        ' IP_CheckFundingSourceDeletable.
        dsDeletable = objDataAccess.ExecuteDataSet("IP_CheckFundingSourceDeletable", arrParams, CommandType.StoredProcedure, MissingSchemaAction.Add, Me.miCommandTimeout)

      Catch ex As Exception
        strError = "CheckFundingSourceDeletable --> " & ex.Message.ToString()
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        If Not arrParams Is Nothing Then
          arrParams.Clear()
          arrParams = Nothing
        End If
      End Try

      Return (dsDeletable)

    End Function

    '--------------------------------------------------------------------------------------------------
    ' Check Whether fundingSource can be updated
    '--------------------------------------------------------------------------------------------------
    Public Function CheckFundingSourceUpdatable(ByVal sFundingSourceId As Guid, _
                                                 ByVal newCategoryId As Guid, _
                                                 ByVal newParentSourceId As Guid, _
                                                 ByRef strError As String) As DataSet

      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList
      Dim dsUpdatable As DataSet = Nothing

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' The proposed category and parent are passed for checking before UpdateFundingSource
        ' would write them.
        arrParams.Add(New CPDBParameter("@fundingSourceId", DbType.Guid, sFundingSourceId))
        arrParams.Add(New CPDBParameter("@newCategoryId", DbType.Guid, newCategoryId))
        arrParams.Add(New CPDBParameter("@newParentSourceId", DbType.Guid, newParentSourceId))
        dsUpdatable = objDataAccess.ExecuteDataSet("IP_CheckFundingSourceUpdatable", arrParams, CommandType.StoredProcedure, MissingSchemaAction.Add, Me.miCommandTimeout)

      Catch ex As Exception
        strError = "CheckFundingSourceUpdatable --> " & ex.Message.ToString()
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        If Not arrParams Is Nothing Then
          arrParams.Clear()
          arrParams = Nothing
        End If
      End Try

      Return (dsUpdatable)

    End Function

    '--------------------------------------------------------------------------------------------------
    ' Get Default Billing Office
    '--------------------------------------------------------------------------------------------------
    Public Function GetDefaultBillingOffice() As DataSet

      Dim objDataAccess As DBAccess = Nothing
      Dim dsBillingOffice As DataSet = Nothing
      Dim sSQLText As String = String.Empty

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' Joins the default billing office named in ServerSettings, giving one row per settings
        ' row that names an existing office.
        sSQLText = "SELECT b.BillingOfficeId, b.Description " &
                 "FROM dbo.ServerSettings AS s WITH (NOLOCK) INNER JOIN " &
                 "dbo.BillingOffice AS b WITH (NOLOCK) ON s.RD_DefaultBillingOffice = b.BillingOfficeId"
        dsBillingOffice = objDataAccess.ExecuteDataSet(sSQLText, Nothing, CommandType.Text, MissingSchemaAction.Add, 0)

      Catch ex As Exception
        Throw ex.InnerException
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
      End Try

      Return (dsBillingOffice)

    End Function

    '--------------------------------------------------------------------------------------------------
    ' Get Default Fiscal Years
    '--------------------------------------------------------------------------------------------------
    Public Function GetDefaultFiscalYears() As DataSet

      Dim objDataAccess As DBAccess = Nothing
      Dim dsFiscalYears As DataSet = Nothing
      Dim sSQLText As String = String.Empty

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' Lists the non-deleted fiscal years of the default billing office, earliest first.
        ' UpdateFundingAllocation's outer keys are fiscal year ids of this kind.
        sSQLText = "SELECT f.FiscalYearId, f.Name, f.StartDate, f.EndDate " &
                   "FROM FiscalYear AS f WITH (NOLOCK) INNER JOIN ServerSettings AS s WITH (NOLOCK) ON f.BillingOfficeId = s.RD_DefaultBillingOffice " &
                   "WHERE f.Deleted = 0 ORDER BY f.StartDate"
        dsFiscalYears = objDataAccess.ExecuteDataSet(sSQLText, Nothing, CommandType.Text, MissingSchemaAction.Add, 0)

      Catch ex As Exception
        Throw ex.InnerException
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
      End Try

      Return (dsFiscalYears)

    End Function

#End Region

#Region "Methods Added For Rolldown Tab"
    '--------------------------------------------------------------------------------------------------
    ' Get Worksheet
    '--------------------------------------------------------------------------------------------------
    Public Function GetFundingSourceWorkSheet(ByVal sFundingSourceId As Guid, _
                                              ByVal sResourceId As Guid, _
                                              ByRef strError As String) As IDataReader

      ' Unlike the other methods, the Finally never releases this DBAccess, because the returned
      ' reader still depends on its connection.
      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList
      Dim drWorkSheet As IDataReader = Nothing

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        arrParams.Add(New CPDBParameter("@fundingSourceId", DbType.Guid, sFundingSourceId))
        arrParams.Add(New CPDBParameter("@resourceid", DbType.Guid, sResourceId))
        ' The reader is returned open. With CloseConnection, closing it closes the connection, so
        ' the caller must close or dispose it.
        drWorkSheet = objDataAccess.ExecuteReader("IP_GetFundingSourceWorkSheet", arrParams, CommandType.StoredProcedure, CommandBehavior.CloseConnection, Me.miCommandTimeout)

      Catch ex As Exception
        strError = "GetFundingSourceWorkSheet --> " & ex.Message.ToString()
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not arrParams Is Nothing Then
          arrParams.Clear()
          arrParams = Nothing
        End If
      End Try

      Return drWorkSheet

    End Function

    '--------------------------------------------------------------------------------------------------
    ' Get Fiscal Years of the funding source
    '--------------------------------------------------------------------------------------------------
    Public Function GetFundingSourceFiscalYears(ByVal sFundingSourceId As Guid, _
                                                ByVal sResourceId As Guid, _
                                                ByRef strError As String) As DataSet

      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList
      Dim dsFiscalYears As DataSet = Nothing

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        arrParams.Add(New CPDBParameter("@fundingSourceId", DbType.Guid, sFundingSourceId))
        arrParams.Add(New CPDBParameter("@resourceid", DbType.Guid, sResourceId))
        ' The returned rows are defined by IP_GetFundingSourceFiscalYears, which is given the
        ' acting resource.
        dsFiscalYears = objDataAccess.ExecuteDataSet("IP_GetFundingSourceFiscalYears", arrParams, CommandType.StoredProcedure, MissingSchemaAction.Add, Me.miCommandTimeout)

      Catch ex As Exception
        strError = "GetFundingSourceFiscalYears --> " & ex.Message.ToString()
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        If Not arrParams Is Nothing Then
          arrParams.Clear()
          arrParams = Nothing
        End If
      End Try

      Return dsFiscalYears

    End Function

#End Region


#Region "Procedures for Updating EffectiveDates"

    ''--------------------------------------------------------------------------------------
    '' Insert New EffectiveDates
    ''--------------------------------------------------------------------------------------
    Public Function InsertFundingSourceEffectiveDates(ByVal sParentSourceId As String, ByVal sFundingCategoryId As String, _
                                                       ByVal bActiveRecord As Boolean, ByVal dtEffectiveDate As DateTime, _
                                                       ByVal sResourceId As String, _
                                                       ByRef strError As String) As String
      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList
      Dim sFundingSourceEffectiveDateId As String = String.Empty

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' Both ids and the resource id must be GUID strings, or New Guid throws before the
        ' procedure runs.
        arrParams.Add(New CPDBParameter("@ParentSourceId", DbType.Guid, New Guid(sParentSourceId)))
        arrParams.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
        arrParams.Add(New CPDBParameter("@ActiveRecord", DbType.Boolean, bActiveRecord))
        arrParams.Add(New CPDBParameter("@EffectiveDate", DbType.DateTime, dtEffectiveDate))
        ' FundingSubSourceXML must be set on this instance before calling.
        arrParams.Add(New CPDBParameter("@STRXML", DbType.String, Me.FundingSubSourceXML))
        arrParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))
        ' An output parameter that the procedure fills with the new effective-date id.
        arrParams.Add(New CPDBParameter("@FundingSourceEffectiveDateId", DbType.Guid, 0, ParameterDirection.Output))
        ' The output value is read back by parameter name and returned as its string form.
        sFundingSourceEffectiveDateId = objDataAccess.ExecuteSPWithOutputValue("IP_SaveFSEffectiveDates", arrParams, CommandType.StoredProcedure, 0).Item("@FundingSourceEffectiveDateId").ToString()

      Catch ex As Exception
        strError = "InsertFundingSourceEffectiveDates --> " & ex.Message.ToString
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        If Not arrParams Is Nothing Then
          arrParams.Clear()
          arrParams = Nothing
        End If
      End Try

      Return sFundingSourceEffectiveDateId

    End Function

    '--------------------------------------------------------------------------------------
    ' Update a EffectiveDate
    '--------------------------------------------------------------------------------------
    Public Sub UpdateFundingSourceEffectiveDates(ByVal sFundingSourceEffectiveDateId As String, _
                                                  ByVal bActiveRecord As Boolean, _
                                                  ByVal sResourceId As String, ByRef strError As String)

      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList
      Dim strSql As String = String.Empty

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' UpdatedOn comes from the database's getdate() here, while UpdateFundingSource stamps the
        ' application server's Now.
        strSql = "UPDATE IP_FundingSourceEffectiveDates " & _
                 "SET ActiveRecord = ?, UpdatedBy = ?, UpdatedOn = getdate() " & _
                 "WHERE FundingSourceEffectiveDateId = ?"

        arrParams.Add(New CPDBParameter("@ActiveRecord", DbType.Boolean, bActiveRecord))
        arrParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, New Guid(sResourceId)))
        arrParams.Add(New CPDBParameter("@FundingSourceEffectiveDateId", DbType.Guid, New Guid(sFundingSourceEffectiveDateId)))
        objDataAccess.ExecuteNonQuery(strSql, arrParams, CommandType.Text, 0)

      Catch ex As Exception
        strError = "UpdateFundingSourceEffectiveDates --> " & ex.Message.ToString
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        If Not arrParams Is Nothing Then
          arrParams.Clear()
          arrParams = Nothing
        End If
      End Try

    End Sub

#End Region


    '18467
    Public Function GetFundingSourceAvailableDates(ByVal sFundingSourceId As String, ByRef strError As String) As DataSet

      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList
      Dim dsAvailableDates As DataSet = Nothing
      Dim strSql As String = String.Empty
      strError = String.Empty

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If
        ' Returns one row for a non-deleted source, with DBNull for unset dates, and no row once
        ' the source is deleted.
        strSql = "SELECT AvailableFrom, AvailableTo FROM IP_FundingSource WITH (NOLOCK) WHERE (Deleted = 0) AND (FundingSourceId = ?) "
        arrParams.Add(New CPDBParameter("@fundingSourceId", DbType.Guid, New Guid(sFundingSourceId)))
        dsAvailableDates = objDataAccess.ExecuteDataSet(strSql, arrParams, CommandType.Text, MissingSchemaAction.Add, Me.miCommandTimeout)

      Catch ex As Exception
        strError = "GetFundingSourceAvailableDates --> " & ex.Message.ToString()
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        arrParams = Nothing
      End Try

      Return (dsAvailableDates)

    End Function
    '18467
    Public Function GetSubSourcesMinAvailableFromDate(ByVal sFundingSourceId As String, ByRef strError As String) As DataSet

      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList
      Dim dsAvailableFromDate As DataSet = Nothing
      Dim strSql As String = String.Empty
      strError = String.Empty

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' MIN over no rows still returns one row holding NULL, so callers get a row even when no
        ' sub-source has a date.
        strSql = "SELECT Min(AvailableFrom) as AvailableFrom FROM IP_FundingSource WITH (NOLOCK) WHERE (Deleted = 0) AND (ParentSourceId = ?) and AvailableFrom is not null"
        ' The argument is matched as ParentSourceId, so the result covers the non-deleted
        ' sub-sources of that source.
        arrParams.Add(New CPDBParameter("@parentSourceId", DbType.Guid, New Guid(sFundingSourceId)))
        dsAvailableFromDate = objDataAccess.ExecuteDataSet(strSql, arrParams, CommandType.Text, MissingSchemaAction.Add, Me.miCommandTimeout)

      Catch ex As Exception
        strError = "GetSubSourcesMinAvailableFromDate --> " & ex.Message.ToString()
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        arrParams = Nothing
      End Try

      Return (dsAvailableFromDate)

    End Function
    '18467
    Public Function GetSubSourcesMaxAvailableToDate(ByVal sFundingSourceId As String, ByRef strError As String) As DataSet

      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList
      Dim dsAvailableToDate As DataSet = Nothing
      Dim strSql As String = String.Empty
      strError = String.Empty

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' MAX over no rows still returns one row holding NULL.
        strSql = "SELECT Max(AvailableTo) as AvailableTo FROM IP_FundingSource WITH (NOLOCK) WHERE (Deleted = 0) AND (ParentSourceId = ?) and AvailableTo is not null"
        ' Same pattern as the minimum query: the id is treated as the parent, and NULL dates are
        ' excluded before MAX.
        arrParams.Add(New CPDBParameter("@parentSourceId", DbType.Guid, New Guid(sFundingSourceId)))
        dsAvailableToDate = objDataAccess.ExecuteDataSet(strSql, arrParams, CommandType.Text, MissingSchemaAction.Add, Me.miCommandTimeout)

      Catch ex As Exception
        strError = "GetSubSourcesMaxAvailableToDate --> " & ex.Message.ToString()
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        arrParams = Nothing
      End Try

      Return (dsAvailableToDate)

    End Function

    ''' <summary>
    ''' The FundingCategoryId argument is matched against the sub-source's ParentCategoryId, and
    ''' FundingSourceId against its ParentSourceId.
    ''' </summary>
    Public Function GetClassificationFundingSourceId(ByVal FundingCategoryId As Guid, ByVal FundingSourceId As Guid, ByVal ClassificationId As Guid) As Guid
      ' Starts as the empty Guid, which is also what is returned when nothing matches.
      Dim guidNewSourceId As Guid = New Guid("00000000-0000-0000-0000-000000000000")
      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList
      Dim dsAvailableToDate As DataSet = Nothing
      Dim strSql As String = String.Empty

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' A sub-source matches only when parent category, parent source and classification all
        ' agree and it is not deleted.
        strSql = "SELECT FundingSourceId FROM IP_FundingSource WITH (NOLOCK) WHERE (ParentCategoryId=? and ParentSourceId = ? and FundingClassificationId=?) AND (Deleted = 0)"
        arrParams.Add(New CPDBParameter("@ParentCategoryId", DbType.Guid, FundingCategoryId))
        arrParams.Add(New CPDBParameter("@FundingSourceId", DbType.Guid, FundingSourceId))
        arrParams.Add(New CPDBParameter("@ClassificationId", DbType.Guid, ClassificationId))
        ' A Nothing result becomes Guid.Empty when assigned to a Guid.
        guidNewSourceId = objDataAccess.ExecuteScalar(strSql, arrParams, CommandType.Text, Me.miCommandTimeout)

      Catch ex As Exception
        Throw New Exception("GetClassificationFundingSourceId --> " & ex.Message.ToString(), ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        If Not dsAvailableToDate Is Nothing Then
          dsAvailableToDate = Nothing
        End If
        arrParams = Nothing
      End Try
      Return guidNewSourceId
    End Function


#Region "Procedure for Getting funding source name"
    Public Function GetFundingSourceName(ByVal sFundingSourceId As String) As String
      Dim strFundingSourceName As String = String.Empty
      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList
      Dim dsFundingSource As DataSet = Nothing
      Dim strSql As String = String.Empty

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' Deleted or unknown sources yield no row, so the caller receives an empty string rather
        ' than an error.
        strSql = "SELECT SourceName FROM IP_FundingSource WITH (NOLOCK) WHERE (FundingSourceId = ?) AND (Deleted = 0)"
        arrParams.Add(New CPDBParameter("@fundingSourceId", DbType.Guid, New Guid(sFundingSourceId)))
        ' Convert.ToString turns a Nothing result into an empty string.
        strFundingSourceName = Convert.ToString(objDataAccess.ExecuteScalar(strSql, arrParams, CommandType.Text, Me.miCommandTimeout))

      Catch ex As Exception
        Throw New Exception("GetFundingSourceName --> " & ex.Message.ToString(), ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        If Not dsFundingSource Is Nothing Then
          dsFundingSource = Nothing
        End If
        arrParams = Nothing
      End Try
      Return strFundingSourceName


    End Function

#End Region

#Region "Procedres for Lookup Tab"
    Public Function GetFundingCategoryEntities(ByVal sFundingCategoryId As String, ByVal sLang As String, ByVal bITD As Boolean, ByRef strError As String) As DataSet
      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList
      Dim strSql As String = String.Empty
      Dim dsReturnValue As New DataSet
      strError = String.Empty
      Try
        If msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, msProvider)
        Else
          objDataAccess = New DBAccess()
        End If
        ' A deleted category returns no rows. Entity names come from FT_IPEntitySQL for the given
        ' language and ITD flag.
        strSql = "SELECT e.EntityType, f.EntityName " & _
                "FROM IP_FundingCategoryEntities e WITH (NOLOCK) INNER JOIN dbo.FT_IPEntitySQL(?,?) f ON e.EntityType = f.Abbreviation " & _
                "INNER JOIN  IP_FundingCategory fc WITH (NOLOCK) ON e.FundingCategoryId = fc.FundingCategoryId " & _
                "WHERE (e.FundingCategoryId = ?) AND (fc.Deleted = 0) ORDER BY f.EntityName"
        ' The marker order is language, ITD flag, then category, which matches the text: the two
        ' function arguments come first.
        arrParams.Add(New CPDBParameter("@Lang", System.Data.DbType.String, sLang))
        arrParams.Add(New CPDBParameter("@ITD", System.Data.DbType.Boolean, bITD))
        arrParams.Add(New CPDBParameter("@fundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
        dsReturnValue = objDataAccess.ExecuteDataSet(strSql, arrParams, CommandType.Text, MissingSchemaAction.Add, Me.miCommandTimeout)
      Catch ex As Exception
        strError = "GetFundingCategoryEntities --> " & ex.Message.ToString()
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        arrParams = Nothing
      End Try
      Return (dsReturnValue)

    End Function
    '---------------------------------------------------------------------------------------------------------------
    'Get FundingCategoryEntitie by entity type
    '-------------------------------------------------------------------------------------------------------------
    Public Function GetFundingCategoryEntitieByEntityType(ByVal sEntityType As String, ByVal sLang As String, ByVal bITD As Boolean, ByRef strError As String) As DataSet
      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList
      Dim strSql As String = String.Empty
      Dim dsReturnValue As New DataSet
      strError = String.Empty
      Try
        If msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, msProvider)
        Else
          objDataAccess = New DBAccess()
        End If
        ' Returns the localised name for one entity abbreviation, using the same function as
        ' GetFundingCategoryEntities.
        strSql = "select EntityName, Abbreviation from dbo.FT_IPEntitySQL(?,?) where Abbreviation=? "
        arrParams.Add(New CPDBParameter("@Lang", System.Data.DbType.String, sLang))
        arrParams.Add(New CPDBParameter("@ITD", System.Data.DbType.Boolean, bITD))
        arrParams.Add(New CPDBParameter("@EntityType", System.Data.DbType.String, sEntityType))
        dsReturnValue = objDataAccess.ExecuteDataSet(strSql, arrParams, CommandType.Text, MissingSchemaAction.Add, Me.miCommandTimeout)
      Catch ex As Exception
        strError = "GetFundingCategoryEntitieByEntityType --> " & ex.Message.ToString()
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        arrParams = Nothing
      End Try
      Return (dsReturnValue)

    End Function

    '----------------------------------------------------------------------------------------
    ' Gets Type by EntityTypeId
    '----------------------------------------------------------------------------------------
    Public Function GetEntityTypeByEntityTypeId(ByVal sAbbreviation As String, ByRef strError As String) As DataSet

      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList
      Dim dsEntityType As New DataSet
      Dim strSql As String = String.Empty

      strError = String.Empty

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' The TableAbbrev row is found by its abbreviation, and its TableName is returned with it.
        strSql = "select Abbreviation, TableName from TableAbbrev WITH (NOLOCK) where Abbreviation=?"
        arrParams.Add(New CPDBParameter("@abbreviation", DbType.String, sAbbreviation))
        dsEntityType = objDataAccess.ExecuteDataSet(strSql, arrParams, CommandType.Text, MissingSchemaAction.Add, Me.miCommandTimeout)

      Catch ex As Exception
        strError = "GetEntityTypeByEntityTypeId --> " & ex.Message.ToString()
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        arrParams = Nothing
      End Try

      Return (dsEntityType)

    End Function


    Public Function GetFundingSourceList(ByVal sFundingCategoryId As String, ByRef strError As String) As DataSet
      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList
      Dim strSql As String = String.Empty
      Dim dsReturnValue As New DataSet
      strError = String.Empty
      Try
        If msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, msProvider)
        Else
          objDataAccess = New DBAccess()
        End If
        ' No ParentSourceId filter is applied, so top-level sources and sub-sources in the
        ' category are both listed, as long as neither they nor the category are deleted.
        strSql = "SELECT fs.FundingSourceId, fs.SourceName FROM IP_FundingSource AS fs WITH (NOLOCK) INNER JOIN IP_FundingCategory AS fc WITH (NOLOCK) ON fs.FundingCategoryId = fc.FundingCategoryId WHERE fc.Deleted=0 AND fs.Deleted=0 AND fc.FundingCategoryId = ? ORDER BY SourceName"
        arrParams.Add(New CPDBParameter("@fundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
        dsReturnValue = objDataAccess.ExecuteDataSet(strSql, arrParams, CommandType.Text, MissingSchemaAction.Add, Me.miCommandTimeout)
      Catch ex As Exception
        strError = "GetFundingsourcelist --> " & ex.Message.ToString()
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        arrParams = Nothing
      End Try
      Return (dsReturnValue)
    End Function



#End Region

#Region "Procedres for Roll Down"

    '--------------------------------------------------------------------------------------
    ' Get all the FundingSourceEffectiveDates
    '--------------------------------------------------------------------------------------
    Public Function GetRolldownEffectiveDatesList(ByVal sFundingSourceId As String, ByVal sCategoryId As String, ByRef strError As String) As DataSet
      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList
      Dim dsReturnVal As New DataSet
      Dim strSql As String = String.Empty
      strError = String.Empty

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' Only rows with an empty FundingClassificationId are listed here. Classification
        ' distributions are read by GetClassificationEffectiveDatesList.
        strSql = "SELECT d.FundingSourceEffectiveDateId, d.FundingCategoryId, d.EffectiveDate, " & _
                 "d.Percentage, s.SourceName, d.ActiveRecord, c.CategoryName, s.ParentSourceId " & _
                 "FROM IP_FundingSourceEffectiveDates AS d WITH (NOLOCK) INNER JOIN " & _
                 "IP_FundingSource AS s WITH (NOLOCK) ON d.FundingSourceId = s.FundingSourceId INNER JOIN " & _
                 "IP_FundingCategory c WITH (NOLOCK) ON s.FundingCategoryId = c.FundingCategoryId " & _
                 "WHERE (d.FundingClassificationId = '00000000-0000-0000-0000-000000000000') " & _
                 "AND (d.ParentSourceId = ?) and d.ParentCategoryId=? Order by d.EffectiveDate, d.ActiveRecord, d.FundingSourceEffectiveDateId, c.CategoryName, s.SourceName"

        ' The source id is matched against the effective-date row's ParentSourceId, and the
        ' category against its ParentCategoryId.
        arrParams.Add(New CPDBParameter("@fundingSourceId", DbType.Guid, New Guid(sFundingSourceId)))
        arrParams.Add(New CPDBParameter("@fundingCategoryId", DbType.Guid, New Guid(sCategoryId)))
        dsReturnVal = objDataAccess.ExecuteDataSet(strSql, arrParams, CommandType.Text, MissingSchemaAction.Add, Me.miCommandTimeout)

      Catch ex As Exception
        strError = "GetRolldownEffectiveDatesList --> " & ex.Message.ToString()
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        arrParams = Nothing
      End Try

      Return (dsReturnVal)
    End Function

    '--------------------------------------------------------------------------------------
    ' Get all the classification FundingSourceEffectiveDates
    '--------------------------------------------------------------------------------------
    Public Function GetClassificationEffectiveDatesList(ByVal sFundingSourceId As String, ByVal sCategoryId As String, ByRef strError As String) As DataSet
      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList
      Dim dsReturnVal As New DataSet
      Dim strSql As String = String.Empty
      strError = String.Empty

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' This query applies no FundingClassificationId filter and selects by the sub-source's
        ' ParentCategoryId.
        strSql = "SELECT s.SourceName, d.EffectiveDate, d.Percentage, d.ActiveRecord, d.FundingSourceEffectiveDateId, s.ParentSourceId " & _
                 "FROM IP_FundingSource AS s WITH (NOLOCK) INNER JOIN " & _
                 "IP_FundingSourceEffectiveDates AS d WITH (NOLOCK) ON s.FundingSourceId = d.FundingSourceId " & _
                 "WHERE (s.ParentSourceId = ?) AND(S.ParentCategoryId=?) Order by d.EffectiveDate, d.FundingSourceEffectiveDateId, s.SourceName"

        ' The category argument is matched against the sub-source's ParentCategoryId, not against
        ' its own category.
        arrParams.Add(New CPDBParameter("@fundingSourceId", DbType.Guid, New Guid(sFundingSourceId)))
        arrParams.Add(New CPDBParameter("@parentCategoryId", DbType.Guid, New Guid(sCategoryId)))
        dsReturnVal = objDataAccess.ExecuteDataSet(strSql, arrParams, CommandType.Text, MissingSchemaAction.Add, Me.miCommandTimeout)

      Catch ex As Exception
        strError = "GetClassificationEffectiveDatesList --> " & ex.Message.ToString()
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        arrParams = Nothing
      End Try

      Return (dsReturnVal)
    End Function
    '------------------------------------------------------------------------------------------
    ' Check if Sub Source has any resource
    '----------------------------------------------------------------------------------------

    Public Function CheckIfSourceHasWorksheet(ByVal sFundingSourceId As String) As Boolean

      ' Always uses the parameterless DBAccess, whatever this instance was constructed with.
      Dim objDataAccess As New DBAccess
      Dim arrParams As New ArrayList
      Dim drRolldown As IDataReader = Nothing
      Dim strSql As String = String.Empty
      Dim bRetVal As Boolean = False
      Dim sReturn As String = String.Empty

      Try
        strSql = "SELECT dbo.F_IP_CheckIfSourceHasWorksheet(?)"
        arrParams.Add(New CPDBParameter("@FundingSourceId", DbType.Guid, New Guid(sFundingSourceId)))
        ' With CloseConnection, the reader's Close in the Finally block also closes the
        ' connection.
        drRolldown = objDataAccess.ExecuteReader(strSql, arrParams, CommandType.Text, CommandBehavior.CloseConnection, 0)
        ' If no row is returned, the result stays False.
        If drRolldown.Read() Then
          bRetVal = drRolldown.GetBoolean(0)
        End If

      Catch ex As Exception
        Throw New Exception("CheckIfSourceHasWorksheet --> " & ex.Message.ToString(), ex.InnerException)
      Finally
        If Not (drRolldown Is Nothing) Then
          If Not drRolldown.IsClosed Then
            drRolldown.Close()
          End If
          drRolldown.Dispose()
          drRolldown = Nothing
        End If
        If Not arrParams Is Nothing Then
          arrParams.Clear()
          arrParams = Nothing
        End If
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If

      End Try

      Return bRetVal

    End Function

    '--------------------------------------------------------------------------------------
    ' Get all Sub Sources
    '--------------------------------------------------------------------------------------
    Public Function GetSubSourcesByFundingSourceEffectiveDateId(ByVal sFundingSourceEffectiveDateId As String, ByRef strError As String) As DataSet

      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList
      Dim dsSubSources As DataSet = Nothing
      Dim strSql As String = String.Empty

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' Percentage is stored as a fraction and returned multiplied by 100, so a stored 0.25 is
        ' returned as 25. SourceMoved is 1 when the sub-source's current category differs from the
        ' one recorded with the distribution. Deleted sub-sources are still listed.
        strSql = "SELECT FS.SourceName, ED.FundingSourceId, ED.Percentage*100 AS Percentage, FS.Deleted, CASE WHEN ED.FundingCategoryId <> FS.FundingCategoryId THEN 1 ELSE 0 END AS SourceMoved " & _
                 "FROM IP_FundingSourceEffectiveDates ED WITH (NOLOCK) INNER JOIN " & _
                 "IP_FundingSource FS WITH (NOLOCK) ON ED.FundingSourceId = FS.FundingSourceId AND ED.FundingSourceEffectiveDateId = ? " & _
                 "ORDER BY FS.SourceName"
        ' The effective-date id joins every sub-source row saved under that distribution.
        arrParams.Add(New CPDBParameter("@FundingSourceEffectiveDateId", DbType.Guid, New Guid(sFundingSourceEffectiveDateId)))
        dsSubSources = objDataAccess.ExecuteDataSet(strSql, arrParams, CommandType.Text, MissingSchemaAction.Add, 0)

      Catch ex As Exception
        strError = "GetSubSourcesByFundingSourceEffectiveDateId --> " & ex.Message.ToString()
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        If Not arrParams Is Nothing Then
          arrParams.Clear()
          arrParams = Nothing
        End If
      End Try

      Return (dsSubSources)

    End Function

    '--------------------------------------------------------------------------------------
    ' Get all Sub Sources by sub category
    '--------------------------------------------------------------------------------------
    Public Function GetSubSourcesBySubCategory(ByVal sFundingCategoryId As String, ByVal sParentSourceId As String, ByRef strError As String) As DataSet

      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList
      Dim dsSubSources As DataSet = Nothing
      Dim strSql As String = String.Empty

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' Applies the same filter as GetDefaultSubSourcesDistribution but returns only the name
        ' and id columns.
        strSql = "SELECT SourceName, FundingSourceId " & _
                 "FROM IP_FundingSource WITH (NOLOCK) " & _
                 "WHERE FundingCategoryId = ? AND ParentSourceId = ? AND Deleted = 0x0 ORDER BY SourceName"
        arrParams.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
        arrParams.Add(New CPDBParameter("@ParentSourceId", DbType.Guid, New Guid(sParentSourceId)))
        dsSubSources = objDataAccess.ExecuteDataSet(strSql, arrParams, CommandType.Text, MissingSchemaAction.Add, 0)

      Catch ex As Exception
        strError = "GetSubSourcesBySubCategory --> " & ex.Message.ToString()
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        If Not arrParams Is Nothing Then
          arrParams.Clear()
          arrParams = Nothing
        End If
      End Try

      Return (dsSubSources)

    End Function
    '--------------------------------------------------------------------------------------
    ' Get all the Effective Dates
    '--------------------------------------------------------------------------------------
    Public Function GetSubSourcesEffectiveDates(ByVal sFundingCategoryId As String, ByVal sParentSourceId As String, ByRef strError As String) As DataSet

      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList
      Dim dsEffectiveDates As DataSet = Nothing
      Dim strSql As String = String.Empty

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' Results are sorted newest first.
        strSql = "SELECT DISTINCT FundingSourceEffectiveDateId, EffectiveDate, ActiveRecord " & _
                 "FROM IP_FundingSourceEffectiveDates WITH (NOLOCK) WHERE FundingCategoryId = ? AND ParentSourceId = ? ORDER BY EffectiveDate DESC"
        ' Several rows share one FundingSourceEffectiveDateId, one per sub-source, as
        ' GetSubSourcesByFundingSourceEffectiveDateId shows. DISTINCT returns each id once when
        ' its date and active flag agree.
        arrParams.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
        arrParams.Add(New CPDBParameter("@ParentSourceId", DbType.Guid, New Guid(sParentSourceId)))
        dsEffectiveDates = objDataAccess.ExecuteDataSet(strSql, arrParams, CommandType.Text, MissingSchemaAction.Add, 0)

      Catch ex As Exception
        strError = "GetSubSourcesEffectiveDates --> " & ex.Message.ToString()
        Throw New Exception(strError, ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        If Not arrParams Is Nothing Then
          arrParams.Clear()
          arrParams = Nothing
        End If
      End Try

      Return (dsEffectiveDates)

    End Function

#End Region

#Region "Procedure for funding source distribution"

    '----------------------------------------------------------------------------------------------------
    ' IsFundingDistributionAvailable
    '----------------------------------------------------------------------------------------------------
    Public Function IsFundingDistributionAvailable(ByVal sFundingSourceId As String) As DataSet
      ' Always uses the parameterless DBAccess. TOP 1 limits the result to a single row even when
      ' the source has several effective dates.
      Dim objDataAccess As New DBAccess
      Dim arrParams As New ArrayList
      Dim strSql As String = String.Empty
      Dim dsRetval As DataSet = Nothing
      Dim sReturn As String = String.Empty

      Try
        ' A row comes back only when the source's parent category is not deleted and allows
        ' roll-down, and the source has an empty FundingClassificationId. ED.FundingSourceId is
        ' DBNull when the source has no effective dates.
        strSql = "SELECT TOP 1 FC.AllowRollDown, ED.FundingSourceId FROM IP_FundingSource FS WITH (NOLOCK) " & _
                   "INNER JOIN IP_FundingCategory FC WITH (NOLOCK) ON FS.ParentCategoryId = FC.FundingCategoryId " & _
                   "AND FC.Deleted = 0x0 AND FC.AllowRollDown = 0x1 " & _
                   "LEFT OUTER JOIN IP_FundingSourceEffectiveDates ED WITH (NOLOCK) ON ED.FundingSourceId = FS.FundingSourceId " & _
                   "WHERE FS.FundingSourceId = ? AND FS.FundingClassificationId = '00000000-0000-0000-0000-000000000000'"

        arrParams.Add(New CPDBParameter("@FundingSourceId", DbType.Guid, New Guid(sFundingSourceId)))
        dsRetval = objDataAccess.ExecuteDataSet(strSql, arrParams, CommandType.Text, MissingSchemaAction.Add, 0)

      Catch ex As Exception
        Throw New Exception("IsFundingDistributionAvailable --> " & ex.Message.ToString(), ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        If Not arrParams Is Nothing Then
          arrParams.Clear()
          arrParams = Nothing
        End If
      End Try

      Return dsRetval
    End Function

    '----------------------------------------------------------------------------------------------------
    ' PopulateFundingDistributionToEntities
    '----------------------------------------------------------------------------------------------------
    Public Sub PopulateFundingDistributionToEntities(ByVal bAllNewEntities As Boolean, _
                                                     ByVal bFundApproved As Boolean, _
                                                     ByVal bFundUnapproved As Boolean, _
                                                     ByVal bNonIncludedDemand As Boolean, _
                                                     ByVal sUserId As String, _
                                                     ByVal sEffectiveDateIds As String, _
                                                     ByVal sParentSourceId As String)

      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' The four flags and the user id are passed straight through, and IP_ApplyDistribution
        ' decides what they select.
        arrParams.Add(New CPDBParameter("@AllNewEntities", DbType.Boolean, bAllNewEntities))
        arrParams.Add(New CPDBParameter("@FundApproved", DbType.Boolean, bFundApproved))
        arrParams.Add(New CPDBParameter("@FundUnapproved", DbType.Boolean, bFundUnapproved))
        arrParams.Add(New CPDBParameter("@NonIncludedDemand", DbType.Boolean, bNonIncludedDemand))
        arrParams.Add(New CPDBParameter("@UserId", DbType.Guid, New Guid(sUserId)))
        arrParams.Add(New CPDBParameter("@ParentSourceId", DbType.Guid, New Guid(sParentSourceId)))
        ' The effective-date ids travel as one string parameter, unchanged.
        arrParams.Add(New CPDBParameter("@EffectiveDateIds", DbType.String, sEffectiveDateIds))

        objDataAccess.ExecuteNonQuery("IP_ApplyDistribution", arrParams, CommandType.StoredProcedure, Me.miCommandTimeout)

      Catch ex As Exception
        ' This method keeps the original exception as the inner exception.
        Throw New Exception("PopulateFundingDistributionToEntities() -- " & ex.Message, ex)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        If Not arrParams Is Nothing Then
          arrParams.Clear()
          arrParams = Nothing
        End If
      End Try
    End Sub

    Public Function CheckRollDownForSavingDistribution(sPerntSourceId As String, sCategoryId As String, sXML As String) As Integer
      ' Always uses the parameterless DBAccess. The initial 1 is replaced by the output value
      ' whenever the call succeeds.
      Dim oDA As New DBAccess
      Dim ar As New ArrayList
      Dim ReturnVal As Integer = 1
      Try

        ar.Add(New CPDBParameter("@ParentSourceId", DbType.Guid, New Guid(sPerntSourceId)))
        ar.Add(New CPDBParameter("@CategoryId", DbType.Guid, New Guid(sCategoryId)))
        ar.Add(New CPDBParameter("@XML", DbType.String, sXML))
        ar.Add(New CPDBParameter("@IsChanged", DbType.Int16, 0, ParameterDirection.Output))
        ' The procedure's @IsChanged output is returned as an Integer.
        ReturnVal = oDA.ExecuteSPWithOutputValue("IP_CanDistributionBeSaved", ar, CommandType.StoredProcedure, 0).Item("@IsChanged")

      Catch ex As Exception
        Throw New Exception("CheckRollDownForSavingDistribution() -- " & ex.Message, ex)
      Finally
        If Not oDA Is Nothing Then
          oDA.ReleaseObjects()
          oDA = Nothing
        End If
        If Not ar Is Nothing Then
          ar.Clear()
          ar = Nothing
        End If
      End Try
      Return ReturnVal

    End Function
#End Region

#Region "Check status of Request Entity"

#Region "Method: CheckEntityType"
    Public Function CheckEntityType(ByVal EntityId As Guid, ByVal Type As String) As DataSet

      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList
      Dim dsReturnVal As DataSet = Nothing
      Dim sSql As String = String.Empty
      Dim sTempString As String = String.Empty

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If


        ' Only OPP and REQ are queried; any other type returns Nothing. A returned row means the
        ' opportunity is included in the forecast, or the request has type 'PR'.
        If Type = "OPP" Then
          ' Uses the named marker @id, so the parameter's name must match it, unlike the
          ' positional "?" queries.
          sSql = "SELECT TOP 1 1 FROM Opportunity WITH (NOLOCK) WHERE Opportunityid = @id AND IncludeInForecast=CAST(1 AS BIT)"
        ElseIf Type = "REQ" Then
          sSql = "SELECT TOP 1 1 FROM Request WITH (NOLOCK) WHERE Requestid = @id AND RequestType = 'PR'"
        End If

        ' The parameter is added even for a type that is not queried, in which case it goes
        ' unused.
        arrParams.Add(New CPDBParameter("@id", DbType.Guid, EntityId))

        If Type = "OPP" Or Type = "REQ" Then
          dsReturnVal = objDataAccess.ExecuteDataSet(sSql, arrParams, CommandType.Text, MissingSchemaAction.Add, Me.miCommandTimeout)
        End If

      Catch ex As Exception
        Throw New Exception("CheckEntityType --> " & ex.Message.ToString(), ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        If Not arrParams Is Nothing Then
          arrParams.Clear()
          arrParams = Nothing
        End If
      End Try

      Return dsReturnVal

    End Function
#End Region

#Region "Method: CheckTimeExpenseDelegate"
    Public Function CheckTimeExpenseDelegate(ByVal spName As String, ByVal UserId As Guid) As DataSet

      Dim objDataAccess As DBAccess = Nothing
      Dim arrParams As New ArrayList
      Dim dsReturnVal As DataSet = Nothing
      Dim sSql As String = String.Empty

      Try
        If Me.msConnectionString.Length > 1 Then
          objDataAccess = New DBAccess(Me.msConnectionString, Me.msProvider)
        Else
          objDataAccess = New DBAccess()
        End If

        ' The caller chooses the procedure by name, and only the user id is passed to it.
        arrParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, UserId))
        ' spName is run as a stored procedure and receives only @ResourceId.
        dsReturnVal = objDataAccess.ExecuteDataSet(spName, arrParams, CommandType.StoredProcedure, MissingSchemaAction.Add, Me.miCommandTimeout)

      Catch ex As Exception
        Throw New Exception("CheckTimeExpenseDelegate --> " & ex.Message.ToString(), ex.InnerException)
      Finally
        If Not objDataAccess Is Nothing Then
          objDataAccess.ReleaseObjects()
          objDataAccess = Nothing
        End If
        If Not arrParams Is Nothing Then
          arrParams.Clear()
          arrParams = Nothing
        End If
      End Try

      Return dsReturnVal

    End Function
#End Region

#End Region

#Region "create fundingsource subsource udfs"

    ''' <summary>
    ''' Creates a new UDF record for every non-deleted source whose ParentCategoryId and
    ''' ParentSourceId match the arguments. Create calls this with the new source's category and id.
    ''' Errors are logged to the event log and not rethrown.
    ''' </summary>
    Private Sub CreateFundingSourceSubSourceUDFs(ByRef ResourceId As Guid, ByRef ParentCategoryId As Guid, ByRef ParentSourceId As Guid)

      'Task:17336 Inserting the UDF values for sub source , round down feature
      Try
        ' Uses the parameterless DBAccess, and querySubSources binds its two named parameters by
        ' name.
        Using oDBA As New DBAccess
          Dim arParams As New ArrayList
          arParams.Add(New CPDBParameter("@ParentCategoryId", DbType.Guid, ParentCategoryId))
          arParams.Add(New CPDBParameter("@ParentSourceId", DbType.Guid, ParentSourceId))

          Using dtrSubSources As IDataReader = oDBA.ExecuteReader(querySubSources, _
                                                        arParams, CommandType.Text, CommandBehavior.CloseConnection, 0)
            arParams = Nothing

            While dtrSubSources.Read
              ' One UDFDataAccess is created and disposed for each sub-source row read.
              Using objUDFData As New UDFDataAccess
                objUDFData.ResourceId = ResourceId
                objUDFData.Entity = UDFEntity.FUNDSOURCE
                ' The first column of querySubSources is FundingSourceId, so each sub-source gets
                ' its own UDF record.
                objUDFData.EntityId = dtrSubSources(0)
                objUDFData.IsNew = True
                objUDFData.IgnoreMetadataErrors = True
                objUDFData.IgnoreMetadataWarnings = True
                objUDFData.UpdateCalculatedUDFOnSave = True
                objUDFData.Set("")

              End Using
            End While
          End Using
        End Using
      Catch ex As Exception
        ' Errors are logged to the event log only, so CreateFundingSource still returns True after
        ' a failure here.
        Utility.RaiseErrorToEventLog(Utility.CPEventSource.BusinessServices, EventLogEntryType.Error, ex)
      End Try

    End Sub

#End Region

  End Class
End Namespace
