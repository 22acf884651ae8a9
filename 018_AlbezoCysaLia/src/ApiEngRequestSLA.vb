' Exposes one engagement request SLA (response, resolution and escalation hours, service days and
' times, priority, product and request type) as a COM-visible object. Most values live in the
' inherited property bag mCPVars under their property names, with the metadata names registered
' once by initial. Add, Update and Delete never write the SLA alone: each loads the parent
' engagement, locks it, changes that engagement's SLA child collection, saves the whole engagement
' and unlocks it in Finally. Update and Delete first load a stored copy into _objOriginal, which
' the validation helpers read during Edit. Each method works on a clone of mCPEx and, in most
' methods, copies its errors and logs back to the instance one before returning.
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.CysaLia.COMUtility
Imports Albezo.CommonServices.DataAccess.CPDBParameter
Imports Albezo.BusinessServices.Engagement


''' <summary>
''' The fixed Guid gives COM clients a stable class identity. AutoDual generates a dual class
''' interface from the public members, so adding, removing or reordering public members changes what
''' COM callers see.
''' </summary>
<System.Runtime.InteropServices.Guid("6BEA00AF-ECF6-4dc5-819B-952B0E742075"), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class ApiEngRequestSLA
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.IEngRequestSLABase
    ''' <summary>
    ''' Holds the same GUID text as the Guid attribute above; change both together or the class
    ''' reports two different identities.
    ''' </summary>
    Friend Const ClassId As String = "6BEA00AF-ECF6-4dc5-819B-952B0E742075"

#Region "  Class constants & variables  "

    ''' <summary>
    ''' validateMetadata passes CPEntity.EngSupport directly, so keep the two in step.
    ''' </summary>
    Private Const _Entity As CPEntity = CPEntity.EngSupport
    Private Const _mVersion As String = "15.00"     'a service pack will always change at least the last 2 digits
    Private Const _ExternalClient As Boolean = True 'in SSO environment we need to know who is calling us

    ''' <summary>
    ''' The signatures are kept in plain fields, not in mCPVars, so the metadata validation and XML
    ''' loading that work on the bag do not cover them. Add and Update replace an absent or invalid
    ''' signature with one for the connection's user.
    ''' </summary>
    Private _CreatedBy As Signature
    Private _UpdatedBy As Signature
    Private _Deleted As Boolean

    ''' <summary>
    ''' Filled only inside Update and Delete, from a fresh GetById on a separate instance, and set
    ''' back to Nothing in their Finally blocks. checkDuplicate's non-Add branch and
    ''' validateMetadata's Edit branch read it, so those paths depend on it having been loaded
    ''' first.
    ''' </summary>
    Friend _objOriginal As ApiEngRequestSLA  'Holds the original object.
    ''' <summary>
    ''' Set from the XML action element by SetPropertiesByXML and reset to None by getRequestSLAId.
    ''' Add, Update, Delete and the validation helpers branch on mAction, which they set themselves,
    ''' not on this field.
    ''' </summary>
    Friend _Action As CPObjectAction

