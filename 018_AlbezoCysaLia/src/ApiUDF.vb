' Reads, edits, validates and saves UDF values for one record of a chosen entity type, and
' exchanges them as XML. A caller sets Entity first, because that fixes the alias and what the
' additional id means, and then AdditionalId and EntityId; or it passes a whole UDF document
' through sxmlUDF or GetFromXML. GetUDF validates that state, rebuilds the shared _Fields
' collection from the GetFieldAttributes procedure, fills in stored or default values, can add
' code options, and turns the result into XML through toXML. Validate and Save work on the same
' _Fields: validation checks formats and can compare against stored values, and saving turns
' _Fields into a codes/texts/numbers/dates document for UDF_SaveAll, then recalculates formula
' fields. Most instance methods clone mCPEx into a local ApiException, log through it and copy any
' failure back into mCPEx.
Imports System.EnterpriseServices
Imports ADODB


Imports System.Xml
Imports System.Xml.XPath

Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.DataAccess.CPDBParameter
Imports Albezo.BusinessBase
Imports Albezo.UIBase

''' <summary>
''' Holds the UDF state of one entity record; the connection mCPCon and the shared error object
''' mCPEx used by every instance method come from the inherited APIBase side, since neither is
''' declared here.
''' </summary>
Friend Class ApiUDF
    Inherits APIBase
    Implements Albezo.Base.UIBase.ICPUDF

    ''' <summary>
    ''' Version string the mVersion property reports; nothing else in the class reads it.
    ''' </summary>
    Const _mVersion As String = "2.0.0"

    ''' <summary>
    ''' Empty skeleton that toXML, fieldsToXML and InitialUDFString load before filling in values.
    ''' The sort in fieldsToXML depends on the root/udf/fields path, and toXML writes the additional
    ''' id's column name into the actual attribute that starts out empty here.
    ''' </summary>
    Const UDFTEMPLATE As String = "<root><udf><entity/><entityid/><additionalid actual=''/><resourceid/><fields/></udf></root>"
    ''' <summary>
    ''' Sets out the full element layout of a UDF document: a fielditem with fieldformat 1 wraps a
    ''' cpcode holding codeitem options with text, value and selected attributes, and a fielditem
    ''' with fieldformat 2 wraps one cptext whose value attribute holds the field value.
    ''' </summary>
    Const UDFSCHEMA As String = "<root><udf>" &
    "<entity/><entityid/><additionalid/><resourceid/><fields/>" &
    "<fielditem index='' fieldname='' fieldformat='1'>" &
    "<cpcode name='' caption='' multiselect='0'><codeitem text='' value='' selected='0'/></cpcode></fielditem>" &
    "<fielditem index='' fieldname='' fieldformat='2'>" &
    "<cptext name='' caption='' value=''/></fielditem>" &
    "</fields></udf></root>"

    ''' <summary>
    ''' Entity type as a byte of the CPEntity enumeration; set through the Entity property so
    ''' setAlias runs, or written directly by SetPropertiesByXML, which then calls setAlias itself.
    ''' </summary>
    Private _Entity As Byte
    ''' <summary>
    ''' Id of the record whose values are read or saved; when empty, assignValues loads default
    ''' values instead, and Save refuses to run.
    ''' </summary>
    Private _EntityId As String
    ''' <summary>
    ''' For Engagement this is a billing office GUID, for Resource a workgroup GUID, and for Request
    ''' a raw request type string that is never formatted as a GUID.
    ''' </summary>
    Private _AdditionalId As String
    Private _ResourceId As String
    ''' <summary>
    ''' Field structure and values keyed by field name; getStructure replaces it entirely, and most
    ''' other methods read or modify the items inside it.
    ''' </summary>
    Private _Fields As Albezo.CommonServices.DataTypes.CPFields
    Private _MetadataCheck As Albezo.Base.UIBase.CPMetadataCheck
    Private _EntityAlias As String
    ''' <summary>
    ''' Cached XML from the last GetUDF run or from the sxmlUDF setter; GetCodeOptions reuses it
    ''' rather than reloading when it is not empty.
    ''' </summary>
    Private _sxmlUDF As String
    Private disposed As Boolean
    ''' <summary>
    ''' Column name that the additional id stands for, written by toXML as the actual attribute of
    ''' additionalid; empty for entities without an additional id.
    ''' </summary>
    Private _AdditionalActual As String
    ''' <summary>
    ''' Only used for Resource; resolved from the workgroup id by setGlobalWorkgroupId and passed to
    ''' the default-value and option procedures.
    ''' </summary>
    Private _GlobalWorkgroupId As String

    ''' <summary>
    ''' Controls how much validateMe demands: BypassRequestType lets a Request skip its non-empty
    ''' additional id check, and BypassWorkgroup lets a Resource skip its workgroup GUID check;
    ''' GetUDF uses the latter for URTmetaFields.
    ''' </summary>
    Private Enum ValidateLevel
        FullValidation = 0
        BypassRequestType = 1
        BypassWorkgroup = 2
    End Enum

#Region "Property Routines"


    Public Property AdditionalId() As String Implements Base.UIBase.ICPUDF.AdditionalId
        Get
            Return _AdditionalId
        End Get
        Set(ByVal Value As String)
            ' Stored before the lookup, because setGlobalWorkgroupId reads _AdditionalId.
            _AdditionalId = Value
            ' Acts only when _Entity is already Resource and needs mCPCon, so Entity and the
            ' connection must be set before AdditionalId; the returned id is discarded here, and
            ' only a valid id updates _GlobalWorkgroupId.
            setGlobalWorkgroupId()
        End Set
    End Property

    Public Property Entity() As System.Byte Implements Base.UIBase.ICPUDF.Entity
        Get
            Return _Entity
        End Get
        Set(ByVal Value As System.Byte)
            _Entity = Value
            ' Recomputes _EntityAlias and _AdditionalActual on every assignment, so the entity
            ' must be set before any method that builds field names or entity parameters.
            setAlias()
        End Set
    End Property

    Public Property EntityId() As String Implements Base.UIBase.ICPUDF.EntityId
        Get
            Return _EntityId
        End Get
        Set(ByVal Value As String)
            _EntityId = Value
        End Set
    End Property

    Public Property Fields() As Albezo.CommonServices.DataTypes.CPFields Implements Base.UIBase.ICPUDF.Fields
        Get
            Return _Fields
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.CPFields)
            _Fields = Value
        End Set
    End Property

    Public ReadOnly Property mVersion() As String Implements Base.UIBase.ICPUDF.mVersion
        Get
            Return _mVersion
        End Get
    End Property

    Public Property ResourceId() As String Implements Base.UIBase.ICPUDF.ResourceId
        Get
            Return _ResourceId
        End Get
        Set(ByVal Value As String)
            _ResourceId = Value
        End Set
    End Property

    ''' <summary>
    ''' Chooses how deep Validate goes: ValidateOnlyMandatoryFields skips validateMetadata, and only
    ''' CrossValidateMetadataAndData makes validateMetadata compare against stored values.
    ''' </summary>
    Public Property MetadataCheck() As Base.UIBase.CPMetadataCheck Implements Base.UIBase.ICPUDF.MetadataCheck
        Get
            Return _MetadataCheck
        End Get
        Set(ByVal value As Base.UIBase.CPMetadataCheck)
            _MetadataCheck = value
        End Set
    End Property

    Public Property sxmlUDF() As String Implements Base.UIBase.ICPUDF.sxmlUDF
        Get
            Return _sxmlUDF
        End Get
        Set(ByVal Value As String)
            ' A non-empty value is parsed by GetFromXML, which updates entity, ids and field
            ' values from it; an empty value only clears the cache.
            If Len(Value) > 0 Then
                Dim err As Integer
                err = GetFromXML(Value)
                If err <> 0 Then
                    ' A parse failure is reported through mCPEx, but the raw string is still
                    ' stored below.
                    mCPEx.SetError(err, "GetFromXML failed.", True, "")
                End If
            End If
            ' The getter therefore returns the caller's text, not XML regenerated from _Fields.
            _sxmlUDF = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike sxmlUDF, only field values are taken from the XML and the entity properties are left
    ''' alone; the cache is then rebuilt with toXML so it reflects _Fields rather than the input
    ''' text.
    ''' </summary>
    Friend WriteOnly Property sxmlUDFFields() As String
        Set(ByVal Value As String)
            If Len(Value) > 0 Then
                Dim err As Integer
                err = getFieldsFromXML(Value)
                If err <> 0 Then
                    mCPEx.SetError(err, "Assign UDF fields from XML failed.", True, "")
                End If
                _sxmlUDF = toXML()
            End If
        End Set
    End Property

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Guarded by the disposed flag, so a second call does nothing; the base object is released
    ''' only when disposing is True, while strings and _Fields are reset in both cases.
    ''' </summary>
    Private Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                MyBase.Dispose()
            End If

            _sxmlUDF = String.Empty

            _EntityId = String.Empty
            _AdditionalId = String.Empty
            _ResourceId = String.Empty
            _EntityAlias = String.Empty

            _sxmlUDF = String.Empty

            _AdditionalActual = String.Empty
            _GlobalWorkgroupId = String.Empty
            ' _Fields is always created in initial and replaced by getStructure, so it is expected
            ' to exist here.
            _Fields.Clear()
            Me.disposed = True
        End If
    End Sub

    ''' <summary>
    ''' Called once from the constructor; replaces the shared mCPEx and resets every piece of state
    ''' before any property is set.
    ''' </summary>
    Private Shadows Sub initial()
        mCPEx = New ApiException

        _Entity = Albezo.CommonServices.Enumerations.CPEntity.UnKnown
        _EntityId = String.Empty
        _AdditionalId = String.Empty
        _ResourceId = String.Empty
        _sxmlUDF = String.Empty
        _Fields = New Albezo.CommonServices.DataTypes.CPFields

        'Set current thread culture to English(United States)
        Try
            ' The culture governs the later CDate, CDec, IsNumeric and IsDate calls and the CStr
            ' formatting of numbers, so dates and decimals in UDF XML are read the same way on
            ' every server; the change applies to the whole calling thread, not just this object.
            Dim cInfo As New System.Globalization.CultureInfo(1033)
            Dim thd As System.Threading.Thread = System.Threading.Thread.CurrentThread
            thd.CurrentCulture = cInfo
            thd.CurrentUICulture = cInfo
        Catch ex As Exception
            ' The rethrown exception keeps only the message text of the original.
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the alias and the additional id's column name together. Example: Entity =
    ''' TaskAssignment gives the alias "Task", so the code "Code1" is looked up as the field
    ''' "TaskCode1"; Engagement, Request and Resource each get their own actual column name, and any
    ''' other entity gets neither.
    ''' </summary>
    Private Sub setAlias()
        Select Case _Entity
            Case Albezo.CommonServices.Enumerations.CPEntity.Engagement
                _AdditionalActual = "BillingOfficeId"
                _EntityAlias = ApiUDF.EntityName(_Entity)
            Case Albezo.CommonServices.Enumerations.CPEntity.Request
                _AdditionalActual = "RequestType"
                _EntityAlias = ApiUDF.EntityName(_Entity)
            Case Albezo.CommonServices.Enumerations.CPEntity.Resource
                _AdditionalActual = "WorkgroupId"
                _EntityAlias = ApiUDF.EntityName(_Entity)
            Case Albezo.CommonServices.Enumerations.CPEntity.TaskAssignment
                _AdditionalActual = String.Empty
                ' TaskAssignment is mapping UDFEntity table
                _EntityAlias = "Task"
            Case Else
                _AdditionalActual = String.Empty
                _EntityAlias = ApiUDF.EntityName(_Entity)
        End Select
    End Sub

    ''' <summary>
    ''' Resolves the global workgroup of the workgroup in _AdditionalId through
    ''' ApiLookup.GetGlobalWorkgroupIds. It returns an empty string for other entities or on an
    ''' exception, and any error is only logged, not copied into mCPEx.
    ''' </summary>
    Private Function setGlobalWorkgroupId() As String
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        Dim globalId As String = ""
        Try
            If _Entity = Albezo.CommonServices.Enumerations.CPEntity.Resource Then
                Dim lk As New ApiLookup() With {.CPConnection = mCPCon}

                Dim ds As DataSet = lk.GetGlobalWorkgroupIds(_AdditionalId)
                ' Only a result of exactly one row is used; zero or several rows leave
                ' _GlobalWorkgroupId unchanged and return an empty string.
                If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count = 1 Then
                    globalId = ds.Tables(0).Rows(0).Item("GlobalWorkgroupId").ToString

                    'Valid global workgroup Id, assign to _GlobalWorkgroupId property
                    If COMUtility.IsValidId(globalId, False) Then _GlobalWorkgroupId = globalId
                End If
                If Not ds Is Nothing Then ds.Dispose()
                lk.Dispose()
            End If

        Catch ex As Exception
            err.CopyError(ex, True)
            globalId = String.Empty
        Finally
            If err.HasError Then err.WriteLogs(False)
            err.Dispose()
        End Try

        Return globalId
    End Function

    ''' <summary>
    ''' Checks the state needed before any database call and records failures on a local
    ''' ApiException; the ElseIf chain reports only the first failing problem among entity, resource
    ''' and entity id.
    ''' </summary>
    Private Sub validateMe(Optional ByVal vLevel As ValidateLevel = ValidateLevel.FullValidation)

        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        Try
            ' The resource id is overwritten from the connection on every call, so a value set
            ' earlier through the ResourceId property does not survive validation.
            _ResourceId = mCPCon.AlbezoUserId
            If _Entity = Albezo.CommonServices.Enumerations.CPEntity.UnKnown Then
                err.SetError(ApiErrors.EntityNotSet, "", True, "")
            ElseIf Not COMUtility.IsValidId(_ResourceId, False) Then
                err.SetError(ApiErrors.ResourceIdNotSet, "", True, "")
            ElseIf Len(_EntityId) = 0 Then
                _EntityId = String.Empty
            ElseIf Len(_EntityId) > 0 And Not (COMUtility.IsValidId(_EntityId, False)) Then
                err.SetError(ApiErrors.EntityIdInvalid, "", True, "")
            End If

            ' Per-entity additional id rule: Engagement always needs a valid GUID, Resource needs
            ' one unless BypassWorkgroup is given, and Request only needs a non-empty string
            ' because its id is a request type passed as @EntityType.
            Select Case _Entity
                Case Albezo.CommonServices.Enumerations.CPEntity.Engagement
                    If Not COMUtility.IsValidId(_AdditionalId, False) Then err.SetError(ApiErrors.AdditionalIdNotSet, "", True, "")
                Case Albezo.CommonServices.Enumerations.CPEntity.Resource
                    If vLevel <> ValidateLevel.BypassWorkgroup Then
                        If Not COMUtility.IsValidId(_AdditionalId, False) Then err.SetError(ApiErrors.AdditionalIdNotSet, "", True, "")
                    End If
                Case Albezo.CommonServices.Enumerations.CPEntity.Request
                    If vLevel <> ValidateLevel.BypassRequestType And Len(_AdditionalId) = 0 Then err.SetError(ApiErrors.AdditionalIdNotSet, "", True, "")
            End Select

        Catch ex As Exception
            err.CopyError(ex, True)
        Finally
            If err.HasError Then err.WriteLogs(False)
        End Try

    End Sub

