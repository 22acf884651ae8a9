' Exposes a task's editable attributes as typed properties kept in two different places. The
' configuration, ambient and duration properties store their values in the shared oHashTable. Each
' key there maps to a CPStructure whose CPValue a getter converts to the property's type, and each
' setter passes the key, a DbType and the new value to SetTaskProperty. All later properties wrap
' individual fields, are not placed in oHashTable and never pass through SetTaskProperty. A
' hashtable-backed getter needs the key to be present, from a prior set or from however oHashTable
' was filled; otherwise it yields the default value of its type.
Namespace Task

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The Business object for handling activities relating to Tasks.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Partial Public Class Task

#Region "PROPERTY DEFINITIONS"

#Region "Standard Albezo Task Configuration"

        ''' <summary>
        ''' This pattern is used by every property down to ServiceSchedulerEnabled. The getter reads
        ''' only when oHashTable holds the key. When it does not, control reaches End Get with no
        ''' Return, so Visual Basic returns the type's default, here False. An unset flag therefore
        ''' cannot be told apart from one explicitly set to False.
        ''' </summary>
        Public Property Capital() As Boolean
            Get
                ' ContainsKey checks only that the key is present. A key holding something other
                ' than a CPStructure still makes the CType below throw InvalidCastException.
                If oHashTable.ContainsKey(T_Capital) Then
                    ' CBool converts whatever CPValue holds: a stored Boolean passes through,
                    ' numeric 0 gives False and any other number True, and the strings "True" or
                    ' "False" parse. A value CBool cannot convert, such as DBNull, raises
                    ' InvalidCastException.
                    Return CBool(CType(oHashTable(T_Capital), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Boolean)
                ' The setter passes DbType.Boolean together with the value, so SetTaskProperty
                ' receives the database type for this key. The getter ignores it and converts on
                ' read instead.
                SetTaskProperty(oHashTable, T_Capital, DbType.Boolean, Value)
            End Set
        End Property

        Public Property Milestone() As Boolean
            Get
                If oHashTable.ContainsKey(T_Milestone) Then
                    Return CBool(CType(oHashTable(T_Milestone), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Boolean)
                SetTaskProperty(oHashTable, T_Milestone, DbType.Boolean, Value)
            End Set
        End Property

        ''' <summary>
        ''' Completed is a separate hashtable entry from IsPPActivityComplete further down. Setting
        ''' one leaves the other untouched, so callers that need both to agree must set both.
        ''' </summary>
        Public Property Completed() As Boolean
            Get
                If oHashTable.ContainsKey(T_Completed) Then
                    Return CBool(CType(oHashTable(T_Completed), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Boolean)
                SetTaskProperty(oHashTable, T_Completed, DbType.Boolean, Value)
            End Set
        End Property

        ''' <summary>
        ''' AllowTALocOverride and the following AllowTAWorkCodeOverride are independent flags under
        ''' separate keys, and neither getter consults the other.
        ''' </summary>
        Public Property AllowTALocOverride() As Boolean
            Get
                If oHashTable.ContainsKey(T_AllowTALocOverride) Then
                    Return CBool(CType(oHashTable(T_AllowTALocOverride), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Boolean)
                SetTaskProperty(oHashTable, T_AllowTALocOverride, DbType.Boolean, Value)
            End Set
        End Property

        Public Property AllowTAWorkCodeOverride() As Boolean
            Get
                If oHashTable.ContainsKey(T_AllowTAWorkCodeOverride) Then
                    Return CBool(CType(oHashTable(T_AllowTAWorkCodeOverride), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Boolean)
                SetTaskProperty(oHashTable, T_AllowTAWorkCodeOverride, DbType.Boolean, Value)
            End Set
        End Property

        ''' <summary>
        ''' Dates are written with DbType.DateTime and read with CDate. An unset PlannedStart reads
        ''' as Date.MinValue (midnight of 1 January 0001) rather than Nothing, because Date is a
        ''' value type and the getter has no Else branch.
        ''' </summary>
        Public Property PlannedStart() As Date
            Get
                If oHashTable.ContainsKey(T_PlannedStart) Then
                    ' CDate accepts a boxed Date as it is and parses a String using the current
                    ' culture, so the same stored text can yield different dates under different
                    ' regional settings.
                    Return CDate(CType(oHashTable(T_PlannedStart), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Date)
                SetTaskProperty(oHashTable, T_PlannedStart, DbType.DateTime, Value)
            End Set
        End Property

        ''' <summary>
        ''' Nothing here compares PlannedFinish with PlannedStart; a finish earlier than the start
        ''' is stored as given.
        ''' </summary>
        Public Property PlannedFinish() As Date
            Get
                If oHashTable.ContainsKey(T_PlannedFinish) Then
                    Return CDate(CType(oHashTable(T_PlannedFinish), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Date)
                SetTaskProperty(oHashTable, T_PlannedFinish, DbType.DateTime, Value)
            End Set
        End Property

        ''' <summary>
        ''' WBSOrder is an Integer held in the hashtable, unlike WBS further down, which is a String
        ''' field outside it. These accessors do not keep the two in step.
        ''' </summary>
        Public Property WBSOrder() As Integer
            Get
                If oHashTable.ContainsKey(T_WBSOrder) Then
                    ' CInt rounds a fractional CPValue to the nearest even integer on ties, so a
                    ' stored 2.5 reads as 2 and 3.5 reads as 4. A value outside the Int32 range
                    ' throws OverflowException.
                    Return CInt(CType(oHashTable(T_WBSOrder), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Integer)
                SetTaskProperty(oHashTable, T_WBSOrder, DbType.Int32, Value)
            End Set
        End Property

        ''' <summary>
        ''' LagDays has no range check, so negative values are passed straight to SetTaskProperty.
        ''' </summary>
        Public Property LagDays() As Integer
            Get
                If oHashTable.ContainsKey(T_LagDays) Then
                    Return CInt(CType(oHashTable(T_LagDays), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Integer)
                SetTaskProperty(oHashTable, T_LagDays, DbType.Int32, Value)
            End Set
        End Property

        ''' <summary>
        ''' The planned, assignment and baseline efforts from here to BaseLineFTEs each keep hours,
        ''' days and FTEs as three separate Double entries. None is derived from another here, so
        ''' setting PlannedHours leaves PlannedDays and PlannedFTEs unchanged.
        ''' </summary>
        Public Property PlannedHours() As Double
            Get
                If oHashTable.ContainsKey(T_PlannedHours) Then
                    ' CDbl widens a stored Integer or Decimal without error; for example, a
                    ' CPValue of 7.5D reads as 7.5.
                    Return CDbl(CType(oHashTable(T_PlannedHours), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Double)
                SetTaskProperty(oHashTable, T_PlannedHours, DbType.Double, Value)
            End Set
        End Property


        Public Property PlannedDays() As Double
            Get
                If oHashTable.ContainsKey(T_PlannedDays) Then
                    Return CDbl(CType(oHashTable(T_PlannedDays), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Double)
                SetTaskProperty(oHashTable, T_PlannedDays, DbType.Double, Value)
            End Set
        End Property

        Public Property PlannedFTEs() As Double
            Get
                If oHashTable.ContainsKey(T_PlannedFTEs) Then
                    Return CDbl(CType(oHashTable(T_PlannedFTEs), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Double)
                SetTaskProperty(oHashTable, T_PlannedFTEs, DbType.Double, Value)
            End Set
        End Property

        ''' <summary>
        ''' Assignment figures sit under their own keys. These properties neither sum them from the
        ''' task-level planned values nor copy them there.
        ''' </summary>
        Public Property AssignmentPlannedHours() As Double
            Get
                If oHashTable.ContainsKey(T_AssignmentPlannedHours) Then
                    Return CDbl(CType(oHashTable(T_AssignmentPlannedHours), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Double)
                SetTaskProperty(oHashTable, T_AssignmentPlannedHours, DbType.Double, Value)
            End Set
        End Property

        Public Property AssignmentPlannedDays() As Double
            Get
                If oHashTable.ContainsKey(T_AssignmentPlannedDays) Then
                    Return CDbl(CType(oHashTable(T_AssignmentPlannedDays), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Double)
                SetTaskProperty(oHashTable, T_AssignmentPlannedDays, DbType.Double, Value)
            End Set
        End Property
        Public Property AssignmentPlannedFTEs() As Double
            Get
                If oHashTable.ContainsKey(T_AssignmentPlannedFTEs) Then
                    Return CDbl(CType(oHashTable(T_AssignmentPlannedFTEs), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Double)
                SetTaskProperty(oHashTable, T_AssignmentPlannedFTEs, DbType.Double, Value)
            End Set
        End Property

        ''' <summary>
        ''' Baseline entries can be written like any other entry, and nothing in these accessors
        ''' prevents later changes once a value is set.
        ''' </summary>
        Public Property BaseLineHours() As Double
            Get
                If oHashTable.ContainsKey(T_BaseLineHours) Then
                    Return CDbl(CType(oHashTable(T_BaseLineHours), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Double)
                SetTaskProperty(oHashTable, T_BaseLineHours, DbType.Double, Value)
            End Set
        End Property

        Public Property BaseLineDays() As Double
            Get
                If oHashTable.ContainsKey(T_BaseLineDays) Then
                    Return CDbl(CType(oHashTable(T_BaseLineDays), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Double)
                SetTaskProperty(oHashTable, T_BaseLineDays, DbType.Double, Value)
            End Set
        End Property

        Public Property BaseLineFTEs() As Double
            Get
                If oHashTable.ContainsKey(T_BaseLineFTEs) Then
                    Return CDbl(CType(oHashTable(T_BaseLineFTEs), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Double)
                SetTaskProperty(oHashTable, T_BaseLineFTEs, DbType.Double, Value)
            End Set
        End Property

        ''' <summary>
        ''' RestrictOpenTasks and the other Restrict flags below read as False when their key is
        ''' absent, so a hashtable without the key reads as not restricted.
        ''' </summary>
        Public Property RestrictOpenTasks() As Boolean
            Get
                If oHashTable.ContainsKey(T_RestrictOpenTasks) Then
                    Return CBool(CType(oHashTable(T_RestrictOpenTasks), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Boolean)
                SetTaskProperty(oHashTable, T_RestrictOpenTasks, DbType.Boolean, Value)
            End Set
        End Property

        Public Property IncludeChildWorkgroups() As Boolean
            Get
                If oHashTable.ContainsKey(T_IncludeChildWorkgroups) Then
                    Return CBool(CType(oHashTable(T_IncludeChildWorkgroups), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Boolean)
                SetTaskProperty(oHashTable, T_IncludeChildWorkgroups, DbType.Boolean, Value)
            End Set
        End Property

        ''' <summary>
        ''' IncludeInRD lives in oHashTable, separate from the field-backed TAIncludeInRD and
        ''' TAExcludeInRD near the end, and none of the three is derived from another.
        ''' </summary>
        Public Property IncludeInRD() As Boolean
            Get
                If oHashTable.ContainsKey(T_IncludeInRD) Then
                    Return CBool(CType(oHashTable(T_IncludeInRD), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Boolean)
                SetTaskProperty(oHashTable, T_IncludeInRD, DbType.Boolean, Value)
            End Set
        End Property

        Public Property IncludePlannedInRollup() As Boolean
            Get
                If oHashTable.ContainsKey(T_IncludePlannedInRollup) Then
                    Return CBool(CType(oHashTable(T_IncludePlannedInRollup), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Boolean)
                SetTaskProperty(oHashTable, T_IncludePlannedInRollup, DbType.Boolean, Value)
            End Set
        End Property

        ''' <summary>
        ''' TaskIdentity comes from the hashtable like the other values, so until it is set or
        ''' loaded it reads as 0. Through this getter, callers cannot tell a real 0 from an absent
        ''' identity.
        ''' </summary>
        Public Property TaskIdentity() As Integer
            Get
                If oHashTable.ContainsKey(T_TaskIdentity) Then
                    Return CInt(CType(oHashTable(T_TaskIdentity), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Integer)
                SetTaskProperty(oHashTable, T_TaskIdentity, DbType.Int32, Value)
            End Set
        End Property

        ''' <summary>
        ''' Date and effort restrictions are split into separate flags for time entries and for task
        ''' assignments: four keys holding four independent values.
        ''' </summary>
        Public Property RestrictTimePlannedDates() As Boolean
            Get
                If oHashTable.ContainsKey(T_RestrictTimePlannedDates) Then
                    Return CBool(CType(oHashTable(T_RestrictTimePlannedDates), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Boolean)
                SetTaskProperty(oHashTable, T_RestrictTimePlannedDates, DbType.Boolean, Value)
            End Set
        End Property

        Public Property RestrictTimePlannedEfforts() As Boolean
            Get
                If oHashTable.ContainsKey(T_RestrictTimePlannedEfforts) Then
                    Return CBool(CType(oHashTable(T_RestrictTimePlannedEfforts), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Boolean)
                SetTaskProperty(oHashTable, T_RestrictTimePlannedEfforts, DbType.Boolean, Value)
            End Set
        End Property

        Public Property RestrictTaskAssignmentPlannedDates() As Boolean
            Get
                If oHashTable.ContainsKey(T_RestrictTaskAssignmentPlannedDates) Then
                    Return CBool(CType(oHashTable(T_RestrictTaskAssignmentPlannedDates), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Boolean)
                SetTaskProperty(oHashTable, T_RestrictTaskAssignmentPlannedDates, DbType.Boolean, Value)
            End Set
        End Property

        Public Property RestrictTaskAssignmentPlannedEfforts() As Boolean
            Get
                If oHashTable.ContainsKey(T_RestrictTaskAssignmentPlannedEfforts) Then
                    Return CBool(CType(oHashTable(T_RestrictTaskAssignmentPlannedEfforts), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Boolean)
                SetTaskProperty(oHashTable, T_RestrictTaskAssignmentPlannedEfforts, DbType.Boolean, Value)
            End Set
        End Property

        ''' <summary>
        ''' ServiceSchedulerEnabled is the last flag of the configuration region, and the same rule
        ''' applies: an absent key reads as False.
        ''' </summary>
        Public Property ServiceSchedulerEnabled() As Boolean
            Get
                If oHashTable.ContainsKey(T_ServiceSchedulerEnabled) Then
                    Return CBool(CType(oHashTable(T_ServiceSchedulerEnabled), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Boolean)
                SetTaskProperty(oHashTable, T_ServiceSchedulerEnabled, DbType.Boolean, Value)
            End Set
        End Property

#End Region

#Region "Ambient Database Fields"

        ''' <summary>
        ''' The ambient fields return an explicit value in an Else branch. For String that value is
        ''' Nothing, the same as the implicit default, so an absent PPActivityId and one stored as
        ''' Nothing look alike.
        ''' </summary>
        Public Property PPActivityId() As String
            Get
                If oHashTable.ContainsKey(T_PPActivityId) Then
                    ' CStr turns a non-string CPValue into text; for example, a stored Integer 42
                    ' reads as "42". DBNull cannot be converted and throws InvalidCastException.
                    Return CStr(CType(oHashTable(T_PPActivityId), CPStructure).CPValue)
                Else
                    Return Nothing
                End If
            End Get
            Set(ByVal Value As String)
                SetTaskProperty(oHashTable, T_PPActivityId, DbType.String, Value)
            End Set
        End Property

        ''' <summary>
        ''' PPActivityLink follows the same rules as PPActivityId under its own key; setting one
        ''' does not affect the other.
        ''' </summary>
        Public Property PPActivityLink() As String
            Get
                If oHashTable.ContainsKey(T_PPActivityLink) Then
                    Return CStr(CType(oHashTable(T_PPActivityLink), CPStructure).CPValue)
                Else
                    Return Nothing
                End If
            End Get
            Set(ByVal Value As String)
                SetTaskProperty(oHashTable, T_PPActivityLink, DbType.String, Value)
            End Set
        End Property


        ''' <summary>
        ''' This is the only nullable property in the class. An absent key yields Nothing instead of
        ''' Date.MinValue, which lets callers test HasValue.
        ''' </summary>
        Public Property PPActivityCompletionDate() As Date?
            Get
                If oHashTable.ContainsKey(T_PPActivityCompletionDate) Then
                    ' DirectCast performs no conversion, so CPValue must already be a boxed Date
                    ' or Nothing. A boxed Date unboxes into Date?, while a String or DBNull held
                    ' there throws InvalidCastException.
                    Return DirectCast(CType(oHashTable(T_PPActivityCompletionDate), CPStructure).CPValue, Date?)
                Else
                    Return Nothing
                End If
            End Get
            Set(ByVal Value As Date?)
                ' The setter forwards Value whether or not it HasValue, so SetTaskProperty alone
                ' decides how an empty date is handled under DbType.DateTime.
                SetTaskProperty(oHashTable, T_PPActivityCompletionDate, DbType.DateTime, Value)
            End Set
        End Property

        ''' <summary>
        ''' This getter returns an explicit False in its Else branch, which matches the implicit
        ''' default used by the configuration flags above.
        ''' </summary>
        Public Property IsPPActivityComplete() As Boolean
            Get
                If oHashTable.ContainsKey(T_IsPPActivityComplete) Then
                    Return CBool(CType(oHashTable(T_IsPPActivityComplete), CPStructure).CPValue)
                Else
                    Return False
                End If
            End Get
            Set(ByVal Value As Boolean)
                SetTaskProperty(oHashTable, T_IsPPActivityComplete, DbType.Boolean, Value)
            End Set
        End Property

#End Region

#Region "Duration sectoin"

        ''' <summary>
        ''' ConversionToDay is the only Decimal entry: CDec reads it, DbType.Decimal writes it, and
        ''' an absent key gives 0D. Nothing in this class multiplies by it, so neither WorkingDays
        ''' nor Duration is derived from it here.
        ''' </summary>
        Public Property ConversionToDay As Decimal
            Get
                If oHashTable.ContainsKey(T_ConversionToDay) Then
                    Return CDec(CType(oHashTable(T_ConversionToDay), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal value As Decimal)
                SetTaskProperty(oHashTable, T_ConversionToDay, DbType.Decimal, value)
            End Set
        End Property

        ''' <summary>
        ''' WorkingDays and Duration are stored independently. These accessors do not compute
        ''' Duration from PlannedStart, PlannedFinish or WorkingDays.
        ''' </summary>
        Public Property WorkingDays() As Integer
            Get
                If oHashTable.ContainsKey(T_WorkingDays) Then
                    Return CInt(CType(oHashTable(T_WorkingDays), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Integer)
                SetTaskProperty(oHashTable, T_WorkingDays, DbType.Int32, Value)
            End Set
        End Property

        Public Property Duration() As Integer
            Get
                If oHashTable.ContainsKey(T_Duration) Then
                    Return CInt(CType(oHashTable(T_Duration), CPStructure).CPValue)
                End If
            End Get
            Set(ByVal Value As Integer)
                SetTaskProperty(oHashTable, T_Duration, DbType.Int32, Value)
            End Set
        End Property

#End Region

#End Region

#Region "Traditional ADO.NET Data Connection Properties"

        ''' <summary>
        ''' From here to the end, every property wraps its own field rather than oHashTable. Reads
        ''' return exactly what was last assigned, with no type conversion and no call to
        ''' SetTaskProperty. Action holds sAction as free text that the property does not limit to
        ''' any set of values.
        ''' </summary>
        Public Property Action() As String
            Get
                Return sAction
            End Get
            Set(ByVal Value As String)
                sAction = Value
            End Set
        End Property

        ''' <summary>
        ''' CreateFrom and PTaskId are Strings, so any identifier they carry stays unparsed here. An
        ''' unassigned String field reads as Nothing.
        ''' </summary>
        Public Property CreateFrom() As String
            Get
                Return T_CreateFrom
            End Get
            Set(ByVal Value As String)
                T_CreateFrom = Value
            End Set
        End Property

        Public Property PTaskId() As String
            Get
                Return (T_PTaskId)
            End Get
            Set(ByVal Value As String)
                T_PTaskId = Value
            End Set
        End Property

        ''' <summary>
        ''' tLevel wraps the Boolean field T_Level, and an unassigned field reads as False.
        ''' </summary>
        Public Property tLevel() As Boolean
            Get
                Return T_Level
            End Get
            Set(ByVal Value As Boolean)
                T_Level = Value
            End Set
        End Property


        ''' <summary>
        ''' UDFXml passes its XML through as a String; the property neither parses nor validates it.
        ''' </summary>
        Public Property UDFXml() As String
            Get
                Return T_UDFXml
            End Get
            Set(ByVal Value As String)
                T_UDFXml = Value
            End Set
        End Property

        Public Property WBS() As String
            Get
                Return T_WBS
            End Get
            Set(ByVal Value As String)
                T_WBS = Value
            End Set
        End Property

#End Region

#Region "Derived Read Only Properties from Project Table"

        ''' <summary>
        ''' Each Project, Engagement and Request property in the regions below has a public setter
        ''' that overwrites its field directly. Values assigned here are not written to oHashTable.
        ''' </summary>
        Public Property ProjectName() As String
            Get
                Return P_ProjectName
            End Get
            Set(ByVal Value As String)
                P_ProjectName = Value
            End Set
        End Property

        Public Property ProAlternateName() As String
            Get
                Return P_AlternateName
            End Get
            Set(ByVal Value As String)
                P_AlternateName = Value
            End Set
        End Property

        Public Property ProjectType() As String
            Get
                Return P_ProjectType
            End Get
            Set(ByVal Value As String)
                P_ProjectType = Value
            End Set
        End Property

#End Region

#Region "Derived Read Only Properties from the T_Engagement Table"

        Public Property EngBillingType() As String
            Get
                Return E_BillingType
            End Get
            Set(ByVal Value As String)
                E_BillingType = Value
            End Set
        End Property

        Public Property EngDefaultBillingRole() As String
            Get
                Return E_DefaultBillingRole
            End Get
            Set(ByVal Value As String)
                E_DefaultBillingRole = Value
            End Set
        End Property

        Public Property EngBillingOfficeId() As String
            Get
                Return E_BillingOfficeId
            End Get
            Set(ByVal Value As String)
                E_BillingOfficeId = Value
            End Set
        End Property

        ''' <summary>
        ''' FPBillingOfficeId reads PFO_FPBillingOfficeId, and FixedFeeText below reads a P_ field,
        ''' although both sit among the E_ engagement fields. Each has its own field, and setting
        ''' EngBillingOfficeId does not change FPBillingOfficeId.
        ''' </summary>
        Public Property FPBillingOfficeId() As String
            Get
                Return PFO_FPBillingOfficeId
            End Get
            Set(ByVal Value As String)
                PFO_FPBillingOfficeId = Value
            End Set
        End Property

        Public Property EngMainEngagementId() As String
            Get
                Return E_MainEngagementId
            End Get
            Set(ByVal Value As String)
                E_MainEngagementId = Value
            End Set
        End Property

        Public Property FixedFeeText() As String
            Get
                Return P_FixedFeeText
            End Get
            Set(ByVal Value As String)
                P_FixedFeeText = Value
            End Set
        End Property

#End Region

#Region "Derived Read Only Properties from the T_RQUEST Table"

        ''' <summary>
        ''' RequestNum and RequestId are separate String fields, so setting one does not fill in the
        ''' other.
        ''' </summary>
        Public Property RequestNum() As String
            Get
                Return REQ_RequestNum
            End Get
            Set(ByVal Value As String)
                REQ_RequestNum = Value
            End Set
        End Property

        Public Property RequestId() As String
            Get
                Return REQ_RequestId
            End Get
            Set(ByVal Value As String)
                REQ_RequestId = Value
            End Set
        End Property

#End Region

#Region "Other Properties that can be added for readability"

        ''' <summary>
        ''' These start dates, like FPStartDate and FPEndDate further down, are Strings, unlike the
        ''' Date-typed PlannedStart. Comparing them with task dates requires the caller to parse
        ''' them first.
        ''' </summary>
        Public Property CurFPStartDate() As String
            Get
                Return T_CurFPStartDate
            End Get
            Set(ByVal Value As String)
                T_CurFPStartDate = Value
            End Set
        End Property

        Public Property minTopPStartDate() As String
            Get
                Return T_minTopPStartDate
            End Get
            Set(ByVal Value As String)
                T_minTopPStartDate = Value
            End Set
        End Property

        Public Property minTopCStartDate() As String
            Get
                Return T_minTopCStartDate
            End Get
            Set(ByVal Value As String)
                T_minTopCStartDate = Value
            End Set
        End Property

        ''' <summary>
        ''' CoMgrandSumMgrFlag is a String, not a Boolean, so any text assigned is kept and returned
        ''' as is.
        ''' </summary>
        Public Property CoMgrandSumMgrFlag() As String
            Get
                Return T_CoMgrandSumMgrFlag
            End Get
            Set(ByVal Value As String)
                T_CoMgrandSumMgrFlag = Value
            End Set
        End Property

        ''' <summary>
        ''' ProjectBillable and EngBillable are independent fields, and neither setter changes the
        ''' other.
        ''' </summary>
        Public Property ProjectBillable As Boolean
            Get
                Return P_ProjectBillable
            End Get
            Set(ByVal Value As Boolean)
                P_ProjectBillable = Value
            End Set
        End Property

        Public Property EngBillable As Boolean
            Get
                Return E_Billable
            End Get
            Set(ByVal Value As Boolean)
                E_Billable = Value
            End Set
        End Property

        Public Property ForceFixedfeeSelection As Boolean
            Get
                Return E_ForceFixedfeeSelection
            End Get
            Set(ByVal Value As Boolean)
                E_ForceFixedfeeSelection = Value
            End Set
        End Property

        Public Property AllowProjectOveride As Boolean
            Get
                Return E_AllowProjectOveride
            End Get
            Set(ByVal Value As Boolean)
                E_AllowProjectOveride = Value
            End Set
        End Property

        Public Property SplitBilling As Boolean
            Get
                Return E_SplitBilling
            End Get
            Set(ByVal Value As Boolean)
                E_SplitBilling = Value
            End Set
        End Property

        Public Property AutoTask As Boolean
            Get
                Return T_AutoTask
            End Get
            Set(ByVal Value As Boolean)
                T_AutoTask = Value
            End Set
        End Property

        Public Property WriteHistory As Boolean
            Get
                Return T_WriteHistory
            End Get
            Set(ByVal Value As Boolean)
                T_WriteHistory = Value
            End Set
        End Property

        Public Property ClearHistory As Boolean
            Get
                Return T_ClearHistory
            End Get
            Set(ByVal Value As Boolean)
                T_ClearHistory = Value
            End Set
        End Property

        Public Property IsPredecessorTask As Boolean
            Get
                Return T_IsPredecessorTask
            End Get
            Set(ByVal Value As Boolean)
                T_IsPredecessorTask = Value
            End Set
        End Property

        Public Property IsTaskAprovedRequest As Boolean
            Get
                Return T_IsTaskAprovedRequest
            End Get
            Set(ByVal Value As Boolean)
                T_IsTaskAprovedRequest = Value
            End Set
        End Property

        ''' <summary>
        ''' ProPlannedStart and ProPlannedFinish hold their dates in fields, separate from the
        ''' task's PlannedStart and PlannedFinish in oHashTable. An unassigned one reads as
        ''' Date.MinValue, and nothing here checks task dates against them.
        ''' </summary>
        Public Property ProPlannedStart As Date
            Get
                Return P_PlannedStart
            End Get
            Set(ByVal Value As Date)
                P_PlannedStart = Value
            End Set
        End Property

        Public Property ProPlannedFinish As Date
            Get
                Return P_PlannedFinish
            End Get
            Set(ByVal Value As Date)
                P_PlannedFinish = Value
            End Set
        End Property

        Public Property FPStartDate As String
            Get
                Return FP_StartDate
            End Get
            Set(ByVal Value As String)
                FP_StartDate = Value
            End Set
        End Property

        Public Property FPEndDate As String
            Get
                Return FP_EndDate
            End Get
            Set(ByVal Value As String)
                FP_EndDate = Value
            End Set
        End Property

        ''' <summary>
        ''' AppliedDate is a plain Date field, so it reads as Date.MinValue until assigned.
        ''' </summary>
        Public Property AppliedDate As Date
            Get
                Return T_AppliedDate
            End Get
            Set(ByVal Value As Date)
                T_AppliedDate = Value
            End Set
        End Property

        ''' <summary>
        ''' PlannedStartDiff and PlannedFinishDiff are stored, not computed. Assigning PlannedStart
        ''' or PlannedFinish does not update them, so whoever sets the dates must also set these if
        ''' they are to agree.
        ''' </summary>
        Public Property PlannedStartDiff As Integer
            Get
                Return T_PlannedStartDiff
            End Get
            Set(ByVal Value As Integer)
                T_PlannedStartDiff = Value
            End Set
        End Property

        Public Property PlannedFinishDiff As Integer
            Get
                ' Visual Basic identifiers are case-insensitive, so T_PlannedfinishDiff names the
                ' same field however its declaration capitalises it.
                Return T_PlannedfinishDiff
            End Get
            Set(ByVal Value As Integer)
                T_PlannedfinishDiff = Value
            End Set
        End Property

        Public Property TaskFPCount As Integer
            Get
                Return T_TaskFPCount
            End Get
            Set(ByVal Value As Integer)
                T_TaskFPCount = Value
            End Set
        End Property

        ''' <summary>
        ''' IsProjectManager is an Integer, not a Boolean. The property passes any value through, so
        ''' callers cannot assume it is limited to 0 and 1.
        ''' </summary>
        Public Property IsProjectManager As Integer
            Get
                Return T_IsProjectManager
            End Get
            Set(ByVal Value As Integer)
                T_IsProjectManager = Value
            End Set
        End Property

        Public Property UnAccessDependencyTask As Integer
            Get
                Return T_UnAccessDependencyTask
            End Get
            Set(ByVal Value As Integer)
                T_UnAccessDependencyTask = Value
            End Set
        End Property

        ''' <summary>
        ''' The AssociateProducts setter does not touch AssociateProductsChanged, so a caller that
        ''' changes the list must set that flag itself.
        ''' </summary>
        Public Property AssociateProducts As String
            Get
                Return T_AssociateProducts
            End Get
            Set(ByVal Value As String)
                T_AssociateProducts = Value
            End Set
        End Property

        Public Property AssociateProductsChanged As Boolean
            Get
                Return T_AssociateProductsChanged
            End Get
            Set(ByVal Value As Boolean)
                T_AssociateProductsChanged = Value
            End Set
        End Property

        ''' <summary>
        ''' Likewise, changing any Restrict flag above does not set TaskRestrictionChanged; the flag
        ''' changes only when assigned here.
        ''' </summary>
        Public Property TaskRestrictionChanged As Boolean
            Get
                Return T_TaskRestrictionChanged
            End Get
            Set(ByVal Value As Boolean)
                T_TaskRestrictionChanged = Value
            End Set
        End Property

        ''' <summary>
        ''' MSP_TaskUniqueID is an Integer field that reads as 0 until assigned, and it is unrelated
        ''' to the hashtable-backed TaskIdentity.
        ''' </summary>
        Public Property MSP_TaskUniqueID As Integer
            Get
                Return T_MSP_TaskUniqueID
            End Get
            Set(ByVal Value As Integer)
                T_MSP_TaskUniqueID = Value
            End Set
        End Property

        ''' <summary>
        ''' UpdateTaskDependency is a plain flag that no other property in this class sets or reads.
        ''' </summary>
        Public Property UpdateTaskDependency As Boolean
            Get
                Return T_UpdateTaskDependency
            End Get
            Set(ByVal Value As Boolean)
                T_UpdateTaskDependency = Value
            End Set
        End Property

        ''' <summary>
        ''' TAIncludeInRD and TAExcludeInRD are independent fields, so both can be True at once;
        ''' nothing here makes them mutually exclusive.
        ''' </summary>
        Public Property TAIncludeInRD As Boolean
            Get
                Return T_TAIncludeInRD
            End Get
            Set(ByVal Value As Boolean)
                T_TAIncludeInRD = Value
            End Set
        End Property

        Public Property TAExcludeInRD As Boolean
            Get
                Return T_TAExcludeInRD
            End Get
            Set(ByVal Value As Boolean)
                T_TAExcludeInRD = Value
            End Set
        End Property


#End Region

    End Class
End Namespace
