' Holds the metadata rules for one entity field and checks candidate values against them.
' GetFieldAttributes loads one CPMetaData row into the current object. GetMetadataForEntity
' instead builds a collection of new instances keyed by field name, one per row for an entity.
' ValidateFields compares a new value with its original using the loaded flags and returns a
' negative code for the first rule broken. CheckDuplicate asks the MD_CheckDuplicate stored
' procedure whether a value already exists. Entity (and for CheckDuplicate also Field) must be set
' before validating, and every method logs through its own clone of the shared mCPEx.
Option Strict Off
Option Explicit On

Imports Albezo.CysaLia.COMUtility
Imports Albezo.Base.UIBase
Imports Albezo.Base.BusinessBase
Imports Albezo.LegacyInterface.Utility
Imports Albezo.LegacyInterface.Executor
Imports ADODB

''' <summary>
''' Each instance describes a single field, and GetMetadataForEntity returns a collection of these
''' instances.
''' </summary>
Friend Class CPMetadata1
    Inherits APIBase

    Private mvarMandatory As Boolean 'local copy
    Private mvarNotEditable As Boolean 'local copy
    Private mvarLockedAfterEntry As Boolean 'local copy
    Private mvarMinimum As Object 'local copy
    ''' <summary>
    ''' Declared as Object but exposed through the Decimal property, so before any assignment the
    ''' getter yields 0, which ValidateFields treats as "no limit".
    ''' </summary>
    Private mvarMaximum As Object
    ''' <summary>
    ''' Filled from the DuplicateCheck column; CheckDuplicate itself does not read it, so callers
    ''' decide whether to run the duplicate check.
    ''' </summary>
    Private mvarDuplicateCheck As Short
    Private mvarFieldFormat As Short 'local copy
    Private mvarHidden As Boolean 'local copy
    Private mvarUnUsed As Boolean 'local copy
    Private mvarEntity As String
    Private mvarField As String
    Private mvarItemName As String
    Private mvarCaption As String
    ''' <summary>
    ''' Sent as the UDFFlag parameter of MD_CheckDuplicate; only the UDFField setter or SetUDFFlag
    ''' changes it.
    ''' </summary>
    Private mvarUDFField As Boolean

    ''' <summary>
    ''' Returns 1 when the stored procedure reports a duplicate, 0 when it does not, and -1 when
    ''' Entity or Field is blank; retMsg receives the duplicated value when the procedure returns
    ''' it.
    ''' </summary>
    Friend Function CheckDuplicate(ByVal EntityId As String, ByVal FieldValue As String, Optional ByRef retMsg As String = "") As Integer
        Dim mMainWrapper As Main
        Dim vRetVal As Integer
        Dim adoRs As Recordset
        Dim mCPEx As ApiException = Me.mCPEx.Clone
        mCPEx.SetSource(New System.Diagnostics.StackFrame)
        vRetVal = -9

        Try
            If mvarEntity = "" Or mvarField = "" Then
                vRetVal = -1
                Return vRetVal
            End If

            ' Single quotes are doubled before the call, so "O'Neil" is sent as "O''Neil", and the
            ' length passed to the parameter counts the extra quote.
            If InStr(FieldValue, "'") <> 0 Then
                FieldValue = Replace(FieldValue, "'", "''")
            End If
            ' From here a failure inside the call leaves 0 in place rather than -9.
            vRetVal = 0

            mMainWrapper = New Main
            ' With no EntityId the EntityId parameter array has only three elements, with no
            ' length or value. The other branch passes the id converted through Empty2Nothing as a
            ' Guid.
            If EntityId = "" Then
                ' Each parameter array is laid out as name, ADO data type, direction, length,
                ' value; FieldValue is sent as a wide (Unicode) string.
                adoRs = mMainWrapper.ExecuteSP(mCPCon.ADOConnectionString, "MD_CheckDuplicate", New Object() {New String() {"Entity", DataTypeEnum.adVarChar, CStr(ParameterDirectionEnum.adParamInput), Len(mvarEntity), mvarEntity}, _
                                        New String() {"Field", DataTypeEnum.adVarChar, CStr(ParameterDirectionEnum.adParamInput), Len(mvarField), mvarField}, _
                                        New String() {"FieldValue", DataTypeEnum.adVarWChar, CStr(ParameterDirectionEnum.adParamInput), Len(FieldValue), Empty2Nothing(FieldValue, DbType.String, CPRetType.ReturnDBNull, "")}, _
                                        New String() {"EntityId", DataTypeEnum.adGUID, CStr(ParameterDirectionEnum.adParamInput)}, _
                                        New String() {"UDFFlag", DataTypeEnum.adBoolean, CStr(ParameterDirectionEnum.adParamInput), Nothing, mvarUDFField}})
            Else
                adoRs = mMainWrapper.ExecuteSP(mCPCon.ADOConnectionString, "MD_CheckDuplicate", New Object() {New String() {"Entity", DataTypeEnum.adVarChar, CStr(ParameterDirectionEnum.adParamInput), Len(mvarEntity), mvarEntity}, _
                                        New String() {"Field", DataTypeEnum.adVarChar, CStr(ParameterDirectionEnum.adParamInput), Len(mvarField), mvarField}, _
                                        New String() {"FieldValue", DataTypeEnum.adVarWChar, CStr(ParameterDirectionEnum.adParamInput), Len(FieldValue), Empty2Nothing(FieldValue, DbType.String, CPRetType.ReturnDBNull, "")}, _
                                        New String() {"EntityId", DataTypeEnum.adGUID, CStr(ParameterDirectionEnum.adParamInput), Nothing, Empty2Nothing(EntityId, DbType.Guid, CPRetType.ReturnDBNull, "")}, _
                                        New String() {"UDFFlag", DataTypeEnum.adBoolean, CStr(ParameterDirectionEnum.adParamInput), Nothing, mvarUDFField}})
            End If

            If Not adoRs Is Nothing Then
                If Not adoRs.EOF Then
                    ' Only a first column equal to 2 counts as a duplicate; any other value keeps
                    ' the result at 0.
                    If adoRs.Fields(0).Value = 2 Then vRetVal = 1

                    ' A third or later column signals that the procedure returned the clashing
                    ' value, which is handed back through retMsg and logged.
                    If adoRs.Fields.Count > 2 AndAlso Not adoRs.Fields("FieldValue") Is Nothing Then
                        retMsg = adoRs.Fields("FieldValue").Value
                        mCPEx.SetLogs(CPLogLevelType.Info, adoRs.Fields("FieldValue").Value, "Duplicated value:")
                    End If
                End If
                adoRs.Close()
            End If

            adoRs = Nothing
            mMainWrapper = Nothing
            mCPEx.SetLogs(CPLogLevelType.Info, vRetVal, "")

        Catch ex As Exception
            mCPEx.CopyError(ex, True)

        Finally
            mCPEx.WriteLogs(False)

        End Try

        Return vRetVal

    End Function

    ''' <summary>
    ''' Fills this object's rule properties for one entity and field. It returns 0 even when no row
    ''' matches, in which case the properties keep their previous values. It returns -1 for a blank
    ''' argument and -9 when an exception occurs. Entity and Field are not stored, so set them
    ''' before calling ValidateFields or CheckDuplicate.
    ''' </summary>
    Friend Function GetFieldAttributes(ByVal Entity As String, ByVal Field As String) As Integer
        Dim vRetVal As Integer 'error integer return value contains error code.  Trap for return values yields 0=success
        Dim strSQL As String
        Dim adoRs As Recordset
        Dim mCPEx As ApiException = Me.mCPEx.Clone
        mCPEx.SetSource(New System.Diagnostics.StackFrame)
        vRetVal = -9

        Try
            If Entity = "" Or Field = "" Then
                vRetVal = -1
                Return vRetVal
            End If
            ' The comparison ignores case, so "PlanningRequest" and "PLANNINGREQUEST" both read
            ' the Opportunity rows.
            If UCase(Entity) = "PLANNINGREQUEST" Then Entity = "Opportunity"

            strSQL = "SELECT * FROM CPMetaData WITH (NOLOCK) " & _
                    "WHERE Entity = ? AND Field = ?"

            'The args array should be structured as follows:
            '{{Field Name},{adodb.parameter datatype, value length},{datatype}}
            adoRs = New Main().Execute(mCPCon.ADOConnectionString, strSQL, New Object() {New String() {"Entity", DataTypeEnum.adVarChar, CStr(ParameterDirectionEnum.adParamInput), Len(Entity), Entity}, _
                                                                                         New String() {"Field", DataTypeEnum.adVarChar, CStr(ParameterDirectionEnum.adParamInput), Len(Field), Field}})
            If Not adoRs Is Nothing Then
                If Not adoRs.EOF Then
                    DuplicateCheck = adoRs.Fields("DuplicateCheck").Value
                    FieldFormat = adoRs.Fields("FieldFormat").Value
                    Hidden = adoRs.Fields("Hidden").Value
                    ' This query selects *, so the column is read as LockedAfterEntry.
                    ' GetMetadataForEntity reads LockedAfterEntry from its explicit column
                    ' list.
                    LockedAfterEntry = adoRs.Fields("LockedAfterEntry").Value
                    ' The field is mandatory if either the system flag or the configurable flag is
                    ' set.
                    If CBool(adoRs.Fields("SystemMandatory").Value) Or CBool(adoRs.Fields("Mandatory").Value) Then
                        Mandatory = True
                    Else
                        Mandatory = False
                    End If
                    Maximum = adoRs.Fields("Maximum").Value
                    ' A configured maximum of 0 falls back to the system maximum, e.g. Maximum 0
                    ' and SystemMaximum 50 gives 50.
                    If Maximum = 0 Then Maximum = adoRs.Fields("SystemMaximum").Value
                    Minimum = adoRs.Fields("Minimum").Value
                    NotEditable = adoRs.Fields("NotEditable").Value
                    ' Caption, Item and Unused are loaded only here; GetMetadataForEntity does not
                    ' fill Caption or ItemName.
                    caption = adoRs.Fields("Caption").Value
                    ItemName = adoRs.Fields("Item").Value
                    UnUsed = adoRs.Fields("Unused").Value
                End If
                adoRs.Close()
            End If
            adoRs = Nothing
            vRetVal = 0
            mCPEx.SetLogs(CPLogLevelType.Info, vRetVal, "")

        Catch ex As Exception
            mCPEx.CopyError(ex, True)

        Finally
            mCPEx.WriteLogs(False)

        End Try

        Return vRetVal

    End Function

    ''' <summary>
    ''' Returns a Collection keyed by Field, or Nothing for a blank entity or on any exception. When
    ''' no rows match it returns an empty collection. A repeated field name raises an error on Add,
    ''' because Collection keys must be unique and are compared without case, so the whole call then
    ''' returns Nothing.
    ''' </summary>
    Friend Function GetMetadataForEntity(ByVal Entity As String, Optional ByVal SubSQL As String = "") As Collection
        Dim strSQL As String
        Dim adoRs As Recordset
        Dim citmX As CPMetadata1
        Dim colMetadata As Collection
        Dim mCPEx As ApiException = Me.mCPEx.Clone
        mCPEx.SetSource(New System.Diagnostics.StackFrame)

        Try
            If Entity = "" Then Return Nothing

            colMetadata = New Collection

            Select Case Entity
                ' The Customer query hard-codes the entity in the WHERE clause and joins
                ' TitleDefinition on the bare field name. Its filter drops fields that start with
                ' Code or Text and end in a digit: "Code3" is excluded, while "CodeA" and "Name1"
                ' are kept.
                Case "Customer"
                    strSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum, " & _
                                    "cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,ISNULL(t.UnUsed,0) AS UnUsed FROM CPMetaData cm WITH (NOLOCK) LEFT OUTER JOIN " & _
                                    "TitleDefinition t WITH (NOLOCK) ON (t.Item = cm.Field) WHERE Entity = 'Customer' " & _
                                    "and (left(field, 4) not in ('Code', 'Text') or ( left(field, 4) in ('Code', 'Text') and isnumeric(right(field,1))=0))"
                ' These entities apply the same Code/Text filter but have no TitleDefinition join,
                ' so UnUsed is always 0 for them.
                Case "Product", "Engagement", "Project", "Request", "Resource", "Task", "TaskAssignment"
                    strSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum, " & _
                                    "cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,0 AS UnUsed FROM CPMetaData cm WITH (NOLOCK) WHERE " & _
                                    "Entity = ? and (left(field, 4) not in ('Code', 'Text') or ( left(field, 4) in ('Code', 'Text') and isnumeric(right(field,1))=0))"
                Case Else
                    ' All other entities join TitleDefinition on entity plus field, e.g. entity
                    ' "Contact" with field "Phone" matches the item "ContactPhone". No Code/Text
                    ' filter applies here.
                    strSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                            "cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,ISNULL(t.UnUsed,0) AS UnUsed FROM CPMetaData cm WITH (NOLOCK) LEFT OUTER JOIN " & _
                            "TitleDefinition t WITH (NOLOCK) ON (t.Item = cm.Entity + cm.Field) " & _
                            "WHERE Entity = ?"
            End Select

            ' SubSQL is appended with no separator, so it must supply its own leading space and
            ' connective, e.g. " AND cm.Hidden = 0".
            If SubSQL <> "" Then strSQL = strSQL & SubSQL

            'The args array should be structured as follows:
            '{{Field Name},{adodb.parameter datatype, value length},{datatype}}
            adoRs = New Main().Execute(mCPCon.ADOConnectionString, strSQL, New String() {"Entity", DataTypeEnum.adVarChar, CStr(ParameterDirectionEnum.adParamInput), Len(Entity), Entity})
            If Not adoRs Is Nothing Then
                If Not adoRs.EOF Then
                    Do While Not adoRs.EOF
                        ' A fresh instance per row keeps the items independent of this object, and
                        ' each item gets the Entity argument rather than the row's column.
                        citmX = New CPMetadata1
                        With citmX
                            .Entity = Entity
                            .Field = adoRs.Fields("Field").Value
                            .UnUsed = adoRs.Fields("Unused").Value
                            .DuplicateCheck = adoRs.Fields("DuplicateCheck").Value
                            .FieldFormat = adoRs.Fields("FieldFormat").Value
                            .Hidden = adoRs.Fields("Hidden").Value
                            .LockedAfterEntry = adoRs.Fields("LockedAfterEntry").Value
                            If CBool(adoRs.Fields("SystemMandatory").Value) Or CBool(adoRs.Fields("Mandatory").Value) Then
                                .Mandatory = True
                            Else
                                .Mandatory = False
                            End If
                            .Maximum = adoRs.Fields("Maximum").Value
                            If .Maximum = 0 Then .Maximum = adoRs.Fields("SystemMaximum").Value
                            .Minimum = adoRs.Fields("Minimum").Value
                            .NotEditable = adoRs.Fields("NotEditable").Value
                        End With
                        colMetadata.Add(citmX, citmX.Field)
                        adoRs.MoveNext()
                    Loop
                End If
                adoRs.Close()
            End If
            adoRs = Nothing

            GetMetadataForEntity = colMetadata
            mCPEx.SetLogs(CPLogLevelType.Info, colMetadata.Count, "Metadata Fields Count:")

        Catch ex As Exception
            GetMetadataForEntity = Nothing
            mCPEx.CopyError(ex, True)

        Finally
            mCPEx.WriteLogs(False)

        End Try

    End Function

    ''' <summary>
    ''' Returns 0 when the value passes. Otherwise it returns -1 when Entity is empty, -80 for a
    ''' missing mandatory value, -81 for a change to an unused, hidden or non-editable field, -82
    ''' for a change to a locked field, -83 below the minimum and -84 above the maximum. bNew marks
    ''' a new record, and IgnoreSomeCheck skips every rule except the mandatory one.
    ''' </summary>
    Friend Function ValidateFields(ByVal vValue As Object, ByVal vOriValue As Object, Optional ByRef bNew As Boolean = False, Optional ByVal IgnoreSomeCheck As Boolean = False) As Integer
        Dim mCPEx As ApiException = Me.mCPEx.Clone
        mCPEx.SetSource(New System.Diagnostics.StackFrame)

        Try
            If Len(mvarEntity) = 0 Then ValidateFields = -1 : Exit Function

            ValidateFields = 0
            ' Both values are trimmed and, when ValidatedId yields a non-empty result, replaced by
            ' it, so the two sides are compared in the same form.
            vValue = Trim(vValue)
            If ValidatedId(CStr(vValue), True, False) <> "" Then vValue = ValidatedId(CStr(vValue), True, False)
            vOriValue = Trim(vOriValue)
            If ValidatedId(CStr(vOriValue), True, False) <> "" Then vOriValue = ValidatedId(CStr(vOriValue), True, False)

            If Mandatory Then
                ' A value of only spaces counts as empty after trimming and fails here.
                If Len(vValue) = 0 Then ValidateFields = -80 : Exit Function
            End If
            If Not IgnoreSomeCheck Then

                ' On a new record, a non-empty value for an unused or hidden field fails in two
                ' cases: it is "0" and the format is not 3, or it equals the culture-dependent
                ' text of Date.MinValue and the format is not 4. On an existing record it fails
                ' whenever it differs from the original.
                If (Len(vValue) <> 0 And (UnUsed Or Hidden)) Then
                    If bNew Then
                        If (FieldFormat <> 3 And vValue = "0") Or _
                                (FieldFormat <> 4 And vValue = Date.MinValue.ToString) Then
                            ValidateFields = -81
                            Exit Function
                        End If
                    End If
                    If bNew = False Then
                        If vValue <> vOriValue Then
                            ValidateFields = -81
                            Exit Function
                        End If
                    End If
                End If
                ' This applies whether or not bNew is set.
                If NotEditable Then
                    If vValue <> vOriValue Then
                        ValidateFields = -81
                        Exit Function
                    End If
                End If
                If LockedAfterEntry Then
                    ' The lock only bites on existing records whose original is non-empty. An
                    ' original equal to the all-zero GUID text is treated like an empty one, so
                    ' the first real entry is still allowed.
                    If (bNew = False And (vValue <> vOriValue) And Len(vOriValue) > 0) And (vOriValue <> "{00000000-0000-0000-0000-000000000000}") Then
                        ValidateFields = -82
                        Exit Function
                    End If
                End If
                Select Case FieldFormat
                    ' Formats 1 and 4 get no range check.
                    Case 1, 4
                        'Date
                    Case 3 'Amount
                        ' Format 3 compares the numeric value, e.g. Minimum 10 with "5" returns
                        ' -83. A limit of 0 disables that side.
                        If Minimum <> 0 Then
                            If CDec(vValue) < Minimum Then
                                ValidateFields = -83
                                Exit Function
                            End If
                        End If
                        If Maximum <> 0 Then
                            If CDec(vValue) > Maximum Then
                                ValidateFields = -84
                                Exit Function
                            End If
                        End If
                    Case Else
                        ' Other formats compare text length, and an empty value skips both sides:
                        ' Minimum 3 with "ab" gives -83, and Maximum 5 with "abcdef" gives -84.
                        If Minimum <> 0 Then
                            If Len(vValue) < Minimum And Len(vValue) > 0 Then
                                ValidateFields = -83
                                Exit Function
                            End If
                        End If
                        If Maximum <> 0 Then
                            If Len(vValue) > Maximum And Len(vValue) > 0 Then ValidateFields = -84
                        End If
                End Select
            End If

        Catch ex As Exception
            mCPEx.CopyError(ex, True)

        Finally
            ' The result code is logged in Finally, so it is recorded on every exit path,
            ' including the early Exit Function returns.
            mCPEx.SetLogs(CPLogLevelType.Info, ValidateFields, "")
            mCPEx.WriteLogs(False)

        End Try

    End Function

    ''' <summary>
    ''' Hides the base initial, runs it, then replaces mCPEx with a new ApiException. The methods
    ''' clone this ApiException for each call.
    ''' </summary>
    Private Shadows Sub initial()
        MyBase.initial()
        mCPEx = New ApiException
        mCPEx.SetSource(New System.Diagnostics.StackFrame)
    End Sub
    Public Sub New()
        initial()
    End Sub

    Private Sub SetUDFFlag()
        mvarUDFField = False
    End Sub

    Public Property Field() As String
        Get
            Field = mvarField
        End Get
        Set(ByVal Value As String)
            mvarField = Value
        End Set
    End Property

    Public Property ItemName() As String
        Get
            ItemName = mvarItemName
        End Get
        Set(ByVal Value As String)
            mvarItemName = Value
        End Set
    End Property

    Public Property caption() As String
        Get
            caption = mvarCaption
        End Get
        Set(ByVal Value As String)
            mvarCaption = Value
        End Set
    End Property

    Public Property Entity() As String
        Get
            Entity = mvarEntity
        End Get
        Set(ByVal Value As String)
            mvarEntity = Value
        End Set
    End Property

    ''' <summary>
    ''' Feeds the UDFFlag parameter in CheckDuplicate.
    ''' </summary>
    Public Property UDFField() As Boolean
        Get
            UDFField = mvarUDFField
        End Get
        Set(ByVal Value As Boolean)
            mvarUDFField = Value
        End Set
    End Property


    ''' <summary>
    ''' Friend-only, and together with UnUsed it decides whether ValidateFields rejects values for a
    ''' field that is not shown or used.
    ''' </summary>
    Friend Property Hidden() As Boolean
        Get
            Hidden = mvarHidden
        End Get
        Set(ByVal Value As Boolean)
            mvarHidden = Value
        End Set
    End Property
    Friend Property UnUsed() As Boolean
        Get
            UnUsed = mvarUnUsed
        End Get
        Set(ByVal Value As Boolean)
            mvarUnUsed = Value
        End Set
    End Property
    Public Property DuplicateCheck() As Short
        Get
            DuplicateCheck = mvarDuplicateCheck
        End Get
        Set(ByVal Value As Short)
            mvarDuplicateCheck = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter converts the Object field to Decimal, so an unset or zero value reads as 0 and
    ''' means no upper limit during validation.
    ''' </summary>
    Public Property Maximum() As Decimal
        Get
            Maximum = mvarMaximum
        End Get
        Set(ByVal Value As Decimal)
            mvarMaximum = Value
        End Set
    End Property
    Public Property Minimum() As Decimal
        Get
            Minimum = mvarMinimum
        End Get
        Set(ByVal Value As Decimal)
            mvarMinimum = Value
        End Set
    End Property


    ''' <summary>
    ''' ValidateFields treats 1 and 4 as dates, 3 as an amount checked numerically, and every other
    ''' value as text checked by length.
    ''' </summary>
    Public Property FieldFormat() As Short
        Get
            FieldFormat = mvarFieldFormat
        End Get
        Set(ByVal Value As Short)
            mvarFieldFormat = Value
        End Set
    End Property

    ''' <summary>
    ''' Only consulted for existing records, where a non-empty original may not be changed.
    ''' </summary>
    Public Property LockedAfterEntry() As Boolean
        Get
            LockedAfterEntry = mvarLockedAfterEntry
        End Get
        Set(ByVal Value As Boolean)
            mvarLockedAfterEntry = Value
        End Set
    End Property


    Public Property NotEditable() As Boolean
        Get
            NotEditable = mvarNotEditable
        End Get
        Set(ByVal Value As Boolean)
            mvarNotEditable = Value
        End Set
    End Property


    ''' <summary>
    ''' Set by the loaders when either the system flag or the configurable mandatory flag is true.
    ''' </summary>
    Public Property Mandatory() As Boolean
        Get
            Mandatory = mvarMandatory
        End Get
        Set(ByVal Value As Boolean)
            mvarMandatory = Value
        End Set
    End Property

End Class