#Region "Read"

    Private Function getFieldAttributes(ByVal Field As String) As DataSet

        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        Dim ds As New DataSet()
        Try

            Dim prms As New ArrayList()
            Dim lk As New ApiLookup
            lk.CPConnection = mCPCon
            Select Case _Entity
                Case Albezo.CommonServices.Enumerations.CPEntity.Engagement
                    With prms
                        .Add(New CPDBParameter("@Entity", DbType.String, "Engagement"))
                        .Add(New CPDBParameter("@Fields", DbType.String, Field))
                        .Add(New CPDBParameter("@Language", DbType.String, "E"))
                        ' The ITDFlag parameter comes from the connection's CompanyProfile server
                        ' setting converted to Boolean.
                        .Add(New CPDBParameter("@ITDFlag", DbType.Boolean, CBool(mCPCon.ServerSettings.CompanyProfile)))
                        ' _ResourceId must already be set by validateMe, because it is converted
                        ' to a GUID here.
                        .Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(_ResourceId, False)))
                        .Add(New CPDBParameter("@EntityType", DbType.String, "EG"))
                        .Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, COMUtility.String2Guid(_AdditionalId, False)))
                    End With
                Case Albezo.CommonServices.Enumerations.CPEntity.Request
                    With prms
                        .Add(New CPDBParameter("@Entity", DbType.String, "Request"))
                        .Add(New CPDBParameter("@Fields", DbType.String, Field))
                        .Add(New CPDBParameter("@Language", DbType.String, "E"))
                        .Add(New CPDBParameter("@ITDFlag", DbType.Boolean, CBool(mCPCon.ServerSettings.CompanyProfile)))
                        .Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(_ResourceId, False)))
                        .Add(New CPDBParameter("@EntityType", DbType.String, _AdditionalId))
                        .Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, DBNull.Value))
                        .Add(New CPDBParameter("@FromAPI", DbType.Boolean, True))
                    End With
                Case Else
                    With prms
                        .Add(New CPDBParameter("@Entity", DbType.String, _EntityAlias))
                        .Add(New CPDBParameter("@Fields", DbType.String, Field))
                        .Add(New CPDBParameter("@Language", DbType.String, "E"))
                        .Add(New CPDBParameter("@ITDFlag", DbType.Boolean, CBool(mCPCon.ServerSettings.CompanyProfile)))
                        .Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(_ResourceId, False)))
                        .Add(New CPDBParameter("@EntityType", DbType.String, String.Empty))
                        .Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, DBNull.Value))
                        .Add(New CPDBParameter("@FromAPI", DbType.Boolean, True))
                    End With
            End Select

            ' The ApiLookup is disposed right after the call; the DataSet it returns belongs to
            ' the caller, which disposes it.
            ds = lk.executeDataSet("GetFieldAttributes", prms, CommandType.StoredProcedure)
            lk.Dispose()
            prms = Nothing

            ' A missing result or one without tables is flagged as spFailed, but the possibly
            ' empty DataSet is still returned.
            If ds Is Nothing OrElse ds.Tables.Count = 0 Then
                err.SetError(ApiErrors.spFailed, "GetFieldAttributes failed.", True, "")
            End If
        Catch ex As Exception
            err.CopyError(ex, True)
        Finally
            If err.HasError Then err.WriteLogs(False)
            err.Dispose()
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Rebuilds _Fields from scratch: code fields first, then text, number and date fields, sharing
    ''' one running index that later decides the element order in fieldsToXML. Returns noError on
    ''' success, -1 on an exception, and spFailed only if it ends before the success assignment
    ''' without an exception.
    ''' </summary>
    Private Function getStructure() As Integer
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)
        Dim ret As Integer = ApiErrors.spFailed

        Try
            ' The old collection is dropped, so values set earlier are lost; callers load values
            ' after this call.
            _Fields = New Albezo.CommonServices.DataTypes.CPFields
            Dim ds As New DataSet
            Dim aItem As Albezo.CommonServices.DataTypes.CPFieldItem
            Dim aCode As Albezo.CommonServices.DataTypes.CPCode = Nothing, aText As Albezo.CommonServices.DataTypes.CPText
            Dim i, j As Integer
            Dim index As Integer = 0
            'get code fields structure
            Dim codeCount As Integer = 0
            Dim textCount As Integer = 0
            Dim conditionalAdd As Boolean = False
            ds = getFieldAttributes("Code")

            Dim conditionalFlag As New DataSet()
            ' TaskAssignment skips the condition lookup, so its code fields never become
            ' Conditional.
            If _Entity <> Albezo.CommonServices.Enumerations.CPEntity.TaskAssignment Then
                conditionalFlag = getConditionalFlag()
                If conditionalFlag IsNot Nothing AndAlso conditionalFlag.Tables.Count > 0 AndAlso conditionalFlag.Tables(0).Rows.Count > 0 Then
                    conditionalAdd = True
                End If
            End If

            With ds.Tables(0)
                For i = 0 To .Rows.Count - 1
                    ' Unused rows are skipped without advancing the index, so indexes stay
                    ' contiguous. Example: code rows A (used), B (unused), C (used) get indexes 0
                    ' and 1, and the first text field gets 2.
                    If CBool(.Rows(i).Item("UnUsed")) Then Continue For
                    aItem = New Albezo.CommonServices.DataTypes.CPFieldItem
                    aItem.Index = index
                    ' The Item column becomes the collection key and FieldName; the Field column,
                    ' stored below as ItemName, is the shorter code name that option queries use,
                    ' and interGetCodeOptions expects Item to equal the alias followed by Field.
                    aItem.FieldName = CStr(.Rows(i).Item("Item"))
                    aItem.FieldFormat = Albezo.CommonServices.Enumerations.CPFieldType.Code

                    'field attributes
                    aCode = New Albezo.CommonServices.DataTypes.CPCode
                    aCode.Caption = CStr(.Rows(i).Item("Caption"))
                    aCode.EntityBased = CBool(.Rows(i).Item("EntityBased"))
                    aCode.FieldFormat = Albezo.CommonServices.Enumerations.CPFieldType.Code
                    aCode.FieldName = CStr(.Rows(i).Item("Item"))
                    aCode.ItemName = CStr(.Rows(i).Item("Field"))
                    aCode.MultiSelect = CBool(.Rows(i).Item("Multiple"))
                    aCode.LockedAfterEntry = CBool(.Rows(i).Item("LockedAfterEntry"))

                    ' Mandatory is the OR of Mandatory and SystemMandatory, and for Engagement
                    ' also of EngagementMandatory; it is never cleared, because each item is new.
                    If CBool(.Rows(i).Item("Mandatory")) Or CBool(.Rows(i).Item("SystemMandatory")) Then
                        aCode.Mandatory = True
                    End If

                    If _Entity = Albezo.CommonServices.Enumerations.CPEntity.Engagement AndAlso CBool(.Rows(i).Item("EngagementMandatory")) Then
                        aCode.Mandatory = True
                    End If

                    aCode.NotEditable = CBool(.Rows(i).Item("NotEditable"))

                    ' A code is marked Conditional when its Field name appears in the condition
                    ' rows; getFieldOptions then skips it and GetFilterFields describes its filter
                    ' fields.
                    If conditionalAdd Then
                        For j = 0 To conditionalFlag.Tables(0).Rows.Count - 1
                            If aCode.ItemName = conditionalFlag.Tables(0).Rows(j).Item("Field").ToString Then
                                aCode.Conditional = True
                                Exit For
                            End If
                        Next
                    End If

                    codeCount += 1
                    index += 1
                    aItem.Item = aCode
                    _Fields.Add(aItem.FieldName, aItem)
                Next
            End With
            err.SetLogs(Base.UIBase.CPLogLevelType.DetailLogs, "Get Code fields count=" & codeCount, "")
            If Not (ds Is Nothing) Then ds.Dispose()
            ' The text pass continues the same index, so every text, number and date field sorts
            ' after all code fields.
            ds = getFieldAttributes("Text")

            'get text fields structure
            With ds.Tables(0)
                For i = 0 To .Rows.Count - 1
                    If CBool(.Rows(i).Item("UnUsed")) Then Continue For
                    aItem = New Albezo.CommonServices.DataTypes.CPFieldItem
                    aItem.Index = index
                    aItem.FieldName = CStr(.Rows(i).Item("Item"))
                    ' FieldFormat "3" becomes Numeric, "4" becomes DateTime and any other value
                    ' Text; the raw number is also kept on the CPText below.
                    Select Case .Rows(i).Item("FieldFormat").ToString
                        Case "3"
                            aItem.FieldFormat = Albezo.CommonServices.Enumerations.CPFieldType.Numeric
                        Case "4"
                            aItem.FieldFormat = Albezo.CommonServices.Enumerations.CPFieldType.DateTime
                        Case Else
                            aItem.FieldFormat = Albezo.CommonServices.Enumerations.CPFieldType.Text
                    End Select

                    aText = New Albezo.CommonServices.DataTypes.CPText
                    aText.Caption = CStr(.Rows(i).Item("Caption"))
                    aText.FieldFormat = CByte(.Rows(i).Item("FieldFormat"))
                    aText.FieldName = CStr(.Rows(i).Item("Item"))
                    aText.ItemName = CStr(.Rows(i).Item("Field"))
                    ' A true flag becomes a nonzero byte; validateMetadata only tests it against
                    ' zero.
                    aText.DuplicateCheck = CByte(CBool(.Rows(i).Item("DuplicateCheck")))
                    aText.LockedAfterEntry = CBool(.Rows(i).Item("LockedAfterEntry"))

                    If CBool(.Rows(i).Item("Mandatory")) Or CBool(.Rows(i).Item("SystemMandatory")) Then aText.Mandatory = True

                    If _Entity = Albezo.CommonServices.Enumerations.CPEntity.Engagement AndAlso CBool(.Rows(i).Item("EngagementMandatory")) Then aText.Mandatory = True

                    ' Maximum and Minimum are read as numbers; validateMetadata treats 0 as no
                    ' bound.
                    aText.Maximum = CDbl(.Rows(i).Item("Maximum"))
                    aText.Minimum = CDbl(.Rows(i).Item("Minimum"))
                    aText.notEditable = CBool(.Rows(i).Item("NotEditable"))
                    aText.Calculation = CBool(.Rows(i).Item("Calculation"))

                    textCount += 1
                    index += 1

                    aItem.Item = aText
                    _Fields.Add(aItem.FieldName, aItem)
                Next
            End With

            err.SetLogs(Base.UIBase.CPLogLevelType.DetailLogs, "Get Text fields count=" & textCount, "")
            ret = ApiErrors.noError

            'clean up
            If Not (ds Is Nothing) Then ds.Dispose()
            ' Only the last code item built is still referenced here, so only its option list is
            ' cleared.
            If Not aCode Is Nothing Then aCode.CodeItems.Clear()
            aCode = Nothing
            aText = Nothing
            aItem = Nothing

        Catch ex As Exception
            err.CopyError(ex, True)
            ret = -1
        End Try
        ' Logs are written on every run here, not only when an error was recorded.
        err.WriteLogs(False)
        err.Dispose()
        Return ret
    End Function

    ''' <summary>
    ''' Returns the distinct fields that have condition formulas for the current entity. Engagement
    ''' rows are filtered by billing office, TaskAssignment is sent literally, and other entities
    ''' use the alias. Errors are copied into mCPEx, and an empty DataSet comes back when the query
    ''' never runs.
    ''' </summary>
    Private Function getConditionalFlag() As DataSet

        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        Dim ds As New DataSet

        Try
            Dim prms As New ArrayList()
            Dim lk As New ApiLookup With {.CPConnection = mCPCon}
            Dim strSql As String
            If _Entity = Albezo.CommonServices.Enumerations.CPEntity.Engagement Then
                ' The Entity column is upper-cased before being compared with the literal, so its
                ' stored case does not matter here.
                strSql = "SELECT DISTINCT Field,CodeTypeSummary FROM UDFConditionFieldFormula WITH (NOLOCK)  " & _
                            "WHERE UPPER(Entity)='ENGAGEMENT' AND BillingOfficeId=?"
                prms.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, COMUtility.String2Guid(_AdditionalId, False)))
            Else
                strSql = "SELECT DISTINCT Field,CodeTypeSummary FROM UDFConditionFieldFormula WITH (NOLOCK)  " & _
                            "WHERE UPPER(Entity)=?"
                If _Entity = Albezo.CommonServices.Enumerations.CPEntity.TaskAssignment Then
                    prms.Add(New CPDBParameter("@Entity", DbType.String, "TaskAssignment"))
                Else
                    prms.Add(New CPDBParameter("@Entity", DbType.String, _EntityAlias))
                End If
            End If

            ds = lk.executeDataSet(strSql, prms, CommandType.Text)
            lk.Dispose()
            lk.Dispose()
            prms = Nothing

        Catch ex As Exception
            err.CopyError(ex, True)
        Finally
            If err.HasError Then
                err.WriteLogs(False)
                mCPEx.CopyError(err, False)
            End If
            err.Dispose()
        End Try

        Return ds
    End Function

