Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports ADODB
Imports System.Runtime.InteropServices
Imports Albezo

Namespace Project

    ''' <summary>
    ''' Holds either one field rule (Field, Mandatory, Minimum, Maximum, FieldFormat) or one
    ''' project, task or task-assignment record, and checks records against rules kept in the
    ''' CPMetaData table. GetMetadataForEntity and GetUDFFieldAttributes build collections of rule
    ''' objects keyed by field name, while GetProject, GetTask and GetTaskAssignment copy one
    ''' database row into a value object. ValidateMetaData is the usual entry point: it fills
    ''' mdicStrings, then ProValidateMetaData and TaskValidateMetaData (which calls
    ''' TaskAssValidateMetaData for each task) pair every rule with a value through
    ''' GetEntityValueByMetaTag, run ValidateFields, and pass user-defined codes and texts to CPUDF.
    ''' UserUnitType must be set on the calling instance first, because it decides which Planned and
    ''' Remain rules are loaded and which quantity column fills PlannedUnit. Each check stops at the
    ''' first failure and reports a numeric code plus a message built by GlobDString.
    ''' </summary>
    <Guid("01c94816-2deb-4a89-9ee7-55e91034fce6"), ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), ProgId("CPProject.CPMetadata")> _
    Public Class CPMetadata


		Inherits DBConnectedObject

        Private Const msOBJECT_NAME As String = "Albezo.CPProject.CPMetadata"

        ''' <summary>
        ''' Together with mvarMandatory this flag makes ValidateFields return 100 for an empty
        ''' trimmed value and, when FieldFormat is 5, also for the text "false" in any case.
        ''' </summary>
        Private mvarSystemMandatory As Boolean
        Private mvarMandatory As Boolean
        Private mvarNotEditable As Boolean
        Private mvarLockedAfterEntry As Boolean
        ''' <summary>
        ''' Lower bound that ValidateFields reads through CDec. For format 3 it bounds the value
        ''' itself, for formats other than 1, 3, 4 and 5 it bounds the trimmed string length, and a
        ''' bound of 0 switches that side off. GetMetadataForEntity stores it as a Decimal,
        ''' GetUDFFieldAttributes stores the raw column value.
        ''' </summary>
        Private mvarMinimum As System.Object
        ''' <summary>
        ''' Upper bound with the same rules as mvarMinimum: compared to the value for format 3, to
        ''' the string length for the length-checked formats, and ignored when it converts to 0.
        ''' </summary>
        Private mvarMaximum As System.Object
        ''' <summary>
        ''' GetUDFFieldAttributes stores 1 or 0 from a Boolean column, GetMetadataForEntity converts
        ''' its column straight to Short; ValidateFields does not read this value.
        ''' </summary>
        Private mvarDuplicateCheck As Short
        ''' <summary>
        ''' Chooses the ValidateFields branch: 3 compares the value as a number, 5 treats "false" as
        ''' missing on mandatory fields, 1 and 4 get no range check, and every other format checks
        ''' the string length.
        ''' </summary>
        Private mvarFieldFormat As Short
        ''' <summary>
        ''' Filled only by GetMetadataForEntity, whose query returns the Hidden column;
        ''' GetUDFFieldAttributes leaves it at its default False.
        ''' </summary>
        Private mvarHidden As Boolean
        ''' <summary>
        ''' Each loader sets this False on every object it adds; GetUDFFieldAttributes instead
        ''' leaves out rows whose UnUsed column is true, so those fields never become rules.
        ''' </summary>
        Private mvarUnUsed As Boolean
        ''' <summary>
        ''' ValidateFields returns -1 while this is empty, so every rule object needs an entity
        ''' name; both loaders copy it from their Entity argument.
        ''' </summary>
        Private mvarEntity As String
        ''' <summary>
        ''' The rule's field name; it is the key under which the loaders add the object to their
        ''' collection and the tag GetEntityValueByMetaTag switches on to find the value to check.
        ''' </summary>
        Private mvarField As String

        Private msCustomerid As String
        Private msName As String
        Private msAltName As String
        ''' <summary>
        ''' Object rather than String; the loaders put the Description column here for projects and
        ''' tasks and the ManagerComment column for task assignments, and the Comments tag reads it
        ''' back.
        ''' </summary>
        Private msDescription As Object
        Private mvarDeleted As Boolean
        Private mVarEngagementId As String
        Private mVarProjectId As String
        Private mVarUserdefinedProjectId As String
        Private mVarBillable As Boolean
        Private mVarallowExpenseOveride As Boolean
        Private mVarProjectPriority As String
        Private mVarProjectType As String
        Private mVarProjectStatus As String
        Private mVarBaselineStart As Object
        Private mVarBaselineFinish As Object
        Private mVarBaselineHours As Object
        ''' <summary>
        ''' Dates and quantities are Object so they can take the raw recordset value; GetProject and
        ''' GetTask copy PlannedStart, PlannedFinish and the unit column without a NULL check, so
        ''' these may hold DBNull.
        ''' </summary>
        Private mVarPlannedStart As Object
        Private mVarPlannedFinish As Object
        ''' <summary>
        ''' Holds PlannedDays, PlannedFTE or PlannedHours as chosen by UserUnitType (D, F or H);
        ''' with any other unit type the loaders leave it unset.
        ''' </summary>
        Private mVarPlannedUnit As Object
        ''' <summary>
        ''' Unit code D, F or H; it filters which Planned and Remain rules GetMetadataForEntity
        ''' returns and which estimate or planned column the loaders and ValidateMetaDataFromOpp
        ''' read.
        ''' </summary>
        Private mVarUserUnitType As String
        Private mVarActualStart As Object
        Private mVarActualFinish As Object
        Private mVarActualHours As Object
        ''' <summary>
        ''' The three budget fields are strings built with CStr, so a NULL column becomes "0" rather
        ''' than an empty string.
        ''' </summary>
        Private mVarLabourBudget As String
        Private mVarExpenseBudget As String
        Private mVarOtherExpenseBudget As String
        ''' <summary>
        ''' GetProject stores 0 here when the column is NULL, otherwise the raw value.
        ''' </summary>
        Private mVarFirstStatus As Object
        Private mVarStatusFrequency As String
        Private mVarSubProjectOrder As String
        Private mVarAllowLocOver As Boolean
        Private mVarAllowNonLoc As Boolean
        Private mVarAllowProjTimeApp As Boolean
        Private mVarAllowTaskExpenses As Boolean
        Private mVarAllowTransfer As Boolean
        Private mVarAvailtoGuest As Boolean
        Private mVarBillingContact As String
        Private mVarCPProjectType As String
        Private mVarCurrency As String
        Private mVarDefWorkCat As String
        Private mVarDefWorkCode As String
        Private mVarDefWorkGrp As String
        Private mVarDefWorkLoc As String
        Private mVarMSPWBS As Boolean
        Private mVarOpportunity As String
        Private mVarProjectContact As String
        Private mVarProjTimeApp As String
        Private mVarSecondProjTimeApp As String
        ''' <summary>
        ''' Typed Object, but GetProject stores the column as a string, empty when NULL.
        ''' </summary>
        Private mVarProjectValue As Object
        Private mVarWorkPerffor As String

        'Task----------------------------------------
        Private mVarAffectUtil As Boolean
        ''' <summary>
        ''' Filled from the task's FixedFee bit column, while mVarFixedFee below holds the
        ''' FixedFeeId text.
        ''' </summary>
        Private mVarBillFixedFee As Boolean
        Private mVarCapital As Boolean
        ''' <summary>
        ''' Text id from the FixedFeeId column, empty when NULL; the FixedFee tag of a task returns
        ''' it.
        ''' </summary>
        Private mVarFixedFee As String
        Private mVarLocked As Boolean
        ''' <summary>
        ''' Backing store of the OpenTask property, filled from the OpenTask column and read through
        ''' the Open tag.
        ''' </summary>
        Private mVarOpen As Boolean
        Private mVarPhase As String
        Private mVarUpdateCal As Boolean

        'TaskAssignment ---------------------------------
        Private mVarAllowCodeOver As Boolean
        ''' <summary>
        ''' Stored through CStr, so a NULL BillingRole column becomes "0" instead of an empty
        ''' string.
        ''' </summary>
        Private mVarBillingRole As String
        Private mVarCalcHrs As Object
        Private mVarComplete As Object
        Private mVarForecastFinish As Object
        Private mVarForecastStart As Object
        Private mVarFunctionId As String
        ''' <summary>
        ''' Percent complete; GetTaskAssignment stores 0 when the column is NULL.
        ''' </summary>
        Private mVarPerComp As Object
        ''' <summary>
        ''' Filled from the RemainingHours column whatever UserUnitType is; all three Remain tags
        ''' (Hrs, FTE, Days) return this value.
        ''' </summary>
        Private mVarRemainUnit As Object
        Private mvarResourceId As String
        Private mVarUserComment As String
        ''' <summary>
        ''' Copied from the LoadingMethod column with no NULL check, so it may hold DBNull.
        ''' </summary>
        Private mvarLoadingMethod As Object

        'Included in RD
        Private mVarIncludeInRD As Boolean

        'Text-----------------------------------
        Private msEngagementName As String
        Private msCompanyName As String
        Private mvarCodeList As Object
        Private mvarTextList As Object
        ''' <summary>
        ''' Cleared by SetUDFFlag and otherwise changed only through the UDFField property.
        ''' </summary>
        Private mvarUDFField As Boolean

        Private sProjectId As String
        ''' <summary>
        ''' Lookup of localised strings by id, filled by GetString.GetStrings in ValidateMetaData
        ''' and ValidateMetaDataFromOpp; GlobDString and the message building in the validation
        ''' methods read it, so it must be set before those run.
        ''' </summary>
        Private mdicStrings As Object
        ''' <summary>
        ''' Marker returned by GetEntityValueByMetaTag for a tag it does not map;
        ''' ProValidateMetaData and TaskValidateMetaData compare against it and skip such rules.
        ''' </summary>
        Private Const msIgnore As String = "MS_UDF_FIELD_IGNORE"

        ''' <summary>
        ''' Retrieves UDF Fields
        ''' </summary>
        ''' <param name="oDBConnection">DataBase Connections Object</param>
        ''' <param name="Entity">Entity</param>
        ''' <param name="FieldType">text or code</param>
        ''' <param name="BillingOfficeId">BillingOfficeId</param>
        Public Function GetUDFFieldAttributes(ByVal oDBConnection As Object, ByVal Entity As String, ByVal FieldType As String, Optional ByVal BillingOfficeId As String = "") As Microsoft.VisualBasic.Collection

            ' Builds the rule collection for user-defined fields of Entity from rows that
            ' CPUDF.GetFieldAttributes returns, keyed by field name; BillingOfficeId plays no part
            ' in the lookup.
            Dim oCPMetadata As CPMetadata
            Dim mColCollection As Collection
            Dim rstResults As Recordset, oCPUDFFields As CPUDF, ilngCount As Integer

            Dim sSQL As String = String.Empty

            On Error GoTo GetUDFFieldAttributes_Err

            ' Or evaluates both sides; an empty Entity or FieldType returns Nothing before any
            ' database work is done.
            If Entity = "" Or FieldType = "" Then
                Exit Function
            End If

            ' The new CPUDF receives Entity both as a property and as an argument to
            ' GetFieldAttributes.
            oCPUDFFields = New CPUDF
            oCPUDFFields.Entity = Entity

            rstResults = oCPUDFFields.GetFieldAttributes(oDBConnection, Entity, FieldType)

            If rstResults IsNot Nothing Then
                If Not rstResults.EOF Then

                    ' Created only after the first row is seen, so a recordset with no rows yields
                    ' Nothing rather than an empty collection.
                    mColCollection = New Collection

                    While Not rstResults.EOF

                        ' Rows marked UnUsed are skipped entirely, so such fields never reach
                        ' ValidateFields.
                        If CType(rstResults.Fields("UnUsed").Value, Boolean) = False Then
                            oCPMetadata = New CPMetadata
                            oCPMetadata.Entity = Entity

                            oCPMetadata.Field = CStr(rstResults.Fields("Field").Value)
                            With oCPMetadata
                                ' The column is Boolean here and is turned into 1 or 0 before the
                                ' Short conversion; True gives 1, False gives 0.
                                .DuplicateCheck = CShort(If(CType(rstResults.Fields("DuplicateCheck").Value, Boolean) = True, 1, 0))
                                .FieldFormat = CShort(rstResults.Fields("FieldFormat").Value)
                                .LockedAfterEntry = CType(rstResults.Fields("LockedAfterEntry").Value, Boolean)
                                .Mandatory = CType(rstResults.Fields("Mandatory").Value, Boolean)
                                ' The bounds are kept as raw column values, unlike
                                ' GetMetadataForEntity, which converts them with CDec;
                                ' ValidateFields applies CDec itself when it compares.
                                .Maximum = rstResults.Fields("Maximum").Value
                                .Minimum = rstResults.Fields("Minimum").Value
                                .NotEditable = CType(rstResults.Fields("NotEditable").Value, Boolean)
                                .SystemMandatory = CType(rstResults.Fields("SystemMandatory").Value, Boolean)
                                .UnUsed = False
                                ' Collection.Add with the field name as key raises an error when
                                ' the same field arrives twice; the handler then exits before the
                                ' result is assigned, so the call returns Nothing.
                                mColCollection.Add(oCPMetadata, oCPMetadata.Field)

                            End With
                        End If

                        rstResults.MoveNext()

                    End While

                End If

                GetUDFFieldAttributes = mColCollection
            End If

            ' Closes the recordset only when it is still open before the reference is dropped.
            If rstResults.State = ADODB.ObjectStateEnum.adStateOpen Then rstResults.Close()

            rstResults = Nothing
            Exit Function
