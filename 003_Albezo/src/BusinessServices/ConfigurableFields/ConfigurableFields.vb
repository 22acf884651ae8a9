' Loads, edits, validates and saves the UDF values of one business record, identified by Entity,
' EntityId, AdditionalId and ResourceId. getStructure reads the field layout from
' GetFieldAttributesForUI into the keyed Fields collection, assignValues fills it with stored
' values or defaults, and toXML with fieldsToXML renders it as grouped XML. Incoming XML goes the
' other way: the sxmlUDF setter calls SetPropertiesByXML for the identifiers and getFieldsFromXML
' for the values. Save validates, turns Fields into the codes/texts/numbers/dates format of
' fieldsToSaveXML and stores it through saveByXML, which also recalculates formula fields. Errors
' gather in the inherited myEx object and are thrown from each Finally block.
Option Explicit On

Imports Albezo.Core
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataTypes
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.Utility

Namespace BusinessServices.ConfigurableFields

  Public Class ConfigurableFields
    Inherits BusinessBase
    Implements IConfigurableFields

    ''' <summary>
    ''' Skeleton that toXML loads and fills. The empty actual attribute of additionalid receives
    ''' _AdditionalActual, and fieldsToXML appends the field groups under the udf element.
    ''' </summary>
    Private Const UDFTEMPLATE As String = "<root><udf><entity/><entityid/><additionalid actual=''/><resourceid/></udf></root>"
    ''' <summary>
    ''' Fallback name for the client locale, and the fixed culture that numbers and dates are
    ''' rewritten into before saving.
    ''' </summary>
    Public Const EN_US As String = "en-US"


    ''' <summary>
    ''' Entity code as a CPEntity value held in a byte. Zero means not set, and getStructure refuses
    ''' to build a layout while it is zero.
    ''' </summary>
    Private _Entity As Byte
    Private _EntityId As String
    Private _AdditionalId As String
    Private _ResourceId As String
    ''' <summary>
    ''' Field layout and values keyed by FieldName. Each getStructure call replaces it with a new
    ''' collection, so values assigned before that call are lost.
    ''' </summary>
    Private _Fields As CPFields
    Private _MetadataCheck As CPMetadataCheck


    Private _EntityAlias As String
    Private _sxmlUDF As String
    ''' <summary>
    ''' Name of the column that AdditionalId stands for. toXML writes it into the actual attribute
    ''' of additionalid, and it is empty for entities without one.
    ''' </summary>
    Private _AdditionalActual As String
    ''' <summary>
    ''' Cached by getDefaultValues for Resource entities and looked up through setGlobalWorkgroupId
    ''' only while empty, so a later change of AdditionalId does not refresh it.
    ''' </summary>
    Private _GlobalWorkgroupId As String
    Private _language As String

#Region "private properties"

    Private m_ShowOnlyMandatoryUDF As Boolean = False

    ''' <summary>
    ''' Tab section table in which each slot is a three-element array: InternalSectRef, TabSectionId
    ''' and ContentTabSectId. Initial and getStructure reset it to a single empty slot, which
    ''' GetUDFContainerList treats as not loaded.
    ''' </summary>
    Private _Sections As String()()
    Private _EntityAbbr As String
    Private sForcedSection As String
    ''' <summary>
    ''' Holds "0" or "1" as text. "1" makes assignValues read defaults instead of stored values and
    ''' keeps DBValued off.
    ''' </summary>
    Private sIsNew As String

    ''' <summary>
    ''' Fixed en-US culture that numbers and dates are converted into by fieldsToSaveXML.
    ''' </summary>
    Private ciDbCulture As System.Globalization.CultureInfo
    ''' <summary>
    ''' Culture of the client's values, used to parse incoming numbers and dates in getFieldsFromXML
    ''' and as the source culture when building the save XML.
    ''' </summary>
    Private ciClientCulture As System.Globalization.CultureInfo

    ''' <summary>
    ''' Sent to the layout and default-value procedures. Together with IsTemplate and TemplateId, it
    ''' selects the first default-value branch in assignValues.
    ''' </summary>
    Private _isClientPortal As Boolean = False

    Private _isTemplate As Boolean = False
    Private _TemplateId As String

#End Region