#Region "Get UDF Values"

    ''' <summary>
    ''' Loads the default UDF values used for a new record, when EntityId is empty, and by
    ''' SetDefaultValues. Resource needs a global workgroup id: if one cannot be resolved, no query
    ''' runs and an empty DataSet without tables is returned, so no defaults are applied. Engagement
    ''' adds its billing office; other entities send only the alias and the resource.
    ''' </summary>
    Private Function getDefaultValues() As DataSet

        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        Dim ds As New DataSet()
        Try

            Dim prms As New ArrayList()
            Dim lk As New ApiLookup
            lk.CPConnection = mCPCon
            Select Case _Entity
                Case Albezo.CommonServices.Enumerations.CPEntity.Resource
                    ' Resolved lazily the first time defaults are needed, because AdditionalId may
                    ' have been assigned before Entity was set to Resource.
                    If Len(_GlobalWorkgroupId) = 0 Then _GlobalWorkgroupId = setGlobalWorkgroupId()
                    If Len(_GlobalWorkgroupId) > 0 Then
                        With prms
                            .Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(_ResourceId, False)))
                            .Add(New CPDBParameter("@GlobalWorkgroupId", DbType.Guid, COMUtility.String2Guid(_GlobalWorkgroupId, False)))
                            .Add(New CPDBParameter("@WorkgroupId", DbType.Guid, COMUtility.String2Guid(_AdditionalId, False)))
                        End With
                        ds = lk.executeDataSet("GetSysDefUDFValuesforRes", prms, CommandType.StoredProcedure)
                    End If
                Case Albezo.CommonServices.Enumerations.CPEntity.Engagement
                    With prms
                        .Add(New CPDBParameter("@Entity", DbType.String, "Engagement"))
                        .Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(_ResourceId, False)))
                        .Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, COMUtility.String2Guid(_AdditionalId, False)))
                    End With
                    ds = lk.executeDataSet("GetSysDefUDFValues", prms, CommandType.StoredProcedure)
                Case Else
                    With prms
                        .Add(New CPDBParameter("@Entity", DbType.String, _EntityAlias))
                        .Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(_ResourceId, False)))
                    End With
                    ds = lk.executeDataSet("GetSysDefUDFValues", prms, CommandType.StoredProcedure)
            End Select
            prms = Nothing
            lk.Dispose()

        Catch ex As Exception
            err.CopyError(ex, True)
        Finally
            If err.HasError Then
                err.WriteLogs(False)
                mCPEx.CopyError(err, False)
            End If
            err.Dispose()
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Reads the stored UDF values of EntityId through GetUDFValues; rows have the same shape as
    ''' the default rows, with ItemName, FieldFormat and the UDFCode, UDFNumber, UDFDate and UDFText
    ''' columns, and the description at ordinal 2.
    ''' </summary>
    Private Function getUDFValues() As DataSet

        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        Dim ds As New DataSet()
        Try
            Dim prms As New ArrayList()
            Dim lk As New ApiLookup With {.CPConnection = mCPCon}
            If _Entity = Albezo.CommonServices.Enumerations.CPEntity.TaskAssignment Then
                prms.Add(New CPDBParameter("@Entity", DbType.String, "TaskAssignment"))
            Else
                prms.Add(New CPDBParameter("@Entity", DbType.String, _EntityAlias))
            End If
            prms.Add(New CPDBParameter("@EntityId", DbType.Guid, COMUtility.String2Guid(_EntityId, True)))
            ds = lk.executeDataSet("GetUDFValues", prms, CommandType.StoredProcedure)
            lk.Dispose()
            prms = Nothing

        Catch ex As Exception
            err.CopyError(ex, True)
        Finally
            If err.HasError Then
                mCPEx.CopyError(err, False)
                err.WriteLogs(False)
            End If
            err.Dispose()
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Copies stored values, or defaults when EntityId is empty, into the items of _Fields built by
    ''' getStructure, so it must run after that. Rows whose ItemName is not a known field are
    ''' ignored. When no table comes back the return value stays at the Integer default of zero, and
    ''' an exception returns AssignUDFFailed.
    ''' </summary>
    Private Function assignValues() As Integer
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        Try
            Dim ds As DataSet
            If Len(_EntityId) = 0 Then
                ds = getDefaultValues()
            Else
                ds = getUDFValues()
            End If

            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then
                Dim aItem As Albezo.CommonServices.DataTypes.CodeItem
                For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                    With ds.Tables(0)
                        If _Fields.ContainsKey(.Rows(i).Item("ItemName")) Then
                            Select Case .Rows(i).Item("FieldFormat").ToString
                                ' Each code row adds one more selected option, so a multi-select
                                ' field stored with three codes ends with three selected items;
                                ' the option text comes from the column at ordinal 2.
                                Case "1"

                                    aItem = New Albezo.CommonServices.DataTypes.CodeItem
                                    aItem.Text = .Rows(i).Item(2).ToString()
                                    aItem.Value = COMUtility.FormatGuid(.Rows(i).Item("UDFCode"), True)
                                    aItem.Selected = True
                                    CType(_Fields.Item(.Rows(i).Item("ItemName")).item, Albezo.CommonServices.DataTypes.CPCode).CodeItems.Add(aItem)

                                Case "3"
                                    ' Numbers go through CDec under the thread culture set in
                                    ' initial.
                                    CType(_Fields.Item(.Rows(i).Item("ItemName")).Item, Albezo.CommonServices.DataTypes.CPText).Value = CDec(.Rows(i).Item("UDFNumber"))
                                Case "4"
                                    ' Dates are parsed with CDate and stored in the sortable "s"
                                    ' pattern, yyyy-MM-ddTHH:mm:ss, which validateFormat and the
                                    ' save XML then accept.
                                    CType(_Fields.Item(.Rows(i).Item("ItemName")).Item, Albezo.CommonServices.DataTypes.CPText).Value = CDate(.Rows(i).Item("UDFDate").ToString).ToString("s")
                                Case Else
                                    CType(_Fields.Item(.Rows(i).Item("ItemName")).Item, Albezo.CommonServices.DataTypes.CPText).Value = .Rows(i).Item("UDFText").ToString
                            End Select
                        End If
                    End With
                Next
                assignValues = ApiErrors.noError
                aItem = Nothing
            End If
            If Not ds Is Nothing Then ds.Dispose()
        Catch ex As Exception
            assignValues = ApiErrors.AssignUDFFailed
            err.CopyError(ex, True)
        Finally
            If err.HasError Then
                mCPEx.CopyError(err, False)
                err.WriteLogs(False)
            End If
            err.Dispose()
        End Try
    End Function

#End Region

#End Region

#Region "Convert Methods"

    Private Function toUDFUDFXML(ByVal udfXML As String) As String
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        Dim ret As String = ""
        Try
            If Len(udfXML) > 0 Then
                Dim inDoc, outDoc As XmlDocument
                inDoc = New XmlDocument()
                outDoc = New XmlDocument()

                inDoc.LoadXml("<root><fields/></root>")
                inDoc.SelectSingleNode("root/fields").InnerXml = udfXML

                outDoc.LoadXml("<root/>")

                Dim i, j As Integer
                Dim aList As XmlNodeList = inDoc.SelectNodes("//fielditem[@fieldformat='1']")
                Dim aCodeList As XmlNodeList
                Dim aNode1, aNode2 As XmlElement
                Dim aAttr As XmlNode
                If Not aList Is Nothing AndAlso aList.Count > 0 Then
                    For i = 0 To aList.Count - 1
                        ' Only the first child of each fielditem, the cpcode element, is read, and
                        ' only when it has codeitem children.
                        If aList.Item(i).HasChildNodes AndAlso aList.Item(i).ChildNodes(0).HasChildNodes Then
                            aCodeList = aList.Item(i).ChildNodes.Item(0).ChildNodes
                            If Not aCodeList Is Nothing Then
                                For j = 0 To aCodeList.Count - 1
                                    ' Only the exact value "1" counts as selected; a codeitem
                                    ' without a selected attribute raises an exception, and the
                                    ' whole result becomes an empty string.
                                    If aCodeList.Item(j).Attributes("selected").Value = "1" Then
                                        aNode1 = outDoc.CreateElement("u")

                                        aNode2 = outDoc.CreateElement("ItemName")
                                        aAttr = outDoc.CreateTextNode(aList.Item(i).Attributes("fieldname").Value)
                                        aNode2.AppendChild(aAttr)
                                        aNode1.AppendChild(aNode2)

                                        aNode2 = outDoc.CreateElement("UDFCode")
                                        ' The code value is normalised through FormatGuid before
                                        ' being written as UDFCode.
                                        aAttr = outDoc.CreateTextNode(COMUtility.FormatGuid(aCodeList.Item(j).Attributes("value").Value, True))
                                        aNode2.AppendChild(aAttr)
                                        aNode1.AppendChild(aNode2)

                                        aNode2 = outDoc.CreateElement("Description")
                                        aAttr = outDoc.CreateTextNode(aCodeList.Item(j).Attributes("text").Value)
                                        aNode2.AppendChild(aAttr)
                                        aNode1.AppendChild(aNode2)


                                        outDoc.DocumentElement.AppendChild(aNode1)
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
                ret = outDoc.OuterXml
                outDoc = Nothing
                aList = Nothing
                aCodeList = Nothing
                aNode1 = Nothing
                aAttr = Nothing
            End If
        Catch ex As Exception
            ret = ""
            err.CopyError(ex, True)
        Finally
            If err.HasError Then
                err.WriteLogs(False)
                mCPEx.CopyError(err, False)
            End If
            err.Dispose()
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Wraps option rows as &lt;root&gt;&lt;cpcode name="codeName"&gt;&lt;codeitem text value
    ''' selected="0"/&gt;…&lt;/cpcode&gt;&lt;/root&gt;, taking the value from ordinal column 1 and
    ''' the text from ordinal 2 and turning DBNull into empty text; every option is written
    ''' unselected, whatever _Fields holds.
    ''' </summary>
    Private Function dsCodes2XML(ByVal codeName As String, ByVal ds As DataSet) As String
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        Dim ret As String = ""
        Try
            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml("<root><cpcode name=''/></root>")
            Dim aNodeCode As XmlNode
            aNodeCode = xmlDoc.SelectSingleNode("//cpcode")
            aNodeCode.Attributes("name").Value = codeName

            Dim aNode1 As XmlElement
            Dim aAttr As XmlAttribute
            Dim iCount As Integer
            For iCount = 0 To ds.Tables(0).Rows.Count - 1
                aNode1 = xmlDoc.CreateElement("codeitem")
                aAttr = xmlDoc.CreateAttribute("text")
                aAttr.Value = CStr(COMUtility.DBNull2Empty(ds.Tables(0).Rows(iCount).Item(2), DbType.String))
                aNode1.Attributes.Append(aAttr)

                aAttr = xmlDoc.CreateAttribute("value")
                aAttr.Value = CStr(COMUtility.DBNull2Empty(ds.Tables(0).Rows(iCount).Item(1), DbType.String))
                aNode1.Attributes.Append(aAttr)

                aAttr = xmlDoc.CreateAttribute("selected")
                aAttr.Value = 0
                aNode1.Attributes.Append(aAttr)

                aNodeCode.AppendChild(aNode1)
            Next
            ret = xmlDoc.OuterXml
            xmlDoc = Nothing
            aNodeCode = Nothing
            aNode1 = Nothing
            aAttr = Nothing

        Catch ex As Exception
            err.CopyError(ex, True)
        Finally
            If err.HasError Then
                err.WriteLogs(False)
                mCPEx.CopyError(err, False)
            End If
            err.Dispose()
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Merges option rows into the code field's option list without duplicates: existing items keep
    ''' their Selected state, and new rows are added unselected. Example: if the stored value X is
    ''' already selected and the rows bring X and Y, only Y is appended.
    ''' </summary>
    Private Sub appendOptions(ByVal fieldName As String, ByVal codeName As String, ByVal ds As DataSet)
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        Try
            Dim ht As New Hashtable
            Dim aCode As Albezo.CommonServices.DataTypes.CPCode = _Fields.Item(fieldName).Item
            If aCode Is Nothing Then err.SetError(ApiErrors.FieldItemNotExist, fieldName, True, "")

            Dim i As Integer
            For i = 0 To aCode.CodeItems.Count - 1
                ' Existing values are normalised through ValidatedId before being used as keys, so
                ' the same id written in another form still matches a row.
                ht.Add(COMUtility.ValidatedId(aCode.CodeItems.Item(i).Value, False, False), vbNull)
            Next

            Dim aItem As Albezo.CommonServices.DataTypes.CodeItem
            For i = 0 To ds.Tables(0).Rows.Count - 1
                aItem = New Albezo.CommonServices.DataTypes.CodeItem
                aItem.Text = ds.Tables(0).Rows(i).Item(2).ToString()
                aItem.Value = ds.Tables(0).Rows(i).Item(1).ToString()
                aItem.Selected = False

                ' New rows are compared in normalised form but stored under their raw value, which
                ' also stops a later duplicate row in the same result set.
                If Not ht.Contains(COMUtility.ValidatedId(aItem.Value, True, False)) Then
                    aCode.CodeItems.Add(aItem)
                    ht.Add(aItem.Value, vbNull)
                End If
            Next

            ht.Clear()
            ht = Nothing
            aItem = Nothing
            aCode = Nothing

        Catch ex As Exception
            err.CopyError(ex, True)
        Finally
            If err.HasError Then
                err.WriteLogs(False)
                mCPEx.CopyError(err, False)
            End If
            err.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Loads the option lists of all code fields that are neither entity-based nor conditional. The
    ''' current selections are first snapshotted as udfudf XML, so each option query sees what the
    ''' other fields hold; interGetCodeOptions appends the options into _Fields, and its XML return
    ''' is discarded here.
    ''' </summary>
    Private Sub getFieldOptions()

        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        Try
            If Not _Fields Is Nothing AndAlso _Fields.Count > 0 Then
                Dim udfudfXML As String = fieldsToXML(False)
                udfudfXML = toUDFUDFXML(udfudfXML)

                ' An empty snapshot is treated as a conversion failure; it also happens when no
                ' code field has a selected option, because toUDFUDFXML then returns "<root/>",
                ' which is not empty, so only a parse failure reaches this.
                If Len(udfudfXML) = 0 Then err.SetError(ApiErrors.ConvertFailed, "Fail to convert UDFUDF string.", True, "")

                Dim entry As KeyValuePair(Of String, Albezo.CommonServices.DataTypes.CPFieldItem)
                Dim aItem As Albezo.CommonServices.DataTypes.CPFieldItem
                Dim aCode As Albezo.CommonServices.DataTypes.CPCode

                For Each entry In _Fields
                    aItem = entry.Value
                    If aItem.FieldFormat = Albezo.CommonServices.Enumerations.CPFieldType.Code Then
                        aCode = aItem.Item
                        If Not aCode.EntityBased And Not aCode.Conditional Then
                            ' ItemName is the Field-column name, which interGetCodeOptions
                            ' prefixes with the alias to find the field again.
                            interGetCodeOptions(aCode.ItemName, udfudfXML, "", "")
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            err.CopyError(ex, True)
        Finally
            If err.HasError Then
                err.WriteLogs(False)
                mCPEx.CopyError(err, False)
            End If
            err.Dispose()
        End Try
    End Sub

    ' Internal getCodeOptions function doesn't validate the parameters.
    Private Function interGetCodeOptions(ByVal codeName As String, Optional ByVal udfudfXML As String = "", Optional ByVal filterFieldsXML As String = "", Optional ByVal searchString As String = "") As String
        ' Searches the options of one code field and returns them as cpcode XML, merging them into
        ' _Fields on the way. The parameters are not validated here, unlike GetCodeOptions;
        ' Resource uses SearchUDFCodesForRes with its workgroup ids, and all other entities use
        ' SearchUDFCodes.
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        Dim ds As DataSet
        Dim ret As String = ""

        err.SetLogs(Base.UIBase.CPLogLevelType.DeepLogs, codeName, "codeName:")
        err.SetLogs(Base.UIBase.CPLogLevelType.DeepLogs, udfudfXML, "udfudfXML:")
        err.SetLogs(Base.UIBase.CPLogLevelType.DeepLogs, filterFieldsXML, "filterFieldsXML:")
        err.SetLogs(Base.UIBase.CPLogLevelType.DeepLogs, searchString, "searchString:")

        Try
            ' The field key is the alias plus the code name, for example "Task" + "Code2" gives
            ' "TaskCode2"; a name that is not in _Fields is reported as FieldItemNotExist.
            Dim fieldName As String = _EntityAlias + codeName
            If Not _Fields.ContainsKey(fieldName) Then err.SetError(ApiErrors.FieldItemNotExist, "", True, "")

            ds = New DataSet

            Dim prms As New ArrayList()
            Dim lk As New ApiLookup
            lk.CPConnection = mCPCon

            If _Entity = Albezo.CommonServices.Enumerations.CPEntity.Resource Then
                prms.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(_ResourceId, False)))
                prms.Add(New CPDBParameter("@CodeTypes", DbType.String, fieldName))
                prms.Add(New CPDBParameter("@Entity", DbType.String, _EntityAlias))
                prms.Add(New CPDBParameter("@EntityId", DbType.Guid, COMUtility.String2Guid(_EntityId, True)))
                prms.Add(New CPDBParameter("@SearchStr", DbType.String, COMUtility.Empty2Nothing(searchString, DbType.String, COMUtility.CPRetType.ReturnDBNull, "")))
                prms.Add(New CPDBParameter("@GlobalWorkgroupId", DbType.Guid, COMUtility.String2Guid(_GlobalWorkgroupId, False)))
                prms.Add(New CPDBParameter("@WorkgroupId", DbType.Guid, COMUtility.String2Guid(_AdditionalId, False)))
                prms.Add(New CPDBParameter("@UDFConditionXML", DbType.String, COMUtility.Empty2Nothing(filterFieldsXML, DbType.String, COMUtility.CPRetType.ReturnDBNull, "")))
                prms.Add(New CPDBParameter("@UDFUDFConditionXML", DbType.String, COMUtility.Empty2Nothing(udfudfXML, DbType.String, COMUtility.CPRetType.ReturnDBNull, "")))
                prms.Add(New CPDBParameter("@EnforceResultCap", DbType.Boolean, False))
                ds = lk.executeDataSet("SearchUDFCodesForRes", prms, CommandType.StoredProcedure)
            Else
                Dim additionalId As String = ""
                ' Only Engagement sends its billing office; other entities convert an empty string
                ' for @BillingOfficeId.
                If _Entity = Albezo.CommonServices.Enumerations.CPEntity.Engagement Then additionalId = _AdditionalId

                prms.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(_ResourceId, False)))
                prms.Add(New CPDBParameter("@CodeTypes", DbType.String, fieldName))
                If _Entity = Albezo.CommonServices.Enumerations.CPEntity.TaskAssignment Then
                    prms.Add(New CPDBParameter("@Entity", DbType.String, "TaskAssignment"))
                Else
                    prms.Add(New CPDBParameter("@Entity", DbType.String, _EntityAlias))
                End If

                prms.Add(New CPDBParameter("@EntityId", DbType.Guid, COMUtility.String2Guid(_EntityId, True)))
                prms.Add(New CPDBParameter("@SearchStr", DbType.String, COMUtility.Empty2Nothing(searchString, DbType.String, COMUtility.CPRetType.ReturnDBNull, "")))
                prms.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, COMUtility.String2Guid(additionalId, True)))
                prms.Add(New CPDBParameter("@UDFConditionXML", DbType.String, COMUtility.Empty2Nothing(filterFieldsXML, DbType.String, COMUtility.CPRetType.ReturnDBNull, "")))
                prms.Add(New CPDBParameter("@UDFUDFConditionXML", DbType.String, COMUtility.Empty2Nothing(udfudfXML, DbType.String, COMUtility.CPRetType.ReturnDBNull, "")))
                prms.Add(New CPDBParameter("@Source", DbType.String, ""))
                prms.Add(New CPDBParameter("@EnforceResultCap", DbType.Boolean, False))
                ds = lk.executeDataSet("SearchUDFCodes", prms, CommandType.StoredProcedure)
            End If

            If ds Is Nothing Then err.CopyError(lk.CPException(), True)

            ' The result goes two ways: appendOptions adds it to _Fields, and dsCodes2XML builds
            ' the returned XML from the same rows.
            If ds.Tables.Count > 0 Then
                appendOptions(fieldName, codeName, ds)
                ret = dsCodes2XML(codeName, ds)
            End If
            err.SetLogs(Base.UIBase.CPLogLevelType.TopLevelLogs, ret, "")

            udfudfXML = String.Empty

            If Not ds Is Nothing Then ds.Dispose()
            prms.Clear()
            prms = Nothing
            lk.Dispose()
        Catch ex As Exception
            err.CopyError(ex, True)
        Finally
            If err.HasError Then err.WriteLogs(False)
            udfudfXML = Nothing
            err.Dispose()
        End Try

        Return ret
    End Function

  ''' <summary>
  ''' Serialises _Fields into a sequence of fielditem elements ordered by index, without any
  ''' wrapper, which callers then place inside a fields element or wrap themselves. Code fields
  ''' become cpcode with codeitem children, and all other formats become one cptext. withMetadata
  ''' adds mandatory for codes, and mandatory, maximum, minimum, noteditable, lockedafterentry and
  ''' duplicatecheck for the other fields. Returns an empty string on failure.
  ''' </summary>
  Private Function fieldsToXML(Optional ByVal withMetadata As Boolean = False) As String
    Dim err As ApiException = mCPEx.Clone
    err.SetSource(New System.Diagnostics.StackFrame)

    Dim xmlDoc As New XmlDocument()
    Dim fieldsListNode As XmlNode
    Dim itemNode As XmlElement
    Dim attrNode As XmlAttribute
    Dim elementNode As XmlElement
    Dim codeItemNode As XmlElement

    Try
      xmlDoc.LoadXml(UDFTEMPLATE)
      fieldsListNode = xmlDoc.SelectSingleNode("//fields")

      If Not _Fields Is Nothing Then
        Dim entry As KeyValuePair(Of String, Albezo.CommonServices.DataTypes.CPFieldItem)
        Dim aItem As Albezo.CommonServices.DataTypes.CPFieldItem
        Dim i As Integer

        For Each entry In _Fields
          aItem = entry.Value
          itemNode = xmlDoc.CreateElement("fielditem")

          attrNode = xmlDoc.CreateAttribute("index")
          attrNode.Value = CStr(aItem.Index)
          itemNode.Attributes.Append(attrNode)

          attrNode = xmlDoc.CreateAttribute("fieldname")
          attrNode.Value = aItem.FieldName
          itemNode.Attributes.Append(attrNode)

          attrNode = xmlDoc.CreateAttribute("fieldformat")
          ' The format is written as its numeric byte, so code fields carry fieldformat="1", which
          ' toUDFUDFXML and removeEmptyNodes test for.
          attrNode.Value = CStr(CByte(aItem.FieldFormat))
          itemNode.Attributes.Append(attrNode)

          If aItem.FieldFormat = Albezo.CommonServices.Enumerations.CPFieldType.Code Then
            elementNode = xmlDoc.CreateElement("cpcode")

            attrNode = xmlDoc.CreateAttribute("name")
            attrNode.Value = CType(aItem.Item, Albezo.CommonServices.DataTypes.CPCode).ItemName
            elementNode.Attributes.Append(attrNode)

            attrNode = xmlDoc.CreateAttribute("caption")
            attrNode.Value = CType(aItem.Item, Albezo.CommonServices.DataTypes.CPCode).Caption
            elementNode.Attributes.Append(attrNode)

            attrNode = xmlDoc.CreateAttribute("multiselect")
            attrNode.Value = CStr(IIf(CType(aItem.Item, Albezo.CommonServices.DataTypes.CPCode).MultiSelect, 1, 0))
            elementNode.Attributes.Append(attrNode)

            ' entitybased and conditional are always written, whatever withMetadata says, because
            ' readers of the XML need them to decide whether to request options.
            attrNode = xmlDoc.CreateAttribute("entitybased")
            attrNode.Value = CStr(IIf(CType(aItem.Item, Albezo.CommonServices.DataTypes.CPCode).EntityBased, 1, 0))
            elementNode.Attributes.Append(attrNode)

            attrNode = xmlDoc.CreateAttribute("conditional")
            attrNode.Value = CStr(IIf(CType(aItem.Item, Albezo.CommonServices.DataTypes.CPCode).Conditional, 1, 0))
            elementNode.Attributes.Append(attrNode)

            If withMetadata Then
              attrNode = xmlDoc.CreateAttribute("mandatory")
              attrNode.Value = CStr(IIf(CType(aItem.Item, Albezo.CommonServices.DataTypes.CPCode).Mandatory, 1, 0))
              elementNode.Attributes.Append(attrNode)
            End If

            If CType(aItem.Item, Albezo.CommonServices.DataTypes.CPCode).CodeItems.Count > 0 Then
              For i = 0 To CType(aItem.Item, Albezo.CommonServices.DataTypes.CPCode).CodeItems.Count - 1
                codeItemNode = xmlDoc.CreateElement("codeitem")

                attrNode = xmlDoc.CreateAttribute("text")
                attrNode.Value = CType(aItem.Item, Albezo.CommonServices.DataTypes.CPCode).CodeItems(i).Text
                codeItemNode.Attributes.Append(attrNode)

                attrNode = xmlDoc.CreateAttribute("value")
                attrNode.Value = CType(aItem.Item, Albezo.CommonServices.DataTypes.CPCode).CodeItems(i).Value
                codeItemNode.Attributes.Append(attrNode)

                attrNode = xmlDoc.CreateAttribute("selected")
                attrNode.Value = CStr(IIf(CType(aItem.Item, Albezo.CommonServices.DataTypes.CPCode).CodeItems(i).Selected, 1, 0))
                codeItemNode.Attributes.Append(attrNode)

                elementNode.AppendChild(codeItemNode)
              Next
            End If
          Else
            elementNode = xmlDoc.CreateElement("cptext")

            attrNode = xmlDoc.CreateAttribute("name")
            attrNode.Value = CType(aItem.Item, Albezo.CommonServices.DataTypes.CPText).ItemName
            elementNode.Attributes.Append(attrNode)

            attrNode = xmlDoc.CreateAttribute("caption")
            attrNode.Value = CType(aItem.Item, Albezo.CommonServices.DataTypes.CPText).Caption
            elementNode.Attributes.Append(attrNode)

            attrNode = xmlDoc.CreateAttribute("value")
            ' The value is written through CStr, so a number stored by assignValues appears in the
            ' thread's culture format.
            attrNode.Value = CStr(CType(aItem.Item, Albezo.CommonServices.DataTypes.CPText).Value)
            elementNode.Attributes.Append(attrNode)

            If withMetadata Then
              attrNode = xmlDoc.CreateAttribute("mandatory")
              attrNode.Value = CStr(IIf(CType(aItem.Item, Albezo.CommonServices.DataTypes.CPText).Mandatory, 1, 0))
              elementNode.Attributes.Append(attrNode)

              attrNode = xmlDoc.CreateAttribute("maximum")
              attrNode.Value = CStr(CType(aItem.Item, Albezo.CommonServices.DataTypes.CPText).Maximum)
              elementNode.Attributes.Append(attrNode)

              attrNode = xmlDoc.CreateAttribute("minimum")
              attrNode.Value = CStr(CType(aItem.Item, Albezo.CommonServices.DataTypes.CPText).Minimum)
              elementNode.Attributes.Append(attrNode)

              attrNode = xmlDoc.CreateAttribute("noteditable")
              attrNode.Value = CStr(IIf(CType(aItem.Item, Albezo.CommonServices.DataTypes.CPText).notEditable, 1, 0))
              elementNode.Attributes.Append(attrNode)

              attrNode = xmlDoc.CreateAttribute("lockedafterentry")
              attrNode.Value = CStr(IIf(CType(aItem.Item, Albezo.CommonServices.DataTypes.CPText).LockedAfterEntry, 1, 0))
              elementNode.Attributes.Append(attrNode)

              attrNode = xmlDoc.CreateAttribute("duplicatecheck")
              attrNode.Value = CStr(IIf(CBool(CType(aItem.Item, Albezo.CommonServices.DataTypes.CPText).DuplicateCheck), 1, 0))
              elementNode.Attributes.Append(attrNode)
            End If
          End If
          itemNode.AppendChild(elementNode)

          'append item to fields node.
          fieldsListNode.AppendChild(itemNode)
        Next

      End If
      Dim newNode As XmlNode
      Dim nodeIterator As XPath.XPathNodeIterator
      Dim sortExpr As XPath.XPathExpression
      Dim navExist As XPath.XPathNavigator

      ' The sort pass moves each fielditem into a detached newNode in index order; newNode is
      ' never attached to the document.
      newNode = xmlDoc.CreateElement("newNode")
      navExist = xmlDoc.CreateNavigator()
      sortExpr = navExist.Compile("root/udf/fields/fielditem")
      ' A numeric sort keeps indexes in value order: 2 comes before 10, where a text sort would
      ' put "10" first.
      sortExpr.AddSort("@index", XmlSortOrder.Ascending, XmlCaseOrder.None, "", XmlDataType.Number)
      nodeIterator = navExist.Select(sortExpr)

      Dim fieldName As String
      Dim oldNode As XmlNode
      While nodeIterator.MoveNext
        fieldName = nodeIterator.Current.GetAttribute("fieldname", nodeIterator.Current.NamespaceURI)
        ' Each sorted node is found again by its fieldname; AppendChild moves it out of the fields
        ' list, so every field appears once in the output.
        oldNode = xmlDoc.SelectSingleNode("//fielditem[@fieldname='" & fieldName & "']")
        If Not oldNode Is Nothing Then newNode.AppendChild(oldNode)
      End While

      fieldsToXML = newNode.InnerXml
      sortExpr = Nothing
      nodeIterator = Nothing
      newNode = Nothing
      oldNode = Nothing
    Catch ex As Exception
      fieldsToXML = ""
      err.CopyError(ex, True)
    Finally
      If err.HasError Then
        err.WriteLogs(False)
        mCPEx.CopyError(err, False)
      End If
      err.Dispose()
      xmlDoc = Nothing
      fieldsListNode = Nothing
      attrNode = Nothing
      itemNode = Nothing
      elementNode = Nothing
      codeItemNode = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Trims the default-format XML for GetUDF: codeitems that are not selected are emptied, and
  ''' whole fielditems without content are dropped. Returns an empty string for empty input, for
  ''' input with no fields, or on a parse failure; in that case toXML leaves the fields element
  ''' empty.
  ''' </summary>
  Private Function removeEmptyNodes(ByVal sxmlUDF As String) As String
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        Dim xmlDoc As New XmlDocument()
        Dim fieldsNode As XmlNode
        Dim codeNodeList As XmlNodeList
        Dim j As Integer
        Dim ret As String = String.Empty

        Try
            If Len(sxmlUDF) > 0 Then
                xmlDoc.LoadXml("<root><fields/></root>")
                fieldsNode = xmlDoc.SelectSingleNode("root/fields")
                fieldsNode.InnerXml = sxmlUDF
                If fieldsNode.HasChildNodes Then
                    ' 1. Remove <codeitem ... selected="">
                    codeNodeList = xmlDoc.SelectNodes("//codeitem[@selected!='1']")
                    If Not codeNodeList Is Nothing Then
                        For j = codeNodeList.Count - 1 To 0 Step -1
                            codeNodeList.Item(j).RemoveAll()
                        Next
                    End If
                    ' 2. Remove <fielditem ... index="" > if no <cpcode name="" > exist.
                    ' 3. Remove <fielditem ... index="" > if no <cptext name="" > exist.
                    For j = fieldsNode.ChildNodes.Count - 1 To 0 Step -1
                        ' A code field is dropped only when its cpcode has no children at all; any
                        ' other field is dropped when its cptext value is empty, so value="" goes
                        ' and value="12" stays.
                        If fieldsNode.ChildNodes(j).Attributes("fieldformat").Value = "1" Then
                            If Not fieldsNode.ChildNodes(j).ChildNodes(0).HasChildNodes Then
                                fieldsNode.RemoveChild(fieldsNode.ChildNodes(j))
                            End If
                        ElseIf fieldsNode.ChildNodes(j).ChildNodes(0).Attributes("value").Value = "" Then
                            fieldsNode.RemoveChild(fieldsNode.ChildNodes(j))
                        End If
                    Next

                    ret = fieldsNode.InnerXml
                End If
            End If
            xmlDoc.RemoveAll()

        Catch ex As Exception
            ret = String.Empty
            err.CopyError(ex, True)
        Finally
            If err.HasError Then
                err.WriteLogs(False)
                mCPEx.CopyError(err, False)
            End If
            err.Dispose()
            xmlDoc = Nothing
            fieldsNode = Nothing
            codeNodeList = Nothing
        End Try

        Return ret
    End Function

  ''' <summary>
  ''' Fills defaults into a create request's XML in place, through the ByRef document, before
  ''' getFieldsFromXML reads it. Only non-empty defaults are applied, and values the caller already
  ''' entered are kept. Returns noError when the default table exists, the Integer default of zero
  ''' when none comes back, and AssignUDFFailed on an exception.
  ''' </summary>
  Private Function SetDefaultValues(ByRef XmlDoc As System.Xml.XmlDocument) As Integer
    Dim err As ApiException = mCPEx.Clone
    err.SetSource(New System.Diagnostics.StackFrame)

    Dim aNode, bNode As XmlNode
    Dim aElement As XmlElement
    Dim i As Integer

    Dim ds As DataSet = Nothing
    Dim sDefault As String = String.Empty
    Dim sEntity As String = String.Empty
    Dim sField As String = String.Empty
    Dim sCaption As String = String.Empty

    Try

      ' The entity text from the document is used to strip the prefix from each default's ItemName
      ' below.
      If Not XmlDoc.SelectSingleNode("//udf/entity") Is Nothing Then sEntity = Trim(XmlDoc.SelectSingleNode("//udf/entity").InnerText)

      ds = getDefaultValues()
      If Not IsNothing(ds) AndAlso ds.Tables.Count > 0 Then
        For i = 0 To ds.Tables(0).Rows.Count - 1
          Select Case ds.Tables(0).Rows(i)("FieldFormat").ToString
            Case "1" ' Codes by CodeId
              sDefault = ds.Tables(0).Rows(i)("UDFCode").ToString
            Case "3" ' Numbers
              sDefault = ds.Tables(0).Rows(i)("UDFNumber").ToString
            Case "4" ' Dates
              sDefault = ds.Tables(0).Rows(i)("UDFDate").ToString
            Case Else
              sDefault = ds.Tables(0).Rows(i)("UDFText").ToString
          End Select
          If sDefault <> "" Then
            ' TaskAssignment is shortened to match the "Task" prefix that field names carry.
            If (sEntity = "TaskAssignment") Then sEntity = "Task"
            ' Example: ItemName "TaskCode3" with the entity "Task" (length 4) gives "Code3", the
            ' name stored on cpcode and cptext elements. A row whose ItemName is shorter than the
            ' entity text throws and ends the whole method.
            sField = ds.Tables(0).Rows(i)("ItemName").Substring(sEntity.Length)
            sCaption = ds.Tables(0).Rows(i)(2).ToString()
            If (ds.Tables(0).Rows(i)("FieldFormat").ToString = "1") Then ' Codes
              aNode = XmlDoc.SelectSingleNode("//udf/fields/fielditem/cpcode[@name='" + sField + "']")
              If Not aNode Is Nothing Then
                'code item with no value exists, use it.
                bNode = XmlDoc.SelectSingleNode("//udf/fields/fielditem/cpcode/codeitem[../@name=""" + sField + """ and (@text!="""" or @value!="""") and not(@defaulted)]")
                If bNode Is Nothing Then
                  ' Otherwise an option with both text and value empty is filled in place; if
                  ' there is none, a new option is appended. Either way it is marked selected and
                  ' defaulted="1", so a later pass treats it as a default rather than user input.
                  bNode = XmlDoc.SelectSingleNode("//udf/fields/fielditem/cpcode/codeitem[../@name=""" + sField + """ and (@text="""" and @value="""")]")
                  If bNode Is Nothing Then
                    aElement = XmlDoc.CreateElement("codeitem")
                    aElement.SetAttribute("text", ds.Tables(0).Rows(i).Item(2).ToString)
                    aElement.SetAttribute("value", sDefault)
                    aElement.SetAttribute("selected", "1")
                    aElement.SetAttribute("defaulted", "1")
                    aNode.AppendChild(aElement)
                  ElseIf bNode.Attributes("value").Value = "" Then
                    bNode.Attributes("value").Value = sDefault
                    bNode.Attributes("selected").Value = 1
                    Dim attr As XmlAttribute = XmlDoc.CreateAttribute("defaulted")
                    attr.Value = "1"
                    bNode.Attributes.Append(attr)
                  End If
                End If
              End If
            Else
              aNode = XmlDoc.SelectSingleNode("//udf/fields/fielditem/cptext[@name='" + sField + "']")
              If Not aNode Is Nothing Then
                ' Text, number and date defaults go only into cptext elements whose value is still
                ' empty.
                If aNode.Attributes("value").Value = "" Then
                  ' Don't overwrite editted text box.
                  aNode.Attributes("value").Value = sDefault
                End If
              End If
            End If
          End If
        Next


        SetDefaultValues = ApiErrors.noError
      End If
      If Not (ds Is Nothing) Then ds.Dispose()
    Catch ex As Exception
      SetDefaultValues = ApiErrors.AssignUDFFailed
      err.CopyError(ex, True)
    Finally
      If err.HasError Then
        mCPEx.CopyError(err, False)
        err.WriteLogs(False)
      End If
      err.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Applies UDF XML to _Fields. It first reloads the structure and options through GetUDF with
  ''' URTmetaOptions, which replaces _Fields and _sxmlUDF, and then copies each fielditem's
  ''' selections or value onto the matching field. Returns xmlStructureInvalid for empty input,
  ''' noError once parsing finished, and unknownError on an exception; option values that are
  ''' unknown become warnings and then an error.
  ''' </summary>
  Private Function getFieldsFromXML(ByVal xmlUDF As String) As Integer
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        Dim xmlDoc As New XmlDocument
        Dim fieldNodes As XmlNodeList
        Dim aCode As Albezo.CommonServices.DataTypes.CPCode
        Dim aItem As Albezo.CommonServices.DataTypes.CodeItem
        Dim i, j As Integer
        Dim matching As Boolean
        Dim fieldName As String

        Try
            getFieldsFromXML = ApiErrors.xmlStructureInvalid
            If Len(xmlUDF) > 0 Then
                xmlDoc.LoadXml(xmlUDF)

                ' Without a loaded structure there is nothing to match against; this call also
                ' means values previously held in _Fields are replaced by those in the XML.
                If Len(GetUDF(Base.UIBase.CPUDFReturnType.URTmetaOptions)) = 0 Then
                    err.SetError(ApiErrors.ConvertFailed, "Get UDF structure failed.", True, "")
                End If

                ' Defaults are merged into the document only for an explicit create action, so
                ' updates never overwrite fields with defaults.
                If Not xmlDoc.SelectSingleNode("//action") Is Nothing AndAlso xmlDoc.SelectSingleNode("//action").InnerText = "create" Then
                    Dim nRet As Short = SetDefaultValues(xmlDoc)
                End If

                fieldNodes = xmlDoc.SelectNodes("//fielditem")
                If Not fieldNodes Is Nothing AndAlso fieldNodes.Count > 0 Then
                    For i = 0 To fieldNodes.Count - 1
                        ' A fielditem without children is skipped, and its field keeps the state
                        ' the reload gave it.
                        If fieldNodes(i).HasChildNodes Then
                            fieldName = fieldNodes(i).Attributes("fieldname").Value
                            ' An unknown field name records error -12 with the name in the
                            ' message.
                            If Not _Fields.ContainsKey(fieldName) Then err.SetError(-12, "FieldItem [" & fieldName & "] does not exist.", True, "")

                            If _Fields.Item(fieldName).FieldFormat = Albezo.CommonServices.Enumerations.CPFieldType.Code Then
                                aCode = _Fields.Item(fieldName).Item
                                If fieldNodes(i).FirstChild.HasChildNodes AndAlso fieldNodes(i).FirstChild.ChildNodes.Count > 0 Then
                                    ' Options are fetched on demand only when none are loaded, the
                                    ' code is not conditional and a value is already selected.
                                    If aCode.CodeItems.Count = 0 AndAlso Not aCode.Conditional AndAlso aCode.SelectedValue <> "" Then
                                        GetCodeOptions(aCode.ItemName, "", "", "")
                                    End If

                                    If aCode.CodeItems.Count > 0 Then
                                        ' With options loaded, each XML codeitem must match an
                                        ' existing option by normalised value; a match takes its
                                        ' selected flag, so "1" turns selection on and "0" turns
                                        ' it off, and an empty flag leaves the option unchanged.
                                        For j = 0 To fieldNodes(i).FirstChild.ChildNodes.Count - 1
                                            matching = False
                                            For Each aItem In aCode.CodeItems
                                                If COMUtility.ValidatedId(aItem.Value, True, False) = COMUtility.ValidatedId(fieldNodes(i).FirstChild.ChildNodes(j).Attributes("value").Value, True, False) Then
                                                    If Not fieldNodes(i).FirstChild.ChildNodes(j).Attributes("selected") Is Nothing Then
                                                        If Len(fieldNodes(i).FirstChild.ChildNodes(j).Attributes("selected").Value.ToString) > 0 Then
                                                            aItem.Selected = CBool(fieldNodes(i).FirstChild.ChildNodes(j).Attributes("selected").Value)
                                                        End If
                                                    End If
                                                    matching = True
                                                    Exit For
                                                End If
                                            Next
                                            ' Each unmatched value adds a warning, and the
                                            ' warnings become one error after the loop.
                                            If Not matching Then err.SetWarnings("The option " + fieldNodes(i).FirstChild.ChildNodes(j).Attributes("value").Value + " does not exist.")
                                        Next
                                    Else
                                        ' With no options, for example conditional or entity-based
                                        ' codes, the XML's codeitems are taken as they are and
                                        ' become the option list.
                                        For j = 0 To fieldNodes(i).FirstChild.ChildNodes.Count - 1
                                            aItem = New Albezo.CommonServices.DataTypes.CodeItem
                                            aItem.Text = fieldNodes(i).FirstChild.ChildNodes(j).Attributes("text").Value
                                            aItem.Value = fieldNodes(i).FirstChild.ChildNodes(j).Attributes("value").Value
                                            If Not fieldNodes(i).FirstChild.ChildNodes(j).Attributes("selected") Is Nothing Then
                                                If Len(fieldNodes(i).FirstChild.ChildNodes(j).Attributes("selected").Value.ToString) > 0 Then
                                                    aItem.Selected = CBool(fieldNodes(i).FirstChild.ChildNodes(j).Attributes("selected").Value)
                                                End If
                                            End If
                                            aCode.CodeItems.Add(aItem)
                                        Next
                                    End If
                                End If
                            Else
                                ' For non-code fields the value comes from the first child's value
                                ' attribute, the cptext element, as a plain string with no format
                                ' check here.
                                CType(_Fields.Item(fieldName).Item, Albezo.CommonServices.DataTypes.CPText).Value = fieldNodes(i).FirstChild.Attributes("value").Value
                            End If
                        End If
                    Next
                End If

                getFieldsFromXML = ApiErrors.noError

                ' Checking warnings. Set error to stop execution.
                If err.Warnings.Count > 0 Then
                    ' The False flag differs from the other SetError calls; the error is still
                    ' recorded and logged in the Finally block.
                    err.SetError(ApiErrors.FieldItemNotExist, "UDF XML does not match the structure.", False, "")
                End If
            End If

        Catch ex As Exception
            getFieldsFromXML = ApiErrors.unknownError
            err.CopyError(ex, True)
        Finally
            xmlDoc = Nothing
            fieldNodes = Nothing
            aCode = Nothing
            aItem = Nothing
            If err.HasError Then err.WriteLogs(False)
        End Try
        err.Dispose()

    End Function

    ''' <summary>
    ''' Builds the document that saveByXML sends to UDF_SaveAll: &lt;root&gt;&lt;element elementid
    ''' additionalid&gt;&lt;codes/&gt;&lt;texts/&gt;&lt;numbers/&gt;&lt;dates/&gt;&lt;/element&gt;&lt;/root&gt;,
    ''' with one entry per field in the matching group. Every field is written, whether or not it
    ''' holds a value.
    ''' </summary>
    Private Function fieldsToSaveXML() As String
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        Dim xmlDoc As New XmlDocument()
        Dim fieldsNode As XmlNode
        Dim itemNode As XmlNode
        Dim attrNode As XmlAttribute
        Dim item As KeyValuePair(Of String, Albezo.CommonServices.DataTypes.CPFieldItem)
        Dim aItem As Albezo.CommonServices.DataTypes.CPFieldItem
        Dim aCode As Albezo.CommonServices.DataTypes.CPCode
        Dim aCodeItem As Albezo.CommonServices.DataTypes.CodeItem
        Dim aText As Albezo.CommonServices.DataTypes.CPText

        Try
            xmlDoc.LoadXml("<root><element elementid=''><codes/><texts/><numbers/><dates/></element></root>")
            fieldsNode = xmlDoc.SelectSingleNode("//element")
            fieldsNode.Attributes("elementid").Value = _EntityId
            ' additionalid is added only when _AdditionalId is set and differs from the all-zero
            ' GUID string.
            If (Not _AdditionalId Is Nothing) AndAlso (Not _AdditionalId = "00000000-0000-0000-0000-000000000000") Then
                attrNode = xmlDoc.CreateAttribute("additionalid")
                attrNode.Value = _AdditionalId
                fieldsNode.Attributes.Append(attrNode)
            End If
            Dim assignedItem As Boolean

            If Not _Fields Is Nothing AndAlso _Fields.Count > 0 Then
                For Each item In _Fields
                    aItem = item.Value
                    Select Case aItem.FieldFormat
                        Case Albezo.CommonServices.Enumerations.CPFieldType.Code
                            ' A code field writes one <code itemname codeid> per selected option;
                            ' if none is selected, one entry with the all-zero codeid is written
                            ' below, so the field still appears.
                            assignedItem = False
                            fieldsNode = xmlDoc.SelectSingleNode("//codes")
                            If Not aItem.Item Is Nothing Then
                                aCode = CType(aItem.Item, Albezo.CommonServices.DataTypes.CPCode)

                                For Each aCodeItem In aCode.CodeItems
                                    If aCodeItem.Selected = True Then
                                        itemNode = xmlDoc.CreateElement("code")

                                        attrNode = xmlDoc.CreateAttribute("itemname")
                                        attrNode.Value = aItem.FieldName
                                        itemNode.Attributes.Append(attrNode)

                                        attrNode = xmlDoc.CreateAttribute("codeid")
                                        attrNode.Value = COMUtility.FormatGuid(aCodeItem.Value, True)
                                        itemNode.Attributes.Append(attrNode)

                                        fieldsNode.AppendChild(itemNode)
                                        assignedItem = True
                                    End If
                                Next
                            End If
                            If Not assignedItem Then
                                itemNode = xmlDoc.CreateElement("code")

                                attrNode = xmlDoc.CreateAttribute("itemname")
                                attrNode.Value = aItem.FieldName
                                itemNode.Attributes.Append(attrNode)

                                attrNode = xmlDoc.CreateAttribute("codeid")
                                attrNode.Value = "00000000-0000-0000-0000-000000000000"
                                itemNode.Attributes.Append(attrNode)

                                fieldsNode.AppendChild(itemNode)
                            End If

                        Case Albezo.CommonServices.Enumerations.CPFieldType.Text

                            fieldsNode = xmlDoc.SelectSingleNode("//texts")
                            If Not aItem.Item Is Nothing Then
                                aText = CType(aItem.Item, Albezo.CommonServices.DataTypes.CPText)

                                itemNode = xmlDoc.CreateElement("text")
                                attrNode = xmlDoc.CreateAttribute("itemname")
                                attrNode.Value = aItem.FieldName
                                itemNode.Attributes.Append(attrNode)

                                ' Emptiness is judged by Empty2Nothing with the field's DbType; an
                                ' empty value gets only delete="1", while a real value such as
                                ' "42" gives value="42" delete="0".
                                If COMUtility.Empty2Nothing(aText.Value, DbType.String, COMUtility.CPRetType.ReturnNothing, "") Is Nothing Then
                                    'value is empty, ignore the value attribute and set delete = 1
                                    attrNode = xmlDoc.CreateAttribute("delete")
                                    attrNode.Value = "1"
                                    itemNode.Attributes.Append(attrNode)
                                Else
                                    attrNode = xmlDoc.CreateAttribute("value")
                                    attrNode.Value = aText.Value
                                    itemNode.Attributes.Append(attrNode)

                                    attrNode = xmlDoc.CreateAttribute("delete")
                                    attrNode.Value = "0"
                                    itemNode.Attributes.Append(attrNode)
                                End If
                                fieldsNode.AppendChild(itemNode)
                            Else
                                itemNode = xmlDoc.CreateElement("text")
                                attrNode = xmlDoc.CreateAttribute("itemname")
                                attrNode.Value = aItem.FieldName
                                itemNode.Attributes.Append(attrNode)

                                attrNode = xmlDoc.CreateAttribute("delete")
                                attrNode.Value = "1"
                                itemNode.Attributes.Append(attrNode)

                                fieldsNode.AppendChild(itemNode)
                            End If


                        Case Albezo.CommonServices.Enumerations.CPFieldType.Numeric

                            fieldsNode = xmlDoc.SelectSingleNode("//numbers")

                            If Not aItem.Item Is Nothing Then
                                aText = CType(aItem.Item, Albezo.CommonServices.DataTypes.CPText)
                                itemNode = xmlDoc.CreateElement("number")
                                attrNode = xmlDoc.CreateAttribute("itemname")
                                attrNode.Value = aItem.FieldName
                                itemNode.Attributes.Append(attrNode)

                                If COMUtility.Empty2Nothing(aText.Value, DbType.Decimal, COMUtility.CPRetType.ReturnNothing, "") Is Nothing Then
                                    'value is empty, ignore the value attribute and set delete = 1
                                    attrNode = xmlDoc.CreateAttribute("delete")
                                    attrNode.Value = "1"
                                    itemNode.Attributes.Append(attrNode)
                                Else
                                    attrNode = xmlDoc.CreateAttribute("value")
                                    attrNode.Value = aText.Value
                                    itemNode.Attributes.Append(attrNode)

                                    attrNode = xmlDoc.CreateAttribute("delete")
                                    attrNode.Value = "0"
                                    itemNode.Attributes.Append(attrNode)
                                End If
                                fieldsNode.AppendChild(itemNode)
                            Else
                                itemNode = xmlDoc.CreateElement("number")
                                attrNode = xmlDoc.CreateAttribute("itemname")
                                attrNode.Value = aItem.FieldName
                                itemNode.Attributes.Append(attrNode)

                                attrNode = xmlDoc.CreateAttribute("delete")
                                attrNode.Value = "1"
                                itemNode.Attributes.Append(attrNode)

                                fieldsNode.AppendChild(itemNode)
                            End If

                        Case Albezo.CommonServices.Enumerations.CPFieldType.DateTime

                            fieldsNode = xmlDoc.SelectSingleNode("//dates")

                            If Not aItem.Item Is Nothing Then
                                aText = CType(aItem.Item, Albezo.CommonServices.DataTypes.CPText)
                                itemNode = xmlDoc.CreateElement("date")
                                attrNode = xmlDoc.CreateAttribute("itemname")
                                attrNode.Value = aItem.FieldName
                                itemNode.Attributes.Append(attrNode)

                                If COMUtility.Empty2Nothing(aText.Value, DbType.DateTime, COMUtility.CPRetType.ReturnNothing, "") Is Nothing Then
                                    'value is empty, ignore the value attribute and set delete = 1
                                    attrNode = xmlDoc.CreateAttribute("delete")
                                    attrNode.Value = "1"
                                    itemNode.Attributes.Append(attrNode)
                                Else
                                    attrNode = xmlDoc.CreateAttribute("value")
                                    attrNode.Value = aText.Value
                                    itemNode.Attributes.Append(attrNode)

                                    attrNode = xmlDoc.CreateAttribute("delete")
                                    attrNode.Value = "0"
                                    itemNode.Attributes.Append(attrNode)
                                End If
                                fieldsNode.AppendChild(itemNode)
                            Else
                                itemNode = xmlDoc.CreateElement("date")
                                attrNode = xmlDoc.CreateAttribute("itemname")
                                attrNode.Value = aItem.FieldName
                                itemNode.Attributes.Append(attrNode)

                                attrNode = xmlDoc.CreateAttribute("delete")
                                attrNode.Value = "1"
                                itemNode.Attributes.Append(attrNode)

                                fieldsNode.AppendChild(itemNode)
                            End If

                    End Select
                Next
                aItem = Nothing
                aCode = Nothing
                aCodeItem = Nothing
                aText = Nothing
            End If

        Catch ex As Exception
            ' Failures go straight into mCPEx, and the XML built so far is still returned, so the
            ' result can be partial.
            mCPEx.CopyError(ex, True)
        End Try
        fieldsNode = Nothing
        itemNode = Nothing
        attrNode = Nothing
        err.Dispose()
        Return xmlDoc.OuterXml
    End Function

    ''' <summary>
    ''' Builds the full UDF document from the current state. URTmetaFields and URTmetaOptions leave
    ''' out the entity id so the XML only describes structure, URTDefault leaves out metadata and
    ''' empties the unselected nodes through removeEmptyNodes, and every other option keeps all
    ''' nodes with metadata. Returns an empty string on failure.
    ''' </summary>
    Private Function toXML(Optional ByVal retOption As Base.UIBase.CPUDFReturnType = 0) As String
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        Dim xmlDoc As New XmlDocument()
        Dim aNode As XmlNode
        Try
            xmlDoc.LoadXml(UDFTEMPLATE)

            ' The entity element is written only when the enumeration value is above zero;
            ' TaskAssignment is written in full, while other entities use the alias.
            If _Entity > 0 Then
                aNode = xmlDoc.SelectSingleNode("//entity")
                If Not aNode Is Nothing Then
                    If _Entity = Albezo.CommonServices.Enumerations.CPEntity.TaskAssignment Then
                        ' TaskAssignment is mapping UDFEntity table
                        aNode.InnerText = "TaskAssignment"
                    Else
                        aNode.InnerText = _EntityAlias
                    End If

                End If
            End If

            'Bypass UDF code options.
            If Len(_EntityId) > 0 And retOption <> Base.UIBase.CPUDFReturnType.URTmetaFields And retOption <> Base.UIBase.CPUDFReturnType.URTmetaOptions Then
                aNode = xmlDoc.SelectSingleNode("//entityid")
                If Not aNode Is Nothing Then aNode.InnerText = COMUtility.FormatGuid(_EntityId, True)
            End If

            aNode = xmlDoc.SelectSingleNode("//additionalid")
            If Not aNode Is Nothing Then
                ' The actual attribute names the column the additional id stands for, as set by
                ' setAlias.
                If Len(_AdditionalActual) > 0 Then
                    aNode.Attributes("actual").Value = _AdditionalActual
                End If

                If Len(_AdditionalId) > 0 Then
                    ' A Request's additional id is a type string, so it is written as given; the
                    ' other entities are formatted as GUIDs.
                    If _Entity = Albezo.CommonServices.Enumerations.CPEntity.Request Then
                        aNode.InnerText = _AdditionalId
                    Else
                        aNode.InnerText = COMUtility.FormatGuid(_AdditionalId, True)
                    End If
                End If
            End If

            If Len(_ResourceId) > 0 Then
                aNode = xmlDoc.SelectSingleNode("//resourceid")
                If Not aNode Is Nothing Then aNode.InnerText = COMUtility.FormatGuid(_ResourceId, True)
            End If

            Dim udfXML As String
            aNode = xmlDoc.SelectSingleNode("//fields")
            If retOption = Base.UIBase.CPUDFReturnType.URTDefault Then
                udfXML = fieldsToXML(False)
            Else
                udfXML = fieldsToXML(True)
            End If
            If Len(udfXML) > 0 Then
                If retOption = Base.UIBase.CPUDFReturnType.URTDefault Then
                    udfXML = removeEmptyNodes(udfXML)
                End If
                aNode.InnerXml = udfXML
            End If

            toXML = xmlDoc.OuterXml

        Catch ex As Exception
            toXML = ""
            err.CopyError(ex, True)
        Finally
            If err.HasError Then
                mCPEx.CopyError(err, False)
                err.WriteLogs(False)
            End If
            err.Dispose()
            xmlDoc = Nothing
            aNode = Nothing
        End Try
    End Function