' Closes and releases any recordset that was opened and exits quietly; the result is whatever was
' assigned before the failure, which is Nothing for every error raised before the assignment
' above.
GetUDFFieldAttributes_Err:
            If Not rstResults Is Nothing Then
                If rstResults.State = ADODB.ObjectStateEnum.adStateOpen Then rstResults.Close()
                rstResults = Nothing
            End If
            Exit Function
        End Function

        ' ---------------------------------------------------------------------------------------------------
        '   Purpose:        Retrieves metadata for an entity as a collection of CPMetaData class objects
        '
        '   Returns:        Metadata collection
        '---------------------------------------------------------------------------------------------------
        Public Function GetMetadataForEntity(ByVal oDBConnection As Object, ByVal Entity As String, Optional ByVal SubSQL As String = "") As Microsoft.VisualBasic.Collection

            ' Runs one parameterised query against CPMetaData for the entity, narrowed by
            ' UserUnitType and an optional caller clause, and turns each row into a rule object
            ' keyed by Field.
            Dim oCPMetadata As CPMetadata
            Dim mColCollection As Collection
            Dim rstResults As Recordset
            Dim sSQL As String = String.Empty
            Dim avParamInfo(0) As Object
            On Error GoTo GetMetadataForEntity_Err

            ' An empty Entity returns Nothing; callers test the result with IsNot Nothing before
            ' they loop over it.
            If Entity = "" Then
                Exit Function
            End If

            ' Created before the query, so an entity with no matching rows returns an empty
            ' collection rather than Nothing.
            mColCollection = New Collection

            ' upper(Entity) is matched against UCase(Entity), so "task" and "Task" select the same
            ' rules; the left join with ISNULL gives UnUsed 0 when no TitleDefinition row matches.
            sSQL = "SELECT cm.Field," & _
                     "cm.SystemMandatory," & _
                     "cm.Mandatory," & _
                     "cm.NotEditable," & _
                     "cm.LockedAfterEntry," & _
                     "cm.Minimum," & _
                     "cm.Maximum," & _
                     "cm.DuplicateCheck," & _
                     "cm.FieldFormat," & _
                     "cm.Hidden," & _
                     "ISNULL(t.UnUsed,0) AS UnUsed " & _
                     "FROM CPMetaData cm  WITH (NOLOCK) " & _
                     "LEFT OUTER JOIN TitleDefinition t  WITH (NOLOCK) ON (t.Item = cm.Entity || cm.Field) " & _
                     "WHERE upper(Entity) = ? "

            'for task assignment remove those fields if unit type is different from level 2
            Select Case Entity.ToUpper
                ' Each entity keeps only the quantity rules that fit UserUnitType: D keeps the
                ' Days field, F keeps FTE, H keeps Hours. An unset or unknown unit type adds no
                ' filter, so all three come back.
                Case "PROJECT"
                    Select Case UserUnitType
                        Case "D"
                            sSQL = sSQL + "and cm.Field<>'PlannedHours' and cm.Field<>'PlannedFTE' "
                        Case "F"
                            sSQL = sSQL + "and cm.Field<>'PlannedHours' and cm.Field<>'PlannedDays' "
                        Case "H"
                            sSQL = sSQL + "and cm.Field<>'PlannedFTE' and cm.Field<>'PlannedDays' "
                    End Select
                ' Task rules name the hours field PlannedHrs, not PlannedHours as for projects;
                ' these names must match the tags GetEntityValueByMetaTag handles for each entity.
                Case "TASK"
                    Select Case UserUnitType
                        Case "D"
                            sSQL = sSQL + "and cm.Field<>'PlannedHrs' and cm.Field<>'PlannedFTE' "
                        Case "F"
                            sSQL = sSQL + "and cm.Field<>'PlannedHrs' and cm.Field<>'PlannedDays' "
                        Case "H"
                            sSQL = sSQL + "and cm.Field<>'PlannedFTE' and cm.Field<>'PlannedDays' "
                    End Select
                ' Assignments filter both Planned and Remain fields; for example unit type H
                ' removes PlannedFTE, PlannedDays, RemainFTE and RemainDays and keeps PlannedHrs
                ' and RemainHrs.
                Case "TASKASSIGNMENT"
                    Select Case UserUnitType
                        Case "D"
                            sSQL = sSQL + "and cm.Field<>'PlannedHrs' and cm.Field<>'PlannedFTE' "
                            sSQL = sSQL + "and cm.Field<>'RemainHrs' and cm.Field<>'RemainFTE' "
                        Case "F"
                            sSQL = sSQL + "and cm.Field<>'PlannedHrs' and cm.Field<>'PlannedDays' "
                            sSQL = sSQL + "and cm.Field<>'RemainHrs' and cm.Field<>'RemainDays' "
                        Case "H"
                            sSQL = sSQL + "and cm.Field<>'PlannedFTE' and cm.Field<>'PlannedDays' "
                            sSQL = sSQL + "and cm.Field<>'RemainFTE' and cm.Field<>'RemainDays' "
                    End Select

            End Select
            ' SubSQL is appended as it stands after the last filter, so it must begin with its own
            ' connective such as "and ...".
            If SubSQL <> "" Then
                sSQL = sSQL + SubSQL
            End If


            ' Parameter layout as passed to MainExecute: name, ADO type, direction, size, value;
            ' the size is Len(Entity) and the value is upper-cased to match upper(Entity).
            avParamInfo(0) = New Object() {"Entity", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len(Entity), UCase(Entity)}

            ' Both the connection object and msConnectionString go to COMUtils.MainExecute, as in
            ' every query of this class.
            rstResults = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, avParamInfo)

            If rstResults IsNot Nothing Then
                If Not rstResults.EOF Then
                    While Not rstResults.EOF


                        ' Each row becomes its own CPMetadata; UserUnitType is copied so the child
                        ' carries the same unit choice as this instance.
                        oCPMetadata = New CPMetadata
                        oCPMetadata.UserUnitType = Me.UserUnitType
                        oCPMetadata.Entity = Entity

                        oCPMetadata.Field = CStr(rstResults.Fields("Field").Value)
                        With oCPMetadata
                            ' Unlike GetUDFFieldAttributes, DuplicateCheck is converted straight
                            ' to Short and Hidden is read.
                            .DuplicateCheck = CType(rstResults.Fields("DuplicateCheck").Value, Short)
                            .FieldFormat = CType(rstResults.Fields("FieldFormat").Value, Short)
                            .Hidden = CType(rstResults.Fields("Hidden").Value, Boolean)
                            .LockedAfterEntry = CType(rstResults.Fields("LockedAfterEntry").Value, Boolean)
                            .Mandatory = CType(rstResults.Fields("Mandatory").Value, Boolean)
                            ' CDec fixes both bounds as Decimal; a NULL Minimum or Maximum column
                            ' fails the conversion, sends control to the handler and the call
                            ' returns Nothing.
                            .Maximum = CDec(rstResults.Fields("Maximum").Value)
                            .Minimum = CDec(rstResults.Fields("Minimum").Value)
                            .NotEditable = CType(rstResults.Fields("NotEditable").Value, Boolean)
                            .SystemMandatory = CType(rstResults.Fields("SystemMandatory").Value, Boolean)
                            .UnUsed = False
                            ' A repeated Field value raises on Add as well, which also ends in the
                            ' handler and a Nothing result.
                            mColCollection.Add(oCPMetadata, oCPMetadata.Field)

                        End With
                        rstResults.MoveNext()
                    End While
                End If
            End If

            ' Closed without a state check; when MainExecute returns Nothing this raises and the
            ' handler makes the call return Nothing instead of the collection.
            rstResults.Close()

            rstResults = Nothing
            Return mColCollection
' Each failure path ends here and returns Nothing, because the function value is set only by the
' Return above.
GetMetadataForEntity_Err:
            If Not rstResults Is Nothing Then
                If rstResults.State = ADODB.ObjectStateEnum.adStateOpen Then rstResults.Close()
                rstResults = Nothing
            End If
            Exit Function
        End Function

        ' ---------------------------------------------------------------------------------------------------
        '   Purpose:        Validate metadata values using entity definition
        '---------------------------------------------------------------------------------------------------
        Public Function ValidateFields(ByVal vValue As Object, Optional ByVal IgnoreSomeCheck As Boolean = False) As Integer

            ' Returns 0 when the value passes, -1 when the rule has no Entity, 100 for a missing
            ' mandatory value, 103 below Minimum and 104 above Maximum; the first failing check
            ' decides.
            On Error GoTo ValidateFields_Err

            ' Both loaders set Entity, so -1 marks a rule object that was not built by them.
            If Len(mvarEntity) = 0 Then
                ValidateFields = -1
                Exit Function
            End If

            Dim iRetValue As Integer

            ' The value is trimmed into a string first, so "  " counts as empty and numbers, dates
            ' and Booleans are checked through their string form; a Boolean True becomes "True".
            vValue = Trim(CStr(vValue))

            iRetValue = 0

            ' Either flag makes an empty value fail with 100 before any format rule is looked at.
            If Mandatory = True Or SystemMandatory = True Then
                If Len(vValue) = 0 Then
                    iRetValue = 100
                    ValidateFields = iRetValue
                    Exit Function
                End If
            End If

            Select Case FieldFormat
                Case 3    'Date
                    ' For format 3 the trimmed value is compared as a Decimal and a bound of 0
                    ' switches that side off. With Minimum 5 and Maximum 10, "3" gives 103 and
                    ' "12" gives 104. A value CDec cannot convert, such as an empty optional
                    ' value, raises and the handler returns 0.
                    If CDec(Minimum) <> 0 Then
                        If CDec(vValue) < CDec(Minimum) Then
                            iRetValue = 103
                            ValidateFields = iRetValue
                            Exit Function
                        End If
                    End If

                    ' The upper bound is checked only after the lower bound passed, so a value can
                    ' report 103 or 104 but never both.
                    If CDec(Maximum) <> 0 Then
                        If CDec(vValue) > CDec(Maximum) Then
                            iRetValue = 104
                            ValidateFields = iRetValue
                            Exit Function
                        End If
                    End If
                Case 5    'Boolean
                    ' For format 5 the text "false" in any case counts as missing on mandatory
                    ' fields, so a mandatory Boolean passes only when True; a Boolean False from
                    ' GetEntityValueByMetaTag becomes "False" here.
                    If vValue.ToLower = "false" Then
                        If Mandatory = True Or SystemMandatory = True Then
                            iRetValue = 100
                            ValidateFields = iRetValue
                            Exit Function
                        End If
                    End If

                ' Formats 1 and 4 get no range check, only the mandatory test above.
                Case 1    'Elapsed time
                Case 4    'Elapsed time

                Case Else
                    'Use string length for string and combo and hyperlink
                    'Check minimum
                    If CDec(Minimum) <> 0 Then
                        ' Other formats bound the string length, and only for a non-empty value:
                        ' with Minimum 3, "ab" gives 103, while "" passes unless the rule is
                        ' mandatory.
                        If CDec(Len(vValue)) < CDec(Minimum) And Len(vValue) > 0 Then
                            iRetValue = 103
                            ValidateFields = iRetValue
                            Exit Function
                        End If
                    End If

                    'check maximum
                    If CDec(Maximum) <> 0 Then
                        ' With Maximum 10, a trimmed value of 12 characters gives 104; a value of
                        ' exactly 10 passes.
                        If CDec(Len(vValue)) > CDec(Maximum) And Len(vValue) > 0 Then
                            iRetValue = 104
                            ValidateFields = iRetValue
                            Exit Function
                        End If
                    End If

            End Select

            ValidateFields = iRetValue
            Exit Function