#Region "Required Properties"
    ''' <summary>
    ''' Its meaning depends on Entity: a billing office id, a workgroup id or request type text (see
    ''' setAlias). The value is stored as given; format checks are left to validateMe.
    ''' </summary>
    Public Property AdditionalId() As String Implements IConfigurableFields.AdditionalId
      Get
        Return _AdditionalId
      End Get
      Set(ByVal value As String)
        _AdditionalId = value
      End Set
    End Property

    ''' <summary>
    ''' Setting it recomputes _EntityAlias and _AdditionalActual through setAlias.
    ''' SetPropertiesByXML writes _Entity directly and calls setAlias itself for the same reason.
    ''' </summary>
    Public Property Entity() As Byte Implements IConfigurableFields.Entity
      Get
        Return _Entity
      End Get
      Set(ByVal value As Byte)
        _Entity = value
        setAlias()
      End Set
    End Property

    Public Property EntityId() As String Implements IConfigurableFields.EntityId
      Get
        Return _EntityId
      End Get
      Set(ByVal value As String)
        _EntityId = value
      End Set
    End Property

    ''' <summary>
    ''' getStructure replaces this collection wholesale. Values put into it directly are what
    ''' fieldsToSaveXML and Save write.
    ''' </summary>
    Public Property Fields() As CPFields Implements IConfigurableFields.Fields
      Get
        Return _Fields
      End Get
      Set(ByVal value As CPFields)
        _Fields = value
      End Set
    End Property

    Public Property ResourceId() As String Implements IConfigurableFields.ResourceId
      Get
        Return _ResourceId
      End Get
      Set(ByVal value As String)
        _ResourceId = value
      End Set
    End Property

    Public Property Language() As String
      Get
        Return _language
      End Get
      Set(ByVal value As String)
        _language = value
      End Set
    End Property

    ''' <summary>
    ''' Assigning a non-empty string parses it at once. getFromXML reads the identifiers, then
    ''' rebuilds the structure from the database and copies the field values in, so ResourceId and
    ''' Entity must be obtainable before assignment, either from the XML or already set. The raw
    ''' string is stored only after parsing; an exception leaves the previous value.
    ''' </summary>
    Public Property sxmlUDF() As String
      Get
        Return _sxmlUDF
      End Get
      Set(ByVal value As String)
        If Len(value) > 0 Then
          Dim iRet As Integer = getFromXML(value)
          ' A non-zero code that did not throw is still recorded through myEx.SetError before the
          ' string is stored.
          If iRet <> 0 Then
            myEx.SetError(iRet, "GetFromXML failed.", True)
          End If
        End If
        _sxmlUDF = value
      End Set
    End Property
#End Region

#Region "Friend Properties"

    Public Property Sections() As String()()
      Get
        Return _Sections
      End Get
      Set(ByVal value As String()())
        _Sections = value
      End Set
    End Property

    Public Property ForcedSection() As String
      Get
        Return sForcedSection
      End Get
      Set(ByVal value As String)
        sForcedSection = value
      End Set
    End Property

    Public Property ShowOnlyMandatoryUDF() As Boolean
      Get
        Return m_ShowOnlyMandatoryUDF
      End Get
      Set(ByVal value As Boolean)
        m_ShowOnlyMandatoryUDF = value
      End Set
    End Property

    ''' <summary>
    ''' An empty string becomes "0", and so does Nothing, because VB compares Nothing as equal to
    ''' "". Any other text is kept as given, and only "1" is tested elsewhere.
    ''' </summary>
    Public Property IsNew() As String
      Get
        Return sIsNew
      End Get
      Set(ByVal value As String)
        sIsNew = CStr(IIf(value = String.Empty, "0", value))
      End Set
    End Property

    ''' <summary>
    ''' Builds the save XML from the current Fields on every read; nothing is cached.
    ''' </summary>
    Public ReadOnly Property InternalXmlSaveString() As String
      Get
        Return fieldsToSaveXML()
      End Get
    End Property
#End Region
    Public Property IsClientPortal() As Boolean
      Get
        Return _isClientPortal
      End Get
      Set(ByVal value As Boolean)
        _isClientPortal = value
      End Set
    End Property

    Public Property IsTemplate() As Boolean
      Get
        Return _isTemplate
      End Get
      Set(ByVal value As Boolean)
        _isTemplate = value
      End Set
    End Property

    Public Property TemplateId() As String
      Get
        Return _TemplateId
      End Get
      Set(ByVal value As String)
        _TemplateId = value
      End Set
    End Property

    ''' <summary>
    ''' When True, assignValues never marks loaded values as DBValued.
    ''' </summary>
    Private _isIdChanged As Boolean = False
    Public Property IsIdChanged() As Boolean
      Get
        Return _isIdChanged
      End Get
      Set(ByVal value As Boolean)
        _isIdChanged = value
      End Set
    End Property

#Region "ClientLocale"

    Private _ClientLocale As String = EN_US
    ''' <summary>
    ''' Empty or Nothing falls back to en-US. A name the CultureInfo constructor rejects also yields
    ''' an en-US culture, but _ClientLocale keeps the rejected name, so the property and the culture
    ''' in use can differ.
    ''' </summary>
    Public Property ClientLocale() As String
      Get
        Return _ClientLocale
      End Get
      Set(ByVal value As String)
        If value Is Nothing OrElse value.Length = 0 Then
          _ClientLocale = EN_US
        Else
          _ClientLocale = value
        End If

        Try
          ciClientCulture = New System.Globalization.CultureInfo(_ClientLocale)
        Catch ex As Exception
          ciClientCulture = New System.Globalization.CultureInfo(EN_US)
        End Try


      End Set
    End Property
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Resets every identifier and cache to its empty state; both constructors call it. _Sections
    ''' becomes one empty slot, the marker that GetUDFContainerList and setTabSections rely on.
    ''' </summary>
    Private Sub Initial()
      _Entity = 0
      _EntityId = String.Empty
      _AdditionalId = String.Empty
      _ResourceId = String.Empty
      _sxmlUDF = String.Empty
      _language = "E"
      ReDim _Sections(0)
      _EntityAbbr = String.Empty
      sForcedSection = String.Empty
      sIsNew = "0"

      ciDbCulture = New System.Globalization.CultureInfo(EN_US)
      ' The client locale starts as the name of the calling thread's culture; en-US covers a
      ' failure to read it.
      Try
        _ClientLocale = System.Threading.Thread.CurrentThread.CurrentCulture.Name
      Catch ex As Exception
        _ClientLocale = EN_US
      End Try

      ciClientCulture = New System.Globalization.CultureInfo(_ClientLocale)
    End Sub

    ''' <summary>
    ''' Set private member _EntityAlias according to enum CPEntity.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub setAlias()
      ' Engagement, Request and Resource carry an AdditionalId with a named meaning
      ' (BillingOfficeId, RequestType, WorkgroupId) that toXML reports. TaskAssignment is aliased
      ' as "Task", so code that needs the full name tests _Entity instead. Every other entity
      ' takes its alias from EntityName.
      Select Case _Entity
        Case CPEntity.Engagement
          _AdditionalActual = "BillingOfficeId"
          _EntityAlias = EntityName(CType(_Entity, CPEntity), EntityStringType.EntityName)
        Case CPEntity.Request
          _AdditionalActual = "RequestType"
          _EntityAlias = EntityName(CType(_Entity, CPEntity), EntityStringType.EntityName)
        Case CPEntity.Resource
          _AdditionalActual = "WorkgroupId"
          _EntityAlias = EntityName(CType(_Entity, CPEntity), EntityStringType.EntityName)
        Case CPEntity.TaskAssignment
          _AdditionalActual = ""
          _EntityAlias = "Task"
        Case Else
          _AdditionalActual = String.Empty
          _EntityAlias = EntityName(CType(_Entity, CPEntity), EntityStringType.EntityName)
      End Select

    End Sub

    ''' <summary>
    ''' Matches without regard to case by upper-casing the name; "Project" gives "PRJ". Requisition
    ''' and StaffingRequest share "SRQ". An unlisted name gives an empty string, which
    ''' getTabSections then embeds in its search pattern.
    ''' </summary>
    Private Function GetEntityAbbr(ByVal sEntityName As String) As String
      Dim result As String = String.Empty

      If (sEntityName.Length > 0) Then
        Select Case sEntityName.ToUpper
          Case "ENGAGEMENT"
            result = "ENG"
          Case "CUSTOMER"
            result = "CUS"
          Case "PROJECT"
            result = "PRJ"
          Case "TASK"
            result = "TSK"
          Case "TASKASSIGNMENT"
            result = "TSA"
          Case "OPPORTUNITY"
            result = "OPP"
          Case "PRODUCT"
            result = "PRD"
          Case "RESOURCE"
            result = "RES"
          Case "RESOURCEREQUEST"
            result = "RSQ"
          Case "FUNDINGSOURCE"
            result = "FSR"
          Case "REQUISITION", "STAFFINGREQUEST"
            result = "SRQ"
          Case Else
            result = String.Empty
        End Select
      End If

      Return result
    End Function

    ''' <summary>
    ''' Copies the sections table, the second table returned with the Code layout, into _Sections
    ''' and skips rows whose InternalSectRef is empty.
    ''' </summary>
    Private Sub setTabSections(ByVal dtSections As DataTable)

      Dim iIndex As Integer = 0
      Dim sTemp As String() = New String(2) {}

      If dtSections.Rows.Count > 0 Then
        ' The new length is the row count when _Sections is the single placeholder slot, and
        ' otherwise the old length plus the row count. getStructure resets it just before the
        ' call. Example: 4 rows, 3 of them with InternalSectRef, give a length of 4 with slots 0
        ' to 2 filled and slot 3 left Nothing. Writing always starts at index 0.
        ReDim Preserve _Sections(CInt(IIf(_Sections.Length = 1, 0, _Sections.Length) + dtSections.Rows.Count) - 1)
        For Each dRow As DataRow In dtSections.Rows
          If dRow.Item("InternalSectRef").ToString.Length > 0 Then
            sTemp(0) = dRow.Item("InternalSectRef").ToString()
            sTemp(1) = dRow.Item("TabSectionId").ToString()
            sTemp(2) = dRow.Item("ContentTabSectId").ToString()
            _Sections.SetValue(sTemp, iIndex)
            iIndex += 1
            ' A fresh array is allocated after each store. Reusing sTemp would make every slot
            ' point at one array holding the last row's values.
            ReDim sTemp(2)
          End If
        Next
      End If

    End Sub

    ''' <summary>
    ''' This funtion will set the private member _GlobalWorkgroupId or return nothing if user doesn't in any workgroup.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function setGlobalWorkgroupId() As String
      ' For Resource entities only, this reads the global workgroup of the workgroup in
      ' AdditionalId. A value comes back only when exactly one row matches. The field is set only
      ' if that value passes IsValidId, while getDefaultValues stores the returned string either
      ' way. Other entities get an empty string without a query.
      SetSource(New StackFrame())
      Dim parameterCollection As New ArrayList
      Dim oDB As New Albezo.CommonServices.DataAccess.DBAccess
      Dim result As String = String.Empty

      Dim ds As DataSet
      Dim sSQL As New System.Text.StringBuilder
      Try
        If _Entity = CPEntity.Resource Then
          With sSQL

            .Append(" SELECT g.GlobalWorkgroupId FROM GlobalWorkgroup g WITH (NOLOCK) INNER JOIN Workgroup w WITH (NOLOCK) ON ")
            .Append(" w.GlobalWorkgroupId=g.GlobalWorkgroupId AND w.Deleted=cast(0 as bit) AND g.Deleted=cast(0 as bit) WHERE w.workgroupId =? ")


          End With

          ' AdditionalId is converted with String2Guid to fill the single workgroup placeholder of
          ' the query.
          parameterCollection.Add(
            New Albezo.CommonServices.DataAccess.CPDBParameter(
            "@WorkgroupId", DbType.Guid, CommonServices.Utility.String2Guid(_AdditionalId, False)))
          ds = oDB.ExecuteDataSet(sSQL.ToString, parameterCollection, CommandType.Text, MissingSchemaAction.Add, 0)
          parameterCollection.Clear()

          If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count = 1 Then
            result = ds.Tables(0).Rows(0)("GlobalWorkgroupId").ToString
            If IsValidId(result, False) Then _GlobalWorkgroupId = result
          End If
        End If
      Catch ex As Exception
        myEx.CopyError(ex, False)
        result = String.Empty
      Finally
        If Not oDB Is Nothing Then
          oDB.ReleaseObjects()
          oDB = Nothing
        End If
        parameterCollection = Nothing
        ds = Nothing
        ' Query errors are rethrown after the connection is released, so a failed lookup never
        ' looks like an empty result.
        If myEx.HasError Then
          Throw myEx
        End If
      End Try

      Return result
    End Function

    ''' <summary>
    ''' Check if all fields are valid. If something is wrong, set error to myEx.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub validateMe()
      ' Each failed check records error -7 with the bracketed name of the bad member and
      ' continues, so one call can report several problems; Finally throws them together. An empty
      ' EntityId is accepted, but a non-empty one must pass IsValidId.
      SetSource(New StackFrame())
      Try
        'ResourceId must be valid
        If Len(_ResourceId) = 0 Then
          myEx.SetError(-7, "[ResourceId]", False)
        ElseIf Not IsValidId(_ResourceId, False) Then
          myEx.SetError(-7, "[ResourceId]", False)
        End If

        'Entity must be valid
        If _Entity = CPEntity.UnKnown Then
          myEx.SetError(-7, "[Entity]", False)

          'EntityId must be valid
        ElseIf Len(_EntityId) = 0 Then
          _EntityId = String.Empty
        ElseIf Len(_EntityId) > 0 And Not IsValidId(_EntityId, False) Then
          myEx.SetError(-7, "[EntityId]", False)
        End If

        ' AdditionalId rules depend on the entity. Engagement needs a valid billing office id,
        ' Resource a workgroup id checked with IsValidId's second argument True, and Request
        ' accepts any request type text. Other entities ignore it.
        Select Case _Entity
          Case CPEntity.Engagement
            'AdditionalId -> billingofficeid
            If Not IsValidId(_AdditionalId, False) Then
              myEx.SetError(-7, "[AdditionalId/BillingOfficeId]", False)
            End If
          Case CPEntity.Resource
            'AdditionalId -> workgroupid
            If Not IsValidId(_AdditionalId, True) Then
              myEx.SetError(-7, "[AdditionalId/WorkgroupId]", False)
            End If
          Case CPEntity.Request
            'AdditionalId -> requestType
        End Select

      Catch ex As Exception
        myEx.CopyError(ex, False)
      Finally
        If myEx.HasError Then
          Throw myEx
        End If
      End Try
    End Sub

    ''' <summary>
    ''' Invoke proc GetFieldAttributesForUI
    ''' </summary>
    ''' <param name="Field"></param>
    ''' <param name="uiFormat"></param>
    ''' <param name="sectionRef"></param>
    ''' <param name="OnlyMandatoryfields">if true, then only fetch mandatory fields. Factor: _Entity, _AdditionalId, bClientPortal, uiFormat</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getFieldAttributes(ByVal Field As String, Optional ByVal uiFormat As String = "", Optional ByVal sectionRef As String = "", Optional ByVal OnlyMandatoryfields As Boolean = False) As DataSet
      ' Builds the GetFieldAttributesForUI parameters from the object's state and returns the data
      ' set unchanged. getStructure reads table 0 as field rows and, for the Code call, table 1 as
      ' tab sections.
      SetSource(New StackFrame())
      Dim parameterCollection As New ArrayList
      Dim oDB As New Albezo.CommonServices.DataAccess.DBAccess

      Dim ds As DataSet
      Try
        myEx.SetLog(CPLogLevelType.InputParameters, Field, "[Field]")
        myEx.SetLog(CPLogLevelType.InputParameters, uiFormat, "[uiFormat]")
        myEx.SetLog(CPLogLevelType.InputParameters, sectionRef, "[sectionRef]")
        myEx.SetLog(CPLogLevelType.InputParameters, CStr(OnlyMandatoryfields), "[OnlyMandatoryfields]")

        With parameterCollection
          ' The OPPFROMPR alias is sent as "Opportunity", so that entity uses the Opportunity
          ' layout.
          If _EntityAlias = "OPPFROMPR" Then
            .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Entity", DbType.String, "Opportunity"))
          Else
            .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Entity", DbType.String, _EntityAlias))
          End If
          .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Fields", DbType.String, Field))
          .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Language", DbType.String, _language))
          ' @ITDFlag comes from the inherited ServerSettings, not from this object's properties.
          .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ITDFlag", DbType.Boolean, ServerSettings.CompanyProfile))
          .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, CommonServices.Utility.String2Guid(_ResourceId, False)))
          ' @EntityType is "EG" for engagements, the request type text held in AdditionalId for
          ' requests, and empty otherwise. @BillingOfficeId is filled only for engagements and
          ' null otherwise.
          Select Case _Entity
            Case CPEntity.Engagement
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@EntityType", DbType.String, "EG"))
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@BillingOfficeId", DbType.Guid, CommonServices.Utility.String2Guid(_AdditionalId, False)))
            Case CPEntity.Request
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@EntityType", DbType.String, _AdditionalId))
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@BillingOfficeId", DbType.Guid, DBNull.Value))
            Case Else
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@EntityType", DbType.String, String.Empty))
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@BillingOfficeId", DbType.Guid, DBNull.Value))
          End Select

          .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@FromClientPortal", DbType.Boolean, _isClientPortal))
          ' An empty uiFormat is sent as "Edit"; GetUDFValue relies on this when it passes
          ' String.Empty.
          .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Format", DbType.String, IIf(uiFormat.Length > 0, uiFormat, "Edit")))
          .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@IntSectRef", DbType.String, sectionRef))
          .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ConfigFlag", DbType.Boolean, False))
          .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@SingleTab", DbType.String, sForcedSection))
          .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@MandatoryUDF", DbType.Boolean, ShowOnlyMandatoryUDF))
        End With
        ds = oDB.ExecuteDataSet("GetFieldAttributesForUI", parameterCollection, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)
        parameterCollection.Clear()
      Catch ex As Exception
        ' On failure the data set is Nothing and the error is rethrown below, so callers never
        ' receive a partial result.
        myEx.CopyError(ex, False)
        ds = Nothing
      Finally
        If Not oDB Is Nothing Then
          oDB.ReleaseObjects()
          oDB = Nothing
        End If
        parameterCollection = Nothing
        If myEx.HasError Then
          Throw myEx
        End If
      End Try

      Return ds
    End Function

    ''' <summary>
    ''' Get UDF's configuration for specified entity (_Entity, _AdditionalId) and set to this object.
    ''' </summary>
    ''' <param name="uiFormat">Edit or Detail. this will affect returned fields, but not 100% accurate.</param>
    ''' <returns>0 on success.</returns>
    ''' <remarks>_fields should be empty.</remarks>
    Private Function getStructure(Optional ByVal uiFormat As String = "Edit", Optional ByVal uiSectionId As String = "") As Integer
      ' Rebuilds Fields in two passes, Code fields first and Text fields second, each from its own
      ' GetFieldAttributesForUI call. Rows marked UnUsed or lacking ReqUDFAvail are skipped.
      ' iFieldCounter runs across both passes: with 3 kept code rows and 2 kept text rows, the
      ' codes get Index 0 to 2 and the texts 3 and 4. Returns 0 on success and -7 with no entity;
      ' exceptions record -2 and are rethrown.
      SetSource(New StackFrame())

      Dim iRet As Integer = -1
      Dim iFieldLoop As Integer
      Dim iOptionLoop As Integer
      Dim iFieldCounter As Integer = 0
      Dim iCodeCounter As Integer = 0
      Dim iTextCounter As Integer = 0
      Dim bIsConditional As Boolean = False
      Dim dsTmp As New DataSet

      Try
        myEx.SetLog(CPLogLevelType.InputParameters, "_Entity=" & _Entity, "")
        ' An unset entity is only logged and returns -7 without touching Fields, so an earlier
        ' structure stays in place.
        If _Entity <= 0 Then
          myEx.SetLog(CPLogLevelType.ErrorMessage, "[Entity] is not valid.", "")
          iRet = -7

        Else
          'Initialize properties
          _Fields = New CPFields

          Dim ds As DataSet

          Dim CodeNode As CPCode
          Dim TextNode As CPText
          Dim FieldItemNode As CPFieldItem


          'Get Codes
          If _Entity <> CPEntity.TaskAssignment Then

            ' Code fields named in UDFConditionFieldFormula for this entity are flagged
            ' Conditional below; TaskAssignment skips the lookup. If the lookup fails,
            ' getConditionalFlag leaves its error in myEx, and this method's Finally throws it.
            dsTmp = getConditionalFlag()
            If Not dsTmp Is Nothing AndAlso dsTmp.Tables.Count > 0 AndAlso dsTmp.Tables(0).Rows.Count > 0 Then
              bIsConditional = True
            End If
          End If

          ds = getFieldAttributes("Code", uiFormat, uiSectionId, False)
          ' Clears the cached sections so that setTabSections sizes the array from this call's
          ' rows alone.
          ReDim _Sections(0)
          ''Get tab section and UI ContentSection Mapping
          setTabSections(ds.Tables(1))

          If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
            With ds.Tables(0)
              For iFieldLoop = 0 To .Rows.Count - 1
                If Not Empty2DataTypeMini(.Rows(iFieldLoop)("UnUsed"), DbType.Boolean) And Empty2DataTypeMini(.Rows(iFieldLoop)("ReqUDFAvail"), DbType.Boolean) Then
                  FieldItemNode = New CPFieldItem
                  FieldItemNode.Index = iFieldCounter
                  FieldItemNode.FieldName = Empty2DataTypeMini(.Rows(iFieldLoop)("Item"), DbType.String)
                  FieldItemNode.FieldFormat = CPFieldType.Code
                  ' Section columns are read inside their own Try. A row missing them still
                  ' becomes a field, with an empty ContainerId and a logged message.
                  Try
                    FieldItemNode.GroupName = Empty2DataTypeMini(.Rows(iFieldLoop)("SectionName"), DbType.String)
                    FieldItemNode.GroupId = CStr(IIf(IsDBNull(.Rows(iFieldLoop)("SectionId")), "", .Rows(iFieldLoop)("SectionId").ToString))
                    FieldItemNode.GroupIndex = Empty2DataTypeMini(.Rows(iFieldLoop)("SectionOrder"), DbType.Int32)
                    FieldItemNode.ContainerId = Empty2DataTypeMini(.Rows(iFieldLoop)("InternalSectRef"), DbType.String)
                    FieldItemNode.ContainerCtrlId = Empty2DataTypeMini(.Rows(iFieldLoop)("TabSectionId"), DbType.String)

                  Catch ex As Exception
                    FieldItemNode.ContainerId = String.Empty
                    myEx.SetLog(CPLogLevelType.ErrorMessage, ex.Message, "Retrieve Code attributes")
                  End Try
                  CodeNode = New CPCode
                  CodeNode.FieldName = FieldItemNode.FieldName
                  CodeNode.FieldFormat = CPFieldType.Code
                  CodeNode.ItemName = Empty2DataTypeMini(.Rows(iFieldLoop)("Field"), DbType.String)
                  CodeNode.Caption = Empty2DataTypeMini(.Rows(iFieldLoop)("Caption"), DbType.String)
                  CodeNode.EntityBased = Empty2DataTypeMini(.Rows(iFieldLoop)("EntityBased"), DbType.String)
                  CodeNode.MultiSelect = Empty2DataTypeMini(.Rows(iFieldLoop)("Multiple"), DbType.Boolean)
                  CodeNode.LockedAfterEntry = Empty2DataTypeMini(.Rows(iFieldLoop)("LockedAfterEntry"), DbType.Boolean)

                  ' A field is mandatory if Mandatory or SystemMandatory is set, and for
                  ' engagements EngagementMandatory also counts. Nothing here clears the flag, so
                  ' any single source is enough.
                  If Empty2DataTypeMini(.Rows(iFieldLoop)("Mandatory"), DbType.Boolean) _
                      Or Empty2DataTypeMini(.Rows(iFieldLoop)("SystemMandatory"), DbType.Boolean) Then
                    CodeNode.Mandatory = True
                  End If
                  If _Entity = CPEntity.Engagement Then
                    If Empty2DataTypeMini(.Rows(iFieldLoop)("EngagementMandatory"), DbType.Boolean) Then
                      CodeNode.Mandatory = True
                    End If
                  End If
                  CodeNode.NotEditable = Empty2DataTypeMini(.Rows(iFieldLoop)("NotEditable"), DbType.Boolean)
                  ' This is a linear scan of the conditional list by ItemName; the UsedInCondition
                  ' column can also set the flag just after.
                  If bIsConditional Then
                    For iOptionLoop = 0 To dsTmp.Tables(0).Rows.Count - 1
                      If CodeNode.ItemName = dsTmp.Tables(0).Rows(iOptionLoop)("Field").ToString Then
                        CodeNode.Conditional = True
                        Exit For
                      End If
                    Next

                  End If
                  CodeNode.Conditional = CodeNode.Conditional Or Empty2DataTypeMini(.Rows(iFieldLoop)("UsedInCondition"), DbType.Boolean)
                  iCodeCounter += 1
                  iFieldCounter += 1
                  FieldItemNode.Item = CodeNode
                  ' Fields is keyed by FieldName, the key that assignValues, getFieldsFromXML and
                  ' the save XML all use to find a field.
                  _Fields.Add(FieldItemNode.FieldName, FieldItemNode)
                End If
              Next
            End With
            ds.Dispose()
          End If

          'Get Texts
          ds = getFieldAttributes("Text", uiFormat, uiSectionId, False)
          If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
            With ds.Tables(0)
              For iFieldLoop = 0 To .Rows.Count - 1
                If Not Empty2DataTypeMini(.Rows(iFieldLoop)("UnUsed"), DbType.Boolean) And Empty2DataTypeMini(.Rows(iFieldLoop)("ReqUDFAvail"), DbType.Boolean) Then
                  FieldItemNode = New CPFieldItem
                  FieldItemNode.Index = iFieldCounter
                  FieldItemNode.FieldName = Empty2DataTypeMini(.Rows(iFieldLoop)("Item"), DbType.String)
                  ' FieldFormat "3" becomes Numeric and "4" becomes DateTime; anything else,
                  ' including empty, is plain Text. This format later decides validation and which
                  ' section of the save XML the field goes to.
                  Select Case Empty2DataTypeMini(.Rows(iFieldLoop)("FieldFormat"), DbType.String)
                    Case "3" : FieldItemNode.FieldFormat = CPFieldType.Numeric
                    Case "4" : FieldItemNode.FieldFormat = CPFieldType.DateTime
                    Case Else : FieldItemNode.FieldFormat = CPFieldType.Text
                  End Select
                  Try
                    FieldItemNode.GroupName = Empty2DataTypeMini(.Rows(iFieldLoop)("SectionName"), DbType.String)
                    FieldItemNode.GroupId = CStr(IIf(IsDBNull(.Rows(iFieldLoop)("SectionId")), "", .Rows(iFieldLoop)("SectionId").ToString))
                    FieldItemNode.GroupIndex = Empty2DataTypeMini(.Rows(iFieldLoop)("SectionOrder"), DbType.Int32)
                    FieldItemNode.ContainerId = Empty2DataTypeMini(.Rows(iFieldLoop)("InternalSectRef"), DbType.String)
                    FieldItemNode.ContainerCtrlId = Empty2DataTypeMini(.Rows(iFieldLoop)("TabSectionId"), DbType.String)
                  Catch ex As Exception
                    FieldItemNode.ContainerId = String.Empty
                    myEx.SetLog(CPLogLevelType.ErrorMessage, ex.Message, "Retrieve Text attributes")
                  End Try
                  TextNode = New CPText
                  TextNode.FieldName = FieldItemNode.FieldName
                  TextNode.FieldFormat = FieldItemNode.FieldFormat
                  TextNode.ItemName = Empty2DataTypeMini(.Rows(iFieldLoop)("Field"), DbType.String)
                  TextNode.Caption = Empty2DataTypeMini(.Rows(iFieldLoop)("Caption"), DbType.String)
                  ' Rows, DuplicateCheck, Maximum and Minimum are kept only on text fields.
                  ' Maximum and Minimum become the length limits that validateFormat applies to
                  ' Text and currency values.
                  TextNode.Rows = Empty2DataTypeMini(.Rows(iFieldLoop)("RowsNumber"), DbType.String)
                  TextNode.DuplicateCheck = Empty2DataTypeMini(.Rows(iFieldLoop)("DuplicateCheck"), DbType.Byte)
                  TextNode.LockedAfterEntry = Empty2DataTypeMini(.Rows(iFieldLoop)("LockedAfterEntry"), DbType.Boolean)
                  If Empty2DataTypeMini(.Rows(iFieldLoop)("Mandatory"), DbType.Boolean) _
                      Or Empty2DataTypeMini(.Rows(iFieldLoop)("SystemMandatory"), DbType.Boolean) Then
                    TextNode.Mandatory = True
                  End If
                  If _Entity = CPEntity.Engagement Then
                    If Empty2DataTypeMini(.Rows(iFieldLoop)("EngagementMandatory"), DbType.Boolean) Then
                      TextNode.Mandatory = True
                    End If
                  End If
                  TextNode.Maximum = Empty2DataTypeMini(.Rows(iFieldLoop)("Maximum"), DbType.Decimal)
                  TextNode.Minimum = Empty2DataTypeMini(.Rows(iFieldLoop)("Minimum"), DbType.Decimal)
                  TextNode.NotEditable = Empty2DataTypeMini(.Rows(iFieldLoop)("NotEditable"), DbType.Boolean)
                  iTextCounter += 1
                  iFieldCounter += 1
                  FieldItemNode.Item = TextNode
                  _Fields.Add(FieldItemNode.FieldName, FieldItemNode)
                End If
              Next
            End With
            ds.Dispose()
          End If

          iRet = 0

          ds = Nothing
          dsTmp = Nothing
          CodeNode = Nothing
          TextNode = Nothing
          FieldItemNode = Nothing
        End If

      Catch ex As Exception
        myEx.CopyError(ex, False)
        iRet = -2
      Finally
        If myEx.HasError Then
          Throw myEx
        End If
      End Try

      Return iRet
    End Function

    ''' <summary>
    ''' Returns the distinct condition fields for the entity. Engagements are filtered by billing
    ''' office; others compare UPPER(Entity) with the alias, or with "TaskAssignment". _Entity is
    ''' compared to the enum through String.Compare, so both sides are compared as numeric strings.
    ''' Failures are recorded but not thrown here, and Nothing is returned.
    ''' </summary>
    Private Function getConditionalFlag() As DataSet
      SetSource(New StackFrame())
      Dim ds As New DataSet
      Dim parameterCollection As New ArrayList
      Dim oDB As New Albezo.CommonServices.DataAccess.DBAccess
      Dim sSQL As New System.Text.StringBuilder

      Try
        If String.Compare(_Entity, CPEntity.Engagement) = 0 Then
          With sSQL
            .Append(" SELECT DISTINCT Field,CodeTypeSummary FROM UDFConditionFieldFormula WITH (NOLOCK) ")
            .Append(" WHERE UPPER(Entity)='ENGAGEMENT' AND BillingOfficeId=? ")

            parameterCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@BillingOfficeId", DbType.Guid, CommonServices.Utility.String2Guid(_AdditionalId, False)))
          End With
        Else
          With sSQL
            .Append(" SELECT DISTINCT Field,CodeTypeSummary FROM UDFConditionFieldFormula WITH (NOLOCK)  ")
            .Append(" WHERE UPPER(Entity)=? ")

            parameterCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Entity", DbType.String, IIf(String.Compare(_Entity, CPEntity.TaskAssignment) = 0, "TaskAssignment", _EntityAlias)))

          End With
        End If

        ds = oDB.ExecuteDataSet(sSQL.ToString, parameterCollection, CommandType.Text, MissingSchemaAction.Add, 0)
        parameterCollection.Clear()
      Catch ex As Exception
        myEx.CopyError(ex, False)
        ds = Nothing
      Finally
        If Not oDB Is Nothing Then
          oDB.ReleaseObjects()
          oDB = Nothing
        End If
        parameterCollection = Nothing
      End Try

      Return ds
    End Function


    ''' <summary>
    ''' Picks the source of default values per entity. Resource uses GetSysDefUDFValuesforRes and
    ''' needs a global workgroup; with none, no query runs and an empty data set without tables is
    ''' returned. Engagement passes its billing office. OPPFROMPR reads the stored values of the
    ''' record in EntityId through GetUDFValues. Every other entity passes Guid.Empty as the billing
    ''' office and sends the TemplateId.
    ''' </summary>
    Private Function getDefaultValues() As DataSet
      SetSource(New StackFrame())

      Dim ds As New DataSet
      Dim parameterCollection As New ArrayList
      Dim oDB As New Albezo.CommonServices.DataAccess.DBAccess
      Dim bIsClientPortal As Boolean = False
      Dim sTemplateId As String = ""

      Try
        bIsClientPortal = IsClientPortal
        sTemplateId = TemplateId

        Select Case _Entity
          Case CPEntity.Resource
            ' The global workgroup is looked up once and cached for later calls.
            If Len(_GlobalWorkgroupId) = 0 Then
              _GlobalWorkgroupId = setGlobalWorkgroupId()
            End If
            If Len(_GlobalWorkgroupId) > 0 Then
              With parameterCollection
                .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, CommonServices.Utility.String2Guid(_ResourceId, False)))
                .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@GlobalWorkgroupId", DbType.Guid, CommonServices.Utility.String2Guid(_GlobalWorkgroupId, False)))
                .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@WorkgroupId", DbType.Guid, CommonServices.Utility.String2Guid(_AdditionalId, False)))
              End With
              ds = oDB.ExecuteDataSet("GetSysDefUDFValuesforRes", parameterCollection, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)
              parameterCollection.Clear()
            End If
          Case CPEntity.Engagement
            With parameterCollection
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Entity", DbType.String, "Engagement"))
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, CommonServices.Utility.String2Guid(_ResourceId, False)))
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@BillingOfficeId", DbType.Guid, CommonServices.Utility.String2Guid(_AdditionalId, False)))
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@FromClientPotal", DbType.Boolean, bIsClientPortal))
            End With
            ds = oDB.ExecuteDataSet("GetSysDefUDFValues", parameterCollection, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)
            parameterCollection.Clear()
          Case CPEntity.OPPFROMPR
            With parameterCollection
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Entity", DbType.String, "Opportunity"))
              ' New Guid throws on an empty or malformed EntityId, and the error is then rethrown.
              ' This branch therefore needs a parseable id, unlike the others, which go through
              ' String2Guid.
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@EntityId", DbType.Guid, New Guid(_EntityId)))
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, CommonServices.Utility.String2Guid(_ResourceId, False)))
            End With
            ds = oDB.ExecuteDataSet("GetUDFValues", parameterCollection, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)
            parameterCollection.Clear()

          Case Else
            With parameterCollection
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Entity", DbType.String, _EntityAlias))
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, CommonServices.Utility.String2Guid(_ResourceId, False)))
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@BillingOfficeId", DbType.Guid, System.Guid.Empty))
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@FromClientPotal", DbType.Boolean, bIsClientPortal))
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@TemplateId", DbType.Guid, CommonServices.Utility.String2Guid(sTemplateId, False)))
            End With
            ds = oDB.ExecuteDataSet("GetSysDefUDFValues", parameterCollection, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)
            parameterCollection.Clear()
        End Select

      Catch ex As Exception
        myEx.CopyError(ex, False)
        ds = Nothing
      Finally
        If Not oDB Is Nothing Then
          oDB.ReleaseObjects()
          oDB = Nothing
        End If
        parameterCollection = Nothing
        If myEx.HasError Then
          Throw myEx
        End If
      End Try

      Return ds
    End Function

    ''' <summary>
    ''' get udf values for specified entity.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getUDFValues() As DataSet
      ' Reads the stored values of the record in EntityId, using the same TaskAssignment
      ' substitution as the other parameter builders.
      SetSource(New StackFrame())
      Dim ds As New DataSet
      Dim parameterCollection As New ArrayList
      Dim oDB As New Albezo.CommonServices.DataAccess.DBAccess

      Try
        With parameterCollection
          .Add(New Albezo.CommonServices.DataAccess.CPDBParameter(
             "@Entity", DbType.String, IIf(String.Compare(_Entity, CPEntity.TaskAssignment) = 0, "TaskAssignment", _EntityAlias)))
          .Add(New Albezo.CommonServices.DataAccess.CPDBParameter(
               "@EntityId", DbType.Guid, CommonServices.Utility.String2Guid(_EntityId, True)))
          .Add(New Albezo.CommonServices.DataAccess.CPDBParameter(
              "@IsTemplate", DbType.Boolean, _isTemplate))


          ' @TemplateId is added only when TemplateId is not empty; under VB string comparison a
          ' Nothing TemplateId also counts as empty.
          If TemplateId <> "" Then
            .Add(New Albezo.CommonServices.DataAccess.CPDBParameter(
                "@TemplateId", DbType.Guid, CommonServices.Utility.String2Guid(TemplateId, True)))
          End If
        End With
        ds = oDB.ExecuteDataSet("GetUDFValues", parameterCollection, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)
        parameterCollection.Clear()
      Catch ex As Exception
        myEx.CopyError(ex, False)
        ds = Nothing
      Finally
        If Not oDB Is Nothing Then
          oDB.ReleaseObjects()
          oDB = Nothing
        End If
        parameterCollection = Nothing
        If myEx.HasError Then
          Throw myEx
        End If
      End Try

      Return ds
    End Function

    ''' <summary>
    ''' To assign the values to udf fields.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function assignValues() As Integer
      ' Chooses one of three value sources, then copies each row into the field whose key equals
      ' its ItemName; rows for unknown fields are ignored. Each code row adds one selected
      ' CodeItem, so several rows for a multi-select field give several selections. HasDefault
      ' records whether the values were defaults. When no data set comes back, the return value is
      ' 0, since iRet starts at 0.
      SetSource(New StackFrame())

      Dim ds As DataSet
      Dim iRet As Integer
      Dim Idx As Integer
      Dim CodeNode As CodeItem
      Dim DefaultValues As Boolean

      Try
        ' The first branch covers OPPFROMPR, and client-portal requests that are not templates and
        ' carry a TemplateId other than the two excluded values; it uses defaults only if rows
        ' arrive. The second branch covers records with no id or flagged new, and the third reads
        ' stored values.
        If Entity = CPEntity.OPPFROMPR Or (IsClientPortal And (Not IsTemplate) And (TemplateId <> "{00000000-0000-0000-0000-000000000000}") And TemplateId <> "") Then
          ds = getDefaultValues()
          If Not ds Is Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then
            DefaultValues = True
          End If
        ElseIf Len(_EntityId) = 0 OrElse sIsNew = "1" Then
          If Entity <> CPEntity.OPPFROMPR Then
            ' EntityId is blanked while defaults are read and restored afterwards, so the default
            ' lookup does not see the record id.
            Dim sKeepEntityId As String = _EntityId
            _EntityId = String.Empty
            ds = getDefaultValues()
            DefaultValues = True
            _EntityId = sKeepEntityId
          End If
        Else
          ds = getUDFValues()
          DefaultValues = False

        End If

        If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then
          With ds.Tables(0)
            For Idx = 0 To .Rows.Count - 1
              If _Fields.ContainsKey(.Rows(Idx).Item("ItemName").ToString) Then
                Dim iField As CPFieldItem = _Fields(.Rows(Idx)("ItemName").ToString)
                Select Case .Rows(Idx).Item("FieldFormat").ToString
                  Case "1"  'code type
                    CodeNode = New CodeItem
                    ' The code text is taken from column position 2 rather than by name, so the
                    ' procedures' column order matters here.
                    CodeNode.Text = .Rows(Idx).Item(2).ToString
                    CodeNode.Value = CommonServices.Utility.FormatGuid(.Rows(Idx).Item("UDFCode"), True)
                    CodeNode.Selected = True
                    With CType(iField.Item, CPCode)
                      .CodeItems.Add(CodeNode)
                      .HasDefault = DefaultValues
                      ' Selected was just set True, so IsIdChanged and IsNew alone decide
                      ' DBValued.
                      If (CodeNode.Selected And (Not IsIdChanged) And (Not IsNew = "1")) Then
                        .DBValued = True
                      End If
                    End With
                  Case "3"  'number
                    With CType(iField.Item, CPText)
                      ' CDec and CDate throw on a null UDFNumber or UDFDate. The whole load then
                      ' ends in the Catch with -2.
                      .Value = CDec(ds.Tables(0).Rows(Idx).Item("UDFNumber"))
                      .HasDefault = DefaultValues

                      If (.Value.ToString.Length <> 0 And (Not IsIdChanged) And (Not IsNew = "1")) Then
                        .DBValued = True
                      End If
                    End With
                  Case "4"  'date
                    With CType(iField.Item, CPText)
                      ' FormatDateTime uses the short date of the current thread culture.
                      .Value = FormatDateTime(CDate(ds.Tables(0).Rows(Idx).Item("UDFDate")), DateFormat.ShortDate).ToString
                      .HasDefault = DefaultValues

                      If (.Value.ToString.Length <> 0 And (Not IsIdChanged) And (Not IsNew = "1")) Then
                        .DBValued = True
                      End If
                    End With
                  Case Else  'text
                    With CType(iField.Item, CPText)

                      .Value = ds.Tables(0).Rows(Idx).Item("UDFText").ToString
                      .HasDefault = DefaultValues
                      If (.Value.ToString.Length <> 0 And (Not IsIdChanged) And (Not IsNew = "1")) Then
                        .DBValued = True
                      End If
                    End With
                End Select
              End If
            Next
          End With
          iRet = 0
          CodeNode = Nothing
        End If
        ds = Nothing

      Catch ex As Exception
        myEx.CopyError(ex, False)
        iRet = -2
      Finally
        If myEx.HasError Then
          Throw myEx
        End If
      End Try

      Return iRet
    End Function


    ''' <summary>
    ''' Print _Fields as xml. Add group and item index in this method.
    ''' </summary>
    ''' <param name="xmlDoc"></param>
    ''' <param name="withMetadata" type="boolean">indicate result xml includes udf structure and user defined values or not.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fieldsToXML(ByRef xmlDoc As System.Xml.XmlDocument, Optional ByVal withMetadata As Boolean = False) As String
      ' Appends one fields element per distinct group name under the udf node, and inside it one
      ' fielditem per field with a cpcode or cptext child. XmlAttributeCollection.Append replaces
      ' an attribute of the same name, so a group's groupid, groupindex, div and loaded values end
      ' up as those of its last field. Returns the udf node's inner XML; the document passed in is
      ' changed in place.
      SetSource(New StackFrame())

      Dim iIndex As Integer
      Dim iOptionLoop As Integer
      Dim xNodeFields As System.Xml.XmlNode
      Dim xNodeFieldItem As System.Xml.XmlNode
      Dim xNodeXXXs As System.Xml.XmlElement
      Dim xNodeYYYs As System.Xml.XmlElement
      Dim xNodeCodeItem As System.Xml.XmlElement
      Dim xAttr As System.Xml.XmlAttribute
      Dim fItem As CPFieldItem
      Dim sTmp As String

      Try
        xNodeFields = xmlDoc.SelectSingleNode("//udf")
        'if there is no group info for item, we put these items into a group which name is empty.
        If Not _Fields Is Nothing AndAlso _Fields.Count > 0 Then
          For Each kvp As KeyValuePair(Of String, CPFieldItem) In _Fields
            '1. get group info from fielditem, if not find one, use empty group name and empty groupid.
            sTmp = kvp.Value.GroupName
            ' The group name is stripped of quotes and other symbols before it goes into the XPath
            ' literal. For example, "Q&A's: Info" becomes "Q&As Info", and that stripped form is
            ' also what grouptext shows. Names that differ only in stripped characters share one
            ' group.
            prepStringForSQL(sTmp)
            If sTmp.Length > 0 Then
              xNodeFieldItem = xmlDoc.SelectSingleNode("//fields[@grouptext='" & sTmp & "']")
              If xNodeFieldItem Is Nothing Then
                xNodeFieldItem = xmlDoc.CreateElement("fields")
                xAttr = xmlDoc.CreateAttribute("grouptext")
                xAttr.Value = sTmp
                xNodeFieldItem.Attributes.Append(xAttr)
                xNodeFields.AppendChild(xNodeFieldItem)
              End If
            Else
              ' Fields without a group share one group whose grouptext attribute is present but
              ' empty, so the same XPath finds it again.
              xNodeFieldItem = xmlDoc.SelectSingleNode("//fields[@grouptext='']")
              If xNodeFieldItem Is Nothing Then
                xNodeFieldItem = xmlDoc.CreateElement("fields")
                xAttr = xmlDoc.CreateAttribute("grouptext")
                xNodeFieldItem.Attributes.Append(xAttr)
                xNodeFields.AppendChild(xNodeFieldItem)
              End If
            End If
            xAttr = xmlDoc.CreateAttribute("groupid")
            xAttr.Value = kvp.Value.GroupId
            xNodeFieldItem.Attributes.Append(xAttr)
            xAttr = xmlDoc.CreateAttribute("groupindex")
            xAttr.Value = CStr(kvp.Value.GroupIndex)
            xNodeFieldItem.Attributes.Append(xAttr)
            xAttr = xmlDoc.CreateAttribute("div")
            xAttr.Value = kvp.Value.ContainerId
            xNodeFieldItem.Attributes.Append(xAttr)
            xAttr = xmlDoc.CreateAttribute("loaded")
            xAttr.Value = "0"
            xNodeFieldItem.Attributes.Append(xAttr)

            '2. append set node field items
            fItem = kvp.Value
            xNodeYYYs = xmlDoc.CreateElement("fielditem")
            xAttr = xmlDoc.CreateAttribute("index")
            xAttr.Value = CStr(fItem.Index)
            xNodeYYYs.Attributes.Append(xAttr)
            xAttr = xmlDoc.CreateAttribute("fieldname")
            xAttr.Value = fItem.FieldName
            xNodeYYYs.Attributes.Append(xAttr)

            ' Code fields list their options as codeitem children, while text fields carry their
            ' value as an attribute. Attributes such as mandatory, noteditable and DBValued are
            ' added only with withMetadata.
            If fItem.FieldFormat = CPFieldType.Code Then
              xNodeXXXs = xmlDoc.CreateElement("cpcode")
              xAttr = xmlDoc.CreateAttribute("name")
              xAttr.Value = CType(fItem.Item, CPCode).ItemName
              xNodeXXXs.Attributes.Append(xAttr)
              xAttr = xmlDoc.CreateAttribute("fieldtype")
              xAttr.Value = CStr(CByte(CType(fItem.Item, CPCode).FieldFormat))
              xNodeXXXs.Attributes.Append(xAttr)
              ' changed starts at "0" for every field.
              xAttr = xmlDoc.CreateAttribute("changed")
              xAttr.Value = "0"
              xNodeXXXs.Attributes.Append(xAttr)
              xAttr = xmlDoc.CreateAttribute("default")
              ' default reflects the HasDefault flag set by assignValues.
              xAttr.Value = CStr(IIf(CType(fItem.Item, CPCode).HasDefault, 1, 0))
              xNodeXXXs.Attributes.Append(xAttr)
              xAttr = xmlDoc.CreateAttribute("caption")
              xAttr.Value = CType(fItem.Item, CPCode).Caption
              xNodeXXXs.Attributes.Append(xAttr)
              xAttr = xmlDoc.CreateAttribute("multiselect")
              xAttr.Value = CStr(IIf(CType(fItem.Item, CPCode).MultiSelect, 1, 0))
              xNodeXXXs.Attributes.Append(xAttr)
              xAttr = xmlDoc.CreateAttribute("entitybased")
              xAttr.Value = CStr(IIf(CType(fItem.Item, CPCode).EntityBased, 1, 0))
              xNodeXXXs.Attributes.Append(xAttr)
              xAttr = xmlDoc.CreateAttribute("conditional")
              xAttr.Value = CStr(IIf(CType(fItem.Item, CPCode).Conditional, 1, 0))
              xNodeXXXs.Attributes.Append(xAttr)

              If withMetadata Then
                xAttr = xmlDoc.CreateAttribute("mandatory")
                xAttr.Value = CStr(IIf(CType(fItem.Item, CPCode).Mandatory, 1, 0))
                xNodeXXXs.Attributes.Append(xAttr)
                xAttr = xmlDoc.CreateAttribute("noteditable")
                xAttr.Value = CStr(IIf(CType(fItem.Item, CPCode).NotEditable, 1, 0))
                xNodeXXXs.Attributes.Append(xAttr)

                xAttr = xmlDoc.CreateAttribute("lockedafterentry")
                xAttr.Value = CStr(IIf(CType(fItem.Item, CPCode).LockedAfterEntry, 1, 0))
                xNodeXXXs.Attributes.Append(xAttr)
                xAttr = xmlDoc.CreateAttribute("DBValued")
                xAttr.Value = CStr(IIf(CType(fItem.Item, CPCode).DBValued, 1, 0))
                xNodeXXXs.Attributes.Append(xAttr)
                xAttr = xmlDoc.CreateAttribute("hidden")
                xAttr.Value = CStr(IIf(CType(fItem.Item, CPCode).Hidden, 1, 0))
                xNodeXXXs.Attributes.Append(xAttr)

              End If

              If CType(fItem.Item, CPCode).CodeItems.Count > 0 Then
                For iOptionLoop = 0 To CType(fItem.Item, CPCode).CodeItems.Count - 1
                  xNodeCodeItem = xmlDoc.CreateElement("codeitem")
                  xAttr = xmlDoc.CreateAttribute("text")
                  xAttr.Value = CType(fItem.Item, CPCode).CodeItems(iOptionLoop).Text
                  xNodeCodeItem.Attributes.Append(xAttr)
                  xAttr = xmlDoc.CreateAttribute("value")
                  xAttr.Value = CType(fItem.Item, CPCode).CodeItems(iOptionLoop).Value
                  xNodeCodeItem.Attributes.Append(xAttr)
                  xAttr = xmlDoc.CreateAttribute("selected")
                  xAttr.Value = CStr(IIf(CType(fItem.Item, CPCode).CodeItems(iOptionLoop).Selected, 1, 0))
                  xNodeCodeItem.Attributes.Append(xAttr)
                  xNodeXXXs.AppendChild(xNodeCodeItem)
                Next iOptionLoop
              End If
            Else
              xNodeXXXs = xmlDoc.CreateElement("cptext")
              xAttr = xmlDoc.CreateAttribute("name")
              xAttr.Value = CType(fItem.Item, CPText).ItemName
              xNodeXXXs.Attributes.Append(xAttr)
              xAttr = xmlDoc.CreateAttribute("fieldtype")
              xAttr.Value = CStr(CByte(CType(fItem.Item, CPText).FieldFormat))
              xNodeXXXs.Attributes.Append(xAttr)

              xAttr = xmlDoc.CreateAttribute("changed")
              xAttr.Value = "0"
              xNodeXXXs.Attributes.Append(xAttr)
              xAttr = xmlDoc.CreateAttribute("default")
              xAttr.Value = CStr(IIf(CType(fItem.Item, CPText).HasDefault, 1, 0))
              xNodeXXXs.Attributes.Append(xAttr)

              xAttr = xmlDoc.CreateAttribute("caption")
              xAttr.Value = CType(fItem.Item, CPText).Caption
              xNodeXXXs.Attributes.Append(xAttr)

              xAttr = xmlDoc.CreateAttribute("value")
              ' value is written with or without metadata, so OnlyValues output still carries text
              ' values.
              xAttr.Value = CStr(CType(fItem.Item, CPText).Value)
              xNodeXXXs.Attributes.Append(xAttr)
              If withMetadata Then
                xAttr = xmlDoc.CreateAttribute("mandatory")
                xAttr.Value = CStr(IIf(CType(fItem.Item, CPText).Mandatory, 1, 0))
                xNodeXXXs.Attributes.Append(xAttr)
                xAttr = xmlDoc.CreateAttribute("maximum")
                xAttr.Value = CStr(CType(fItem.Item, CPText).Maximum)
                xNodeXXXs.Attributes.Append(xAttr)
                xAttr = xmlDoc.CreateAttribute("minimum")
                xAttr.Value = CStr(CType(fItem.Item, CPText).Minimum)
                xNodeXXXs.Attributes.Append(xAttr)
                xAttr = xmlDoc.CreateAttribute("noteditable")
                xAttr.Value = CStr(IIf(CType(fItem.Item, CPText).NotEditable, 1, 0))
                xNodeXXXs.Attributes.Append(xAttr)

                xAttr = xmlDoc.CreateAttribute("lockedafterentry")
                xAttr.Value = CStr(IIf(CType(fItem.Item, CPText).LockedAfterEntry, 1, 0))
                xNodeXXXs.Attributes.Append(xAttr)
                xAttr = xmlDoc.CreateAttribute("DBValued")
                xAttr.Value = CStr(IIf(CType(fItem.Item, CPText).DBValued, 1, 0))
                xNodeXXXs.Attributes.Append(xAttr)
                xAttr = xmlDoc.CreateAttribute("duplicatecheck")
                ' The CPDuplicateType is collapsed into 0 for NotCheck and 1 for any other kind.
                xAttr.Value = CStr(IIf(CType(fItem.Item, CPText).DuplicateCheck = CPDuplicateType.NotCheck, 0, 1))
                xNodeXXXs.Attributes.Append(xAttr)
                xAttr = xmlDoc.CreateAttribute("saveduplicate")
                xAttr.Value = "0"
                xNodeXXXs.Attributes.Append(xAttr)
                xAttr = xmlDoc.CreateAttribute("hidden")
                xAttr.Value = CStr(IIf(CType(fItem.Item, CPText).Hidden, 1, 0))
                xNodeXXXs.Attributes.Append(xAttr)
                xAttr = xmlDoc.CreateAttribute("metadataid")
                ' metadataid is FieldName with "|" inserted where ItemName starts: FieldName
                ' "ABCCODE1" with ItemName "CODE1" gives "ABC|CODE1". If ItemName does not occur
                ' in FieldName, IndexOf returns -1 and Insert throws, which ends in the Catch.
                xAttr.Value = fItem.FieldName.Insert(fItem.FieldName.IndexOf(fItem.Item.ItemName), "|")
                xNodeXXXs.Attributes.Append(xAttr)

              End If
            End If
            xNodeYYYs.AppendChild(xNodeXXXs)

            xNodeFieldItem.AppendChild(xNodeYYYs)
            iIndex += 1
          Next
        End If
        ' iIndex counts the fields written and feeds only the log line.
        fieldsToXML = xNodeFields.InnerXml
        myEx.SetLog(CPLogLevelType.Checkpoint, "Total udf fields = " & iIndex, "")

      Catch ex As Exception
        myEx.CopyError(ex, False)
        fieldsToXML = ""
      Finally
        xNodeFields = Nothing
        xNodeFieldItem = Nothing
        xAttr = Nothing
        xNodeYYYs = Nothing
        xNodeXXXs = Nothing
        xNodeCodeItem = Nothing
        If myEx.HasError Then
          Throw myEx
        End If
      End Try
    End Function

    ''' <summary>
    ''' Remove all empty nodes in xml doc.
    ''' </summary>
    ''' <param name="xmlDoc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function removeEmptyNodes(ByRef xmlDoc As System.Xml.XmlDocument) As String
      ' Prunes the document in place for value-only output. Unselected code options are emptied,
      ' fields without a value are dropped from each group, and groups left with no children are
      ' removed. Loops run backwards so that removing a child does not shift the ones not yet
      ' visited. The returned text is empty; callers use the changed document.
      SetSource(New StackFrame())

      Dim nNodeList As System.Xml.XmlNodeList
      Dim nNodeRoomy As System.Xml.XmlNode
      Dim nNode As System.Xml.XmlNode
      Dim nNodeList2 As System.Xml.XmlNodeList
      Dim iIdx As Integer
      removeEmptyNodes = System.String.Empty

      Try
        nNodeList = xmlDoc.SelectNodes("root/udf/fields")
        If Not nNodeList Is Nothing AndAlso nNodeList.Count > 0 Then
          'nNodeList is all groups, for each groups
          For Each nNodeRoomy In nNodeList

            'If the group has child node
            If nNodeRoomy.HasChildNodes Then

              'remove un-selected codeItem
              nNodeList2 = xmlDoc.SelectNodes("//codeitem[@selected!='1']")
              ' RemoveAll strips attributes and children but leaves the codeitem element itself.
              ' The query spans the whole document, so it repeats for every group that has
              ' children.
              If Not nNodeList2 Is Nothing Then
                For iIdx = nNodeList2.Count - 1 To 0 Step -1
                  nNodeList2(iIdx).RemoveAll()
                Next iIdx
              End If

              'if for whole group no value, then remove whole group
              For iIdx = nNodeRoomy.ChildNodes.Count - 1 To 0 Step -1
                ' A code field counts as empty when its first child has no children left, and a
                ' text field when its value attribute is empty.
                If nNodeRoomy.ChildNodes(iIdx).Attributes("fieldformat").Value = "1" Then
                  'codeitem
                  If Not nNodeRoomy.ChildNodes(iIdx).ChildNodes(0).HasChildNodes Then
                    nNodeRoomy.RemoveChild(nNodeRoomy.ChildNodes(iIdx))
                  End If
                Else
                  'text
                  If nNodeRoomy.ChildNodes(iIdx).ChildNodes(0).Attributes("value").Value = "" Then
                    nNodeRoomy.RemoveChild(nNodeRoomy.ChildNodes(iIdx))
                  End If
                End If
              Next iIdx

            End If

          Next nNodeRoomy

          'remove empty grupo
          nNode = xmlDoc.SelectSingleNode("root/udf")
          ' Groups emptied above are removed in a separate pass over the children of the udf node.
          If Not nNode Is Nothing Then
            If nNode.HasChildNodes Then
              For iIdx = nNode.ChildNodes.Count - 1 To 0 Step -1
                If nNode.ChildNodes(iIdx).Name = "fields" Then
                  If Not nNode.ChildNodes(iIdx).HasChildNodes Then
                    nNode.RemoveChild(nNode.ChildNodes(iIdx))
                  End If
                End If
              Next iIdx
            End If
          End If
        End If
      Catch ex As Exception
        myEx.CopyError(ex, False)
        removeEmptyNodes = ""
      Finally
        nNodeRoomy = Nothing
        nNodeList = Nothing
        nNodeList2 = Nothing
        If myEx.HasError Then
          Throw myEx
        End If
      End Try
    End Function


    ''' <summary>
    ''' Extract values to current udf object from xml
    ''' </summary>
    ''' <param name="xmlUDF"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getFieldsFromXML(ByVal xmlUDF As String) As Integer
      ' Rebuilds Fields from the database with getStructure, then overlays the values in the XML,
      ' matching fielditem elements by their fieldname attribute. Each fielditem's first child
      ' holds the value: codeitem children for code fields, a value attribute for the others. An
      ' unknown name records error -12 and the loop continues, so all unknown names are reported
      ' together. Returns -7 for empty input and 0 when no error was recorded.
      SetSource(New StackFrame())


      Dim xmlDoc As New System.Xml.XmlDocument
      Dim fNodes As System.Xml.XmlNodeList
      Dim iNode1 As Integer
      Dim iNode2 As Integer
      Dim cNode As CPCode
      Dim cNodeItem As CodeItem
      Dim tNode As CPText

      Dim iRet As Integer

      Try
        myEx.SetLog(CPLogLevelType.InputParameters, xmlUDF, "[xmlUDF]=")
        If Len(xmlUDF) = 0 Then
          iRet = -7
        Else
          xmlDoc.LoadXml(xmlUDF)
          If Len(CStr(getStructure("Edit", ""))) = 0 Then
            myEx.SetError(-77, "Get UDF structure failed.", True)
          End If
          ' fielditem elements are found anywhere in the document, so the layout toXML produces
          ' can be fed back as it is.
          fNodes = xmlDoc.SelectNodes("//fielditem")
          If Not fNodes Is Nothing AndAlso fNodes.Count > 0 Then
            For iNode1 = 0 To fNodes.Count - 1
              ' A fielditem without children carries no value and is skipped.
              If fNodes(iNode1).HasChildNodes Then
                Dim sTmpFieldName As String = fNodes(iNode1).Attributes("fieldname").Value
                If Not _Fields.ContainsKey(sTmpFieldName) Then
                  myEx.SetError(-12, "FieldItem [" & sTmpFieldName & "] is not exist.", False)
                ElseIf _Fields(sTmpFieldName).FieldFormat = CPFieldType.Code Then
                  cNode = CType(_Fields(sTmpFieldName).Item, CPCode)

                  ' Every codeitem in the XML is added, selected or not. Selected stays at
                  ' CodeItem's default unless the attribute is non-empty, and CBool turns "1" into
                  ' True and "0" into False.
                  If fNodes(iNode1).FirstChild.HasChildNodes Then
                    With fNodes(iNode1).FirstChild.ChildNodes
                      For iNode2 = 0 To fNodes(iNode1).FirstChild.ChildNodes.Count - 1
                        cNodeItem = New CodeItem
                        cNodeItem.Text = fNodes(iNode1).FirstChild.ChildNodes(iNode2).Attributes("text").Value
                        cNodeItem.Value = fNodes(iNode1).FirstChild.ChildNodes(iNode2).Attributes("value").Value
                        If Not fNodes(iNode1).FirstChild.ChildNodes(iNode2).Attributes("selected") Is Nothing Then
                          If Len(fNodes(iNode1).FirstChild.ChildNodes(iNode2).Attributes("selected").Value.ToString) > 0 Then
                            cNodeItem.Selected = CBool(fNodes(iNode1).FirstChild.ChildNodes(iNode2).Attributes("selected").Value)
                          End If
                        End If
                        cNode.CodeItems.Add(cNodeItem)
                      Next
                    End With
                  End If
                Else
                  tNode = CType(_Fields(sTmpFieldName).Item, CPText)
                  Select Case tNode.FieldFormat
                    Case CPFieldType.Numeric
                      ' Numbers and dates are parsed with the client culture, so under de-DE the
                      ' text "1,5" becomes 1.5. An empty value goes to Empty2Nothing without
                      ' parsing.
                      If fNodes(iNode1).FirstChild.Attributes("value").Value.Length <> 0 Then
                        tNode.Value = Empty2Nothing(System.Convert.ToDecimal(fNodes(iNode1).FirstChild.Attributes("value").Value, Me.ciClientCulture), DbType.Decimal, CPReturnType.ReturnNothing)
                      Else
                        tNode.Value = Empty2Nothing(fNodes(iNode1).FirstChild.Attributes("value").Value, DbType.Decimal, CPReturnType.ReturnNothing)

                      End If
                    Case CPFieldType.DateTime
                      If fNodes(iNode1).FirstChild.Attributes("value").Value.Length <> 0 Then
                        tNode.Value = Empty2Nothing(System.Convert.ToDateTime(fNodes(iNode1).FirstChild.Attributes("value").Value, Me.ciClientCulture), DbType.DateTime, CPReturnType.ReturnNothing)
                      Else
                        tNode.Value = Empty2Nothing(fNodes(iNode1).FirstChild.Attributes("value").Value, DbType.DateTime, CPReturnType.ReturnNothing)
                      End If
                    Case Else
                      ' Text values are kept as raw strings.
                      tNode.Value = fNodes(iNode1).FirstChild.Attributes("value").Value
                  End Select
                End If
              End If
            Next
          End If
          If Not myEx.HasError Then iRet = 0
        End If
      Catch ex As Exception
        myEx.CopyError(ex, False)
        iRet = -2
      Finally
        xmlDoc = Nothing
        fNodes = Nothing
        cNode = Nothing
        cNodeItem = Nothing
        tNode = Nothing
        If myEx.HasError Then
          Throw myEx
        End If
      End Try
      Return iRet
    End Function

#Region "Save by xml"

    ''' <summary>
    ''' Print udf object in save xml format
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fieldsToSaveXML() As String
      ' Writes the save format: one element carrying the record id and AdditionalId, with every
      ' field listed under codes, texts, numbers or dates according to its format. Empty fields
      ' are written too. A code field with nothing selected gets one code element whose codeid is
      ' Guid.Empty. An empty text, number or date gets delete="1" and no value. Fields of other
      ' formats, such as currency, are left out.
      SetSource(New StackFrame())

      Dim xDoc As New System.Xml.XmlDocument
      Dim fItem As CPFieldItem
      Dim cItem As CodeItem
      Dim xNode1 As System.Xml.XmlNode
      Dim xNode2 As System.Xml.XmlNode
      Dim xAttr As System.Xml.XmlAttribute
      Dim bTmp As Boolean

      Try
        xDoc.LoadXml("<root><element elementid='' additionalid=''><codes/><texts/><numbers/><dates/></element></root>")
        xNode1 = xDoc.SelectSingleNode("//element")
        ' Save checks EntityId with IsValidId before building this XML; reading
        ' InternalXmlSaveString does not.
        xNode1.Attributes("elementid").Value = _EntityId
        ' An empty AdditionalId is written as a fixed GUID literal instead of an empty attribute.
        xNode1.Attributes("additionalid").Value = CStr(IIf(_AdditionalId = String.Empty, "00000000-0000-0000-0000-000000000000", _AdditionalId))

        If Not _Fields Is Nothing AndAlso _Fields.Count > 0 Then
          For Each kvp As KeyValuePair(Of String, CPFieldItem) In _Fields
            fItem = kvp.Value
            Select Case fItem.FieldFormat

              Case CPFieldType.Code
                bTmp = False
                xNode1 = xDoc.SelectSingleNode("//codes")
                If Not fItem.Item Is Nothing Then
                  For Each cItem In CType(fItem.Item, CPCode).CodeItems
                    ' Each selected option becomes its own code element, so a multi-select field
                    ' with two selections yields two elements with the same itemname.
                    If cItem.Selected Then
                      xNode2 = xDoc.CreateElement("code")
                      xAttr = xDoc.CreateAttribute("itemname")
                      xAttr.Value = fItem.FieldName
                      xNode2.Attributes.Append(xAttr)
                      xAttr = xDoc.CreateAttribute("codeid")
                      xAttr.Value = CommonServices.Utility.FormatGuid(cItem.Value, True)
                      xNode2.Attributes.Append(xAttr)
                      xNode1.AppendChild(xNode2)
                      bTmp = True
                    End If
                  Next
                End If
                If Not bTmp Then
                  xNode2 = xDoc.CreateElement("code")
                  xAttr = xDoc.CreateAttribute("itemname")
                  xAttr.Value = fItem.FieldName
                  xNode2.Attributes.Append(xAttr)
                  xAttr = xDoc.CreateAttribute("codeid")
                  xAttr.Value = System.Guid.Empty.ToString
                  xNode2.Attributes.Append(xAttr)
                  xNode1.AppendChild(xNode2)
                End If
              Case CPFieldType.Text
                xNode1 = xDoc.SelectSingleNode("//texts")
                If Not fItem.Item Is Nothing Then
                  With CType(fItem.Item, CPText)
                    xNode2 = xDoc.CreateElement("text")
                    xAttr = xDoc.CreateAttribute("itemname")
                    xAttr.Value = fItem.FieldName
                    xNode2.Attributes.Append(xAttr)
                    ' Empty2Nothing decides emptiness using the type of the section. A value it
                    ' treats as empty is sent only as a delete marker.
                    If Empty2Nothing(.Value, DbType.String, CPReturnType.ReturnNothing) Is Nothing Then
                      xAttr = xDoc.CreateAttribute("delete")
                      xAttr.Value = "1"
                      xNode2.Attributes.Append(xAttr)
                    Else
                      xAttr = xDoc.CreateAttribute("value")
                      xAttr.Value = CStr(CType(fItem.Item, CPText).Value)
                      xNode2.Attributes.Append(xAttr)
                      xAttr = xDoc.CreateAttribute("delete")
                      xAttr.Value = "0"
                      xNode2.Attributes.Append(xAttr)
                    End If
                    xNode1.AppendChild(xNode2)
                  End With
                Else
                  xNode2 = xDoc.CreateElement("text")
                  xAttr = xDoc.CreateAttribute("itemname")
                  xAttr.Value = fItem.FieldName
                  xNode2.Attributes.Append(xAttr)
                  xAttr = xDoc.CreateAttribute("delete")
                  xAttr.Value = "1"
                  xNode2.Attributes.Append(xAttr)
                  xNode1.AppendChild(xNode2)
                End If

              Case CPFieldType.Numeric
                xNode1 = xDoc.SelectSingleNode("//numbers")
                If Not fItem.Item Is Nothing Then
                  With CType(fItem.Item, CPText)
                    xNode2 = xDoc.CreateElement("number")
                    xAttr = xDoc.CreateAttribute("itemname")
                    xAttr.Value = fItem.FieldName
                    xNode2.Attributes.Append(xAttr)
                    If Empty2Nothing(.Value, DbType.Decimal, CPReturnType.ReturnNothing) Is Nothing Then
                      xAttr = xDoc.CreateAttribute("delete")
                      xAttr.Value = "1"
                      xNode2.Attributes.Append(xAttr)
                    Else
                      xAttr = xDoc.CreateAttribute("value")
                      ' Numbers are rewritten from the client culture into en-US: a value held as
                      ' "1234,5" under de-DE is sent as "1234.5". If conversion fails,
                      ' ConvertFormatNumber returns an empty string, which is written as the value
                      ' with delete="0".
                      xAttr.Value = ConvertFormatNumber(CType(fItem.Item, CPText).Value, ciClientCulture, ciDbCulture)
                      xNode2.Attributes.Append(xAttr)
                      xAttr = xDoc.CreateAttribute("delete")
                      xAttr.Value = "0"
                      xNode2.Attributes.Append(xAttr)
                    End If
                    xNode1.AppendChild(xNode2)
                  End With
                Else
                  xNode2 = xDoc.CreateElement("number")
                  xAttr = xDoc.CreateAttribute("itemname")
                  xAttr.Value = fItem.FieldName
                  xNode2.Attributes.Append(xAttr)
                  xAttr = xDoc.CreateAttribute("delete")
                  xAttr.Value = "1"
                  xNode2.Attributes.Append(xAttr)
                  xNode1.AppendChild(xNode2)
                End If

              Case CPFieldType.DateTime
                xNode1 = xDoc.SelectSingleNode("//dates")
                If Not fItem.Item Is Nothing Then
                  With CType(fItem.Item, CPText)
                    xNode2 = xDoc.CreateElement("date")
                    xAttr = xDoc.CreateAttribute("itemname")
                    xAttr.Value = fItem.FieldName
                    xNode2.Attributes.Append(xAttr)
                    If Empty2Nothing(.Value, DbType.DateTime, CPReturnType.ReturnNothing) Is Nothing Then
                      xAttr = xDoc.CreateAttribute("delete")
                      xAttr.Value = "1"
                      xNode2.Attributes.Append(xAttr)
                    Else
                      xAttr = xDoc.CreateAttribute("value")
                      ' Dates are rewritten from the client culture into en-US, and a value at
                      ' exactly midnight keeps only its date part.
                      xAttr.Value = ConvertFormatDate(CType(fItem.Item, CPText).Value, ciClientCulture, ciDbCulture)
                      xNode2.Attributes.Append(xAttr)
                      xAttr = xDoc.CreateAttribute("delete")
                      xAttr.Value = "0"
                      xNode2.Attributes.Append(xAttr)
                    End If
                    xNode1.AppendChild(xNode2)
                  End With
                Else
                  xNode2 = xDoc.CreateElement("date")
                  xAttr = xDoc.CreateAttribute("itemname")
                  xAttr.Value = fItem.FieldName
                  xNode2.Attributes.Append(xAttr)
                  xAttr = xDoc.CreateAttribute("delete")
                  xAttr.Value = "1"
                  xNode2.Attributes.Append(xAttr)
                  xNode1.AppendChild(xNode2)
                End If
              Case Else

            End Select
          Next
          cItem = Nothing
        End If
      Catch ex As Exception
        myEx.CopyError(ex, False)
      Finally
        xNode1 = Nothing
        xNode2 = Nothing
        xAttr = Nothing
        If myEx.HasError Then
          Throw myEx
        End If
      End Try
      Return xDoc.OuterXml
    End Function
#End Region
    ''' <summary>
    ''' Print udf object to xml
    ''' </summary>
    ''' <param name="retOption">specify what parts of udf structure this method should print. udf.ShowOnlyValues or udf.WithStructure</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function toXML(Optional ByVal retOption As CPUDFReturnType = CPUDFReturnType.WithStructure) As String
      ' Fills UDFTEMPLATE with the identifiers and appends the fields. The entity id is left out
      ' for the two structure-only options. Request's AdditionalId is written as plain text
      ' because it is a request type, not a GUID. Every option except OnlyValues includes
      ' metadata; OnlyValues instead prunes empty fields and groups with removeEmptyNodes. Returns
      ' the whole document, and failures are rethrown.
      SetSource(New StackFrame())
      Dim xDoc As New System.Xml.XmlDocument
      Dim xNode As System.Xml.XmlNode

      Try
        xDoc.LoadXml(UDFTEMPLATE)
        'Entity 
        If _Entity > 0 Then
          xNode = xDoc.SelectSingleNode("//entity")
          If Not xNode Is Nothing Then
            ' TaskAssignment's alias is "Task", so the full name is written explicitly;
            ' SetPropertiesByXML reads it back through EntityName2Byte.
            If _Entity = CPEntity.TaskAssignment Then
              xNode.InnerText = "TaskAssignment"
            Else
              xNode.InnerText = _EntityAlias
            End If
          End If
        End If

        'Entityid 
        If Len(_EntityId) > 0 And retOption <> CPUDFReturnType.OnlyStructure And retOption <> CPUDFReturnType.OnlyStructureAndOptions Then
          xNode = xDoc.SelectSingleNode("//entityid")
          If Not xNode Is Nothing Then
            xNode.InnerText = CommonServices.Utility.FormatGuid(_EntityId, True)
          End If
        End If

        'Additionalid
        xNode = xDoc.SelectSingleNode("//additionalid")
        If Not xNode Is Nothing Then
          If Len(_AdditionalActual) > 0 Then
            xNode.Attributes("actual").Value = _AdditionalActual
          End If
          If Len(_AdditionalId) > 0 Then
            If _Entity = CPEntity.Request Then
              xNode.InnerText = _AdditionalId
            Else
              xNode.InnerText = CommonServices.Utility.FormatGuid(_AdditionalId, True)
            End If
          End If
        End If

        'Resourceid
        If Len(_ResourceId) > 0 Then
          xNode = xDoc.SelectSingleNode("//resourceid")
          If Not xNode Is Nothing Then
            xNode.InnerText = CommonServices.Utility.FormatGuid(_ResourceId, True)
          End If
        End If
        Dim sFields As String

        If retOption = CPUDFReturnType.OnlyValues Then
          sFields = fieldsToXML(xDoc, False)
        Else
          sFields = fieldsToXML(xDoc, True)
        End If
        ' sFields only gates the pruning. The output is taken from xDoc, which fieldsToXML and
        ' removeEmptyNodes change in place.
        If Len(sFields) > 0 AndAlso retOption = CPUDFReturnType.OnlyValues Then
          sFields = removeEmptyNodes(xDoc)
        End If

        toXML = xDoc.OuterXml
      Catch ex As Exception
        myEx.CopyError(ex, False)
        toXML = ""
      Finally
        xDoc = Nothing
        xNode = Nothing
        If myEx.HasError Then
          Throw myEx
        End If
      End Try
    End Function

    ''' <summary>
    ''' Formalize udf values in xml then save it.
    ''' </summary>
    ''' <param name="sXML"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function saveByXML(ByVal sXML As String) As Integer
      ' First asks F_UDFEntityToAbbr for the entity abbreviation, then runs UDF_SaveAll or
      ' UDF_SaveAllForTemplate in a transaction on a fresh DBAccess. The transaction is committed
      ' before updateCalculatedFields runs on the same object, so a calculation failure leaves the
      ' saved values in place; UDFCalcException is rethrown without a rollback. Other failures
      ' roll back, record -2 and are rethrown. The value returned comes from
      ' updateCalculatedFields.
      SetSource(New StackFrame())

      Dim iRet As Integer = -1
      Dim oDBAccess As New Albezo.CommonServices.DataAccess.DBAccess
      Try
        myEx.SetLog(CPLogLevelType.InputParameters, sXML, "")
        ' Exit Function still runs Finally, which throws the -7 error just recorded.
        If Len(sXML) = 0 Then
          myEx.SetError(-7, "sXML", False)
          Exit Function
        Else
          Dim sSQL As String
          Dim parameterCollection As New ArrayList
          Dim dr As IDataReader
          Dim sEntityAbbr As String

          sSQL = "SELECT dbo.F_UDFEntityToAbbr(?)"
          parameterCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter(
            "@Entity", DbType.String, IIf(String.Compare(_Entity, CPEntity.TaskAssignment) = 0, "TaskAssignment", _EntityAlias)))
          dr = oDBAccess.ExecuteReader(sSQL, parameterCollection, CommandType.Text, CommandBehavior.CloseConnection, 0)
          parameterCollection.Clear()
          ' A null reader or a missing row stops the save with error -1 before any write.
          If dr Is Nothing OrElse Not dr.Read Then
            myEx.SetError(-1, "Get Entity abbreviation failed.", False)
          Else
            sEntityAbbr = dr.GetString(0)
            dr.Close()

            ' A new DBAccess carries the transactional work; the reader was opened with
            ' CommandBehavior.CloseConnection and closed above.
            oDBAccess = CreateDBAccess()

            If _isTemplate Then
              sSQL = "UDF_SaveAllForTemplate"
            Else
              sSQL = "UDF_SaveAll"
            End If

            parameterCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter(
              "@EntityAbb", DbType.String, sEntityAbbr))
            parameterCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter(
            "@UpdatedBy", DbType.Guid, CommonServices.Utility.String2Guid(_ResourceId, False)))
            parameterCollection.Add(New Albezo.CommonServices.DataAccess.CPDBParameter(
            "@STRXML", DbType.String, sXML))

            ' The save procedure's return is only logged; updateCalculatedFields overwrites iRet.
            iRet = oDBAccess.ExecuteWithTran(sSQL, parameterCollection, CommandType.StoredProcedure, 0)
            parameterCollection.Clear()

            myEx.SetLog(CPLogLevelType.Checkpoint, "SaveUDF return:" & iRet, "")


            oDBAccess.CommitTran()
            iRet = updateCalculatedFields(oDBAccess)
            myEx.SetLog(CPLogLevelType.Checkpoint, "Update calculatedfield return:" & iRet, "")
          End If
          parameterCollection = Nothing
        End If
        myEx.SetLog(CPLogLevelType.Returns, "Without error: iRet=" & iRet, "")

      Catch ex As UDFCalcException
        Throw ex
      Catch ex As Exception
        myEx.CopyError(ex, False)
        Try
          ' A rollback that itself fails is recorded as a further error.
          oDBAccess.RollbackTran()
        Catch ex3 As Exception
          myEx.CopyError(ex3, False)
        End Try
        iRet = -2
      Finally
        If Not oDBAccess Is Nothing Then
          oDBAccess.ReleaseObjects()
          oDBAccess = Nothing
        End If
        If myEx.HasError Then
          Throw myEx
        End If
      End Try

      Return iRet

    End Function

#End Region

    ''' <summary>
    ''' Checks each filled field against its format. A single-select code field with more than one
    ''' selected option records -14. Numeric values must pass IsNumeric and the ValidateNumeric
    ''' bound, and dates must pass IsDate. Text and currency values are checked against the Maximum
    ''' and Minimum lengths. Errors accumulate and are thrown from Finally.
    ''' </summary>
    Private Sub validateFormat()
      SetSource(New StackFrame())

      Dim fItem As CPFieldItem
      Dim cItem As CodeItem
      Dim cNode As CPCode
      Dim iLoop As Integer
      Dim tNode As CPText

      Try
        For Each kvp As KeyValuePair(Of String, CPFieldItem) In _Fields
          fItem = kvp.Value
          If Not fItem.Item Is Nothing Then


            Select Case fItem.FieldFormat
              Case CPFieldType.Code
                cNode = CType(fItem.Item, CPCode)
                ' The error is recorded once per extra selection: three selected options on a
                ' single-select field record it at the second and again at the third.
                If Not cNode.MultiSelect And cNode.CodeItems.Count > 0 Then
                  iLoop = 0
                  For Each cItem In cNode.CodeItems
                    If cItem.Selected Then
                      iLoop += 1
                      If iLoop > 1 Then
                        myEx.SetError(-14, fItem.FieldName & " is not multi-selected field.", False)
                      End If
                    End If
                  Next
                End If
              Case Else

                tNode = CType(fItem.Item, CPText)
                If Not tNode.Value Is Nothing AndAlso Len(tNode.Value.ToString) > 0 Then
                  Select Case fItem.FieldFormat
                    Case CPFieldType.Numeric
                      If Not IsNumeric(tNode.Value) Then
                        myEx.SetError(-14, fItem.FieldName & " is not Numeric.", False)
                      End If
                      If Not CommonServices.Utility.ValidateNumeric(CommonServices.Utility.CPUsEnDecimalStringToDecimal(CStr(tNode.Value)), 1000000000000000000000000D) Then
                        myEx.SetError(-14, fItem.FieldName & " exceeds the maximum length.", False)
                      End If
                    Case CPFieldType.DateTime
                      If Not IsDate(tNode.Value) Then
                        myEx.SetError(-14, fItem.FieldName & " is not Date.", True)
                      End If
                    Case CPFieldType.ffCurrency, CPFieldType.Text
                      ' Limits apply only when at least one is positive. Maximum is enforced only
                      ' when positive, Minimum whenever this block runs. Example: Maximum 10 with
                      ' Minimum 0 rejects "hello world" (11 characters) as too long; Maximum 0
                      ' with Minimum 3 rejects "ab" as too short.
                      If (tNode.Maximum > 0) Or (tNode.Minimum > 0) Then

                        If tNode.Maximum > 0 AndAlso tNode.Value.ToString.Length > tNode.Maximum Then
                          myEx.SetError(-14, fItem.FieldName & " exceeds the maximum length.", False)
                        End If
                        If tNode.Value.ToString.Length < tNode.Minimum Then
                          myEx.SetError(-14, fItem.FieldName & " must exceed the minimum length.", False)
                        End If
                      End If
                  End Select
                End If
            End Select
          End If
        Next
      Catch ex As Exception
        myEx.CopyError(ex, False)
      Finally
        If myEx.HasError Then
          Throw myEx
        End If
      End Try
    End Sub

    ''' <summary>
    ''' save calculated field
    ''' </summary>
    ''' <param name="oDBAccess"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function updateCalculatedFields(ByRef oDBAccess As Albezo.CommonServices.DataAccess.DBAccess) As Integer
      ' Runs ValidateFormulas and then UpdateUDFCalculationField on the caller's DBAccess, after
      ' the save has committed. Engagements add their billing office to both calls. Any failure is
      ' written to the event log and wrapped in UDFCalcException, which saveByXML and Save pass
      ' through unchanged. Returns 0 on success.
      SetSource(New StackFrame())

      Try
        Dim sParameters As New ArrayList

        'VALIDATE UDF FORMULAS BEFORE CALCULATING
        With sParameters
          .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sEntity", DbType.String, IIf(String.Compare(_Entity, CPEntity.TaskAssignment) = 0, "TaskAssignment", _EntityAlias)))
          If _Entity = CPEntity.Engagement Then
            .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sBillingOfficeId", DbType.Guid, CommonServices.Utility.String2Guid(_AdditionalId, False)))
          End If
        End With

        'If the udf fails validation, another error will occur when trying to calculate the fields
        Dim iRetVal As Integer = oDBAccess.ExecuteNonQuery("ValidateFormulas", sParameters, CommandType.StoredProcedure, 0)
        sParameters.Clear()

        'CALC FORMULAS AND SAVE VALUES TO CALC FIELD
        With sParameters
          .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sEntity", DbType.String, IIf(String.Compare(_Entity, CPEntity.TaskAssignment) = 0, "TaskAssignment", _EntityAlias)))
          .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sEntityId", DbType.Guid, CommonServices.Utility.String2Guid(_EntityId, False)))
          If _Entity = CPEntity.Engagement Then
            .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sBillingOfficeId", DbType.Guid, CommonServices.Utility.String2Guid(_AdditionalId, False)))
          End If
        End With

        iRetVal = oDBAccess.ExecuteNonQuery("dbo.UpdateUDFCalculationField", sParameters, CommandType.StoredProcedure, 0)
        sParameters.Clear()

        Return 0

      Catch ex As Exception
        ' The original exception travels inside UDFCalcException, and no rollback is tried here or
        ' by saveByXML for this type.
        RaiseErrorToEventLog(CPEventSource.Application, EventLogEntryType.Error, ex)
        Throw New UDFCalcException(ex)
      End Try

    End Function

    ''' <summary>
    ''' Get entity name or table name with entity parameter.
    ''' </summary>
    ''' <param name="iEntity"></param>
    ''' <param name="iStrType">Can be EntityName or TableName</param>
    ''' <returns>Table name</returns>
    ''' <remarks></remarks>
    Private Function EntityName(ByVal iEntity As CPEntity, Optional ByVal iStrType As EntityStringType = EntityStringType.EntityName) As String

      ' Only KnowledgeManagement, Resource, ResourceRequest, SupportDesk and Task differ between
      ' the two name types; for them TableName gives KMAttachment, Resources, ProjectedResources,
      ' HelpDesk and Tasks. An unlisted entity, including UnKnown, gives an empty string.
      Select Case iEntity
        Case CPEntity.Budget
          Return "Budget"
        Case CPEntity.Contact
          Return "Contact"
        Case CPEntity.Customer
          Return "Customer"
        Case CPEntity.Engagement
          Return "Engagement"
        Case CPEntity.EngRevRec
          Return "EngRevRec"
        Case CPEntity.Expense
          Return "Expense"
        Case CPEntity.Invoice
          Return "Invoice"
        Case CPEntity.KnowledgeManagement
          If iStrType = EntityStringType.TableName Then
            Return "KMAttachment"
          Else
            Return "KnowledgeManagement"
          End If
        Case CPEntity.Opportunity
          Return "Opportunity"
        Case CPEntity.Portfolio
          Return "Portfolio"
        Case CPEntity.Product
          Return "Product"
        Case CPEntity.Project
          Return "Project"
        Case CPEntity.Request
          Return "Request"
        Case CPEntity.RequestDemand
          Return "RequestDemand"
        Case CPEntity.RequestTime
          Return "RequestTime"
        Case CPEntity.Resource
          If iStrType = EntityStringType.TableName Then
            Return "Resources"
          Else
            Return "Resource"
          End If
        Case CPEntity.ResourceAddress
          Return "ResourceAddress"
        Case CPEntity.ResourceRequest
          If iStrType = EntityStringType.TableName Then
            Return "ProjectedResources"
          Else
            Return "ResourceRequest"
          End If
        Case CPEntity.ResourceRate
          Return "ResourceRate"
        Case CPEntity.ResourcePayroll
          Return "ResourcePayroll"
        Case CPEntity.SupportDesk
          If iStrType = EntityStringType.TableName Then
            Return "HelpDesk"
          Else
            Return "SupportDesk"
          End If
        Case CPEntity.Task
          If iStrType = EntityStringType.TableName Then
            Return "Tasks"
          Else
            Return "Task"
          End If
        Case CPEntity.TaskAssignment
          Return "TaskAssignment"
        Case CPEntity.Time
          Return "Time"
        Case CPEntity.Requisition
          Return "Requisition"
        Case CPEntity.FundingSource
          Return "FundingSource"
        Case CPEntity.OPPFROMPR
          Return "OPPFROMPR"
        Case Else
          Return ""
      End Select

    End Function


    ''' <summary>
    ''' Uses the base class's default setup; both constructors end in Initial.
    ''' </summary>
    Public Sub New()
      Initial()
    End Sub

    ''' <summary>
    ''' Hands the server settings to the base class before Initial resets the state;
    ''' getFieldAttributes later reads ServerSettings.CompanyProfile.
    ''' </summary>
    Public Sub New(ByVal oServerSettings As Albezo.CommonServices.DataTypes.CPServerSettings)
      MyBase.New(oServerSettings)
      Initial()
    End Sub

#Region "Public Method"


    ''' <summary>
    ''' get udf configuration according to entity id
    ''' </summary>
    ''' <param name="uiFormat"></param>
    ''' <param name="uiSectionId">this param may force the ret to include one specific section. Empty for all fields.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetUDFConfig(Optional ByVal uiFormat As String = "Edit", Optional ByVal uiSectionId As String = "") As Integer
      ' Public entry to getStructure: the layout is loaded into Fields without any values.
      SetSource(New StackFrame())

      Try
        Return getStructure(uiFormat, uiSectionId)
      Catch ex As Exception
        myEx.CopyError(ex, False)
      Finally
        If myEx.HasError Then
          Throw myEx
        End If
      End Try
    End Function

    ''' <summary>
    ''' Get udf structure in xml according to entityId
    ''' </summary>
    ''' <param name="uiFormat">edit or detail</param>
    ''' <param name="uiSectionId"></param>
    ''' <returns>Configuration string</returns>
    ''' <remarks></remarks>
    Public Function GetUDFConfigString(Optional ByVal uiFormat As String = "Edit", Optional ByVal uiSectionId As String = "") As String
      ' Renders the layout with its metadata. An empty result means getStructure returned non-zero
      ' without throwing, as it does when no entity is set.
      SetSource(New StackFrame())

      Dim sRet As String = String.Empty
      Try
        If GetUDFConfig(uiFormat, uiSectionId) = 0 Then
          sRet = toXML(CPUDFReturnType.WithStructure)
        End If
      Catch ex As Exception
        myEx.CopyError(ex, False)
      Finally
        If myEx.HasError Then
          Throw myEx
        End If
      End Try

      Return sRet
    End Function



    ''' <summary>
    ''' Get UDF container list according to EntityName
    ''' </summary>
    ''' <param name="EntityName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetUDFContainerList(ByVal EntityName As String) As String()()
      ' An empty EntityName skips the lookup and returns the current _Sections unchanged.
      SetSource(New StackFrame())

      Dim res As String()() = New String(1)() {}
      Dim ctls() As String = New String() {""}

      Try
        If EntityName.Length > 0 Then
          ' The cached sections are reused only when the name matches the current alias and they
          ' are loaded (not the single empty slot Initial leaves). Otherwise they are reloaded from
          ' the database and replace the cache.
          If EntityName = _EntityAlias AndAlso _Sections.Length > 0 AndAlso _Sections(0) IsNot Nothing Then
            Return _Sections
          Else
            ReDim _Sections(0)
            _Sections = getTabSections(EntityName)
            Return _Sections
          End If
        End If
      Catch ex As Exception
        myEx.CopyError(ex, False)
      Finally
        If myEx.HasError Then
          Throw myEx
        End If
      End Try
      Return _Sections
    End Function


#End Region

    ''' <summary>
    ''' Parse and init udf from given xml param.
    ''' </summary>
    ''' <param name="xmlUDF"></param>
    ''' <returns>
    ''' public Return Codes:
    ''' Errors.Successful 0
    ''' Errors.zECUDFXMLMissing -7
    ''' </returns>
    ''' <remarks></remarks>
    Friend Function SetPropertiesByXML(ByVal xmlUDF As String, Optional ByVal bIgnoreEmpty As Boolean = False) As Integer
      ' Reads entity, entityid, additionalid and resourceid from the XML, then runs validateMe.
      ' Without bIgnoreEmpty, all four are cleared first, so a node missing from the XML leaves
      ' that member empty; with it, missing nodes keep the current values. Returns 0, or -7 for
      ' empty input, and -1 after other failures, though recorded errors are thrown.
      SetSource(New StackFrame())

      myEx.SetLog(CPLogLevelType.InputParameters, xmlUDF, "xmlUDF")
      myEx.SetLog(CPLogLevelType.InputParameters, CStr(bIgnoreEmpty), "bIgnoreEmpty")
      Dim iRet As Integer = 0
      Try
        Dim xDoc As New System.Xml.XmlDocument
        If Len(xmlUDF) > 0 Then
          xDoc.LoadXml(xmlUDF)
          If Not bIgnoreEmpty Then
            'Reset properties
            _Entity = 0
            _EntityId = String.Empty
            _AdditionalId = String.Empty
            _ResourceId = String.Empty
          End If


          Dim xNode As System.Xml.XmlNode = xDoc.SelectSingleNode("//entity")
          If Not xNode Is Nothing AndAlso xNode.InnerText.Length > 0 Then
            ' When EntityName2Byte yields UnKnown, setAlias is skipped and validateMe below
            ' reports [Entity].
            _Entity = CommonServices.Utility.EntityName2Byte(xNode.InnerText)
            'Entity
            If _Entity <> CPEntity.UnKnown Then
              setAlias()
            End If
          End If

          xNode = xDoc.SelectSingleNode("//entityid")
          If Not xNode Is Nothing AndAlso xNode.InnerText.Length > 0 Then
            'Entityid
            _EntityId = CommonServices.Utility.FormatGuid(xNode.InnerText, False)
          End If

          xNode = xDoc.SelectSingleNode("//additionalid")
          If Not xNode Is Nothing AndAlso xNode.InnerText.Length > 0 Then
            'Additionalid
            If _Entity = CPEntity.Request Then
              _AdditionalId = xNode.InnerText
            Else
              _AdditionalId = CommonServices.Utility.FormatGuid(xNode.InnerText, False)
            End If
          End If

          xNode = xDoc.SelectSingleNode("//resourceid")
          If Not xNode Is Nothing AndAlso xNode.InnerText.Length > 0 Then
            'Resourceid
            _ResourceId = CommonServices.Utility.FormatGuid(xNode.InnerText, False)
          End If


          ' Runs after every member is read, so a bad value from the XML is reported here. With
          ' bIgnoreEmpty, values set earlier on the object are checked as well.
          validateMe()
          iRet = 0
        Else
          iRet = -7
          myEx.SetError(-7, "[xmlUDF] is empty.", True)
        End If
      Catch ex As Exception
        myEx.CopyError(ex, False)
        iRet = -1
      Finally
        If myEx.HasError Then
          Throw myEx
        End If
      End Try
      Return iRet

    End Function

    ''' <summary>
    ''' Init <see cref="fields" /> from given entity.
    ''' </summary>
    ''' <param name="uiSectionId">the section id work as a filter for fields, only fields in container will be fetch. If empty, fetch all.</param>
    ''' <remarks></remarks>
    Public Function GetUDFValue(Optional ByVal uiSectionId As String = "") As String
      ' Full read path: validate the identifiers, load the layout, fill values with assignValues
      ' and render with structure. The result is cached in _sxmlUDF and returned; it is cleared
      ' first so that a failure never returns an earlier XML. The empty uiFormat is sent as "Edit"
      ' by getFieldAttributes.
      SetSource(New StackFrame())

      Dim iRet As Integer = 0
      _sxmlUDF = String.Empty
      Try
        validateMe()
        iRet = getStructure(String.Empty, uiSectionId)

        If Not _Fields Is Nothing OrElse _Fields.Count > 0 Then
          If iRet = 0 Then
            iRet = assignValues()
          End If
          If iRet = 0 Then
            _sxmlUDF = toXML(CPUDFReturnType.WithStructure)
          Else
            myEx.SetError(iRet, "GetUDFValue error.", False)
          End If
        End If
      Catch ex As Exception
        myEx.CopyError(ex, False)
        _sxmlUDF = ""
      Finally
        If myEx.HasError Then
          Throw myEx
        End If
      End Try

      Return _sxmlUDF

    End Function

    ''' <summary>
    ''' Get the UDF tab sections of the given entity.
    ''' </summary>
    ''' <param name="EntityName">sEntity</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getTabSections(ByVal EntityName As String) As String()()

      ' Reads the Edit-format UI sections whose InternalSectRef contains the entity abbreviation
      ' surrounded by spaces, ordered by UISectionOrder. For "Project" the pattern is " PRJ "; an
      ' unlisted name gives an empty abbreviation and a pattern of two spaces. Each row becomes a
      ' three-element array laid out as in _Sections. With no rows, the result is one slot holding
      ' Nothing.
      Dim oDB As New Albezo.CommonServices.DataAccess.DBAccess
      Dim ds As New DataSet, sSQL As New System.Text.StringBuilder
      Dim pcList As New ArrayList
      Dim result(0)() As String

      Dim oneContainer(2) As String
      Dim i As Integer = 0

      Try
        With sSQL
          .Append(" SELECT uf.InternalSectRef, uf.TabSectionId, uf.ContentTabSectId, uf.UISectionOrder, uft.UIFormatName ")
          .Append(" FROM UDFUISection uf WITH (NOLOCK) ")
          .Append(" INNER JOIN UDFUIFormat uft WITH (NOLOCK) ON uf.UDFUIFormatId = uft.UDFUIFormatId ")
          ' The abbreviation comes from GetEntityAbbr's fixed list and goes into the SQL text,
          ' while the format name is passed as a parameter.
          .Append(" WHERE CHARINDEX(' ")
          .Append(GetEntityAbbr(EntityName))
          .Append(" ',InternalSectRef) > 0 AND uft.UIFormatName = ? ")
          .Append(" ORDER BY uf.UISectionOrder ASC")
        End With
        pcList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("P1", DbType.String, "Edit"))
        ds = oDB.ExecuteDataSet(sSQL.ToString, pcList, CommandType.Text, MissingSchemaAction.Add, 0)
        pcList.Clear()
        If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
          ' The result is sized to the row count, and its first slot is overwritten by the loop.
          ReDim Preserve result(ds.Tables(0).Rows.Count - 1)
          For Each drRow As DataRow In ds.Tables(0).Rows
            oneContainer(0) = drRow.Item("InternalSectRef").ToString
            oneContainer(1) = drRow.Item("TabSectionId").ToString
            oneContainer(2) = drRow.Item("ContentTabSectId").ToString

            result.SetValue(oneContainer, i)
            i += 1
            ' A fresh array for each row keeps the slots from sharing one array, as in
            ' setTabSections.
            ReDim oneContainer(2)
          Next
        End If

      Catch ex As Exception
        myEx.CopyError(ex, False)
        pcList = Nothing
        If myEx.HasError Then
          Throw myEx
        End If
      End Try

      Return result
    End Function

    ''' <summary>
    ''' Save udf to db
    ''' </summary>
    ''' <returns>
    ''' Return Value includes:
    ''' 0
    ''' -9 - Failed
    ''' -7
    ''' </returns>
    ''' <remarks></remarks>
    Public Function Save(Optional ByVal bValidate As Boolean = False) As Integer
      ' With bValidate, the full Validate runs (identifiers and field formats); otherwise only
      ' validateMe runs. The record must then have a valid EntityId, or -7 is recorded and thrown.
      ' The XML is built from Fields at this point, so values must already be loaded or parsed.
      ' Returns saveByXML's result; UDFCalcException passes through unchanged.
      SetSource(New StackFrame())

      Dim sXML As String
      Dim iRet As Integer = -9
      Try
        If bValidate Then
          iRet = Validate()
          If iRet <> 0 Then
            myEx.SetError(-14, "UDF validation.", False)
          End If
        Else
          validateMe()
        End If

        If IsValidId(_EntityId, False) Then
          sXML = fieldsToSaveXML()

          iRet = saveByXML(sXML)
        Else
          myEx.SetError(-7, "EntityId is not valid.", False)
          iRet = -7
        End If

      Catch ex As UDFCalcException
        Throw ex
      Catch ex As Exception
        myEx.CopyError(ex, False)
      Finally
        If myEx.HasError Then
          Throw myEx
        End If
      End Try

      Return iRet

    End Function

    ''' <summary>
    ''' Check values in object are valid.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Validate() As Integer
      ' Returns 0 only when validateMe and validateFormat record nothing; field formats are
      ' checked only when Fields holds entries.
      SetSource(New StackFrame())

      Dim iRet As Integer = -1
      Dim myTmpLogs As New CPLogs
      Try
        validateMe()

        If Not _Fields Is Nothing AndAlso _Fields.Count > 0 Then
          validateFormat()
        End If
        iRet = 0

      Catch ex As Exception
        myEx.CopyError(ex, False)
      Finally
        If myEx.HasError Then
          Throw myEx
        End If
      End Try

      Return iRet

    End Function