#End Region

#Region "Save Methods"

    ' Return: retCode.
    Private Function saveByXML(ByVal sXML As String) As Integer
        ' Saves the XML in two steps and then stamps the record: it resolves the entity
        ' abbreviation through F_UDFEntityToAbbr, runs UDF_SaveAll, and, if that reports a
        ' positive count, recalculates formula fields and updates UpdatedBy and UpdatedOn on the
        ' record. The final return value is the recalculation result, not the save count; a count
        ' of zero skips all follow-up work.
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        saveByXML = ApiErrors.spFailed
        Dim ds As New DataSet
        Dim lk As New ApiLookup
        Try
            Dim strSql As String
            Dim prms As New ArrayList()
            lk.CPConnection = mCPCon

            strSql = "SELECT dbo.F_UDFEntityToAbbr(?)"
            If _Entity = Albezo.CommonServices.Enumerations.CPEntity.TaskAssignment Then
                prms.Add(New CPDBParameter("@Entity", DbType.String, "TaskAssignment"))
            Else
                prms.Add(New CPDBParameter("@Entity", DbType.String, _EntityAlias))
            End If
            ds = lk.executeDataSet(strSql, prms, CommandType.Text)
            If ds Is Nothing Then err.SetError(ApiErrors.spFailed, "Get Entity abbreviation failed.", True, "")
            If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                ' The abbreviation is the first column of the first row and is passed as
                ' @EntityAbb.
                Dim EntityAbb As String = ds.Tables(0).Rows(0)(0)
                strSql = "UDF_SaveAll"
                prms = New ArrayList
                prms.Add(New CPDBParameter("@EntityAbb", DbType.String, EntityAbb))
                prms.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, COMUtility.String2Guid(_ResourceId, False)))
                prms.Add(New CPDBParameter("@STRXML", DbType.String, sXML))
                saveByXML = lk.executeNonQuery(strSql, prms, CommandType.StoredProcedure)
                ' A negative result copies the lookup's own error.
                If saveByXML < 0 Then err.CopyError(lk.CPException(), True)
                If saveByXML > 0 Then
                    'Sets the success text message.
                    err.SetLogs(Base.UIBase.CPLogLevelType.TopLevelLogs, "Save UDF success.", "")

                    ' From here the return value is replaced by the recalculation result, which is
                    ' 0 once both formula procedures ran.
                    saveByXML = updateCalculatedFields()
                    If saveByXML = 0 Then
                        err.SetLogs(Base.UIBase.CPLogLevelType.TopLevelLogs, "Update UDF calculate fields success.", "")
                    Else
                        err.SetLogs(Base.UIBase.CPLogLevelType.TopLevelLogs, CStr(saveByXML), "Update UDF calculate fields failed, error number:")
                    End If

                  ' This assignment changes the stored alias of a TaskAssignment instance for
                  ' every later call, so field names built afterwards start with "TaskAssignment"
                  ' instead of "Task".
                  If _Entity = Albezo.CommonServices.Enumerations.CPEntity.TaskAssignment Then _EntityAlias = "TaskAssignment"
                  Dim tabelName As String
                  ' The table name follows the alias except for two plural tables. Example:
                  ' Resource gives "UPDATE Resources SET UpdatedBy = ?, UpdatedOn = GetDate()
                  ' WHERE ResourceId = ?", and TaskAssignment updates the TaskAssignment table by
                  ' TaskAssignmentId.
                  Select Case _EntityAlias
                    Case "Resource"
                      tabelName = "Resources"
                    Case "Task"
                      tabelName = "Tasks"
                    Case Else
                      tabelName = _EntityAlias
                  End Select

                  strSql = String.Format("UPDATE {0} SET UpdatedBy = ?, UpdatedOn = GetDate() WHERE {1}Id = ?", tabelName, _EntityAlias)
                  prms = New ArrayList
                  prms.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, COMUtility.String2Guid(Me.ResourceId, False)))
                  prms.Add(New CPDBParameter(String.Format("@{0}Id", _EntityAlias), DbType.Guid, COMUtility.String2Guid(Me.EntityId, False)))
                  lk.executeNonQuery(strSql, prms, CommandType.Text)

                End If
            End If

            prms = Nothing

        Catch ex As Exception
            ' Any exception returns unknownError, even after the save itself succeeded.
            saveByXML = ApiErrors.unknownError
            err.CopyError(ex, True)
        Finally
            If err.HasError Then
                mCPEx.CopyError(err, False)
                err.WriteLogs(False)
            End If
            err.Dispose()
            ds.Dispose()
            lk.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the stored text, number and date values of the record (FieldFormat other than 1),
    ''' which validateMetadata compares with the edited values. Returns an empty DataSet when
    ''' EntityId is not a valid id; errors stay on the local ApiException, which is disposed without
    ''' being copied into mCPEx.
    ''' </summary>
    Private Function getTextValues() As DataSet

        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        getTextValues = New DataSet

        Try
            If COMUtility.IsValidId(_EntityId, False) Then
                Dim strSql As String
                Dim prms As New ArrayList()
                Dim lk As New ApiLookup
                lk.CPConnection = mCPCon
                strSql = "SELECT ItemName, UDFText, UDFNumber, UDFDate, FieldFormat FROM dbo.FT_GetUDFValues(?,?) WHERE FieldFormat<>1"
                If _Entity = Albezo.CommonServices.Enumerations.CPEntity.TaskAssignment Then
                    prms.Add(New CPDBParameter("@Entity", DbType.String, "TaskAssignment"))
                Else
                    prms.Add(New CPDBParameter("@Entity", DbType.String, _EntityAlias))
                End If
                prms.Add(New CPDBParameter("@EntityId", DbType.Guid, COMUtility.String2Guid(_EntityId, True)))
                getTextValues = lk.executeDataSet(strSql, prms, CommandType.Text)
                If getTextValues Is Nothing Then
                    err.CopyError(lk.CPException, True)
                End If
                lk.Dispose()
                prms = Nothing
            End If

        Catch ex As Exception
            If Not getTextValues Is Nothing Then getTextValues.Dispose()
            err.CopyError(ex, True)
        End Try
        err.Dispose()
    End Function

    ''' <summary>
    ''' Returns the stored code selections of the record as ItemName and UDFCode rows; otherwise it
    ''' works exactly like getTextValues.
    ''' </summary>
    Private Function getCodeValues() As DataSet

        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        getCodeValues = New DataSet

        Try
            If COMUtility.IsValidId(_EntityId, False) Then
                Dim strSql As String
                Dim prms As New ArrayList()
                Dim lk As New ApiLookup
                lk.CPConnection = mCPCon
                strSql = "SELECT ItemName, UDFCode FROM dbo.FT_GetUDFValues(?,?) WHERE FieldFormat=1"
                If _Entity = Albezo.CommonServices.Enumerations.CPEntity.TaskAssignment Then
                    prms.Add(New CPDBParameter("@Entity", DbType.String, "TaskAssignment"))
                Else
                    prms.Add(New CPDBParameter("@Entity", DbType.String, _EntityAlias))
                End If
                prms.Add(New CPDBParameter("@EntityId", DbType.Guid, COMUtility.String2Guid(_EntityId, True)))
                getCodeValues = lk.executeDataSet(strSql, prms, CommandType.Text)
                If getCodeValues Is Nothing Then
                    err.CopyError(lk.CPException, True)
                End If
                lk.Dispose()
                prms = Nothing
            End If

        Catch ex As Exception
            If Not getCodeValues Is Nothing Then getCodeValues.Dispose()
            err.CopyError(ex, True)
        End Try
        err.Dispose()
    End Function