' Conversion errors land here and return iRetValue, which is still 0 at every point where an error
' can occur, so the call reports a pass.
ValidateFields_Err:
            ValidateFields = iRetValue
            Exit Function
        End Function
        ''' <summary>
        ''' Loads one project through GetProjectinfo and copies it into a new CPMetadata; ErrorValue
        ''' reports 0 on success, -241 for an empty id, -242 when no recordset comes back and -1 on
        ''' any error.
        ''' </summary>
        Public Function GetProject(ByVal oDBConnection As Object, ByVal sProjectId As String, _
                         ByVal sResourceId As String, Optional ByRef ErrorValue As Integer = 0) As CPMetadata
            Dim rst As Recordset
            Dim oProject As CPMetadata = Nothing
            On Error GoTo GetProjectErr
            ' ErrorValue is an Integer, so IsNothing is always False for it and each of these
            ' assignments runs.
            If Not IsNothing(ErrorValue) Then
                ErrorValue = 0
            End If

            If Len(sProjectId) = 0 Then
                If Not IsNothing(ErrorValue) Then
                    ErrorValue = -241
                End If
                Return Nothing
            End If

            ' Passing "" gives a one-element column list whose only text is empty, so
            ' GetProjectinfo builds no column list and falls back to its joined default query,
            ' which supplies aliases read below such as AllExOver and AllNonProjLoc.
            rst = GetProjectinfo(oDBConnection, sProjectId, "")
            If rst Is Nothing Then
                If Not IsNothing(ErrorValue) Then
                    ErrorValue = -242
                End If
                Return Nothing
            End If

            ' An id with no matching row leaves oProject as Nothing, so the call returns Nothing
            ' while ErrorValue stays 0.
            If Not rst.EOF Then
                oProject = New CPMetadata
                ' The copied unit type matches this instance, whose UserUnitType picks the column
                ' that fills PlannedUnit below.
                oProject.UserUnitType = Me.UserUnitType
                With oProject
                    ' Nullable flag columns are read as 0 when NULL and then converted, so NULL
                    ' means False; text columns become an empty string when NULL.
                    .AllowExpenseOveride = CType(If(IsDBNull(rst.Fields("AllowExpenseOveride").Value), 0, rst.Fields("AllowExpenseOveride").Value), Boolean)
                    ' AllowLocOver comes from AllExOver, the alias of pw.AllowExpenseLocOverride
                    ' in the default query, and AllowNonLoc from AllNonProjLoc, so both need that
                    ' query.
                    .AllowLocOver = CType(If(IsDBNull(rst.Fields("AllExOver").Value), 0, rst.Fields("AllExOver").Value), Boolean)
                    .AllowNonLoc = CType(If(IsDBNull(rst.Fields("AllNonProjLoc").Value), 0, rst.Fields("AllNonProjLoc").Value), Boolean)
                    ' AllowProjTimeApp is read from SecondLevelApproval, and ProjTimeApp further
                    ' down from SecondLevelApprovalId.
                    .AllowProjTimeApp = CType(If(IsDBNull(rst.Fields("SecondLevelApproval").Value), 0, rst.Fields("SecondLevelApproval").Value), Boolean)
                    .AllowTaskExpenses = CType(If(IsDBNull(rst.Fields("AllowTaskExpenses").Value), 0, rst.Fields("AllowTaskExpenses").Value), Boolean)
                    .AllowTransfer = CType(If(IsDBNull(rst.Fields("AllowTransfer").Value), 0, rst.Fields("AllowTransfer").Value), Boolean)
                    .AlternateName = If(IsDBNull(rst.Fields("AlternateName").Value), String.Empty, rst.Fields("AlternateName").Value.ToString)
                    .AvailtoGuest = CType(If(IsDBNull(rst.Fields("AvailtoGuest").Value), 0, rst.Fields("AvailtoGuest").Value), Boolean)
                    .Billable = CType(If(IsDBNull(rst.Fields("Billable").Value), 0, rst.Fields("Billable").Value), Boolean)
                    .BillingContact = If(IsDBNull(rst.Fields("BillingContactId").Value), String.Empty, rst.Fields("BillingContactId").Value.ToString)
                    .Description = If(IsDBNull(rst.Fields("Description").Value), String.Empty, rst.Fields("Description").Value.ToString)
                    .CPProjectType = If(IsDBNull(rst.Fields("CPProjectType").Value), String.Empty, rst.Fields("CPProjectType").Value.ToString)
                    .curCurrency = If(IsDBNull(rst.Fields("Currency").Value), String.Empty, rst.Fields("Currency").Value.ToString)
                    .CustomerId = If(IsDBNull(rst.Fields("CustomerId").Value), String.Empty, rst.Fields("CustomerId").Value.ToString)
                    .DefWorkCat = If(IsDBNull(rst.Fields("WorkCodeCategoryID").Value), String.Empty, rst.Fields("WorkCodeCategoryID").Value.ToString)
                    .DefWorkCode = If(IsDBNull(rst.Fields("WorkCodeID").Value), String.Empty, rst.Fields("WorkCodeID").Value.ToString)
                    .DefWorkGrp = If(IsDBNull(rst.Fields("WorkLocationGroupID").Value), String.Empty, rst.Fields("WorkLocationGroupID").Value.ToString)
                    .DefWorkLoc = If(IsDBNull(rst.Fields("WorkLocationID").Value), String.Empty, rst.Fields("WorkLocationID").Value.ToString)
                    .EngagementId = If(IsDBNull(rst.Fields("EngagementId").Value), String.Empty, rst.Fields("EngagementId").Value.ToString)
                    ' ExpenseBudget, LabourBudget, OtherExpenseBudget and StatusFrequency are
                    ' stored as text through CStr, "0" when the column is NULL.
                    .ExpenseBudget = CStr(If(IsDBNull(rst.Fields("ExpenseBudget").Value), 0, rst.Fields("ExpenseBudget").Value))
                    .FirstStatus = If(IsDBNull(rst.Fields("FirstStatus").Value), 0, rst.Fields("FirstStatus").Value)
                    .LabourBudget = CStr(If(IsDBNull(rst.Fields("LabourBudget").Value), 0, rst.Fields("LabourBudget").Value))
                    .MSPWBS = CType(If(IsDBNull(rst.Fields("DisplayMSP_WBS").Value), 0, rst.Fields("DisplayMSP_WBS").Value), Boolean)
                    .Name = If(IsDBNull(rst.Fields("Name").Value), String.Empty, rst.Fields("Name").Value.ToString)
                    .Opportunity = If(IsDBNull(rst.Fields("OpportunityId").Value), String.Empty, rst.Fields("OpportunityId").Value.ToString)
                    .OtherExpenseBudget = CStr(If(IsDBNull(rst.Fields("OtherExpenseBudget").Value), 0, rst.Fields("OtherExpenseBudget").Value))
                    ' PlannedFinish, the chosen unit column and PlannedStart are copied without a
                    ' NULL check, so they may hold DBNull.
                    .PlannedFinish = rst.Fields("PlannedFinish").Value
                    Select Case UserUnitType
                        Case "D"
                            .PlannedUnit = rst.Fields("PlannedDays").Value
                        Case "F"
                            .PlannedUnit = rst.Fields("PlannedFTE").Value
                        Case "H"
                            .PlannedUnit = rst.Fields("PlannedHours").Value
                    End Select
                    .PlannedStart = rst.Fields("PlannedStart").Value
                    .ProjectContact = If(IsDBNull(rst.Fields("ProjectContactId").Value), String.Empty, rst.Fields("ProjectContactId").Value.ToString)
                    ' ProjectId is filled from UserDefinedProjectId, not from the ProjectId key
                    ' used in the query.
                    .ProjectId = If(IsDBNull(rst.Fields("UserDefinedProjectId").Value), String.Empty, rst.Fields("UserDefinedProjectId").Value.ToString)
                    .ProjTimeApp = If(IsDBNull(rst.Fields("SecondLevelApprovalId").Value), String.Empty, rst.Fields("SecondLevelApprovalId").Value.ToString)
                    .SecondProjTimeApp = If(IsDBNull(rst.Fields("AltSecondLevelApprovalId").Value), String.Empty, rst.Fields("AltSecondLevelApprovalId").Value.ToString)
                    .ProjectStatus = If(IsDBNull(rst.Fields("ProjectStatus").Value), String.Empty, rst.Fields("ProjectStatus").Value.ToString)
                    .StatusFrequency = CStr(If(IsDBNull(rst.Fields("StatusFrequency").Value), 0, rst.Fields("StatusFrequency").Value))
                    .ProjectType = If(IsDBNull(rst.Fields("ProjectType").Value), String.Empty, rst.Fields("ProjectType").Value.ToString)
                    ' The project value is stored as text, empty when NULL.
                    .ProjectValue = If(IsDBNull(rst.Fields("ProjectValue").Value), String.Empty, rst.Fields("ProjectValue").Value.ToString)
                    .WorkPerffor = If(IsDBNull(rst.Fields("WorkPerformedFor").Value), String.Empty, rst.Fields("WorkPerformedFor").Value.ToString)
                End With
            End If
            ' The result is assigned before the local is cleared; clearing oProject drops only the
            ' local reference.
            GetProject = oProject
            rst.Close()
            oProject = Nothing
            rst = Nothing
            Exit Function
' Sets ErrorValue to -1, closes an open recordset and returns Nothing.
GetProjectErr:
            If Not IsNothing(ErrorValue) Then
                ErrorValue = -1
            End If

            If Not rst Is Nothing Then
                If rst.State = ADODB.ObjectStateEnum.adStateOpen Then rst.Close()
                rst = Nothing
            End If
            oProject = Nothing
            Return Nothing
        End Function
        ''' <summary>
        ''' Copies the current row of a task recordset that the caller owns and positions; the row
        ''' is not moved or closed here. Nothing gives -242, an EOF recordset gives Nothing with
        ''' ErrorValue 0, and any error gives -1.
        ''' </summary>
        Public Function GetTask(ByVal rst As ADODB.Recordset, Optional ByRef ErrorValue As Integer = 0) As CPMetadata
            Dim oTask As CPMetadata = Nothing
            On Error GoTo GetTaskErr

            If Not IsNothing(ErrorValue) Then
                ErrorValue = 0
            End If

            If rst Is Nothing Then
                If Not IsNothing(ErrorValue) Then
                    ErrorValue = -242
                End If
                Return Nothing
            End If

            If Not rst.EOF Then
                oTask = New CPMetadata
                oTask.UserUnitType = Me.UserUnitType
                With oTask
                    ' Each flag reads 0 when NULL and converts to Boolean, so a NULL column means
                    ' False.
                    .AffectUtil = CType(If(IsDBNull(rst.Fields("AffectUtilization").Value), 0, rst.Fields("AffectUtilization").Value), Boolean)
                    .Billable = CType(If(IsDBNull(rst.Fields("Billable").Value), 0, rst.Fields("Billable").Value), Boolean)
                    ' BillFixedFee comes from the FixedFee bit column, while FixedFee below holds
                    ' the FixedFeeId text.
                    .BillFixedFee = CType(If(IsDBNull(rst.Fields("FixedFee").Value), 0, rst.Fields("FixedFee").Value), Boolean)
                    .Capital = CType(If(IsDBNull(rst.Fields("Capital").Value), 0, rst.Fields("Capital").Value), Boolean)
                    .Description = If(IsDBNull(rst.Fields("Description").Value), String.Empty, rst.Fields("Description").Value.ToString)
                    .DefWorkCat = If(IsDBNull(rst.Fields("WorkCodeCategoryID").Value), String.Empty, rst.Fields("WorkCodeCategoryID").Value.ToString)
                    .DefWorkCode = If(IsDBNull(rst.Fields("WorkCodeID").Value), String.Empty, rst.Fields("WorkCodeID").Value.ToString)
                    .DefWorkGrp = If(IsDBNull(rst.Fields("WorkLocationGroupID").Value), String.Empty, rst.Fields("WorkLocationGroupID").Value.ToString)
                    .DefWorkLoc = If(IsDBNull(rst.Fields("WorkLocationID").Value), String.Empty, rst.Fields("WorkLocationID").Value.ToString)
                    .FixedFee = If(IsDBNull(rst.Fields("FixedFeeId").Value), String.Empty, rst.Fields("FixedFeeId").Value.ToString)
                    .Locked = CType(If(IsDBNull(rst.Fields("Locked").Value), 0, rst.Fields("Locked").Value), Boolean)
                    .Name = If(IsDBNull(rst.Fields("Name").Value), String.Empty, rst.Fields("Name").Value.ToString)
                    .OpenTask = CType(If(IsDBNull(rst.Fields("OpenTask").Value), 0, rst.Fields("OpenTask").Value), Boolean)
                    .Phase = If(IsDBNull(rst.Fields("Phase").Value), String.Empty, rst.Fields("Phase").Value.ToString)
                    .PlannedFinish = rst.Fields("PlannedFinish").Value
                    Select Case UserUnitType
                        Case "D"
                            .PlannedUnit = rst.Fields("PlannedDays").Value
                        Case "F"
                            .PlannedUnit = rst.Fields("PlannedFTE").Value
                        Case "H"
                            .PlannedUnit = rst.Fields("PlannedHours").Value
                    End Select
                    .PlannedStart = rst.Fields("PlannedStart").Value
                    ' ProjectId is converted with CStr and no NULL check; a NULL here raises, and
                    ' the call then returns Nothing with ErrorValue -1.
                    .ProjectId = CStr(rst.Fields("ProjectId").Value)
                    .UpdateCal = CType(If(IsDBNull(rst.Fields("UpdateAvailability").Value), 0, rst.Fields("UpdateAvailability").Value), Boolean)
                End With
            End If
            GetTask = oTask
            ' Clearing the ByVal parameter releases only this method's reference; the caller's
            ' recordset stays open on the same row.
            rst = Nothing
            oTask = Nothing
            Exit Function
GetTaskErr:
            If Not IsNothing(ErrorValue) Then
                ErrorValue = -1
            End If
            rst = Nothing
            oTask = Nothing
            Return Nothing
        End Function
        ''' <summary>
        ''' Copies the current row of a task-assignment recordset into a new CPMetadata without
        ''' moving it, using the same ErrorValue codes as GetTask: -242 for Nothing and -1 on error.
        ''' </summary>
        Public Function GetTaskAssignment(ByVal rst As ADODB.Recordset, Optional ByRef ErrorValue As Integer = 0) As CPMetadata
            Dim oTaskAssignment As CPMetadata = Nothing
            On Error GoTo GetTaskAssignmentErr
            If Not IsNothing(ErrorValue) Then
                ErrorValue = 0
            End If

            If rst Is Nothing Then
                If Not IsNothing(ErrorValue) Then
                    ErrorValue = -242
                End If
                Return Nothing
            End If

            If Not rst.EOF Then
                oTaskAssignment = New CPMetadata
                oTaskAssignment.UserUnitType = Me.UserUnitType
                With oTaskAssignment
                    ' AllowCodeOver is read from AllowTALocOverride and AllowLocOver from
                    ' AllowTAWorkCodeOverride; GetEntityValueByMetaTag maps the tags back the same
                    ' way, so each tag returns its own column.
                    .AllowCodeOver = CType(If(IsDBNull(rst.Fields("AllowTALocOverride").Value), 0, rst.Fields("AllowTALocOverride").Value), Boolean)
                    .AllowLocOver = CType(If(IsDBNull(rst.Fields("AllowTAWorkCodeOverride").Value), 0, rst.Fields("AllowTAWorkCodeOverride").Value), Boolean)
                    ' CStr turns a NULL billing role into "0" rather than an empty string.
                    .BillingRole = CStr(If(IsDBNull(rst.Fields("BillingRole").Value), 0, rst.Fields("BillingRole").Value))
                    ' The manager comment fills Description, which the Comments tag reads.
                    .Description = If(IsDBNull(rst.Fields("ManagerComment").Value), String.Empty, rst.Fields("ManagerComment").Value.ToString)
                    .DefWorkCat = If(IsDBNull(rst.Fields("WorkCodeCategoryID").Value), String.Empty, rst.Fields("WorkCodeCategoryID").Value.ToString)
                    .DefWorkCode = If(IsDBNull(rst.Fields("WorkCodeID").Value), String.Empty, rst.Fields("WorkCodeID").Value.ToString)
                    .DefWorkGrp = If(IsDBNull(rst.Fields("WorkLocationGroupID").Value), String.Empty, rst.Fields("WorkLocationGroupID").Value.ToString)
                    .DefWorkLoc = If(IsDBNull(rst.Fields("WorkLocationID").Value), String.Empty, rst.Fields("WorkLocationID").Value.ToString)
                    ' Forecast dates become 0 when NULL, otherwise the raw column value.
                    .ForecastFinish = If(IsDBNull(rst.Fields("ForecastFinish").Value), 0, rst.Fields("ForecastFinish").Value)
                    .ForecastStart = If(IsDBNull(rst.Fields("ForecastStart").Value), 0, rst.Fields("ForecastStart").Value)
                    .FunctionId = If(IsDBNull(rst.Fields("FunctionId").Value), String.Empty, rst.Fields("FunctionId").Value.ToString)
                    .IncludeInRD = CType(If(IsDBNull(rst.Fields("IncludeInRD").Value), 0, rst.Fields("IncludeInRD").Value), Boolean)
                    .Locked = CType(If(IsDBNull(rst.Fields("Locked").Value), 0, rst.Fields("Locked").Value), Boolean)
                    .PerComp = If(IsDBNull(rst.Fields("PercentComplete").Value), 0, rst.Fields("PercentComplete").Value)
                    'For PlannedUnit, Workload Integration unitstype = MetadataObject Unitstype
                    Select Case UserUnitType
                        ' Unlike GetTask, a NULL planned quantity becomes 0 here.
                        Case "D"
                            .PlannedUnit = If(IsDBNull(rst.Fields("PlannedDays").Value), 0, rst.Fields("PlannedDays").Value)
                        Case "F"
                            .PlannedUnit = If(IsDBNull(rst.Fields("PlannedFTE").Value), 0, rst.Fields("PlannedFTE").Value)
                        Case "H"
                            .PlannedUnit = If(IsDBNull(rst.Fields("PlannedHours").Value), 0, rst.Fields("PlannedHours").Value)
                    End Select
                    ' RemainUnit always reads RemainingHours, whatever UserUnitType is.
                    .RemainUnit = If(IsDBNull(rst.Fields("RemainingHours").Value), 0, rst.Fields("RemainingHours").Value)
                    Select Case UserUnitType
                        Case "D"
                            .PlannedUnit = If(IsDBNull(rst.Fields("PlannedDays").Value), 0, rst.Fields("PlannedDays").Value)
                        Case "F"
                            .PlannedUnit = If(IsDBNull(rst.Fields("PlannedFTE").Value), 0, rst.Fields("PlannedFTE").Value)
                        Case "H"
                            .PlannedUnit = If(IsDBNull(rst.Fields("PlannedHours").Value), 0, rst.Fields("PlannedHours").Value)
                    End Select
                    .ResourceId = If(IsDBNull(rst.Fields("ResourceId").Value), String.Empty, rst.Fields("ResourceId").Value.ToString)
                    .UserComment = If(IsDBNull(rst.Fields("ResourceComment").Value), String.Empty, rst.Fields("ResourceComment").Value.ToString)
                    ' LoadingMethod is copied without a NULL check, so it may hold DBNull.
                    .LoadingMethod = rst.Fields("LoadingMethod").Value
                End With
            End If
            ' Assigned before the local reference is dropped; an EOF recordset returns Nothing.
            GetTaskAssignment = oTaskAssignment
            rst = Nothing
            oTaskAssignment = Nothing
            Exit Function
