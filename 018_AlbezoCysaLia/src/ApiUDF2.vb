' Holds the user-defined fields (UDF) of one record, identified by Entity, EntityId, AdditionalId
' and ResourceId, and moves them between the database, a CPFields dictionary and an XML document.
' GetUDF validates the identity, rebuilds _Fields through getStructure from the GetFieldAttributes
' rows, fills in defaults or stored values, and serializes the result with toXML into _sxmlUDF.
' Incoming XML goes the other way: SetPropertiesByXML reads the identity and getFieldsFromXML
' marks code items selected and sets text values on a freshly built _Fields. Save then turns
' _Fields into a data-layer request through fieldsToSaveXML and saveByXML, and reruns the formula
' calculations. Nearly every method works on a clone of mCPEx and copies its errors and logs back
' into mCPEx in Finally, so callers read failures from that shared object as well as from return
' codes.
Imports System.Data.SqlClient
Imports Albezo.CommonServices.DataAccess
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.LegacyInterface
Imports System.Linq
Imports System.Xml

Partial Friend Class ApiUDF2
    Inherits APIBase
    Implements ICPUDF
    ''' <summary>
    ''' Returned unchanged by the read-only mVersion property.
    ''' </summary>
    Private Const _mVersion As String = "2.0.0"
    ''' <summary>
    ''' Skeleton of the UDF document used by toXML, fieldsToXML and InitialUDFString; the "actual"
    ''' attribute on additionalid is filled by toXML with the column name chosen in setAlias.
    ''' </summary>
    Private Const UDFTEMPLATE As String = "<root><udf><entity/><entityid/><additionalid actual=''/><resourceid/><fields/></udf></root>"
    Private Const UDFSCHEMA As String = "<root><udf><entity/><entityid/><additionalid/><resourceid/><fields/><fielditem index='' fieldname='' fieldformat='1'><cpcode name='' caption='' multiselect='0'><codeitem text='' value='' selected='0'/></cpcode></fielditem><fielditem index='' fieldname='' fieldformat='2'><cptext name='' caption='' value=''/></fielditem></fields></udf></root>"
    ''' <summary>
    ''' Request skeleton for the data layer. newProcessXML sets params and properties in it by their
    ''' id attribute, and fieldsToSaveXML replaces the children of delta/data/fields; every property
    ''' left untouched keeps the value written here.
    ''' </summary>
    Private Const PROCESSXMLTEMPLATE As String = "<udf><additional><param id=""triggerId"" value=""""/><param id=""action"" value="""" /><param id=""search"" value="""" /><param id=""isTarget"" value=""0"" /><param id=""isMultiselect"" value=""0"" /></additional><property id=""rid"" value=""""/><property id=""Entity"" value=""0""/><property id=""EntityId"" value=""""/><property id=""Language"" value=""E"" /><property id=""ITD"" value=""0"" /><property id=""WorkflowEnabled"" value=""0"" /><property id=""AdditionalId"" value="""" /><property id=""CodeId"" value=""USA"" /><property id=""LCID"" value=""1033"" /><property id=""sno"" value="""" /><property id=""ui"" value=""5"" /><property id=""uiCode"" value=""W"" /><property id=""EntityName"" value="""" /><property id=""isNew"" value=""1"" /><property id=""ignoreWarnings"" value=""1"" /><property id=""ignoreErrors"" value=""0"" /><property id=""OnlyMandatory"" value=""0"" /><property id=""TemplateId"" value=""00000000-0000-0000-0000-000000000000"" /><property id=""isTemplate"" value=""0"" /><property id=""CopyFromEntityId"" value=""00000000-0000-0000-0000-000000000000"" /><property id=""SYSNUM_MINIMUM"" value="""" /><property id=""SYSNUM_MAXIMUM"" value="""" /><property id=""FMT_SYSNUM_MINIMUM"" value="""" /><property id=""FMT_SYSNUM_MAXIMUM"" value="""" /><property id=""LocaleName"" value="""" /><delta><default><fields></fields></default><data><fields><field id="""" value="""" /></fields></data><meta><fields></fields></meta></delta></udf>"

    ''' <summary>
    ''' Numeric entity code compared against CPEntity members and the literal 6; writing it through
    ''' the Entity property also refreshes _EntityAlias and _AdditionalActual.
    ''' </summary>
    Private _Entity As Byte
    Private _EntityId As String
    ''' <summary>
    ''' Its meaning follows the entity: a GUID for Engagement and Workgroup, formatted with
    ''' FormatGuid, but free text for Request, which toXML and SetPropertiesByXML keep as given.
    ''' </summary>
    Private _AdditionalId As String
    Private _ResourceId As String
    ''' <summary>
    ''' Keyed by field name (the "Item" column of GetFieldAttributes); each CPFieldItem also carries
    ''' an Index that fieldsToXML sorts by.
    ''' </summary>
    Private _Fields As CPFields
    Private _MetadataCheck As CPMetadataCheck
    ''' <summary>
    ''' Entity name used in XML, SQL text and procedure parameters; for entity 6 it is "Task", while
    ''' most database calls pass "TaskAssignment" for that entity instead.
    ''' </summary>
    Private _EntityAlias As String
    ''' <summary>
    ''' Cached UDF XML; GetUDF clears and rebuilds it, and GetCodeOptions reuses it when it is
    ''' present.
    ''' </summary>
    Private _sxmlUDF As String
    Private disposed As Boolean
    ''' <summary>
    ''' Column name that toXML writes into the "actual" attribute of additionalid; empty for
    ''' entities without an additional id.
    ''' </summary>
    Private _AdditionalActual As String
    ''' <summary>
    ''' Filled lazily from the workgroup lookup and reused by getDefaultValues and
    ''' interGetCodeOptions so the lookup runs once per instance.
    ''' </summary>
    Private _GlobalWorkgroupId As String

    ''' <summary>
    ''' Lets validateMe skip the additional-id check for one entity: BypassRequestType for Request
    ''' and BypassWorkgroup for Workgroup; GetUDF uses BypassWorkgroup for new empty workgroup
    ''' structures.
    ''' </summary>
    Private Enum ValidateLevel
        FullValidation = 0
        BypassRequestType = 1
        BypassWorkgroup = 2
    End Enum

    Friend _Action As CPObjectAction
    ''' <summary>
    ''' The setter looks up the global workgroup id only when _Entity is already Workgroup, so
    ''' Entity has to be set before AdditionalId for that lookup to happen.
    ''' </summary>
    Public Property AdditionalId() As String Implements ICPUDF.AdditionalId
        'Object property which holds the additional ID of the UDF object
        Get
            Return _AdditionalId
        End Get
        Set(value As String)
            _AdditionalId = value
            'Set the global workgroup id if entity = workgroup
            setGlobalWorkgroupId()

        End Set
    End Property

    Public Property Entity() As Byte Implements ICPUDF.Entity
        Get
            Return _Entity
        End Get
        Set(value As Byte)
            _Entity = value
            ' Keeps _EntityAlias and _AdditionalActual in step with the entity; code that writes
            ' _Entity directly must call setAlias itself, as SetPropertiesByXML does.
            setAlias()
        End Set
    End Property

    Public Property EntityId() As String Implements ICPUDF.EntityId
        Get
            Return _EntityId
        End Get
        Set(value As String)
            _EntityId = value
        End Set
    End Property

    Public Property Fields() As CPFields Implements ICPUDF.Fields
        Get
            Return _Fields
        End Get
        Set(value As CPFields)
            _Fields = value
        End Set
    End Property

    Public ReadOnly Property mVersion() As String Implements ICPUDF.mVersion
        Get
            Return _mVersion
        End Get
    End Property

    Public Property ResourceId() As String Implements ICPUDF.ResourceId
        Get
            Return _ResourceId
        End Get
        Set(value As String)
            _ResourceId = value
        End Set
    End Property

    Public Property MetadataCheck() As CPMetadataCheck Implements ICPUDF.MetadataCheck
        Get
            Return _MetadataCheck
        End Get
        Set(value As CPMetadataCheck)
            _MetadataCheck = value
        End Set
    End Property

    ''' <summary>
    ''' A non-empty value is parsed through GetFromXML (identity first, then field values) before it
    ''' is cached; a failing parse records its code on mCPEx but the string is stored anyway, and an
    ''' empty string is stored without parsing.
    ''' </summary>
    Public Property sxmlUDF() As String Implements ICPUDF.sxmlUDF
        Get
            Return _sxmlUDF
        End Get
        Set(value As String)
            Dim iSuccess As Integer
            If Len(value) > 0 Then
                iSuccess = GetFromXML(value)
                If iSuccess <> 0 Then
                    Me.mCPEx.SetError(iSuccess, "GetFromXML failed.", True, "")
                End If
            End If
            _sxmlUDF = value
        End Set
    End Property

    ''' <summary>
    ''' Applies only the fielditem values to the existing _Fields, then regenerates _sxmlUDF from
    ''' them with toXML's default RetValues; an empty value changes nothing, including the cache.
    ''' </summary>
    Friend WriteOnly Property sxmlUDFFields() As String
        Set(value As String)
            Dim iSuccess As Integer
            If Len(value) > 0 Then
                'set fields from xmlUDF
                iSuccess = getFieldsFromXML(value)
                If iSuccess <> 0 Then
                    Me.mCPEx.SetError(iSuccess, "Assign UDF fields from XML failed.", True, "")
                End If
                'Regenerate _sxmlUDF.
                _sxmlUDF = Me.toXML()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Runs its body once, guarded by disposed; the base class is disposed only when called with
    ''' disposing True, while the string fields and the contents of _Fields are cleared in both
    ''' cases.
    ''' </summary>
    Private Overloads Sub Dispose(disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                ' Dispose of resources held by this instance.
                MyBase.Dispose()
            End If

            ' Release shared resources.
            _sxmlUDF = String.Empty
            _EntityId = String.Empty
            _AdditionalId = String.Empty
            _ResourceId = String.Empty
            _EntityAlias = String.Empty
            _sxmlUDF = String.Empty
            _AdditionalActual = String.Empty
            _GlobalWorkgroupId = String.Empty
            _Fields.Clear()
            Me.disposed = True
        End If
    End Sub

    ''' <summary>
    ''' Gives the instance an exception holder and an empty dictionary, so Count and ContainsKey on
    ''' _Fields work before any GetUDF call.
    ''' </summary>
    Private Shadows Sub initial()
        mCPEx = New ApiException()
        _Entity = 0
        _EntityId = String.Empty
        _AdditionalId = String.Empty
        _ResourceId = String.Empty
        _sxmlUDF = String.Empty
        _Fields = New CPFields()
    End Sub

    ''' <summary>
    ''' Picks the alias and the additional-id column name per entity: Engagement gets
    ''' "BillingOfficeId", Request "RequestType", Workgroup "WorkgroupId". Entity 6 gets the literal
    ''' alias "Task" instead of EntityName, and every other entity an empty column name, which
    ''' leaves the "actual" attribute blank in toXML.
    ''' </summary>
    Private Sub setAlias()
        Select Case _Entity
            Case CPEntity.Engagement
                _AdditionalActual = "BillingOfficeId"
                '23427 BTS03814 - UDF(Config)-exception is displayed in API test when UDFConditionField table is empty
                _EntityAlias = EntityName(_Entity)
            Case CPEntity.Request
                '23427 BTS03814 - UDF(Config)-exception is displayed in API test when UDFConditionField table is empty
                _AdditionalActual = "RequestType"
                _EntityAlias = EntityName(_Entity)
            Case CPEntity.Workgroup
                _AdditionalActual = "WorkgroupId"
                _EntityAlias = EntityName(_Entity)
            Case 6 'Task
                _AdditionalActual = String.Empty
                _EntityAlias = "Task"
            Case Else
                _AdditionalActual = String.Empty
                _EntityAlias = EntityName(_Entity)
        End Select
    End Sub
    ''' <summary>
    ''' Resolves the global workgroup of _AdditionalId only for the Workgroup entity; for any other
    ''' entity it returns an empty string without querying. The value is stored in
    ''' _GlobalWorkgroupId only when it passes IsValidId, and an exception yields an empty return
    ''' with the error copied to mCPEx.
    ''' </summary>
    Private Function setGlobalWorkgroupId() As String
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Dim strGlbWkgId As String = ""
        Try
            If _Entity = CPEntity.Workgroup Then
                Dim clLu As New ApiLookup()
                clLu.CPConnection = mCPCon
                'Get Global workgroupId
                Dim ds As DataSet = clLu.GetGlobalWorkgroupIds(_AdditionalId)
                ' Exactly one row is required; zero or several rows leave _GlobalWorkgroupId as it
                ' was.
                If Not ds Is Nothing _
                        AndAlso ds.Tables.Count > 0 _
                        AndAlso ds.Tables(0).Rows.Count = 1 Then
                    strGlbWkgId = ds.Tables(0).Rows(0)("GlobalWorkgroupId").ToString
                    If (COMUtility.IsValidId(strGlbWkgId, False)) Then
                        _GlobalWorkgroupId = strGlbWkgId
                    End If
                End If
                If ds IsNot Nothing Then ds.Dispose()
                clLu.Dispose()
            End If
        Catch ex As Exception
            clEx.CopyError(ex, True)
            strGlbWkgId = String.Empty
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
        Return strGlbWkgId
    End Function

    'Raise error if entity, entityid, addtional or resource id are invalid
    Private Sub validateMe(Optional vLevel As ValidateLevel = ValidateLevel.FullValidation)
        ' The identity checks form one ElseIf chain, so only the first failure is reported: an
        ' entity of 0 gives -51, an invalid resource -52, a non-empty invalid EntityId -54. An
        ' empty EntityId is normalized to String.Empty, since Len(Nothing) is 0, and is allowed so
        ' new records pass.
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Try
            ' An empty ResourceId falls back to the connection's user id before any check, so
            ' every later query and XML output carries that user.
            If _ResourceId = String.Empty Then _ResourceId = mCPCon.AlbezoUserId
            If _Entity = 0 Then
                clEx.SetError(-51, "", True, "")
            ElseIf (Not COMUtility.IsValidId(_ResourceId, False)) Then
                clEx.SetError(-52, "", True, "")
            ElseIf Len(_EntityId) = 0 Then
                'set to empty if entityid is empty 
                _EntityId = String.Empty
            ElseIf Len(_EntityId) > 0 And (Not COMUtility.IsValidId(_EntityId, False)) Then
                clEx.SetError(-54, "", True, "")
            End If
            ' The additional-id check runs after the chain regardless of its result: Engagement
            ' always needs a valid GUID, Workgroup needs one unless BypassWorkgroup, and Request
            ' only needs non-empty text unless BypassRequestType. Each failure gives -53.
            Select Case _Entity
                Case CPEntity.Engagement
                    'Engagement: additionalid is a billing office id.
                    '25693 BTS04359-Validation is missed when saving UDF on EG if calling API Save function directly.
                    If Not COMUtility.IsValidId(_AdditionalId, False) Then
                        '23427 BTS03814 - UDF(Config)-exception is displayed in API test when UDFConditionField table is empty
                        clEx.SetError(-53, "", True, "")
                    End If
                Case CPEntity.Workgroup
                    '27566-Request workflow alert is not being sent
                    'Workgroup: additionalid is a global workgroup Id.
                    If vLevel <> ValidateLevel.BypassWorkgroup Then
                        '25693 BTS04359-Validation is missed when saving UDF on EG if calling API Save function directly.
                        If Not COMUtility.IsValidId(_AdditionalId, False) Then
                            '23427 BTS03814 - UDF(Config)-exception is displayed in API test when UDFConditionField table is empty
                            clEx.SetError(-53, "", True, "")
                        End If
                    End If
                Case CPEntity.Request
                    If vLevel <> ValidateLevel.BypassRequestType And Len(_AdditionalId) = 0 Then
                        '23427 BTS03814 - UDF(Config)-exception is displayed in API test when UDFConditionField table is empty
                        clEx.SetError(-53, "", True, "")
                    End If
            End Select
        Catch ex As Exception
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
    End Sub

    Private Function getFieldAttributes(Field As String) As DataSet
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Dim dsReturn As New DataSet
        Try
            Dim params As New ArrayList
            Dim clLu As New ApiLookup()
            clLu.CPConnection = mCPCon
            'Only pass the resource and BillingOffice(Engagement only) into GetFieldAttributes
            Select Case _Entity
                Case CPEntity.Engagement
                    params.Add(New CPDBParameter("@Entity", DbType.String, "Engagement"))
                    params.Add(New CPDBParameter("@Fields", DbType.String, Field))
                    params.Add(New CPDBParameter("@Language", DbType.String, "E"))
                    ' The same CompanyProfile setting converted with CBool feeds the ITD property
                    ' in newProcessXML, so both paths agree on the flag.
                    params.Add(New CPDBParameter("@ITDFlag", DbType.Boolean, CBool(mCPCon.ServerSettings.CompanyProfile)))
                    params.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(_ResourceId, False)))
                    params.Add(New CPDBParameter("@EntityType", DbType.String, "EG"))
                    params.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, COMUtility.String2Guid(_AdditionalId, False)))
                Case CPEntity.Request
                    params.Add(New CPDBParameter("@Entity", DbType.String, "Request"))
                    params.Add(New CPDBParameter("@Fields", DbType.String, Field))
                    params.Add(New CPDBParameter("@Language", DbType.String, "E"))
                    params.Add(New CPDBParameter("@ITDFlag", DbType.Boolean, CBool(mCPCon.ServerSettings.CompanyProfile)))
                    params.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(_ResourceId, False)))
                    params.Add(New CPDBParameter("@EntityType", DbType.String, _AdditionalId))
                    params.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, DBNull.Value))
                    params.Add(New CPDBParameter("@FromAPI", DbType.Boolean, True)) ' 27315 - APP returns inactive Request type as function parameter from API
                Case Else
                    params.Add(New CPDBParameter("@Entity", DbType.String, _EntityAlias))
                    params.Add(New CPDBParameter("@Fields", DbType.String, Field))
                    params.Add(New CPDBParameter("@Language", DbType.String, "E"))
                    params.Add(New CPDBParameter("@ITDFlag", DbType.Boolean, CBool(mCPCon.ServerSettings.CompanyProfile)))
                    params.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(_ResourceId, False)))
                    params.Add(New CPDBParameter("@EntityType", DbType.String, String.Empty))
                    params.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, DBNull.Value))
                    params.Add(New CPDBParameter("@FromAPI", DbType.Boolean, True)) '27911- String or binary data would be truncated
            End Select
            ' On failure dsReturn can still be the empty DataSet created above, which has no
            ' tables; getStructure's access to Tables(0) then throws and lands in its catch.
            dsReturn = clLu.executeDataSet("GetFieldAttributes", params, CommandType.StoredProcedure)
            clLu.Dispose()
            params = Nothing
            If dsReturn Is Nothing OrElse dsReturn.Tables.Count = 0 Then
                clEx.SetError(-9, "GetFieldAttributes failed.", True, "")
            End If
        Catch ex As Exception
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
        Return dsReturn
    End Function

    ''' <summary>
    ''' For "additional" it searches the param children of the additional element, for "property"
    ''' the direct property children of oXml. The id match is ordinal and case-sensitive, every
    ''' match is updated, and any other node name or an unknown id leaves the document unchanged.
    ''' </summary>
    Private Sub setParamValue(ByRef oXml As XElement, nodeName As String, paramName As String, paramValue As String)
        If nodeName = "additional" Then
            Dim items As IEnumerable = From elem In oXml.Element(nodeName).Elements()
                                       Where elem.Attribute("id").Value.Equals(paramName, StringComparison.Ordinal)
                                       Select elem

            For Each element As XElement In items
                element.Attribute("value").SetValue(paramValue)
            Next
        Else
            If nodeName = "property" Then
                Dim items As IEnumerable = From elem In oXml.Elements(nodeName)
                                           Where elem.Attribute("id").Value.Equals(paramName, StringComparison.Ordinal)
                                           Select elem

                For Each element As XElement In items
                    element.Attribute("value").SetValue(paramValue)
                Next
            End If
        End If

    End Sub
    ''' <summary>
    ''' Lists the code fields that have condition formulas; getStructure marks a code field
    ''' Conditional when its ItemName appears in the Field column. Engagement rows are filtered by
    ''' billing office; other entities are filtered by comparing the upper-cased Entity column with
    ''' the alias, which is passed as it stands.
    ''' </summary>
    Private Function getConditionalFlag() As DataSet
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Dim dsReturn As New DataSet
        Try
            Dim params As New ArrayList
            Dim clLu As New ApiLookup()
            clLu.CPConnection = mCPCon
            Dim _sql As String
            If _Entity = CPEntity.Engagement Then 'Engagement
                _sql = "SELECT DISTINCT Field,CodeTypeSummary FROM UDFConditionFieldFormula WITH (NOLOCK) " & _
                " WHERE UPPER(Entity)='ENGAGEMENT' AND BillingOfficeId=?"
                params.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, COMUtility.String2Guid(_AdditionalId, False)))
            Else
                _sql = "SELECT DISTINCT Field,CodeTypeSummary FROM UDFConditionFieldFormula WITH (NOLOCK) " & _
                        " WHERE UPPER(Entity)=?"
                ' getStructure skips this query for entity 6; this branch serves any other caller
                ' that asks for that entity.
                If _Entity = 6 Then
                    params.Add(New CPDBParameter("@Entity", DbType.String, "TaskAssignment"))
                Else
                    params.Add(New CPDBParameter("@Entity", DbType.String, _EntityAlias))
                End If
            End If
            ' The first Dispose already releases the lookup, and a second Dispose follows.
            dsReturn = clLu.executeDataSet(_sql, params, CommandType.Text)
            clLu.Dispose()

            clLu.Dispose()
            params = Nothing
        Catch ex As Exception
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
        Return dsReturn
    End Function

    'Get system default value from UDFDefaults table
    Private Function getDefaultValues() As DataSet
        ' Default values come from different procedures per entity. Workgroup uses
        ' GetSysDefUDFValuesforRes with resource, global workgroup and workgroup ids, and queries
        ' only when a global workgroup id can be found; otherwise it returns an empty DataSet with
        ' no tables, which SetDefaultValues treats as nothing to apply.
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Dim dsReturn As New DataSet
        Try
            Dim params As New ArrayList
            Dim clLu As New ApiLookup()
            clLu.CPConnection = mCPCon
            Select Case _Entity
                Case CPEntity.Workgroup
                    If Len(_GlobalWorkgroupId) = 0 Then
                        ' Resolves the global workgroup on first use and caches it in the field,
                        ' so later calls skip the lookup.
                        _GlobalWorkgroupId = setGlobalWorkgroupId()
                    End If
                    If Len(_GlobalWorkgroupId) > 0 Then
                        params.Add(New CPDBParameter("@ResourceId", DbType.Guid,
                                                 COMUtility.String2Guid(_ResourceId, False)))
                        params.Add(New CPDBParameter("@GlobalWorkgroupId", DbType.Guid,
                                                 COMUtility.String2Guid(_GlobalWorkgroupId, False)))
                        params.Add(New CPDBParameter("@WorkgroupId", DbType.Guid,
                                                 COMUtility.String2Guid(_AdditionalId, False)))
                        dsReturn = clLu.executeDataSet("GetSysDefUDFValuesforRes", params, CommandType.StoredProcedure)
                    End If
                Case CPEntity.Engagement
                    params.Add(New CPDBParameter("@Entity", DbType.String, "Engagement"))
                    params.Add(New CPDBParameter("@ResourceId", DbType.Guid,
                                                 COMUtility.String2Guid(_ResourceId, False)))
                    params.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid,
                                                 COMUtility.String2Guid(_AdditionalId, False)))
                    dsReturn = clLu.executeDataSet("GetSysDefUDFValues", params, CommandType.StoredProcedure)
                Case Else
                    params.Add(New CPDBParameter("@Entity", DbType.String,
                                                 _EntityAlias))
                    params.Add(New CPDBParameter("@ResourceId", DbType.Guid,
                                                 COMUtility.String2Guid(_ResourceId, False)))
                    dsReturn = clLu.executeDataSet("GetSysDefUDFValues", params, CommandType.StoredProcedure)
            End Select

            params = Nothing
            clLu.Dispose()
        Catch ex As Exception
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
        Return dsReturn
    End Function

    'Get udf value from GetUDFValues store procedure
    Private Function getUDFValues() As DataSet
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Dim dsReturn As New DataSet
        Try
            Dim params As New ArrayList
            Dim clLu As New ApiLookup()
            clLu.CPConnection = mCPCon
            If _Entity = 6 Then
                params.Add(New CPDBParameter("@Entity", DbType.String, "TaskAssignment"))
            Else
                params.Add(New CPDBParameter("@Entity", DbType.String, _EntityAlias))
            End If
            params.Add(New CPDBParameter("@EntityId", DbType.Guid, COMUtility.String2Guid(_EntityId, True)))
            dsReturn = clLu.executeDataSet("GetUDFValues", params, CommandType.StoredProcedure)
            clLu.Dispose()
            params = Nothing
        Catch ex As Exception
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
        Return dsReturn
    End Function

    ''' <summary>
    ''' xmlValues must have a "values" child holding "value" elements. A name not in _Fields is
    ''' skipped. Format "1" appends a new selected CodeItem per value, with the key attribute as
    ''' Value and the element text as Text, and keeps items already present. Formats "3" and "4" are
    ''' parsed with the client culture, and any other format is stored as text. A parse failure
    ''' returns -77.
    ''' </summary>
    Private Function assignValues(FieldName As String, FieldFormat As String, xmlValues As XElement) As Integer
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Try
            Dim CultureClient As System.Globalization.CultureInfo
            ' The client culture wins over the thread culture, so with "de-DE" the text "1,5"
            ' becomes the decimal 1.5 for format "3".
            If mClientCulture = "" Then
                CultureClient = System.Threading.Thread.CurrentThread.CurrentCulture
            Else
                CultureClient = New System.Globalization.CultureInfo(mClientCulture)
            End If
            ' With no value element nothing is assigned and the function ends without setting its
            ' result, so it returns the Integer default 0, the same as success.
            If xmlValues.Element("values").Element("value") IsNot Nothing Then
                Dim items As IEnumerable = From elem In xmlValues.Element("values").Elements("value")
                                           Select elem

                For Each element As XElement In items
                    'Get all returned values
                    If _Fields.ContainsKey(FieldName) Then
                        Select Case FieldFormat
                            Case "1"
                                Dim ci As New CodeItem
                                ci.Text = element.Value.ToString
                                ci.Value = element.Attribute("key").Value.ToString
                                ci.Selected = True
                                ' Each value adds an item and none are replaced; getStructure
                                ' calls this on a freshly built CPCode, so the added items become
                                ' the field's only items.
                                CType(_Fields.Item(FieldName).Item, CPCode).CodeItems.Add(ci)
                            Case "3"
                                CType(_Fields.Item(FieldName).Item, CPText).Value = Convert.ToDecimal(element.Value, CultureClient)
                            Case "4"
                                CType(_Fields.Item(FieldName).Item, CPText).Value = Convert.ToDateTime(element.Value, CultureClient)
                            Case Else
                                CType(_Fields.Item(FieldName).Item, CPText).Value = element.Value.ToString
                        End Select
                    End If
                Next
                Return 0
            End If
        Catch ex As Exception
            assignValues = -77
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
    End Function

    'Build a new UDFUDF xml string based on blank _Fields
    'Example as below:
    '<root><u><ItemName>UDFCode_Boolean</ItemName><UDFCode></UDFCode><Description></Description></u>
    'Rules: the value node is blank; 
    Private Function toUDFUDFXML(udfXML As String) As String
        ' udfXML is a list of fielditem nodes, or a whole UDF document, since //fielditem searches
        ' at any depth. Each selected codeitem of a code field becomes one <u> element with
        ' ItemName set to the fieldname, UDFCode set to the formatted GUID of its value, and
        ' Description set to its text. Several selections of one field yield several <u> elements.
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Dim strUDFUDFXML As String = ""
        Try
            If Len(udfXML) > 0 Then
                'load selected _Fields
                Dim xdocCPField As New XmlDocument, xdocUDFUDF As New XmlDocument
                xdocCPField.LoadXml("<root><fields/></root>")
                ' Wrapping the fragment under root/fields lets a list of sibling fielditems load
                ' as one well-formed document.
                xdocCPField.SelectSingleNode("root/fields").InnerXml = udfXML
                xdocUDFUDF.LoadXml("<root/>")
                'Convert to UDFUDF syntax - only need to add the selected items with the code value
                Dim udfItems As XmlNodeList = xdocCPField.SelectNodes("//fielditem[@fieldformat='1']")
                Dim udfUDFItems As XmlNodeList
                Dim udfUDFelement As XmlElement
                Dim nodeHolder As XmlElement
                Dim textNode As XmlNode
                If Not udfItems Is Nothing AndAlso udfItems.Count > 0 Then
                    Dim i As Integer
                    Dim ii As Integer
                    For i = 0 To udfItems.Count - 1
                        ' The first child of a fielditem is its cpcode; fields whose cpcode has no
                        ' code items contribute nothing.
                        If udfItems(i).HasChildNodes AndAlso udfItems(i).ChildNodes(0).HasChildNodes Then
                            udfUDFItems = udfItems.Item(i).ChildNodes.Item(0).ChildNodes
                            If udfUDFItems IsNot Nothing Then
                                For ii = 0 To udfUDFItems.Count - 1
                                    ' Each codeitem must carry a selected attribute, which
                                    ' fieldsToXML always writes; a missing one throws and the
                                    ' function returns "".
                                    If udfUDFItems(ii).Attributes("selected").Value = "1" Then
                                        udfUDFelement = xdocUDFUDF.CreateElement("u")
                                        'Add item name
                                        nodeHolder = xdocUDFUDF.CreateElement("ItemName")
                                        textNode = xdocUDFUDF.CreateTextNode(udfItems(i).Attributes("fieldname").Value)
                                        nodeHolder.AppendChild(textNode)
                                        udfUDFelement.AppendChild(nodeHolder)
                                        'Add code
                                        nodeHolder = xdocUDFUDF.CreateElement("UDFCode")
                                        textNode = xdocUDFUDF.CreateTextNode(COMUtility.FormatGuid(udfUDFItems(ii).Attributes("value").Value, True))
                                        nodeHolder.AppendChild(textNode)
                                        udfUDFelement.AppendChild(nodeHolder)
                                        'Add description
                                        nodeHolder = xdocUDFUDF.CreateElement("Description")
                                        textNode = xdocUDFUDF.CreateTextNode(udfUDFItems(ii).Attributes("text").Value)
                                        nodeHolder.AppendChild(textNode)
                                        udfUDFelement.AppendChild(nodeHolder)
                                        xdocUDFUDF.DocumentElement.AppendChild(udfUDFelement)
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
                ' Input with no selected code item still yields the bare root element, so an empty
                ' return means only empty input or a failure.
                strUDFUDFXML = xdocUDFUDF.OuterXml
                xdocUDFUDF = Nothing
                udfItems = Nothing
                udfUDFItems = Nothing
                udfUDFelement = Nothing
                textNode = Nothing
            End If
        Catch ex As Exception
            strUDFUDFXML = ""
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
        Return strUDFUDFXML
    End Function

    ''' <summary>
    ''' Turns DataSet XML, one Table element per row with DESCRIPTION and CodeDetail children, into
    ''' &lt;root&gt;&lt;cpcode name=codeName&gt; with one unselected codeitem per row. A row without
    ''' either child throws, and the error leaves the result empty.
    ''' </summary>
    Private Function dsCodes2XML(codeName As String, strFieldOptionsXml As String) As String
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Dim strReturn As String = ""
        Try
            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml("<root><cpcode name=''/></root>")
            Dim cpcodeNode As XmlNode = xmlDoc.SelectSingleNode("//cpcode")
            cpcodeNode.Attributes("name").Value = codeName
            'Build new xmlDoc formate
            Dim codeitemNode As XmlElement
            Dim xmlAtt As XmlAttribute
            Dim oXml As XElement = XElement.Parse(strFieldOptionsXml)
            If oXml.Element("Table") IsNot Nothing Then
                Dim items As IEnumerable = From elem In oXml.Elements("Table")
                                           Select elem

                For Each element As XElement In items
                    codeitemNode = xmlDoc.CreateElement("codeitem")
                    xmlAtt = xmlDoc.CreateAttribute("text")
                    ' DBNull2Empty maps a null column value to an empty string before it becomes
                    ' an attribute.
                    xmlAtt.Value = COMUtility.DBNull2Empty(element.Element("DESCRIPTION").Value, DbType.String)
                    codeitemNode.Attributes.Append(xmlAtt)
                    xmlAtt = xmlDoc.CreateAttribute("value")
                    xmlAtt.Value = COMUtility.DBNull2Empty(element.Element("CodeDetail").Value, DbType.String)
                    codeitemNode.Attributes.Append(xmlAtt)
                    xmlAtt = xmlDoc.CreateAttribute("selected")
                    xmlAtt.Value = CStr(0)
                    codeitemNode.Attributes.Append(xmlAtt)
                    cpcodeNode.AppendChild(codeitemNode)
                Next
            End If
            strReturn = xmlDoc.OuterXml
            xmlDoc = Nothing
            cpcodeNode = Nothing
            codeitemNode = Nothing
            xmlAtt = Nothing
        Catch ex As Exception
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
        Return strReturn
    End Function

    ''' <summary>
    ''' Merges lookup rows into the field's existing code items without duplicates. Existing values
    ''' go into a Hashtable after ValidatedId normalization, and each new row is added unselected
    ''' only when its normalized value is not already there. Items that were already present, and
    ''' their selection, stay as they were. Two existing items with the same normalized value make
    ''' Hashtable.Add throw, which ends the method with the error recorded.
    ''' </summary>
    Private Sub appendOptions(fieldName As String, strFieldOptionsXml As String)
        'strFieldOptionsXml is the returned xml from GetLookupInfo. 
        'Remove all selected attributes before appending the items. 
        'Need to validate the extra items are not over existing items. 

        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Try
            Dim htbItems As New Hashtable()
            Dim cpc As CPCode
            Dim ciExtra As CodeItem
            cpc = _Fields.Item(fieldName).Item
            If cpc Is Nothing Then
                clEx.SetError(-56, fieldName, True, "")
            End If
            Dim iI As Integer
            For iI = 0 To cpc.CodeItems.Count - 1
                htbItems.Add(COMUtility.ValidatedId(cpc.CodeItems(iI).Value, False, False), VariantType.Null)
            Next
            Dim oXml As XElement = XElement.Parse(strFieldOptionsXml)
            If oXml.Element("Table") IsNot Nothing Then

                Dim items As IEnumerable = From elem In oXml.Elements("Table")
                                           Select elem

                For Each element As XElement In items
                    ciExtra = New CodeItem()
                    ciExtra.Text = element.Element("DESCRIPTION").Value
                    ciExtra.Value = element.Element("CodeDetail").Value
                    ciExtra.Selected = False
                    If Not htbItems.Contains(COMUtility.ValidatedId(ciExtra.Value, True, False)) Then
                        cpc.CodeItems.Add(ciExtra)
                        htbItems.Add(ciExtra.Value, VariantType.Null)
                    End If
                Next

            End If
            htbItems.Clear()
            htbItems = Nothing
            ciExtra = Nothing
            cpc = Nothing
        Catch ex As Exception
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Loads the selectable options for code fields that are neither entity based nor conditional;
    ''' conditional fields need filter values and go through GetCodeOptions instead. The current
    ''' selections are first turned into UDFUDF condition XML, so options depending on other codes
    ''' see the defaults applied by getStructure.
    ''' </summary>
    Private Sub getFieldOptions()
        'Get Available options for single code field with value selected.
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Try
            If Not _Fields Is Nothing AndAlso _Fields.Count > 0 Then
                'Convert field object to UDFUDF sql xml format
                Dim strXML As String
                ' Metadata attributes are left out because toUDFUDFXML only reads names, values
                ' and selected flags.
                strXML = fieldsToXML(False)
                strXML = toUDFUDFXML(strXML)
                If Len(strXML) = 0 Then
                    clEx.SetError(-77, "Fail to convert UDFUDF string.", True, "")
                End If
                Dim dicEntry As KeyValuePair(Of String, Albezo.CommonServices.DataTypes.CPFieldItem)
                Dim cpf As CPFieldItem
                Dim cpc As CPCode
                For Each dicEntry In _Fields
                    'Stage 5: Get Available options for code field only.
                    cpf = dicEntry.Value
                    If cpf.FieldFormat = CPFieldType.Code Then
                        cpc = CType(cpf.Item, CPCode)
                        If cpc.EntityBased = False And cpc.Conditional = False Then
                            interGetCodeOptions(cpc.ItemName, strXML, "", "")
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Writes one fielditem per _Fields entry with index, fieldname and the numeric field format.
    ''' Code fields become cpcode elements with 1/0 flags and all their codeitems, and the other
    ''' formats become cptext with a value. The return is the fielditem nodes alone, without a
    ''' fields wrapper, sorted by index; a failure returns "".
    ''' </summary>
    Private Function fieldsToXML(Optional withMetadata As Boolean = False) As String
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Dim xdocUDF As New XmlDocument
        Dim nodFields As XmlNode
        Dim strReturn As String
        Dim nodFieldItem As XmlElement
        Dim nodFieldOption As XmlElement
        Dim nodCodeItem As XmlElement
        Dim xmlAtt As XmlAttribute
        Try
            xdocUDF.LoadXml(UDFTEMPLATE)
            nodFields = xdocUDF.SelectSingleNode("//fields")
            If Not _Fields Is Nothing Then
                Dim dicEntry As KeyValuePair(Of String, Albezo.CommonServices.DataTypes.CPFieldItem)
                Dim cpf As CPFieldItem
                Dim i As Integer

                For Each dicEntry In _Fields
                    cpf = dicEntry.Value
                    'Add field item node
                    nodFieldItem = xdocUDF.CreateElement("fielditem")
                    xmlAtt = xdocUDF.CreateAttribute("index")
                    xmlAtt.Value = CStr(cpf.Index)
                    nodFieldItem.Attributes.Append(xmlAtt)
                    xmlAtt = xdocUDF.CreateAttribute("fieldname")
                    xmlAtt.Value = cpf.FieldName
                    nodFieldItem.Attributes.Append(xmlAtt)
                    xmlAtt = xdocUDF.CreateAttribute("fieldformat")
                    xmlAtt.Value = CStr(cpf.FieldFormat)
                    nodFieldItem.Attributes.Append(xmlAtt)
                    If cpf.FieldFormat = CPFieldType.Code Then
                        nodFieldOption = xdocUDF.CreateElement("cpcode")
                        xmlAtt = xdocUDF.CreateAttribute("name")
                        xmlAtt.Value = CType(cpf.Item, CPCode).ItemName
                        nodFieldOption.Attributes.Append(xmlAtt)
                        xmlAtt = xdocUDF.CreateAttribute("caption")
                        xmlAtt.Value = CType(cpf.Item, CPCode).Caption
                        nodFieldOption.Attributes.Append(xmlAtt)
                        xmlAtt = xdocUDF.CreateAttribute("multiselect")
                        xmlAtt.Value = CStr(IIf(CType(cpf.Item, CPCode).MultiSelect, 1, 0))
                        nodFieldOption.Attributes.Append(xmlAtt)
                        xmlAtt = xdocUDF.CreateAttribute("entitybased")
                        xmlAtt.Value = CStr(IIf(CType(cpf.Item, CPCode).EntityBased, 1, 0))
                        nodFieldOption.Attributes.Append(xmlAtt)
                        xmlAtt = xdocUDF.CreateAttribute("conditional")
                        xmlAtt.Value = CStr(IIf(CType(cpf.Item, CPCode).Conditional, 1, 0))
                        nodFieldOption.Attributes.Append(xmlAtt)
                        'Add additional metadata information for the UDF fields
                        If withMetadata Then
                            xmlAtt = xdocUDF.CreateAttribute("mandatory")
                            xmlAtt.Value = CStr(IIf(CType(cpf.Item, CPCode).Mandatory, 1, 0))
                            nodFieldOption.Attributes.Append(xmlAtt)
                            xmlAtt = xdocUDF.CreateAttribute("noteditable")
                            xmlAtt.Value = CStr(IIf(CType(cpf.Item, CPCode).NotEditable, 1, 0))
                            nodFieldOption.Attributes.Append(xmlAtt)
                        End If
                        If CType(cpf.Item, CPCode).CodeItems.Count > 0 Then
                            For i = 0 To CType(cpf.Item, CPCode).CodeItems.Count - 1
                                nodCodeItem = xdocUDF.CreateElement("codeitem")
                                xmlAtt = xdocUDF.CreateAttribute("text")
                                xmlAtt.Value = CType(cpf.Item, CPCode).CodeItems(i).Text
                                nodCodeItem.Attributes.Append(xmlAtt)
                                xmlAtt = xdocUDF.CreateAttribute("value")
                                xmlAtt.Value = CType(cpf.Item, CPCode).CodeItems(i).Value
                                nodCodeItem.Attributes.Append(xmlAtt)
                                xmlAtt = xdocUDF.CreateAttribute("selected")
                                xmlAtt.Value = CStr(IIf(CType(cpf.Item, CPCode).CodeItems(i).Selected, 1, 0))
                                nodCodeItem.Attributes.Append(xmlAtt)
                                nodFieldOption.AppendChild(nodCodeItem)
                            Next
                        End If
                    Else
                        'Text or Number or Date
                        nodFieldOption = xdocUDF.CreateElement("cptext")
                        xmlAtt = xdocUDF.CreateAttribute("name")
                        xmlAtt.Value = CType(cpf.Item, CPText).ItemName
                        nodFieldOption.Attributes.Append(xmlAtt)
                        xmlAtt = xdocUDF.CreateAttribute("caption")
                        xmlAtt.Value = CType(cpf.Item, CPText).Caption
                        nodFieldOption.Attributes.Append(xmlAtt)
                        xmlAtt = xdocUDF.CreateAttribute("value")
                        xmlAtt.Value = CStr(CType(cpf.Item, CPText).Value)
                        nodFieldOption.Attributes.Append(xmlAtt)
                        If withMetadata Then
                            xmlAtt = xdocUDF.CreateAttribute("mandatory")
                            xmlAtt.Value = CStr(IIf(CType(cpf.Item, CPText).Mandatory, 1, 0))
                            nodFieldOption.Attributes.Append(xmlAtt)
                            xmlAtt = xdocUDF.CreateAttribute("maximum")
                            xmlAtt.Value = CStr(CType(cpf.Item, CPText).Maximum)
                            nodFieldOption.Attributes.Append(xmlAtt)
                            xmlAtt = xdocUDF.CreateAttribute("minimum")
                            xmlAtt.Value = CStr(CType(cpf.Item, CPText).Minimum)
                            nodFieldOption.Attributes.Append(xmlAtt)
                            xmlAtt = xdocUDF.CreateAttribute("noteditable")
                            xmlAtt.Value = CStr(IIf(CType(cpf.Item, CPText).notEditable, 1, 0))
                            nodFieldOption.Attributes.Append(xmlAtt)
                            xmlAtt = xdocUDF.CreateAttribute("lockedafterentry")
                            xmlAtt.Value = CStr(IIf(CType(cpf.Item, CPText).LockedAfterEntry, 1, 0))
                            nodFieldOption.Attributes.Append(xmlAtt)
                            xmlAtt = xdocUDF.CreateAttribute("duplicatecheck")
                            ' Every duplicate-check setting other than CPCheckType.No is written
                            ' as 1.
                            xmlAtt.Value = CStr(IIf(CType(cpf.Item, CPText).DuplicateCheck = CPCheckType.No, 0, 1))
                            nodFieldOption.Attributes.Append(xmlAtt)
                        End If
                    End If
                    nodFieldItem.AppendChild(nodFieldOption)
                    nodFields.AppendChild(nodFieldItem)
                Next
            End If

            'Reorder fielditem nodes by index.
            Dim tmpNode As XmlNode, nodeItem As XmlNode
            ' The fielditems are moved into a detached newNode element in sorted order.
            ' AppendChild of a node that is already in the document first removes it from its old
            ' parent, so each field appears once in the result.
            tmpNode = xdocUDF.CreateElement("newNode")
            Dim pathNav As XPath.XPathNavigator = xdocUDF.CreateNavigator()
            Dim pathExpr As XPath.XPathExpression = pathNav.Compile("root/udf/fields/fielditem")
            ' A numeric sort keeps index 10 after index 2, where a text sort would put "10" first.
            pathExpr.AddSort("@index", XPath.XmlSortOrder.Ascending, XPath.XmlCaseOrder.None, "", XPath.XmlDataType.Number)
            Dim resultItems As XPath.XPathNodeIterator = pathNav.Select(pathExpr)
            Dim sTmp As String

            While (resultItems.MoveNext())
                sTmp = resultItems.Current.GetAttribute("fieldname", resultItems.Current.NamespaceURI)
                nodeItem = xdocUDF.SelectSingleNode("//fielditem[@fieldname='" & sTmp & "']")
                If nodeItem IsNot Nothing Then
                    tmpNode.AppendChild(nodeItem)
                End If
            End While

            strReturn = tmpNode.InnerXml

            pathExpr = Nothing
            resultItems = Nothing
            tmpNode = Nothing
            nodeItem = Nothing
            'End of reorder fielditem node
        Catch ex As Exception
            strReturn = ""
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
            xdocUDF = Nothing
            nodFields = Nothing
            xmlAtt = Nothing
            nodFieldItem = Nothing
            nodFieldOption = Nothing
            nodCodeItem = Nothing
        End Try

        Return strReturn
    End Function

    ''' <summary>
    ''' Input and output are fielditem lists, and toXML uses this only for RetUserConfig. Unselected
    ''' codeitems are emptied with RemoveAll, which strips their attributes but leaves the element
    ''' in place, so a code field is dropped only when its cpcode has no codeitem elements at all. A
    ''' text field is dropped when its value is "".
    ''' </summary>
    Private Function removeEmptyNodes(sxmlUDF As String) As String
        'Return sxmlUDF only with data value populated. 
        'Will only apply to code or cptext element where the value=""
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Dim udfDoc As New XmlDocument()
        Dim fieldsNonde As XmlNode
        Dim fieldItems As XmlNodeList
        Dim strReturn As String = String.Empty
        Try
            If Len(sxmlUDF) > 0 Then
                udfDoc.LoadXml("<root><fields/></root>")
                fieldsNonde = udfDoc.SelectSingleNode("root/fields")
                fieldsNonde.InnerXml = sxmlUDF
                If fieldsNonde.HasChildNodes Then
                    fieldItems = udfDoc.SelectNodes("//codeitem[@selected!='1']")
                    Dim iI As Integer
                    If fieldItems IsNot Nothing Then
                        For iI = fieldItems.Count - 1 To 0 Step -1
                            fieldItems.Item(iI).RemoveAll()
                        Next
                    End If
                    ' Walking backwards keeps the indexes of nodes not yet visited valid while
                    ' siblings are removed.
                    For iI = fieldsNonde.ChildNodes.Count - 1 To 0 Step -1
                        If fieldsNonde.ChildNodes(iI).Attributes("fieldformat").Value = "1" Then
                            'Code
                            If Not fieldsNonde.ChildNodes(iI).ChildNodes(0).HasChildNodes Then
                                fieldsNonde.RemoveChild(fieldsNonde.ChildNodes(iI))
                            End If
                        ElseIf fieldsNonde.ChildNodes(iI).ChildNodes(0).Attributes("value").Value = "" Then
                            fieldsNonde.RemoveChild(fieldsNonde.ChildNodes(iI))
                        End If
                    Next
                    strReturn = fieldsNonde.InnerXml
                End If
            End If
            udfDoc.RemoveAll()
        Catch ex As Exception
            strReturn = String.Empty
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
            udfDoc = Nothing
            fieldsNonde = Nothing
            fieldItems = Nothing
        End Try
        Return strReturn
    End Function

    ''' <summary>
    ''' XmlDoc is a UDF document from toXML; defaults are written into it and getStructure reads
    ''' them back. The default column is picked by FieldFormat: UDFCode, UDFNumber, UDFDate or
    ''' UDFText, and rows with an empty default are skipped. The result is 0 after the rows are
    ''' applied, and -77 after an exception.
    ''' </summary>
    Private Function SetDefaultValues(ByRef XmlDoc As XmlDocument) As Integer
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Dim selectCodeItem As XmlNode
        Dim defaultCodeItem As XmlNode
        Dim newDefaultElement As XmlElement
        Dim copyAttibute As XmlAttribute
        Dim i As Integer
        Dim dt As DataSet = Nothing
        Dim sDeafultValue As String = String.Empty
        Dim sEntity As String = String.Empty
        Dim fielditemName As String = String.Empty
        Dim fielditemCode As String = String.Empty
        Try

            If Not XmlDoc.SelectSingleNode("//udf/entity") Is Nothing Then
                sEntity = Trim(XmlDoc.SelectSingleNode("//udf/entity").InnerText)
            End If
            dt = getDefaultValues()
            If Not dt Is Nothing AndAlso dt.Tables.Count > 0 Then
                For i = 0 To dt.Tables(0).Rows.Count - 1
                    With dt.Tables(0)
                        Select Case .Rows(i)("FieldFormat").ToString
                            Case "1"
                                sDeafultValue = .Rows(i)("UDFCode").ToString
                            Case "3"
                                sDeafultValue = .Rows(i)("UDFNumber").ToString
                            Case "4"
                                sDeafultValue = .Rows(i)("UDFDate").ToString
                            Case Else
                                sDeafultValue = .Rows(i)("UDFText").ToString
                        End Select
                        If sDeafultValue <> "" Then


                            ' The entity text is "TaskAssignment" for entity 6, but its field
                            ' names carry the shorter prefix "Task".
                            If sEntity = "TaskAssignment" Then
                                sEntity = "Task"
                            End If
                            ' ItemName carries the entity prefix, which is cut off to match the
                            ' cpcode or cptext name. For example "EngagementCode1" with entity
                            ' "Engagement" becomes "Code1". A name shorter than the prefix makes
                            ' Substring throw, and the function returns -77.
                            fielditemName = .Rows(i)("ItemName").Substring((sEntity.Length))
                            ' The third column of the row is used as the code item's text.
                            fielditemCode = .Rows(i)(2).ToString
                            If .Rows(i)("FieldFormat").ToString = "1" Then
                                'Code item
                                selectCodeItem = XmlDoc.SelectSingleNode("//udf/fields/fielditem/cpcode[@name='" & fielditemName & "']")
                                If Not selectCodeItem Is Nothing Then
                                    ' A codeitem with text or value that is not marked defaulted
                                    ' means the field already has a value, so the default is
                                    ' skipped. Otherwise a blank codeitem is filled with the
                                    ' default, selected and marked defaulted=1, and when there is
                                    ' none a new codeitem is appended with those attributes.
                                    defaultCodeItem = XmlDoc.SelectSingleNode("//udf/fields/fielditem/cpcode/codeitem[../@name=" & """" & fielditemName & """" & " and (@text!=" & """""" & " or @value!=" & """""" & ") and not(@defaulted)]")
                                    If defaultCodeItem Is Nothing Then
                                        '26116-[Regression - UDF Config] Every time UDF sync up
                                        defaultCodeItem = XmlDoc.SelectSingleNode("//udf/fields/fielditem/cpcode/codeitem[../@name=" & """" & fielditemName & """" & " and (@text=" & """""" & " and @value=" & """""" & ")]")
                                        If defaultCodeItem Is Nothing Then
                                            newDefaultElement = XmlDoc.CreateElement("codeitem")
                                            newDefaultElement.SetAttribute("text", .Rows(i)(2).ToString)
                                            newDefaultElement.SetAttribute("value", sDeafultValue)
                                            newDefaultElement.SetAttribute("selected", "1")
                                            newDefaultElement.SetAttribute("defaulted", "1")
                                            selectCodeItem.AppendChild(newDefaultElement)
                                        Else
                                            If defaultCodeItem.Attributes("value").Value = "" Then
                                                defaultCodeItem.Attributes("value").Value = sDeafultValue
                                                defaultCodeItem.Attributes("selected").Value = CStr(1)
                                                copyAttibute = XmlDoc.CreateAttribute("defaulted")
                                                copyAttibute.Value = "1"
                                                defaultCodeItem.Attributes.Append(copyAttibute)
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                selectCodeItem = XmlDoc.SelectSingleNode("//udf/fields/fielditem/cptext[@name='" & fielditemName & "']")
                                If Not selectCodeItem Is Nothing Then
                                    ' Text defaults fill only empty values, so a value already in
                                    ' the document wins.
                                    If selectCodeItem.Attributes("value").Value = "" Then
                                        selectCodeItem.Attributes("value").Value = sDeafultValue
                                    End If
                                End If
                            End If
                        End If

                    End With
                Next
                SetDefaultValues = 0
            End If
            If dt IsNot Nothing Then
                dt.Dispose()
            End If

        Catch ex As Exception
            SetDefaultValues = -77
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' The result is -7 for empty input, 0 after the fields are applied, and -1 after an exception.
    ''' The incoming fielditems are applied to a _Fields that GetUDF rebuilds as a side effect, so
    ''' fields absent from the input keep the defaults and options GetUDF loaded.
    ''' </summary>
    Private Function getFieldsFromXML(xmlUDF As String) As Integer
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        'Retrieve field and codeoption info from xmlUDF 
        Dim xdocCPField As New XmlDocument
        Dim fieldItems As XmlNodeList
        Dim cpc As CPCode
        Dim cItem As CodeItem
        Dim udfTemplate As String = String.Empty
        Try
            getFieldsFromXML = -7 'Invalid XML.
            If Len(xmlUDF) > 0 Then
                xdocCPField.LoadXml(xmlUDF)
                'Verify codeoptions values.
                validateCodeOptions(xmlUDF)
                ' With no action element the structure is rebuilt with RetDefault, and with action
                ' "create" with RetNewDefValues. Any other action text leaves udfTemplate empty
                ' and records -77.
                If xdocCPField.SelectSingleNode("//action") Is Nothing Then
                    udfTemplate = GetUDF(CPUDFReturnType.RetDefault)
                Else
                    If xdocCPField.SelectSingleNode("//action").InnerText = "create" Then
                        udfTemplate = GetUDF(CPUDFReturnType.RetNewDefValues)
                    End If
                End If
                If Len(udfTemplate) = 0 Then
                    clEx.SetError(-77, "Get UDF structure failed.", True, "")
                End If
                fieldItems = xdocCPField.SelectNodes("//fielditem")
                Dim iI As Integer, strFieldName As String
                If Not fieldItems Is Nothing AndAlso fieldItems.Count > 0 Then
                    For iI = 0 To fieldItems.Count - 1
                        ' Fielditems without children carry no value and are skipped.
                        If fieldItems(iI).HasChildNodes = True Then
                            'Add only udf fields has values.
                            strFieldName = fieldItems(iI).Attributes("fieldname").Value
                            If _Fields.ContainsKey(strFieldName) = False Then clEx.SetError(-12, "FieldItem [" & strFieldName & "] does not exist.", True, "")
                            If _Fields(strFieldName).FieldFormat = CPFieldType.Code Then
                                cpc = _Fields(strFieldName).Item
                                'Code field
                                If fieldItems(iI).FirstChild.HasChildNodes = True Then
                                    Dim optionNodes As XmlNodeList = fieldItems(iI).FirstChild.ChildNodes
                                    Dim i As Integer
                                    'Select the value
                                    If cpc.CodeItems.Count > 0 Then
                                        For i = 0 To fieldItems(iI).FirstChild.ChildNodes.Count - 1
                                            'Set any matching codeitem selected to true.
                                            For Each cItem In cpc.CodeItems

                                                If COMUtility.ValidatedId(cItem.Value, True, False) = COMUtility.ValidatedId(fieldItems(iI).FirstChild.ChildNodes(i).Attributes("value").Value, True, False) Then
                                                    ' Selected changes only when the attribute is
                                                    ' present and non-empty; CBool turns "1" into True
                                                    ' and "0" into False.
                                                    If Not fieldItems(iI).FirstChild.ChildNodes(i).Attributes("selected") Is Nothing AndAlso Len((fieldItems(iI).FirstChild.ChildNodes(i).Attributes("selected").Value.ToString)) > 0 Then
                                                        cItem.Selected = CBool(fieldItems(iI).FirstChild.ChildNodes(i).Attributes("selected").Value)
                                                    End If
                                                    Exit For
                                                End If
                                            Next
                                        Next
                                    Else
                                        ' Without loaded options, each incoming codeitem is copied
                                        ' as a new item with its own text, value and selected
                                        ' flag.
                                        For i = 0 To fieldItems(iI).FirstChild.ChildNodes.Count - 1
                                            cItem = New CodeItem()
                                            cItem.Text = fieldItems(iI).FirstChild.ChildNodes(i).Attributes("text").Value
                                            cItem.Value = fieldItems(iI).FirstChild.ChildNodes(i).Attributes("value").Value
                                            If Not fieldItems(iI).FirstChild.ChildNodes(i).Attributes("selected") Is Nothing AndAlso Len((fieldItems(iI).FirstChild.ChildNodes(i).Attributes("selected").Value.ToString)) > 0 Then
                                                cItem.Selected = CBool(fieldItems(iI).FirstChild.ChildNodes(i).Attributes("selected").Value)
                                            End If
                                            cpc.CodeItems.Add(cItem)
                                        Next
                                    End If
                                End If
                            Else
                                'Text field
                                CType(_Fields(strFieldName).Item, CPText).Value = fieldItems(iI).FirstChild.Attributes("value").Value
                            End If
                        End If
                    Next
                End If
                getFieldsFromXML = 0
            End If
        Catch ex As Exception
            getFieldsFromXML = -1
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
            xdocCPField = Nothing
            fieldItems = Nothing
            cpc = Nothing
            cItem = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills UDFTEMPLATE with the identity and the fielditems. For entity 6 the entity text is
    ''' "TaskAssignment". The entityid element is left out for RetNewEmptyValues and RetDefault, so
    ''' new-record output carries no id. RetUserConfig gets fields without metadata, reduced by
    ''' removeEmptyNodes; every other option gets fields with metadata. A failure returns "".
    ''' </summary>
    Private Function toXML(Optional retOption As CPUDFReturnType = CPUDFReturnType.RetValues) As String
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Dim xdocUDF As New XmlDocument, nodReturn As XmlNode, strReturn As String
        Try
            xdocUDF.LoadXml(UDFTEMPLATE)
            'Set entity node
            If _Entity > 0 Then
                nodReturn = xdocUDF.SelectSingleNode("//entity")
                If Not nodReturn Is Nothing Then
                    If _Entity = 6 Then
                        nodReturn.InnerText = "TaskAssignment"
                    Else
                        nodReturn.InnerText = _EntityAlias
                    End If
                End If
            End If
            If Len(_EntityId) > 0 And retOption <> CPUDFReturnType.RetNewEmptyValues And retOption <> CPUDFReturnType.RetDefault Then
                nodReturn = xdocUDF.SelectSingleNode("//entityid")
                If Not nodReturn Is Nothing Then nodReturn.InnerText = COMUtility.FormatGuid(_EntityId, True)
            End If
            nodReturn = xdocUDF.SelectSingleNode("//additionalid")
            If Not nodReturn Is Nothing Then
                '23427 BTS03814 - UDF(Config)-exception is displayed in API test when UDFConditionField table is empty
                If Len(_AdditionalActual) > 0 Then
                    nodReturn.Attributes("actual").Value = _AdditionalActual
                End If
                If Len(_AdditionalId) > 0 Then
                    ' Request ids are written as stored text; the others pass through FormatGuid.
                    If _Entity = CPEntity.Request Then
                        nodReturn.InnerText = _AdditionalId
                    Else
                        nodReturn.InnerText = COMUtility.FormatGuid(_AdditionalId, True)
                    End If
                End If
            End If

            If Len(_ResourceId) > 0 Then
                nodReturn = xdocUDF.SelectSingleNode("//resourceid")
                If Not nodReturn Is Nothing Then nodReturn.InnerText = COMUtility.FormatGuid(_ResourceId, True)
            End If
            nodReturn = xdocUDF.SelectSingleNode("//fields")
            Dim strTmp As String
            If retOption = CPUDFReturnType.RetUserConfig Then
                strTmp = fieldsToXML(False)
            Else
                strTmp = fieldsToXML(True)
            End If

            ' An empty field list leaves the fields element of the template empty.
            If Len(strTmp) > 0 Then
                If retOption = CPUDFReturnType.RetUserConfig Then strTmp = removeEmptyNodes(strTmp)
                nodReturn.InnerXml = strTmp
            End If
            strReturn = xdocUDF.OuterXml
        Catch ex As Exception
            strReturn = ""
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
            xdocUDF = Nothing
            nodReturn = Nothing
        End Try
        Return strReturn
    End Function

    ''' <summary>
    ''' ProcessXml returns error text, empty on success. A failure gives -1 with that text; an
    ''' exception also gives -1. On success the formula procedures run, and then the entity's row is
    ''' stamped with UpdatedBy and UpdatedOn. The stamp runs whatever the calculation returned,
    ''' while the return value is that calculation result.
    ''' </summary>
    Private Function saveByXML(sXML As String) As Integer
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        saveByXML = -9
        Try
            Dim strErrors As String
            Dim xeUDF As XElement = XElement.Parse(sXML)
            Dim udf As New BusinessServices.ConfigurableFields.DataController.UDFDataTransport(xeUDF)
            'Start api save stage.
            strErrors = udf.ProcessXml()
            Dim clLU As New ApiLookup
            clLU.CPConnection = mCPCon
            Dim params As New ArrayList
            If strErrors <> "" Then
                saveByXML = -1
                clEx.SetError(saveByXML, "Save UDF is failed. Error details: " & strErrors, True, "")
            Else
                saveByXML = 0
                clEx.SetLogs(CPLogLevelType.NORMAL, "Save UDF success.", "")
                'Stage 2. Run calculation and validate formulas
                saveByXML = updateCalculatedFields()
                If saveByXML = 0 Then
                    clEx.SetLogs(CPLogLevelType.NORMAL, "Update UDF calculate fields success.", "")
                Else
                    clEx.SetLogs(CPLogLevelType.NORMAL, CStr(saveByXML), "Update UDF calculate fields failed, error number:")
                End If
                Dim sSQL As String
                ' Table and key column are taken from the alias: "Engagement" gives UPDATE
                ' Engagement ... WHERE EngagementId = ?, and the parameter name becomes
                ' @EngagementId.
                sSQL = String.Format("UPDATE {0} SET UpdatedBy = ?, UpdatedOn = GetDate() WHERE {1}Id = ?", _EntityAlias, _EntityAlias)
                params.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, COMUtility.String2Guid(Me.ResourceId, False)))
                params.Add(New CPDBParameter(String.Format("@{0}Id", _EntityAlias), DbType.Guid, COMUtility.String2Guid(Me.EntityId, False)))
                clLU.executeNonQuery(sSQL, params, CommandType.Text)
            End If
            clLU.Dispose()
            params = Nothing
        Catch ex As Exception
            saveByXML = -1
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
    End Function

    Private Function getTextValues() As DataSet
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Dim dsReturn As New DataSet
        Try
            If COMUtility.IsValidId(_EntityId, False) Then
                Dim sSQL As String
                Dim params As New ArrayList
                Dim clLU As New ApiLookup
                clLU.CPConnection = mCPCon
                sSQL = "SELECT ItemName, UDFText, UDFNumber, UDFDate, FieldFormat FROM dbo.FT_GetUDFValues(?,?) WHERE FieldFormat<>1"
                If _Entity = 6 Then
                    params.Add(New CPDBParameter("@Entity", DbType.String, "TaskAssignment"))
                Else
                    params.Add(New CPDBParameter("@Entity", DbType.String, _EntityAlias))
                End If
                params.Add(New CPDBParameter("@EntityId", DbType.Guid, COMUtility.String2Guid(_EntityId, True)))
                dsReturn = clLU.executeDataSet(sSQL, params, CommandType.Text)
                If dsReturn Is Nothing Then
                    clEx.CopyError(clLU.CPException, True)
                End If
                clLU.Dispose()
                params = Nothing
            End If
        Catch ex As Exception
            If Not dsReturn Is Nothing Then
                dsReturn.Dispose()
            End If
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
        clEx.Dispose()
        Return dsReturn
    End Function
    Private Function getCodeValues() As DataSet
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Dim dsReturn As New DataSet
        Try
            If COMUtility.IsValidId(_EntityId, False) Then
                Dim sSQL As String
                Dim params As New ArrayList
                Dim clLU As New ApiLookup
                clLU.CPConnection = mCPCon
                sSQL = "SELECT ItemName, UDFCode FROM dbo.FT_GetUDFValues(?,?) WHERE FieldFormat=1"
                If _Entity = 6 Then
                    params.Add(New CPDBParameter("@Entity", DbType.String, "TaskAssignment"))
                Else
                    params.Add(New CPDBParameter("@Entity", DbType.String, _EntityAlias))
                End If
                params.Add(New CPDBParameter("@EntityId", DbType.Guid, COMUtility.String2Guid(_EntityId, True)))
                dsReturn = clLU.executeDataSet(sSQL, params, CommandType.Text)
                If dsReturn Is Nothing Then
                    clEx.CopyError(clLU.CPException, True)
                End If
                clLU.Dispose()
                params = Nothing
            End If
        Catch ex As Exception
            If Not dsReturn Is Nothing Then
                dsReturn.Dispose()
            End If
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
        clEx.Dispose()
        Return dsReturn
    End Function

    ''' <summary>
    ''' Runs only when fieldsToSaveXML is asked to validate. A single-select code field records -57
    ''' for each selected item beyond the first, so three selections give two errors. Non-empty
    ''' numeric and date values are checked with IsNumeric and IsDate, and empty values are skipped.
    ''' </summary>
    Private Sub validateFormat()
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Try
            If Not _Fields Is Nothing AndAlso _Fields.Count > 0 Then
                Dim cpf As CPFieldItem
                Dim dicEntry As KeyValuePair(Of String, Albezo.CommonServices.DataTypes.CPFieldItem)
                For Each dicEntry In _Fields
                    cpf = dicEntry.Value
                    If Not cpf.Item Is Nothing Then
                        Select Case cpf.FieldFormat
                            Case CPFieldType.Code
                                Dim cpc As CPCode = CType(cpf.Item, CPCode)
                                If cpc.MultiSelect = False And cpc.CodeItems.Count > 0 Then
                                    Dim iSeleted As Integer = 0, cItem As CodeItem
                                    For Each cItem In cpc.CodeItems
                                        If cItem.Selected Then
                                            iSeleted = iSeleted + 1
                                            If iSeleted > 1 Then
                                                clEx.SetError(-57, cpf.FieldName & " is not multi-selected field.", True, "")
                                            End If
                                        End If
                                    Next
                                End If
                            Case Else
                                Dim cpt As CPText = CType(cpf.Item, CPText)
                                If Not cpt.Value Is Nothing AndAlso Len(cpt.Value) > 0 Then
                                    If cpf.FieldFormat = CPFieldType.Numeric Then
                                        If Not IsNumeric(cpt.Value) Then
                                            clEx.SetError(-57, cpf.FieldName & " is not Numeric.", True, "")
                                            ' This length check runs inside the branch for values
                                            ' that failed IsNumeric.
                                            If Not COMUtility.ValidateNumeric(cpt.Value, 1000000000000000000000000D) Then
                                                clEx.SetError(-57, cpf.FieldName & " exceeds the maximum length.", True, "")
                                            End If
                                        End If
                                    ElseIf cpf.FieldFormat = CPFieldType.DateTime Then
                                        If Not IsDate(cpt.Value) Then
                                            clEx.SetError(-57, cpf.FieldName & " is not Date.", True, "")
                                        End If
                                    End If
                                End If
                        End Select
                    End If
                Next
            End If
        Catch ex As Exception
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
        clEx.Dispose()
    End Sub


    Private Function checkMandatoryFields() As CPLogs
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Dim retCPLogs As New CPLogs()
        Try
            Dim dicEntry As KeyValuePair(Of String, Albezo.CommonServices.DataTypes.CPFieldItem)
            Dim cpf As CPFieldItem
            For Each dicEntry In _Fields
                cpf = dicEntry.Value
                Select Case cpf.FieldFormat
                    Case CPFieldType.UnKnown
                        'Do nothing
                    Case CPFieldType.Code
                        If CType(cpf.Item, CPCode).Mandatory Then
                            clEx.SetError(-80, "", False, "[" & cpf.FieldName & "]")
                        End If
                    Case Else
                        If CType(cpf.Item, CPText).Mandatory Then
                            clEx.SetError(-80, "", False, "[" & cpf.FieldName & "]")
                        End If
                End Select
            Next
            If clEx.Warnings.Count > 0 Then retCPLogs = clEx.Warnings
        Catch ex As Exception
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
        clEx = Nothing
        Return retCPLogs
    End Function


    ''' <summary>
    ''' Sends the current _Fields as a "validate" request, without format checks, and maps each
    ''' violation of severity Error to a code: Mandatory -80, BoundsCheck -1900, Duplicate -85,
    ''' Noteditable -87, and Invalidformat -58 for numbers or -59 for dates. Each code is recorded
    ''' with the violating id as detail. When any was recorded, the warnings are copied into the
    ''' logs and -89 is added and returned. Empty error text, or only non-error violations, returns
    ''' 0.
    ''' </summary>
    Private Function validateMetadata() As Integer
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Dim iReturn As Integer = 0
        Dim strErrXml As String = String.Empty, strXml As String = String.Empty
        Try
            'Stage 1: @check fields metadata using Data layer.
            Dim xeUDF As XElement = XElement.Parse(fieldsToSaveXML("validate", False))
            Dim udf As New BusinessServices.ConfigurableFields.DataController.UDFDataTransport(xeUDF)
            'Start api save stage.
            strErrXml = udf.ProcessXml()
            If strErrXml <> "" Then
                Dim items As IEnumerable
                items = From itemViolation In XElement.Parse(strErrXml).Elements("violation")
                        Select itemViolation
                For Each itemViolation As XElement In items
                    ' Comparing the attribute through its string conversion turns a missing
                    ' severity into Nothing, which never equals "Error", so such violations are
                    ' ignored.
                    If itemViolation.Attribute("severity") = "Error" Then
                        Select Case itemViolation.Attribute("type").Value
                            Case "Mandatory"
                                clEx.SetError(-80, "", False, itemViolation.Attribute("id").Value)
                            Case "BoundsCheck"
                                clEx.SetError(-1900, "", False, itemViolation.Attribute("id").Value)
                            Case "Duplicate"
                                clEx.SetError(-85, "", False, itemViolation.Attribute("id").Value)
                            Case "Noteditable"
                                clEx.SetError(-87, "", False, itemViolation.Attribute("id").Value)
                            Case "Invalidformat"
                                If itemViolation.Attribute("type").Value = "Invalidformat" Then
                                    If itemViolation.Attribute("fieldformat").Value = "3" Then 'Number
                                        clEx.SetError(-58, "", False, itemViolation.Attribute("id").Value)
                                    ElseIf itemViolation.Attribute("fieldformat").Value = "4" Then 'Date
                                        clEx.SetError(-59, "", False, itemViolation.Attribute("id").Value)
                                    End If
                                End If
                        End Select
                    End If
                Next

                If clEx.HasError() Then
                    Dim ii As Int16
                    For ii = 0 To clEx.Warnings.Count - 1
                        clEx.AddLog(clEx.Warnings.Item(ii))
                    Next
                    clEx.SetError(-89, "", False, "")
                    iReturn = -89
                Else
                    clEx.SetLogs(CPLogLevelType.NORMAL, "Validate UDF Metadata successfully.", "")
                    iReturn = 0
                End If
            End If
        Catch ex As Exception
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
        clEx = Nothing
        Return iReturn
    End Function


    ''' <summary>
    ''' ValidateFormulas runs for the whole entity first, and UpdateUDFCalculationField then runs
    ''' for this record; Engagement adds its billing office to both calls. The counts returned by
    ''' the calls are only logged, and reaching the end returns 0.
    ''' </summary>
    Private Function updateCalculatedFields() As Integer
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Try
            Dim clLU As New ApiLookup()
            clLU.CPConnection = mCPCon
            Dim params As New ArrayList
            If _Entity = 6 Then
                params.Add(New CPDBParameter("@sEntity", DbType.String, "TaskAssignment"))
            Else
                params.Add(New CPDBParameter("@sEntity", DbType.String, _EntityAlias))
            End If
            If _Entity = CPEntity.Engagement Then
                params.Add(New CPDBParameter("@sBillingOfficeId", DbType.Guid, COMUtility.String2Guid(_AdditionalId, False)))
            End If
            updateCalculatedFields = clLU.executeNonQuery("ValidateFormulas", params, CommandType.StoredProcedure)
            clEx.SetLogs(CPLogLevelType.FunctionReturn, CStr(updateCalculatedFields), "Run Validate Formulas returning:")
            params = New ArrayList
            If _Entity = 6 Then
                params.Add(New CPDBParameter("@sEntity", DbType.String, "TaskAssignment"))
            Else
                params.Add(New CPDBParameter("@sEntity", DbType.String, _EntityAlias))
            End If
            params.Add(New CPDBParameter("@sEntityId", DbType.Guid, COMUtility.String2Guid(_EntityId, False)))
            If _Entity = CPEntity.Engagement Then
                params.Add(New CPDBParameter("@sBillingOfficeId", DbType.Guid, COMUtility.String2Guid(_AdditionalId, False)))
            End If
            updateCalculatedFields = clLU.executeNonQuery("dbo.UpdateUDFCalculationField", params, CommandType.StoredProcedure)
            clEx.SetLogs(CPLogLevelType.FunctionReturn, CStr(updateCalculatedFields), "Run Update Calculation returning:")
            params.Clear()
            params = Nothing
            updateCalculatedFields = 0
        Catch ex As Exception
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The name must start with "code" in any case, and every lowercase "code" is then replaced by
    ''' "Code": "code1" becomes "Code1", which callers prefix with the alias, as in
    ''' "EngagementCode1". The replacement is case-sensitive, so "CODE1" stays as it is.
    ''' </summary>
    Private Function validateCodeName(codeName As String) As String
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())

        If Len(codeName) = 0 OrElse codeName.ToLower.IndexOf("code") <> 0 Then
            clEx.SetError(-7, "[codeName]", True, "")
        End If
        Return codeName.Replace("code", "Code")
    End Function

    ''' <summary>
    ''' The whole UDF XML goes to API_ValidateUDFCodeOptions, whose first cell lists the unknown
    ''' option ids. A non-empty list returns -56 and records the error under the negated number 56.
    ''' An exception returns -1, and with no rows the result stays the Integer default 0.
    ''' </summary>
    Private Function validateCodeOptions(ByVal xmlUDF As String) As Integer
        Dim clEx As ApiException = mCPEx.Clone
        clEx.SetSource(New StackFrame())
        Dim clLu As New ApiLookup
        Dim strErrIds As String = String.Empty
        Dim params As ArrayList
        Dim ds As DataSet
        Try
            clLu.CPConnection = mCPCon
            params = New ArrayList
            params.Add(New CPDBParameter("@xmlUDF", DbType.String, xmlUDF))
            ds = clLu.executeDataSet("API_ValidateUDFCodeOptions", params, CommandType.StoredProcedure)
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                strErrIds = ds.Tables(0).Rows(0).Item(0)
            End If

            If strErrIds <> String.Empty Then
                validateCodeOptions = -56
                clEx.SetError(-validateCodeOptions, "The following options does not exist:" & strErrIds, False, "")
            End If
            params.Clear()
            params = Nothing
        Catch ex As Exception
            validateCodeOptions = -1
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
            clLu = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds _Fields from the field attributes (codes first, then texts) and fills the values
    ''' retOption asks for: none for a new empty record, the system defaults for RetDefault and
    ''' RetNewDefValues, else the stored values of the entity id read through the data layer.
    ''' Returns 0, or the number of the step that failed.
    ''' </summary>
    Private Function getStructure(retOption As CPUDFReturnType) As Integer
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Dim iReturn As Integer = -77
        Try
            ' _Fields is replaced before any query, so on failure the caller is left with an empty
            ' or partly filled dictionary, never the old one.
            _Fields = New CPFields
            Dim ds As DataSet, dsFlag As DataSet = Nothing
            Dim cpf As CPFieldItem, cpc As CPCode, cpt As CPText
            Dim i As Integer, index As Integer = 0
            ' Entity 6 skips the condition query, so its code fields are never marked Conditional.
            If _Entity <> 6 Then dsFlag = getConditionalFlag()
            ds = getFieldAttributes("Code")
            For i = 0 To ds.Tables(0).Rows.Count - 1
                With ds.Tables(0).Rows(i)
                    ' Unused rows are skipped without taking an index, so indexes stay contiguous:
                    ' code fields come first, numbered from 0, and text fields continue after
                    ' them. For example three code rows with one unused give 0 and 1, and the
                    ' first text field gets 2.
                    If CBool(.Item("UnUsed")) Then Continue For
                    cpf = New CPFieldItem
                    cpf.Index = index
                    cpf.FieldName = CStr(.Item("Item"))
                    cpf.FieldFormat = CPFieldType.Code
                    cpc = New CPCode
                    cpc.Caption = CStr(.Item("Caption"))
                    cpc.EntityBased = CBool(.Item("EntityBased"))
                    cpc.FieldFormat = CPFieldType.Code
                    cpc.FieldName = cpf.FieldName
                    cpc.ItemName = CStr(.Item("Field"))
                    cpc.MultiSelect = CBool(.Item("Multiple"))
                    cpc.LockedAfterEntry = CBool(.Item("LockedAfterEntry"))
                    ' A field is mandatory when any of its flags is set, and the engagement flag
                    ' counts only for the Engagement entity.
                    cpc.Mandatory = CBool(.Item("Mandatory")) Or CBool(.Item("SystemMandatory")) Or
                        (_Entity = CPEntity.Engagement AndAlso CBool(.Item("EngagementMandatory")))
                    cpc.NotEditable = CBool(.Item("NotEditable"))
                    If dsFlag IsNot Nothing AndAlso dsFlag.Tables.Count > 0 Then
                        ' Apostrophes are doubled for the DataTable filter, so an item named
                        ' O'Brien is matched as 'O''Brien'.
                        cpc.Conditional = dsFlag.Tables(0).Select("Field = '" & cpc.ItemName.Replace("'", "''") & "'").Length > 0
                    End If
                    cpf.Item = cpc
                    _Fields.Add(cpf.FieldName, cpf)
                    index += 1
                End With
            Next
            ds = getFieldAttributes("Text")
            For i = 0 To ds.Tables(0).Rows.Count - 1
                With ds.Tables(0).Rows(i)
                    If CBool(.Item("UnUsed")) Then Continue For
                    cpf = New CPFieldItem
                    cpf.Index = index
                    cpf.FieldName = CStr(.Item("Item"))
                    Select Case .Item("FieldFormat").ToString
                        Case "3"
                            cpf.FieldFormat = CPFieldType.Numeric
                        Case "4"
                            cpf.FieldFormat = CPFieldType.DateTime
                        Case Else
                            cpf.FieldFormat = CPFieldType.Text
                    End Select
                    cpt = New CPText
                    cpt.Caption = CStr(.Item("Caption"))
                    cpt.FieldFormat = CByte(.Item("FieldFormat"))
                    cpt.FieldName = cpf.FieldName
                    cpt.ItemName = CStr(.Item("Field"))
                    cpt.DuplicateCheck = CByte(CBool(.Item("DuplicateCheck")))
                    cpt.LockedAfterEntry = CBool(.Item("LockedAfterEntry"))
                    cpt.Mandatory = CBool(.Item("Mandatory")) Or CBool(.Item("SystemMandatory")) Or
                        (_Entity = CPEntity.Engagement AndAlso CBool(.Item("EngagementMandatory")))
                    cpt.Maximum = CDbl(.Item("Maximum"))
                    cpt.Minimum = CDbl(.Item("Minimum"))
                    cpt.notEditable = CBool(.Item("NotEditable"))
                    cpt.Calculation = CBool(.Item("Calculation"))
                    cpf.Item = cpt
                    _Fields.Add(cpf.FieldName, cpf)
                    index += 1
                End With
            Next
            clEx.SetLogs(CPLogLevelType.DetailLogs, CStr(_Fields.Count), "UDF fields count=")
            iReturn = 0
            Select Case retOption
                Case CPUDFReturnType.RetNewEmptyValues, CPUDFReturnType.URTmetaFields, CPUDFReturnType.URTmetaOptions
                    'Structure only.
                Case CPUDFReturnType.RetDefault, CPUDFReturnType.RetNewDefValues
                    ' The system defaults are put into the udf document and read back from its
                    ' selected code items and text values.
                    Dim xdocUDF As New XmlDocument
                    ' The document comes from toXML with the same option, so for RetDefault and
                    ' RetNewDefValues it carries no entity id.
                    xdocUDF.LoadXml(toXML(retOption))
                    If SetDefaultValues(xdocUDF) = 0 Then
                        For Each nodItem As XmlNode In xdocUDF.SelectNodes("//fielditem")
                            Dim xeValues As New XElement("values")
                            ' The union returns the selected codeitems of a code field, or the
                            ' cptext node when it has a value.
                            For Each nodValue As XmlNode In nodItem.SelectNodes("cpcode/codeitem[@selected='1'] | cptext[@value!='']")
                                If nodValue.Name = "codeitem" Then
                                    xeValues.Add(New XElement("value", New XAttribute("key", nodValue.Attributes("value").Value), nodValue.Attributes("text").Value))
                                Else
                                    xeValues.Add(New XElement("value", nodValue.Attributes("value").Value))
                                End If
                            Next
                            iReturn = assignValues(nodItem.Attributes("fieldname").Value, nodItem.Attributes("fieldformat").Value, New XElement("fielditem", xeValues))
                            ' The loop stops at the first field that fails to take its values, and
                            ' that code becomes the result.
                            If iReturn <> 0 Then Exit For
                        Next
                    End If
                Case Else
                    ' Stored values come from the data layer: one field element per field, code
                    ' values as value elements with a key, other values as the element's text.
                    If COMUtility.IsValidId(_EntityId, False) Then
                        Dim udf As New BusinessServices.ConfigurableFields.DataController.UDFDataTransport(newProcessXML("get"))
                        For Each xeField As XElement In XElement.Parse(udf.ProcessXml()).Descendants("field")
                            Dim xeValues As New XElement("values")
                            ' Code fields pass on their value elements with the key attribute as
                            ' they are; other formats wrap the field text in one value element, or
                            ' none when it is empty.
                            If xeField.Attribute("format").Value = "1" Then
                                xeValues.Add(xeField.Elements("value"))
                            ElseIf xeField.Value <> "" Then
                                xeValues.Add(New XElement("value", xeField.Value))
                            End If
                            iReturn = assignValues(xeField.Attribute("item").Value, xeField.Attribute("format").Value, New XElement("field", xeValues))
                            If iReturn <> 0 Then Exit For
                        Next
                    End If
            End Select
            ' Only the text attribute set is disposed here; the code attribute set is released
            ' with its reference.
            ds.Dispose()
        Catch ex As Exception
            iReturn = -1
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
        Return iReturn
    End Function

    ''' <summary>
    ''' The data layer request for this record: PROCESSXMLTEMPLATE with the action param and the
    ''' entity, record, resource, company-profile and culture properties set.
    ''' </summary>
    Private Function newProcessXML(action As String) As XElement
        ' Everything left unset keeps its template value, including the numeric Entity property,
        ' which stays "0"; the entity is named through EntityName only.
        Dim xeProcess As XElement = XElement.Parse(PROCESSXMLTEMPLATE)
        Dim culture As System.Globalization.CultureInfo
        ' The culture decides LCID and LocaleName: "fr-FR" gives LCID 1036 and LocaleName "fr-FR".
        If mClientCulture = "" Then
            culture = System.Threading.Thread.CurrentThread.CurrentCulture
        Else
            culture = New System.Globalization.CultureInfo(mClientCulture)
        End If
        setParamValue(xeProcess, "additional", "action", action)
        setParamValue(xeProcess, "property", "rid", _ResourceId)
        setParamValue(xeProcess, "property", "EntityName", _EntityAlias)
        setParamValue(xeProcess, "property", "EntityId", _EntityId)
        setParamValue(xeProcess, "property", "AdditionalId", _AdditionalId)
        setParamValue(xeProcess, "property", "ITD", CStr(IIf(CBool(mCPCon.ServerSettings.CompanyProfile), 1, 0)))
        ' isNew is 1 whenever EntityId fails IsValidId, so an empty id is treated as a new record.
        setParamValue(xeProcess, "property", "isNew", CStr(IIf(COMUtility.IsValidId(_EntityId, False), 0, 1)))
        setParamValue(xeProcess, "property", "LCID", CStr(culture.LCID))
        setParamValue(xeProcess, "property", "LocaleName", culture.Name)
        Return xeProcess
    End Function

    ''' <summary>
    ''' The data layer request that validates or saves every field of _Fields: each selected code
    ''' as a field with its key and text, a code field without a selection and an empty text as a
    ''' field with an empty value (which empties it). With bValidate the formats are checked first.
    ''' </summary>
    Private Function fieldsToSaveXML(mode As String, bValidate As Boolean) As String
        ' Used by Save with mode "save" and by validateMetadata with mode "validate". A failure
        ' returns "", which makes the later XElement.Parse in those callers throw into their own
        ' catch.
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Dim strReturn As String = ""
        Try
            If bValidate Then validateFormat()
            Dim xeProcess As XElement = newProcessXML(mode)
            Dim xeFields As XElement = xeProcess.Element("delta").Element("data").Element("fields")
            ' Clears the placeholder field element of the template before the real fields are
            ' added.
            xeFields.RemoveNodes()
            If Not _Fields Is Nothing Then
                Dim dicEntry As KeyValuePair(Of String, Albezo.CommonServices.DataTypes.CPFieldItem)
                For Each dicEntry In _Fields
                    Dim cpf As CPFieldItem = dicEntry.Value
                    Dim bAssigned As Boolean = False
                    If cpf.FieldFormat = CPFieldType.Code Then
                        For Each ci As CodeItem In CType(cpf.Item, CPCode).CodeItems
                            ' A multi-select field with two selected items yields two field
                            ' elements with the same id, one per key.
                            If ci.Selected Then
                                xeFields.Add(New XElement("field", New XAttribute("id", cpf.FieldName),
                                                          New XAttribute("key", COMUtility.FormatGuid(ci.Value, True)), New XAttribute("value", ci.Text)))
                                bAssigned = True
                            End If
                        Next
                        If Not bAssigned Then xeFields.Add(New XElement("field", New XAttribute("id", cpf.FieldName), New XAttribute("value", "")))
                    Else
                        Dim oValue As Object = CType(cpf.Item, CPText).Value
                        ' An unset text value is sent as an empty string, which the data layer
                        ' receives as a request to clear the field.
                        xeFields.Add(New XElement("field", New XAttribute("id", cpf.FieldName), New XAttribute("value", If(oValue Is Nothing, "", CStr(oValue)))))
                    End If
                Next
            End If
            strReturn = xeProcess.ToString(SaveOptions.DisableFormatting)
        Catch ex As Exception
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
        Return strReturn
    End Function

    ''' <summary>
    ''' The options of one code field (SearchUDFCodesForRes for resources, SearchUDFCodes for
    ''' the other entities), added to the field's code items and returned as cpcode XML.
    ''' </summary>
    Private Function interGetCodeOptions(codeName As String, Optional udfudfXML As String = "", Optional filterFieldsXML As String = "", Optional searchString As String = "") As String
        ' The field is looked up as alias plus code name, for example "Engagement" and "Code1"
        ' giving "EngagementCode1"; a name not in _Fields records -56. Empty search, condition and
        ' UDFUDF strings are passed through Empty2Nothing set to return DBNull. The Resource
        ' entity calls SearchUDFCodesForRes with workgroup parameters and no @Source; the others
        ' call SearchUDFCodes with a billing office parameter.
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Dim strReturn As String = ""
        Try
            Dim fieldName As String = _EntityAlias & codeName
            If Not _Fields.ContainsKey(fieldName) Then clEx.SetError(-56, "", True, "")
            Dim params As New ArrayList
            Dim clLu As New ApiLookup()
            clLu.CPConnection = mCPCon
            Dim ds As DataSet
            params.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(_ResourceId, False)))
            params.Add(New CPDBParameter("@CodeTypes", DbType.String, fieldName))
            If _Entity = 6 Then
                params.Add(New CPDBParameter("@Entity", DbType.String, "TaskAssignment"))
            Else
                params.Add(New CPDBParameter("@Entity", DbType.String, _EntityAlias))
            End If
            params.Add(New CPDBParameter("@EntityId", DbType.Guid, COMUtility.String2Guid(_EntityId, True)))
            params.Add(New CPDBParameter("@SearchStr", DbType.String, COMUtility.Empty2Nothing(searchString, DbType.String, COMUtility.CPRetType.ReturnDBNull, "")))
            If _Entity = CPEntity.Resource Then
                ' Resolves the global workgroup on first use and caches it for later calls.
                If Len(_GlobalWorkgroupId) = 0 Then _GlobalWorkgroupId = setGlobalWorkgroupId()
                params.Add(New CPDBParameter("@GlobalWorkgroupId", DbType.Guid, COMUtility.String2Guid(_GlobalWorkgroupId, False)))
                params.Add(New CPDBParameter("@WorkgroupId", DbType.Guid, COMUtility.String2Guid(_AdditionalId, False)))
            Else
                ' Only Engagement passes its additional id as the billing office; the other
                ' entities pass an empty string through String2Guid.
                params.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, COMUtility.String2Guid(IIf(_Entity = CPEntity.Engagement, _AdditionalId, ""), True)))
            End If
            params.Add(New CPDBParameter("@UDFConditionXML", DbType.String, COMUtility.Empty2Nothing(filterFieldsXML, DbType.String, COMUtility.CPRetType.ReturnDBNull, "")))
            params.Add(New CPDBParameter("@UDFUDFConditionXML", DbType.String, COMUtility.Empty2Nothing(udfudfXML, DbType.String, COMUtility.CPRetType.ReturnDBNull, "")))
            If _Entity <> CPEntity.Resource Then params.Add(New CPDBParameter("@Source", DbType.String, ""))
            params.Add(New CPDBParameter("@EnforceResultCap", DbType.Boolean, False))
            ds = clLu.executeDataSet(IIf(_Entity = CPEntity.Resource, "SearchUDFCodesForRes", "SearchUDFCodes"), params, CommandType.StoredProcedure)
            If ds Is Nothing Then clEx.CopyError(clLu.CPException, True)
            clLu.Dispose()
            If ds.Tables.Count > 0 Then
                ' The rows as DataSet XML: one Table element each, with CodeDetail and DESCRIPTION.
                Dim strOptionsXml As String = ds.GetXml()
                ' The rows are merged into _Fields before the cpcode XML is built, so the
                ' dictionary and the returned XML list the same new options.
                appendOptions(fieldName, strOptionsXml)
                strReturn = dsCodes2XML(codeName, strOptionsXml)
            End If
            ds.Dispose()
        Catch ex As Exception
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
        Return strReturn
    End Function

#Region "Public Functions"

    Public Sub New()
        ' Every instance starts with an empty dictionary and an exception holder.
        initial()
    End Sub

    Friend Overloads Sub Dispose()
        ' Do not change this code.  
        ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)

        ' Take yourself off the Finalization queue
        '  to prevent finalization code from running a second time.
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Builds a UDF document with no fields from raw strings, without validating or formatting the
    ''' ids. When entity is empty, the additional and resource ids are ignored as well.
    ''' </summary>
    Friend Shared Function InitialUDFString(entity As String, Optional additionalId As String = "", Optional resourceId As String = "") As String
        Dim xdocUDF As New XmlDocument, nodReturn As XmlNode
        Dim strReturn As String
        xdocUDF.LoadXml(UDFTEMPLATE)
        If Len(entity) > 0 Then
            nodReturn = xdocUDF.SelectSingleNode("//entity")
            If Not nodReturn Is Nothing Then nodReturn.InnerText = entity
            If Len(additionalId) > 0 Then
                nodReturn = xdocUDF.SelectSingleNode("//additionalid")
                If Not nodReturn Is Nothing Then nodReturn.InnerText = additionalId
            End If
            If Len(resourceId) > 0 Then
                nodReturn = xdocUDF.SelectSingleNode("//resourceid")
                If Not nodReturn Is Nothing Then nodReturn.InnerText = resourceId
            End If
        End If
        strReturn = xdocUDF.OuterXml
        xdocUDF = Nothing
        nodReturn = Nothing
        Return strReturn
    End Function
    ''' <summary>
    ''' Copies the node's children under a new root/udf and writes the given identity values through
    ''' XMLSetChildValue. With bCheckFields the result is "" unless the first fielditem has
    ''' children.
    ''' </summary>
    Friend Shared Function SetUDFByXMLNode(xmlUDFNode As XmlNode, entity As String, Optional entityId As String = "",
                                    Optional addtionalId As String = "", Optional resourceId As String = "",
                                    Optional bCheckFields As Boolean = False) As String
        Dim xmlDoc As New XmlDocument()
        Dim strReturn As String
        xmlDoc.LoadXml("<root><udf/></root>")
        xmlDoc.SelectSingleNode("//udf").InnerXml = xmlUDFNode.InnerXml
        'Assign parameters
        COMUtility.XMLSetChildValue(xmlDoc, "udf", "entity", entity, 1)
        COMUtility.XMLSetChildValue(xmlDoc, "udf", "entityid", entityId, 1)
        COMUtility.XMLSetChildValue(xmlDoc, "udf", "addtionalId", addtionalId, 1)
        COMUtility.XMLSetChildValue(xmlDoc, "udf", "resourceId", resourceId, 1)

        'Check fields only when bCheckFields=true.
        If bCheckFields Then
            Dim fieldItems As XmlNodeList = xmlDoc.SelectNodes("//fielditem")
            If Not fieldItems Is Nothing AndAlso fieldItems.Count > 0 _
               AndAlso fieldItems(0).HasChildNodes Then
                strReturn = xmlDoc.OuterXml
            Else
                strReturn = ""
            End If
        Else
            strReturn = xmlDoc.OuterXml
        End If
        Return strReturn
    End Function
    ''' <summary>
    ''' With bIgnoreEmpty False the identity is reset first, so elements that are missing or empty
    ''' clear it; with True they keep the current values, as GetFromXML uses it. Empty input returns
    ''' -7. Otherwise the identity is checked by validateMe and the result is 0, with any validation
    ''' errors left on mCPEx.
    ''' </summary>
    Friend Function SetPropertiesByXML(xmlUDF As String, Optional bIgnoreEmpty As Boolean = False) As Integer
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        clEx.SetLogs(CPLogLevelType.Argument, xmlUDF, "xmlUDF")
        clEx.SetLogs(CPLogLevelType.Argument, CStr(bIgnoreEmpty), "bIgnoreEmpty")
        Try
            Dim xmlDoc As New XmlDocument, nodProperty As XmlNode
            If Len(xmlUDF) > 0 Then
                xmlDoc.LoadXml(xmlUDF)

                'Set properties
                If bIgnoreEmpty = False Then
                    ' The fields are written directly, bypassing the property setters, so no
                    ' global workgroup lookup happens here.
                    _Entity = 0
                    _EntityId = ""
                    _AdditionalId = ""
                    _ResourceId = ""
                End If
                nodProperty = xmlDoc.SelectSingleNode("//entity")
                If Not nodProperty Is Nothing AndAlso nodProperty.InnerText.Length > 0 Then
                    ' The entity is read before additionalid, because the Request check that
                    ' follows must see the new entity.
                    _Entity = EntityName2Byte(nodProperty.InnerText)
                    ' setAlias is skipped for an unknown entity, so the alias from the previous
                    ' entity stays.
                    If _Entity <> CPEntity.UnKnown Then
                        setAlias()
                    End If
                End If
                nodProperty = xmlDoc.SelectSingleNode("//entityid")
                If Not nodProperty Is Nothing AndAlso nodProperty.InnerText.Length > 0 Then _EntityId = COMUtility.FormatGuid(nodProperty.InnerText, False)
                nodProperty = xmlDoc.SelectSingleNode("//additionalid")
                If Not nodProperty Is Nothing AndAlso nodProperty.InnerText.Length > 0 Then
                    If _Entity = CPEntity.Request Then
                        _AdditionalId = nodProperty.InnerText
                    Else
                        _AdditionalId = COMUtility.FormatGuid(nodProperty.InnerText, False)
                    End If
                End If
                nodProperty = xmlDoc.SelectSingleNode("//resourceid")
                If Not nodProperty Is Nothing AndAlso nodProperty.InnerText.Length > 0 Then _ResourceId = COMUtility.FormatGuid(nodProperty.InnerText, False)
                validateMe()
                SetPropertiesByXML = 0
            Else
                SetPropertiesByXML = -7
                clEx.SetError(-7, "[xmlUDF] is empty.", True, "")
            End If
            xmlDoc.RemoveAll()
            xmlDoc = Nothing
            nodProperty = Nothing
        Catch ex As Exception
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
        clEx.Dispose()
    End Function

    ''' <summary>
    ''' ICPUDF.GetUDF: the interface's default return type differs from this class's own default.
    ''' </summary>
    Private Function ICPUDF_GetUDF(Optional retOption As CPUDFReturnType = CPUDFReturnType.ALL) As String Implements ICPUDF.GetUDF
        Return GetUDF(retOption)
    End Function

    ''' <summary>
    ''' _sxmlUDF is cleared first, so any failure returns "". Code options are loaded only for the
    ''' two default return types, after the defaults were applied. A nonzero step code, or -1 from
    ''' an exception, is recorded as "GetUDF failed".
    ''' </summary>
    Friend Function GetUDF(Optional retOption As CPUDFReturnType = CPUDFReturnType.RetValues) As String
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Dim rtn As Integer
        _sxmlUDF = ""
        Try
            'Log values
            clEx.SetLogs(CPLogLevelType.Argument, CStr(retOption), "retOption")
            clEx.SetLogs(CPLogLevelType.Argument, CStr(_Entity), "Entity")
            clEx.SetLogs(CPLogLevelType.Argument, _EntityId, "EntityId")
            clEx.SetLogs(CPLogLevelType.Argument, _AdditionalId, "AdditionalId")

            validateConnection()
            ' A new, empty workgroup structure is allowed without a valid workgroup id.
            If _Entity = CPEntity.Workgroup And retOption = CPUDFReturnType.RetNewEmptyValues Then
                validateMe(ValidateLevel.BypassWorkgroup)
            Else
                validateMe()
            End If
            clEx.SetLogs(CPLogLevelType.Argument, _ResourceId, "ResourceId")

            'Stage 1 : Call GetFieldAttributes to retrieve list of _Fields.
            rtn = getStructure(retOption)
            If rtn = 0 Then
                'Stage 4: Get available selectable options for each code field.

                If retOption = CPUDFReturnType.RetNewDefValues Or retOption = CPUDFReturnType.RetDefault Then
                    getFieldOptions()
                End If

                'Stage 5: Convert cpFields object to udf xml
                _sxmlUDF = toXML(retOption)
            End If
        Catch ex As Exception
            rtn = -1
            clEx.CopyError(ex, True)
            _sxmlUDF = ""
        Finally
            If rtn <> 0 Then
                clEx.SetError(rtn, "GetUDF failed.", True, "")
            End If
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
        Return _sxmlUDF
    End Function

    ''' <summary>
    ''' Returns "&lt;root/&gt;" for a code field that is not conditional. A conditional field
    ''' returns an entity element, using "TaskAssignment" for entity 6, with one field element per
    ''' filter row whose name comes from FilterField and whose id and value stay blank. For entity
    ''' 3, _AdditionalId is passed to GetFilterField as the id.
    ''' </summary>
    Friend Function GetFilterFields(codeName As String) As String Implements ICPUDF.GetFilterFields
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        'Field structure for GetFilterFields need to be like below format
        Dim filterField As String = "<root><entity value=''><id/><name/><field><name/><id/><value/></field></entity></root>"
        Try
            codeName = validateCodeName(codeName)
            validateConnection()
            validateMe()
            ' When the structure is still missing it is loaded with GetUDF, and if still empty,
            ' directly with getStructure.
            If _Fields Is Nothing OrElse _Fields.Count = 0 Then
                If Len(GetUDF(CPUDFReturnType.RetNewEmptyValues)) = 0 Then
                    clEx.SetError(-77, "Load UDF structure failed.", True, "")
                End If
            End If
            Dim fieldName As String
            fieldName = _EntityAlias & codeName
            If _Fields Is Nothing OrElse _Fields.Count = 0 Then
                Dim iRet As Integer
                iRet = getStructure(CPUDFReturnType.RetNewEmptyValues)
                If iRet <> 0 Then clEx.SetError(iRet, "Get UDF Structure failed.", True, "")
            End If
            'Load required field values
            If _Fields.ContainsKey(fieldName) = False Then
                clEx.SetError(-56, "", True, "")
            End If
            filterField = "<root/>"
            If CType(_Fields.Item(fieldName).Item, CPCode).Conditional = True Then
                Dim xeXml As XElement = XElement.Parse("<root><entity value=''><id/><name/><field><name/><id/><value/></field></entity></root>")
                Dim xeEntity As XElement = xeXml.Element("entity")
                If _Entity = 6 Then
                    xeEntity.SetAttributeValue("value", "TaskAssignment")
                Else
                    xeEntity.SetAttributeValue("value", _EntityAlias)
                End If
                ' The entity element with a blank field is captured before the enum parse, so an
                ' alias that is not a UDFEntity member makes Enum.Parse throw and this string is
                ' returned.
                filterField = xeXml.ToString
                Dim xeElement1 As XElement, xeElement2 As XElement,
                    id As String = String.Empty
                If _Entity = 3 Then
                    id = _AdditionalId
                End If
                Dim tblValues As New DataTable
                Dim udfda As BusinessServices.ConfigurableFields.DataController.UDFDataAccess
                Dim eudf As CommonServices.UDFEntity = [Enum].Parse(GetType(CommonServices.UDFEntity), _EntityAlias)
                udfda = New BusinessServices.ConfigurableFields.DataController.UDFDataAccess
                udfda.CultureClient = System.Threading.Thread.CurrentThread.CurrentCulture
                If id = String.Empty Then
                    tblValues = udfda.GetFilterField(eudf, codeName, Nothing)
                Else
                    tblValues = udfda.GetFilterField(eudf, codeName, COMUtility.Empty2Nothing(id, DbType.String, COMUtility.CPRetType.ReturnDBNull, ""))
                End If
                If tblValues IsNot Nothing And tblValues.Rows.Count > 0 Then

                    xeElement1 = xeXml.Element("entity").Element("field")
                    ' A copy of the blank field element is kept before the first one is named;
                    ' each further row clones that copy. Rows A and B give two field elements
                    ' named A and B.
                    xeElement2 = New XElement(xeElement1)
                    xeElement1.Element("name").Value = tblValues.Rows(0).Item("FilterField").ToString
                    'Generate more FilterField element
                    Dim i As Int32
                    For i = 1 To tblValues.Rows.Count - 1
                        xeElement1 = New XElement(xeElement2)
                        xeElement1.Element("name").Value = tblValues.Rows(i).Item("FilterField").ToString
                        xeEntity.Add(xeElement1)
                    Next
                End If
                filterField = xeXml.ToString
                If tblValues IsNot Nothing Then
                    tblValues.Dispose()
                End If
                xeXml = Nothing
                xeEntity = Nothing
                xeElement2 = Nothing
                xeElement1 = Nothing
            End If
        Catch ex As Exception
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
        Return filterField
    End Function

    ''' <summary>
    ''' Without udfXML the cached _sxmlUDF is used, or when the cache or _Fields is empty, GetUDF
    ''' with RetUserConfig, which keeps only filled fields. With udfXML from the caller, only a
    ''' missing structure is built, so interGetCodeOptions can find the field. The selected codes of
    ''' that XML become the UDFUDF conditions of the search.
    ''' </summary>
    Friend Function GetCodeOptions(codeName As String, Optional filterFieldsXML As String = "",
                            Optional searchString As String = "", Optional udfXML As String = "") As String Implements ICPUDF.GetCodeOptions
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Dim strReturn As String = ""
        'Log values
        clEx.SetLogs(CPLogLevelType.Argument, codeName, "codeName:")
        clEx.SetLogs(CPLogLevelType.Argument, filterFieldsXML, "filterFieldsXML:")
        clEx.SetLogs(CPLogLevelType.Argument, searchString, "searchString:")
        Try
            codeName = validateCodeName(codeName)
            Dim UDFUDFXML As String = ""
            'Call GetUDF() to ensure _sxmlUDF and _Fields is set.
            'If COM, UDFXML is passed in, KEEP the UDF in same format as COM dll,
            'do not set _sxmlUDF and _Fields, only validate entity and id as in COM version.

            'Find out the blank fields. If cpField contains cpfield object skip GetUDF().
            If Len(udfXML) = 0 Then
                If Len(_sxmlUDF) = 0 OrElse _Fields.Count = 0 Then
                    'get the fields and options
                    udfXML = Me.GetUDF(CPUDFReturnType.RetUserConfig)
                Else
                    udfXML = _sxmlUDF
                End If
            Else
                If Len(_sxmlUDF) = 0 OrElse _Fields.Count = 0 Then
                    validateMe()
                    ' The code returned by getStructure is not checked; a missing field then shows
                    ' up as -56 in interGetCodeOptions.
                    getStructure(CPUDFReturnType.RetNewEmptyValues)
                End If
            End If
            'generate udfudfXML
            If Len(udfXML) > 0 Then
                UDFUDFXML = toUDFUDFXML(udfXML)
            End If
            strReturn = interGetCodeOptions(codeName, UDFUDFXML, filterFieldsXML, searchString)
            clEx.SetLogs(CPLogLevelType.NORMAL, strReturn, "")
        Catch ex As Exception
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
        Return strReturn
    End Function

    ''' <summary>
    ''' bSavewithValidate both checks the identity and switches on validateFormat inside
    ''' fieldsToSaveXML. Without a valid entity id nothing is sent and -7 is returned; an exception
    ''' leaves -9.
    ''' </summary>
    Friend Function Save(Optional bSavewithValidate As Boolean = False) As Integer
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Const ErrNo = -9 'Error saving UDF
        Dim returnNo As Integer = ErrNo
        Dim xmlUDF As String = String.Empty
        Try
            If bSavewithValidate Then
                validateMe()
            End If
            If COMUtility.IsValidId(_EntityId, False) Then
                xmlUDF = fieldsToSaveXML("save", bSavewithValidate)
                returnNo = saveByXML(xmlUDF)
            Else
                clEx.SetError(-7, "EntityId is not valid.", False, "")
                returnNo = -7
            End If
        Catch ex As Exception
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
        Return returnNo
    End Function

    ''' <summary>
    ''' The record to delete defaults to the current EntityId. The alias is turned into the
    ''' abbreviation that UDF_DeleteEntities expects through F_UDFEntityToAbbr, and an empty result
    ''' returns -10. After the delete the procedure's result is replaced by 0, and an exception
    ''' returns -1.
    ''' </summary>
    Friend Function Delete(Optional sEntityId As String = "") As Integer
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())

        Const ErrNo = -9 'Error deleting UDF
        Dim returnNo As Integer = ErrNo
        Try
            If sEntityId = "" Then sEntityId = _EntityId
            clEx.SetLogs(CPLogLevelType.Argument, sEntityId, "EntityId")

            Dim sSQL As String
            Dim dsTemp As New DataSet
            Dim params As New ArrayList
            Dim clLU As New ApiLookup
            clLU.CPConnection = mCPCon
            sSQL = "SELECT dbo.F_UDFEntityToAbbr(?)"
            If _Entity = 6 Then
                params.Add(New CPDBParameter("@Entity", DbType.String, "TaskAssignment"))
            Else
                params.Add(New CPDBParameter("@Entity", DbType.String, _EntityAlias))
            End If
            dsTemp = clLU.executeDataSet(sSQL, params, CommandType.Text)
            If Not dsTemp Is Nothing AndAlso dsTemp.Tables.Count > 0 AndAlso dsTemp.Tables(0).Rows.Count > 0 Then
                Dim sEntity As String = dsTemp.Tables(0).Rows(0)(0)
                sSQL = "UDF_DeleteEntities"

                params = New ArrayList
                params.Add(New CPDBParameter("@Entity", DbType.String, sEntity))
                params.Add(New CPDBParameter("@EntityId", DbType.Guid, COMUtility.String2Guid(sEntityId, False)))
                returnNo = clLU.executeNonQuery(sSQL, params, CommandType.StoredProcedure)
                returnNo = 0 'success
            Else
                returnNo = -10 'Invalid entity 
                clEx.SetError(-10, "[Entity]", False, "")
            End If
            clLU.Dispose()
            params = Nothing
        Catch ex As Exception
            returnNo = -1
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
        Return returnNo
    End Function

    ''' <summary>
    ''' Checks the identity, then asks the data layer for metadata violations unless MetadataCheck
    ''' is None; the result is 0 or the first failing code from validateMetadata.
    ''' </summary>
    Friend Function Validate() As Integer Implements ICPUDF.Validate
        'Common validation implementation for  UDF class
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        Dim returnNo As Integer = 0
        clEx.SetLogs(CPLogLevelType.Argument, Me.sxmlUDF, "XML UDF string:")
        Try
            validateMe()
            If _MetadataCheck <> CPMetadataCheck.None Then
                returnNo = validateMetadata()
            End If
        Catch ex As Exception
            returnNo = clEx.Number
            clEx.CopyError(ex, False)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
        Return returnNo
    End Function

    ''' <summary>
    ''' The identity is read with bIgnoreEmpty True, so elements absent from the XML keep the
    ''' current values. Fields are applied only when that succeeds, and the result reflects only the
    ''' identity step.
    ''' </summary>
    Friend Function GetFromXML(xmlUDF As String) As Integer Implements ICPUDF.GetFromXML
        Dim clEx As ApiException
        clEx = mCPEx.Clone()
        clEx.SetSource(New StackFrame())
        GetFromXML = -7
        Try
            If Len(xmlUDF) > 0 Then
                GetFromXML = SetPropertiesByXML(xmlUDF, True)
                If GetFromXML = 0 Then
                    getFieldsFromXML(xmlUDF)
                    xmlUDF = String.Empty
                End If
            End If
        Catch ex As Exception
            GetFromXML = -1
            clEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clEx, False)
            mCPEx.WriteLogs(False)
            clEx.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Replaces the additionalid text of a UDF document and returns it re-serialized. Nothing or an
    ''' empty document returns "". A Nothing id, or XML that fails to parse, returns the input
    ''' unchanged, and a document without the element comes back re-serialized but otherwise
    ''' unchanged.
    ''' </summary>
    Friend Shared Function SetAdditionalId(sxmlUDF As String, additionalId As String) As String
        Dim strReturn As String

        strReturn = String.Empty
        If Not sxmlUDF Is Nothing AndAlso sxmlUDF.Length > 0 Then
            Dim xdocUDF As XmlDocument, nodAddId As XmlNode

            strReturn = sxmlUDF
            If Not additionalId Is Nothing Then
                Try
                    xdocUDF = New XmlDocument()
                    xdocUDF.LoadXml(sxmlUDF)
                    nodAddId = xdocUDF.SelectSingleNode("//additionalid")
                    If Not nodAddId Is Nothing Then
                        nodAddId.InnerText = additionalId
                    End If
                    strReturn = xdocUDF.OuterXml
                    nodAddId = Nothing
                Catch ex As Exception
                    strReturn = sxmlUDF
                End Try
            End If
        End If

        Return strReturn
    End Function
#End Region
End Class