#End Region

#Region "Validate"

    ''' <summary>
    ''' Checks the shape of the edited values before any database comparison: a single-select code
    ''' may have at most one selected option, and non-empty number and date values must parse under
    ''' the thread culture set in initial. Failures are recorded with SetError on a local
    ''' ApiException that is disposed here.
    ''' </summary>
    Private Sub validateFormat()
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)
        Dim item As KeyValuePair(Of String, Albezo.CommonServices.DataTypes.CPFieldItem)
        Dim aItem As Albezo.CommonServices.DataTypes.CPFieldItem
        Dim aCode As Albezo.CommonServices.DataTypes.CPCode
        Dim aText As Albezo.CommonServices.DataTypes.CPText
        Dim selectedCount As Integer

        Try
            If Not _Fields Is Nothing AndAlso _Fields.Count > 0 Then

                For Each item In _Fields
                    aItem = item.Value
                    If Not aItem.Item Is Nothing Then

                        Select Case aItem.FieldFormat
                            Case Albezo.CommonServices.Enumerations.CPFieldType.Code
                                aCode = CType(aItem.Item, Albezo.CommonServices.DataTypes.CPCode)
                                If Not aCode.MultiSelect And aCode.CodeItems.Count > 0 Then
                                    selectedCount = 0
                                    For Each aCodeItem As Albezo.CommonServices.DataTypes.CodeItem In aCode.CodeItems
                                        If aCodeItem.Selected Then
                                            selectedCount = selectedCount + 1
                                            ' The error is raised when the second selected option
                                            ' is counted; a third adds another.
                                            If selectedCount > 1 Then err.SetError(ApiErrors.FieldFormatInvalid, aItem.FieldName + " is not multi-selected field.", True, "")
                                        End If
                                    Next
                                End If
                            Case Else
                                aText = CType(aItem.Item, Albezo.CommonServices.DataTypes.CPText)
                                If Not aText.Value Is Nothing AndAlso Len(aText.Value) > 0 Then
                                    ' Numbers are checked with IsNumeric and dates with IsDate;
                                    ' text fields are not checked here.
                                    If (aItem.FieldFormat = Albezo.CommonServices.Enumerations.CPFieldType.Numeric) AndAlso Not IsNumeric(aText.Value) Then
                                        err.SetError(ApiErrors.FieldFormatInvalid, aItem.FieldName + " is not Numeric.", True, "")
                                        If Not COMUtility.ValidateNumeric(aText.Value, 1000000000000000000000000D) Then
                                            err.SetError(ApiErrors.FieldFormatInvalid, aItem.FieldName + " exceeds the maximum length.", True, "")
                                        End If
                                    ElseIf (aItem.FieldFormat = Albezo.CommonServices.Enumerations.CPFieldType.DateTime) AndAlso Not IsDate(aText.Value) Then
                                        err.SetError(ApiErrors.FieldFormatInvalid, aItem.FieldName + " is not Date.", True, "")
                                    End If
                                End If
                        End Select
                    End If
                Next

            End If
        Catch ex As Exception
            err.CopyError(ex, True)
        End Try

        err.Dispose()

    End Sub

    ''' <summary>
    ''' Returns one warning for each mandatory field. Validate calls this only after loading the
    ''' structure with URTmetaFields, which assigns no values, so every mandatory field is reported
    ''' as missing; an empty CPLogs means none are mandatory.
    ''' </summary>
    Private Function checkMandatoryFields() As Albezo.CommonServices.DataTypes.CPLogs
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        checkMandatoryFields = New Albezo.CommonServices.DataTypes.CPLogs
        Try
            Dim item As KeyValuePair(Of String, Albezo.CommonServices.DataTypes.CPFieldItem)
            Dim aItem As Albezo.CommonServices.DataTypes.CPFieldItem

            For Each item In _Fields
                aItem = item.Value

                ' Items whose format byte is 0 are skipped.
                If aItem.FieldFormat <> 0 Then
                    If aItem.FieldFormat = Albezo.CommonServices.Enumerations.CPFieldType.Code Then
                        If (CType(aItem.Item, Albezo.CommonServices.DataTypes.CPCode)).Mandatory Then err.SetWarnings(ApiErrors.ItemNotFound, "[" + aItem.FieldName + "]")
                    ElseIf (CType(aItem.Item, Albezo.CommonServices.DataTypes.CPText)).Mandatory Then
                        err.SetWarnings(ApiErrors.ItemNotFound, "[" + aItem.FieldName + "]")
                    End If
                End If

            Next
            If err.Warnings.Count > 0 Then
                checkMandatoryFields = err.Warnings
            End If


        Catch ex As Exception
            err.CopyError(ex, True)
        End Try
        err = Nothing

    End Function

    ''' <summary>
    ''' Collects warnings for mandatory fields that have no value and, when _MetadataCheck is
    ''' CrossValidateMetadataAndData, for length or range limits, locked-after-entry, not-editable,
    ''' unused and duplicate values, judged against the record's stored values. Returns the warning
    ''' list, or an empty CPLogs when nothing failed.
    ''' </summary>
    Private Function validateMetadata() As Albezo.CommonServices.DataTypes.CPLogs
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        validateMetadata = New Albezo.CommonServices.DataTypes.CPLogs

        Dim textExists As Boolean = False
        Dim codeExists As Boolean = False

        Try
            Dim item As KeyValuePair(Of String, Albezo.CommonServices.DataTypes.CPFieldItem)
            Dim aItem As Albezo.CommonServices.DataTypes.CPFieldItem
            Dim aCode As Albezo.CommonServices.DataTypes.CPCode
            Dim aText As Albezo.CommonServices.DataTypes.CPText
            Dim aItemCode As Albezo.CommonServices.DataTypes.CodeItem
            Dim bIsDate As Boolean
            Dim i As Integer

            If Not _Fields Is Nothing AndAlso _Fields.Count > 0 Then

                ' Verify Text and Number and Date fields
                Dim udfText As DataSet = getTextValues()
                If Not udfText Is Nothing AndAlso udfText.Tables.Count > 0 AndAlso udfText.Tables(0).Rows.Count > 0 Then textExists = True
                Dim udfCode As DataSet = getCodeValues()
                If Not udfCode Is Nothing AndAlso udfCode.Tables.Count > 0 AndAlso udfCode.Tables(0).Rows.Count > 0 Then codeExists = True
                Dim api As New ApiMetadata
                api.CPConnection = mCPCon
                Dim message As String = ""
                Dim codes As New List(Of String)
                Dim selectedCodes As New List(Of String)
                Dim sItem As String
                Dim noChanged As Boolean = False
                For Each item In _Fields
                    aItem = item.Value
                    Select Case aItem.FieldFormat
                        Case Albezo.CommonServices.Enumerations.CPFieldType.Code
                            ' The flag marks whether the mandatory code has any selected option.
                            bIsDate = False
                            noChanged = False
                            aCode = CType(aItem.Item, Albezo.CommonServices.DataTypes.CPCode)
                            'validate Mandatory? Field
                            If aCode.Mandatory Then
                                If Not aCode.CodeItems Is Nothing AndAlso aCode.CodeItems.Count > 0 Then
                                    For Each aItemCode In aCode.CodeItems
                                        If aItemCode.Selected Then
                                            bIsDate = True
                                            Exit For
                                        End If
                                    Next
                                End If
                                If Not bIsDate Then err.SetWarnings(ApiErrors.ItemNotFound, "[" + aItem.FieldName + "]")
                            End If

                            If _MetadataCheck = Base.UIBase.CPMetadataCheck.CrossValidateMetadataAndData Then
                                selectedCodes.Clear()
                                ' Selected values are collected only when the code's own FieldName
                                ' matches the item's key, ignoring case, and are normalised like
                                ' the stored codes below so the two lists compare.
                                If Not aCode.CodeItems Is Nothing AndAlso aCode.CodeItems.Count > 0 AndAlso aCode.FieldName.ToLower() = aItem.FieldName.ToLower() Then
                                    For Each aItemCode In aCode.CodeItems
                                        If aItemCode.Selected Then
                                            selectedCodes.Add(COMUtility.ValidatedId(aItemCode.Value, False, False))
                                        End If
                                    Next
                                End If

                                codes.Clear()
                                If codeExists Then
                                    For i = 0 To udfCode.Tables(0).Rows.Count - 1
                                        If udfCode.Tables(0).Rows(i).Item("ItemName") = aItem.FieldName Then
                                            codes.Add(COMUtility.ValidatedId(udfCode.Tables(0).Rows(i).Item("UDFCode").ToString, False, False))
                                        End If
                                    Next
                                End If

                                'validate UDF UnUsed and Locked after Entry field
                                If (codeExists AndAlso (aCode.LockedAfterEntry)) OrElse aCode.NotEditable OrElse aCode.UnUsed Then
                                    If codes.Count <> selectedCodes.Count Then
                                        noChanged = True
                                    Else
                                        If codes.Except(selectedCodes, StringComparer.OrdinalIgnoreCase).Count() > 0 Then
                                            noChanged = True
                                        End If
                                    End If

                                    ' Locking applies only when codes were stored before, so the
                                    ' first entry on a locked field is allowed.
                                    If codeExists AndAlso aCode.LockedAfterEntry AndAlso codes.Count > 0 And codes.Count > 0 And noChanged Then
                                        err.SetWarnings(ApiErrors.FieldIsLocked, "[" + aItem.FieldName + "]")
                                    End If

                                    ' NotEditable takes precedence: a field that is both not
                                    ' editable and unused reports only FieldIsNotEditable.
                                    If aCode.NotEditable OrElse aCode.UnUsed Then
                                        If noChanged Then
                                            If aCode.NotEditable Then
                                                err.SetWarnings(ApiErrors.FieldIsNotEditable, "[" + aItem.FieldName + "]")
                                            Else
                                                err.SetWarnings(ApiErrors.FieldIsUnused, "[" + aItem.FieldName + "] is Unused.")
                                            End If
                                        End If
                                    End If
                                End If

                            End If

                        Case Albezo.CommonServices.Enumerations.CPFieldType.Text
                            aText = CType(aItem.Item, Albezo.CommonServices.DataTypes.CPText)
                            sItem = ""
                            ' Only a non-empty value counts; an empty value compares as "".
                            If Not COMUtility.Empty2Nothing(aText.Value, DbType.AnsiString, COMUtility.CPRetType.ReturnNothing, "") Is Nothing Then sItem = CStr(aText.Value)
                            If aText.Mandatory AndAlso sItem = "" Then
                                err.SetWarnings(ApiErrors.ItemNotFound, "[" + aItem.FieldName + "]")
                            End If
                            If _MetadataCheck = Base.UIBase.CPMetadataCheck.CrossValidateMetadataAndData Then
                                If Len(sItem) > 0 Then
                                    ' A bound of 0 means no limit. Example: with Maximum 5,
                                    ' "abcdef" (length 6) warns; with Maximum 0 nothing is
                                    ' checked.
                                    If Len(aText.Value) > aText.Maximum And aText.Maximum <> 0 Then
                                        err.SetWarnings(ApiErrors.MaxLengthError, "[" + aItem.FieldName + "]")
                                    End If
                                    If Len(aText.Value) < aText.Minimum And aText.Minimum <> 0 Then
                                        err.SetWarnings(ApiErrors.MinLengthError, "[" + aItem.FieldName + "]")
                                    End If
                                End If



                                'validate locked afterEntry
                                Dim tmpStr As String = ""
                                If textExists Then
                                    For i = 0 To udfText.Tables(0).Rows.Count - 1
                                        If udfText.Tables(0).Rows(i).Item("ItemName") = aItem.FieldName Then
                                            tmpStr = CStr(COMUtility.DBNull2Empty(udfText.Tables(0).Rows(i).Item("UDFText"), DbType.String))
                                            Exit For
                                        End If
                                    Next
                                    ' Locked text warns only when a non-empty stored value differs
                                    ' from the new value; the braced all-zero GUID string counts
                                    ' as no stored value.
                                    If aText.LockedAfterEntry AndAlso tmpStr <> "" And tmpStr <> "{00000000-0000-0000-0000-000000000000}" And tmpStr <> sItem Then
                                        err.SetWarnings(ApiErrors.FieldIsLocked, "[" + aItem.FieldName + "]")
                                    End If
                                End If

                                'valiate notEditable and UnUsed field
                                If aText.notEditable OrElse aText.UnUsed Then
                                    ' tmpStr stays empty when nothing is stored, so any new value
                                    ' on a not-editable or unused text field warns.
                                    If tmpStr <> sItem Then
                                        If aText.notEditable Then
                                            err.SetWarnings(ApiErrors.FieldIsNotEditable, "[" + aItem.FieldName + "]")
                                        Else
                                            err.SetWarnings(ApiErrors.FieldIsUnused, "[" + aItem.FieldName + "] is Unused.")
                                        End If
                                    End If
                                End If

                                'validate duplicate value
                                If aText.DuplicateCheck <> 0 Then
                                    ' checkDuplicate returns nonzero when the value is already
                                    ' used elsewhere, and the warning names that value.
                                    If api.checkDuplicate(message, _Entity, _EntityId, aItem.FieldName, sItem, True) <> 0 Then
                                        err.SetWarnings(ApiErrors.DuplicateValueExists, "[" + aItem.FieldName + "] has duplicate value " + sItem)
                                    End If
                                End If

                            End If
                        Case Albezo.CommonServices.Enumerations.CPFieldType.Numeric
                            aText = CType(aItem.Item, Albezo.CommonServices.DataTypes.CPText)
                            sItem = ""
                            If Not COMUtility.Empty2Nothing(aText.Value, DbType.AnsiString, COMUtility.CPRetType.ReturnNothing, "") Is Nothing Then sItem = CStr(aText.Value)
                            If aText.Mandatory AndAlso sItem = "" Then
                                err.SetWarnings(ApiErrors.ItemNotFound, "[" + aItem.FieldName + "]")
                            End If

                            If _MetadataCheck = Base.UIBase.CPMetadataCheck.CrossValidateMetadataAndData Then
                                If Len(sItem) > 0 Then
                                    ' Number limits compare values, not length. Example: Maximum
                                    ' 100 and the value "150" give MaxLengthError.
                                    If CDec(sItem) > aText.Maximum And aText.Maximum <> 0 Then
                                        err.SetWarnings(ApiErrors.MaxLengthError, "[" + aItem.FieldName + "]")
                                    End If
                                    If CDec(sItem) < aText.Minimum And aText.Minimum <> 0 Then
                                        err.SetWarnings(ApiErrors.MinLengthError, "[" + aItem.FieldName + "]")
                                    End If
                                End If

                                Dim tmpStr As String = ""
                                If textExists Then
                                    For i = 0 To udfText.Tables(0).Rows.Count - 1
                                        If udfText.Tables(0).Rows(i).Item("ItemName") = aItem.FieldName Then
                                            tmpStr = CStr(COMUtility.DBNull2Empty(udfText.Tables(0).Rows(i).Item("UDFNumber"), DbType.String))
                                            Exit For
                                        End If
                                    Next
                                    If aText.LockedAfterEntry AndAlso Len(tmpStr) <> 0 Then
                                        ' A stored number can be changed only when both values
                                        ' parse and are equal as decimals, so "5" and "5.00" count
                                        ' as unchanged.
                                        If Not (IsNumeric(tmpStr) And IsNumeric(sItem)) OrElse CDec(tmpStr) <> CDec(sItem) Then
                                            err.SetWarnings(ApiErrors.FieldIsLocked, "[" + aItem.FieldName + "]") '(locked after entry)
                                        End If
                                    End If
                                End If

                                If aText.notEditable OrElse aText.UnUsed Then
                                    ' Calculated numbers are exempt from the not-editable and
                                    ' unused checks.
                                    If Not aText.Calculation Then
                                        If Not (Len(tmpStr) = 0 And Len(sItem) = 0) Then
                                            If Not (IsNumeric(tmpStr) And IsNumeric(sItem)) OrElse CDec(tmpStr) <> CDec(sItem) Then
                                                If aText.notEditable Then
                                                    err.SetWarnings(ApiErrors.FieldIsNotEditable, "[" + aItem.FieldName + "]")
                                                Else
                                                    err.SetWarnings(ApiErrors.FieldIsUnused, "[" + aItem.FieldName + "] is Unused.")
                                                End If
                                            End If
                                        End If
                                    End If

                                End If

                                'validate duplicate value
                                If aText.DuplicateCheck <> 0 Then
                                    If api.checkDuplicate(message, _Entity, _EntityId, aItem.FieldName, sItem, True) <> 0 Then
                                        err.SetWarnings(ApiErrors.DuplicateValueExists, "[" + aItem.FieldName + "] duplicated with " + message)
                                    End If
                                End If
                            End If
                        Case Albezo.CommonServices.Enumerations.CPFieldType.DateTime
                            aText = CType(aItem.Item, Albezo.CommonServices.DataTypes.CPText)
                            sItem = ""
                            If Not COMUtility.Empty2Nothing(aText.Value, DbType.Date, COMUtility.CPRetType.ReturnNothing, "") Is Nothing Then sItem = CStr(aText.Value)
                            If aText.Mandatory AndAlso sItem = "" Then
                                err.SetWarnings(ApiErrors.ItemNotFound, "[" + aItem.FieldName + "]")
                            End If
                            If _MetadataCheck = Base.UIBase.CPMetadataCheck.CrossValidateMetadataAndData Then

                                Dim tmpStr As String = ""
                                If textExists Then
                                    For i = 0 To udfText.Tables(0).Rows.Count - 1
                                        If udfText.Tables(0).Rows(i).Item("ItemName") = aItem.FieldName Then
                                            tmpStr = CStr(COMUtility.DBNull2Empty(udfText.Tables(0).Rows(i).Item("UDFDate"), DbType.String))
                                            Exit For
                                        End If
                                    Next
                                    If aText.LockedAfterEntry Then
                                        ' A locked date warns unless nothing was stored or both
                                        ' values parse to the same date and time.
                                        If Not (tmpStr = "" Or (IsDate(tmpStr) And IsDate(sItem) AndAlso CDate(tmpStr) = CDate(sItem))) Then
                                            err.SetWarnings(ApiErrors.FieldIsLocked, "[" + aItem.FieldName + "]")
                                        End If
                                    End If
                                End If

                                If aText.notEditable OrElse aText.UnUsed Then
                                    If Not (Len(tmpStr) = 0 And Len(sItem) = 0) Then
                                        If Not (IsDate(tmpStr) And IsDate(sItem)) OrElse CDate(tmpStr) <> CDate(sItem) Then
                                            If aText.notEditable Then
                                                err.SetWarnings(ApiErrors.FieldIsNotEditable, "[" + aItem.FieldName + "]")
                                            Else
                                                err.SetWarnings(ApiErrors.FieldIsUnused, "[" + aItem.FieldName + "] is Unused.")
                                            End If
                                        End If
                                    End If
                                End If

                                'validate duplicate value
                                If aText.DuplicateCheck <> 0 Then
                                    If api.checkDuplicate(message, _Entity, _EntityId, aItem.FieldName, sItem, True) <> 0 Then
                                        err.SetWarnings(ApiErrors.DuplicateValueExists, "[" + aItem.FieldName + "] duplicated with " + message)
                                    End If
                                End If
                            End If
                    End Select
                Next

                ' err.Warnings replaces the empty result only when at least one warning was
                ' raised.
                If err.Warnings.Count > 0 Then
                    validateMetadata = err.Warnings
                End If
                If Not udfText Is Nothing Then udfText.Dispose()
                api = Nothing
            End If
        Catch ex As Exception
            err.CopyError(ex, True)
        End Try
        err = Nothing
    End Function

#End Region

    ''' <summary>
    ''' Returns noError once both procedures ran without an exception. Their own results are only
    ''' logged. After an exception the return keeps whatever was last assigned, and the error is
    ''' copied into mCPEx.
    ''' </summary>
    Private Function updateCalculatedFields() As Integer
        'This function will be triggered after every successful save.
        'Functions ValidateFormulas and UpdateUDFCalculationFields run internal stored procedures in the backend.
        'based on what entity is passed in, all UDF fields will be parsed through the formulas and have the
        'appropriate values entered in the DB for later consumption.
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        Try
            Dim lk As New ApiLookup With {.CPConnection = mCPCon}
            Dim prms As New ArrayList()

            If _Entity = Albezo.CommonServices.Enumerations.CPEntity.TaskAssignment Then
                prms.Add(New CPDBParameter("@sEntity", DbType.String, "TaskAssignment"))
            Else
                prms.Add(New CPDBParameter("@sEntity", DbType.String, _EntityAlias))
            End If
            If _Entity = Albezo.CommonServices.Enumerations.CPEntity.Engagement Then
                ' Engagement formulas are scoped by billing office in both procedure calls.
                prms.Add(New CPDBParameter("@sBillingOfficeId", DbType.Guid, COMUtility.String2Guid(_AdditionalId, False)))
            End If
            updateCalculatedFields = lk.executeNonQuery("ValidateFormulas", prms, CommandType.StoredProcedure)
            err.SetLogs(Base.UIBase.CPLogLevelType.DetailLogs, CStr(updateCalculatedFields), "Run Validate Formulas returning:")

            prms = New ArrayList

            If _Entity = Albezo.CommonServices.Enumerations.CPEntity.TaskAssignment Then
                prms.Add(New CPDBParameter("@sEntity", DbType.String, "TaskAssignment"))
            Else
                prms.Add(New CPDBParameter("@sEntity", DbType.String, _EntityAlias))
            End If
            prms.Add(New CPDBParameter("@sEntityId", DbType.Guid, COMUtility.String2Guid(_EntityId, False)))
            If _Entity = Albezo.CommonServices.Enumerations.CPEntity.Engagement Then prms.Add(New CPDBParameter("@sBillingOfficeId", DbType.Guid, COMUtility.String2Guid(_AdditionalId, False)))
            updateCalculatedFields = lk.executeNonQuery("dbo.UpdateUDFCalculationField", prms, CommandType.StoredProcedure)
            err.SetLogs(Base.UIBase.CPLogLevelType.DetailLogs, CStr(updateCalculatedFields), "Run Update Calculation returning:")

            prms.Clear()
            prms = Nothing
            updateCalculatedFields = ApiErrors.noError
        Catch ex As Exception
            err.CopyError(ex, True)
        End Try
        If err.HasError Then
            mCPEx.CopyError(err, False)
            err.WriteLogs(False)
        End If
        err.Dispose()
    End Function


    ''' <summary>
    ''' Requires a name that starts with "code" in any case and returns it with every lowercase
    ''' "code" changed to "Code". Example: "codeRegion" becomes "CodeRegion"; "Region" fails the
    ''' check; "CODERegion" passes and comes back unchanged.
    ''' </summary>
    Private Function validateCodeName(ByVal codeName As String) As String
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        If Len(codeName) = 0 OrElse codeName.ToLower().IndexOf("code") <> 0 Then
            err.SetError(ApiErrors.InvalidParameter, "[codeName]", True, "")
        End If

        Return codeName.Replace("code", "Code")
    End Function

#End Region

#Region "New"

    ''' <summary>
    ''' Runs the base constructor before initial, so mCPEx and the default state are ready before
    ''' any property is set.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        initial()
    End Sub

    ''' <summary>
    ''' The public-facing Dispose runs the full cleanup and then suppresses finalisation.
    ''' </summary>
    Friend Overloads Sub Dispose()
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Builds a UDF skeleton without fields; additionalid and resourceid are filled only when an
    ''' entity name is given, and are written as given with no GUID formatting.
    ''' </summary>
    Friend Shared Function InitialUDFString(ByVal entity As String, Optional ByVal additionalId As String = "", Optional ByVal resourceId As String = "") As String
        Dim xmlDoc As New XmlDocument()
        xmlDoc.LoadXml(UDFTEMPLATE)
        Dim aNode As XmlNode


        If Len(entity) > 0 Then
            aNode = xmlDoc.SelectSingleNode("//entity")
            If Not aNode Is Nothing Then aNode.InnerText = entity
            If Len(additionalId) > 0 Then
                aNode = xmlDoc.SelectSingleNode("//additionalid")
                If Not aNode Is Nothing Then aNode.InnerText = additionalId
            End If

            If Len(resourceId) > 0 Then
                aNode = xmlDoc.SelectSingleNode("//resourceid")
                If Not aNode Is Nothing Then aNode.InnerText = resourceId
            End If
        End If

        InitialUDFString = xmlDoc.OuterXml
        xmlDoc = Nothing
        aNode = Nothing
    End Function

    ''' <summary>
    ''' Copies the children of an existing udf node into a new document and sets its entity and id
    ''' children through XMLSetChildValue. With bCheckFields it returns an empty string unless the
    ''' first fielditem has children.
    ''' </summary>
    Friend Shared Function SetUDFByXMLNode(ByVal xmlUDFNode As XmlNode, ByVal entity As String, Optional ByVal entityId As String = "", Optional ByVal addtionalId As String = "", Optional ByVal resourceId As String = "", Optional ByVal bCheckFields As Boolean = False) As String
        Dim xmlDoc As New XmlDocument()
        xmlDoc.LoadXml("<root><udf/></root>")
        xmlDoc.SelectSingleNode("//udf").InnerXml = xmlUDFNode.InnerXml

        COMUtility.XMLSetChildValue(xmlDoc, "udf", "entity", entity, 1)
        COMUtility.XMLSetChildValue(xmlDoc, "udf", "entityid", entityId, 1)
        COMUtility.XMLSetChildValue(xmlDoc, "udf", "addtionalId", addtionalId, 1)
        COMUtility.XMLSetChildValue(xmlDoc, "udf", "resourceId", resourceId, 1)

        If bCheckFields Then
            Dim aXmlNodeList As XmlNodeList = xmlDoc.SelectNodes("//fielditem")
            If Not aXmlNodeList Is Nothing AndAlso aXmlNodeList.Count > 0 AndAlso aXmlNodeList(0).HasChildNodes Then
                SetUDFByXMLNode = xmlDoc.OuterXml
            Else
                SetUDFByXMLNode = ""
            End If
        Else
            SetUDFByXMLNode = xmlDoc.OuterXml
        End If
    End Function

    ''' <summary>
    ''' Reads entity, entity id, additional id and resource id from UDF XML into the fields
    ''' directly, bypassing the property setters, so the global workgroup lookup does not run. It
    ''' then runs full validation. Returns noError or xmlStructureInvalid; parse errors are only
    ''' logged here.
    ''' </summary>
    Friend Function SetPropertiesByXML(ByVal xmlUDF As String, Optional ByVal bIgnoreEmpty As Boolean = False) As Integer
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        err.SetLogs(Base.UIBase.CPLogLevelType.DeepLogs, xmlUDF, "xmlUDF")
        err.SetLogs(Base.UIBase.CPLogLevelType.DeepLogs, CStr(bIgnoreEmpty), "bIgnoreEmpty")

        Try
            Dim xmlDoc As New XmlDocument
            Dim aNode As XmlNode

            If Len(xmlUDF) > 0 Then
                xmlDoc.LoadXml(xmlUDF)

                '  xml UDF is same structure as Get UDF, the <action> tag should be present as <xxxx> tag in case of future change.
                '	a)	In Create or Update, <action>"create|update"</action> tag is optional. Ignore it if does not exit.
                '	b)	In Create, only enter default values. Review bIgnoreEmpty parameter
                '	c)	In Update, only values specified or value is set to "empty" will be updated.
                '	d)	Current version does not support set "empty"

                If Not bIgnoreEmpty Then
                    ' Without bIgnoreEmpty all four values are reset first, so elements missing
                    ' from the XML end up empty; GetFromXML passes True to keep the current values
                    ' instead.
                    _Entity = Albezo.CommonServices.Enumerations.CPEntity.UnKnown
                    _EntityId = ""
                    _AdditionalId = ""
                    _ResourceId = ""
                End If

                aNode = xmlDoc.SelectSingleNode("//entity")
                If Not aNode Is Nothing AndAlso aNode.InnerText.Length > 0 Then
                    ' The alias is recomputed only for a recognised entity name.
                    _Entity = EntityName2Byte(aNode.InnerText)
                    If _Entity <> Albezo.CommonServices.Enumerations.CPEntity.UnKnown Then setAlias()
                End If

                aNode = xmlDoc.SelectSingleNode("//entityid")
                If Not aNode Is Nothing AndAlso aNode.InnerText.Length > 0 Then
                    _EntityId = COMUtility.FormatGuid(aNode.InnerText, False)
                End If

                aNode = xmlDoc.SelectSingleNode("//additionalid")
                If Not aNode Is Nothing AndAlso aNode.InnerText.Length > 0 Then
                    ' Request ids stay raw, matching how toXML writes them.
                    If _Entity = Albezo.CommonServices.Enumerations.CPEntity.Request Then
                        _AdditionalId = aNode.InnerText
                    Else
                        _AdditionalId = COMUtility.FormatGuid(aNode.InnerText, False)
                    End If
                End If

                aNode = xmlDoc.SelectSingleNode("//resourceid")
                If Not aNode Is Nothing AndAlso aNode.InnerText.Length > 0 Then
                    _ResourceId = COMUtility.FormatGuid(aNode.InnerText, False)
                End If

                ' validateMe replaces _ResourceId with the connection's user id, so the resourceid
                ' just read does not survive.
                validateMe(ValidateLevel.FullValidation)
                SetPropertiesByXML = ApiErrors.noError
            Else
                SetPropertiesByXML = ApiErrors.xmlStructureInvalid
                err.SetError(ApiErrors.InvalidParameter, "[xmlUDF] is empty.", True, "")
            End If
            xmlDoc.RemoveAll()
            xmlDoc = Nothing
            aNode = Nothing

        Catch ex As Exception
            err.CopyError(ex, True)
        Finally
            If err.HasError Then err.WriteLogs(False)
        End Try
        err.Dispose()

    End Function

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Rebuilds the UDF XML in a fixed order: validate the state, load the structure, fill values
    ''' unless metadata only, load code options for option 4 or URTmetaOptions, then serialise. The
    ''' result is cached in _sxmlUDF and returned; it is empty when the structure could not be
    ''' loaded or an exception occurred.
    ''' </summary>
    Friend Function GetUDF(Optional ByVal retOption As Base.UIBase.CPUDFReturnType = 0) As String Implements Base.UIBase.ICPUDF.GetUDF
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)
        ' The cache is cleared first, so a failed run leaves no outdated XML behind.
        _sxmlUDF = ""

        Dim nRet As Integer
        Try
            err.SetLogs(Base.UIBase.CPLogLevelType.DeepLogs, CStr(CByte(retOption)), "retOption")
            err.SetLogs(Base.UIBase.CPLogLevelType.DeepLogs, CStr(_Entity), "Entity")
            err.SetLogs(Base.UIBase.CPLogLevelType.DeepLogs, _EntityId, "EntityId")
            err.SetLogs(Base.UIBase.CPLogLevelType.DeepLogs, _AdditionalId, "AdditionalId")

            validateConnection()
            ' A Resource structure request may go without a workgroup, because field metadata does
            ' not depend on it.
            If _Entity = Albezo.CommonServices.Enumerations.CPEntity.Resource And retOption = Base.UIBase.CPUDFReturnType.URTmetaFields Then
                validateMe(ValidateLevel.BypassWorkgroup)
            Else
                validateMe(ValidateLevel.FullValidation)
            End If

            err.SetLogs(Base.UIBase.CPLogLevelType.DeepLogs, _ResourceId, "ResourceId")
            nRet = getStructure()
            If nRet = 0 Then
                ' Metadata requests skip value loading, so their fields carry no values.
                If retOption <> Base.UIBase.CPUDFReturnType.URTmetaFields And retOption <> Base.UIBase.CPUDFReturnType.URTmetaOptions Then
                    nRet = assignValues()
                    If nRet <> 0 Then err.SetError(nRet, "Get UDF values failed.", True, "")
                End If

                'Get code fields options
                If retOption = 4 Or retOption = Base.UIBase.CPUDFReturnType.URTmetaOptions Then
                    getFieldOptions()
                End If

                _sxmlUDF = toXML(retOption)
            End If
        Catch ex As Exception
            nRet = ApiErrors.unknownError
            err.CopyError(ex, True)
            _sxmlUDF = ""
        End Try

        ' The local error is always copied into mCPEx, even on success, so mCPEx reflects this
        ' call.
        If nRet <> 0 Then err.SetError(nRet, "GetUDF failed.", True, "")
        mCPEx.CopyError(err, False)
        err.WriteLogs(False)
        err.Dispose()

        Return _sxmlUDF
    End Function


    ''' <summary>
    ''' Returns the filter fields of a conditional code as &lt;root&gt;&lt;entity
    ''' value&gt;&lt;id/&gt;&lt;name/&gt;&lt;field&gt;&lt;name&gt;…&lt;/name&gt;&lt;id/&gt;&lt;value/&gt;&lt;/field&gt;…&lt;/entity&gt;&lt;/root&gt;,
    ''' one field element per FilterField row. Returns "&lt;root/&gt;" for a code that is not
    ''' conditional, and the empty template if validation throws first.
    ''' </summary>
    Friend Function GetFilterFields(ByVal codeName As String) As String Implements Base.UIBase.ICPUDF.GetFilterFields
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        Const emptyXML As String = "<root><entity value=''><id/><name/><field><name/><id/><value/></field></entity></root>"
        Dim strXML As String = emptyXML

        Try
            ' The code name is normalised before it is used to build the field key.
            codeName = validateCodeName(codeName)

            validateConnection()
            validateMe(ValidateLevel.FullValidation)

            ' The structure is loaded on demand, first through GetUDF and then directly if _Fields
            ' is still empty.
            If _Fields Is Nothing OrElse _Fields.Count = 0 Then
                If Len(GetUDF(Base.UIBase.CPUDFReturnType.URTmetaFields)) = 0 Then err.SetError(ApiErrors.ConvertFailed, "Load UDF structure failed.", True, "")
            End If
            Dim fieldName As String = _EntityAlias + codeName

            If _Fields Is Nothing OrElse _Fields.Count = 0 Then
                Dim nRet As Integer = getStructure()
                If nRet <> 0 Then err.SetError(nRet, "Get UDF Structure failed.", True, "")
            End If

            If Not _Fields.ContainsKey(fieldName) Then err.SetError(ApiErrors.FieldItemNotExist, "", True, "")

            strXML = "<root/>"

            If CType(_Fields.Item(fieldName).Item, Albezo.CommonServices.DataTypes.CPCode).Conditional Then
                Dim xmlDoc As XmlDocument = New XmlDocument
                xmlDoc.LoadXml(emptyXML)
                Dim aNode As XmlNode = xmlDoc.SelectSingleNode("root/entity")
                If _Entity = Albezo.CommonServices.Enumerations.CPEntity.TaskAssignment Then
                    aNode.Attributes("value").Value = "TaskAssignment"
                Else
                    aNode.Attributes("value").Value = _EntityAlias
                End If

                strXML = xmlDoc.OuterXml

                Dim bNode, cNode, aTextNode As XmlNode
                Dim strSql As String

                Dim prms As New ArrayList()
                Dim lk As New ApiLookup
                lk.CPConnection = mCPCon

                Dim ds As DataSet
                Dim addintionalId As String = ""
                ' Only Engagement passes its billing office, as @additionalId.
                If _Entity = Albezo.CommonServices.Enumerations.CPEntity.Engagement Then addintionalId = _AdditionalId

                strSql = "SELECT * FROM dbo.FT_UDF_getFilterFields(?,?,?)"
                If _Entity = Albezo.CommonServices.Enumerations.CPEntity.TaskAssignment Then
                    prms.Add(New CPDBParameter("@Entity", DbType.String, "TaskAssignment"))
                Else
                    prms.Add(New CPDBParameter("@Entity", DbType.String, _EntityAlias))
                End If
                prms.Add(New CPDBParameter("@FieldName", DbType.String, codeName))
                prms.Add(New CPDBParameter("@additionalId", DbType.String, COMUtility.Empty2Nothing(addintionalId, DbType.String, COMUtility.CPRetType.ReturnDBNull, "")))

                ds = lk.executeDataSet(strSql, prms, CommandType.Text)
                If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                    bNode = xmlDoc.SelectSingleNode("root/entity/field")
                    ' The clone is taken before any text is added, so each extra field element
                    ' starts empty; the first row fills the original, and every later row gets its
                    ' own appended copy.
                    cNode = bNode.Clone
                    aTextNode = xmlDoc.CreateTextNode(ds.Tables(0).Rows(0)("FilterField").ToString)
                    bNode.FirstChild.AppendChild(aTextNode)
                    Dim i As Integer
                    For i = 1 To ds.Tables(0).Rows.Count - 1
                        bNode = cNode.Clone
                        aTextNode = xmlDoc.CreateTextNode(ds.Tables(0).Rows(i)("FilterField").ToString)
                        bNode.FirstChild.AppendChild(aTextNode)
                        aNode.AppendChild(bNode)
                    Next
                End If
                strXML = xmlDoc.OuterXml
                prms = Nothing
                lk.Dispose()
                If Not ds Is Nothing Then
                    ds.Dispose()
                End If
                xmlDoc = Nothing
                aNode = Nothing
                cNode = Nothing
                bNode = Nothing
            End If
        Catch ex As Exception
            err.CopyError(ex, True)
        End Try

        Return strXML
    End Function

    'udfXML is a XML string which contains current saved UDF values.
    'filterFieldsXML is a XML string which contains current saved filter fields and values by GetFilterFields
    Friend Function GetCodeOptions(ByVal codeName As String, Optional ByVal filterFieldsXML As String = "", Optional ByVal searchString As String = "", Optional ByVal udfXML As String = "") As String Implements Base.UIBase.ICPUDF.GetCodeOptions
        ' Returns one code field's options as cpcode XML, filtered by the current selections of
        ' other fields (udfXML, or the cache), by filterFieldsXML from GetFilterFields, and by
        ' searchString. The code name is validated first.
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        GetCodeOptions = ""
        err.SetLogs(Base.UIBase.CPLogLevelType.DeepLogs, codeName, "codeName:")
        err.SetLogs(Base.UIBase.CPLogLevelType.DeepLogs, filterFieldsXML, "filterFieldsXML:")
        err.SetLogs(Base.UIBase.CPLogLevelType.DeepLogs, searchString, "searchString:")

        Try
            codeName = validateCodeName(codeName)
            Dim udfudfXML As String = ""

            ' Without udfXML the cache is used, or GetUDF builds it when the cache or _Fields is
            ' empty.
            If Len(udfXML) = 0 Then
                If Len(_sxmlUDF) = 0 OrElse _Fields.Count = 0 Then
                    udfXML = GetUDF(Base.UIBase.CPUDFReturnType.URTDefault)
                Else
                    udfXML = _sxmlUDF
                End If
            Else
                ' With udfXML given, only the structure is ensured, so interGetCodeOptions can
                ' find the field.
                If Len(_sxmlUDF) = 0 OrElse _Fields.Count = 0 Then
                    validateMe(ValidateLevel.FullValidation)
                    getStructure()
                End If
            End If

            If Len(udfXML) > 0 Then
                ' The selections are flattened into the udfudf format that the search procedures
                ' take.
                udfudfXML = toUDFUDFXML(udfXML)
            End If

            GetCodeOptions = interGetCodeOptions(codeName, udfudfXML, filterFieldsXML, searchString)

            err.SetLogs(Base.UIBase.CPLogLevelType.TopLevelLogs, GetCodeOptions, "")
        Catch ex As Exception
            err.CopyError(ex, True)
        End Try

    End Function

    ''' <summary>
    ''' Saves _Fields for an existing record: bValidate runs the full Validate first and records a
    ''' failure, otherwise only validateMe runs. An invalid EntityId returns InvalidParameter, so
    ''' new records cannot be saved here.
    ''' </summary>
    Friend Function Save(Optional ByVal bValidate As Boolean = False) As Integer
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        Dim ret As Integer = ApiErrors.spFailed

        Try
            If bValidate Then
                ret = Validate()
                If ret <> 0 Then err.SetError(ret, "", True, "")
            Else
                validateMe(ValidateLevel.FullValidation)
            End If

            If COMUtility.IsValidId(_EntityId, False) Then
                ' fieldsToSaveXML builds the document that saveByXML sends, and saveByXML's result
                ' becomes the return value.
                ret = saveByXML(fieldsToSaveXML())
            Else
                err.SetError(ApiErrors.InvalidParameter, "EntityId is not valid.", False, "")
                ret = ApiErrors.InvalidParameter
            End If
        Catch ex As Exception
            err.CopyError(ex, True)
        Finally
            If err.HasError Then
                mCPEx.CopyError(err, False)
                err.WriteLogs(False)
            End If
            err.Dispose()
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Deletes all UDF values of a record, using sEntityId or the current EntityId when it is
    ''' empty, through UDF_DeleteEntities after resolving the entity abbreviation. Returns -10 when
    ''' no abbreviation comes back and unknownError on an exception.
    ''' </summary>
    Friend Function Delete(Optional ByVal sEntityId As String = "") As Integer
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        Dim ret As Integer = ApiErrors.spFailed

        Try
            If sEntityId = "" Then sEntityId = _EntityId
            err.SetLogs(Base.UIBase.CPLogLevelType.DeepLogs, sEntityId, "EntityId")

            Dim strSql As String
            Dim ds As New DataSet
            Dim prms As New ArrayList()

            Dim lk As New ApiLookup
            lk.CPConnection = mCPCon

            strSql = "SELECT dbo.F_UDFEntityToAbbr(?)"

            If _Entity = Albezo.CommonServices.Enumerations.CPEntity.TaskAssignment Then
                prms.Add(New CPDBParameter("@Entity", DbType.String, "TaskAssignment"))
            Else
                prms.Add(New CPDBParameter("@Entity", DbType.String, _EntityAlias))
            End If

            ds = lk.executeDataSet(strSql, prms, CommandType.Text)
            If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then
                ret = -10
                err.SetError(-10, "[Entity]", False, "")
            Else
                Dim EntityAbb As String = ds.Tables(0).Rows(0)(0)
                strSql = "UDF_DeleteEntities"
                prms = New ArrayList
                prms.Add(New CPDBParameter("@Entity", DbType.String, EntityAbb))
                prms.Add(New CPDBParameter("@EntityId", DbType.Guid, COMUtility.String2Guid(sEntityId, False)))
                ret = lk.executeNonQuery(strSql, prms, CommandType.StoredProcedure)
                ' The procedure's result is replaced by noError, so the number of affected rows is
                ' not reported.
                ret = ApiErrors.noError
            End If
            lk.Dispose()
            prms = Nothing

        Catch ex As Exception
            ret = ApiErrors.unknownError
            err.CopyError(ex, True)
        End Try

        mCPEx.CopyError(err, False)
        err.WriteLogs(False)
        err.Dispose()

        Return ret
    End Function

    ''' <summary>
    ''' Validates the current _Fields and returns noError or FieldValidateFailed, adding each
    ''' warning to the log. When fields are loaded, validateFormat always runs and validateMetadata
    ''' runs unless only mandatory fields are requested. When no fields are loaded, the structure is
    ''' fetched and every mandatory field is reported through checkMandatoryFields.
    ''' </summary>
    Friend Function Validate() As Integer Implements Base.UIBase.ICPUDF.Validate
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        Dim ret As Integer = ApiErrors.FieldValidateFailed
        Dim lg As Albezo.CommonServices.DataTypes.CPLogs = New Albezo.CommonServices.DataTypes.CPLogs

        err.SetLogs(Base.UIBase.CPLogLevelType.DeepLogs, sxmlUDF, "XML UDF string:")

        Try
            validateMe(ValidateLevel.FullValidation)

            If Not _Fields Is Nothing AndAlso _Fields.Count > 0 Then
                validateFormat()
                If _MetadataCheck <> Base.UIBase.CPMetadataCheck.ValidateOnlyMandatoryFields Then
                    lg = validateMetadata()
                End If
            Else
                ' With ValidateOnlyMandatoryFields and no fields loaded nothing is checked, so the
                ' empty log gives noError.
                If _MetadataCheck <> Base.UIBase.CPMetadataCheck.ValidateOnlyMandatoryFields Then
                    If Len(GetUDF(Base.UIBase.CPUDFReturnType.URTmetaFields)) = 0 Then
                        err.SetError(ApiErrors.ConvertFailed, "Get UDF structure failed.", True, "")
                    ElseIf _Fields Is Nothing OrElse _Fields.Count = 0 Then
                        err.SetWarnings("UDF fields are empty.")
                    Else
                        lg = checkMandatoryFields()
                    End If
                End If

            End If

            ' The log list is never Nothing on these paths, so its count decides the result: for
            ' example three warnings give FieldValidateFailed with "3 items failed.".
            If Not lg Is Nothing Then
                If lg.Count > 0 Then
                    Dim i As Short
                    For i = 0 To lg.Count - 1
                        err.AddLog(lg(i))
                    Next
                    err.SetError(ApiErrors.FieldValidateFailed, CStr(lg.Count) + " items failed.", False, "")
                    ret = ApiErrors.FieldValidateFailed
                Else
                    err.SetLogs(Base.UIBase.CPLogLevelType.TopLevelLogs, "Validate UDF Metadata successfully.", "")
                    ret = ApiErrors.noError
                End If
            End If
        Catch ex As Exception
            ' On an exception the return is the error number already held by the local
            ' ApiException.
            ret = err.Number
            err.CopyError(ex, False)
        Finally
            mCPEx.CopyError(err, False)
            err.WriteLogs(False)
        End Try

        Return ret
    End Function


    ''' <summary>
    ''' Applies a UDF document in two steps: header values first, keeping the current ones where the
    ''' XML is empty, and then field values once the header passed validation. The result of the
    ''' field step is not returned; its errors reach only the logs.
    ''' </summary>
    Friend Function GetFromXML(ByVal xmlUDF As String) As Integer Implements Base.UIBase.ICPUDF.GetFromXML
        Dim err As ApiException = mCPEx.Clone
        err.SetSource(New System.Diagnostics.StackFrame)

        GetFromXML = ApiErrors.xmlStructureInvalid
        Try
            If Len(xmlUDF) > 0 Then
                GetFromXML = SetPropertiesByXML(xmlUDF, True)

                ' UDF string is valid, assign values from xml to UDF fields
                If GetFromXML = 0 Then
                    getFieldsFromXML(xmlUDF)
                    xmlUDF = String.Empty
                End If
            End If
        Catch ex As Exception
            GetFromXML = ApiErrors.unknownError
            err.CopyError(ex, True)
        Finally
            If err.HasError Then err.WriteLogs(False)
            err.Dispose()
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Returns the XML with its additionalid text replaced. An empty input gives an empty string, a
    ''' Nothing additionalId returns the input unchanged, and XML that cannot be parsed is also
    ''' returned unchanged.
    ''' </summary>
    Friend Shared Function SetAdditionalId(ByVal sxmlUDF As String, ByVal additionalId As String) As String
        Dim ret As String = String.Empty
        If Not sxmlUDF Is Nothing AndAlso sxmlUDF.Length > 0 Then
            ret = sxmlUDF

            If Not additionalId Is Nothing Then
                Try
                    Dim xmlDoc As XmlDocument = New XmlDocument()
                    xmlDoc.LoadXml(sxmlUDF)
                    Dim aNode As XmlNode = xmlDoc.SelectSingleNode("//additionalid")
                    If Not aNode Is Nothing Then aNode.InnerText = additionalId

                    ret = xmlDoc.OuterXml
                    aNode = Nothing
                Catch ex As Exception
                    ret = sxmlUDF
                End Try
            End If
        End If

        Return ret
    End Function

End Class