GetTaskAssignmentErr:
            If Not IsNothing(ErrorValue) Then
                ErrorValue = -1
            End If
            rst = Nothing
            oTaskAssignment = Nothing
            Return Nothing
        End Function
        ''' <summary>
        ''' Entry point for validation; returns "0", the failing numeric code as text, or a
        ''' formatted message. Candidate projects and bUpdateProject run task checks only; otherwise
        ''' the project is checked first and its tasks only if it passes and bCopyTask is True.
        ''' </summary>
        Public Function ValidateMetaData(ByVal oDBConnection As Object, ByVal sProjectId As String, _
                        ByVal sResourceId As String, ByVal LanguageId As Object, ByVal LanguageCode As Object, Optional ByVal sProjectType As String = "", Optional ByRef sErrMsg As String = "", _
                        Optional ByVal bCopyResources As Boolean = True, Optional ByVal sDefaultResourceId As String = "", Optional ByVal bUpdateProject As Boolean = False, _
                        Optional ByVal bRestrictTaskAssFeature As Boolean = False, _
                        Optional ByVal sEngagementId As String = "", _
                        Optional ByVal bCopyTask As Boolean = True) As String
            Dim ErrorMsg As String = String.Empty
            On Error GoTo ValidateMetaDataErr

            Dim vRetVal As String
            Dim oGetString As GetString
            oGetString = New GetString
            ' mdicStrings must be filled before ProValidateMetaData or TaskValidateMetaData run,
            ' since both build messages from it and through GlobDString.
            mdicStrings = oGetString.GetStrings(LanguageId, LanguageCode, "99148", "99149", "98987")

            ' The comparison ignores case through LCase, so "CandidateProject" takes this path as
            ' well.
            If LCase(sProjectType) = "candidateproject" Then
                vRetVal = CStr(TaskValidateMetaData(oDBConnection, sProjectId, sResourceId, sErrMsg, bCopyResources, sDefaultResourceId, bRestrictTaskAssFeature, sEngagementId))
                ' A zero code, or a failure that produced no message, returns the code as text;
                ' otherwise the message. Code 0 gives "0", code 100 with a message set gives the
                ' message.
                If CDbl(vRetVal) = 0 OrElse sErrMsg = "" Then
                    ValidateMetaData = vRetVal
                    Exit Function
                Else
                    ValidateMetaData = sErrMsg
                    Exit Function
                End If
            ElseIf bUpdateProject Then
                ' bUpdateProject takes the same task-only route as candidate projects.
                vRetVal = CStr(TaskValidateMetaData(oDBConnection, sProjectId, sResourceId, sErrMsg, bCopyResources, sDefaultResourceId, bRestrictTaskAssFeature, sEngagementId))
                If CDbl(vRetVal) = 0 OrElse sErrMsg = "" Then
                    ValidateMetaData = vRetVal
                    Exit Function
                Else
                    ValidateMetaData = sErrMsg
                    Exit Function
                End If
            Else
                ' Project rules and project UDFs run first, and nothing at task level happens
                ' unless they return 0.
                vRetVal = CStr(ProValidateMetaData(oDBConnection, sProjectId, sResourceId, sErrMsg))
                ' A project failure ends the call here; the message is preferred when one was
                ' built.
                If CDbl(vRetVal) <> 0 Then
                    If sErrMsg = "" Then
                        ValidateMetaData = vRetVal
                        Exit Function
                    Else
                        ValidateMetaData = sErrMsg
                        Exit Function
                    End If
                Else
                    ' With bCopyTask False a passing project returns "0" without looking at its
                    ' tasks.
                    If bCopyTask Then
                        vRetVal = CStr(TaskValidateMetaData(oDBConnection, sProjectId, sResourceId, sErrMsg, bCopyResources, sDefaultResourceId, bRestrictTaskAssFeature, sEngagementId))
                        If CDbl(vRetVal) = 0 OrElse sErrMsg = "" Then
                            ValidateMetaData = vRetVal
                            Exit Function
                        Else
                            ValidateMetaData = sErrMsg
                            Exit Function
                        End If
                    Else
                        ValidateMetaData = vRetVal
                        Exit Function
                    End If
                End If

            End If

            Exit Function
' Errors are logged through COMUtils.RaiseErrorToEventLog and the function returns without a
' value.
ValidateMetaDataErr:
            COMUtils.RaiseErrorToEventLog(True)

            Exit Function
        End Function
        ''' <summary>
        ''' Checks each opportunityServices row of an opportunity against Task and TaskAssignment
        ''' rules; returns "0", the failing code as text, or a message built from the row's
        ''' Description.
        ''' </summary>
        Public Function ValidateMetaDataFromOpp(ByVal oDBConnection As Object, ByVal sEngagementId As String, ByVal sOpportunityId As String, ByVal sResourceId As String, ByVal sBillrole As String, _
                                                ByVal sLocked As Boolean, ByVal sOppBillingType As String, ByVal LanguageId As Object, ByVal LanguageCode As Object, _
                                                ByVal sResId As String, Optional ByRef sErrMsg As String = "") As String

            Dim rst As Recordset
            Dim sSQL As String = String.Empty
            Dim avParamInfo(0) As Object
            Dim oGetString As GetString, oCPTaskMetadata As CPMetadata, colTaskMetadata As Collection
            Dim oCPTaskAssignMetadata As CPMetadata, colTaskAssignMetadata As Collection
            Dim ErrorRet As Integer
            Dim vRetVal As String, sTaskResourceId As String = String.Empty, sBillroleId As String = String.Empty
            Dim vSet As Double, sFunctionId As String = String.Empty
            ' sResId and sBillrole are defaults. A row with its own ResourceId replaces the
            ' resource and function, and a billing role available on the engagement replaces the
            ' role; the replacements carry over to the rows that follow.
            sTaskResourceId = sResId
            sBillroleId = sBillrole

            On Error GoTo ValidateMetaDataFromOppErr

            oGetString = New GetString
            ' Loads the strings GlobDString needs for the two message ids used below.
            mdicStrings = oGetString.GetStrings(LanguageId, LanguageCode, "99148", "99149", "99326", "99327")

            sSQL = "Select opp.*, br.Description as description " & _
                   "from opportunityServices opp WITH (NOLOCK)  Left Join BillingRole br WITH (NOLOCK)  " & _
                   "on br.Billingroleid = opp.billingroleid and br.deleted = 0x0 where opp.Opportunityid=? "
            ' The opportunity id is bound as a GUID through COMUtils.VB2SQLString.
            avParamInfo(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sOpportunityId)}

            rst = New Recordset
            rst = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, avParamInfo)

            ' With no service rows ErrorRet stays 0 and the call returns "0".
            If Not rst.EOF Then
                'Task
                oCPTaskMetadata = New CPMetadata
                oCPTaskMetadata.Entity = "Task"
                oCPTaskMetadata.UserUnitType = Me.UserUnitType
                ' Both rule collections are loaded once, before the row loop, through this
                ' instance's GetMetadataForEntity, so this instance's UserUnitType decides which
                ' Planned and Remain rules are present.
                colTaskMetadata = GetMetadataForEntity(oDBConnection, "Task", "")
                oCPTaskMetadata = Nothing

                'TaskAssignment
                oCPTaskAssignMetadata = New CPMetadata
                oCPTaskAssignMetadata.Entity = "TaskAssignment"
                colTaskAssignMetadata = GetMetadataForEntity(oDBConnection, "TaskAssignment", "")
                oCPTaskAssignMetadata = Nothing

                ' Without Task rules no row is checked at all and the result is "0".
                If colTaskMetadata IsNot Nothing Then
                    'for each task
                    While Not rst.EOF

                        'Task
                        For Each oCPTaskMetadata In colTaskMetadata
                            ' Only the Name rule is checked, against the row's Description; other
                            ' rules leave ErrorRet unchanged, and it is 0 then because any
                            ' non-zero value has already ended the loop.
                            Select Case oCPTaskMetadata.Field
                                Case "Name"
                                    ErrorRet = oCPTaskMetadata.ValidateFields(If(IsDBNull(rst.Fields("Description").Value), String.Empty, rst.Fields("Description").Value.ToString))
                            End Select
                            If ErrorRet <> 0 Then
                                ' The row's Description fills the first placeholder of string
                                ' 99326.
                                sErrMsg = GlobDString("99326", If(IsDBNull(rst.Fields("Description").Value), String.Empty, rst.Fields("Description").Value.ToString), "")
                                GoTo ReturnErr
                            End If
                        Next
                        'TaskAssignment
                        If Len(rst.Fields("ResourceId").Value) > 0 And Not rst.Fields("ResourceId").Value = "{00000000-0000-0000-0000-000000000000}" Then
                            sTaskResourceId = CStr(rst.Fields("ResourceId").Value)
                            sFunctionId = CStr(rst.Fields("FunctionId").Value)
                        End If
                        ' Assignment rules run only when some resource is known; otherwise the row
                        ' gets the Task check only.
                        If Len(sTaskResourceId) > 0 And Not sTaskResourceId = "{00000000-0000-0000-0000-000000000000}" Then
                            ' The row's billing role replaces sBillroleId only when
                            ' IsAvailInEngagementBillingRate returns 1 for that role, the resource
                            ' and sEngagementId.
                            If Me.IsAvailInEngagementBillingRate(oDBConnection, CStr(rst.Fields("BillingRoleId").Value), sTaskResourceId, sEngagementId) = 1 Then
                                sBillroleId = CStr(rst.Fields("BillingRoleId").Value)
                            End If

                            ' The estimate column that matches UserUnitType becomes the value for
                            ' both Planned and Remain rules; any unit type other than D or F reads
                            ' EstimatedHour. With unit F and EstimatedFTE 0.5, vSet is 0.5.
                            If UserUnitType = "D" Then
                                vSet = CDbl(rst.Fields("EstimatedDay").Value)
                            ElseIf UserUnitType = "F" Then
                                vSet = CDbl(rst.Fields("EstimatedFTE").Value)
                            Else
                                vSet = CDbl(rst.Fields("EstimatedHour").Value)
                            End If
                            ' Without TaskAssignment rules the row is checked at Task level only.
                            If colTaskAssignMetadata IsNot Nothing Then
                                For Each oCPTaskAssignMetadata In colTaskAssignMetadata
                                    ' Only these tags are checked; any other TaskAssignment rule
                                    ' is left out for opportunity rows.
                                    Select Case oCPTaskAssignMetadata.Field
                                        Case "BillingRole"
                                            ErrorRet = oCPTaskAssignMetadata.ValidateFields(sBillroleId)
                                        Case "PlannedFinish"
                                            ' EndDate and StartDate are passed as raw values;
                                            ' ValidateFields trims them into strings before
                                            ' applying the format rule.
                                            ErrorRet = oCPTaskAssignMetadata.ValidateFields(rst.Fields("EndDate").Value)
                                        Case "PlannedStart"
                                            ErrorRet = oCPTaskAssignMetadata.ValidateFields(rst.Fields("StartDate").Value)
                                        Case "FunctionId"
                                            ErrorRet = oCPTaskAssignMetadata.ValidateFields(sFunctionId)
                                        Case "Locked"
                                            ' sLocked is a Boolean, so a mandatory Locked rule
                                            ' with format 5 fails when it is False.
                                            ErrorRet = oCPTaskAssignMetadata.ValidateFields(sLocked)
                                        Case "PlannedHrs", "PlannedDays", "PlannedFTE"
                                            ErrorRet = oCPTaskAssignMetadata.ValidateFields(vSet)
                                        Case "RemainHrs", "RemainDays", "RemainFTE"
                                            ErrorRet = oCPTaskAssignMetadata.ValidateFields(vSet)

                                    End Select
                                    If ErrorRet <> 0 Then
                                        ' The row's Description fills the first placeholder of
                                        ' string 99327.
                                        sErrMsg = GlobDString("99327", If(IsDBNull(rst.Fields("Description").Value), String.Empty, rst.Fields("Description").Value.ToString), "")
                                        GoTo ReturnErr
                                    End If
                                Next
                            End If
                        End If

                        rst.MoveNext()
                    End While
                End If
            End If

' Normal completion and rule failures both arrive here, and the recordset is closed in both cases.
ReturnErr:
            rst.Close()
            rst = Nothing
            ' ErrorRet is 0 unless a rule failed; 104 becomes "104", but when a message was built
            ' the message is returned instead.
            vRetVal = CStr(ErrorRet)
            If vRetVal = "0" OrElse sErrMsg = "" Then
                ValidateMetaDataFromOpp = vRetVal
                Exit Function
            Else
                ValidateMetaDataFromOpp = sErrMsg
                Exit Function
            End If