#Region "   BO attributess "

    ''' <summary>
    ''' The Shadows properties hide same-named base members and implement the interface directly
    ''' over the private fields declared above, so they bypass the property bag.
    ''' </summary>
    Public Shadows Property CreatedBy() As Albezo.CommonServices.DataTypes.Signature Implements Albezo.Base.BusinessBase.IEngRequestSLABase.CreatedBy
        Get
            Return _CreatedBy
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Signature)
            _CreatedBy = value
        End Set
    End Property

    Public Shadows Property Deleted() As Boolean Implements Albezo.Base.BusinessBase.IEngRequestSLABase.Deleted
        Get
            Return _Deleted
        End Get
        Set(ByVal value As Boolean)
            _Deleted = value
        End Set
    End Property

    ''' <summary>
    ''' Always reports the EngSupport constant, the same entity that validateMetadata passes to the
    ''' metadata validator.
    ''' </summary>
    Public Shadows ReadOnly Property Entity() As Albezo.CommonServices.Enumerations.CPEntity Implements Albezo.Base.BusinessBase.IEngRequestSLABase.Entity
        Get
            Entity = _Entity
        End Get
    End Property

    Public Shadows ReadOnly Property mVersion() As String Implements Albezo.Base.BusinessBase.IEngRequestSLABase.mVersion
        Get
            mVersion = _mVersion
        End Get
    End Property

    Public Shadows Property UpdatedBy() As Albezo.CommonServices.DataTypes.Signature Implements Albezo.Base.BusinessBase.IEngRequestSLABase.UpdatedBy
        Get
            Return _UpdatedBy
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Signature)
            _UpdatedBy = value
        End Set
    End Property

    ''' <summary>
    ''' Customer has no SetMetadata entry, so it is not mapped for metadata; GetById fills it and
    ''' initial sets it to an empty Identity.
    ''' </summary>
    Public Property Customer() As Albezo.CommonServices.DataTypes.Identity Implements IEngRequestSLABase.Customer
        Get
            Return CType(mCPVars.GetProperty("Customer"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("Customer", Value)
        End Set
    End Property

    Public Property Engagement() As Albezo.CommonServices.DataTypes.Identity Implements IEngRequestSLABase.Engagement
        Get
            Return CType(mCPVars.GetProperty("Engagement"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("Engagement", Value)
        End Set
    End Property

    ''' <summary>
    ''' The key for Exists, GetById, Update, Delete and hasSLAInvoiced. It is stored as text; each
    ''' of those callers turns it into a Guid, so it must hold a valid GUID string before any of
    ''' them run.
    ''' </summary>
    Public Property EngagementSLAId() As String Implements IEngRequestSLABase.EngagementSLAId
        Get
            Return CStr(mCPVars.GetProperty("EngagementSLAId"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("EngagementSLAId", DbType.String, Value)
        End Set
    End Property

    ''' <summary>
    ''' The key ApiEngagement matches this child against, in lower case like the XML ids it reads.
    ''' </summary>
    Friend ReadOnly Property Id() As String
        Get
            Return LCase(EngagementSLAId)
        End Get
    End Property

    ''' <summary>
    ''' Like every scalar property below, the getter converts the bag value with CBool, CDate,
    ''' CShort, CDec or CStr, so the stored value must convert to the declared type, while the
    ''' setter records the DbType next to the value.
    ''' </summary>
    Public Property By24x7() As Boolean Implements IEngRequestSLABase.By24x7
        Get
            Return CBool(mCPVars.GetProperty("By24x7"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("By24x7", DbType.Boolean, Value)
        End Set
    End Property

    ''' <summary>
    ''' validateMe compares this date with ExpiryDate only when both were assigned, and
    ''' PopulateRequestSLA copies it to the engagement only when it is not the default Date.
    ''' </summary>
    Public Property EffectiveDate() As Date Implements IEngRequestSLABase.EffectiveDate
        Get
            Return CDate(mCPVars.GetProperty("EffectiveDate"))
        End Get
        Set(ByVal Value As Date)
            mCPVars.SetProperty("EffectiveDate", DbType.DateTime, Value)
        End Set
    End Property

    ''' <summary>
    ''' When the SLA is not 24x7, validateMe requires 1 to 7. PopulateRequestSLA skips
    ''' Short.MinValue and writes 0 as a null day, so a day read back as 0 is stored as no day.
    ''' </summary>
    Public Property EndDay() As Short Implements IEngRequestSLABase.EndDay
        Get
            Return CShort(mCPVars.GetProperty("EndDay"))
        End Get
        Set(ByVal Value As Short)
            mCPVars.SetProperty("EndDay", DbType.Int16, Value)
        End Set
    End Property

    ''' <summary>
    ''' Held as text such as "17:30" and compared as text. validateMe accepts "00:00" through
    ''' "24:00" here, one more than StartTime allows.
    ''' </summary>
    Public Property EndTime() As String Implements IEngRequestSLABase.EndTime
        Get
            Return CStr(mCPVars.GetProperty("EndTime"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("EndTime", DbType.String, Value)
        End Set
    End Property

    ''' <summary>
    ''' validateMe accepts 0 to 99999.99 when assigned; PopulateRequestSLA treats -1 as leave the
    ''' engagement's escalation unchanged.
    ''' </summary>
    Public Property EscalationHours() As Decimal Implements IEngRequestSLABase.EscalationHours
        Get
            Return CDec(mCPVars.GetProperty("EscalationHours"))
        End Get
        Set(ByVal Value As Decimal)
            mCPVars.SetProperty("EscalationHours", DbType.Decimal, Value)
        End Set
    End Property

    ''' <summary>
    ''' GetById hands back Date.MinValue unchanged when the stored date is the minimum, and
    ''' validateMe skips the range check when this is the default Date.
    ''' </summary>
    Public Property ExpiryDate() As Date Implements IEngRequestSLABase.ExpiryDate
        Get
            Return CDate(mCPVars.GetProperty("ExpiryDate"))
        End Get
        Set(ByVal Value As Date)
            mCPVars.SetProperty("ExpiryDate", DbType.DateTime, Value)
        End Set
    End Property

    ''' <summary>
    ''' Set by GetById from hasSLAInvoiced, not from the list row, and PopulateRequestSLA never
    ''' copies it to the engagement.
    ''' </summary>
    Public Property Invoiced() As Boolean Implements IEngRequestSLABase.Invoiced
        Get
            Return CBool(mCPVars.GetProperty("Invoiced"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("Invoiced", DbType.Boolean, Value)
        End Set
    End Property

    Public Property License() As String Implements IEngRequestSLABase.License
        Get
            Return CStr(mCPVars.GetProperty("License"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("License", DbType.String, Value)
        End Set
    End Property

    Public Property Onsite() As Boolean Implements IEngRequestSLABase.Onsite
        Get
            Return CBool(mCPVars.GetProperty("Onsite"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("Onsite", DbType.Boolean, Value)
        End Set
    End Property

    ''' <summary>
    ''' Optional. An Identity whose Id is empty is skipped by validateMe, sent to the duplicate
    ''' check as Guid.Empty and written to the engagement as a null priority.
    ''' </summary>
    Public Property Priority() As Albezo.CommonServices.DataTypes.Identity Implements IEngRequestSLABase.Priority
        Get
            Return CType(mCPVars.GetProperty("Priority"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("Priority", Value)
        End Set
    End Property

    ''' <summary>
    ''' Required. validateMe records -345 when the Id is blank or invalid, and PopulateRequestSLA
    ''' copies it only when the Id is not empty.
    ''' </summary>
    Public Property Product() As Albezo.CommonServices.DataTypes.Identity Implements IEngRequestSLABase.Product
        Get
            Return CType(mCPVars.GetProperty("Product"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("Product", Value)
        End Set
    End Property

    ''' <summary>
    ''' Passed as text to the duplicate check and to getRequestSLAId's lookup; an empty value
    ''' becomes a null request type on the engagement.
    ''' </summary>
    Public Property RequestType() As String Implements IEngRequestSLABase.RequestType
        Get
            Return CStr(mCPVars.GetProperty("RequestType"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("RequestType", DbType.String, Value)
        End Set
    End Property

    ''' <summary>
    ''' Only filled by GetById from the row's description and never copied to the engagement.
    ''' </summary>
    Public Property RequestTypeName() As String Implements IEngRequestSLABase.RequestTypeName
        Get
            Return CStr(mCPVars.GetProperty("RequestTypeName"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("RequestTypeName", DbType.String, Value)
        End Set
    End Property

    ''' <summary>
    ''' Same rules as EscalationHours: validateMe range 0 to 99999.99, and -1 means
    ''' PopulateRequestSLA leaves the stored value as it is.
    ''' </summary>
    Public Property ResolutionHours() As Decimal Implements IEngRequestSLABase.ResolutionHours
        Get
            Return CDec(mCPVars.GetProperty("ResolutionHours"))
        End Get
        Set(ByVal Value As Decimal)
            mCPVars.SetProperty("ResolutionHours", DbType.Decimal, Value)
        End Set
    End Property

    Public Property ResponseHours() As Decimal Implements IEngRequestSLABase.ResponseHours
        Get
            Return CDec(mCPVars.GetProperty("ResponseHours"))
        End Get
        Set(ByVal Value As Decimal)
            mCPVars.SetProperty("ResponseHours", DbType.Decimal, Value)
        End Set
    End Property

    ''' <summary>
    ''' Paired with EndDay: validateMe needs 1 to 7 when a non-24x7 schedule is given, and
    ''' PopulateRequestSLA writes 0 as null and skips Short.MinValue.
    ''' </summary>
    Public Property StartDay() As Short Implements IEngRequestSLABase.StartDay
        Get
            Return CShort(mCPVars.GetProperty("StartDay"))
        End Get
        Set(ByVal Value As Short)
            mCPVars.SetProperty("StartDay", DbType.Int16, Value)
        End Set
    End Property

    ''' <summary>
    ''' validateMe accepts "00:00" through "23:59" and requires it to sort before EndTime as text,
    ''' for example "08:30" before "17:00".
    ''' </summary>
    Public Property StartTime() As String Implements IEngRequestSLABase.StartTime
        Get
            Return CStr(mCPVars.GetProperty("StartTime"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("StartTime", DbType.String, Value)
        End Set
    End Property

    ''' <summary>
    ''' Always copied to the engagement as an IdentityField of String, with no emptiness check.
    ''' </summary>
    Public Property TimeZone() As String Implements IEngRequestSLABase.TimeZone
        Get
            Return CStr(mCPVars.GetProperty("TimeZone"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("TimeZone", DbType.String, Value)
        End Set
    End Property

    Public Property TimeZoneName() As String Implements IEngRequestSLABase.TimeZoneName
        Get
            Return CStr(mCPVars.GetProperty("TimeZoneName"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("TimeZoneName", DbType.String, Value)
        End Set
    End Property

#End Region

#End Region

#Region "Private Methods and Functions"

    ''' <summary>
    ''' Resets the object to a blank state. The base reset runs first, then metadata mapping, then
    ''' fresh signatures and empty Identity objects, so later code can read Customer.Id,
    ''' Engagement.Id, Priority.Id or Product.Id without a Nothing check. SetPropertiesByXML calls
    ''' it when told not to keep existing values.
    ''' </summary>
    Protected Overrides Sub initial()
        MyBase.initial()

        ' Records this method as the error source; New creates mCPEx before calling initial for
        ' this reason.
        mCPEx.SetSource(New System.Diagnostics.StackFrame())
        setMetadataFields()

        _CreatedBy = New Signature()
        _UpdatedBy = New Signature()

        Customer = New Identity
        Engagement = New Identity
        Priority = New Identity
        Product = New Identity
    End Sub

    ''' <summary>
    ''' Registers, for each bag property, the field name the metadata validator uses, and for some
    ''' also a lowercase alias and a DbType. Customer has no entry, so only the properties listed
    ''' here take part in metadata mapping.
    ''' </summary>
    Private Sub setMetadataFields()
        With mCPVars
            .SetMetadata("By24x7", "Supp247")
            .SetMetadata("EffectiveDate", "SuppEffDate", "effectivedate", DbType.DateTime)
            .SetMetadata("EndDay", "SuppEndDay", "endday", DbType.Int16)
            .SetMetadata("EndTime", "SuppEndTime")
            .SetMetadata("EscalationHours", "SuppEscalation", "escalationhours", DbType.Decimal)
            .SetMetadata("ExpiryDate", "SuppExpDate".ToString, "expirydate", DbType.DateTime)
            .SetMetadata("License", "SuppLicense")
            .SetMetadata("Onsite", "SuppOnsite")
            .SetMetadata("Priority", "SuppPriority", "priority")
            .SetMetadata("Product", "SuppProduct", "product")
            .SetMetadata("RequestType", "SuppRequestType")
            .SetMetadata("ResolutionHours", "SuppResolution", "resolutionhours", DbType.Decimal)
            .SetMetadata("ResponseHours", "SuppResponse", "responsehours", DbType.Decimal)
            .SetMetadata("StartDay", "SuppStartDay", "startday", DbType.Int16)
            .SetMetadata("StartTime", "SuppStartTime")
            .SetMetadata("TimeZone", "SuppTimeZone")
            .SetMetadata("Engagement", "Engagement", "engagement")
            .SetMetadata("EngagementSLAId", "EngagementSLAId")
            .SetMetadata("Invoiced", "Invoiced")
            .SetMetadata("RequestTypeName", "RequestTypeName")
            .SetMetadata("TimeZoneName", "TimeZoneName")
        End With
    End Sub

    ''' <summary>
    ''' Asks the engagement service whether another SLA already has this engagement, product,
    ''' priority and request type. For Add the engagement comes from this object and the SLA id is
    ''' Guid.Empty; for Edit the engagement comes from _objOriginal and the SLA's own id is sent.
    ''' Example: an Add with a blank priority sends Guid.Empty for both priority and SLA id.
    ''' </summary>
    Private Function checkDuplicate() As Boolean
        'Purpose:   Check if the EngagementSLA already exists.
        'Called by: validateMe
        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        Dim sEngagementId As String = String.Empty
        Dim sEngagementSLAId As String = String.Empty
        Dim sPriority As String = String.Empty
        Dim sRequestType As String = String.Empty

        ' Same error pattern as most methods below: work on a clone of the instance mCPEx, then
        ' copy its errors back in Finally and write its logs, so nested helpers do not overwrite
        ' the caller's state mid-call.
        mCPEx.SetSource(New System.Diagnostics.StackFrame())

        Try
            validateConnection()

            'SetProperties
            If Me.mAction = CPObjectAction.Add Then
                sEngagementId = Me.Engagement.Id
            Else
                ' Every non-Add action reads the engagement id from the stored copy, so for Update
                ' the check runs against the engagement held in the database rather than whatever
                ' Engagement.Id the caller set.
                sEngagementId = _objOriginal.Engagement.Id
            End If

            If Me.mAction = CPObjectAction.Edit Then
                sEngagementSLAId = EngagementSLAId
            Else
                sEngagementSLAId = System.Guid.Empty.ToString
            End If

            If IsNothing(Me.Priority) = False AndAlso Me.Priority.Id.Length > 0 Then
                sPriority = Me.Priority.Id
            Else
                sPriority = System.Guid.Empty.ToString
            End If

            If IsNothing(Me.RequestType) = False Then
                sRequestType = Me.RequestType
            End If


            ' Extract the required fields from the object and call the Check Duplicate method on 
            ' Correct CheckCommand object
            Dim dto As Albezo.BusinessServices.Engagement.CheckCommand
            ' Each id is turned into a Guid here. An empty or malformed product, engagement or SLA
            ' id makes New Guid throw, and the Catch turns that into a False result with the error
            ' copied.
            dto = Albezo.BusinessServices.Engagement.CheckCommand.CheckDuplicateSLA(New System.Guid(sEngagementId), New System.Guid(Product.Id), New System.Guid(sPriority), sRequestType, New System.Guid(sEngagementSLAId))

            Return dto.Found
        Catch ex As Exception
            checkDuplicate = False
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Friend so GetById can fill Invoiced and so Update and Delete can block changes to an
    ''' invoiced SLA. Any exception yields False with the error copied back.
    ''' </summary>
    Friend Function hasSLAInvoiced(ByVal sEngagementSLAId As String) As Boolean
        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        mCPEx.SetSource(New System.Diagnostics.StackFrame())
        Try
            mCPEx.SetLogs(CPLogLevelType.Debug, sEngagementSLAId, "sEngagementSLAId:")

            ' A bad id records -7 before the connection check and the service call; the call
            ' itself would throw on a bad GUID and end in the Catch.
            If Not IsValidId(sEngagementSLAId, False) Then
                mCPEx.SetError(-7, "[sEngagementSLAId]", True, "")
            End If

            validateConnection()

            Dim dto As Albezo.BusinessServices.Engagement.CheckCommand
            dto = Albezo.BusinessServices.Engagement.CheckCommand.HasSLAInvoiced(New System.Guid(sEngagementSLAId))
            Return dto.Found
        Catch ex As Exception
            hasSLAInvoiced = False
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Used only by validateMe during Add, so a new SLA can be refused when its engagement already
    ''' has invoicing. Errors give False.
    ''' </summary>
    Private Function hasEngagementInvoiced(ByVal sEngagementId As String) As Boolean
        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        mCPEx.SetSource(New System.Diagnostics.StackFrame())
        Try
            mCPEx.SetLogs(CPLogLevelType.Debug, sEngagementId, "sEngagementId:")

            If Not IsValidId(sEngagementId, False) Then
                mCPEx.SetError(-7, "[sEngagementId]", True, "")
            End If

            validateConnection()

            Dim dto As Albezo.BusinessServices.Engagement.CheckCommand
            dto = Albezo.BusinessServices.Engagement.CheckCommand.HasEngagementInvoiced(New System.Guid(sEngagementId))
            Return dto.Found
        Catch ex As Exception
            hasEngagementInvoiced = False
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs every check in a fixed order and records each failure on its clone: invoiced engagement
    ''' on Add, product, priority, duplicates, date order, hour ranges, schedule, and finally
    ''' metadata. Add and Update call it after the connection check; Update must load _objOriginal
    ''' first.
    ''' </summary>
    Friend Function validateMe() As Boolean
        'Purpose:   Composite validation before persisting object.
        'Called by: Add, Update
        'Calls:     none
        Dim mCPEx As ApiException = Me.mCPEx.Clone()

        mCPEx.SetSource(New System.Diagnostics.StackFrame())
        Try
            ' Only new SLAs are blocked by engagement invoicing (-824); Update checks the SLA
            ' itself through hasSLAInvoiced instead.
            If Me.mAction = CPObjectAction.Add Then
                If hasEngagementInvoiced(Me.Engagement.Id) Then
                    mCPEx.SetError(-824, "", True, "")
                End If
            End If

            If Trim(Product.Id).Length = 0 OrElse _
              Not IsValidId(Product.Id, False) Then
                mCPEx.SetError(-345, "", True, "")
            End If

            ' Priority is optional, so it is validated only when its Id is non-blank. Example: Id
            ' "" skips this check, while a malformed Id records -13.
            If Trim(Priority.Id).Length > 0 And _
                Not IsValidId(Priority.Id, True) Then
                mCPEx.SetError(-13, "[Priority.Id]", True, "")
            End If

            ' Runs after the product check. An empty product Id makes checkDuplicate throw inside
            ' its own Try and return False, so only the -345 error appears for that case.
            If checkDuplicate() Then 'duplicate combination of product id, priority id and Request Type name
                mCPEx.SetError(-826, "", True, "")
            End If

            ' Compared only when both dates were set in this session; an ExpiryDate still at the
            ' default Date means no end, so any EffectiveDate passes.
            If mCPVars("EffectiveDate").ValueAssigned And _
              mCPVars("ExpiryDate").ValueAssigned Then
                If ExpiryDate <> Nothing AndAlso EffectiveDate > ExpiryDate Then
                    mCPEx.SetError(-333, "", True, "")
                End If
            End If

            ' Example: 100000 or -0.5 records -334, while 0 and 99999.99 pass. The decimal is
            ' widened to Double only for the upper bound.
            If mCPVars("ResponseHours").ValueAssigned And _
              (ResponseHours < 0 Or CDbl(ResponseHours) > 99999.99) Then
                mCPEx.SetError(-334, "", True, "")
            End If

            If mCPVars("ResolutionHours").ValueAssigned And _
              (ResolutionHours < 0 Or CDbl(ResolutionHours) > 99999.99) Then
                mCPEx.SetError(-335, "", True, "")
            End If

            If mCPVars("EscalationHours").ValueAssigned And _
              (EscalationHours < 0 Or CDbl(EscalationHours) > 99999.99) Then
                mCPEx.SetError(-336, "", True, "")
            End If

            ' The schedule block runs only for non-24x7 SLAs where at least one of the four
            ' schedule fields was set, and then all four become required. Example: By24x7 False
            ' with only StartDay 2 set records -338, -339 and -330 for the missing end day, start
            ' time and end time.
            If By24x7 = False And (mCPVars("StartDay").ValueAssigned Or mCPVars("EndDay").ValueAssigned Or mCPVars("StartTime").ValueAssigned Or mCPVars("EndTime").ValueAssigned) Then
                If Not mCPVars("StartDay").ValueAssigned Then
                    mCPEx.SetError(-337, "", True, "")
                ElseIf StartDay < 1 Or StartDay > 7 Then
                    mCPEx.SetError(-331, "", True, "")
                End If

                If Not mCPVars("EndDay").ValueAssigned Then
                    mCPEx.SetError(-338, "", True, "")
                ElseIf EndDay < 1 Or EndDay > 7 Then
                    mCPEx.SetError(-332, "", True, "")
                End If

                If Not mCPVars("StartTime").ValueAssigned Then
                    mCPEx.SetError(-339, "", True, "")
                ElseIf StartTime < "00:00" Or StartTime > "23:59" Then
                    mCPEx.SetError(-346, "", True, "")
                End If

                If Not mCPVars("EndTime").ValueAssigned Then
                    mCPEx.SetError(-330, "", True, "")
                ElseIf EndTime < "00:00" Or EndTime > "24:00" Then
                    mCPEx.SetError(-344, "", True, "")
                End If

                ' Text comparison again: "09:00" to "17:00" passes, while "17:00" to "09:00", or
                ' equal times, record -343. This also runs when one of the times was missing.
                If StartTime >= EndTime Then
                    mCPEx.SetError(-343, "", True, "")
                End If

            End If

            'BypassMetadataCheck (int) 1=No System validation, 2=No Field Value validation [Optional - default=0] 
            If Not BypassMetadataCheck = CPMetadataCheck.NoSysValidation Then
                ' Skipped when BypassMetadataCheck is NoSysValidation, which SetPropertiesByXML
                ' sets from a bypassmetadatacheck element of 1. Each failure log is copied to the
                ' clone, then -89 is set with the count. Example: three failing fields give "3
                ' items failed."
                Dim lstLogs As CPLogs = validateMetadata()
                If lstLogs.Count > 0 Then
                    For n As Short = 0 To CShort(lstLogs.Count - 1)
                        mCPEx.AddLog(lstLogs(n))
                    Next n
                    mCPEx.SetError(-89, lstLogs.Count & " items failed.", True, "")
                End If
            End If
            ' Reached whenever no exception leaves the checks above; False comes only from the
            ' Catch.
            Return True
        Catch ex As Exception
            validateMe = False
            mCPEx.CopyError(ex, True)
        Finally
            ' This Finally writes the clone's logs only when it holds an error, and, unlike most
            ' methods here, does not copy them to the instance mCPEx.
            If mCPEx.HasError Then
                mCPEx.WriteLogs(False)
            End If
            mCPEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends the bag to the metadata validator for EngSupport. Add passes the current values only;
    ''' Edit also passes the SLA id and the original's bag, so _objOriginal must be loaded. For any
    ''' other action the empty list created here is returned, meaning no failures.
    ''' </summary>
    Private Function validateMetadata() As CPLogs
        'Purpose:   validate metadata values before persisting an object.
        'Called by: validateMe
        '1.1    Load metadata via OM
        '1.2    Validate each value against metadata rules (check data types and run any FieldTypes validation code) and add any errors to mCPEx.Logs using AddLog. 
        Dim iError As Integer
        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        mCPEx.SetSource(New System.Diagnostics.StackFrame())

        Dim lstLogs As New CPLogs             'list of invalid fields 
        Dim m As New ApiMetadata
        m.CPConnection = mCPCon
        Try
            If Me.mAction = CPObjectAction.Add Then
                lstLogs = m.Validate(CPEntity.EngSupport, mCPVars, Me.BypassMetadataCheck, Me.mAction)
            ElseIf Me.mAction = CPObjectAction.Edit Then
                lstLogs = m.Validate(CPEntity.EngSupport, mCPVars, Me.BypassMetadataCheck, Me.mAction, Me.EngagementSLAId, _objOriginal.mCPVars)
            End If

            If iError = 0 AndAlso IsNothing(lstLogs) = False Then
                Dim iFailure As Integer = lstLogs.Count
                If iFailure = 0 Then
                    mCPEx.SetLogs(CPLogLevelType.Info, "Validate Metadata successfully.", "")
                Else
                    mCPEx.SetLogs(CPLogLevelType.Info, CStr(iFailure), "Total invalid fields:")
                    ' The failing field logs go both into this clone's logs and back to validateMe
                    ' through the return value, which adds them to its own clone as well.
                    mCPEx.Logs.Append(lstLogs)
                End If
            End If
        Catch ex As Exception
            mCPEx.CopyError(ex, False)
        Finally
            m = Nothing
            If mCPEx.HasError Then
                Me.mCPEx.CopyError(mCPEx, True)
            End If
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try
        Return lstLogs
    End Function

    ''' <summary>
    ''' Maps an action given as a number or a name. Numbers: "1" Add, "2" Edit, "3" Delete, "9"
    ''' Noop. Names are matched case-insensitively against the enum names, so "EDIT" and "edit" both
    ''' give Edit. Anything else records -845.
    ''' </summary>
    Private Function ConvertAction(ByVal oSwitchSetting As Object, _
               ByVal bisInputNumeric As Boolean) As CPObjectAction

        Dim oStackFrame As New System.Diagnostics.StackFrame()
        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        mCPEx.SetSource(oStackFrame)
        oStackFrame = Nothing

        If bisInputNumeric = True Then
            Select Case CStr(oSwitchSetting)
                Case "1"
                    Return CPObjectAction.Add
                Case "2"
                    Return CPObjectAction.Edit
                Case "3"
                    Return CPObjectAction.Delete
                Case "9"
                    Return CPObjectAction.Noop
                Case Else
                    mCPEx.SetError(-845, "[Engagement Request SLAs].", True, "")
            End Select
        Else
            Select Case oSwitchSetting.ToString.ToLower
                Case CPObjectAction.Add.ToString.ToLower
                    Return CPObjectAction.Add
                Case CPObjectAction.Edit.ToString.ToLower
                    Return CPObjectAction.Edit
                Case CPObjectAction.Delete.ToString.ToLower
                    Return CPObjectAction.Delete
                Case CPObjectAction.Noop.ToString.ToLower
                    Return CPObjectAction.Noop
                Case Else
                    mCPEx.SetError(-845, "[Engagement Request SLAs].", True, "")
            End Select
        End If
    End Function

    ''' <summary>
    ''' Loads this object from an XML fragment and returns 0 on success, -9 or -10 for a bad or
    ''' unknown engagementslaid, and -9 when an exception occurs. Action is read before the id
    ''' because the id rules depend on it; the remaining elements go to xmlNodeToEntity, and the
    ''' bypass setting comes last.
    ''' </summary>
    Friend Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Integer
        'Purpose:   1. Take the XML;
        '           2. Populate the passed in Object with the XML values.
        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        Dim oStackFrame As New System.Diagnostics.StackFrame()
        Dim mXElement As System.Xml.Linq.XElement
        Dim sEngagementSLAId As String = String.Empty 'used to set the _Action in callback function
        Dim iError As Integer = -9

        Try
            mCPEx.SetSource(oStackFrame)
            oStackFrame = Nothing

            ' Removes a root wrapper so one element remains for Parse. Example:
            ' "<root><x><action>2</action></x></root>" becomes "<x><action>2</action></x>", and
            ' the action is then read from x's children.
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If

            mXElement = System.Xml.Linq.XElement.Parse(COMUtility.CleanXMLString(sXML))

            ' bNotInitialize defaults to True, which keeps the current values and overlays the
            ' XML. Passing False clears the object through initial first, so the XML fills a blank
            ' object.
            If Not bNotInitialize Then
                initial()
            End If

            If Not mXElement.Element("action") Is Nothing Then
                Dim sAction As String = String.Empty
                Dim bisInputNumeric As Boolean = True

                sAction = mXElement.Element("action").Value
                If Not IsNumeric(sAction) Then
                    bisInputNumeric = False
                End If
                _Action = ConvertAction(sAction, bisInputNumeric)
            End If

            ' For Edit or Delete, a blank engagementslaid falls back to the id already on this
            ' object, so a caller can load the object first and send XML without the id.
            If Not mXElement.Element("engagementslaid") Is Nothing Then
                sEngagementSLAId = mXElement.Element("engagementslaid").Value
                If Trim(sEngagementSLAId).Length = 0 Then
                    If _Action = CPObjectAction.Edit OrElse _
                      _Action = CPObjectAction.Delete Then
                        If Not EngagementSLAId Is Nothing Then
                            sEngagementSLAId = EngagementSLAId
                        End If
                    End If
                End If

                ' A non-empty id must be a valid GUID, else -9 is returned at once. For Edit and
                ' Delete it must also exist in the database, else -10. For Add it is only stored.
                If sEngagementSLAId.Length > 0 Then
                    If IsValidId(sEngagementSLAId, False) Then
                        If _Action = CPObjectAction.Edit OrElse _
                          _Action = CPObjectAction.Delete Then
                            If Exists(sEngagementSLAId) = False Then
                                mCPEx.SetError(-10, "Invalid EngagementSLAId.", False, "")
                                iError = -10
                                Return iError
                            End If
                        End If
                        Me.EngagementSLAId = sEngagementSLAId
                    Else
                        mCPEx.SetError(-9, "Invalid EngagementSLAId.", False, "")
                        iError = -9
                        Return iError
                    End If
                End If
            End If

            Dim mXmlDoc As New System.Xml.XmlDocument
            ' The XElement is read back as an XmlNode because xmlNodeToEntity takes the
            ' XmlDocument node type rather than a LINQ element.
            xmlNodeToEntity(mXmlDoc.ReadNode(mXElement.CreateReader), False)

            ' When the element is missing the bypass is reset to None, so a reused object does not
            ' keep the bypass from an earlier load.
            If Not mXElement.Element("bypassmetadatacheck") Is Nothing Then
                Dim sBypassMetadataCheck As String = String.Empty
                Dim bisInputNumeric As Boolean = True
                sBypassMetadataCheck = mXElement.Element("bypassmetadatacheck").Value
                If Not IsNumeric(sBypassMetadataCheck) Then
                    bisInputNumeric = False
                End If
                Me.BypassMetadataCheck = BypassMetadataCheckConvert(sBypassMetadataCheck, bisInputNumeric)
            Else
                Me.BypassMetadataCheck = CPMetadataCheck.None
            End If

            ' Puts back the id resolved above if the load left EngagementSLAId empty for an Edit
            ' or Delete.
            If _Action = CPObjectAction.Edit OrElse _
              _Action = CPObjectAction.Delete Then
                If Len(Me.EngagementSLAId) = 0 Then
                    Me.EngagementSLAId = sEngagementSLAId
                End If
            End If

            ' Only reached when nothing threw; any exception keeps the initial -9.
            iError = 0
        Catch ex As Exception
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx, False)
            ' Unlike most methods here, this writes the instance's logs and disposes the clone
            ' instead of just clearing it.
            Me.mCPEx.WriteLogs(False)
            mCPEx.Dispose()
            mXElement = Nothing
        End Try
        Return iError
    End Function

    ''' <summary>
    ''' Looks up the SLA id for an engagement, product, priority and request type through the
    ''' engagement service. Blank engagement or product records -7 and returns "". A blank priority
    ''' is sent as Guid.Empty. The service's "-11" and "-10" replies become errors and an empty
    ''' result. It also resets _Action to None.
    ''' </summary>
    Friend Function getRequestSLAId(ByVal sEngagementId As String, ByVal sProductId As String, ByVal sPriorityId As String, ByVal sRequestType As String) As String
        Dim oStackFrame As New System.Diagnostics.StackFrame()
        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        Dim res As String = String.Empty

        Try
            mCPEx.SetSource(oStackFrame)
            oStackFrame = Nothing
            _Action = CPObjectAction.None

            mCPEx.SetLogs(CPLogLevelType.Debug, sEngagementId, "sEngagementId: ")
            mCPEx.SetLogs(CPLogLevelType.Debug, sProductId, "sProductId: ")
            mCPEx.SetLogs(CPLogLevelType.Debug, sPriorityId, "sPriorityId: ")
            mCPEx.SetLogs(CPLogLevelType.Debug, sRequestType, "sRequestType: ")

            If Len(sEngagementId) = 0 OrElse _
              Len(sProductId) = 0 Then
                mCPEx.SetError(-7, "", False, "")
                Return res
            End If

            validateConnection()

            If Len(sPriorityId) = 0 Then sPriorityId = System.Guid.Empty.ToString
            If Len(sEngagementId) = 0 Then sEngagementId = System.Guid.Empty.ToString
            If Len(sProductId) = 0 Then sProductId = System.Guid.Empty.ToString

            Dim dto As Albezo.BusinessServices.Engagement.CheckCommand
            dto = Albezo.BusinessServices.Engagement.CheckCommand.GetRequestSLAId(New System.Guid(sEngagementId), _
                    New System.Guid(sProductId), _
                    New System.Guid(sPriorityId), _
                    sRequestType)

            res = dto.ReturnString
            If res = "-11" Then
                res = ""
                mCPEx.SetError(-11, "", False, "")
            ElseIf res = "-10" Then
                res = ""
                mCPEx.SetError(-10, "The engagement request sla cannot be found.", False, "")
            End If
        Catch ex As Exception
            res = ""
            mCPEx.CopyError(ex, False)
        Finally
            Me.mCPEx.CopyError(mCPEx, False)
            Me.mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Turns the XML bypass value into a CPMetadataCheck and never fails. Example: "1" or
    ''' "nosysvalidation" gives NoSysValidation, "2" or its enum name gives NoValueValidation, and
    ''' "5" or "x" gives None.
    ''' </summary>
    Private Function BypassMetadataCheckConvert(ByVal oSwitchSetting As Object, _
             ByVal bisInputNumeric As Boolean) As CPMetadataCheck

        If bisInputNumeric = True Then
            Select Case CStr(oSwitchSetting)
                Case "1"
                    Return CPMetadataCheck.NoSysValidation
                Case "2"
                    Return CPMetadataCheck.NoValueValidation
                Case Else
                    Return CPMetadataCheck.None
            End Select
        Else
            Select Case oSwitchSetting.ToString.ToLower
                Case CPMetadataCheck.NoSysValidation.ToString.ToLower
                    Return CPMetadataCheck.NoSysValidation
                Case CPMetadataCheck.NoValueValidation.ToString.ToLower
                    Return CPMetadataCheck.NoValueValidation
                Case Else
                    Return CPMetadataCheck.None
            End Select
        End If
    End Function

#End Region

#Region "Public Methods and Functions"

    ''' <summary>
    ''' mCPEx must exist before initial runs, because initial calls mCPEx.SetSource.
    ''' </summary>
    Public Sub New()
        ' Constructor
        mCPEx = New ApiException()
        initial()
    End Sub

    ''' <summary>
    ''' Adds this SLA to its engagement and returns 0 on success, -9 when the engagement is not
    ''' savable or the caller id cannot be used, and earlier codes (-1, -239, -14) when the flow
    ''' stops before saving. On return sId holds the new SLA id, or an empty string when nothing was
    ''' saved. Order: validate, default the signature, load and lock the engagement, choose the id,
    ''' populate, save, unlock.
    ''' </summary>
    Public Overrides Function Add(Optional ByRef sId As String = "") As Integer
        'Purpose:   Add new record and return its object Id of the added object
        'Called by: all client interfaces.
        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        Dim iError As Integer
        Dim iRet As Integer
        mCPEx.SetSource(New System.Diagnostics.StackFrame())
        mCPEx.SetLogs(CPLogLevelType.Debug, sId, "sId:")
        mAction = CPObjectAction.Add
        Dim sEngagementSLAId As String = String.Empty
        Dim sLockedBy As String = String.Empty
        Dim objLockEng As ApiEngagement = Nothing
        Dim mEngagement As EngagementEntity = Nothing

        Try
            iError = -1
            ' The engagement id must be a valid GUID because it is later turned into a Guid for
            ' the load and the lock.
            If IsValidId(Me.Engagement.Id, False) = False Then
                iError = -239
                mCPEx.SetError(-239, "", True, "")
            End If

            InitializeGlobalContext()
            validateConnection()

            If Not validateMe() Then
                iError = -14
                mCPEx.SetError(-14, "Validation failed.", True, "")
            End If

            ' The empty Then branch keeps a caller-supplied CreatedBy when its person id is valid;
            ' otherwise the connection's user becomes the creator.
            If Not _CreatedBy Is Nothing AndAlso IsValidId(_CreatedBy.ActionPerson.Id, False) Then
            Else
                _CreatedBy = New Signature(mCPCon.AlbezoUserId)
            End If

            'retrieve Engagement to add request SLA to it
            Try
                ' Rraf, Lm and TotRev are given 100, 0 and 0 when null, the same defaults Update
                ' applies, because the whole engagement is saved back and not only the SLA.
                mEngagement = EngagementEntity.GetEngagement(New System.Guid(Me.Engagement.Id), True)
                If mEngagement.Rraf Is Nothing Then
                    mEngagement.Rraf = 100
                End If
                If mEngagement.Lm Is Nothing Then
                    mEngagement.Lm = 0
                End If
                If mEngagement.TotRev Is Nothing Then
                    mEngagement.TotRev = 0
                End If

            Catch t As Csla.DataPortalException When TypeOf t.BusinessException Is Albezo.CommonServices.BO.RecordNotFoundException
                iRet = -10
                mCPEx.SetError(iRet, "The Engagement does not exist.", False, "")
            End Try

            ' LockEngagement returns the name of whoever holds the lock. A lock held by another
            ' user records -832; the Finally releases the lock whenever objLockEng was created,
            ' even when a later step fails.
            objLockEng = New ApiEngagement()
            objLockEng.CPConnection = mCPCon
            sLockedBy = objLockEng.LockEngagement(Me.Engagement.Id, True)
            If Trim(sLockedBy).Length > 0 AndAlso sLockedBy <> mCPCon.LoginUser.Name Then
                mCPEx.SetError(-832, "[" & sLockedBy & "]", True, "")
            End If

            If Not mEngagement Is Nothing Then
                ' A caller-supplied sId must be a valid GUID and not already used; otherwise a new
                ' GUID is made. Example: sId "" gets Guid.NewGuid, and that value is returned
                ' through sId after saving.
                If Len(sId) > 0 Then
                    If IsValidId(sId, False) = False Then
                        mCPEx.SetError(-7, "[sId]", True, "")
                    End If
                    sEngagementSLAId = sId
                    If Exists(sId) Then
                        mCPEx.SetError(-7, "The Engagement SLA Id already exists.", True, "")
                    End If
                Else
                    sEngagementSLAId = Guid.NewGuid.ToString
                End If

                ' Adds a new child to the engagement's SLA collection with this id and the current
                ' values; mAction is Add, which PopulateRequestSLA relies on.
                PopulateRequestSLA(mEngagement, sEngagementSLAId)

                ' When the engagement's rules fail, every broken rule is listed in the error text
                ' and both ids are cleared, so the caller gets -9 and an empty sId.
                If mEngagement.IsSavable Then
                    Try
                        mEngagement.Save()
                        Me.EngagementSLAId = sEngagementSLAId
                        iError = 0
                        iRet = 0
                        Me.mCPEx.SetLogs(CPLogLevelType.Audit, "Successfully saved new engagement request SLA.", "")
                    Catch ex As Exception
                        iError = iRet
                        sEngagementSLAId = String.Empty
                        mCPEx.CopyError(ex, True)
                    End Try
                Else
                    iRet = -9
                    iError = -9
                    Me.EngagementSLAId = String.Empty
                    sEngagementSLAId = String.Empty

                    Dim sbBuild As New System.Text.StringBuilder
                    sbBuild.AppendFormat("Add Engagement Request SLA failed:")
                    sbBuild.AppendLine()
                    For Each br As Csla.Rules.BrokenRule In mEngagement.GetAllBrokenRules()
                        sbBuild.AppendFormat("RuleName: {0} Description: {1}", br.RuleName, br.Description)
                        sbBuild.AppendLine()
                    Next
                    mCPEx.SetError(iRet, sbBuild.ToString(), False, "")
                End If
            End If

        Catch ex1 As Exception
            ' Any unexpected error clears the id, so the Finally hands back an empty sId.
            sId = String.Empty
            sEngagementSLAId = String.Empty
            mCPEx.CopyError(ex1, True)
        Finally
            If Not objLockEng Is Nothing Then
                sLockedBy = objLockEng.LockEngagement(Me.Engagement.Id, False)
                objLockEng = Nothing
            End If
            ' sId carries the result out by reference: the saved id on success, empty otherwise.
            sId = sEngagementSLAId
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try
        Return iError
    End Function

    ''' <summary>
    ''' Removes an SLA from its engagement and returns 0 on success or a negative code. A non-blank
    ''' sId replaces EngagementSLAId. The stored SLA is loaded to learn its engagement, the
    ''' engagement is locked, the child is found and removed, and the engagement is saved.
    ''' validateMe is not called, but an invoiced SLA records -823.
    ''' </summary>
    Public Overrides Function Delete(Optional ByVal sId As String = "") As Integer
        'Purpose:   Delete the specified object.
        'Called by: all client interfaces.
        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        mCPEx.SetSource(New System.Diagnostics.StackFrame())
        mCPEx.SetLogs(CPLogLevelType.Debug, sId, "sId:")
        mAction = CPObjectAction.Delete
        Dim iError As Integer
        Dim iRet As Integer
        Dim sLockedBy As String = String.Empty
        Dim objLockEng As ApiEngagement = Nothing
        Dim mEngagement As EngagementEntity = Nothing
        Dim o_Sla As SLAEntity = Nothing
        Dim sEngagementId As String = String.Empty
        Try
            iError = -1

            If Trim(sId).Length > 0 Then
                EngagementSLAId = sId
            End If

            If Not IsValidId(EngagementSLAId, False) Then
                iError = -7
                mCPEx.SetError(-7, "[EngagementSLAId]", True, "")
            End If

            InitializeGlobalContext()
            validateConnection()

            If hasSLAInvoiced(EngagementSLAId) Then
                mCPEx.SetError(-823, "[EngagementSLAId]", True, "")
            End If

            'retrieve engagement request sla object from SQL implementation
            _objOriginal = New ApiEngRequestSLA()
            _objOriginal.CPConnection = mCPCon
            ' A separate instance is used so loading the stored values does not overwrite this
            ' object's values; only the engagement id is copied across.
            iRet = _objOriginal.GetById(EngagementSLAId)
            If iRet = 0 Then
                sEngagementId = _objOriginal.Engagement.Id
                Me.Engagement.Id = sEngagementId
            Else
                mCPEx.SetError(iRet, "Retrieve existing engagement object failed.", True, "")
            End If

            objLockEng = New ApiEngagement()
            objLockEng.CPConnection = mCPCon
            ' Locks the engagement found through the stored SLA, not any engagement id the caller
            ' set; the Finally unlocks the same id.
            sLockedBy = objLockEng.LockEngagement(sEngagementId, True)
            If Trim(sLockedBy).Length > 0 AndAlso sLockedBy <> mCPCon.LoginUser.Name Then
                mCPEx.SetError(-832, "[" & sLockedBy & "]", True, "")
            End If

            'retrieve Engagement to remove request SLA from it
            Try
                mEngagement = EngagementEntity.GetEngagement(New System.Guid(sEngagementId), True)
            Catch t As Csla.DataPortalException When TypeOf t.BusinessException Is Albezo.CommonServices.BO.RecordNotFoundException
                iRet = -10
                mCPEx.SetError(iRet, "The Engagement does not exist.", False, "")
            End Try

            If Not mEngagement Is Nothing Then
                If Not mEngagement.SLA Is Nothing Then
                    ' delete member object by id from collection
                    o_Sla = mEngagement.SLA.FindItem(New Guid(COMUtility.ValidatedId(Me.EngagementSLAId, False, False)))
                    If o_Sla Is Nothing Then
                        mCPEx.SetError(-10, "The Engagement Request SLA cannot be found for the engagement: [" & mEngagement.EngagementId.ToString() & "]", True, "")
                    Else
                        mEngagement.SLA.Remove(o_Sla)
                    End If
                End If

                If mEngagement.IsSavable Then
                    Try
                        mEngagement.Save()
                        iError = 0
                        iRet = 0
                        Me.mCPEx.SetLogs(CPLogLevelType.Audit, "Successfully Deleted existing engagement request SLA.", "")
                    Catch ex As Exception
                        iError = iRet
                        mCPEx.CopyError(ex, True)
                    End Try
                Else
                    iRet = -9
                    iError = -9
                    Dim sbBuild As New System.Text.StringBuilder
                    For Each br As Csla.Rules.BrokenRule In mEngagement.GetAllBrokenRules()
                        sbBuild.AppendFormat("RuleName: {0} Description: {1}", br.RuleName, br.Description)
                        sbBuild.AppendLine()
                    Next
                    mCPEx.SetError(iRet, sbBuild.ToString(), False, "")
                End If
            End If

        Catch ex1 As Exception
            mCPEx.CopyError(ex1, True)
        Finally
            ' Unlocks with the same engagement id used for the lock and drops _objOriginal so
            ' later calls don't see stale original values.
            If Not objLockEng Is Nothing Then
                sLockedBy = objLockEng.LockEngagement(sEngagementId, False)
                objLockEng = Nothing
            End If
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
            _objOriginal = Nothing
        End Try
        Return iError
    End Function

    ''' <summary>
    ''' Checks for a non-deleted EngagementSLA row with this id. A blank sId falls back to
    ''' EngagementSLAId, and any error yields False. SetPropertiesByXML and Add use it to test ids.
    ''' </summary>
    Public Overrides Function Exists(Optional ByVal sId As String = "") As Boolean
        'Purpose:   Determines if a given sId exists in the database.
        'Called by: all client interfaces.
        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        mCPEx.SetSource(New System.Diagnostics.StackFrame())
        Dim bData As Boolean
        Try
            mCPEx.SetLogs(CPLogLevelType.Debug, sId, "sId:")

            If Trim(sId).Length = 0 Then sId = EngagementSLAId

            If Not IsValidId(sId, False) Then
                mCPEx.SetError(-7, "[sId]", True, "")
            End If

            validateConnection()

            Dim sSQL As String = _
                "SELECT 1 FROM EngagementSLA WITH (NOLOCK) WHERE Deleted = 0 AND EngagementSLA = ? "
            Dim cpParameters As New ArrayList
            cpParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@EngagementSLA", System.Data.DbType.Guid, COMUtility.String2Guid(sId, False)))

            Dim objLookup As New ApiLookup()
            objLookup.CPConnection = mCPCon
            bData = objLookup.exists(sSQL, cpParameters)

            mCPEx.SetLogs(CPLogLevelType.Info, CStr(bData), "")
            cpParameters = Nothing
        Catch ex As Exception
            bData = False
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try
        Return bData
    End Function

    ''' <summary>
    ''' Fills this object from the SLA list service for one id and returns 0, -7 for an invalid id
    ''' (with an early return), -10 when no row comes back, or -1 after an exception. Only the first
    ''' row is used. Invoiced comes from a second service call, not from the row.
    ''' </summary>
    Public Overrides Function GetById(Optional ByVal sId As String = "") As Integer
        'Purpose:   1. Given an Id retrieve an item; 
        '           2. Populate the passed in Object with the values retrieved from SQL, for CP UI
        ' if the passed in Object was not previously initial, meaning, if it did not come with existing values, pass in the Object as new
        Dim mCPEx As ApiException = Me.mCPEx.Clone()

        Dim iError As Integer
        mCPEx.SetSource(New System.Diagnostics.StackFrame())
        Try
            'Initialize the error.
            iError = -1

            Me.mCPEx.SetLogs(CPLogLevelType.Debug, sId, "sId:")

            If Trim(sId).Length = 0 Then sId = Me.EngagementSLAId

            If Not IsValidId(sId, False) Then
                iError = -7
                mCPEx.SetError(-7, "[sId]", False, "")
                Return iError
            End If

            InitializeGlobalContext()
            validateConnection()

            Dim dto As Albezo.CommonServices.Shared.NameValueLists.EngagementRequestSLANameValueList
            dto = Albezo.CommonServices.Shared.NameValueLists.EngagementRequestSLANameValueList.GetRequestSLA(New System.Guid(sId))
            If IsNothing(dto) = False And dto.Count > 0 Then
                Me.EngagementSLAId = dto(0).Value.EngagementRequestSLAId.ToString
                Me.Customer = New Albezo.CommonServices.DataTypes.Identity(dto(0).Value.CustomerId.ToString, dto(0).Value.CustomerName, dto(0).Value.CustomerAltName)
                Me.Engagement = New Albezo.CommonServices.DataTypes.Identity(dto(0).Value.EngagementId.ToString, dto(0).Value.EngagementName, dto(0).Value.EngagementAltName)
                Me.Invoiced = hasSLAInvoiced(Me.EngagementSLAId)
                Me.By24x7 = dto(0).Value.By24x7
                Me.EffectiveDate = dto(0).Value.EffectiveDate.Date
                ' When DBNull2Nothing yields Nothing, CShort gives 0, which PopulateRequestSLA
                ' later writes as a null day.
                Me.EndDay = CShort(DBNull2Nothing(dto(0).Value.EndDay))
                Me.EndTime = dto(0).Value.EndTime
                Me.EscalationHours = CDec(DBNull2Nothing(dto(0).Value.EscalationHours))
                'See BR54361, the SmartDate defaults to 1/1/1753 if it is not initialized. Current UI does the same thing as our API, 
                'never, ever initializing it before calling Get. When it gets to the UI, it automatically converts it to 1/1 /1900 by default and when it inserts, it will not let you insert anything lower. 
                'This is creating an issue with edit SLA API. We are converting it in Utility but the SmartDate class is converting it back to 1/1/1753, which is what is being sent out in XML 
                'and UI is assigning to the property and cannot save this change. To solve this issue, in Get method, we are returning the MinValue if the date returned is the MinValue.
                If dto(0).Value.ExpiryDate.Date = Date.MinValue Then
                    Me.ExpiryDate = Date.MinValue
                Else
                    Me.ExpiryDate = dto(0).Value.ExpiryDate.Date
                End If
                Me.License = dto(0).Value.License
                Me.Onsite = dto(0).Value.Onsite
                'priority id and name
                If IsNothing(DBNull2Nothing(dto(0).Value.Priority)) = False Then
                    Me.Priority = New Albezo.CommonServices.DataTypes.Identity(dto(0).Value.Priority.ToString, dto(0).Value.PriorityName)
                End If
                ' product id and name
                If IsNothing(DBNull2Nothing(dto(0).Value.ProductId)) = False Then
                    ' The Id is written into the existing Product Identity instead of replacing
                    ' it, and the Name is set even when no product id came back.
                    Me.Product.Id = dto(0).Value.ProductId.ToString
                End If
                Me.Product.Name = dto(0).Value.ProductName
                'request type and request type name
                Me.RequestType = dto(0).Value.RequestType
                Me.RequestTypeName = dto(0).Value.RTDescription
                Me.ResolutionHours = CDec(DBNull2Nothing(dto(0).Value.ResolutionHours))
                Me.ResponseHours = CDec(DBNull2Nothing(dto(0).Value.ResponseHours))
                Me.StartDay = CShort(DBNull2Nothing(dto(0).Value.StartDay))
                Me.StartTime = dto(0).Value.StartTime
                Me.TimeZone = dto(0).Value.TimeZone
                Me.TimeZoneName = dto(0).Value.TimeZoneName
                Dim sValue As String
                ' Signatures are rebuilt only when the row has a person id; otherwise the empty
                ' signatures from initial remain.
                If IsNothing(DBNull2Nothing(dto(0).Value.CreatedBy)) = False Then
                    sValue = dto(0).Value.CreatedBy.ToString
                    Me.CreatedBy = New Albezo.CommonServices.DataTypes.Signature(ValidatedId(sValue, True, False), dto(0).Value.CreatedByName, dto(0).Value.CreatedByAltName, DBNull2Nothing(dto(0).Value.CreatedOn.Date))
                End If
                If IsNothing(DBNull2Nothing(dto(0).Value.UpdatedBy)) = False Then
                    sValue = dto(0).Value.UpdatedBy.ToString
                    Me.UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(ValidatedId(sValue, True, False), dto(0).Value.UpdatedByName, dto(0).Value.UpdatedByAltName, DBNull2Nothing(dto(0).Value.UpdatedOn.Date))
                End If

                ' A loaded object starts with full metadata checking, whatever bypass was set
                ' before the load.
                BypassMetadataCheck = CPMetadataCheck.None
                iError = 0
            Else
                iError = -10
                mCPEx.SetError(-10, "No data found.", False, "")
            End If

        Catch ex As Exception
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try
        Return iError
    End Function

    ''' <summary>
    ''' Saves this SLA's current values into its engagement. The stored copy is loaded first because
    ''' validateMe's Edit paths read _objOriginal. An invoiced SLA records -823. UpdatedBy defaults
    ''' to the connection's user, and the engagement is locked, populated through the Edit branch,
    ''' saved and unlocked. Returns 0 on success or a negative code.
    ''' </summary>
    Public Overrides Function Update() As Integer
        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        Dim iError As Integer

        mCPEx.SetSource(New System.Diagnostics.StackFrame())
        mAction = CPObjectAction.Edit
        Dim iRet As Integer
        Dim sLockedBy As String = String.Empty
        Dim objLockEng As ApiEngagement = Nothing
        Dim mEngagement As EngagementEntity = Nothing
        Try
            iError = -1

            If Not IsValidId(Me.EngagementSLAId, False) Then
                iError = -825
                mCPEx.SetError(-825, "[EngagementSLAId]", True, "")
            End If

            InitializeGlobalContext()
            validateConnection()

            _objOriginal = New ApiEngRequestSLA()
            _objOriginal.CPConnection = mCPCon

            ' Must come before validateMe: checkDuplicate takes the engagement id and
            ' validateMetadata takes the original values from this copy.
            iRet = _objOriginal.GetById(Me.EngagementSLAId)
            If iRet <> 0 Then
                mCPEx.SetError(iRet, "Retrieve existing object failed.", True, "")
            End If

            If hasSLAInvoiced(Me.EngagementSLAId) Then
                mCPEx.SetError(-823, "[EngagementSLAId]", True, "")
            End If

            If Not validateMe() Then
                iError = -14
                mCPEx.SetError(-14, "Validation failed.", True, "")
            End If

            If Not _UpdatedBy Is Nothing AndAlso IsValidId(_UpdatedBy.ActionPerson.Id, False) Then
            Else
                _UpdatedBy = New Signature(mCPCon.AlbezoUserId)
            End If

            objLockEng = New ApiEngagement()
            objLockEng.CPConnection = mCPCon
            sLockedBy = objLockEng.LockEngagement(Me.Engagement.Id, True)
            If Trim(sLockedBy).Length > 0 AndAlso sLockedBy <> mCPCon.LoginUser.Name Then
                mCPEx.SetError(-832, "[" & sLockedBy & "]", True, "")
            End If

            'retrieve Engagement to update request SLA in it
            Try
                ' Loads the engagement named on this object, so Engagement.Id must be set; the
                ' null defaults match the ones Add applies.
                mEngagement = EngagementEntity.GetEngagement(New System.Guid(Me.Engagement.Id), True)
                If mEngagement.Rraf Is Nothing Then
                    mEngagement.Rraf = 100
                End If
                If mEngagement.Lm Is Nothing Then
                    mEngagement.Lm = 0
                End If
                If mEngagement.TotRev Is Nothing Then
                    mEngagement.TotRev = 0
                End If

            Catch t As Csla.DataPortalException When TypeOf t.BusinessException Is Albezo.CommonServices.BO.RecordNotFoundException
                iRet = -10
                mCPEx.SetError(iRet, "The Engagement does not exist.", False, "")
            End Try

            If Not mEngagement Is Nothing Then
                ' The empty id is ignored in the Edit branch, which finds the existing child by
                ' EngagementSLAId.
                PopulateRequestSLA(mEngagement, String.Empty)

                If mEngagement.IsSavable Then
                    Try
                        mEngagement.Save()
                        iError = 0
                        iRet = 0
                        Me.mCPEx.SetLogs(CPLogLevelType.Audit, "Successfully saved existing engagement request SLA.", "")
                    Catch ex As Exception
                        iError = iRet
                        mCPEx.CopyError(ex, True)
                    End Try
                Else
                    iRet = -9
                    iError = -9
                    Dim sbBuild As New System.Text.StringBuilder
                    sbBuild.AppendFormat("Update Engagement Request SLA failed:")
                    sbBuild.AppendLine()
                    For Each br As Csla.Rules.BrokenRule In mEngagement.GetAllBrokenRules()
                        sbBuild.AppendFormat("RuleName: {0} Description: {1}", br.RuleName, br.Description)
                        sbBuild.AppendLine()
                    Next
                    mCPEx.SetError(iRet, sbBuild.ToString(), False, "")
                End If
            End If

        Catch ex As Exception
            mCPEx.CopyError(ex, True)
        Finally
            If Not objLockEng Is Nothing Then
                sLockedBy = objLockEng.LockEngagement(Me.Engagement.Id, False)
                objLockEng = Nothing
            End If
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
            _objOriginal = Nothing
        End Try

        Return iError
    End Function

    ''' <summary>
    ''' Copies this object's values into one SLA child of the engagement: a new child for Add, using
    ''' sEngagementSLAId, which must be a valid GUID, or the existing child with EngagementSLAId for
    ''' Edit. Sentinel values decide what is copied: Short.MinValue days and -1 hours are skipped, a
    ''' 0 day becomes null, and default dates are not copied. There is no Catch, so exceptions go to
    ''' the caller's outer Catch.
    ''' </summary>
    Private Sub PopulateRequestSLA(ByRef mEngagement As EngagementEntity, Optional ByVal sEngagementSLAId As String = "")
        Dim objItemRequestSLA As SLAEntity = Nothing
        Dim oStackFrame As New System.Diagnostics.StackFrame()
        Dim mCPEx As ApiException = Me.mCPEx.Clone
        mCPEx.SetSource(oStackFrame)
        oStackFrame = Nothing

        If Me.mAction = CPObjectAction.Add Then
            objItemRequestSLA = mEngagement.SLA.NewItem()
            objItemRequestSLA.EngagementSLA = New Guid(sEngagementSLAId)

        ElseIf Me.mAction = CPObjectAction.Edit Then
            objItemRequestSLA = mEngagement.SLA.FindItem(New Guid(COMUtility.ValidatedId(Me.EngagementSLAId, False, False)))
            If objItemRequestSLA Is Nothing Then
                mCPEx.SetError(-10, "The Engagement Request SLA cannot be found for the engagement: [" & mEngagement.EngagementId.ToString() & "]", True, "")
            End If
        End If

        With objItemRequestSLA
            .ExternalClient = True
            ' The child's own metadata check is bypassed; Add and Update run validateMe before
            ' reaching here.
            .SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.BypassAll)

            If String.IsNullOrEmpty(Me.Product.Id) = False Then
                .ProductId = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(Me.Product.Id))
            End If

            ' Example: Priority.Id "" or the braced Guid.Empty text gives a null priority; any
            ' other Id must parse as a Guid or New Guid throws.
            If String.IsNullOrEmpty(Me.Priority.Id) OrElse Me.Priority.Id = "{00000000-0000-0000-0000-000000000000}" Then
                .Priority = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of System.Nullable(Of Guid))(CType(Nothing, System.Nullable(Of Guid)))
            Else
                .Priority = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of System.Nullable(Of Guid))(New Guid(Me.Priority.Id))
            End If

            .By24x7 = Me.By24x7
            .EndTime = Me.EndTime
            .StartTime = Me.StartTime
            ' Compared without regard to case against the empty string, so only an empty
            ' RequestType becomes a null field; any other text, such as "ABC", is copied.
            If String.Compare(RequestType, "", True) = 0 Then
                .RequestType = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of String)(Nothing)
            Else
                .RequestType = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of String)(New String(Me.RequestType))
            End If

            ' Example: StartDay 3 is copied, 0 clears the day on the engagement, and
            ' Short.MinValue leaves the stored day unchanged.
            If Me.StartDay <> Short.MinValue Then
                If Me.StartDay = 0 Then
                    .StartDay = Nothing
                Else
                    .StartDay = Me.StartDay
                End If
            End If

            If Me.EndDay <> Short.MinValue Then
                If Me.EndDay = 0 Then
                    .EndDay = Nothing
                Else
                    .EndDay = Me.EndDay
                End If
            End If

            ' A value of -1 means leave the stored escalation alone; 0 and other values are
            ' copied.
            If Me.EscalationHours <> -1 Then
                .Escalation = Me.EscalationHours
            End If
            'when nothing set, this automatically defaults to 1/1/1753
            If Me.EffectiveDate <> Nothing Then .EffectiveDate = Me.EffectiveDate
            'when nothing set, this automatically defaults to 1/1/1753
            If Me.ExpiryDate <> Nothing Then .ExpiryDate = Me.ExpiryDate
            .TimeZone = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of String)(New String(Me.TimeZone))
            .Onsite = Me.Onsite
            .License = Me.License

            If Me.ResolutionHours <> -1 Then .Resolution = Me.ResolutionHours
            If Me.ResponseHours <> -1 Then .Response = Me.ResponseHours
        End With

    End Sub

    ''' <summary>
    ''' Returns every request SLA, up to iRetRows (passed to the list service as given, -1 by
    ''' default), as a DataSet. The rows are projected to six columns and the object adapter builds
    ''' a table from that list. An empty result records -10 and returns Nothing, as does any
    ''' exception.
    ''' </summary>
    Public Overrides Function GetList(Optional ByVal iRetRows As Short = -1) As DataSet
        'Purpose:   Return a list of engagement request SLAs as a data set.
        'Calls:     none
        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        mCPEx.SetSource(New System.Diagnostics.StackFrame())
        Dim mDS As DataSet = Nothing
        Dim dto As Albezo.CommonServices.Shared.NameValueLists.EngagementRequestSLANameValueList
        Dim cpObjects As Object = Nothing
        Dim cpObjectsAdapter As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter
        Dim dsReturn As System.Data.DataSet = New System.Data.DataSet
        mCPEx.SetLogs(CPLogLevelType.Debug, CStr(CInt(iRetRows)), "iRetRows:")
        Try
            InitializeGlobalContext()
            validateConnection()

            dto = Albezo.CommonServices.Shared.NameValueLists.EngagementRequestSLANameValueList.GetList(iRetRows)
            If IsNothing(dto) = False And dto.Count > 0 Then

                ' The anonymous type's member names become the table's column names; the SLA id
                ' column is renamed EngagementSLA.
                cpObjects = (From e In dto _
                                 Select e.Value.CustomerId, e.Value.EngagementId, e.Value.EngagementName, EngagementSLA = e.Value.EngagementRequestSLAId, e.Value.ProductId, e.Value.ProductName).ToList()

                cpObjectsAdapter.Fill(dsReturn, cpObjects)
                mDS = dsReturn
            Else
                mCPEx.SetError(-10, "[GetList]", False, "")
            End If
        Catch ex As Exception
            mDS = Nothing
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try

        Return mDS
    End Function

    ''' <summary>
    ''' Returns all SLAs of one engagement as a DataSet with most SLA columns. An invalid id records
    ''' -7; no rows records -10, with the same "[GetList]" text GetList uses, and returns Nothing.
    ''' </summary>
    Public Function GetByEngagementId(ByVal sEngagementId As String) As DataSet
        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        mCPEx.SetSource(New System.Diagnostics.StackFrame())
        Dim mDS As DataSet = Nothing
        Dim dto As Albezo.CommonServices.Shared.NameValueLists.EngagementRequestSLANameValueList
        Dim cpObjects As Object = Nothing
        Dim cpObjectsAdapter As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter
        Dim dsReturn As System.Data.DataSet = New System.Data.DataSet

        Try

            Me.mCPEx.SetLogs(CPLogLevelType.Debug, sEngagementId, "sEngagementId:")

            If Not IsValidId(sEngagementId, False) Then
                mCPEx.SetError(-7, "[sEngagementId]", True, "")
            End If


            InitializeGlobalContext()
            validateConnection()

            dto = Albezo.CommonServices.Shared.NameValueLists.EngagementRequestSLANameValueList.GetSLAsByEngagementId(New System.Guid(sEngagementId))
            If IsNothing(dto) = False And dto.Count > 0 Then
                cpObjects = (From e In dto _
                                 Select e.Value.CustomerId, e.Value.EngagementId, e.Value.EngagementRequestSLAId, e.Value.ProductId, e.Value.ProductName, e.Value.By24x7, e.Value.CreatedBy, e.Value.CreatedOn, e.Value.EffectiveDate, e.Value.EndDay, e.Value.EndTime, _
                                 e.Value.EscalationHours, e.Value.ExpiryDate, e.Value.License, e.Value.Onsite, e.Value.Priority, e.Value.PriorityName, e.Value.RequestType, e.Value.RTDescription, e.Value.ResolutionHours, e.Value.StartDay, e.Value.StartTime, _
                                 e.Value.TimeZone, e.Value.TimeZoneName, e.Value.UpdatedBy, e.Value.UpdatedOn).ToList()
                cpObjectsAdapter.Fill(dsReturn, cpObjects)
                mDS = dsReturn
            Else
                mCPEx.SetError(-10, "[GetList]", False, "")
            End If
        Catch ex As Exception
            mDS = Nothing
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try

        Return mDS
    End Function

    ''' <summary>
    ''' Lists the products offered for engagement SLAs as a DataSet with category, number, open and
    ''' close dates, unit cost and currency. No rows records -10 and returns Nothing.
    ''' </summary>
    Public Function GetProducts() As DataSet
        'Purpose:   Return a list of products available for engagement SLAs
        'Calls:     none
        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        mCPEx.SetSource(New System.Diagnostics.StackFrame())
        Dim mDS As DataSet = Nothing
        Dim dto As Albezo.CommonServices.Shared.NameValueLists.ProductNameValueList
        Dim cpObjects As Object = Nothing
        Dim cpObjectsAdapter As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter
        Dim dsReturn As System.Data.DataSet = New System.Data.DataSet

        Try
            InitializeGlobalContext()
            validateConnection()
            dto = Albezo.CommonServices.Shared.NameValueLists.ProductNameValueList.GetProductsForEngSLAs()
            If IsNothing(dto) = False And dto.Count > 0 Then
                cpObjects = (From e In dto _
                                 Select e.Value.ProductCategoryId, e.Value.ProductId, e.Value.ProductName, e.Value.ProductNumber, e.Value.ProductOpenDate, e.Value.ProductCloseDate, e.Value.ProductUnitCost, e.Value.ProductCurrency).ToList()
                cpObjectsAdapter.Fill(dsReturn, cpObjects)
                mDS = dsReturn
            Else
                mCPEx.SetError(-10, "[GetProducts]", False, "")
            End If

        Catch ex As Exception
            mDS = Nothing
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try

        Return mDS
    End Function

    ''' <summary>
    ''' After deserialization, fills any missing signature or string value so later reads and the
    ''' trims in validation see empty values instead of Nothing. The string values go through the
    ''' property setters, so they land in the bag with their DbType; the Identity properties are not
    ''' restored here.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserialized()> _
    Private Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
        If _CreatedBy Is Nothing Then _CreatedBy = New Signature()
        If _UpdatedBy Is Nothing Then _UpdatedBy = New Signature()
        If EngagementSLAId Is Nothing Then EngagementSLAId = String.Empty
        If EndTime Is Nothing Then EndTime = String.Empty
        If License Is Nothing Then License = String.Empty
        If RequestType Is Nothing Then RequestType = String.Empty
        If RequestTypeName Is Nothing Then RequestTypeName = String.Empty
        If StartTime Is Nothing Then StartTime = String.Empty
        If TimeZone Is Nothing Then TimeZone = String.Empty
        If TimeZoneName Is Nothing Then TimeZoneName = String.Empty
    End Sub

#End Region
End Class
