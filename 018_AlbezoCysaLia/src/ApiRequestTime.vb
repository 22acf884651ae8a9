' Exposes one request-time record (hours a resource books against a request) to API callers,
' keeping most fields in the inherited mCPVars bag and copying them into a RequestTimeEntity for
' saving. Writes run Add or Update, then ValidateMe, then PopulateRequestTimeEntity, then an
' entity or timesheet Save. CreateByXML and UpdateByXML reach those through SetPropertiesByXML,
' which turns names and user-defined ids into internal ids through a stored-procedure lookup.
' Reads come from GetById, GetByXML and SQL list queries, while Submit and ApproveOrReject pass
' date ranges to stored procedures. Errors go through a cloned ApiException that each method
' merges back into mCPEx.
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Xml
Imports Albezo.CommonServices
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices.DataAccess
Imports Albezo.BusinessServices.Timesheet

''' <summary>
''' The Guid here repeats ClassId, and AutoDual makes the class's public members callable from COM
''' clients through a generated dual interface.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual), Guid("30911F00-4A0E-436a-9F95-26524A12DADA")> _
Public Class ApiRequestTime
    Inherits APIEntityBase
    Implements IRequestTime
    Friend Const ClassId = "30911F00-4A0E-436a-9F95-26524A12DADA"

    Private Const _Entity As CPEntity = CPEntity.RequestTime
    Private Const _mVersion As String = "15.00"
    ''' <summary>
    ''' The brace-wrapped empty id marks the four work location and work code identities as unset in
    ''' initial(); later code compares ids against this exact text, so a different spelling of an
    ''' empty Guid would not match.
    ''' </summary>
    Private Const _NullId = "{00000000-0000-0000-0000-000000000000}"
    Private Const _ExternalClient As Boolean = True
    Private _oTimeSheet As TimesheetEntity
    ''' <summary>
    ''' Filled in by PopulateRequestTimeEntity. Add assigns a new entity to it, and Update assigns
    ''' the entity taken from the loaded timesheet, so it must be set before
    ''' PopulateRequestTimeEntity runs.
    ''' </summary>
    Private _oRequestTime As RequestTimeEntity
    ''' <summary>
    ''' Used only on the fresh instances that CreateByXML and UpdateByXML build. SetPropertiesByXML
    ''' and GetInternalIds branch on it, while Add and Update set the inherited mAction instead.
    ''' </summary>
    Private _Action As CPObjectAction
    ''' <summary>
    ''' CreatedBy, UpdatedBy and Deleted live in plain fields rather than in mCPVars, so they are
    ''' not reached by the metadata and property-bag handling the other properties go through.
    ''' </summary>
    Private _CreatedBy As Signature
    Public Property CreatedBy() As Signature Implements IRequestTime.CreatedBy
        Get
            Return _CreatedBy
        End Get
        Set(ByVal value As Signature)
            _CreatedBy = value
        End Set
    End Property

    ''' <summary>
    ''' Like most properties below, the value is stored in mCPVars under the property's own name, so
    ''' the key string must match the name used by GetById and by the XML mapping.
    ''' </summary>
    Public Property CreatedOn() As Date Implements IRequestTime.CreatedOn
        Get
            Return mCPVars.GetProperty("CreatedOn")
        End Get
        Set(ByVal value As Date)
            mCPVars.SetProperty("CreatedOn", DbType.DateTime, value, "", "", False)
        End Set
    End Property

    Private _Deleted As Boolean
    Public Property Deleted() As Boolean Implements IRequestTime.Deleted
        Get
            Return _Deleted
        End Get
        Set(ByVal value As Boolean)
            _Deleted = value
        End Set
    End Property

    Public ReadOnly Property Entity() As CPEntity Implements IRequestTime.Entity
        Get
            Return CPEntity.RequestTime
        End Get
    End Property

    Public ReadOnly Property mVersion() As String Implements IRequestTime.mVersion
        Get
            Return _mVersion
        End Get
    End Property

    Private _UpdatedBy As Signature
    Public Property UpdatedBy() As Signature Implements IRequestTime.UpdatedBy
        Get
            Return _UpdatedBy
        End Get
        Set(ByVal value As Signature)
            _UpdatedBy = value
        End Set
    End Property

    Public Property UpdatedOn() As Date Implements IRequestTime.UpdatedOn
        Get
            Return mCPVars.GetProperty("UpdatedOn")
        End Get
        Set(ByVal value As Date)
            mCPVars.SetProperty("UpdatedOn", DbType.DateTime, value, "", "", False)
        End Set
    End Property

    Public Property RequestTimeId() As String Implements IRequestTime.RequestTimeId
        Get
            Return mCPVars.GetProperty("RequestTimeId")
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("RequestTimeId", DbType.String, value, "", "", False)
        End Set
    End Property

    Public Property Request() As Identity Implements IRequestTime.Request
        Get
            Return mCPVars.GetProperty("Request")
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("Request", Value, "", "")
        End Set
    End Property

    Public Property Resource() As Identity Implements IRequestTime.Resource
        Get
            Return mCPVars.GetProperty("Resource")
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("Resource", Value, "", "")
        End Set
    End Property

    ''' <summary>
    ''' The setter stores nothing, so GetById writes this value straight into mCPVars under the
    ''' "BookedByResource" key.
    ''' </summary>
    Public Property BookedByResource() As Identity Implements IRequestTime.BookedByResource
        Get
            Return mCPVars.GetProperty("BookedByResource")
        End Get
        Set(ByVal Value As Identity)
            'no value object for bookedbyresource
        End Set
    End Property

    Public Property StartTime() As Date Implements IRequestTime.StartTime
        Get
            Return mCPVars.GetProperty("StartTime")
        End Get
        Set(ByVal Value As Date)
            mCPVars.SetProperty("StartTime", DbType.Date, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' EndTime has no stored setter; GetById computes it from the start time and the total hours
    ''' and puts it directly into mCPVars.
    ''' </summary>
    Property EndTime() As Date Implements IRequestTime.EndTime
        Get
            Return mCPVars.GetProperty("EndTime")
        End Get
        Set(ByVal Value As Date)

        End Set
    End Property

    Public Property RegularHours() As Double Implements IRequestTime.RegularHours
        Get
            Return mCPVars.GetProperty("RegularHours")
        End Get
        Set(ByVal Value As Double)
            mCPVars.SetProperty("RegularHours", DbType.Double, Value, "", "", False)
        End Set
    End Property

    Public Property OvertimeHours() As Double Implements IRequestTime.OvertimeHours
        Get
            Return mCPVars.GetProperty("OvertimeHours")
        End Get
        Set(ByVal Value As Double)
            mCPVars.SetProperty("OvertimeHours", DbType.Double, Value, "", "", False)
        End Set
    End Property

    Public Property AdjustedRegularHours() As Double Implements IRequestTime.AdjustedRegularHours
        Get
            Return mCPVars.GetProperty("AdjustedRegularHours")
        End Get
        Set(ByVal Value As Double)
            mCPVars.SetProperty("AdjustedRegularHours", DbType.Double, Value, "", "", False)
        End Set
    End Property

    Public Property AdjustedOvertimeHours() As Double Implements IRequestTime.AdjustedOvertimeHours
        Get
            Return mCPVars.GetProperty("AdjustedOvertimeHours")
        End Get
        Set(ByVal Value As Double)
            mCPVars.SetProperty("AdjustedOvertimeHours", DbType.Double, Value, "", "", False)
        End Set
    End Property

    Public Property TimeCode1() As Identity Implements IRequestTime.TimeCode1
        Get
            Return mCPVars.GetProperty("TimeCode1")
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("TimeCode1", Value, "", "")
        End Set
    End Property

    Public Property TimeCode2() As Identity Implements IRequestTime.TimeCode2
        Get
            Return mCPVars.GetProperty("TimeCode2")
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("TimeCode2", Value, "", "")
        End Set
    End Property

    Public Property TimeCode3() As Identity Implements IRequestTime.TimeCode3
        Get
            Return mCPVars.GetProperty("TimeCode3")
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("TimeCode3", Value, "", "")
        End Set
    End Property

    Public Property AdjustmentTimeParent() As String Implements IRequestTime.AdjustmentTimeParent
        Get
            Return mCPVars.GetProperty("AdjustmentTimeParent")
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("AdjustmentTimeParent", DbType.String, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' The Boolean is written into mCPVars tagged as DbType.String, and the getter returns whatever
    ''' the bag holds for the key.
    ''' </summary>
    Public Property AdjustmentStatus() As Boolean Implements IRequestTime.AdjustmentStatus
        Get
            Return mCPVars.GetProperty("AdjustmentStatus")
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("AdjustmentStatus", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property AdjustmentTimeStatus() As String Implements IRequestTime.AdjustmentTimeStatus
        Get
            Return mCPVars.GetProperty("AdjustmentTimeStatus")
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("AdjustmentTimeStatus", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property TimeZone() As Identity Implements IRequestTime.TimeZone
        Get
            Return mCPVars.GetProperty("TimeZone")
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("TimeZone", Value, "", "")
        End Set
    End Property

    Public Property Description() As String Implements IRequestTime.Description
        Get
            Return mCPVars.GetProperty("Description")
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Description", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property WorkLocationGroup() As Identity Implements IRequestTime.WorkLocationGroup
        Get
            Return mCPVars.GetProperty("WorkLocationGroup")
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("WorkLocationGroup", Value, "", "")
        End Set
    End Property

    Public Property WorkLocation() As Identity Implements IRequestTime.WorkLocation
        Get
            Return mCPVars.GetProperty("WorkLocation")
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("WorkLocation", Value, "", "")
        End Set
    End Property

    Public Property WorkCodeCategory() As Identity Implements IRequestTime.WorkCodeCategory
        Get
            Return mCPVars.GetProperty("WorkCodeCategory")
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("WorkCodeCategory", Value, "", "")
        End Set
    End Property

    Public Property WorkCode() As Identity Implements IRequestTime.WorkCode
        Get
            Return mCPVars.GetProperty("WorkCode")
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("WorkCode", Value, "", "")
        End Set
    End Property

    Public Property HistoryComments() As String Implements IRequestTime.HistoryComments
        Get
            Return mCPVars.GetProperty("HistoryComments")
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("HistoryComments", DbType.String, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Customer and Engagement ignore assignment. initial() and GetById write them through
    ''' mCPVars.SetProperty so the values still reach the bag.
    ''' </summary>
    Public Property Customer() As Identity Implements IRequestTime.Customer
        Get
            Return mCPVars.GetProperty("Customer")
        End Get
        Set(ByVal Value As Identity)
            ' set through request
        End Set
    End Property

    Public Property Engagement() As Identity Implements IRequestTime.Engagement
        Get
            Return mCPVars.GetProperty("Engagement")
        End Get
        Set(ByVal Value As Identity)
            ' set through request
        End Set
    End Property

    ''' <summary>
    ''' Editable and FedAudit are read-only in effect; GetById loads both from the stored entity
    ''' through mCPVars.
    ''' </summary>
    Public Property Editable() As Boolean Implements IRequestTime.Editable
        Get
            Return mCPVars.GetProperty("Editable")
        End Get
        Set(ByVal Value As Boolean)
            ' set through database
        End Set
    End Property

    Public Property FedAudit() As Boolean Implements IRequestTime.FedAudit
        Get
            Return mCPVars.GetProperty("FedAudit")
        End Get
        Set(ByVal Value As Boolean)
            'should only set thru  request(s).fedaudit
        End Set
    End Property

    ''' <summary>
    ''' Copied into the entity by PopulateRequestTimeEntity; initial() sets it False, so it stays
    ''' off unless a caller sets it.
    ''' </summary>
    Public Property ByPassLagDayCheck() As Boolean Implements IRequestTime.ByPassLagDayCheck
        Get
            Return mCPVars.GetProperty("ByPassLagDayCheck")
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("ByPassLagDayCheck", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Resets every field to its default and is also called from SetPropertiesByXML when
    ''' bNotInitialize is False. mCPEx must already exist because its SetSource is called before the
    ''' new ApiException replaces it, which is why the constructor creates one first.
    ''' </summary>
    Protected Overrides Sub initial()
        MyBase.initial()
        Me.mCPEx.SetSource(New StackFrame())

        Me.mCPEx = New ApiException
        ' Registers the field metadata before any defaults are written, so the SetProperty calls
        ' that follow find their entries.
        setMetadataFields()

        ' Both signatures start empty. Add later replaces CreatedBy with one for the calling user
        ' when its person id is not valid.
        Me._CreatedBy = New Albezo.CommonServices.DataTypes.Signature
        Me._UpdatedBy = New Albezo.CommonServices.DataTypes.Signature
        Me.RequestTimeId = String.Empty
        ' New records default to the current moment; the StartTime setter stores it as
        ' DbType.Date.
        Me.StartTime = Now()
        Me.AdjustmentTimeParent = String.Empty
        Me.AdjustmentTimeStatus = String.Empty
        Me.Description = String.Empty
        Me.HistoryComments = String.Empty
        Me.AdjustmentStatus = False
        Me.Request = New Albezo.CommonServices.DataTypes.Identity
        Me.Resource = New Albezo.CommonServices.DataTypes.Identity
        Me.BookedByResource = New Albezo.CommonServices.DataTypes.Identity
        ' The work location and work code identities start as the null-id text and not as blanks.
        ' getChanges and the time-code handling in PopulateRequestTimeEntity treat that exact text
        ' as "not supplied".
        Me.WorkLocationGroup = New Albezo.CommonServices.DataTypes.Identity(Me._NullId)
        Me.WorkLocation = New Albezo.CommonServices.DataTypes.Identity(Me._NullId)
        Me.WorkCodeCategory = New Albezo.CommonServices.DataTypes.Identity(Me._NullId)
        Me.WorkCode = New Albezo.CommonServices.DataTypes.Identity(Me._NullId)

        Me.TimeCode1 = New Albezo.CommonServices.DataTypes.Identity
        Me.TimeCode2 = New Albezo.CommonServices.DataTypes.Identity
        Me.TimeCode3 = New Albezo.CommonServices.DataTypes.Identity
        Me.TimeZone = New Albezo.CommonServices.DataTypes.Identity
        ' Customer and Engagement go straight into mCPVars because their property setters discard
        ' values.
        Me.mCPVars.SetProperty("Customer", New Albezo.CommonServices.DataTypes.Identity(""), "", "")
        Me.mCPVars.SetProperty("Engagement", New Albezo.CommonServices.DataTypes.Identity(""), "", "")

        Me.ByPassLagDayCheck = False

    End Sub
    ''' <summary>
    ''' Each entry maps a property name to a short name, an XML tag in lower case and a database
    ''' type, and covers the text, hours and lookup fields the XML paths handle.
    ''' </summary>
    Private Sub setMetadataFields()
        With mCPVars
            .SetMetadata("Description", "Description", "description", DbType.String)
            .SetMetadata("RegularHours", "RegHrs", "regularhours", DbType.Decimal)
            .SetMetadata("OvertimeHours", "OTHrs", "overtimehours", DbType.Decimal)
            .SetMetadata("WorkLocationGroup", "WorkGrp", "worklocationgroup", DbType.Object)
            .SetMetadata("WorkLocation", "WorkLoc", "worklocation", DbType.Object)
            .SetMetadata("WorkCodeCategory", "WorkCat", "workcodecategory", DbType.Object)
            .SetMetadata("WorkCode", "WorkCode", "workcode", DbType.Object)
            .SetMetadata("Request", "Request", "request", DbType.Object)
            .SetMetadata("TimeZone", "TimeZone", "timezone", DbType.Object)
            .SetMetadata("TimeCode1", "TimeCode1", "timecode1", DbType.Object)
            .SetMetadata("TimeCode2", "TimeCode2", "timecode2", DbType.Object)
            .SetMetadata("TimeCode3", "TimeCode3", "timecode3", DbType.Object)
        End With
    End Sub