' Closes any open recordset, logs the error and returns without a value.
ValidateMetaDataFromOppErr:
            If Not rst Is Nothing Then
                If rst.State = ADODB.ObjectStateEnum.adStateOpen Then rst.Close()
                rst = Nothing
            End If
            COMUtils.RaiseErrorToEventLog(True)
            Exit Function
        End Function
        ''' <summary>
        ''' Maps a rule's Field name to the matching property of a loaded record. "project" and
        ''' "task" pick those tables and any other sType uses the task-assignment table. Unknown
        ''' tags return msIgnore, while a Nothing record returns an empty string, so each rule then
        ''' checks an empty value.
        ''' </summary>
        Private Function GetEntityValueByMetaTag(ByVal MetadataTag As String, ByRef mObject As CPMetadata, ByVal sType As String) As Object
            GetEntityValueByMetaTag = String.Empty
            If Not mObject Is Nothing Then
                With mObject
                    ' sType is compared with case; the callers in this class pass lowercase text.
                    If sType = "project" Then
                        Select Case MetadataTag
                            ' Several tags differ from the property names, such as AllowExpOver,
                            ' ExpBudget, OtherBudget, Status, Type and Value; a new rule field
                            ' must be added here, or it comes back as msIgnore.
                            Case "AllowExpOver"
                                GetEntityValueByMetaTag = .AllowExpenseOveride
                            Case "AllowLocOver"
                                GetEntityValueByMetaTag = .AllowLocOver
                            Case "AllowNonLoc"
                                GetEntityValueByMetaTag = .AllowNonLoc
                            Case "AllowProjTimeApp"
                                GetEntityValueByMetaTag = .AllowProjTimeApp
                            Case "AllowTaskExpenses"
                                GetEntityValueByMetaTag = .AllowTaskExpenses
                            Case "AllowTransfer"
                                GetEntityValueByMetaTag = .AllowTransfer
                            Case "AvailtoGuest"
                                GetEntityValueByMetaTag = .AvailtoGuest
                            Case "Billable"
                                GetEntityValueByMetaTag = .Billable
                            Case "BillingContact"
                                GetEntityValueByMetaTag = .BillingContact
                            Case "Comments"
                                GetEntityValueByMetaTag = .Description
                            Case "CPProjectType"
                                GetEntityValueByMetaTag = .CPProjectType
                            Case "Currency"
                                GetEntityValueByMetaTag = .curCurrency
                            Case "DefWorkCat"
                                GetEntityValueByMetaTag = .DefWorkCat
                            Case "DefWorkCode"
                                GetEntityValueByMetaTag = .DefWorkCode
                            Case "DefWorkGrp"
                                GetEntityValueByMetaTag = .DefWorkGrp
                            Case "DefWorkLoc"
                                GetEntityValueByMetaTag = .DefWorkLoc
                            Case "ExpBudget"
                                GetEntityValueByMetaTag = .ExpenseBudget
                            Case "FirstStatus"
                                GetEntityValueByMetaTag = .FirstStatus
                            Case "LabourBudget"
                                GetEntityValueByMetaTag = .LabourBudget
                            Case "MSPWBS"
                                GetEntityValueByMetaTag = .MSPWBS
                            Case "Opportunity"
                                GetEntityValueByMetaTag = .Opportunity
                            Case "OtherBudget"
                                GetEntityValueByMetaTag = .OtherExpenseBudget
                            Case "PlannedFinish"
                                GetEntityValueByMetaTag = .PlannedFinish
                            ' All three unit tags return PlannedUnit; GetMetadataForEntity has
                            ' already removed the two that do not match UserUnitType.
                            Case "PlannedHours", "PlannedDays", "PlannedFTE"
                                GetEntityValueByMetaTag = .PlannedUnit
                            Case "PlannedStart"
                                GetEntityValueByMetaTag = .PlannedStart
                            Case "ProjectContact"
                                GetEntityValueByMetaTag = .ProjectContact
                            Case "Status"
                                GetEntityValueByMetaTag = .ProjectStatus
                            Case "StatusFreq"
                                GetEntityValueByMetaTag = .StatusFrequency
                            Case "Type"
                                GetEntityValueByMetaTag = .ProjectType
                            Case "Value"
                                GetEntityValueByMetaTag = .ProjectValue
                            Case "WorkPerffor"
                                GetEntityValueByMetaTag = .WorkPerffor
                            Case Else
                                ' Unmapped project tags give the marker string, which
                                ' ProValidateMetaData skips.
                                GetEntityValueByMetaTag = msIgnore
                        End Select
                    ElseIf sType = "task" Then
                        Select Case MetadataTag
                            Case "AffectUtil"
                                GetEntityValueByMetaTag = .AffectUtil
                            Case "Billable"
                                GetEntityValueByMetaTag = .Billable
                            Case "BillFixedFee"
                                GetEntityValueByMetaTag = .BillFixedFee
                            Case "Capital"
                                GetEntityValueByMetaTag = .Capital
                            Case "Comments"
                                GetEntityValueByMetaTag = .Description
                            Case "DefWorkCat"
                                GetEntityValueByMetaTag = .DefWorkCat
                            Case "DefWorkCode"
                                GetEntityValueByMetaTag = .DefWorkCode
                            Case "DefWorkGrp"
                                GetEntityValueByMetaTag = .DefWorkGrp
                            Case "DefWorkLoc"
                                GetEntityValueByMetaTag = .DefWorkLoc
                            Case "FixedFee"
                                GetEntityValueByMetaTag = .FixedFee
                            Case "Locked"
                                GetEntityValueByMetaTag = .Locked
                            Case "Name"
                                GetEntityValueByMetaTag = .Name
                            Case "Open"
                                GetEntityValueByMetaTag = .OpenTask
                            Case "Phase"
                                GetEntityValueByMetaTag = .Phase
                            Case "PlannedFinish"
                                GetEntityValueByMetaTag = .PlannedFinish
                            ' Task rules use PlannedHrs rather than PlannedHours, matching the
                            ' filter in GetMetadataForEntity.
                            Case "PlannedHrs", "PlannedDays", "PlannedFTE"
                                GetEntityValueByMetaTag = .PlannedUnit
                            Case "PlannedStart"
                                GetEntityValueByMetaTag = .PlannedStart
                            ' The Project tag returns ProjectId, which GetTask fills from the task
                            ' row's ProjectId column.
                            Case "Project"
                                GetEntityValueByMetaTag = .ProjectId
                            Case "UpdateCal"
                                GetEntityValueByMetaTag = .UpdateCal
                            Case Else
                                GetEntityValueByMetaTag = msIgnore
                        End Select
                    Else
                        ' Reached for any sType other than "project" or "task";
                        ' TaskAssValidateMetaData passes "taskassignment".
                        Select Case MetadataTag
                            Case "AllowTALocOverride"
                                GetEntityValueByMetaTag = .AllowCodeOver
                            Case "AllowTAWorkCodeOverride"
                                GetEntityValueByMetaTag = .AllowLocOver
                            Case "BillingRole"
                                GetEntityValueByMetaTag = .BillingRole
                            Case "Comments"
                                GetEntityValueByMetaTag = .Description
                            Case "DefWorkCat"
                                GetEntityValueByMetaTag = .DefWorkCat
                            Case "DefWorkCode"
                                GetEntityValueByMetaTag = .DefWorkCode
                            Case "DefWorkGrp"
                                GetEntityValueByMetaTag = .DefWorkGrp
                            Case "DefWorkLoc"
                                GetEntityValueByMetaTag = .DefWorkLoc
                            Case "ForecastFinish"
                                GetEntityValueByMetaTag = .ForecastFinish
                            Case "ForecastStart"
                                GetEntityValueByMetaTag = .ForecastStart
                            Case "FunctionId"
                                GetEntityValueByMetaTag = .FunctionId
                            Case "IncludeInRD"
                                GetEntityValueByMetaTag = .IncludeInRD
                            Case "Locked"
                                GetEntityValueByMetaTag = .Locked
                            Case "PlannedHrs", "PlannedFTE", "PlannedDays"
                                GetEntityValueByMetaTag = .PlannedUnit
                            Case "PerComp"
                                GetEntityValueByMetaTag = .PerComp
                            ' All three Remain tags return RemainUnit, which GetTaskAssignment
                            ' always fills from RemainingHours.
                            Case "RemainHrs", "RemainFTE", "RemainDays"
                                GetEntityValueByMetaTag = .RemainUnit
                            Case "Resource"
                                GetEntityValueByMetaTag = .ResourceId
                            Case "UserComment"
                                GetEntityValueByMetaTag = .UserComment
                            Case "LoadingMethod"
                                GetEntityValueByMetaTag = .LoadingMethod
                            Case Else
                                GetEntityValueByMetaTag = msIgnore
                        End Select
                    End If
                End With
            End If
        End Function
        'Get Projectinfo record for passed projectId
        'default to selecting all columns if none are supplied

        ' ---------------------------------------------------------------------------------------------------
        '   Purpose:        Opens recordset
        '---------------------------------------------------------------------------------------------------
        Public Function GetProjectinfo(ByVal oDBConnection As Object, ByVal sProjectId As String, _
                        ByVal ParamArray avColumnNames() As Object) As Recordset
            ' Returns the recordset from MainExecute for one project id, or Nothing for a blank id
            ' or on error; the caller must close it.
            Dim avParamInfo(0) As Object
            Dim sSQL As String = String.Empty
            Dim iLBound As Short

            On Error GoTo GetProjectinfo_Err

            ' Blank or whitespace-only ids return Nothing without a query.
            If Len(Trim(sProjectId)) = 0 Then
                GetProjectinfo = Nothing
                Exit Function
            End If
            'build the appropriate Select statement if any columns have been specified
            If UBound(avColumnNames) > -1 Then
                ' Joins the names with ", " and adds the last one without a comma, so {"Name",
                ' "Billable"} gives "Name, Billable"; with no extra arguments UBound is -1 and
                ' sSQL stays empty.
                For iLBound = LBound(avColumnNames) To UBound(avColumnNames) - 1
                    sSQL = sSQL & CStr(avColumnNames(iLBound)) & ", "
                Next
                sSQL = sSQL & CStr(avColumnNames(UBound(avColumnNames)))
            End If

            'either specify the requested columns or default to all
            If Len(sSQL) Then
                ' Len(sSQL) acts as a Boolean: a non-empty list selects only those columns from
                ' Project alone, so the aliases GetProject reads are available only through the
                ' default query.
                sSQL = "SELECT " & sSQL & " FROM Project  WITH (NOLOCK) WHERE ProjectId = ?"
            Else
                ' Left joins keep projects that lack work defaults or contacts, while the inner
                ' joins to Customer and Engagement drop a project whose customer or engagement row
                ' is missing; the Deleted filters apply to the joined lookup tables only.
                sSQL = "SELECT p.*, wg.WorkLocationGroupId, wl.WorkLocationId, " & _
        " wcc.WorkCodecategoryId, wc.Workcodeid, pw.AllowExpenseLocOverride AllExOver, " & _
        " pw.AllowNonProjectLocations AllNonProjLoc, co.ContactId COId, isnull(co.Name,'') COName, " & _
        "e.name EName, e.AlternateName AltEName, e.billable EB, e.AllowPrjMgrBillCont, " & _
        "e.AllowProjectOveride, " & _
        " c.name CName, c.AlternateName AltCName, co1.ContactId BCOId, isnull(co1.Name,'') BCOName " & _
        " FROM Project P  WITH (NOLOCK)" & _
        " LEFT OUTER JOIN ProjectWorkdefaults pw  WITH (NOLOCK)" & _
        " ON p.ProjectId = pw.ProjectId " & _
        " LEFT OUTER JOIN WorkLocationGroups wg  WITH (NOLOCK)" & _
        " ON pw.WorkLocationGroupId=wg.WorkLocationGroupId AND wg.Deleted=0 " & _
        " LEFT OUTER JOIN WorkLocations wl  WITH (NOLOCK)" & _
        " ON pw.WorkLocationid =wl.WorkLocationid AND wl.Deleted=0 " & _
        " LEFT OUTER JOIN WorkCodeCategories wcc  WITH (NOLOCK)" & _
        " ON pw.WorkCodeCategoryid=wcc.WorkCodeCategoryid " & _
        " AND wcc.Deleted=0 " & _
        " LEFT OUTER JOIN WorkCodes wc  WITH (NOLOCK)" & _
        " ON pw.WorkCodeid=wc.WorkCodeid AND wc.Deleted=0 " & _
        " LEFT OUTER JOIN Contact co  WITH (NOLOCK)" & _
        " on p.ProjectContactId = co.ContactId  " & _
        " LEFT OUTER JOIN Contact co1  WITH (NOLOCK)" & _
        " on p.BillingContactId = co1.ContactId " & _
        " INNER JOIN  Customer c  WITH (NOLOCK)" & _
        " on c.CustomerId = p.CustomerId " & _
        " INNER JOIN  Engagement e WITH (NOLOCK) " & _
        " on e.EngagementId = p.EngagementId " & _
        " WHERE p.ProjectId = ?"
            End If

            ' The project id is bound as a GUID through COMUtils.VB2SQLString.
            avParamInfo(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sProjectId)}

            Return COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, avParamInfo)

GetProjectinfo_Exit:
            Exit Function

            'Invoke standard COM error RaiseEvent functionality.