#Region "From Xml string"

    ''' <summary>
    ''' Set values to object from xmlstring
    ''' </summary>
    ''' <param name="xmlUDF">UDF values stored in xml format</param>
    ''' <returns></returns>
    ''' <remarks>this method will call SetPropertiesByXML and getFieldsFromXML automaticly</remarks>
    Private Function getFromXML(ByVal xmlUDF As String) As Integer
      ' Identifiers are read with bIgnoreEmpty True, so nodes absent from the XML keep the values
      ' already on the object. Fields are parsed only when that step returns 0, and its code is
      ' what this method returns.
      SetSource(New StackFrame())

      Dim iRet As Integer = -1
      Try
        If Len(xmlUDF) > 0 Then
          'SetPropertiesByXML will raise error if no UDFeid
          iRet = SetPropertiesByXML(xmlUDF, True)
          If iRet = 0 Then
            getFieldsFromXML(xmlUDF)
          End If
        End If
      Catch ex As Exception
        myEx.CopyError(ex, False)
        iRet = -2
      Finally
        If myEx.HasError Then
          Throw myEx
        End If
      End Try
      Return iRet


    End Function
#End Region


    Public Function GetSearchInfo(ByVal sEntity As String,
                                  ByVal sEntityId As String,
                                  ByVal sSrchStr As String,
                                  ByVal sResourceId As String,
                                  ByVal sUDFCondStr As String,
                                  ByVal sUDFUDFCondStr As String,
                                  ByVal sGwgp As String,
                                  ByVal sWgrp As String,
                                  ByVal sBillingOfficeId As String,
                                  ByVal sItem As String) As DataSet
      Dim oDS As New DataSet
      Dim oDB As New Albezo.CommonServices.DataAccess.DBAccess
      Dim pcList As New ArrayList
      Dim sSql As String = String.Empty
      SetSource(New StackFrame())
      Try
        If String.Compare(sEntity.ToUpper, "RESOURCE", True) = 0 Then
          With pcList
            .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))
            .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@CodeTypes", DbType.String, sEntity.ToString & sItem.ToString))
            .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Entity", DbType.String, sEntity.ToString))
            ' An id that fails IsValidId is sent as null instead of raising an error.
            If sEntityId.Length = 0 OrElse (Not IsValidId(sEntityId, True)) Then
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@EntityId", DbType.Guid, DBNull.Value))
            Else
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@EntityId", DbType.Guid, New Guid(sEntityId)))
            End If
            .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@SearchStr", DbType.String, sSrchStr.ToString))
            If sGwgp.Length = 0 OrElse (Not IsValidId(sGwgp, True)) Then
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@GlobalworkgroupId", DbType.Guid, DBNull.Value))
            Else
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@GlobalworkgroupId", DbType.Guid, New Guid(sGwgp)))
            End If
            If sWgrp.Length = 0 OrElse (Not IsValidId(sWgrp, True)) Then
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@WorkgroupId", DbType.Guid, DBNull.Value))
            Else
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@WorkgroupId", DbType.Guid, New Guid(sWgrp)))
            End If
            .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@UDFCONDITIONXML", DbType.String, sUDFCondStr))
            .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@UDFUDFCONDITIONXML", DbType.String, sUDFUDFCondStr))
          End With
          'UDFUDFCONDITIONXML will be new 8.1 udf condition format
          oDS = oDB.ExecuteDataSet("SearchUDFCodesForRes", pcList, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)
          pcList.Clear()
        Else
          With pcList
            .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))
            .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@CodeTypes", DbType.String, sEntity.ToString & sItem.ToString))
            .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Entity", DbType.String, sEntity.ToString))
            If sEntityId.Length = 0 OrElse (Not IsValidId(sEntityId, True)) Then
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@EntityId", DbType.Guid, DBNull.Value))
            Else
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@EntityId", DbType.Guid, New Guid(sEntityId)))
            End If
            .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@SearchStr", DbType.String, sSrchStr.ToString))
            'Adding BillingOfficeId for opportunity and engagement Entities
            If sBillingOfficeId.Length = 0 OrElse (Not IsValidId(sBillingOfficeId, True)) Then
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@BillingOfficeId", DbType.Guid, DBNull.Value))
            Else
              .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@BillingOfficeId", DbType.Guid, New Guid(sBillingOfficeId)))
            End If
            .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@UDFCONDITIONXML", DbType.String, sUDFCondStr))
            .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@UDFUDFCONDITIONXML", DbType.String, sUDFUDFCondStr))
          End With

          oDS = oDB.ExecuteDataSet("SearchUDFCodes", pcList, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)
          pcList.Clear()
        End If
      Catch ex As Exception
        myEx.CopyError(ex, False)
      End Try

      Return oDS
    End Function

    ''' <summary>
    ''' Removes backslash, slash, colon, asterisk, at sign, question mark, both quote marks, angle
    ''' brackets and the pipe. fieldsToXML uses this so a group name can sit inside a single-quoted
    ''' XPath literal.
    ''' </summary>
    Public Sub prepStringForSQL(ByRef sValue As String)
      Dim sPattern As String = "[\\\/:\*\@?""'<>|]"
      Dim oRegex As New System.Text.RegularExpressions.Regex(sPattern)
      sValue = oRegex.Replace(sValue, "")
    End Sub

    ''' <summary>
    ''' Parses with the source culture and writes with the target culture. A time of exactly
    ''' midnight gives only the target's short date pattern; any other time uses the general date
    ''' and time format. Unparseable input returns an empty string.
    ''' </summary>
    Public Function ConvertFormatDate(ByVal obj As Object, ByVal sourceCulture As System.Globalization.CultureInfo, ByVal targetCulture As System.Globalization.CultureInfo) As String
      Try
        Dim dtValue As DateTime = System.Convert.ToDateTime(obj, sourceCulture.DateTimeFormat)
        If dtValue.Hour = 0 AndAlso dtValue.Minute = 0 AndAlso dtValue.Second = 0 AndAlso dtValue.Millisecond = 0 Then
          Return dtValue.ToString(targetCulture.DateTimeFormat.ShortDatePattern)
        End If
        Return dtValue.ToString(targetCulture.DateTimeFormat)
      Catch ex As Exception
        Return String.Empty
      End Try
    End Function

    ''' <summary>
    ''' Parses with the source culture's separators and writes with the target's: de-DE "1.234,5" to
    ''' en-US gives "1234.5", since Decimal.ToString with a provider adds no group separator.
    ''' Unparseable input returns an empty string.
    ''' </summary>
    Public Function ConvertFormatNumber(ByVal obj As Object, ByVal sourceCulture As System.Globalization.CultureInfo, ByVal targetCulture As System.Globalization.CultureInfo) As String
      Try
        Return System.Convert.ToDecimal(obj, sourceCulture.NumberFormat).ToString(targetCulture.NumberFormat)
      Catch ex As Exception
        Return String.Empty
      End Try
    End Function

    ''' <summary>
    ''' Options for toXML. OnlyValues drops metadata and prunes empty fields; OnlyStructure and
    ''' OnlyStructureAndOptions leave out the entity id; the others keep everything.
    ''' </summary>
    Public Enum CPUDFReturnType As Byte
      WithStructure
      OnlyValues
      OnlyStructure
      OnlyStructureAndOptions
      WithStructureAndOptions
    End Enum

    ''' <summary>
    ''' Selects which name EntityName returns for entities whose table name differs.
    ''' </summary>
    Public Enum EntityStringType As Byte
      EntityName
      TableName
    End Enum

  End Class

End Namespace