#Region "Private methods"
#Region "Validation and check status "
    ''' <summary>
    ''' Asks the database function F_CheckTimeEntryStatus whether time may be booked for this
    ''' request type, request status and resource. The scalar result goes through Convert.ToBoolean;
    ''' any exception gives False and is written to this method's own log, without reaching mCPEx.
    ''' </summary>
    Private Function CheckTimeEntryStatus(ByVal sRequestType As String, ByVal sRequestStatus As String, ByVal sResourceId As String) As Boolean
        Dim oEx As ApiException = Me.mCPEx.Clone
        oEx.SetSource(New StackFrame())
        Try

            CheckTimeEntryStatus = False
            'Check if it is allowed to save time.

            Dim oParams As New ArrayList
            Dim sSQL As String = "SELECT dbo.[F_CheckTimeEntryStatus](?, ?, ?)"
            oParams.Add(New CPDBParameter("@RequestType", DbType.String, sRequestType))
            oParams.Add(New CPDBParameter("@RequestStatus", DbType.String, sRequestStatus))
            ' String2Guid converts the resource id text for the Guid parameter; Add passes the
            ' CreatedBy person's id here.
            oParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(sResourceId, False)))
            Using oDBO As New DBAccess(Me.mCPCon.ConnectionString, "SqlClient")
                CheckTimeEntryStatus = Convert.ToBoolean(oDBO.ExecuteScalar(sSQL, oParams, CommandType.Text, 0))
            End Using

            oParams = Nothing

        Catch ex As Exception
            CheckTimeEntryStatus = False
            oEx.CopyError(ex, False)
        Finally
            If oEx.HasError Then oEx.WriteLogs(False)
            oEx.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Runs every field rule for Add and Change and collects errors and warnings into mCPEx.
    ''' objOriginal is read only on Change, to compare start dates, so Add passes Nothing. The
    ''' result comes from mCPEx.HasError after the merge, so an error already in mCPEx from an
    ''' earlier step also makes validation fail.
    ''' </summary>
    Private Function ValidateMe(ByVal objOriginal As Albezo.CysaLia.ApiRequestTime) As Boolean
        Dim oEx As ApiException = Me.mCPEx.Clone()
        oEx.SetSource(New StackFrame())

        Dim lErrCode As Integer = 0

        Try
            ' Sets _bFedAudit from the current Request id; the description and history-comment
            ' checks below read it, so this call must come first.
            Me.IsFedAudit()

            If Len(Me.Resource.Id) = 0 Then
                lErrCode = -62
                oEx.SetError(lErrCode, "", True, "")
            ElseIf Not COMUtility.IsValidId(Me.Resource.Id, False) Then
                oEx.SetError(-13, " [Resource.Id]", True, "")
            End If

            ' A new record needs positive regular hours, for example 0 gives -551. An existing
            ' record instead has negative regular or overtime hours clamped to zero, so -2 is
            ' saved as 0.
            If Me.mAction = CPObjectAction.Add Then
                '==============================================================================
                'if it is a new request time record, regularhours should be greater than zero.
                '==============================================================================
                If Me.RegularHours <= 0 Then
                    oEx.SetError(-551, "[RegularHours]", False, "")
                End If
            Else
                If Me.RegularHours < 0 Then Me.RegularHours = 0
            End If
            If Me.OvertimeHours < 0 Then Me.OvertimeHours = 0

            'Check if comments is entered if fed audit is on.
            If Me._bFedAudit Then
                If Trim$(Me.Description).Length = 0 Then
                    lErrCode = -1517
                    oEx.SetError(lErrCode, "", False, "")
                End If
            End If

            ' On Change, a different calendar day for the start time only warns (-565). A record
            ' that is no longer unsubmitted is an error (-555), and under fed audit a blank
            ' history comment gives -512.
            If Me.mAction = CPObjectAction.Change Then
                'Check if changing date.
                If DateDiff(DateInterval.Day, objOriginal.StartTime, Me.StartTime) <> 0 Then
                    lErrCode = -565
                    oEx.SetWarnings(lErrCode, "")
                End If

                If Not TimesheetCommand.IsUnsubmittedRequestTime(New Guid(Me.RequestTimeId)).OutputBoolean Then
                    lErrCode = -555
                    oEx.SetError(lErrCode, "", True, "")
                End If

                ' Check if history comment is entered.
                If Me._bFedAudit Then
                    If Trim(Me.HistoryComments).Length = 0 Then
                        lErrCode = -512
                        oEx.SetError(lErrCode, "", False, "")
                    End If
                End If
            End If

            ' The 3x3 array collects the time-code settings by reference: row i is time code i+1.
            ' Column 0 gets the caption, column 1 the Mandatory flag and column 2 the UnUsed value
            ' from the TitleDefinition query.
            Dim s(2, 2) As Object
            lErrCode = getCodeDetails(s(0, 0), s(1, 0), s(2, 0), s(0, 1), s(1, 1), s(2, 1), s(0, 2), s(1, 2), s(2, 2))
            If lErrCode = 0 AndAlso s IsNot Nothing Then
                ' Each time code is checked three ways. A mandatory code needs a valid id (-506 to
                ' -508), a code whose third-column flag is set must not carry one (-509 to -511),
                ' and any non-empty id must also pass the second form of IsValidId (-570).
                If CBool(s(0, 1)) Then
                    If Not COMUtility.IsValidId(Me.TimeCode1.Id, False) Then
                        lErrCode = -506
                        oEx.SetError(lErrCode, "[TimeCode1]", False, "")
                    End If
                End If
                If CBool(s(0, 2)) Then
                    If COMUtility.IsValidId(Me.TimeCode1.Id, False) Then
                        lErrCode = -509
                        oEx.SetError(lErrCode, "[TimeCode1]", False, "")
                    End If
                End If
                If Me.TimeCode1.Id.Length > 0 Then
                    If Not COMUtility.IsValidId(Me.TimeCode1.Id, True) Then
                        lErrCode = -570
                        oEx.SetError(lErrCode, "[TimeCode1]", False, "")
                    End If
                End If


                ' TimeCode2 and TimeCode3 are trimmed in place before their checks, so padded ids
                ' are stored trimmed; TimeCode1 is checked as given.
                Me.TimeCode2.Id = Trim(Me.TimeCode2.Id)

                If CBool(s(1, 1)) Then
                    If Not COMUtility.IsValidId(Me.TimeCode2.Id, False) Then
                        lErrCode = -507
                        oEx.SetError(lErrCode, "[TimeCode2]", False, "")
                    End If
                End If
                If CBool(s(1, 2)) Then
                    If COMUtility.IsValidId(Me.TimeCode2.Id, False) Then
                        lErrCode = -510
                        oEx.SetError(lErrCode, "[TimeCode2]", False, "")
                    End If
                End If
                If Me.TimeCode2.Id.Length > 0 Then
                    If Not COMUtility.IsValidId(Me.TimeCode2.Id, True) Then
                        lErrCode = -570
                        oEx.SetError(lErrCode, "[TimeCode2]", False, "")
                    End If
                End If


                Me.TimeCode3.Id = Trim(Me.TimeCode3.Id)

                If CBool(s(2, 1)) Then
                    If Not COMUtility.IsValidId(Me.TimeCode3.Id, False) Then
                        lErrCode = -508
                        oEx.SetError(lErrCode, "[TimeCode3]", False, "")
                    End If
                End If
                If CBool(s(2, 2)) Then
                    If COMUtility.IsValidId(Me.TimeCode3.Id, False) Then
                        lErrCode = -511
                        oEx.SetError(lErrCode, "[TimeCode3]", False, "")
                    End If
                End If
                If Me.TimeCode3.Id.Length > 0 Then
                    If Not COMUtility.IsValidId(Me.TimeCode3.Id, True) Then
                        lErrCode = -570
                        oEx.SetError(lErrCode, "[TimeCode3]", False, "")
                    End If
                End If

            Else
                ' A non-zero return from getCodeDetails, including a database with no TimeCode
                ' rows, skips all time-code checks and records error -9 instead.
                oEx.SetError(-9, "Error: getCodeDetails", False, "")
            End If

            'Validate worklocation and workcode
            Me.ValidateWorkLocAndCode()

        Catch ex As Exception
            ValidateMe = False
            oEx.CopyError(ex, True)
        Finally
            ' The local errors are merged into mCPEx before the HasError test below, so that test
            ' sees both these checks and anything mCPEx already held.
            Me.mCPEx.CopyError(oEx, False)
            Me.mCPEx.WriteLogs(False)
            oEx.Dispose()
        End Try

        If Me.mCPEx.HasError Then
            ValidateMe = False
        Else
            ValidateMe = True
        End If
    End Function

    ''' <summary>
    ''' Reads the caption, Mandatory flag and UnUsed value for TimeCode1 to TimeCode3 from
    ''' TitleDefinition and hands them back through the ByRef parameters. It returns 0 only when the
    ''' query returns at least one row and -1 otherwise. A code with no row leaves its outputs
    ''' untouched; in ValidateMe's array they stay Nothing, which CBool reads as False.
    ''' </summary>
    Private Function getCodeDetails(ByRef sCode1Caption As String, ByRef sCode2Caption As String, ByRef sCode3Caption As String,
                                    ByRef bCode1Mandatory As Boolean, ByRef bCode2Mandatory As Boolean,
                                    ByRef bCode3Mandatory As Boolean, ByRef bCode1Used As Boolean, ByRef bCode2Used As Boolean,
                                    ByRef bCode3Used As Boolean) As Integer
        Dim oEx As ApiException = Me.mCPEx.Clone()
        oEx.SetSource(New StackFrame())

        Try
            getCodeDetails = -1
            Me.validateConnection()

            Dim oDS As DataSet = Nothing
            Dim oDB As DBAccess = Nothing
            Dim sSQL As String
            Dim oParams As New ArrayList
            Dim s(2, 2) As Object
            Dim bISITDEnabled As Boolean = False

            ' The company profile byte is turned into text and compared with 1 under VB's loose
            ' comparison, so a profile value of 1 turns on the flag passed to F_GetCaption.
            If CStr(CByte(Me.mCPCon.ServerSettings.CompanyProfile)) = 1 Then
                bISITDEnabled = True
            End If


            oDB = New DBAccess(mCPCon.ConnectionString, "SqlClient")
            sSQL = "" & _
            "SELECT DISTINCT TD.TitleDefinitionType, TD.Item, dbo.F_GetCaption(?,TD.TitleDefinitionType,TD.Item,?) AS Caption, T.Mandatory, T.UnUsed " & _
            "FROM TitleDefinitionDescription TD WITH (NOLOCK) , TitleDefinition T WITH (NOLOCK)  " & _
            "WHERE TD.Item = T.Item AND TD.TitleDefinitionType = T.TitleDefinitionType AND TD.TitleDefinitionType = ?"
            ' The language for captions is fixed to "E", and only TitleDefinitionType "TimeCode"
            ' rows are read.
            oParams.Add(New CPDBParameter("@Language", DbType.String, "E"))
            oParams.Add(New CPDBParameter("@ITDFlag", DbType.Boolean, bISITDEnabled))
            oParams.Add(New CPDBParameter("@TitleDefinitionType", DbType.String, "TimeCode"))
            oDS = oDB.ExecuteDataSet(sSQL, oParams, CommandType.Text, MissingSchemaAction.Add, 0)
            If oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows.Count > 0 Then
                Dim lRowCount As Integer
                Dim lItem As String
                For lRowCount = 0 To oDS.Tables(0).Rows.Count - 1
                    ' Columns are read by position: 1 is Item, 2 Caption, 3 Mandatory and 4
                    ' UnUsed, matching the SELECT order. Reordering the query would shift every
                    ' assignment. Items other than the three codes are ignored.
                    lItem = CStr(oDS.Tables(0).Rows(lRowCount).Item(1))
                    Select Case lItem
                        Case "TimeCode1"
                            sCode1Caption = oDS.Tables(0).Rows(lRowCount).Item(2)
                            bCode1Mandatory = oDS.Tables(0).Rows(lRowCount).Item(3)
                            bCode1Used = oDS.Tables(0).Rows(lRowCount).Item(4)
                        Case "TimeCode2"
                            sCode2Caption = oDS.Tables(0).Rows(lRowCount).Item(2)
                            bCode2Mandatory = oDS.Tables(0).Rows(lRowCount).Item(3)
                            bCode2Used = oDS.Tables(0).Rows(lRowCount).Item(4)
                        Case "TimeCode3"
                            sCode3Caption = oDS.Tables(0).Rows(lRowCount).Item(2)
                            bCode3Mandatory = oDS.Tables(0).Rows(lRowCount).Item(3)
                            bCode3Used = oDS.Tables(0).Rows(lRowCount).Item(4)
                    End Select
                Next
                getCodeDetails = 0
            End If

            If oDB IsNot Nothing Then oDB.ReleaseObjects()
            oParams = Nothing
            If oDS IsNot Nothing Then
                oDS.Dispose()
                oDS = Nothing
            End If

        Catch ex As Exception
            getCodeDetails = -1
            oEx.CopyError(ex, True)
        Finally
            If oEx.HasError Then oEx.WriteLogs(False)
            oEx.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Builds a readable change log by loading the stored copy into a new instance and comparing it
    ''' with this one. Regular or overtime hours show "Adjusted by" the current adjustment when the
    ''' adjusted value also changed, and "From x to y" otherwise. For example, regular hours 8
    ''' changed to 6 with the same adjustment gives "Regular Hours: From 8 to 6".
    ''' </summary>
    Private Function getChanges() As String
        Dim oEx As ApiException = Me.mCPEx.Clone()
        oEx.SetSource(New StackFrame())

        Dim sChangeHistory As String

        Try
            Dim objOriginal As New ApiRequestTime
            sChangeHistory = String.Empty
            objOriginal.CPConnection = Me.mCPCon
            ' GetById fills the new instance in place and returns a code. A failed load leaves it
            ' holding initial() defaults, so the comparison then runs against those defaults.
            objOriginal.GetById(Me.RequestTimeId)
            If objOriginal IsNot Nothing Then
                With objOriginal
                    'Detect difference in Regular Hours
                    If .RegularHours <> Me.RegularHours Then
                        If .AdjustedRegularHours <> Me.AdjustedRegularHours Then
                            sChangeHistory = "Regular Hours: Adjusted by " & Me.AdjustedRegularHours & ControlChars.Lf
                        Else
                            sChangeHistory = "Regular Hours: From " & .RegularHours & " to " & Me.RegularHours & ControlChars.Lf
                        End If
                    End If

                    'Detect difference in Overtime Hours
                    If .OvertimeHours <> Me.OvertimeHours Then
                        If .AdjustedOvertimeHours <> Me.AdjustedOvertimeHours Then
                            sChangeHistory = sChangeHistory & "Overtime Hours: Adjusted by " & Me.AdjustedOvertimeHours & ControlChars.Lf
                        Else
                            sChangeHistory = sChangeHistory & "Overtime Hours: From " & .OvertimeHours & " to " & Me.OvertimeHours & ControlChars.Lf
                        End If
                    End If

                    'Detect difference in Description
                    If Not .Description = Me.Description Then
                        sChangeHistory = sChangeHistory & "Description: From " & .Description & " to " & Me.Description & ControlChars.Lf
                    End If

                    'Detect difference in WorkLoactionGroup
                    If Me.WorkLocationGroup.Id.Equals(_NullId) = False Then
                        If Not .WorkLocationGroup.Id = Me.WorkLocationGroup.Id Then
                            sChangeHistory = sChangeHistory & "Work Location Group: From " & .WorkLocationGroup.Id & " to " & Me.WorkLocationGroup.Id & ControlChars.Lf
                        End If
                    End If

                    'Detect difference in WorkLocation
                    If Me.WorkLocation.Id.Equals(_NullId) = False Then
                        If Not .WorkLocation.Id = Me.WorkLocation.Id Then
                            sChangeHistory = sChangeHistory & "Work Location: From " & .WorkLocation.Id & " to " & Me.WorkLocation.Id & ControlChars.Lf
                        End If
                    End If

                    'Detect difference in WorkCodeCategory
                    If Me.WorkCodeCategory.Id.Equals(_NullId) = False Then
                        If Not .WorkCodeCategory.Id = Me.WorkCodeCategory.Id Then
                            sChangeHistory = sChangeHistory & "Work Code Category: From " & .WorkCodeCategory.Id & " to " & Me.WorkCodeCategory.Id & ControlChars.Lf
                        End If
                    End If

                    'Detect difference in WorkCode
                    If Me.WorkCode.Id.Equals(_NullId) = False Then
                        If Not .WorkCode.Id = Me.WorkCode.Id Then
                            sChangeHistory = sChangeHistory & "Work Code: From " & .WorkCode.Id & " to " & Me.WorkCode.Id
                        End If
                    End If
                End With
            End If

            objOriginal = Nothing

            Return sChangeHistory

        Catch ex As Exception
            getChanges = String.Empty
            oEx.CopyError(ex, False)
        Finally
            If oEx.HasError Then oEx.WriteLogs(False)
            oEx.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes audit rows to TimeAudit for one request time and returns 0 when all inserts run, -1
    ''' on any exception. When the lookup of an existing audit row yields an empty id string, a
    ''' "Initially created." row is written first, and the update row is then dated one second later
    ''' so it sorts after it.
    ''' </summary>
    Private Function updateTimeHistory(ByVal sRequestTimeId As String _
                                        , ByVal sResourceId As String _
                                        , ByVal sHistoryComment As String _
                                        , ByVal sTrace As String _
                                        , ByVal sCreatedBy As String _
                                        , ByVal dtCreatedOn As Date, ByVal sUpdatedBy As String) As Integer
        Dim oEx As ApiException = Me.mCPEx.Clone()
        oEx.SetSource(New StackFrame())

        Try
            updateTimeHistory = -1

            Dim sSQL As String
            Dim oParams As New ArrayList
            Dim sTraceArray(1) As Object
            Dim sDetailsArray(1) As Object
            Dim dtCreatedOnArray(1) As Object
            Dim m As Integer = 0
            Dim oDB As New DBAccess(Me.mCPCon.ConnectionString, "SqlClient")

            sSQL = "SELECT TimeAuditId FROM TimeAudit WITH (NOLOCK) WHERE TimeId = ?"
            oParams.Add(New CPDBParameter("@TimeId", DbType.Guid, COMUtility.String2Guid(sRequestTimeId, False)))
            Dim oTimeAuditIdObj As Object = oDB.ExecuteScalar(sSQL, oParams, CommandType.Text, 0)
            Dim oTimeAuditId As Guid
            ' ExecuteScalar returns Nothing when no audit row matches; that case becomes a new
            ' Guid before being turned into text for the emptiness test below.
            If oTimeAuditIdObj Is Nothing Then
                oTimeAuditId = New Guid
            Else
                oTimeAuditId = CType(oTimeAuditIdObj, Guid)
            End If

            If COMUtility.Guid2String(oTimeAuditId).Length = 0 Then
                sTraceArray(m) = "Created by: " & sCreatedBy & ControlChars.Lf & "Created on: " & dtCreatedOn & ControlChars.Lf
                sDetailsArray(m) = "Initially created."
                dtCreatedOnArray(m) = Now()
                m += 1
            End If

            sTraceArray(m) = "Updated by: " & sUpdatedBy & ControlChars.Lf & sTrace
            sDetailsArray(m) = sHistoryComment
            ' Adding one second to Now keeps the update row's timestamp after the creation row
            ' written in the same call.
            dtCreatedOnArray(m) = DateAdd(DateInterval.Second, 1, Now())

            ' The loop's upper bound is evaluated once from the m reached above, so it runs 0..0
            ' for one row or 0..1 for two. Each pass rebuilds the parameter list because
            ' ExecuteNonQuery takes the whole list.
            For m = 0 To m
                oParams = Nothing
                oParams = New ArrayList
                sSQL = "INSERT INTO TimeAudit(TimeAuditId, TimeId, Trace, Details, CreatedOn, CreatedBy) VALUES(NEWID(), ?, ?, ?, ?, ?)"
                oParams.Add(New CPDBParameter("@TimeId", DbType.Guid, COMUtility.String2Guid(sRequestTimeId, False)))
                oParams.Add(New CPDBParameter("@Trace", DbType.String, sTraceArray(m)))
                oParams.Add(New CPDBParameter("@Details", DbType.String, sDetailsArray(m)))
                oParams.Add(New CPDBParameter("@CreatedOn", DbType.DateTime, CDate(dtCreatedOnArray(m))))
                ' The CreatedBy column of each audit row receives sResourceId; sCreatedBy and
                ' sUpdatedBy appear only inside the Trace text.
                oParams.Add(New CPDBParameter("@CreatedBy", DbType.Guid, COMUtility.String2Guid(sResourceId, False)))
                oDB.ExecuteNonQuery(sSQL, oParams, CommandType.Text, 0)
            Next

            updateTimeHistory = 0

            oParams = Nothing
            If oDB IsNot Nothing Then oDB.ReleaseObjects()
        Catch ex As Exception
            updateTimeHistory = -1
            oEx.CopyError(ex, False)
        Finally
            If oEx.HasError Then oEx.WriteLogs(False)
            oEx.Dispose()
        End Try

    End Function

    Private Function checkFeature(ByVal sResourceId As String, ByVal sFeatureCode As String) As Boolean
        Dim oEx As ApiException = Me.mCPEx.Clone()
        oEx.SetSource(New StackFrame())

        Try
            checkFeature = False

            'Using this stored procedure because I did not copy the CPFeatures class to CysaLia project.
            Dim oDB As New DBAccess(Me.mCPCon.ConnectionString, "SqlClient")
            Dim oParams As New ArrayList
            Dim sSP As String = "FindResourceFeature"
            Dim sFeaturesFound As Boolean
            oParams.Add(New CPDBParameter("@resourceid", DbType.Guid, COMUtility.String2Guid(sResourceId, False)))
            oParams.Add(New CPDBParameter("@featurecode", DbType.String, sFeatureCode))
            oParams.Add(New CPDBParameter("@found", DbType.Boolean, sFeaturesFound, ParameterDirection.Output))
            Dim oOutputParam As Hashtable = oDB.ExecuteSPWithOutputValue(sSP, oParams, CommandType.StoredProcedure, 0)
            If Not oOutputParam Is Nothing AndAlso oOutputParam.ContainsKey("@found") Then
                checkFeature = CBool(oOutputParam.Item("@found"))
            End If
            oParams = Nothing

            oDB.ReleaseObjects()

        Catch ex As Exception
            checkFeature = False
            oEx.CopyError(ex, False)
        Finally
            If oEx.HasError Then oEx.WriteLogs(False)
            oEx.Dispose()
        End Try
    End Function

    Private Function validateCutoffDate(ByVal sBillingOfficeId As String, ByVal sResourceID As String, ByVal sRecordType As String, ByVal dDate As DateTime) As DataSet
        Dim oEx As ApiException = Me.mCPEx.Clone()
        oEx.SetSource(New StackFrame())

        Try
            validateCutoffDate = Nothing
            Dim sSP As String
            Dim oParams As New ArrayList
            Me.validateConnection()

            Using oDBO As New DBAccess(mCPCon.ConnectionString, "SqlClient")
                sSP = "Fin_GetClosedPeriodDate"
                oParams.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, COMUtility.String2Guid(sBillingOfficeId, False)))
                oParams.Add(New CPDBParameter("@ResourceID", DbType.Guid, COMUtility.String2Guid(sResourceID, False)))
                oParams.Add(New CPDBParameter("@RecordType", DbType.String, sRecordType))
                oParams.Add(New CPDBParameter("@Date", DbType.DateTime, dDate))
                oParams.Add(New CPDBParameter("@Type", DbType.Int16, 2))
                validateCutoffDate = oDBO.ExecuteDataSet(sSP, oParams, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)
            End Using
            oParams = Nothing

        Catch ex As Exception
            validateCutoffDate = Nothing
            oEx.CopyError(ex, False)
        Finally
            If oEx.HasError Then oEx.WriteLogs(False)
            oEx.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Moves an end date that sits exactly at midnight to 23:59:59 of the same day, through the
    ''' ByRef argument, so BETWEEN queries include that whole last day. A date with any non-zero
    ''' hour, minute or second is left alone. The function's return value is not set; callers rely
    ''' on the ByRef change.
    ''' </summary>
    Private Function fillDefaultTime(ByRef dt As DateTime) As DateTime
        Dim oEx As ApiException = Me.mCPEx.Clone()
        oEx.SetSource(New StackFrame())
        Try
            If dt.Hour + dt.Minute + dt.Second <= 0 Then
                ' DateSerial and TimeSerial are joined as text and converted back to a DateTime on
                ' assignment, so the result depends on that string round trip.
                dt = DateSerial(dt.Year, dt.Month, dt.Day) & " " _
                & TimeSerial(23, 59, 59)
            End If
        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            If oEx.HasError Then oEx.WriteLogs(False)
            oEx.Dispose()
        End Try
    End Function

#End Region

#Region "EntityLayer"
    ''' <summary>
    ''' Copies this wrapper's values into _oRequestTime, which the caller must assign first.
    ''' Identity and start fields are written only on Add, because an existing record's resource,
    ''' request and date come from the stored entity; hours, codes, description and work fields are
    ''' written on both paths.
    ''' </summary>
    Private Sub PopulateRequestTimeEntity()
        Dim oEx As ApiException = Me.mCPEx.Clone()
        Dim oSource As New StackFrame
        Try
            oEx.SetSource(oSource)
            oSource = Nothing
            Dim oRequestTime As RequestTimeEntity = Me._oRequestTime
            oRequestTime.ExternalClient = True
            oRequestTime.SetMetaDataCheck(Me.BypassMetadataCheck)
            oRequestTime.PNDUnitType = "H"

            If Me.mAction = CPObjectAction.Add Then
                oRequestTime.ResourceID = New Guid(Me.Resource.Id)
                ' The booking user is always the connection's user, whatever BookedByResource
                ' holds.
                oRequestTime.BookedByID = New Nullable(Of Guid)(New Guid(Me.mCPCon.AlbezoUserId))
                oRequestTime.RequestTimeId = New Guid(Me.RequestTimeId)
                oRequestTime.RequestId = COMUtility.Empty2IdentityFieldNullable(Me.Request.Id)
                oRequestTime.StartTime = Me.StartTime
                oRequestTime.AdjustmentStatus = Me.AdjustmentStatus
                oRequestTime.NegativeTimeStatus = Me.AdjustmentTimeStatus
            End If

            oRequestTime.PNDHRegularTime = New Nullable(Of Decimal)(CDec(Me.RegularHours))
            oRequestTime.PNDHOverTime = New Nullable(Of Decimal)(CDec(Me.OvertimeHours))

            ' A time code still at the null-id text is skipped, so on Update the entity keeps its
            ' stored code. Any other value, including an empty one, goes through
            ' Empty2IdentityFieldNullable.
            If Me.TimeCode1.Id <> Me._NullId Then oRequestTime.TimeCode1Id = COMUtility.Empty2IdentityFieldNullable(Me.TimeCode1.Id)
            If Me.TimeCode2.Id <> Me._NullId Then oRequestTime.TimeCode2Id = COMUtility.Empty2IdentityFieldNullable(Me.TimeCode2.Id)
            If Me.TimeCode3.Id <> Me._NullId Then oRequestTime.TimeCode3Id = COMUtility.Empty2IdentityFieldNullable(Me.TimeCode3.Id)
            oRequestTime.Description = Me.Description
            If COMUtility.DBNull2Nothing(Me.TimeZone) IsNot Nothing Then oRequestTime.TimeZone = Me.TimeZone.Id
            ' A non-empty parent must be Guid text; New Guid throws otherwise, and the handler
            ' below records that as an error.
            If Me.AdjustmentTimeParent <> String.Empty Then oRequestTime.NegativeTimeParent = New Guid(Me.AdjustmentTimeParent)

            oRequestTime.WorkLocationGroupId = COMUtility.Empty2IdentityFieldNullable(Me.WorkLocationGroup.Id)
            oRequestTime.WorkLocationId = COMUtility.Empty2IdentityFieldNullable(Me.WorkLocation.Id)
            oRequestTime.WorkcodeCategoryId = COMUtility.Empty2IdentityFieldNullable(Me.WorkCodeCategory.Id)
            oRequestTime.WorkCodeId = COMUtility.Empty2IdentityFieldNullable(Me.WorkCode.Id)
            oRequestTime.ByPassLagDayCheck = Me.ByPassLagDayCheck

            ' Fed-audit status is fetched again from the current request, and only a Change under
            ' fed audit copies HistoryComments into the entity's Comments.
            Me.IsFedAudit()
            If Me.mAction = CPObjectAction.Change AndAlso Me._bFedAudit Then
                oRequestTime.Comments = Me.HistoryComments
            End If

            ' Clearing the local alias does not release _oRequestTime; the caller still saves
            ' through that field.
            oRequestTime = Nothing
        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(oEx, False)
            Me.mCPEx.WriteLogs(False)
            oEx.Dispose()
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Loads this instance from request-time XML and returns 0 when the body completes, -9 or the
    ''' last set code otherwise. The order matters: internal ids are looked up from the raw XML
    ''' before the XML is mapped onto properties, and are applied after it, so resolved ids override
    ''' whatever the mapping put in the same fields.
    ''' </summary>
    Private Function SetPropertiesByXML(ByVal sXML As String _
                                , Optional ByVal bNotInitialize As Boolean = True) As Integer
        Dim oEx As ApiException = Me.mCPEx.Clone()
        Dim oSource As New StackFrame
        Dim myXMLDoc As XElement
        Dim sRequestTimeId As String = String.Empty
        Dim iCode As Integer = -9
        Dim dsInternalIds As DataSet = Nothing

        Try
            oEx.SetSource(oSource)
            oSource = Nothing

            'cleanup the extra "/root" after calling getById()
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If

            myXMLDoc = XElement.Parse(COMUtility.CleanXMLString(sXML))

            ' The lookup runs before initial() and before the XML mapping, so it uses whatever
            ' Resource id this instance holds at this point.
            dsInternalIds = Me.GetInternalIds(sXML)

            If bNotInitialize = False Then initial()

            ' For updates the id comes from the requesttimeid element, or else from this instance.
            ' It must be a valid id and exist; Exists also writes the id into RequestTimeId as a
            ' side effect.
            If myXMLDoc IsNot Nothing AndAlso Me._Action = CPObjectAction.Change Then
                If myXMLDoc.Element("requesttimeid") IsNot Nothing Then
                    sRequestTimeId = myXMLDoc.Element("requesttimeid").Value
                End If

                If Trim(sRequestTimeId).Length = 0 Then
                    sRequestTimeId = Me.RequestTimeId
                End If

                If sRequestTimeId.Length > 0 Then
                    If COMUtility.IsValidId(sRequestTimeId, False) = False Then
                        iCode = -7
                        oEx.SetError(iCode, "Invalid RequestTimeId.", True, "")
                    Else
                        If False = Me.Exists(sRequestTimeId) Then
                            iCode = -10
                            oEx.SetError(iCode, "The request time record cannot be found.", True, "")
                        End If
                        Me.RequestTimeId = sRequestTimeId
                    End If

                End If

            End If
            ' The XElement is converted to a DOM node because xmlNodeToEntity takes an XmlNode.
            Me.xmlNodeToEntity(New XmlDocument().ReadNode(myXMLDoc.CreateReader), False)

            ' bypassmetadatacheck accepts either a number or the words "Disable" or "Enable". The
            ' element is removed after reading, and its absence resets the setting to 0.
            If Not myXMLDoc.Element("bypassmetadatacheck") Is Nothing Then
                Dim sBypassMetadataCheck As String = String.Empty
                Dim bisBypassMetadataCheckNumeric As Boolean = True
                sBypassMetadataCheck = myXMLDoc.Element("bypassmetadatacheck").Value
                If Not IsNumeric(sBypassMetadataCheck) Then
                    bisBypassMetadataCheckNumeric = False
                End If
                Me.BypassMetadataCheck = Me.BypassMetadataCheckConvert(sBypassMetadataCheck, bisBypassMetadataCheckNumeric)
                myXMLDoc.Element("bypassmetadatacheck").Remove()
            Else
                Me.BypassMetadataCheck = 0
            End If

            'Set pk fields: Request, Resource, Worklocationgroup, workcodecategory, worklocaiton, workcode, timecode1, timecode2, timecode3, timezone.
            Me.SetInternalIds(dsInternalIds)
            ' If the mapping emptied RequestTimeId on an update, the id found earlier is restored
            ' so Update targets the right record.
            If Me._Action = CPObjectAction.Change AndAlso Len(Me.RequestTimeId) = 0 Then
                Me.RequestTimeId = sRequestTimeId
            End If

            iCode = 0
        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(oEx, False)
            Me.mCPEx.WriteLogs(False)
            oEx.Dispose()
            myXMLDoc = Nothing
        End Try
        SetPropertiesByXML = iCode
    End Function

    ''' <summary>
    ''' Gathers the lookup fields of each reference element into one &lt;root&gt; of &lt;r&gt;
    ''' nodes, each tagged with a fieldindex 1 to 10. It sends that XML with the resource id to
    ''' API_GetIdsForRequestTime and returns the dataset, or Nothing when no node qualified or the
    ''' call failed.
    ''' </summary>
    Private Function GetInternalIds(ByVal sXML As String) As DataSet
        Dim oSource As New StackFrame
        Dim oEx As ApiException = Me.mCPEx.Clone()
        Dim xmlParent As XElement, xmlNodeItem As XElement, oNode As XElement 'for root
        Dim oLookup As ApiLookup = Nothing
        Dim oParams As ArrayList
        Dim dsInternalIds As DataSet = Nothing
        Dim sTagName As String = String.Empty
        Dim sLogicalKey As String = String.Empty

        Try
            oEx.SetSource(oSource)
            oSource = Nothing

            xmlParent = XElement.Parse("<root></root>")
            Dim myXMLDoc As XElement = XElement.Parse(COMUtility.CleanXMLString(sXML))

            If Not myXMLDoc Is Nothing Then
                '=================Start Resource Node================================================================
                xmlNodeItem = myXMLDoc.Element("resource")
                If Not xmlNodeItem Is Nothing Then
                    sTagName = xmlNodeItem.Name.ToString
                    sLogicalKey = String.Empty
                    'INC0044999-AutoUpdate Issue_Fixed_29/04/2016-Start
                    If Not myXMLDoc.Element("additionalinfo") Is Nothing AndAlso Not myXMLDoc.Element("additionalinfo").Element("pkfields") Is Nothing AndAlso Not myXMLDoc.Element("additionalinfo").Element("pkfields").Element("resource") Is Nothing Then
                        sLogicalKey = myXMLDoc.Element("additionalinfo").Element("pkfields").Element("resource").Value
                    End If
                    'INC0044999-AutoUpdate Issue_Fixed_29/04/2016-End
                    If sLogicalKey <> "" Then
                        sTagName = sTagName & "." & sLogicalKey
                    End If
                    If xmlNodeItem.NodeType = XmlNodeType.Element Then
                        oNode = New XElement("r")
                        ' setElement fills attributes only when the element carries usable lookup
                        ' values; a node without attributes is not sent.
                        Me.setElement(oNode, xmlNodeItem, "1", sTagName)
                        If oNode.HasAttributes Then
                            xmlParent.Add(oNode)
                        ElseIf Me._Action = CPObjectAction.Add And Me.Resource.Id.Length = 0 Then
                            Me.Resource.Id = mCPCon.AlbezoUserId
                        End If

                    End If
                ElseIf Me._Action = CPObjectAction.Add And Me.Resource.Id.Length = 0 Then
                    Me.Resource.Id = mCPCon.AlbezoUserId
                End If
                '=================End Resource Node================================================================

                '=================Start Request Node================================================================
                xmlNodeItem = myXMLDoc.Element("request")
                If Not xmlNodeItem Is Nothing Then
                    sTagName = xmlNodeItem.Name.ToString
                    'INC0044999-AutoUpdate Issue_Fixed_29/04/2016-Start
                    sLogicalKey = String.Empty
                    If Not myXMLDoc.Element("additionalinfo") Is Nothing AndAlso Not myXMLDoc.Element("additionalinfo").Element("pkfields") Is Nothing AndAlso Not myXMLDoc.Element("additionalinfo").Element("pkfields").Element("request") Is Nothing Then
                        sLogicalKey = myXMLDoc.Element("additionalinfo").Element("pkfields").Element("request").Value
                    End If
                    'INC0044999-AutoUpdate Issue_Fixed_29/04/2016-End

                    If sLogicalKey <> "" Then
                        sTagName = sTagName & "." & sLogicalKey
                    End If

                    If xmlNodeItem.NodeType = XmlNodeType.Element Then
                        oNode = New XElement("r")
                        Me.setElement(oNode, xmlNodeItem, "2", sTagName)
                        If oNode.HasAttributes Then
                            xmlParent.Add(oNode)
                        End If
                    End If
                End If
                '=================End Request Node================================================================

                '=========================================== Worklocationgroup
                xmlNodeItem = myXMLDoc.Element("worklocationgroup")
                ' The remaining references are looked up by their own tag name with no logical-key
                ' suffix; the fieldindex values keep each row distinct.
                If Not xmlNodeItem Is Nothing Then
                    oNode = New XElement("r")
                    Me.setElement(oNode, xmlNodeItem, "3", "")
                    If oNode.HasAttributes Then
                        xmlParent.Add(oNode)
                    End If
                End If
                '===============================Workcodecategory
                xmlNodeItem = myXMLDoc.Element("workcodecategory")
                If Not xmlNodeItem Is Nothing Then
                    oNode = New XElement("r")
                    Me.setElement(oNode, xmlNodeItem, "4", "")
                    If oNode.HasAttributes Then
                        xmlParent.Add(oNode)
                    End If
                End If
                '===================================WorkLocation
                xmlNodeItem = myXMLDoc.Element("worklocation")
                If Not xmlNodeItem Is Nothing Then
                    oNode = New XElement("r")
                    Me.setElement(oNode, xmlNodeItem, "5", "")
                    If oNode.HasAttributes Then
                        xmlParent.Add(oNode)
                    End If
                End If
                '=============================================WorkCode
                xmlNodeItem = myXMLDoc.Element("workcode")
                If Not xmlNodeItem Is Nothing Then
                    oNode = New XElement("r")
                    Me.setElement(oNode, xmlNodeItem, "6", "")
                    If oNode.HasAttributes Then
                        xmlParent.Add(oNode)
                    End If
                End If
                '========================================timecode1
                xmlNodeItem = myXMLDoc.Element("timecode1")
                If Not xmlNodeItem Is Nothing Then
                    oNode = New XElement("r")
                    Me.setElement(oNode, xmlNodeItem, "7", "")
                    If oNode.HasAttributes Then
                        xmlParent.Add(oNode)
                    End If
                End If
                '===================================================timecode2
                xmlNodeItem = myXMLDoc.Element("timecode2")
                If Not xmlNodeItem Is Nothing Then
                    oNode = New XElement("r")
                    Me.setElement(oNode, xmlNodeItem, "8", "")
                    If oNode.HasAttributes Then
                        xmlParent.Add(oNode)
                    End If
                End If
                '=================================================================timecode3
                xmlNodeItem = myXMLDoc.Element("timecode3")
                If Not xmlNodeItem Is Nothing Then
                    oNode = New XElement("r")
                    Me.setElement(oNode, xmlNodeItem, "9", "")
                    If oNode.HasAttributes Then
                        xmlParent.Add(oNode)
                    End If
                End If
                '===========================================================timezone
                xmlNodeItem = myXMLDoc.Element("timezone")
                If Not xmlNodeItem Is Nothing Then
                    oNode = New XElement("r")
                    Me.setElement(oNode, xmlNodeItem, "10", "")
                    If oNode.HasAttributes Then
                        xmlParent.Add(oNode)
                    End If
                End If

            End If

            If xmlParent.HasElements Then
                oLookup = New ApiLookup
                oLookup.CPConnection = Me.mCPCon
                oParams = New ArrayList
                oParams.Add(New CPDBParameter("@XMLString", DbType.String, xmlParent.ToString))
                ' The procedure is given the null-id text when no resource is known yet.
                If Trim(Me.Resource.Id).Length = 0 Then
                    oParams.Add(New CPDBParameter("@ResourceId", DbType.String, Me._NullId))
                Else
                    oParams.Add(New CPDBParameter("@ResourceId", DbType.String, Me.Resource.Id))
                End If

                dsInternalIds = oLookup.executeDataSet("API_GetIdsForRequestTime", oParams, CommandType.StoredProcedure)
            End If
        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(oEx, False)
            Me.mCPEx.WriteLogs(False)
            oEx.Dispose()
            If oLookup IsNot Nothing Then oLookup = Nothing
        End Try
        Return dsInternalIds
    End Function

    ''' <summary>
    ''' Applies the ids returned by the lookup. Each row's tagname is lower-cased and cut at the
    ''' first dot, so "request.userdefinedid" becomes "request". The marker "multirow" warns -11 for
    ''' duplicates and "norow" warns -10 for no match; in both cases the property keeps its value.
    ''' </summary>
    Private Sub SetInternalIds(ByVal dsIds As DataSet)
        Dim oEx As ApiException = Me.mCPEx.Clone()
        Dim sId As String = String.Empty
        Dim sTagName As String = String.Empty

        Try
            If dsIds IsNot Nothing Then
                If dsIds.Tables.Count > 0 Then
                    If dsIds.Tables(0).Rows.Count > 0 Then
                        Dim n As Int16
                        For n = 0 To CShort(dsIds.Tables(0).Rows.Count - 1)
                            sTagName = dsIds.Tables(0).Rows(n).Item("tagname").ToString.ToLower
                            sTagName = sTagName.Split("."c)(0)
                            sId = dsIds.Tables(0).Rows(n).Item("id").ToString

                            If sId = "multirow" Then
                                oEx.SetWarnings(-11, "Can't get internal id for [" & sTagName & "] because duplicate name/userdefinedid exists in Albezo")
                            ElseIf sId = "norow" Then
                                oEx.SetWarnings(-10, "Can't get internal id for [" & sTagName & "] because name/userdefinedid doesn't exist in Albezo")
                            Else
                                Select Case sTagName
                                    Case "resource"
                                        ' An empty resource id is an error, but it is still
                                        ' assigned, so Resource.Id ends empty.
                                        If sId = "" Then
                                            oEx.SetError(-13, "[Resource.Id]" & ". Can't get unique internal id for [" & sTagName & "].", True, "")
                                        End If
                                        Me.Resource.Id = sId

                                    Case "request"
                                        Me.Request.Id = sId
                                    Case "timecode1"
                                        Me.TimeCode1.Id = sId
                                    Case "timecode2"
                                        Me.TimeCode2.Id = sId
                                    Case "timecode3"
                                        Me.TimeCode3.Id = sId
                                    Case "worklocationgroup"
                                        Me.WorkLocationGroup.Id = sId
                                    Case "worklocation"
                                        Me.WorkLocation.Id = sId
                                    Case "workcodecategory"
                                        Me.WorkCodeCategory.Id = sId
                                    Case "workcode"
                                        Me.WorkCode.Id = sId
                                    Case "timezone"
                                        Me.TimeZone.Id = sId
                                End Select

                            End If
                        Next n

                    End If
                End If
            End If
        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(oEx, False)
            Me.mCPEx.WriteLogs(False)
            oEx.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Reads id, name, firstname, lastname and userdefinedid from one reference element and, when
    ''' they give something to look up, copies them as attributes onto oNode. A supplied id ends
    ''' processing for every tag except those containing request, worklocationgroup or
    ''' workcodecategory; a resource id is checked and taken directly.
    ''' </summary>
    Private Sub setElement(ByRef oNode As XElement _
                          , ByVal xmlNodeItem As XElement _
                          , ByVal sFieldIndex As String _
                          , Optional ByVal sTagName As String = "")

        Dim oEx As ApiException = Me.mCPEx.Clone()
        Dim sId As String = String.Empty
        Dim sNameV As String = String.Empty
        Dim sFirstName As String = String.Empty
        Dim sLastName As String = String.Empty
        Dim sUserDefinedId As String = String.Empty
        Dim bisTagnameAssigned As Boolean

        Try
            If Not xmlNodeItem.Element("id") Is Nothing Then sId = Trim$(xmlNodeItem.Element("id").Value)
            If Not xmlNodeItem.Element("name") Is Nothing Then sNameV = Trim$(xmlNodeItem.Element("name").Value)
            If Not xmlNodeItem.Element("firstname") Is Nothing Then sFirstName = Trim$(xmlNodeItem.Element("firstname").Value)
            If Not xmlNodeItem.Element("lastname") Is Nothing Then sLastName = Trim$(xmlNodeItem.Element("lastname").Value)
            If Not xmlNodeItem.Element("userdefinedid") Is Nothing Then sUserDefinedId = Trim$(xmlNodeItem.Element("userdefinedid").Value)

            If sTagName = "" Then sTagName = xmlNodeItem.Name.ToString

            If sId.Length > 0 Then
                If sTagName.ToLower = "resource" Then
                    If COMUtility.IsValidId(sId, False) Then
                        Me.Resource.Id = sId
                    Else
                        oEx.SetError(-13, "[Resource.Id]", True, "")
                    End If
                End If
                ' IndexOf matches substrings, so suffixed tags such as "request.userdefinedid" and
                ' "worklocationgroup" both qualify. "worklocation" and "workcode" alone do not,
                ' and their supplied ids send nothing to the lookup.
                If sTagName.IndexOf("request") <> -1 Or sTagName.IndexOf("worklocationgroup") <> -1 Or sTagName.IndexOf("workcodecategory") <> -1 Then
                    If COMUtility.IsValidId(sId, False) = False Then
                        oEx.SetError(-13, "[" & sTagName & ".Id]", True, "")
                    End If
                    bisTagnameAssigned = True
                Else
                    ' Exit Sub inside Try still runs the Finally block, so the local errors are
                    ' merged into mCPEx.
                    Exit Sub
                End If

            End If

            ' A lookup row is written when there is a name, a user-defined id, both first and last
            ' names, or a qualifying id; one name part alone is not enough.
            If sNameV.Length > 0 Or sUserDefinedId.Length > 0 Or (sFirstName.Length > 0 And sLastName.Length > 0) Or bisTagnameAssigned = True Then
                oNode.SetAttributeValue("tagname", sTagName)
                oNode.SetAttributeValue("id", sId)
                oNode.SetAttributeValue("name", sNameV)
                oNode.SetAttributeValue("firstname", sFirstName)
                oNode.SetAttributeValue("lastname", sLastName)
                oNode.SetAttributeValue("userdefinedid", sUserDefinedId)
                oNode.SetAttributeValue("fieldindex", sFieldIndex)
            End If

        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(oEx, False)
            Me.mCPEx.WriteLogs(False)
            oEx.Dispose()
        End Try
    End Sub

    'THRESHOLD++++++++++++START
    Private Function BypassMetadataCheckConvert(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As Albezo.Base.UIBase.CPMetadataCheck
        ' Numeric input is compared against the enum values, text input against "Disable" or
        ' "Enable" exactly, and anything else yields EvaluateSystemSetting.
        If bisInputNumeric Then
            Select Case CType(oSwitchSetting, String)
                Case CPMetadataCheck.Disable
                    Return CPMetadataCheck.Disable
                Case CPMetadataCheck.Enable
                    Return CPMetadataCheck.Enable
                Case Else
                    Return CPMetadataCheck.EvaluateSystemSetting
            End Select
        Else
            Select Case oSwitchSetting.ToString()
                Case "Disable"
                    Return CPMetadataCheck.Disable
                Case "Enable"
                    Return CPMetadataCheck.Enable
                Case Else
                    Return CPMetadataCheck.EvaluateSystemSetting
            End Select
        End If
    End Function
    'THRESHOLD++++++++++++END

#End Region

#Region "Private Methods to validate work location and code: CreateByXML AND UpdateByXML use it."
    ''' <summary>
    ''' Enforces the engagement's work defaults. When overrides are not allowed the ids are replaced
    ''' by the defaults with warnings -566 to -569; when allowed each id is required and checked by
    ''' TimesheetCommand, where 0 means not found (-13) and 2 means unused. It returns True on every
    ''' path, so callers learn of failures through mCPEx.
    ''' </summary>
    Private Function ValidateWorkLocAndCode() As Boolean
        Dim oEx As ApiException = Me.mCPEx.Clone()
        oEx.SetSource(New StackFrame)
        oEx.SetLogs(CType(8, CPLogLevelType), "Validate request time", "[ValidateWorkLocAndCode]")
        Try
            'get the work location and workcode defaults for the engagement (according to the request)
            Dim lErrCode As Short = Me.GetWorkDefaults()
            If lErrCode <> 0 Then
                oEx.SetError(lErrCode, "Error to get work defaults.", True, "")
            End If

            'check defaults if not allowed to override
            If Not mbAllowRTLocOverride Then
                If Not COMUtility.CompareGuid(Me.WorkLocationGroup.Id, Me.msDefWorkLocationGroupId) Then
                    Me.WorkLocationGroup.Id = Me.msDefWorkLocationGroupId
                    oEx.SetWarnings(-566, "")
                End If
                If Not COMUtility.CompareGuid(Me.WorkLocation.Id, Me.msDefWorkLocationId) Then
                    Me.WorkLocation.Id = Me.msDefWorkLocationId
                    oEx.SetWarnings(-567, "")
                End If
            End If
            If Not mbAllowRTWorkCodeOverride Then
                If Not COMUtility.CompareGuid(Me.WorkCodeCategory.Id, Me.msDefWorkCodeCategoryId) Then
                    Me.WorkCodeCategory.Id = Me.msDefWorkCodeCategoryId
                    oEx.SetWarnings(-568, "")
                End If
                If Not COMUtility.CompareGuid(Me.WorkCode.Id, Me.msDefWorkCodeId) Then
                    Me.WorkCode.Id = Me.msDefWorkCodeId
                    oEx.SetWarnings(-569, "")
                End If
            End If

            Dim iResult As Integer
            'Work location validation
            If mbAllowRTLocOverride Then
                If Len(Me.WorkLocationGroup.Id) = 0 Then
                    lErrCode = -70 'required
                    oEx.SetError(lErrCode, "", True, "")
                End If
                ' New Guid needs valid Resource and Request ids here, and the group id is passed
                ' as the parent when the location itself is checked next.
                iResult = TimesheetCommand.ValidateWorkLocAndCodeForTime(New Guid(Me.Resource.Id), New Guid(Me.Request.Id), _
                                                              "WLG", Guid.Empty, _
                                                              New Guid(Me.WorkLocationGroup.Id), True).OutputNumeric
                If iResult = 0 Then
                    lErrCode = -13
                    oEx.SetError(lErrCode, " the worklocation group id does not exist.", True, "")
                ElseIf iResult = 2 Then
                    lErrCode = -536 'Worklocation UNUSED
                    oEx.SetError(lErrCode, "", True, "")
                End If

                If Len(Me.WorkLocation.Id) = 0 Then
                    lErrCode = -71 'required
                    oEx.SetError(lErrCode, "", True, "")
                End If
                iResult = TimesheetCommand.ValidateWorkLocAndCodeForTime(New Guid(Me.Resource.Id), New Guid(Me.Request.Id), _
                                                              "WL", New Guid(Me.WorkLocationGroup.Id), _
                                                              New Guid(Me.WorkLocation.Id), True).OutputNumeric
                If iResult = 0 Then
                    lErrCode = -13
                    oEx.SetError(lErrCode, " worklocation id does not exist.", True, "")
                ElseIf iResult = 2 Then
                    lErrCode = -537 'Worklocation UNUSED
                    oEx.SetError(lErrCode, "", True, "")
                End If

            End If

            'workcode validation
            If mbAllowRTWorkCodeOverride Then
                If Len(Me.WorkCodeCategory.Id) = 0 Then
                    lErrCode = -72 'required
                    oEx.SetError(lErrCode, "", True, "")
                End If
                ' The category check passes Guid.Empty as parent, and the code check below passes
                ' the category, mirroring the group and location pair above.
                iResult = TimesheetCommand.ValidateWorkLocAndCodeForTime(New Guid(Me.Resource.Id), New Guid(Me.Request.Id), _
                                                              "WCC", Guid.Empty, _
                                                              New Guid(Me.WorkCodeCategory.Id), True).OutputNumeric
                If iResult = 0 Then
                    lErrCode = -13
                    oEx.SetError(lErrCode, " workcodecategory id does not exist.", True, "")
                ElseIf iResult = 2 Then
                    lErrCode = -538 'workcodecategory UNUSED
                    oEx.SetError(lErrCode, "", True, "")
                End If

                If Len(Me.WorkCode.Id) = 0 Then
                    lErrCode = -73 'required
                    oEx.SetError(lErrCode, "", True, "")
                End If
                iResult = TimesheetCommand.ValidateWorkLocAndCodeForTime(New Guid(Me.Resource.Id), New Guid(Me.Request.Id), _
                                                              "WC", New Guid(Me.WorkCodeCategory.Id), _
                                                              New Guid(Me.WorkCode.Id), True).OutputNumeric
                If iResult = 0 Then
                    lErrCode = -13
                    oEx.SetError(lErrCode, " workcode id does not exist.", True, "")
                ElseIf iResult = 2 Then
                    lErrCode = -539 'workcode UNUSED
                    oEx.SetError(lErrCode, "", True, "")
                End If
            End If

        Catch ex As Exception
            ValidateWorkLocAndCode = False
            oEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(oEx, False)
            If oEx.HasError Then oEx.WriteLogs(False)
            oEx = Nothing
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Reads the engagement's work defaults by joining EngagementWorkDefaults to Request on the
    ''' current request id. Exactly one row is required before the override flags and default ids
    ''' change; zero or several rows leave them as they were. It returns 0 unless an exception sets
    ''' -1, since a Short function left unassigned returns 0.
    ''' </summary>
    Private Function GetWorkDefaults() As Short
        Dim oEx As ApiException = Me.mCPEx.Clone()
        oEx.SetSource(New StackFrame)
        oEx.SetLogs(CType(8, CPLogLevelType), "Get work Defaults", "[GetWorkDefaults]")

        Dim oParams As New ArrayList
        Dim oLookup As New ApiLookup
        Dim oDS As New DataSet
        Dim sbSQL As New StringBuilder(600)
        Try
            'get the engagement level work location and work codes defaults

            'ITC-978 INC0070879 Get Workcodecategory from "EngagementWorkDefaults" table based on Engagement Id
            sbSQL.Append("SELECT ewd.worklocationgroupid worklocationgroupid, " & vbCrLf)
            sbSQL.Append("       ewd.worklocationid worklocationid, " & vbCrLf)
            sbSQL.Append("       ewd.workcodecategoryid workcodecategoryid, " & vbCrLf)
            sbSQL.Append("       ewd.workcodeid workcodeid, " & vbCrLf)
            sbSQL.Append("       ewd.AllowRequestTimeLocOverride allowrequesttimelocoverride, " & vbCrLf)
            sbSQL.Append("       ewd.AllowRequestTimeWorkOverride allowrequesttimeworkoverride " & vbCrLf)
            sbSQL.Append("FROM   engagementworkdefaults ewd WITH (NOLOCK) " & vbCrLf)
            sbSQL.Append("       INNER JOIN request r WITH (NOLOCK) " & vbCrLf)
            sbSQL.Append("         ON r.engagementid = ewd.engagementid " & vbCrLf)
            sbSQL.Append(" WHERE  r.requestid = @RequestId ")

            oParams.Add(New CPDBParameter("@RequestId", DbType.Guid, COMUtility.String2Guid(Me.Request.Id, False)))

            'execute sql
            oLookup.CPConnection = Me.mCPCon
            ' Unlike the positional ? queries elsewhere, this SQL names @RequestId, so the
            ' parameter name must match the text.
            oDS = oLookup.executeDataSet(sbSQL.ToString, oParams, CommandType.Text)

            'set variables
            If Not oDS Is Nothing Then
                If oDS.Tables.Count > 0 Then
                    If oDS.Tables(0).Rows.Count = 1 Then
                        Me.mbAllowRTLocOverride = CBool(oDS.Tables(0).Rows(0).Item("allowrequesttimelocoverride"))
                        Me.mbAllowRTWorkCodeOverride = CBool(oDS.Tables(0).Rows(0).Item("allowrequesttimeworkoverride"))

                        Me.msDefWorkLocationGroupId = oDS.Tables(0).Rows(0).Item("worklocationgroupid").ToString
                        Me.msDefWorkLocationId = oDS.Tables(0).Rows(0).Item("worklocationid").ToString
                        Me.msDefWorkCodeCategoryId = oDS.Tables(0).Rows(0).Item("workcodecategoryid").ToString
                        Me.msDefWorkCodeId = oDS.Tables(0).Rows(0).Item("workcodeid").ToString
                    End If
                End If
            End If

            oParams = Nothing
            oLookup = Nothing
            oDS = Nothing
        Catch ex As Exception
            GetWorkDefaults = -1
            oEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(oEx, False)
            If oEx.HasError Then oEx.WriteLogs(False)
            oEx = Nothing
        End Try
    End Function

    'Check if the time entry is bound by Federal Audit limiations.
    Private _bFedAudit As Boolean = False
    Private mbAllowRTLocOverride As Boolean
    Private mbAllowRTWorkCodeOverride As Boolean
    Private msDefWorkLocationGroupId As String = String.Empty
    Private msDefWorkLocationId As String = String.Empty
    Private msDefWorkCodeCategoryId As String = String.Empty
    Private msDefWorkCodeId As String = String.Empty
    ''' <summary>
    ''' Sets _bFedAudit from TimesheetCommand for the current request. An empty or malformed Request
    ''' id makes New Guid throw, which leaves the flag False and logs the error.
    ''' </summary>
    Private Sub IsFedAudit()
        Dim oEx As ApiException = Me.mCPEx.Clone()
        oEx.SetSource(New StackFrame)
        oEx.SetLogs(CType(8, CPLogLevelType), "Check the federal audit status for time record", "[IsFedAudit]")
        Try
            Me.validateConnection()
            Me._bFedAudit = TimesheetCommand.IsFedAuditRequestTime(New Guid(Request.Id)).OutputBoolean
        Catch ex As Exception
            Me._bFedAudit = False
            oEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(oEx, False)
            oEx.WriteLogs(False)
            oEx = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' mCPEx is created before initial() because initial calls SetSource on it first.
    ''' </summary>
    Public Sub New()
        Me.mCPEx = New ApiException
        Me.initial()
    End Sub

    ''' <summary>
    ''' The skeleton GetXMLStructure returns and GetByXML uses by default: one requesttime element
    ''' whose child tag names match the Select Case in GetByXML and the tags read by
    ''' SetPropertiesByXML.
    ''' </summary>
    Private _RequestTimeXMLTemplate As String = "<root><requesttime><bypassmetadatacheck /><createdby><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></createdby><createdon /><updatedby><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></updatedby><updatedon /><requesttimeid /><adjustedovertimehours /><adjustedregularhours /><adjustmentstatus>false</adjustmentstatus><adjustmenttimeparent /><adjustmenttimestatus /><bookedbyresource><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></bookedbyresource><customer><id /><name /><alternatename /><userdefinedid /></customer><description /><engagement><id /><name /><alternatename /><userdefinedid /></engagement><request><id /><name /><alternatename /><userdefinedid /></request><timezone><id /><name /><alternatename /><userdefinedid /></timezone><fedaudit>false</fedaudit><historycomments /><overtimehours /><regularhours /><resource><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></resource><starttime /><endtime /><timecode1><id /><name /><alternatename /></timecode1><timecode2><id /><name /><alternatename /></timecode2><timecode3><id /><name /><alternatename /></timecode3><editable /><workcode><id /><name /><alternatename /><userdefinedid /></workcode><workcodecategory><id /><name /><alternatename /><userdefinedid /></workcodecategory><worklocation><id /><name /><alternatename /><userdefinedid /></worklocation><worklocationgroup><id /><name /><alternatename /><userdefinedid /></worklocationgroup></requesttime></root>"
#End Region
#Region "IApiEntity"
    ''' <summary>
    ''' Creates a new request time and returns 0 on success or an error code. It takes a
    ''' caller-supplied id that must be valid and unused, or generates one. It then checks the
    ''' resource, request, connection, request type and status, and closed periods, runs ValidateMe,
    ''' and saves a new RequestTimeEntity. sId is ByRef and carries the new id back.
    ''' </summary>
    Public Overrides Function Add(Optional ByRef sId As String = "") As Integer Implements IRequestTime.Add
        Dim oEx As ApiException = Me.mCPEx.Clone()
        oEx.SetSource(New System.Diagnostics.StackFrame())
        oEx.SetLogs(CPLogLevelType.DebugDetail, sId, "[sId]:")
        Me.mAction = CPObjectAction.Add

        Dim lReturnCode As Integer = -9
        Dim retVal As Integer = -9
        Dim sError As String = String.Empty

        Try
            Me.InitializeGlobalContext()
            retVal = -1
            oEx.SetLogs(CPLogLevelType.DebugDetail, sId, "sId: ")

            'Validate id is passed or not; Set given id to RequestTimeId; Set new guid to RequestTimeId if no given id.
            If Len(sId) > 0 Then
                If COMUtility.IsValidId(sId, False) = False Then
                    lReturnCode = -7
                    oEx.SetError(lReturnCode, "[sId]", True, "")
                End If
                Me.RequestTimeId = sId

                'Check if the sId exists.
                If Me.Exists("") = True Then
                    lReturnCode = -7
                    oEx.SetError(lReturnCode, "The RequestTimeId already exists.", True, "")
                End If
            Else
                Me.RequestTimeId = COMUtility.Guid2String(Guid.NewGuid)
            End If

            'Validate related properties
            If COMUtility.IsValidId(Me.Resource.Id, False) = False Then
                lReturnCode = -570
                oEx.SetError(lReturnCode, "ResourceId", False, "")
            End If
            If COMUtility.IsValidId(Me.Request.Id, False) = False Then
                lReturnCode = -570
                oEx.SetError(lReturnCode, "RequestId", False, "")
            End If

            'Open connection
            If validateConnection() = False Then
                lReturnCode = -25
                oEx.SetError(lReturnCode, "", True, "")
            End If

            'Fill call user id if no user id is set in the wrapper
            If Me._CreatedBy IsNot Nothing Then
                If COMUtility.IsValidId(Me._CreatedBy.ActionPerson.Id, False) = False Then
                    Me._CreatedBy = New Signature(Me.mCPCon.AlbezoUserId)
                End If
            Else : Me._CreatedBy = New Signature(Me.mCPCon.AlbezoUserId)
            End If
            Me._CreatedBy.ActionDate = Today

            If Trim(Me.Resource.Id).Length = 0 Then
                Me.Resource.Id = Me.mCPCon.AlbezoUserId
            End If

            Dim sRequestType As String = String.Empty
            Dim sRequestStatus As String = String.Empty

            'Get request type and request status.
            Dim oApiLookup As New ApiLookup()
            Dim oResultDS As DataSet
            oApiLookup.CPConnection = Me.mCPCon
            ' The request id is placed inside a filter string, with single quotes doubled so the
            ' value cannot end the quoted literal.
            oResultDS = oApiLookup.GetLookupFields("Request", "RequestType", "RequestStatus", "", "RequestId = '" & Replace(Me.Request.Id, "'", "''") & "'")
            If oResultDS Is Nothing Then
                lReturnCode = -9
                oEx.SetError(lReturnCode, "Retrieving request information failed.", False, "")
            End If
            If oResultDS.Tables.Count > 0 AndAlso oResultDS.Tables(0).Rows.Count > 0 Then
                sRequestType = oResultDS.Tables(0).Rows(0)("RequestType").ToString
                sRequestStatus = oResultDS.Tables(0).Rows(0)("RequestStatus").ToString
            Else
                lReturnCode = -7
                oEx.SetError(lReturnCode, "This request doesnot exist:" & Me.Request.Id, False, "")
            End If

            If CheckTimeEntryStatus(sRequestType, sRequestStatus, Me._CreatedBy.ActionPerson.Id) = False Then
                lReturnCode = -563
                oEx.SetError(lReturnCode, "[Request Type:" & sRequestType & "]", True, "")
            End If


            ' Without the "PPP" feature, the request's billing office is found and the start time
            ' is checked against the closed period; a CreateRecord of "0" gives -559.
            If CPFeatures.CheckFeature(Me._CreatedBy.ActionPerson.Id, "PPP") = False Then
                Using oDBO As New DBAccess(mCPCon.ConnectionString, "SqlClient")
                    Dim sSQL As String = "Select e.billingofficeid From request r WITH (NOLOCK) INNER JOIN engagement e WITH (NOLOCK) ON r.engagementid=e.engagementId WHERE requestid=?"
                    Dim oParams As New ArrayList
                    oParams.Add(New CPDBParameter("@RequestId", DbType.Guid, COMUtility.String2Guid(Me.Request.Id, False)))

                    Dim oBOIdObj As Object = oDBO.ExecuteScalar(sSQL, oParams, CommandType.Text, 0)
                    Dim oBOId As Guid
                    ' No matching engagement yields Nothing, which becomes a new Guid before being
                    ' turned into text for the cutoff check.
                    If oBOIdObj Is Nothing Then
                        oBOId = New Guid
                    Else
                        oBOId = CType(oBOIdObj, Guid)
                    End If

                    Dim sBillingOfficeId As String = COMUtility.Guid2String(oBOId)
                    Dim oValidateCutoffDateResultDS As DataSet = Me.validateCutoffDate(sBillingOfficeId, Me.Resource.Id, "T", Me.StartTime)
                    If oValidateCutoffDateResultDS IsNot Nothing AndAlso oValidateCutoffDateResultDS.Tables.Count > 0 AndAlso oValidateCutoffDateResultDS.Tables(0).Rows.Count > 0 AndAlso oValidateCutoffDateResultDS.Tables(0).Rows(0)("CreateRecord").ToString.Equals("0") Then
                        lReturnCode = -559
                        oEx.SetError(lReturnCode, "validateCutoffDate", True, "")
                    End If

                End Using
            End If

            If Not ValidateMe(Nothing) Then
                oEx.SetError(-14, "Validation failed.", True, "") 'Validation failed.
            End If

            'Create time entity
            Me._oRequestTime = RequestTimeEntity.NewRequestTime
            PopulateRequestTimeEntity()

            ' Only a savable entity is saved. Otherwise each broken rule is turned into an API
            ' code through GetApiErrorCode and logged, and the last rule's code becomes the return
            ' value. A -1 mapping logs the rule's own description.
            If Me._oRequestTime.IsSavable Then
                Try
                    Me._oRequestTime.Save()
                    lReturnCode = 0
                    Me.mCPEx.SetLogs(CType(8, CPLogLevelType), "Successfully saved new time.", "")
                Catch ex As Exception
                    retVal = lReturnCode
                    sId = ""
                    oEx.CopyError(ex, True)
                End Try
            Else
                sId = ""
                lReturnCode = -531 'The time enitty is not savable
                For Each objBrokenRulz As Csla.Rules.BrokenRule In Me._oRequestTime.GetAllBrokenRules()
                    lReturnCode = COMUtility.GetApiErrorCode(objBrokenRulz.RuleName, objBrokenRulz.Description, sError)
                    If lReturnCode = -1 Then
                        oEx.SetError(lReturnCode, objBrokenRulz.Description, False, "")
                    Else
                        oEx.SetError(lReturnCode, sError, False, "")
                    End If
                Next
            End If

            retVal = lReturnCode

        Catch ex As Exception
            retVal = lReturnCode
            Me.RequestTimeId = ""
            sId = ""
            oEx.CopyError(ex, True)
        Finally
            ' This runs on every path. sId carries RequestTimeId only when the entry was
            ' saved; on any failure it ends empty.
            If retVal = 0 Then sId = Me.RequestTimeId Else sId = ""
            Me.mCPEx.CopyError(oEx, False)
            oEx.WriteLogs(False)
            oEx = Nothing
        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' Deletes a request time by id, using sId when given and otherwise the current RequestTimeId,
    ''' and returns the code from TimesheetEntity.DeleteRequestTime, or -9 when an exception stops
    ''' it earlier.
    ''' </summary>
    Public Overrides Function Delete(Optional ByVal sId As String = "") As Integer Implements IRequestTime.Delete
        Dim oEx As ApiException = Me.mCPEx.Clone
        oEx.SetSource(New StackFrame)

        Dim oSource As New StackFrame
        Dim lErrorCode As Integer = -9

        Try
            Me.mCPEx.SetSource(oSource)
            oSource = Nothing

            oEx.SetLogs(CPLogLevelType.DebugDetail, sId, "RequestTimeId:")
            Me.InitializeGlobalContext()

            If Len(sId) > 0 Then
                Me.RequestTimeId = sId
            End If
            If COMUtility.IsValidId(Me.RequestTimeId, False) = False Then
                Delete = -7
                oEx.SetError(-7, "[RequestTimeId]:" & Me.RequestTimeId, True, "")
            End If
            'Validation ends here
            lErrorCode = TimesheetEntity.DeleteRequestTime(New Guid(Me.RequestTimeId), True)
        Catch ex As Exception
            Delete = lErrorCode
            oEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(oEx, False)
            oEx.WriteLogs(False)
            oEx.Dispose()
        End Try
        Return lErrorCode
    End Function


    ''' <summary>
    ''' Reports whether a RequestTime row exists for sId, or for the current id when sId is empty. A
    ''' non-empty sId overwrites RequestTimeId first, so callers such as SetPropertiesByXML rely on
    ''' that side effect. An invalid id returns False with error -7.
    ''' </summary>
    Public Overrides Function Exists(Optional ByVal sId As String = "") As Boolean Implements IRequestTime.Exists
        Dim oEx As ApiException = Me.mCPEx.Clone()
        oEx.SetSource(New StackFrame())

        Try
            Exists = False
            oEx.SetLogs(CPLogLevelType.DebugDetail, sId, "sId:")

            Dim oParams As New ArrayList
            If sId.Length > 0 Then Me.RequestTimeId = sId

            If Not COMUtility.IsValidId(Me.RequestTimeId, False) Then
                oEx.SetError(-7, "RequestTimeId", False, "")
                Exit Function
            Else
                Me.validateConnection()

                Dim sSql As String = "SELECT 1 FROM RequestTime WITH (NOLOCK) " _
                    & " WHERE RequestTimeId=?"
                oParams.Add(New CPDBParameter("@RequestTimeId", DbType.Guid, COMUtility.String2Guid(Me.RequestTimeId, False)))

                Dim oApiLookup As New ApiLookup
                oApiLookup.CPConnection = Me.mCPCon
                ' ApiLookup.exists runs the SELECT 1 query; an error recorded on the lookup forces
                ' False and is copied into the result.
                Exists = oApiLookup.exists(sSql, oParams)
                If (oApiLookup.CPException.HasError) Then
                    oEx.CopyError(oApiLookup.CPException, False)
                    Exists = False
                End If
                oParams = Nothing
                oApiLookup.Dispose()
            End If

        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            Me.mCPEx = oEx
            oEx.WriteLogs(False)
            oEx.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Loads one stored request time into this instance and returns 0, -7 for an invalid id, -10
    ''' when the record is not found, or -1 for other failures. Fields are overwritten from the
    ''' entity, but the time codes, adjustment parent and status and the signatures change only when
    ''' present, so reusing an instance can keep older values.
    ''' </summary>
    Public Overrides Function GetById(Optional ByVal sId As String = "") As Integer Implements IRequestTime.GetById
        Dim objbt As RequestTimeEntity = Nothing
        Dim oEx As ApiException = Me.mCPEx.Clone()
        Dim lErr As Integer = 0
        oEx.SetSource(New System.Diagnostics.StackFrame())
        Try
            oEx.SetLogs(CPLogLevelType.DebugDetail, sId, "sId: ")

            Me.InitializeGlobalContext()
            Me.validateConnection()

            If COMUtility.IsValidId(sId, False) Then
                objbt = RequestTimeEntity.GetRequestTimeById(New Guid(sId))
                If objbt IsNot Nothing Then '(ITC-40) Customer id and Engagement id get from Tblrequest
                    ' Customer, Engagement and BookedByResource go straight into mCPVars because
                    ' their property setters discard values.
                    mCPVars.SetProperty("Customer", New Albezo.CommonServices.DataTypes.Identity(objbt.CustomerId.ToString(), objbt.CustomerId.Name, objbt.CustomerId.AlternateName), "", "")
                    mCPVars.SetProperty("Engagement", New Albezo.CommonServices.DataTypes.Identity(objbt.EngagementId.ToString(), objbt.EngagementId.Name, objbt.EngagementId.AlternateName), "", "")
                    Me.Request = New Albezo.CommonServices.DataTypes.Identity(objbt.RequestId.ToString, objbt.RequestId.Name)
                    Me.Resource = New Albezo.CommonServices.DataTypes.Identity(objbt.ResourceID.ToString, objbt.ResourceName, objbt.ResourceAltName)
                    Me.mCPVars.SetProperty("BookedByResource", New Albezo.CommonServices.DataTypes.Identity(objbt.BookedByID.ToString, objbt.BookedByName, objbt.BookedByAltName), "", "")
                    Me.RequestTimeId = COMUtility.DBNull2Empty(objbt.RequestTimeId.ToString(), DbType.String)
                    ' The stored start time is cut to its date, so the start time loaded here
                    ' always falls at midnight.
                    Me.StartTime = COMUtility.DBNull2Nothing(objbt.StartTime.Date)
                    Me.RegularHours = IIf(objbt.PNDHRegularTime Is Nothing, 0, objbt.PNDHRegularTime)
                    Me.OvertimeHours = IIf(objbt.PNDHOverTime Is Nothing, 0, objbt.PNDHOverTime)
                    ' EndTime is derived as start plus total hours in seconds. For example 7.5
                    ' regular plus 1.5 overtime gives 9 × 3600 = 32400 seconds, so a midnight
                    ' start gives 09:00. Abs keeps negative totals from moving the end before the
                    ' start.
                    Me.mCPVars.SetProperty("EndTime", DbType.DateTime, DateAdd(DateInterval.Second, Math.Abs((Me.RegularHours + Me.OvertimeHours) * 3600), Me.StartTime), "", "", False)


                    Me.AdjustedRegularHours = IIf(objbt.AdjustRegularHours Is Nothing, 0, objbt.AdjustRegularHours)
                    Me.AdjustedOvertimeHours = IIf(objbt.AdjustOvertimeHours Is Nothing, 0, objbt.AdjustOvertimeHours)

                    If COMUtility.DBNull2Nothing(objbt.TimeCode1Id) IsNot Nothing Then Me.TimeCode1 = New Albezo.CommonServices.DataTypes.Identity(objbt.TimeCode1Id.ToString, objbt.TimeCode1Id.Name)
                    If COMUtility.DBNull2Nothing(objbt.TimeCode2Id) IsNot Nothing Then Me.TimeCode2 = New Albezo.CommonServices.DataTypes.Identity(objbt.TimeCode2Id.ToString, objbt.TimeCode2Id.Name)
                    If COMUtility.DBNull2Nothing(objbt.TimeCode3Id) IsNot Nothing Then Me.TimeCode3 = New Albezo.CommonServices.DataTypes.Identity(objbt.TimeCode3Id.ToString, objbt.TimeCode3Id.Name)
                    If COMUtility.DBNull2Nothing(objbt.AdjustmentTimeParent) IsNot Nothing Then Me.AdjustmentTimeParent = COMUtility.DBNull2Empty(objbt.AdjustmentTimeParent, DbType.String)
                    If COMUtility.DBNull2Nothing(objbt.AdjustmentStatus) IsNot Nothing Then Me.AdjustmentStatus = COMUtility.DBNull2Empty(objbt.AdjustmentStatus, DbType.String)
                    Me.AdjustmentTimeStatus = COMUtility.DBNull2Empty(objbt.AdjustmentTimeStatus, DbType.String)

                    Me.TimeZone = New Albezo.CommonServices.DataTypes.Identity(COMUtility.DBNull2Empty(objbt.TimeZone, DbType.String), COMUtility.DBNull2Empty(objbt.TimeZoneDesc, DbType.String))
                    Me.WorkCode = New Albezo.CommonServices.DataTypes.Identity(objbt.WorkCodeId.Id.ToString, objbt.WorkCodeId.Name)
                    Me.WorkCodeCategory = New Albezo.CommonServices.DataTypes.Identity(objbt.WorkcodeCategoryId.Id.ToString, objbt.WorkcodeCategoryId.Name)
                    Me.WorkLocation = New Albezo.CommonServices.DataTypes.Identity(objbt.WorkLocationId.Id.ToString, objbt.WorkLocationId.Name)
                    Me.WorkLocationGroup = New Albezo.CommonServices.DataTypes.Identity(objbt.WorkLocationGroupId.Id.ToString, objbt.WorkLocationGroupId.Name)
                    mCPVars.SetProperty("FedAudit", DbType.Boolean, objbt.FedAudit, "", "", False)
                    mCPVars.SetProperty("Editable", DbType.Boolean, objbt.Editable.ToString, "", "", False)
                    Me.Description = COMUtility.DBNull2Empty(objbt.Description, DbType.String)


                    If COMUtility.DBNull2Nothing(objbt.CreatedBy) IsNot Nothing Then
                        Me.CreatedBy = New Signature(COMUtility.ValidatedId(objbt.CreatedBy.ToString(), True, False), objbt.CreatedByName, objbt.CreatedByAltName, COMUtility.DBNull2Nothing(objbt.CreatedOn.Date))
                    End If
                    If COMUtility.DBNull2Nothing(objbt.UpdatedBy) IsNot Nothing Then
                        Me.UpdatedBy = New Signature(COMUtility.ValidatedId(objbt.UpdatedBy.ToString(), True, False), objbt.UpdatedByName, objbt.UpdatedByAltName, COMUtility.DBNull2Nothing(objbt.UpdatedOn.Date))
                    End If

                    Me.CreatedOn = objbt.CreatedOn.Date
                    Me.UpdatedOn = objbt.UpdatedOn.Date
                End If

            Else ' end of checking UUID
                lErr = -7
                mCPEx.SetError(lErr, "", False, "")
            End If

        Catch esqlEx As Csla.DataPortalException When TypeOf esqlEx.BusinessException Is Albezo.CommonServices.BO.RecordNotFoundException
            lErr = -10
            oEx.SetError(-10, esqlEx.BusinessException.Message, False, "")

        Catch esqlEx As Csla.DataPortalException
            lErr = -1
            oEx.SetError(lErr, CType(esqlEx, Exception).Message, False, "")

        Catch esqlEx As Exception
            lErr = -1
            oEx.SetError(lErr, esqlEx.Message, False, "")

        Finally
            ' A non-zero result is also set on mCPEx directly, so callers that only read mCPEx
            ' still see it.
            If lErr <> 0 Then mCPEx.SetError(lErr, "", False, "")
            mCPEx.CopyError(oEx, False)
            oEx.WriteLogs(False)
            oEx = Nothing

        End Try

        Return lErr
    End Function

    ''' <summary>
    ''' Saves changes to an existing request time and returns 0 or an error code. It loads the
    ''' stored copy for validation, then loads the timesheet for that resource across the stored
    ''' record's day. When all four hour values are zero, the entry is deleted if deletion is
    ''' allowed, and otherwise marked with InvoiceStatus 3 and saved.
    ''' </summary>
    Public Overrides Function Update() As Integer Implements IRequestTime.Update
        Dim oEx As ApiException, lErrorCode As Integer
        Dim oTimeSheet As Albezo.BusinessServices.Timesheet.TimesheetEntity
        Dim oRequestTime As Albezo.BusinessServices.Timesheet.RequestTimeEntityList
        Dim objNewRequestTime As ApiRequestTime, oTempRT As RequestTimeEntity
        Dim sErrorCode As String

        oEx = Me.mCPEx.Clone
        oEx.SetSource(New StackFrame)

        Dim oSource As New StackFrame
        lErrorCode = -9
        sErrorCode = String.Empty

        Try

            Me.mCPEx.SetSource(oSource)
            oSource = Nothing
            Me.mAction = CPObjectAction.Change

            Me.InitializeGlobalContext()

            ' Open Connection
            If Me.validateConnection() = False Then
                lErrorCode = -25
                oEx.SetError(lErrorCode, "", True, "")
            End If

            ' Validate RequestTimeId
            If COMUtility.IsValidId(Me.RequestTimeId, True) = False Then
                lErrorCode = -7
                oEx.SetError(lErrorCode, "[RequestTimeId]", True, "")
            End If

            'Retrieve original record for back up the old object data
            objNewRequestTime = New ApiRequestTime
            objNewRequestTime.CPConnection = Me.mCPCon
            objNewRequestTime.CPClientCulture = Me.mClientCulture

            lErrorCode = objNewRequestTime.GetById(Me.RequestTimeId)
            If lErrorCode <> 0 Then
                oEx.SetError(lErrorCode, "Retrieve existing object failed.", True, "")
            End If

            'Validate
            If Not ValidateMe(objNewRequestTime) Then
                oEx.SetError(-14, "Validation failed.", True, "") 'Validation failed.
            End If

            ' The timesheet window runs from midnight to 23:59:59 of the stored start date and is
            ' filtered by this request time id, so the first entry in its list is the record being
            ' updated.
            oTimeSheet = TimesheetEntity.GetTimesheet(New Guid(objNewRequestTime.Resource.Id), objNewRequestTime.StartTime.Date, objNewRequestTime.StartTime.Date.AddHours(23).AddMinutes(59).AddSeconds(59), New Guid(objNewRequestTime.RequestTimeId), True, False)
            oRequestTime = oTimeSheet.RequestTimes
            If oRequestTime.Count() <> 0 Then
                _oRequestTime = oRequestTime(0)
            Else
                oEx.SetError(-10, "The request time entity cannot be found.", True, "")
            End If

            ' oTempRT is the same object as _oRequestTime, so PopulateRequestTimeEntity's writes
            ' are what IsSavable and the save below see.
            oTempRT = _oRequestTime

            '717436
            If Me.RegularHours = 0 And Me.OvertimeHours = 0 And Me.AdjustedRegularHours = 0 And Me.AdjustedOvertimeHours = 0 Then
                ' A zero-hour update removes the record only when AllowDeleteRequestTime finds
                ' nothing. That branch does not assign lErrorCode, so the method returns the code
                ' GetById left there.
                If Not TimesheetCommand.AllowDeleteRequestTime(oTempRT.RequestTimeId).Found Then
                    TimesheetEntity.DeleteRequestTime(oTempRT.RequestTimeId, False)
                Else
                    'update invoicestatus only;
                    _oRequestTime.InvoiceStatus = 3

                    PopulateRequestTimeEntity()

                    If oTempRT.IsSavable Then
                        Try
                            oTimeSheet.Save()
                            TimesheetCommand.UpdateRequestTime(oTempRT.RequestTimeId, oTempRT.BookedByID.Value)
                            lErrorCode = 0
                        Catch ex As Exception
                            Update = lErrorCode
                            oEx.CopyError(ex, True)
                        End Try
                    Else
                        lErrorCode = -1 'Change to warning message in updatebyxml
                        For Each objBrokenRulz As Csla.Rules.BrokenRule In oTempRT.GetAllBrokenRules()
                            lErrorCode = COMUtility.GetApiErrorCode(objBrokenRulz.RuleName, objBrokenRulz.Description, sErrorCode)
                            If lErrorCode = -1 Then
                                oEx.SetError(lErrorCode, objBrokenRulz.Description, False, "")
                            Else
                                oEx.SetError(lErrorCode, sErrorCode, False, "")
                            End If
                        Next
                    End If
                End If
            Else
                PopulateRequestTimeEntity()

                ' Saving goes through the parent timesheet rather than the entity, so the entry is
                ' saved with the timesheet that owns it.
                If oTempRT.IsSavable Then
                    Try
                        oTimeSheet.Save()
                        lErrorCode = 0
                    Catch ex As Exception
                        Update = lErrorCode
                        oEx.CopyError(ex, True)
                    End Try
                Else
                    lErrorCode = -1 'Change to warning message in updatebyxml
                    For Each objBrokenRulz As Csla.Rules.BrokenRule In oTempRT.GetAllBrokenRules()
                        lErrorCode = COMUtility.GetApiErrorCode(objBrokenRulz.RuleName, objBrokenRulz.Description, sErrorCode)
                        If lErrorCode = -1 Then
                            oEx.SetError(lErrorCode, objBrokenRulz.Description, False, "")
                        Else
                            oEx.SetError(lErrorCode, sErrorCode, False, "")
                        End If
                    Next
                End If
            End If

            oTempRT = Nothing
        Catch esqlEx As Csla.DataPortalException
            lErrorCode = -1
            oEx.SetError(lErrorCode, CType(esqlEx, Exception).Message, False, "")

        Catch esqlEx As Exception
            Update = lErrorCode
            oEx.SetError(lErrorCode, esqlEx.Message, False, "")

        Finally
            Me.mCPEx.CopyError(oEx, False)
            'Copy Exception object
            oEx.WriteLogs(False)
            oEx = Nothing
        End Try

        Return lErrorCode

    End Function

    ''' <summary>
    ''' Lists request times with their request number and customer, engagement and resource names,
    ''' ordered by request number. A non-negative iRetRows adds a TOP clause; the default -1 returns
    ''' all rows. Nothing is returned on any error.
    ''' </summary>
    Public Overrides Function GetList(Optional ByVal iRetRows As Short = -1) As DataSet Implements IRequestTime.GetList
        Dim oEx As ApiException = Me.mCPEx.Clone()
        oEx.SetSource(New StackFrame())

        Try
            GetList = Nothing
            oEx.SetLogs(CPLogLevelType.DebugDetail, CStr(iRetRows), "iRetRows: ")

            validateConnection()

            Dim oLookup As ApiLookup
            Dim sbSQL As New StringBuilder(512)
            With sbSQL
                .Append("SELECT ")
                If iRetRows >= 0 Then
                    .Append("TOP ")
                    .Append(iRetRows.ToString())
                End If
                .Append("rt.RequestId, r.RequestNum RequestNum, ")
                .Append("rt.CustomerId, c.Name CustomerName, ISNULL(c.AlternateName,'') CustomerAltName, ")
                .Append("rt.EngagementId, e.Name EngagementName, ISNULL(e.AlternateName,'') EngagementAltName, ")
                .Append("rt.ResourceId, ISNULL(res.Name,'') RName, ISNULL(res.AlternateName, '') ResourceAltName, ")
                .Append("rt.RequestTimeId ")
                .Append("FROM RequestTime rt WITH (NOLOCK) ")
                .Append("INNER JOIN Request r WITH (NOLOCK) on rt.requestid=r.requestid ")
                .Append("LEFT OUTER JOIN Customer c WITH (NOLOCK) ON c.CustomerId=rt.CustomerId ")
                .Append("LEFT OUTER JOIN Engagement e WITH (NOLOCK) ON e.EngagementId=rt.EngagementId ")
                .Append("LEFT OUTER JOIN Resources res WITH (NOLOCK) ON res.ResourceId=rt.ResourceId ")
                .Append("ORDER BY r.RequestNum ")
            End With

            oLookup = New ApiLookup
            oLookup.CPConnection = Me.mCPCon
            GetList = oLookup.executeDataSet(sbSQL.ToString, Nothing, CommandType.Text)
            If oLookup.CPException.HasError Then
                oEx.CopyError(oLookup.CPException, False)
                GetList = Nothing
            End If
            oLookup.Dispose()

        Catch ex As Exception
            GetList = Nothing
            oEx.CopyError(ex, True)
        Finally
            Me.mCPEx = oEx
            oEx.WriteLogs(False)
            oEx.Dispose()
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Returns the ids of request times whose start falls between the two dates, ordered by start
    ''' and resource, leaving out InvoiceStatus 3 entries. A start after the end gives -556 and
    ''' Nothing.
    ''' </summary>
    Public Function GetIdsWithinPeriod(ByVal daStartDate As DateTime, ByVal daEndDate As DateTime) As DataSet Implements IRequestTime.GetIdsWithinPeriod
        Dim oEx As ApiException = Me.mCPEx.Clone()
        oEx.SetSource(New System.Diagnostics.StackFrame())
        GetIdsWithinPeriod = Nothing

        Try
            oEx.SetLogs(CPLogLevelType.DebugDetail, daStartDate, "daStartDate: ")
            oEx.SetLogs(CPLogLevelType.DebugDetail, daEndDate, "daEndDate: ")

            Dim oParams As New ArrayList
            '=============================================
            'Validate starttime parameter
            '=============================================
            If IsNothing(daStartDate) OrElse Not IsDate(daStartDate) Then
                oEx.SetError(-7, "daStartDate", False, "")
                Exit Function
            End If

            '=============================================
            'Validate endtime parameter
            '=============================================
            If IsNothing(daEndDate) OrElse Not IsDate(daEndDate) Then
                oEx.SetError(-7, "daEndDate", False, "")
                Exit Function
            End If

            '=============================================
            'Validate starttime and enddate
            '=============================================
            If DateTime.Compare(daStartDate, daEndDate) > 0 Then
                oEx.SetError(-556, "daStartDate", False, "")
                Exit Function
            End If

            ' A midnight end date is pushed to 23:59:59, so passing the same day twice returns all
            ' of that day's entries.
            fillDefaultTime(daEndDate)
            validateConnection()


            '=============================================
            'Construct the SQL statement to obtain request time data
            '=============================================
            Dim sbSQL As New System.Text.StringBuilder(256)
            With sbSQL
                .Append("SELECT RequestTimeId FROM RequestTime T WITH (NOLOCK) ")
                .Append("WHERE T.StartTime BETWEEN @TimeDate1 AND @TimeDate2 AND T.InvoiceStatus <> 3 ")
                .Append("ORDER BY T.StartTime, T.ResourceId ")

                oParams.Add(New CPDBParameter("@TimeDate1", DbType.DateTime, daStartDate))
                oParams.Add(New CPDBParameter("@TimeDate2", DbType.DateTime, daEndDate))
            End With

            Using oDB As New DBAccess(mCPCon.ConnectionString, "SqlClient")
                GetIdsWithinPeriod = oDB.ExecuteDataSet(sbSQL.ToString, oParams, CommandType.Text, MissingSchemaAction.Add, 0)
            End Using
            oParams = Nothing

        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            Me.mCPEx = oEx
            oEx.WriteLogs(False)
            oEx.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the full detail rows for one resource within a start-time range, with names for the
    ''' referenced records, or Nothing with -10 when no row matches. Inner joins require existing,
    ''' undeleted work location, group, category and code records and a creator resource, so rows
    ''' lacking any of them are not returned.
    ''' </summary>
    Public Function GetByRes(ByVal sResourceId As String, ByVal daStartDate As DateTime, ByVal daEndDate As DateTime) As DataSet Implements IRequestTime.GetByRes
        Dim oEx As ApiException = Me.mCPEx.Clone()
        oEx.SetSource(New System.Diagnostics.StackFrame())

        Dim sbSQL As System.Text.StringBuilder
        Dim oParams As New ArrayList
        Dim lErrCode As Short = 0
        Dim oDS As New DataSet
        GetByRes = Nothing

        Try
            '=============================================
            'Validate resourceid parameter
            '=============================================
            If Not COMUtility.IsValidId(sResourceId, False) Then
                lErrCode = -7
                oEx.SetError(lErrCode, "Parameter for ResourceId is missing or incorrect", True, "")
            End If

            validateConnection()

            '=============================================
            'Construct the SQL statement to obtain request time data
            '=============================================
            sbSQL = New System.Text.StringBuilder
            With sbSQL
                .AppendLine("SELECT rt.RequestId, rt.ResourceId, rt.BookedByResourceId, rt.RequestTimeId, rt.StartTime, rt.EndTime, rt.RegularHours, rt.OvertimeHours,")
                .AppendLine("       rt.AdjustedRegularHours, rt.AdjustedOvertimeHours, rt.TimeCode1, rt.TimeCode2,")
                .AppendLine("       rt.TimeCode3, rt.AdjustmentTimeParent, rt.AdjustmentStatus, rt.AdjustmentTimeStatus,")
                .AppendLine("       rt.TimeZone, rt.WorkLocationGroupId, rt.WorkLocationId, rt.WorkCodeCategoryId, rt.WorkCodeId,")
                .AppendLine("       rt.Description, rt.CreatedBy, rt.CreatedOn, rt.UpdatedBy, rt.UpdatedOn,")
                .AppendLine("       r.Name AS ResourceName, r.AlternateName AS ResourceAltName,")
                .AppendLine("       ISNULL(b.Name, '') AS BookedByResourceName, ISNULL(b.AlternateName, '') AS BookedByResourceAltName,")
                .AppendLine("       ISNULL(cd1.Description, '') AS TimeCode1Description,")
                .AppendLine("       ISNULL(cd2.Description, '') AS TimeCode2Description,")
                .AppendLine("       ISNULL(cd3.Description, '') AS TimeCode3Description,")
                .AppendLine("       ISNULL(tz.ExchDescription, '') AS TimeZoneDescription,")
                .AppendLine("       wlg.Name AS WorkLocationGroupName,")
                .AppendLine("       wl.Name AS WorkLocationName,")
                .AppendLine("       wcc.Name AS WorkCodeCategoryName,")
                .AppendLine("       wc.Name AS WorkCodeName,")
                .AppendLine("       cr.Name AS CreatedByName, cr.AlternateName AS CreatedByAltName,")
                .AppendLine("       up.Name AS UpdatedByName, up.AlternateName AS UpdatedByAltName")
                .AppendLine("FROM RequestTime rt  WITH (NOLOCK)")
                .AppendLine("   INNER JOIN Resources r  WITH (NOLOCK)")
                .AppendLine("       ON r.ResourceId = rt.ResourceId")
                .AppendLine("   INNER JOIN Resources cr  WITH (NOLOCK)")
                .AppendLine("       ON cr.ResourceId = rt.CreatedBy")
                .AppendLine("   INNER JOIN WorkLocationGroups wlg WITH (NOLOCK)")
                .AppendLine("       ON rt.WorkLocationGroupId=wlg.WorkLocationGroupId AND wlg.Deleted=0x0")
                .AppendLine("   INNER JOIN WorkLocations wl WITH (NOLOCK)")
                .AppendLine("       ON rt.WorkLocationId=wl.WorkLocationId AND wl.Deleted=0x0")
                .AppendLine("   INNER JOIN WorkCodeCategories wcc WITH (NOLOCK)")
                .AppendLine("       ON rt.WorkCodeCategoryId=wcc.WorkCodeCategoryId AND wcc.Deleted=0x0")
                .AppendLine("   INNER JOIN WorkCodes wc WITH (NOLOCK)")
                .AppendLine("        ON rt.WorkCodeId=wc.WorkCodeId AND wc.Deleted=0x0")

                .AppendLine("   LEFT OUTER JOIN Resources up  WITH (NOLOCK)")
                .AppendLine("       ON up.ResourceId = rt.UpdatedBy")
                .AppendLine("   LEFT OUTER JOIN Resources b  WITH (NOLOCK)")
                .AppendLine("       ON b.ResourceId = rt.BookedByResourceId")
                .AppendLine("   LEFT OUTER JOIN CodeDetail cd1 WITH (NOLOCK)")
                .AppendLine("       ON rt.TimeCode1=cd1.CodeDetail")
                .AppendLine("   LEFT OUTER JOIN CodeDetail cd2 WITH (NOLOCK)")
                .AppendLine("       ON rt.TimeCode2=cd2.CodeDetail ")
                .AppendLine("   LEFT OUTER JOIN CodeDetail cd3 WITH (NOLOCK) ")
                .AppendLine("       ON rt.TimeCode3=cd3.CodeDetail")
                .AppendLine("   LEFT OUTER JOIN TimeZone tz WITH (NOLOCK)")
                .AppendLine("       ON rt.TimeZone=tz.Code ")
                .AppendLine("WHERE rt.ResourceId = ? AND (rt.StartTime BETWEEN ? AND ?)")
                .AppendLine("ORDER BY rt.RequestId, rt.StartTime")

                ' The ? placeholders are positional, so the parameter order must follow the WHERE
                ' clause: resource, then start, then end. The end date is not extended to 23:59:59
                ' here as it is in the other range queries.
                oParams.Add(New CPDBParameter("@ResourceId", DbType.String, sResourceId, ParameterDirection.Input))
                oParams.Add(New CPDBParameter("@StartDate", DbType.Date, daStartDate, ParameterDirection.Input))
                oParams.Add(New CPDBParameter("@EndDate", DbType.Date, daEndDate, ParameterDirection.Input))

            End With

            Using oDB As New DBAccess(mCPCon.ConnectionString, "SqlClient")
                oDS = oDB.ExecuteDataSet(sbSQL.ToString(), oParams, CommandType.Text, MissingSchemaAction.Add, 0)
                If oDS.Tables(0).Rows.Count() <> 0 Then
                    GetByRes = oDS
                Else
                    lErrCode = -10 ' The records are not found
                    oEx.SetError(lErrCode, "The records are not found", False, "")
                    GetByRes = Nothing
                    Exit Function
                End If
            End Using
        Catch ex As Exception
            oEx.CopyError(ex, True)
            GetByRes = Nothing
        Finally
            Me.mCPEx.CopyError(oEx, False)
            Me.mCPEx.WriteLogs(False)
            oEx.Dispose()
            oParams = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the detail rows for one request within a start-time range, joined with names and
    ''' code descriptions, leaving out InvoiceStatus 3 entries. Parameters are validated first, and
    ''' any failure returns Nothing with -7 or -556.
    ''' </summary>
    Public Function GetByRequest(ByVal sRequestId As String, ByVal daStartDate As DateTime, ByVal daEndDate As DateTime) As DataSet Implements IRequestTime.GetByRequest
        Dim oEx As ApiException = Me.mCPEx.Clone()
        oEx.SetSource(New System.Diagnostics.StackFrame())
        GetByRequest = Nothing
        Try
            oEx.SetLogs(CPLogLevelType.DebugDetail, sRequestId, "sRequestId: ")
            oEx.SetLogs(CPLogLevelType.DebugDetail, daStartDate, "daStartDate: ")
            oEx.SetLogs(CPLogLevelType.DebugDetail, daEndDate, "daEndDate: ")

            Dim oParams As New ArrayList
            '=============================================
            'Validate requestid parameter
            '=============================================
            If sRequestId.Length = 0 OrElse Not COMUtility.IsValidId(sRequestId, False) Then
                oEx.SetError(-7, "RequestId", False, "")
                Exit Function
            End If

            '=============================================
            'Validate starttime parameter
            '=============================================
            If IsNothing(daStartDate) OrElse Not IsDate(daStartDate) Then
                oEx.SetError(-7, "daStartDate", False, "")
                Exit Function
            End If

            '=============================================
            'Validate endtime parameter
            '=============================================
            If IsNothing(daEndDate) OrElse Not IsDate(daEndDate) Then
                oEx.SetError(-7, "daEndDate", False, "")
                Exit Function
            End If

            '=============================================
            'Validate starttime and enddate
            '=============================================
            If DateTime.Compare(daStartDate, daEndDate) > 0 Then
                oEx.SetError(-556, "daStartDate", False, "")
                Exit Function
            End If

            fillDefaultTime(daEndDate)
            validateConnection()


            '=============================================
            'Construct the SQL statement to obtain request time data
            '=============================================
            Dim sbSQL As New System.Text.StringBuilder(1024)
            With sbSQL
                .Append("SELECT rt.RequestId, r.RequestNum AS RequestNumber, ")
                .Append("rt.ResourceId, res.Name AS ResourceName, res.AlternateName AS ResourceAlternateName, ")
                .Append("rt.BookedByResourceId, bookedby.Name AS BookedByResourceName, bookedby.AlternateName AS BookedByResourceAlternateName, ")
                .Append("rt.RequestTimeId, ")
                .Append("rt.StartTime, rt.EndTime, rt.RegularHours, rt.OvertimeHours, rt.AdjustedRegularHours, rt.AdjustedOvertimeHours, ")
                .Append("rt.TimeCode1, ISNULL(cd1.Description, '') AS TimeCode1Description, ")
                .Append("rt.TimeCode2, ISNULL(cd2.Description, '') AS TimeCode2Description, ")
                .Append("rt.TimeCode3, ISNULL(cd3.Description, '') AS TimeCode3Description, ")
                .Append("rt.AdjustmentTimeParent, rt.AdjustmentStatus, rt.AdjustmentTimeStatus, ")
                .Append("rt.TimeZone, tz.ExchDescription AS TimeZoneDescription, ")
                .Append("rt.WorkLocationGroupId, wlg.Name AS WorkLocationGroupName, ")
                .Append("rt.WorkLocationId, wl.Name AS WorkLocationName, ")
                .Append("rt.WorkCodeCategoryId, wcc.Name AS WorkCodeCategoryName, ")
                .Append("rt.WorkCodeId, wc.Name AS WorkCodeName, ")
                .Append("rt.Description, ")
                .Append("rt.CreatedBy, cr.Name AS CreatedByName, cr.AlternateName AS CreatedByAlternateName, rt.CreatedOn, ")
                .Append("rt.UpdatedBy, up.Name AS UpdatedByName, up.AlternateName AS UpdatedByAlternateName, rt.UpdatedOn ")
                .Append("FROM RequestTime rt WITH (NOLOCK) ")
                .Append("INNER JOIN Request r WITH (NOLOCK) ON r.RequestId=rt.RequestId ")
                .Append("INNER JOIN WorkLocationGroups wlg WITH (NOLOCK) ON rt.WorkLocationGroupId=wlg.WorkLocationGroupId AND wlg.Deleted=0x0 ")
                .Append("INNER JOIN WorkLocations wl WITH (NOLOCK) ON rt.WorkLocationId=wl.WorkLocationId AND wl.Deleted=0x0 ")
                .Append("INNER JOIN WorkCodeCategories wcc WITH (NOLOCK) ON rt.WorkCodeCategoryId=wcc.WorkCodeCategoryId AND wcc.Deleted=0x0 ")
                .Append("INNER JOIN WorkCodes wc WITH (NOLOCK) ON rt.WorkCodeId=wc.WorkCodeId AND wc.Deleted=0x0 ")
                .Append("LEFT OUTER JOIN Resources res WITH (NOLOCK) ON res.ResourceId=rt.ResourceId ")
                .Append("LEFT OUTER JOIN Resources bookedby WITH (NOLOCK) ON bookedby.ResourceId=rt.BookedByResourceId ")
                .Append("LEFT OUTER JOIN CodeDetail cd1 WITH (NOLOCK)  ON rt.TimeCode1=cd1.CodeDetail ")
                .Append("LEFT OUTER JOIN CodeDetail cd2 WITH (NOLOCK)  ON rt.TimeCode2=cd2.CodeDetail ")
                .Append("LEFT OUTER JOIN CodeDetail cd3 WITH (NOLOCK)  ON rt.TimeCode3=cd3.CodeDetail ")
                .Append("LEFT OUTER JOIN TimeZone tz WITH (NOLOCK)  ON rt.TimeZone=tz.Code ")
                .Append("LEFT OUTER JOIN Resources cr WITH (NOLOCK) ON cr.ResourceId=rt.CreatedBy ")
                .Append("LEFT OUTER JOIN Resources up WITH (NOLOCK) ON up.ResourceId=rt.UpdatedBy ")
                .Append("WHERE rt.RequestId = @RequestId AND (rt.StartTime BETWEEN @TimeDate1 AND @TimeDate2) AND rt.InvoiceStatus <> 3 ")
                .Append("ORDER BY rt.RequestId, rt.StartTime ")

                oParams.Add(New CPDBParameter("@RequestId", DbType.String, sRequestId))
                oParams.Add(New CPDBParameter("@TimeDate1", DbType.DateTime, daStartDate))
                oParams.Add(New CPDBParameter("@TimeDate2", DbType.DateTime, daEndDate))
            End With

            Using oDB As New DBAccess(mCPCon.ConnectionString, "SqlClient")
                GetByRequest = oDB.ExecuteDataSet(sbSQL.ToString, oParams, CommandType.Text, MissingSchemaAction.Add, 0)
            End Using
            oParams = Nothing

        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            Me.mCPEx = oEx
            oEx.WriteLogs(False)
            oEx.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Bulk-submits a resource's time for a date range through the Time_BulkSubmit stored procedure
    ''' and maps its return code to an API code. Invalid input returns the last validation code
    ''' without calling the procedure. A missing output table leaves -1.
    ''' </summary>
    Public Function Submit(ByVal sResourceId As String, ByVal daStartDate As DateTime, ByVal daEndDate As DateTime) As Integer Implements IRequestTime.Submit
        Dim oEx As ApiException = Me.mCPEx.Clone()
        oEx.SetSource(New System.Diagnostics.StackFrame())

        Try
            Submit = -1
            oEx.SetLogs(CPLogLevelType.DebugDetail, sResourceId, "sResourceId: ")
            oEx.SetLogs(CPLogLevelType.DebugDetail, daStartDate, "daStartDate: ")
            oEx.SetLogs(CPLogLevelType.DebugDetail, daEndDate, "daEndDate: ")

            Dim oParams As New ArrayList
            ' -1 means no validation failure so far. Any check that fails replaces it, and the
            ' test below exits before the procedure runs.
            Dim iRetVal As Integer = -1

            If Not COMUtility.IsValidId(sResourceId, False) Then
                iRetVal = -7
                oEx.SetError(iRetVal, "sResourceId", False, "")
            End If
            '=============================================
            'Validate starttime parameter
            '=============================================
            If IsNothing(daStartDate) OrElse Not IsDate(daStartDate) Then
                iRetVal = -7
                oEx.SetError(-7, "daStartDate", False, "")
            End If

            '=============================================
            'Validate endtime parameter
            '=============================================
            If IsNothing(daEndDate) OrElse Not IsDate(daEndDate) Then
                iRetVal = -7
                oEx.SetError(-7, "daEndDate", False, "")
            End If

            '=============================================
            'Validate starttime and enddate
            '=============================================
            If DateTime.Compare(daStartDate, daEndDate) > 0 Then
                iRetVal = -556
                oEx.SetError(iRetVal, "daStartDate", False, "")
            End If
            If iRetVal <> -1 Then
                Submit = iRetVal
                Exit Try
            End If

            fillDefaultTime(daEndDate)
            validateConnection()


            Dim htOutputs As Hashtable
            Using oDB As New DBAccess(mCPCon.ConnectionString, "SqlClient")
                Dim sSPName As String = "Time_BulkSubmit"

                oParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(sResourceId, False)))
                oParams.Add(New CPDBParameter("@TaskId", DbType.Guid, DBNull.Value))
                oParams.Add(New CPDBParameter("@StartDate", DbType.DateTime, daStartDate))
                oParams.Add(New CPDBParameter("@EndDate", DbType.DateTime, daEndDate))
                oParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, COMUtility.String2Guid(mCPCon.AlbezoUserId, False)))
                oParams.Add(New CPDBParameter("@ReturnCode", DbType.Int32, iRetVal, ParameterDirection.Output))

                htOutputs = oDB.ExecuteSPWithOutputValue(sSPName, oParams, CommandType.StoredProcedure, 0)
                If Not htOutputs Is Nothing Then
                    If htOutputs.ContainsKey("@ReturnCode") AndAlso Not IsDBNull(htOutputs("@ReturnCode")) Then
                        iRetVal = CInt(htOutputs("@ReturnCode"))

                        ' The procedure's codes 1 to 8 map to -520 through -526 and then -530; for
                        ' example a return of 5, overlapping times, becomes -524. Values outside 0
                        ' to 8 are returned as given, without an error entry.
                        Select Case iRetVal
                            Case 0
                                iRetVal = 0   'success
                            Case 1
                                iRetVal = -520    'no resource records found
                                oEx.SetError(iRetVal, String.Empty, False, "")
                            Case 2
                                iRetVal = -521     ' No request time or expense  entries were found
                                oEx.SetError(iRetVal, String.Empty, False, "")
                            Case 3
                                iRetVal = -522    'invalid times found: start/stop times values are zero in all rows found
                                oEx.SetError(iRetVal, String.Empty, False, "")
                            Case 4
                                iRetVal = -523     'invalid times found: start/stop time values in reverse order
                                oEx.SetError(iRetVal, String.Empty, False, "")
                            Case 5
                                iRetVal = -524      'invalid times found: start/stop times overlap
                                oEx.SetError(iRetVal, String.Empty, False, "")
                            Case 6
                                iRetVal = -525     'invalid times found: start/stop times have a length in minutes not divisible by 5
                                oEx.SetError(iRetVal, String.Empty, False, "")
                            Case 7
                                iRetVal = -526    'user cannot submit records previously submitted
                                oEx.SetError(iRetVal, String.Empty, False, "")
                            Case 8
                                iRetVal = -530    ' fail: times cannot be submitted because Request status is not in the correct state
                                oEx.SetError(iRetVal, String.Empty, False, "")
                        End Select
                    Else
                        iRetVal = -9  'failed during sp execution
                        oEx.SetError(iRetVal, "Submit request time failed from SP.", False, "")
                    End If
                    Submit = iRetVal
                End If
            End Using

            oParams = Nothing
            htOutputs = Nothing
        Catch ex As Exception
            Submit = -1
            oEx.CopyError(ex, True)
        Finally
            Me.mCPEx = oEx
            oEx.WriteLogs(False)
            oEx.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds the approval XML, a &lt;times&gt; element with one &lt;time id level="1"
    ''' type="r"/&gt; per request time found in TimeApproverRecords for the resource, the request or
    ''' both within the dates. When bPPP is False each record is also checked against its billing
    ''' office's closed period and left out if ApproveRecord is "0". It returns an empty string when
    ''' nothing qualifies.
    ''' </summary>
    Private Function GetApprovableRequestTimesXml(ByVal sResourceId As String, ByVal sRequestId As String, ByVal daStartDate As DateTime, ByVal daEndDate As DateTime, ByVal bPPP As Boolean) As String
        'albezo 12.2 has multiple level approval by simplePPP
        'GetUnsubmittedTooAndDAsOfBulkApproval
        Dim oEx As ApiException = Me.mCPEx.Clone()
        oEx.SetSource(New StackFrame)
        oEx.SetLogs(CType(8, CPLogLevelType), "Get work Defaults", "[GetWorkDefaults]")

        Dim sReturn As String = String.Empty
        Dim oParams As New ArrayList
        Dim oLookup As New ApiLookup
        Dim oDS As New DataSet
        Dim oClosedPeriodDS As New DataSet
        Dim oBillDS As New DataSet
        Dim sSql As String
        Dim oRoot As XElement = Nothing
        Dim oNode As XElement = Nothing

        Try
            oEx.SetLogs(CPLogLevelType.DebugDetail, sResourceId, "sResourceId: ")
            oEx.SetLogs(CPLogLevelType.DebugDetail, sRequestId, "sRequestId: ")
            oEx.SetLogs(CPLogLevelType.DebugDetail, daStartDate, "daStartDate: ")
            oEx.SetLogs(CPLogLevelType.DebugDetail, daEndDate, "daEndDate: ")
            oEx.SetLogs(CPLogLevelType.DebugDetail, bPPP, "bPPP: ")

            validateConnection()

            If Not COMUtility.IsValidId(sResourceId, False) And Not COMUtility.IsValidId(sRequestId, False) Then
                oEx.SetError(-7, "ResourceId or sRequestId is required.", True, "")
            End If

            ' The query is chosen by which id is empty: no request id filters by resource, no
            ' resource id filters by request, and both given filter by both.
            If sRequestId.Length = 0 Then
                sSql = "SELECT tr.TimeId FROM TimeApproverRecords tr WITH (NOLOCK)  INNER JOIN RequestTime t WITH (NOLOCK)  ON tr.TimeType= 'R' AND t.RequestTimeId = tr.TimeId WHERE t.ResourceId = ? AND (t.StartTime BETWEEN ? AND ?)"
                oParams.Add(New CPDBParameter("@ResId", DbType.Guid, COMUtility.String2Guid(sResourceId, False)))
                oParams.Add(New CPDBParameter("@dtStart", DbType.Date, daStartDate))
                oParams.Add(New CPDBParameter("@dtEnd", DbType.DateTime, daEndDate))
            ElseIf sResourceId.Length = 0 Then
                sSql = "SELECT tr.TimeId FROM TimeApproverRecords tr WITH (NOLOCK)  INNER JOIN RequestTime t WITH (NOLOCK)  ON tr.TimeType= 'R' AND t.RequestTimeId = tr.TimeId WHERE t.RequestId = ? AND (t.StartTime BETWEEN ? AND ?)"
                oParams.Add(New CPDBParameter("@RequestId", DbType.Guid, COMUtility.String2Guid(sRequestId, False)))
                oParams.Add(New CPDBParameter("@dtStart", DbType.Date, daStartDate))
                oParams.Add(New CPDBParameter("@dtEnd", DbType.DateTime, daEndDate))
            Else
                sSql = "SELECT tr.TimeId FROM TimeApproverRecords tr WITH (NOLOCK)  INNER JOIN RequestTime t WITH (NOLOCK)  ON tr.TimeType= 'R' AND t.RequestTimeId = tr.TimeId WHERE t.ResourceId = ? AND t.RequestId = ? AND (t.StartTime BETWEEN ? AND ?)"
                oParams.Add(New CPDBParameter("@ResId", DbType.Guid, COMUtility.String2Guid(sResourceId, False)))
                oParams.Add(New CPDBParameter("@RequestId", DbType.Guid, COMUtility.String2Guid(sRequestId, False)))
                oParams.Add(New CPDBParameter("@dtStart", DbType.Date, daStartDate))
                oParams.Add(New CPDBParameter("@dtEnd", DbType.DateTime, daEndDate))
            End If

            oLookup = New ApiLookup
            oLookup.CPConnection = Me.mCPCon
            oDS = oLookup.executeDataSet(sSql, oParams, CommandType.Text)
            If oLookup.CPException.HasError Then
                oEx.SetError(-1, oLookup.CPException.ToString, True, "")
            End If

            oParams = New ArrayList

            Using oDB As New DBAccess(mCPCon.ConnectionString, "SqlClient")
                If Not oDS Is Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then
                    '=================
                    Dim lCount As Integer
                    ' The flag is reset after each row, so one record in a closed period (-561)
                    ' drops only that record.
                    Dim bPassClosingValid As Boolean = True '//check each request time in the list

                    oRoot = XElement.Parse("<times/>")
                    For lCount = 0 To oDS.Tables(0).Rows.Count - 1
                        If Not bPPP Then
                            oParams.Clear()
                            sSql = "SELECT e.BillingOfficeId, t.ResourceId, t.StartTime FROM Engagement e WITH (NOLOCK)  INNER JOIN RequestTime t WITH (NOLOCK)  ON t.EngagementId = e.EngagementId AND e.Deleted=0 WHERE t.RequestTimeId=?"
                            oParams.Add(New CPDBParameter("@RequestTimeId", DbType.Guid, oDS.Tables(0).Rows(lCount).Item("TimeId")))
                            oBillDS = oDB.ExecuteDataSet(sSql, oParams, CommandType.Text, MissingSchemaAction.Add, 0)

                            If oBillDS.Tables(0).Rows.Count > 0 Then
                                oClosedPeriodDS = validateCutoffDate(oBillDS.Tables(0).Rows(0).Item("BillingOfficeId").ToString, oBillDS.Tables(0).Rows(0).Item("ResourceId").ToString, "T", CType(oBillDS.Tables(0).Rows(0).Item("StartTime"), Date))
                                '//check time start date with closing date, if in closingperiod, throw warning
                                If oClosedPeriodDS.Tables(0).Rows.Count > 0 AndAlso oClosedPeriodDS.Tables(0).Rows(0).Item("ApproveRecord").ToString.Equals("0") Then
                                    oEx.SetLogs(CPLogLevelType.DebugSummary, oDS.Tables(0).Rows(lCount).Item("TimeId").ToString, "RequestTimeId within closed period: ")
                                    oEx.SetError(-561, "", False, "")
                                    bPassClosingValid = False
                                End If
                            Else : oEx.SetError(-1, String.Empty, True, "")
                            End If
                        End If

                        If bPassClosingValid Then
                            oNode = New XElement("time")
                            oNode.SetAttributeValue("id", oDS.Tables(0).Rows(lCount).Item("TimeId"))
                            oNode.SetAttributeValue("level", 1)
                            oNode.SetAttributeValue("type", "r")
                            oRoot.Add(oNode)
                        End If
                        bPassClosingValid = True

                    Next lCount
                Else
                    ' No matching approver records gives -528 and an empty result.
                    oEx.SetError(-528, "", False, "")
                    sReturn = String.Empty
                End If
                If Not oRoot Is Nothing AndAlso oRoot.HasElements Then sReturn = oRoot.ToString
            End Using

        Catch ex As Exception
            sReturn = String.Empty
            oEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(oEx, False)
            If oEx.HasError Then oEx.WriteLogs(False)
            oEx.Dispose()
            oParams = Nothing
            If Not oLookup Is Nothing Then oLookup.Dispose()
            If Not oDS Is Nothing Then oDS.Dispose()
            If Not oBillDS Is Nothing Then oBillDS.Dispose()
            If Not oRoot Is Nothing Then oRoot = Nothing
            If Not oNode Is Nothing Then oNode = Nothing
        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Approves or rejects every approvable request time for a resource and/or request within the
    ''' dates and returns 0 unless the approval command reports a closed period. Rejection requires
    ''' a reason (-527) and skips the closed-period filtering; approval without the "PPP" feature
    ''' applies it. An empty selection returns -528.
    ''' </summary>
    Public Function ApproveOrReject(ByVal sResourceId As String, ByVal sRequestId As String, ByVal daStartDate As DateTime, ByVal daEndDate As DateTime, ByVal bAction As Boolean, Optional ByVal sReason As String = "") As Integer Implements IRequestTime.ApproveOrReject
        Dim oEx As ApiException = Me.mCPEx.Clone()
        oEx.SetSource(New System.Diagnostics.StackFrame())
        Dim sRejectOrApprove As String
        Dim bSimplePPPCmp As Boolean 'bSimplePPPCmp indicates whether user have purchased albezo 12.2 with SimplePPP feature
        Dim lRtn As Integer = -1
        Dim sRequestTimeXML As String

        Try
            oEx.SetLogs(CPLogLevelType.DebugDetail, sResourceId, "sResourceId: ")
            oEx.SetLogs(CPLogLevelType.DebugDetail, sRequestId, "sRequestId: ")
            oEx.SetLogs(CPLogLevelType.DebugDetail, daStartDate, "daStartDate: ")
            oEx.SetLogs(CPLogLevelType.DebugDetail, daEndDate, "daEndDate: ")
            oEx.SetLogs(CPLogLevelType.DebugDetail, bAction, "bAction: ")
            oEx.SetLogs(CPLogLevelType.DebugDetail, sReason, "sReason: ")

            Me.InitializeGlobalContext()
            'get request time by paremeters
            If sResourceId.Length = 0 And sRequestId.Length = 0 Then
                lRtn = -557
                oEx.SetError(lRtn, "sResourceId or sRequestId", True, "")
            End If

            If sResourceId.Length > 0 And COMUtility.IsValidId(sResourceId, False) = False Then
                lRtn = -7
                oEx.SetError(lRtn, "sResourceId", True, "")
            End If

            If sRequestId.Length > 0 And COMUtility.IsValidId(sRequestId, False) = False Then
                lRtn = -7
                oEx.SetError(lRtn, "sRequestId", True, "")
            End If

            If IsNothing(daStartDate) Then
                lRtn = -7
                oEx.SetError(lRtn, "daStartDate", True, "")
            End If

            If IsNothing(daEndDate) Then
                lRtn = -7
                oEx.SetError(lRtn, "daEndDate", True, "")
            End If

            If DateTime.Compare(daStartDate, daEndDate) > 0 Then
                lRtn = -556
                oEx.SetError(lRtn, "daStartDate", True, "")
            End If

            fillDefaultTime(daEndDate)

            'check if sReason to be mandatory, if we reject, sReason can not be empty
            If (CInt(bAction) = 0) And (Trim(sReason).Length = 0) Then
                lRtn = -527
                oEx.SetError(lRtn, "sReason", True, "")
            End If
            validateConnection()


            If CInt(bAction) = 0 Then
                sRejectOrApprove = "r"
            Else : sRejectOrApprove = "a"
            End If

            bSimplePPPCmp = True
            'Check feature identify which product was purchased 
            If sRejectOrApprove.Equals("a") And CPFeatures.CheckFeature(mCPCon.AlbezoUserId, "PPP") = False Then
                bSimplePPPCmp = False
            End If

            'get reuqest time by RequestTimeId, return: A node (t=request time)
            sRequestTimeXML = Me.GetApprovableRequestTimesXml(sResourceId, sRequestId, daStartDate, daEndDate, bSimplePPPCmp)

            If sRequestTimeXML <> String.Empty Then
                Dim retTimeApproverRecord As Albezo.BusinessServices.TimeApproval.TimeApprovalCommand = Nothing

                If sRejectOrApprove.Equals("a") Then 'approve it
                    ' Approvals are sent with mode "x"; rejections pass the reason instead.
                    sRejectOrApprove = "x"
                    retTimeApproverRecord = Albezo.BusinessServices.TimeApproval.TimeApprovalCommand.ApproveTimeRecords(CType(COMUtility.String2Guid(mCPCon.AlbezoUserId, False), Guid), sRequestTimeXML, sRejectOrApprove)
                ElseIf sRejectOrApprove.Equals("r") Then 'asume We are rejecting the request time
                    retTimeApproverRecord = Albezo.BusinessServices.TimeApproval.TimeApprovalCommand.RejectTimeRecords(CType(COMUtility.String2Guid(mCPCon.AlbezoUserId, False), Guid), sRequestTimeXML, sReason)
                End If

                If Not retTimeApproverRecord.inClosePeriod Then
                    lRtn = 0
                End If
            Else
                lRtn = -528
                oEx.SetError(lRtn, String.Empty, True, "")
            End If

        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            Me.mCPEx = oEx
            oEx.WriteLogs(False)
            oEx.Dispose()
        End Try

        ApproveOrReject = lRtn
    End Function


    ''' <summary>
    ''' Creates a request time from XML through a separate instance marked for Add, so
    ''' SetPropertiesByXML's lookups and resource defaulting follow the Add rules. When the XML maps
    ''' cleanly, Add runs and writes the new id back through sId. Errors from the helper instance
    ''' and from this method are both merged into mCPEx.
    ''' </summary>
    Public Function CreateByXML(ByVal sXML As String, Optional ByRef sId As String = "") As Integer Implements IRequestTime.CreateByXML
        Dim oSource As New StackFrame
        Dim myXMLDoc As XElement
        Dim oEx As ApiException = Me.mCPEx.Clone()
        Dim oApiRT As New ApiRequestTime
        Dim lReCode As Integer = -9

        Try
            oEx.SetSource(oSource)
            oSource = Nothing

            oApiRT._Action = CPObjectAction.Add
            oEx.SetLogs(CPLogLevelType.DebugDetail, "sXML", "")
            oEx.SetLogs(CType(8, CPLogLevelType), "Begin ApiTime.CreateByXML", "CreateByXML")

            myXMLDoc = XElement.Parse(COMUtility.CleanXMLString(sXML))

            oApiRT.CPConnection = Me.mCPCon
            oApiRT.CPClientCulture = Me.mClientCulture

            ' XML whose root has no child elements skips both steps and returns -9.
            If Not myXMLDoc Is Nothing And myXMLDoc.HasElements Then
                lReCode = oApiRT.SetPropertiesByXML(myXMLDoc.ToString, True)
                If lReCode = 0 Then
                    lReCode = oApiRT.Add(sId)
                Else
                    oEx.SetError(lReCode, "Error in CreateByXML.", True, "")
                End If

                If lReCode <> 0 Then
                    oEx.SetError(lReCode, "Error in CreateByXML", True, "")
                Else
                    oEx.SetLogs(CType(8, CPLogLevelType), "Successful creating request time record: " & oApiRT.Description, "Create request time")
                End If
            End If


        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(oApiRT.mCPEx, False)
            Me.mCPEx.CopyError(oEx, False)
            Me.mCPEx.WriteLogs(False)

            oEx.Dispose()
            myXMLDoc = Nothing
            oApiRT = Nothing
        End Try
        CreateByXML = lReCode
    End Function

    ''' <summary>
    ''' Updates a request time from XML. The id comes from sId, then from the XML, then from this
    ''' instance. The stored record is loaded first so fields missing from the XML keep their
    ''' values; the XML is then applied and Update runs. Returns 0 on success or the first failing
    ''' step's code.
    ''' </summary>
    Public Function UpdateByXML(ByVal sXML As String, Optional ByVal sId As String = "") As Integer Implements IRequestTime.UpdateByXML
        Dim oSource As New StackFrame
        Dim myXMLDoc As XElement
        Dim oEx As ApiException = Me.mCPEx.Clone()
        Dim oApiRT As New ApiRequestTime
        Dim sRequestTimeId As String = String.Empty
        Dim lReCode As Integer = -9

        Try
            oEx.SetSource(oSource)
            oSource = Nothing

            oApiRT._Action = CPObjectAction.Change
            oEx.SetLogs(CPLogLevelType.DebugDetail, sXML, "sXML:")
            oEx.SetLogs(CPLogLevelType.DebugDetail, sId, "sId:")
            oEx.SetLogs(CType(8, CPLogLevelType), "Begin ApiRequestTime.UpdateByXML", "UpdateByXML")

            'cleanup the extra "/root" after calling getById()
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If

            myXMLDoc = XElement.Parse(COMUtility.CleanXMLString(sXML))

            If sId = String.Empty Then
                If Not myXMLDoc.Element("requesttimeid") Is Nothing Then sRequestTimeId = myXMLDoc.Element("requesttimeid").Value
            Else
                sRequestTimeId = sId
            End If

            'Check request time id
            If sRequestTimeId.Length = 0 Then
                If Not Me.RequestTimeId Is Nothing AndAlso Me.RequestTimeId.Length <> 0 Then
                    sRequestTimeId = Me.RequestTimeId
                End If
            Else
                If COMUtility.IsValidId(sRequestTimeId, True) = False Then
                    lReCode = -7
                    oEx.SetError(lReCode, "The request time id is missing or not correct", True, "")
                End If
            End If

            oApiRT.CPConnection = Me.mCPCon
            oApiRT.CPClientCulture = Me.mClientCulture

            lReCode = oApiRT.GetById(sRequestTimeId)
            If lReCode = 0 Then
                If Not myXMLDoc Is Nothing And myXMLDoc.HasElements Then

                    'hide resource node first
                    If Not myXMLDoc.Element("resource") Is Nothing Then
                        ' The resource element is removed before mapping, so an update cannot
                        ' change the record's resource or trigger a resource lookup.
                        myXMLDoc.Element("resource").Remove()
                    End If

                    lReCode = oApiRT.SetPropertiesByXML(myXMLDoc.ToString, True)
                    If lReCode = 0 Then
                        ' The id is set again after mapping, so an id in the XML body cannot
                        ' redirect the update to another record.
                        oApiRT.RequestTimeId = sRequestTimeId
                        lReCode = oApiRT.Update()
                    Else
                        oEx.SetError(lReCode, "Error in call to SetPropertiesByXML.", True, "")
                    End If

                    If lReCode <> 0 Then
                        oEx.SetError(lReCode, "Error updating request time: date " & oApiRT.StartTime & " description " & oApiRT.Description, True, "")
                    Else
                        oEx.SetLogs(CType(8, CPLogLevelType), "Successful updating request time: date " & oApiRT.StartTime & " description " & oApiRT.Description, "Update request time")
                    End If
                End If
            Else
                oEx.SetError(lReCode, "GetById: Error retrieving request time data.", True, "")
            End If

        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(oApiRT.mCPEx, False)
            Me.mCPEx.CopyError(oEx, False)
            Me.mCPEx.WriteLogs(False)

            oEx.Dispose()
            myXMLDoc = Nothing
            oApiRT = Nothing
        End Try
        UpdateByXML = lReCode
    End Function

    Public Function GetXMLStructure() As String Implements IRequestTime.GetXMLStructure
        GetXMLStructure = Me._RequestTimeXMLTemplate
    End Function

    ''' <summary>
    ''' Fills an XML template with a stored request time. The template is the caller's XML or
    ''' GetXMLStructure; the id comes from the argument, the template's requesttimeid, or this
    ''' instance. Only tags named in the Select Case are filled and others pass through. On any
    ''' failure the caller's original XML is returned unchanged, which is an empty string when none
    ''' was given.
    ''' </summary>
    Public Function GetByXML(Optional ByVal sXML As String = "", Optional ByVal sRequestTimeId As String = "") As String Implements IRequestTime.GetByXML
        Dim oSource As New StackFrame
        Dim oDOM As New XmlDocument
        Dim oNodeList As XmlNodeList = Nothing
        Dim oEx As ApiException = Me.mCPEx.Clone()
        Dim oApiRT As New ApiRequestTime
        Dim sReturnString As String = String.Empty
        Dim lErrCode As Integer = 0
        Dim sTmpXML As String = sXML
        Try
            oEx.SetSource(oSource)
            oSource = Nothing

            ' sTmpXML already holds the caller's argument, so swapping in the default template
            ' here does not change what a failed call returns.
            If sXML = String.Empty Then sXML = Me.GetXMLStructure()

            oDOM.LoadXml(COMUtility.CleanXMLString(sXML))

            If sRequestTimeId = String.Empty Then
                If oDOM.SelectSingleNode("//requesttimeid") IsNot Nothing Then sReturnString = oDOM.SelectSingleNode("//requesttimeid").InnerXml
            Else
                sReturnString = sRequestTimeId
                COMUtility.IsValidId(sRequestTimeId, False)
            End If

            If sReturnString.Length = 0 Then sReturnString = Me.RequestTimeId
            If sReturnString Is Nothing OrElse sReturnString.Length = 0 Then
                lErrCode = -7
                oEx.SetWarnings(lErrCode, "Invalid or missing parameter: sRequestTimeId")
                Exit Try
            End If

            oApiRT.CPConnection = Me.mCPCon
            lErrCode = oApiRT.GetById(sReturnString)
            If lErrCode = 0 Then
                ' Only the direct children of the first requesttime element are filled, and each
                ' identity tag goes through AssignIdentityFieldValues with its own child nodes.
                If oDOM.SelectSingleNode("//requesttime").HasChildNodes Then
                    For Each xNode As XmlNode In oDOM.SelectSingleNode("//requesttime").ChildNodes
                        oNodeList = xNode.ChildNodes
                        'select case tag
                        Select Case xNode.Name
                            Case "createdby"
                                COMUtility.AssignIdentityFieldValues(oNodeList, oApiRT.CreatedBy.ActionPerson, True)
                            Case "createdon"
                                ' Dates equal to DateTime.MinValue are left out, so the template
                                ' keeps its blank element.
                                If IsDate(oApiRT.CreatedOn) AndAlso oApiRT.CreatedOn > DateTime.MinValue Then
                                    xNode.InnerText = oApiRT.CreatedOn
                                End If
                            Case "updatedby"
                                COMUtility.AssignIdentityFieldValues(oNodeList, oApiRT.UpdatedBy.ActionPerson, True)
                            Case "updatedon"
                                If IsDate(oApiRT.UpdatedOn) AndAlso oApiRT.UpdatedOn > DateTime.MinValue Then
                                    xNode.InnerText = oApiRT.UpdatedOn
                                End If
                            Case "requesttimeid"
                                If Not oApiRT.RequestTimeId = String.Empty Then
                                    xNode.InnerText = oApiRT.RequestTimeId
                                End If
                            Case "customer"
                                COMUtility.AssignIdentityFieldValues(oNodeList, oApiRT.Customer, True)
                            Case "engagement"
                                COMUtility.AssignIdentityFieldValues(oNodeList, oApiRT.Engagement, True)
                            Case "request"
                                COMUtility.AssignIdentityFieldValues(oNodeList, oApiRT.Request, False)
                            Case "timezone"
                                COMUtility.AssignIdentityFieldValues(oNodeList, oApiRT.TimeZone, False)
                            Case "resource"
                                COMUtility.AssignIdentityFieldValues(oNodeList, oApiRT.Resource, True)
                            Case "fedaudit"
                                xNode.InnerText = oApiRT.FedAudit
                            Case "bookedbyresource"
                                COMUtility.AssignIdentityFieldValues(oNodeList, oApiRT.BookedByResource, True)
                            Case "adjustedovertimehours"
                                xNode.InnerText = oApiRT.AdjustedOvertimeHours
                            Case "adjustedregularhours"
                                xNode.InnerText = oApiRT.AdjustedRegularHours
                            Case "adjustmentstatus"
                                xNode.InnerText = oApiRT.AdjustmentStatus
                            Case "adjustmenttimeparent"
                                xNode.InnerText = oApiRT.AdjustmentTimeParent
                            Case "adjustmenttimestatus"
                                xNode.InnerText = oApiRT.AdjustmentTimeStatus
                            Case "description"
                                ' An empty description leaves the template's text in place rather
                                ' than blanking it.
                                If Not oApiRT.Description = String.Empty Then xNode.InnerText = oApiRT.Description
                            Case "historycomments"
                                xNode.InnerText = oApiRT.HistoryComments
                            Case "overtimehours"
                                xNode.InnerText = oApiRT.OvertimeHours
                            Case "regularhours"
                                xNode.InnerText = oApiRT.RegularHours
                            Case "starttime"
                                xNode.InnerText = oApiRT.StartTime
                            Case "endtime"
                                xNode.InnerText = oApiRT.EndTime
                            Case "timecode1"
                                COMUtility.AssignIdentityFieldValues(oNodeList, oApiRT.TimeCode1, False)
                            Case "timecode2"
                                COMUtility.AssignIdentityFieldValues(oNodeList, oApiRT.TimeCode2, False)
                            Case "timecode3"
                                COMUtility.AssignIdentityFieldValues(oNodeList, oApiRT.TimeCode3, False)
                            Case "editable"
                                xNode.InnerText = oApiRT.Editable
                            Case "workcodecategory"
                                COMUtility.AssignIdentityFieldValues(oNodeList, oApiRT.WorkCodeCategory, False)
                            Case "workcode"
                                COMUtility.AssignIdentityFieldValues(oNodeList, oApiRT.WorkCode, False)
                            Case "worklocationgroup"
                                COMUtility.AssignIdentityFieldValues(oNodeList, oApiRT.WorkLocationGroup, False)
                            Case "worklocation"
                                COMUtility.AssignIdentityFieldValues(oNodeList, oApiRT.WorkLocation, False)
                        End Select
                    Next
                    sTmpXML = oDOM.InnerXml
                End If
            Else
                oEx.SetError(lErrCode, "GetByXML: Error retrieving Time data.", True, "")
            End If

        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(oEx, False)
            Me.mCPEx.WriteLogs(False)

            oEx.Dispose()
            oDOM = Nothing
            oApiRT = Nothing
        End Try

        GetByXML = sTmpXML

    End Function
    'THRESHOLD++++++++++++START
    <OnDeserialized()>
    Private Sub OnDeserialized(context As System.Runtime.Serialization.StreamingContext)
        ' Restores the non-null defaults that initial() sets, for any of these fields
        ' deserialization leaves Nothing, so later string and signature access behaves as it does
        ' on a newly built instance.
        If _CreatedBy Is Nothing Then
            _CreatedBy = New Signature
        End If
        If _UpdatedBy Is Nothing Then
            _UpdatedBy = New Signature
        End If
        If AdjustmentTimeParent Is Nothing Then
            AdjustmentTimeParent = String.Empty
        End If
        If AdjustmentTimeStatus Is Nothing Then
            AdjustmentTimeStatus = String.Empty
        End If
        If Description Is Nothing Then
            Description = String.Empty
        End If
        If HistoryComments Is Nothing Then
            HistoryComments = String.Empty
        End If
        If RequestTimeId Is Nothing Then
            RequestTimeId = String.Empty
        End If
    End Sub
    'THRESHOLD++++++++++++END
End Class