GetProjectinfo_Err:
            ' Logs the error, sets the result to Nothing and resumes at the exit label.
            Call COMUtils.RaiseErrorToEventLog(True)
            GetProjectinfo = Nothing
            Resume GetProjectinfo_Exit

        End Function

        ''' <summary>
        ''' Validate Metadata Project
        ''' </summary>
        ''' <param name="oDBConnection">DataBase Connections Object</param>
        ''' <param name="sProjectId">Project Id</param>
        ''' <param name="sResourceId">Resource Id</param>
        ''' <param name="sErrMsg">Error Msg</param>
        Public Function ProValidateMetaData(ByVal oDBConnection As Object, ByVal sProjectId As String, _
                ByVal sResourceId As String, Optional ByRef sErrMsg As String = "") As Integer
            ' Checks standard Project rules first, stopping at the first failure, then the
            ' project's user-defined codes and texts through CPUDF; returns 0 or the failing code
            ' and fills sErrMsg. mdicStrings must already be filled.
            Dim colProjectMetadata As Collection, oCPMetadata As CPMetadata, oCPUDFFields As New CPUDF
            Dim avCodes As Object = Nothing
            Dim bHasUDF As Boolean
            Dim ilngCount As Integer
            Dim sTextMetaData As String = String.Empty
            On Error GoTo ProValidateMetaData_Err
            ProValidateMetaData = 0

            '-- Gets the Project Metadata
            oCPMetadata = New CPMetadata
            ' The helper carries this instance's UserUnitType, so the unit filter in
            ' GetMetadataForEntity matches the column GetProject will load into PlannedUnit.
            oCPMetadata.Entity = "Project"
            oCPMetadata.UserUnitType = Me.UserUnitType
            colProjectMetadata = oCPMetadata.GetMetadataForEntity(oDBConnection, "Project")
            oCPMetadata = Nothing

            Dim avValue As Object, oCPProject As CPMetadata
            Dim ErrorRet As Integer

            If colProjectMetadata IsNot Nothing Then

                oCPProject = New CPMetadata
                ' GetProject also reads with this instance's UserUnitType; a project that is not
                ' found yields Nothing, and each mapped rule then sees an empty string.
                oCPProject = Me.GetProject(oDBConnection, sProjectId, sResourceId)

                For Each oCPMetadata In colProjectMetadata
                    avValue = GetEntityValueByMetaTag(oCPMetadata.Field, oCPProject, "project")
                    ' Rules without a mapping come back as msIgnore and are skipped.
                    If Not avValue.Equals(msIgnore) Then
                        ErrorRet = oCPMetadata.ValidateFields(avValue)
                        If ErrorRet <> 0 Then
                            ProValidateMetaData = ErrorRet
                            ' The message combines the project name, string 98987 and the failing
                            ' Field into the first placeholder of string 99148.
                            sErrMsg = GlobDString("99148", oCPProject.Name + " (" + mdicStrings.Item("98987") + " " + oCPMetadata.Field + ")", "")
                            Exit Function
                        End If
                    End If

                Next
            End If

            '-- get udf fields
            oCPUDFFields.Entity = "Project"
            ' CPUDF is given entity, entity id and resource before codes and texts are loaded.
            oCPUDFFields.EntityId = sProjectId
            oCPUDFFields.ResourceId = sResourceId

            'Get Codes and texts
            oCPUDFFields.GetCodes(oDBConnection)
            oCPUDFFields.GetTexts(oDBConnection)

            '-- Validate the UDF Fields
            If IsArray(oCPUDFFields.CodeList) = True Then bHasUDF = True
            ' UDF validation runs only when either list came back as an array.
            If IsArray(oCPUDFFields.TextList) = True Then bHasUDF = True
            If bHasUDF = True Then
                ' sTextMetaData is passed to ValidateTextFormat and ValidateMetaData and later
                ' names the failing item; CPUDF.ValidateMetaData runs only when ValidateTextFormat
                ' returns True.
                If oCPUDFFields.ValidateTextFormat(sTextMetaData) Then
                    ProValidateMetaData = oCPUDFFields.ValidateMetaData(oDBConnection, sTextMetaData)
                End If
            End If

            '-- Error Check
            If ProValidateMetaData <> 0 Then
                ' This message uses sTextMetaData instead of a Field name, since standard rule
                ' failures have already exited above.
                sErrMsg = GlobDString("99148", oCPProject.Name + " (" + mdicStrings.Item("98987") + " " + sTextMetaData + ")", "")
            End If
            oCPUDFFields = Nothing
            Exit Function

            '---------------------------------------------------------------------------------------------------------------
ProValidateMetaData_Err:
            ' Releases the CPUDF and logs the error; the return value is whatever was assigned
            ' before the failure.
            oCPUDFFields = Nothing
            COMUtils.RaiseErrorToEventLog(True)
            Exit Function
        End Function

        ''' <summary>
        ''' Project Task Validate metadata
        ''' </summary>
        ''' <param name="oDBConnection">Database Connection object</param>
        ''' <param name="sProjectId">Project Id</param>
        ''' <param name="sResourceId">Resource Id</param>
        ''' <param name="bCopyResources">CopyResource boolean value</param>
        ''' <param name="sDefaultResourceId">Default Resource Id</param>
        ''' <param name="sErrMsg">Error Msg</param>
        Public Function TaskValidateMetaData(ByVal oDBConnection As Object, ByVal sProjectId As String, _
                ByVal sResourceId As String, Optional ByRef sErrMsg As String = "", _
                Optional ByVal bCopyResources As Boolean = True, Optional ByVal sDefaultResourceId As String = "", _
                Optional ByVal bRestrictTaskAssFeature As Boolean = False, _
                Optional ByVal sEngagementId As String = "") As Integer
            ' Checks every non-deleted task of a project in query order: Task rules, then task
            ' UDFs, then, when bCopyResources is True, the task's assignments. The first failure
            ' stops the loop and sets sErrMsg, and later tasks are not checked.
            Dim colTaskMetadata As Collection, oCPMetadata As CPMetadata, oCPUDFFields As CPUDF
            Dim avCodes As Object = Nothing
            Dim bHasUDF As Boolean
            Dim sTextMetaData As String = String.Empty
            Dim sSQL As String = String.Empty
            Dim avParamInfo(0) As Object
            Dim rst As Recordset
            Dim AvailUDFFields As Object = Nothing, AvailUDFTexts As Object = Nothing
            Dim AvailUDFFieldsLists As Collection = Nothing, AvailUDFTextsLists As Collection = Nothing


            On Error GoTo TaskValidateMetaData_Err

            ' Starts at 0 and is overwritten in turn by a rule code, a UDF result and the
            ' assignment result.
            TaskValidateMetaData = 0

            '-- Get all tasks belongs to project
            sSQL = "SELECT t.*, tw.WorkLocationGroupID WorkLocationGroupID, " & _
                    "tw.WorkLocationID WorkLocationID, tw.WorkCodeCategoryID WorkCodeCategoryID, " & _
                    "tw.WorkCodeID WorkCodeID " & _
                    "FROM Tasks t WITH (NOLOCK) " & _
                    "LEFT OUTER JOIN TaskWorkDefaults tw WITH (NOLOCK) " & _
                    "ON t.TaskId = tw.TaskId " & _
                    "WHERE t.ProjectId = ? and t.Deleted=cast(0 as bit) "

            ' The project id is bound as a GUID through COMUtils.VB2SQLString.
            avParamInfo(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sProjectId)}

            rst = New Recordset
            rst = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, avParamInfo)

            ' A project with no live tasks returns 0.
            If Not rst.EOF Then
                '-- Gets the Task Metadata
                oCPMetadata = New CPMetadata
                oCPMetadata.Entity = "Task"
                oCPMetadata.UserUnitType = Me.UserUnitType
                ' Task rules are loaded once, for all tasks, with this instance's UserUnitType.
                colTaskMetadata = GetMetadataForEntity(oDBConnection, "Task", "")
                oCPMetadata = Nothing

                If colTaskMetadata IsNot Nothing Then
                    ' Each pass handles the current task row; only the ContLoop label advances the
                    ' recordset.
                    While Not rst.EOF
                        '-- Validate Task
                        Dim avValue As Object, oCPTask As CPMetadata
                        Dim ErrorRet As Integer

                        oCPTask = New CPMetadata
                        ' GetTask reads the current row without moving it, so MoveNext at ContLoop
                        ' is the only step forward.
                        oCPTask = Me.GetTask(rst)

                        For Each oCPMetadata In colTaskMetadata
                            avValue = GetEntityValueByMetaTag(oCPMetadata.Field, oCPTask, "task")
                            ' Unmapped tags come back as msIgnore and are skipped.
                            If Not avValue.Equals(msIgnore) Then
                                ErrorRet = oCPMetadata.ValidateFields(avValue)
                                If ErrorRet <> 0 Then
                                    TaskValidateMetaData = ErrorRet
                                    sErrMsg = GlobDString("99149", oCPTask.Name + " (" + mdicStrings.Item("98987") + " " + oCPMetadata.Field + ")", "")
                                    GoTo ReturnErr
                                End If
                            End If
                        Next

                        '------------- main Task udf check and copy
                        '-- get udf fields
                        oCPUDFFields = New CPUDF
                        oCPUDFFields.Entity = "Task"
                        oCPUDFFields.EntityId = CStr(rst.Fields("TaskId").Value)
                        oCPUDFFields.ResourceId = sResourceId

                        'Get Codes and texts
                        If Not AvailUDFFields Is Nothing Then
                            ' Code and text metadata from the first task are kept in
                            ' AvailUDFFields and AvailUDFTexts and handed to each later CPUDF
                            ' before GetCodes and GetTexts; the field lists are kept the same way
                            ' further down.
                            oCPUDFFields.CodeMetaData = AvailUDFFields
                        End If
                        If Not AvailUDFTexts Is Nothing Then
                            oCPUDFFields.TextMetaData = AvailUDFTexts
                        End If
                        oCPUDFFields.GetCodes(oDBConnection)
                        oCPUDFFields.GetTexts(oDBConnection)
                        ' Filled only once, from the first CPUDF that ran, so every later task
                        ' reuses that metadata.
                        If AvailUDFFields Is Nothing Then
                            AvailUDFFields = oCPUDFFields.CodeMetaData
                        End If
                        If AvailUDFTexts Is Nothing Then
                            AvailUDFTexts = oCPUDFFields.TextMetaData
                        End If

                        '-- Validate the UDF Fields
                        If IsArray(oCPUDFFields.CodeList) = True Then bHasUDF = True
                        ' bHasUDF is never reset inside the loop, so once one task has a UDF list
                        ' every later task goes through the UDF branch.
                        If IsArray(oCPUDFFields.TextList) = True Then bHasUDF = True
                        If bHasUDF = True Then
                            If oCPUDFFields.ValidateTextFormat(sTextMetaData) Then
                                If Not AvailUDFFieldsLists Is Nothing Then
                                    oCPUDFFields.CodeFields = AvailUDFFieldsLists
                                End If
                                If Not AvailUDFTextsLists Is Nothing Then
                                    oCPUDFFields.TextFields = AvailUDFTextsLists
                                End If
                                ' The UDF result overwrites TaskValidateMetaData, which is 0 here
                                ' because rule failures have already jumped to ReturnErr.
                                TaskValidateMetaData = oCPUDFFields.ValidateMetaData(oDBConnection, sTextMetaData)
                                If AvailUDFFieldsLists Is Nothing Then
                                    AvailUDFFieldsLists = oCPUDFFields.CodeFields
                                End If
                                If AvailUDFTextsLists Is Nothing Then
                                    AvailUDFTextsLists = oCPUDFFields.TextFields
                                End If

                            End If
                        End If

                        oCPUDFFields = Nothing
                        '------------- main Task udf check and copy
                        If TaskValidateMetaData = 0 Then
                            ' With bCopyResources False the loop moves straight to the next task;
                            ' otherwise the assignments are checked and their code becomes this
                            ' function's result.
                            If Not bCopyResources Then
                                GoTo ContLoop
                            Else
                                ' TaskAssValidateMetaData puts the failing Field or UDF text in
                                ' sErrMsg, which is then wrapped into the task message.
                                TaskValidateMetaData = TaskAssValidateMetaData(oDBConnection, CStr(rst.Fields("TaskId").Value), sResourceId, sErrMsg, sDefaultResourceId, _
                                                                    bRestrictTaskAssFeature, sEngagementId)
                                If TaskValidateMetaData = 0 Then
                                    GoTo ContLoop
                                Else
                                    sErrMsg = GlobDString("99149", oCPTask.Name + " (" + mdicStrings.Item("98987") + " " + sErrMsg + ")", "")
                                    Exit While
                                End If
                            End If
                        End If
                        ' Reached only when the task UDF check failed: the message names
                        ' sTextMetaData and the loop stops.
                        sErrMsg = GlobDString("99149", oCPTask.Name + " (" + mdicStrings.Item("98987") + " " + sTextMetaData + ")", "")
                        Exit While
' Jump target for passing tasks and the only place the task recordset advances.
ContLoop:
                        rst.MoveNext()
                    End While

                End If
            End If

' Normal completion, a failure and a rule failure all close the task recordset here.
ReturnErr:
            rst.Close()
            rst = Nothing
            Exit Function

            '-------------------------------------------------------------------------------------------------------
TaskValidateMetaData_Err:
            ' Releases the CPUDF and any open recordset, logs the error and returns the value set
            ' so far.
            oCPUDFFields = Nothing
            If Not rst Is Nothing Then
                If rst.State = ADODB.ObjectStateEnum.adStateOpen Then rst.Close()
                rst = Nothing
            End If
            COMUtils.RaiseErrorToEventLog(True)
            Exit Function
        End Function

        ''' <summary>
        ''' TaskAsssignment Validate Meta data
        ''' </summary>
        ''' <param name="oDBConnection">Database Connection object</param>
        ''' <param name="sTaskId">sTaskId Id</param>
        ''' <param name="sResourceId">Resource Id</param>
        ''' <param name="sErrMsg">Error Msg</param>
        Public Function TaskAssValidateMetaData(ByVal oDBConnection As Object, ByVal sTaskId As String, _
                ByVal sResourceId As String, Optional ByRef sErrMsg As String = "", Optional ByVal sDefaultResourceId As String = "", _
                Optional ByVal bRestrictTaskAssFeature As Boolean = False, _
                Optional ByVal sEngagementId As String = "") As Integer
            ' Checks the live assignments of one task in query order: TaskAssignment rules first,
            ' then UDFs; returns 0 or the first failing code, with sErrMsg holding the Field name
            ' or the UDF text.
            Dim colTaskAssignMetadata As Collection, oCPMetadata As CPMetadata, oCPUDFFields As CPUDF
            Dim avCodes As Object = Nothing
            Dim bHasUDF As Boolean
            Dim ilngCount As Integer
            Dim sTextMetaData As String = String.Empty
            Dim avValue As Object, oCPTaskAss As CPMetadata
            Dim sSQL As String = String.Empty
            Dim avParamInfo(0) As Object
            Dim avParamInfoRes(1) As Object
            Dim rstTaskAss As Recordset
            Dim AvailUDFFields As Object = Nothing, AvailUDFTexts As Object = Nothing
            Dim AvailUDFFieldsLists As Collection = Nothing, AvailUDFTextsLists As Collection = Nothing
            Dim ErrorRet As Integer

            On Error GoTo TaskAssValidateMetaData_Err

            ' Starts at 0; rule codes and then UDF results overwrite it.
            TaskAssValidateMetaData = 0
            rstTaskAss = New Recordset


            '-- Gets the Task Assignment Metadata
            If sDefaultResourceId = "" Or sDefaultResourceId = "{00000000-0000-0000-0000-000000000000}" Then
                ' bRestrictTaskAssFeature adds an inner join to Resources and keeps only resources
                ' marked ExemptFromResRequest or listed in ProjectedResources for sEngagementId,
                ' and it needs the two-element parameter array. In every variant, rows whose
                ' ResourceId is NULL or the all-zero GUID literal are left out.
                If bRestrictTaskAssFeature Then
                    sSQL = "SELECT t.*, tw.WorkLocationGroupID WorkLocationGroupID, tw.WorkLocationID WorkLocationID, tw.WorkCodeCategoryID WorkCodeCategoryID, tw.WorkCodeID WorkCodeID, tw.AllowTALocOverride AllowTALocOverride, tw.AllowTAWorkCodeOverride AllowTAWorkCodeOverride " & _
                                 "FROM TaskAssignment t WITH (NOLOCK)  " & _
                                 "INNER JOIN Resources r WITH (NOLOCK) " & _
                                 "ON t.ResourceID = r.ResourceID  " & _
                                 "LEFT OUTER JOIN TaskAssignmentWorkDefaults tw WITH (NOLOCK) " & _
                                 "ON t.TaskAssignmentID = tw.TaskAssignmentID  " & _
                                 "WHERE t.TaskId = ? and t.Deleted = cast(0 as bit) and t.ResourceId<>'{00000000-0000-0000-0000-000000000000}' and t.ResourceId IS NOT Null " & _
                                 " AND (r.ExemptFromResRequest = 0x1  " & _
                                 "  OR exists (SELECT TOP 1 1 FROM ProjectedResources pr  WITH (NOLOCK) WHERE pr.ResourceId = t.ResourceId and pr.EngagementId=? ))"

                    ' The two ? markers are bound in order, task id then engagement id, each as a
                    ' GUID.
                    avParamInfoRes(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sTaskId)}
                    avParamInfoRes(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sEngagementId)}
                    rstTaskAss = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, avParamInfoRes)
                Else
                    sSQL = "SELECT t.*, tw.WorkLocationGroupID WorkLocationGroupID, tw.WorkLocationID WorkLocationID, tw.WorkCodeCategoryID WorkCodeCategoryID, tw.WorkCodeID WorkCodeID, tw.AllowTALocOverride AllowTALocOverride, tw.AllowTAWorkCodeOverride AllowTAWorkCodeOverride " & _
                           "FROM TaskAssignment t WITH (NOLOCK) " & _
                           "LEFT OUTER JOIN TaskAssignmentWorkDefaults tw WITH (NOLOCK) " & _
                           "ON t.TaskAssignmentID = tw.TaskAssignmentID " & _
                           "WHERE t.TaskId = ? and t.Deleted = cast(0 as bit) and ResourceId<>'{00000000-0000-0000-0000-000000000000}' and ResourceId IS NOT Null "

                    avParamInfo(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sTaskId)}


                    rstTaskAss = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, avParamInfo)
                End If
            Else
                If bRestrictTaskAssFeature Then
                    sSQL = "SELECT t.*, tw.WorkLocationGroupID WorkLocationGroupID, tw.WorkLocationID WorkLocationID, tw.WorkCodeCategoryID WorkCodeCategoryID, tw.WorkCodeID WorkCodeID, tw.AllowTALocOverride AllowTALocOverride, tw.AllowTAWorkCodeOverride AllowTAWorkCodeOverride " & _
                           "FROM TaskAssignment t WITH (NOLOCK)  " & _
                           "INNER JOIN Resources r WITH (NOLOCK) " & _
                           "ON t.ResourceID = r.ResourceID  " & _
                           "LEFT OUTER JOIN TaskAssignmentWorkDefaults tw WITH (NOLOCK) " & _
                           "ON t.TaskAssignmentID = tw.TaskAssignmentID  " & _
                           "WHERE t.TaskId = ? and t.Deleted = cast(0 as bit) " & _
                           " and t.ResourceId<>'{00000000-0000-0000-0000-000000000000}' and t.ResourceId IS NOT Null " & _
                           " AND (r.ExemptFromResRequest = 0x1  " & _
                           "  OR exists (SELECT TOP 1 1 FROM ProjectedResources pr  WITH (NOLOCK) WHERE pr.ResourceId = t.ResourceId and pr.EngagementId=? ))"
                    avParamInfoRes(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sTaskId)}
                    avParamInfoRes(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sEngagementId)}
                    rstTaskAss = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, avParamInfoRes)
                Else
                    sSQL = "SELECT t.*, tw.WorkLocationGroupID WorkLocationGroupID, tw.WorkLocationID WorkLocationID, tw.WorkCodeCategoryID WorkCodeCategoryID, tw.WorkCodeID WorkCodeID, tw.AllowTALocOverride AllowTALocOverride, tw.AllowTAWorkCodeOverride AllowTAWorkCodeOverride " & _
                           "FROM TaskAssignment t WITH (NOLOCK) " & _
                           "LEFT OUTER JOIN TaskAssignmentWorkDefaults tw WITH (NOLOCK) " & _
                           "ON t.TaskAssignmentID = tw.TaskAssignmentID " & _
                           "WHERE t.TaskId = ? and t.Deleted = cast(0 as bit) " & _
                           " and ResourceId<>'{00000000-0000-0000-0000-000000000000}' and ResourceId IS NOT Null "

                    avParamInfo(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sTaskId)}


                    rstTaskAss = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, avParamInfo)
                End If
            End If

            ' A task without live assignments returns 0.
            If Not rstTaskAss.EOF Then
                oCPMetadata = New CPMetadata
                oCPMetadata.Entity = "TaskAssignment"
                oCPMetadata.UserUnitType = Me.UserUnitType
                ' Assignment rules are loaded once for all rows of this task, with this instance's
                ' UserUnitType.
                colTaskAssignMetadata = GetMetadataForEntity(oDBConnection, "TaskAssignment", "")
                oCPMetadata = Nothing

                If colTaskAssignMetadata IsNot Nothing Then
                    While Not rstTaskAss.EOF
                        '------------- main TaskAssignment  check and copy
                        oCPTaskAss = New CPMetadata
                        ' GetTaskAssignment reads the current row without moving it; MoveNext at
                        ' the end of the loop advances it.
                        oCPTaskAss = Me.GetTaskAssignment(rstTaskAss)

                        For Each oCPMetadata In colTaskAssignMetadata
                            ' UserComment rules are not checked. Every other rule is validated,
                            ' and the result of GetEntityValueByMetaTag goes to ValidateFields
                            ' without a comparison against msIgnore.
                            If Not oCPMetadata.Field.ToLower = "usercomment" Then
                                avValue = GetEntityValueByMetaTag(oCPMetadata.Field, oCPTaskAss, "taskassignment")
                                ErrorRet = oCPMetadata.ValidateFields(avValue)
                                If ErrorRet <> 0 Then
                                    TaskAssValidateMetaData = ErrorRet
                                    ' Only the Field name is returned; TaskValidateMetaData wraps
                                    ' it into the task message.
                                    sErrMsg = oCPMetadata.Field
                                    GoTo ReturnErr
                                End If
                            End If
                        Next


                        '-- get udf fields
                        oCPUDFFields = New CPUDF
                        oCPUDFFields.Entity = "TaskAssignment"
                        ' Each assignment's UDFs are looked up by its own TaskAssignmentId.
                        oCPUDFFields.EntityId = CStr(rstTaskAss.Fields("TaskAssignmentId").Value)
                        oCPUDFFields.ResourceId = sResourceId
                        'Get Codes and texts
                        If Not AvailUDFFields Is Nothing Then
                            ' Code and text metadata from the first assignment are kept and handed
                            ' to each later CPUDF, as TaskValidateMetaData does for tasks.
                            oCPUDFFields.CodeMetaData = AvailUDFFields
                        End If
                        If Not AvailUDFTexts Is Nothing Then
                            oCPUDFFields.TextMetaData = AvailUDFTexts
                        End If
                        oCPUDFFields.GetCodes(oDBConnection)
                        oCPUDFFields.GetTexts(oDBConnection)
                        If AvailUDFFields Is Nothing Then
                            AvailUDFFields = oCPUDFFields.CodeMetaData
                        End If
                        If AvailUDFTexts Is Nothing Then
                            AvailUDFTexts = oCPUDFFields.TextMetaData
                        End If


                        '-- Validate the UDF Fields
                        If IsArray(oCPUDFFields.CodeList) = True Then bHasUDF = True
                        ' bHasUDF is not reset inside the loop, so once one assignment has a UDF
                        ' list every later one goes through the UDF branch.
                        If IsArray(oCPUDFFields.TextList) = True Then bHasUDF = True
                        If bHasUDF = True Then
                            If oCPUDFFields.ValidateTextFormat(sTextMetaData) Then
                                If Not AvailUDFFieldsLists Is Nothing Then
                                    oCPUDFFields.CodeFields = AvailUDFFieldsLists
                                End If
                                If Not AvailUDFTextsLists Is Nothing Then
                                    oCPUDFFields.TextFields = AvailUDFTextsLists
                                End If
                                TaskAssValidateMetaData = oCPUDFFields.ValidateMetaData(oDBConnection, sTextMetaData)
                                If AvailUDFFieldsLists Is Nothing Then
                                    AvailUDFFieldsLists = oCPUDFFields.CodeFields
                                End If
                                If AvailUDFTextsLists Is Nothing Then
                                    AvailUDFTextsLists = oCPUDFFields.TextFields
                                End If
                            End If
                        End If
                        oCPUDFFields = Nothing
                        '------------- main TaskAssignment check and copy

                        If TaskAssValidateMetaData <> 0 Then
                            ' A UDF failure reports sTextMetaData in place of a Field name.
                            sErrMsg = sTextMetaData
                            GoTo ReturnErr
                        End If

                        rstTaskAss.MoveNext()
                    End While

                End If
            End If
' Normal completion and failures both close the assignment recordset here.
ReturnErr:
            rstTaskAss.Close()
            rstTaskAss = Nothing
            Exit Function

            '-----------------------------------------------------------------------------------------
TaskAssValidateMetaData_Err:
            ' Releases the CPUDF and any open recordset, logs the error and returns the value set
            ' so far.
            oCPUDFFields = Nothing
            If Not rstTaskAss Is Nothing Then
                If rstTaskAss.State = ADODB.ObjectStateEnum.adStateOpen Then rstTaskAss.Close()
                rstTaskAss = Nothing
            End If
            COMUtils.RaiseErrorToEventLog(True)
            Exit Function
        End Function

        ''' <summary>
        ''' Looks up a localised string by id in mdicStrings and puts parm1 in place of each
        ''' first-placeholder marker and, when parm2 is non-empty, parm2 in place of each second
        ''' marker; an unknown id returns an empty string. mdicStrings must be set before this is
        ''' called.
        ''' </summary>
        Public Function GlobDString(ByRef pageContentId As Object, ByRef parm1 As Object, ByRef parm2 As Object) As Object
            Dim szDelimiter1 As String = "ÿxÿ"
            Dim sRet As String
            Dim szDelimiter2 As Object = "ÿyÿ"
            If mdicStrings.Exists(pageContentId.ToString) Then
                sRet = CStr(mdicStrings.Item(pageContentId.ToString()))
                sRet = Replace(sRet, szDelimiter1, parm1)
                ' The callers in this class always pass "" for parm2, so only the first marker is
                ' filled.
                If parm2 <> "" Then
                    sRet = Replace(sRet, CStr(szDelimiter2), CStr(parm2))
                End If
                GlobDString = sRet
            Else
                GlobDString = ""
            End If
        End Function


        ''' <summary>
        ''' Resets the UDF flag; the UDFField property is the other way to change it.
        ''' </summary>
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
        Public Property Entity() As String
            Get
                Entity = mvarEntity
            End Get
            Set(ByVal Value As String)
                mvarEntity = Value
            End Set
        End Property
        Public Property UDFField() As Boolean
            Get
                UDFField = mvarUDFField
            End Get
            Set(ByVal Value As Boolean)
                mvarUDFField = Value
            End Set
        End Property
        ''' <summary>
        ''' Friend, so Hidden and UnUsed can be set only by code in this assembly and are not part
        ''' of the COM interface.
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


        Public Property Maximum() As Object
            Get
                Maximum = mvarMaximum
            End Get
            Set(ByVal Value As Object)
                mvarMaximum = Value
            End Set
        End Property


        Public Property Minimum() As Object
            Get
                Minimum = mvarMinimum
            End Get
            Set(ByVal Value As Object)
                mvarMinimum = Value
            End Set
        End Property


        Public Property FieldFormat() As Short
            Get
                FieldFormat = mvarFieldFormat
            End Get
            Set(ByVal Value As Short)
                mvarFieldFormat = Value
            End Set
        End Property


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

        Public Property Mandatory() As Boolean
            Get
                Mandatory = mvarMandatory
            End Get
            Set(ByVal Value As Boolean)
                mvarMandatory = Value
            End Set
        End Property
        Public Property SystemMandatory() As Boolean
            Get
                SystemMandatory = mvarSystemMandatory
            End Get
            Set(ByVal Value As Boolean)
                mvarSystemMandatory = Value
            End Set
        End Property

		Public Property ProjectId() As String
			Get
				ProjectId = mVarProjectId
			End Get
			Set(ByVal Value As String)
                mVarProjectId = Value

            End Set
		End Property
		Public Property UserDefinedProjectId() As String
			Get
				UserDefinedProjectId = mVarUserdefinedProjectId
			End Get
			Set(ByVal Value As String)
                mVarUserdefinedProjectId = Value

			End Set
		End Property

		Public Property EngagementName() As String
			Get
				EngagementName = msEngagementName
			End Get
			Set(ByVal Value As String)
				msEngagementName = Value
			End Set
		End Property
		Public Property CompanyName() As String
			Get
				CompanyName = msCompanyName
			End Get
			Set(ByVal Value As String)
				msCompanyName = Value
			End Set
		End Property

		Public Property Billable() As Boolean
			Get
				Billable = mVarBillable
			End Get
			Set(ByVal Value As Boolean)
				mVarBillable = Value
			End Set
		End Property

		Public Property AllowExpenseOveride() As Boolean
			Get
				AllowExpenseOveride = mVarallowExpenseOveride
			End Get
			Set(ByVal Value As Boolean)
				mVarallowExpenseOveride = Value
			End Set
		End Property

		Public Property AllowLocOver() As Boolean
			Get
				AllowLocOver = mVarAllowLocOver
			End Get
			Set(ByVal Value As Boolean)
				mVarAllowLocOver = Value
			End Set
        End Property

		Public Property AllowNonLoc() As Boolean
			Get
				AllowNonLoc = mVarAllowNonLoc
			End Get
			Set(ByVal Value As Boolean)
				mVarAllowNonLoc = Value
			End Set
		End Property

		Public Property AllowProjTimeApp() As Boolean
			Get
				AllowProjTimeApp = mVarAllowProjTimeApp
			End Get
			Set(ByVal Value As Boolean)
				mVarAllowProjTimeApp = Value
			End Set
		End Property
		Public Property AllowTaskExpenses() As Boolean
			Get
				AllowTaskExpenses = mVarAllowTaskExpenses
			End Get
			Set(ByVal Value As Boolean)
				mVarAllowTaskExpenses = Value
			End Set
		End Property
		Public Property AllowTransfer() As Boolean
			Get
				AllowTransfer = mVarAllowTransfer
			End Get
			Set(ByVal Value As Boolean)
				mVarAllowTransfer = Value
			End Set
		End Property

		Public Property AvailtoGuest() As Boolean
			Get
				AvailtoGuest = mVarAvailtoGuest
			End Get
			Set(ByVal Value As Boolean)
				mVarAvailtoGuest = Value
			End Set
		End Property
		Public Property MSPWBS() As Boolean
			Get
				MSPWBS = mVarMSPWBS
			End Get
			Set(ByVal Value As Boolean)
				mVarMSPWBS = Value
			End Set
		End Property
		Public Property ProjectPriority() As String
			Get
				ProjectPriority = mVarProjectPriority
			End Get
			Set(ByVal Value As String)
				mVarProjectPriority = Value
			End Set
		End Property

		Public Property ProjectType() As String
			Get
				ProjectType = mVarProjectType
			End Get
			Set(ByVal Value As String)
				mVarProjectType = Value
			End Set
		End Property
		Public Property ProjectStatus() As String
			Get
				ProjectStatus = mVarProjectStatus
			End Get
			Set(ByVal Value As String)
				mVarProjectStatus = Value
			End Set
		End Property


		Public Property BaselineStart() As Object
			Get
				BaselineStart = mVarBaselineStart
			End Get
			Set(ByVal Value As Object)
				mVarBaselineStart = Value
			End Set
		End Property


		Public Property BaselineFinish() As Object
			Get
				BaselineFinish = mVarBaselineFinish
			End Get
			Set(ByVal Value As Object)
                mVarBaselineFinish = Value

            End Set
		End Property


		Public Property BaselineHours() As Object
			Get
				BaselineHours = mVarBaselineHours
			End Get
			Set(ByVal Value As Object)
                mVarBaselineHours = Value

            End Set
		End Property

		Public Property PlannedStart() As Object
			Get
				PlannedStart = mVarPlannedStart
			End Get
			Set(ByVal Value As Object)
                mVarPlannedStart = Value

            End Set
		End Property
		Public Property PlannedFinish() As Object
			Get
				PlannedFinish = mVarPlannedFinish
			End Get
			Set(ByVal Value As Object)
                mVarPlannedFinish = Value

            End Set
		End Property

		''' <summary>
		''' Holds whichever planned quantity the loaders chose from UserUnitType; the Planned tags
		''' of every unit return it.
		''' </summary>
		Public Property PlannedUnit() As Object
			Get
				PlannedUnit = mVarPlannedUnit
			End Get
			Set(ByVal Value As Object)
                mVarPlannedUnit = Value

            End Set
		End Property
		''' <summary>
		''' Must be set before GetMetadataForEntity, GetProject, GetTask, GetTaskAssignment or the
		''' validation methods run; they read it from the calling instance and copy it to the
		''' objects they create.
		''' </summary>
		Public Property UserUnitType() As String
			Get
				UserUnitType = mVarUserUnitType
			End Get
			Set(ByVal Value As String)
				mVarUserUnitType = Value
			End Set
		End Property

		Public Property ActualStart() As Object
			Get
				ActualStart = mVarActualStart
			End Get
			Set(ByVal Value As Object)
                mVarActualStart = Value

            End Set
		End Property


		Public Property ActualFinish() As Object
			Get
				ActualFinish = mVarActualFinish
			End Get
			Set(ByVal Value As Object)
                mVarActualFinish = Value

            End Set
		End Property


		Public Property ActualHours() As Object
			Get
				ActualHours = mVarActualHours
			End Get
			Set(ByVal Value As Object)
                mVarActualHours = Value

            End Set
		End Property
		Public Property ProjectValue() As Object
			Get
				ProjectValue = mVarProjectValue
			End Get
			Set(ByVal Value As Object)
                mVarProjectValue = Value

            End Set
		End Property

		Public Property LabourBudget() As String
			Get
				LabourBudget = mVarLabourBudget
			End Get
			Set(ByVal Value As String)
				mVarLabourBudget = Value
			End Set
		End Property
		Public Property ExpenseBudget() As String
			Get
				ExpenseBudget = mVarExpenseBudget
			End Get
			Set(ByVal Value As String)
				mVarExpenseBudget = Value
			End Set
		End Property
		Public Property OtherExpenseBudget() As String
			Get
				OtherExpenseBudget = mVarOtherExpenseBudget
			End Get
			Set(ByVal Value As String)
				mVarOtherExpenseBudget = Value
			End Set
		End Property
		''' <summary>
		''' May hold 0 rather than a status value, because GetProject stores 0 when the column is
		''' NULL.
		''' </summary>
		Public Property FirstStatus() As Object
			Get
				FirstStatus = mVarFirstStatus
			End Get
			Set(ByVal Value As Object)
                mVarFirstStatus = Value

            End Set
		End Property

		Public Property StatusFrequency() As String
			Get
				StatusFrequency = mVarStatusFrequency
			End Get
			Set(ByVal Value As String)
				mVarStatusFrequency = Value
			End Set
		End Property


		Public Property SubProjectOrder() As String
			Get
				SubProjectOrder = mVarSubProjectOrder
			End Get
			Set(ByVal Value As String)
				mVarSubProjectOrder = Value
			End Set
		End Property
		Public Property Deleted() As Boolean
			Get
				Deleted = mvarDeleted
			End Get
			Set(ByVal Value As Boolean)
				mvarDeleted = Value
			End Set
		End Property


		Public Property CustomerId() As String
			Get
				CustomerId = msCustomerid
			End Get
			Set(ByVal Value As String)
				msCustomerid = Value
			End Set
		End Property
		Public Property EngagementId() As String
			Get
				EngagementId = mVarEngagementId
			End Get
			Set(ByVal Value As String)
                mVarEngagementId = Value
            End Set
		End Property

		Public Property Name() As String
			Get
				Name = msName
			End Get
			Set(ByVal Value As String)
				msName = Value
			End Set
		End Property
		Public Property AlternateName() As String
			Get
				AlternateName = msAltName
			End Get
			Set(ByVal Value As String)
				msAltName = Value
			End Set
		End Property
		''' <summary>
		''' Object, so it takes either a project or task Description or an assignment's manager
		''' comment, each stored as text.
		''' </summary>
		Public Property Description() As Object
			Get
				Description = msDescription
			End Get
			Set(ByVal Value As Object)
				msDescription = Value
			End Set
		End Property
		Public Property BillingContact() As String
			Get
				BillingContact = mVarBillingContact
			End Get
			Set(ByVal Value As String)
				mVarBillingContact = Value
			End Set
		End Property
		Public Property CPProjectType() As String
			Get
				CPProjectType = mVarCPProjectType
			End Get
			Set(ByVal Value As String)
				mVarCPProjectType = Value
			End Set
		End Property
		''' <summary>
		''' Filled from the Currency column and returned for the Currency project tag.
		''' </summary>
		Public Property curCurrency() As String
			Get
				curCurrency = mVarCurrency
			End Get
			Set(ByVal Value As String)
				mVarCurrency = Value
			End Set
		End Property
		Public Property DefWorkCat() As String
			Get
				DefWorkCat = mVarDefWorkCat
			End Get
			Set(ByVal Value As String)
				mVarDefWorkCat = Value
			End Set
		End Property
		Public Property DefWorkCode() As String
			Get
				DefWorkCode = mVarDefWorkCode
			End Get
			Set(ByVal Value As String)
				mVarDefWorkCode = Value
			End Set
		End Property
		Public Property DefWorkGrp() As String
			Get
				DefWorkGrp = mVarDefWorkGrp
			End Get
			Set(ByVal Value As String)
				mVarDefWorkGrp = Value
			End Set
		End Property
		Public Property DefWorkLoc() As String
			Get
				DefWorkLoc = mVarDefWorkLoc
			End Get
			Set(ByVal Value As String)
				mVarDefWorkLoc = Value
			End Set
		End Property
		Public Property Opportunity() As String
			Get
				Opportunity = mVarOpportunity
			End Get
			Set(ByVal Value As String)
				mVarOpportunity = Value
			End Set
		End Property
		Public Property ProjectContact() As String
			Get
				ProjectContact = mVarProjectContact
			End Get
			Set(ByVal Value As String)
				mVarProjectContact = Value
			End Set
		End Property

		Public Property ProjTimeApp() As String
			Get
				ProjTimeApp = mVarProjTimeApp
			End Get
			Set(ByVal Value As String)
				mVarProjTimeApp = Value
			End Set
		End Property

		Public Property SecondProjTimeApp() As String
			Get
				SecondProjTimeApp = mVarSecondProjTimeApp
			End Get
			Set(ByVal Value As String)
				mVarSecondProjTimeApp = Value
			End Set
		End Property
		Public Property WorkPerffor() As String
			Get
				WorkPerffor = mVarWorkPerffor
			End Get
			Set(ByVal Value As String)
				mVarWorkPerffor = Value
			End Set
		End Property

		Public Property AffectUtil() As Boolean
			Get
				AffectUtil = mVarAffectUtil
			End Get
			Set(ByVal Value As Boolean)
				mVarAffectUtil = Value
			End Set
		End Property
		Public Property BillFixedFee() As Boolean
			Get
				BillFixedFee = mVarBillFixedFee
			End Get
			Set(ByVal Value As Boolean)
				mVarBillFixedFee = Value
			End Set
		End Property

		Public Property Capital() As Boolean
			Get
				Capital = mVarCapital
			End Get
			Set(ByVal Value As Boolean)
				mVarCapital = Value
			End Set
		End Property

		Public Property IncludeInRD() As Boolean
			Get
				IncludeInRD = mVarIncludeInRD
			End Get
			Set(ByVal Value As Boolean)
				mVarIncludeInRD = Value
			End Set
		End Property

		Public Property Locked() As Boolean
			Get
				Locked = mVarLocked
			End Get
			Set(ByVal Value As Boolean)
				mVarLocked = Value
			End Set
		End Property

		Public Property OpenTask() As Boolean
			Get
				OpenTask = mVarOpen
			End Get
			Set(ByVal Value As Boolean)
				mVarOpen = Value
			End Set
		End Property
		Public Property UpdateCal() As Boolean
			Get
				UpdateCal = mVarUpdateCal
			End Get
			Set(ByVal Value As Boolean)
				mVarUpdateCal = Value
			End Set
		End Property

		Public Property FixedFee() As String
			Get
				FixedFee = mVarFixedFee
			End Get
			Set(ByVal Value As String)
				mVarFixedFee = Value
			End Set
		End Property

		Public Property Phase() As String
			Get
				Phase = mVarPhase
			End Get
			Set(ByVal Value As String)
				mVarPhase = Value
			End Set
		End Property
		Public Property AllowCodeOver() As Boolean
			Get
				AllowCodeOver = mVarAllowCodeOver
			End Get
			Set(ByVal Value As Boolean)
				mVarAllowCodeOver = Value
			End Set
		End Property

		Public Property BillingRole() As String
			Get
				BillingRole = mVarBillingRole
			End Get
			Set(ByVal Value As String)
				mVarBillingRole = Value
			End Set
		End Property


		Public Property FunctionId() As String
			Get
				FunctionId = mVarFunctionId
			End Get
			Set(ByVal Value As String)
				mVarFunctionId = Value
			End Set
		End Property
		Public Property ResourceId() As String
			Get
				ResourceId = mvarResourceId
			End Get
			Set(ByVal Value As String)
				mvarResourceId = Value
			End Set
		End Property
		Public Property UserComment() As String
			Get
				UserComment = mVarUserComment
			End Get
			Set(ByVal Value As String)
				mVarUserComment = Value
			End Set
		End Property


		Public Property CalcHrs() As Object
			Get
				CalcHrs = mVarCalcHrs
			End Get
			Set(ByVal Value As Object)
                mVarCalcHrs = Value

            End Set
		End Property
		Public Property Complete() As Object
			Get
				Complete = mVarComplete
			End Get
			Set(ByVal Value As Object)
                mVarComplete = Value

            End Set
		End Property
		Public Property ForecastFinish() As Object
			Get
				ForecastFinish = mVarForecastFinish
			End Get
			Set(ByVal Value As Object)
                mVarForecastFinish = Value

            End Set
		End Property
		Public Property ForecastStart() As Object
			Get
				ForecastStart = mVarForecastStart
			End Get
			Set(ByVal Value As Object)
                mVarForecastStart = Value

            End Set
		End Property
		Public Property PerComp() As Object
			Get
				PerComp = mVarPerComp
			End Get
			Set(ByVal Value As Object)
                mVarPerComp = Value

            End Set
		End Property
		''' <summary>
		''' Set only from RemainingHours by GetTaskAssignment; the unit type does not change its
		''' source.
		''' </summary>
		Public Property RemainUnit() As Object
			Get
				RemainUnit = mVarRemainUnit
			End Get
			Set(ByVal Value As Object)
                mVarRemainUnit = Value

            End Set
        End Property
        ''' <summary>
        ''' CodeList and TextList are plain holders; the validation methods test CPUDF's lists of
        ''' the same name instead.
        ''' </summary>
        Public Property CodeList() As Object
            Get
                CodeList = mvarCodeList
            End Get
            Set(ByVal Value As Object)
                mvarCodeList = Value
            End Set
        End Property

        Public Property TextList() As Object
            Get
                TextList = mvarTextList
            End Get
            Set(ByVal Value As Object)
                mvarTextList = Value
            End Set
        End Property
        ''' <summary>
        ''' Holds the raw LoadingMethod value, DBNull included, and is returned for the
        ''' LoadingMethod tag.
        ''' </summary>
        Public Property LoadingMethod() As Object
            Get
                LoadingMethod = mvarLoadingMethod
            End Get
            Set(ByVal Value As Object)
                mvarLoadingMethod = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns 1 when the billing role is offered on the engagement, either as an
        ''' engagement-wide rate or as a rate for this resource, and 0 otherwise; rows with
        ''' RequestOnly set do not count.
        ''' </summary>
        Private Function IsAvailInEngagementBillingRate(ByVal oDBConnection As Object, ByVal sBillingRoleId As String, ByVal sResourceId As String, ByVal sEngagementId As String) As Short
            Dim sSQL As String = String.Empty
            Dim rst As ADODB.Recordset = Nothing
            Dim avParamInfo(4) As Object
            On Error GoTo IsAvailInEngagementBillingRate_Err
            IsAvailInEngagementBillingRate = 0
            ' An empty role or resource returns 0 without a query; And evaluates both lengths.
            If Len(sBillingRoleId) > 0 And Len(sResourceId) > 0 Then
                ' A UNION of two TOP 1 probes, so the result has at most one row even when both
                ' tables match.
                sSQL = "SELECT top 1 1 FROM EngagementBillingRates  WITH (NOLOCK) " & _
                "WHERE BillingRoleId=? AND EngagementId=? AND RequestOnly=0 " & _
                " UNION " & _
                " SELECT top 1 1 FROM EngagementResourceRates  WITH (NOLOCK) WHERE BillingRoleId=? AND EngagementId=? AND ResourceId=? AND RequestOnly=0"


                ' The five ? markers are bound in order: role, engagement, role, engagement,
                ' resource, each as a GUID.
                avParamInfo(0) = New Object() {"BillingRoleId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sBillingRoleId}
                avParamInfo(1) = New Object() {"EngagementId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sEngagementId}
                avParamInfo(2) = New Object() {"BillingRoleId1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sBillingRoleId}
                avParamInfo(3) = New Object() {"EngagementId1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sEngagementId}
                avParamInfo(4) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sResourceId}

                rst = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, avParamInfo)

                ' Not (EOF And BOF) is true as soon as any row exists.
                If Not (rst.EOF And rst.BOF) Then
                    IsAvailInEngagementBillingRate = 1
                End If
                rst.Close()
                rst = Nothing
            End If
' Control reaches this label after success as well as after an error; it releases any open
' recordset and then calls COMUtils.RaiseErrorToEventLog(True).
IsAvailInEngagementBillingRate_Err:
            If Not rst Is Nothing Then
                If rst.State = ADODB.ObjectStateEnum.adStateOpen Then rst.Close()
                rst = Nothing
            End If
            COMUtils.RaiseErrorToEventLog(True)
        End Function

    End Class
End Namespace
