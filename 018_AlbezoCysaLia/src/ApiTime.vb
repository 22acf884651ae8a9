Imports Albezo.Base.BusinessBase
Imports bs = Albezo.BusinessServices
Imports System.Xml.XPath
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports Albezo.Base.BusinessBase.TimeEnumerations
Imports Albezo.BusinessServices
Imports System.Runtime.Serialization
Imports cs = Albezo.CommonServices
Imports cs2 = Albezo.BusinessServices
''' <summary>
''' Represents a TimeEntity - one row in a time spreadsheet, a business object.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
  <Guid("84DED3E9-EE58-4cfc-95B5-B1EC89C30DD7")> _
Partial Public Class ApiTime : Inherits APIEntityBase : Implements ITimeBase

  ''' <summary>
  ''' Must stay equal to the Guid attribute on this class, since both name the same COM class
  ''' identity; with AutoDual, COM clients also bind to the member layout of this class.
  ''' </summary>
  Friend Const ClassId As String = "84DED3E9-EE58-4cfc-95B5-B1EC89C30DD7"

#Region "Statics"
  Private Const _Entity As CPEntity = CPEntity.Time
  Private Const _mVersion As String = "17.00"
  Private Const _NULLGUID As String = "{00000000-0000-0000-0000-000000000000}"
  Private Const _ExternalClient As Boolean = True

#End Region

#Region "Member Variables"
  Private _oTime As bs.Timesheet.TimeEntity
  Private mvarTimeId As String
  Private mvarTaskId As String
  Private mvarResourceId As String
  Private mvarDescription As String
  Private mvarTimeDate As DateTime
  Private mvarBookedByResourceId As String
  Private mvarRegularHours As Double
  Private mvarOvertimeHours As Double
  Private mvarTimeCode1 As String
  Private mvarTimeCode2 As String
  Private mvarTimeCode3 As String
  Private mvarStartTime As DateTime
  Private mvarAdjustmentStatus As Boolean
  Private mvarAdjustmentTimeStatus As String
  Private mvarAdjustmentTimeParent As String
  Private mvarAdjustedRegularHours As Double
  Private mvarAdjustedOvertimeHours As Double
  Private mVarWorkLocationGroupId As String
  Private mVarWorkLocationId As String
  Private mvarWorkCodeCategoryID As String
  Private mvarWorkCodeID As String
  Private mvarHistoryComments As String
  Private mvarCreatedBy As String
  Private mvarCreatedOn As DateTime
  Private _Action As Base.BusinessBase.CPObjectAction
  Private mbAllowTALocOverride As Boolean
  Private mbAllowTAWorkCodeOverride As Boolean
  Private msDefWorkLocationGroupId As String = String.Empty
  Private msDefWorkLocationId As String = String.Empty
  Private msDefWorkCodeCategoryId As String = String.Empty
  Private msDefWorkCodeId As String = String.Empty
  Private mColumnArray() As Object

#End Region

#Region " Properties "

  ''' <summary>
  ''' Returns the Signature for the creating resource of the time data.
  ''' </summary>
  Public Property CreatedBy As Albezo.CommonServices.DataTypes.Signature Implements Base.BusinessBase.IBusinessPropertyBase.CreatedBy

  ''' <summary>
  ''' Retrieves or sets the date stamp for when the time was created.
  ''' </summary>
  Public Property CreatedOn As Date
    Get
      Return mCPVars.GetProperty("CreatedOn")
    End Get
    Set(ByVal Value As Date)
      mCPVars.SetProperty("CreatedOn", DbType.DateTime, Value)
    End Set
  End Property

  Property Deleted As Boolean Implements IBusinessPropertyBase.Deleted

  Public ReadOnly Property Entity As CPEntity Implements IBusinessPropertyBase.Entity
    Get
      Return _Entity
    End Get
  End Property

  Public ReadOnly Property mVersion As String Implements IBusinessPropertyBase.mVersion
    Get
      Return _mVersion
    End Get
  End Property

  ''' <summary>
  ''' Returns the Signature for the resource who most recently updated the time data.
  ''' </summary>
  Public Property UpdatedBy As Albezo.CommonServices.DataTypes.Signature Implements Base.BusinessBase.IBusinessPropertyBase.UpdatedBy

  ''' <summary>
  ''' Retrieves or sets the date stamp for the most recently updated time data.
  ''' </summary>
  Public Property UpdatedOn As Date
    Get
      Return mCPVars.GetProperty("UpdatedOn")
    End Get
    Set(ByVal Value As Date)
      mCPVars.SetProperty("UpdatedOn", DbType.DateTime, Value)
    End Set
  End Property

  ''' <summary>
  ''' Retrieves or sets the overtime hours for the time entity.
  ''' </summary>
  Public Property AdjustedOvertimeHours As Decimal Implements ITimeBase.AdjustedOvertimeHours
    Get
      ' The stored value is returned as Decimal through an implicit conversion of the object
      ' mCPVars holds.
      Return mCPVars.GetProperty("AdjustedOvertimeHours")
    End Get
    Set(ByVal Value As Decimal)
      mCPVars.SetProperty("AdjustedOvertimeHours", DbType.Decimal, Value)
    End Set
  End Property

  ''' <summary>
  ''' Retrieves or sets the Regular hours for the time entity.
  ''' </summary>
  Public Property AdjustedRegularHours As Decimal Implements ITimeBase.AdjustedRegularHours
    Get
      Return mCPVars.GetProperty("AdjustedRegularHours")
    End Get
    Set(ByVal Value As Decimal)
      mCPVars.SetProperty("AdjustedRegularHours", DbType.Decimal, Value)
    End Set
  End Property

  ''' <summary>
  ''' Retrieves or sets the Adjusted Time Parent for the time entity.
  ''' </summary>
  Public Property AdjustmentTimeParent As String Implements ITimeBase.AdjustmentTimeParent
    Get
      Return mCPVars.GetProperty("AdjustmentTimeParent")
    End Get
    Set(ByVal value As String)
      mCPVars.SetProperty("AdjustmentTimeParent", DbType.String, value)
    End Set
  End Property

  ''' <summary>
  ''' Retrieves or sets the Time Status for the time entity.
  ''' </summary>
  Public Property AdjustmentTimeStatus As String Implements ITimeBase.AdjustmentTimeStatus
    Get
      Return mCPVars.GetProperty("AdjustmentTimeStatus")
    End Get
    Set(ByVal value As String)
      mCPVars.SetProperty("AdjustmentTimeStatus", DbType.String, value)
    End Set
  End Property

  ''' <summary>
  ''' Retrieves or sets the Time status for the time entity.
  ''' </summary>
  Public Property AdjustmentStatus As Boolean Implements ITimeBase.AdjustmentStatus
    Get
      Return mCPVars.GetProperty("AdjustmentStatus")
    End Get
    Set(ByVal value As Boolean)
      mCPVars.SetProperty("AdjustmentStatus", DbType.Boolean, value)
    End Set
  End Property
  ''' <summary>
  ''' Retrieves or sets whether the time data is billable or not.
  ''' </summary>
  Public Property Billable As Boolean Implements ITimeBase.Billable
    Get
      Return mCPVars.GetProperty("Billable")
    End Get
    Set(ByVal Value As Boolean)
      mCPVars.SetProperty("Billable", DbType.Boolean, Value)
    End Set
  End Property

  ''' <summary>
  ''' Retrieves the id of the resource who booked the time.
  ''' </summary>
  Public Property BookedByResource As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.ITimeBase.BookedByResource
    Get
      ' The setter ignores its value, so this identity changes only through mCPVars.
      Return mCPVars.GetProperty("BookedByResource")
    End Get
    Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
    End Set
  End Property

  ''' <summary>
  ''' Retrieves or sets the boolean value of the bypassLagDayCheck.
  ''' </summary>
  Public Property ByPassLagDayCheck As Boolean Implements ITimeBase.ByPassLagDayCheck
    Get
      Return mCPVars.GetProperty("ByPassLagDayCheck")
    End Get
    Set(ByVal Value As Boolean)
      mCPVars.SetProperty("ByPassLagDayCheck", DbType.Boolean, Value)
    End Set
  End Property

  ''' <summary>
  ''' Retrieves or sets String value of the Comments field.
  ''' </summary>
  Public Property Comments As String Implements ITimeBase.Comments
    Get
      Return mCPVars.GetProperty("Comments")
    End Get
    Set(ByVal value As String)
      mCPVars.SetProperty("Comments", DbType.String, value)
    End Set
  End Property

  ''' <summary>
  ''' Retrieves the Customer identity for the time entity.
  ''' </summary>
  Public Property Customer As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.ITimeEngagementItem.Customer, ITimeBase.Customer
    Get
      ' The setter ignores its value; initial() writes the default directly into mCPVars.
      Return mCPVars.GetProperty("Customer")
    End Get
    Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
    End Set
  End Property

  ''' <summary>
  ''' Retrieves or sets the Description property. 
  ''' </summary>
  Public Property Description As String Implements Base.BusinessBase.ITimeBase.Description
    Get
      Return mCPVars.GetProperty("Description")
    End Get
    Set(ByVal value As String)
      mCPVars.SetProperty("Description", DbType.String, value)
    End Set
  End Property

  ''' <summary>
  ''' The setter ignores its value, so assigning Editable has no effect.
  ''' </summary>
  Public Property Editable As Boolean Implements ITimeBase.Editable
    Get
      Return mCPVars.GetProperty("Editable")
    End Get
    Set(ByVal value As Boolean)
    End Set
  End Property

  ''' <summary>
  ''' Returns the identity of the engagement.
  ''' </summary>
  ''' <remarks>The value of engagement updated on the resource spreadsheet can be retrieved using this property. A get only property</remarks>
  Public Property Engagement As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.ITimeEngagementItem.Engagement, ITimeBase.Engagement
    Get
      ' The setter ignores its value; initial() writes the default directly into mCPVars.
      Return mCPVars.GetProperty("Engagement")
    End Get
    Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
    End Set
  End Property

  ''' <summary>
  ''' Returns the history comments
  ''' </summary>
  Public Property HistoryComments As String Implements ITimeBase.HistoryComments
    Get
      Return mCPVars.GetProperty("HistoryComments")
    End Get
    Set(ByVal Value As String)
      mCPVars.SetProperty("HistoryComments", DbType.String, Value)
    End Set
  End Property

  ''' <summary>
  ''' Retrieves or sets the total overtime hours for the time entity.
  ''' </summary>
  Public Property OvertimeHours As Decimal Implements Base.BusinessBase.ItimeBase.OvertimeHours
    Get
      ' Overtime is kept separately from RegularHours; neither setter checks the other or a range.
      Return mCPVars.GetProperty("OvertimeHours")
    End Get
    Set(ByVal Value As Decimal)
      mCPVars.SetProperty("OvertimeHours", DbType.Decimal, Value)
    End Set
  End Property

  ''' <summary>
  ''' Retrieves the Project identity for the time
  ''' </summary>
  Public Property Project As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.ITimeEngagementItem.Project, ITimeBase.Project
    Get
      ' The setter ignores its value; initial() writes the default directly into mCPVars.
      Return mCPVars.GetProperty("Project")
    End Get
    Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
    End Set
  End Property

  ''' <summary>
  ''' Retrieves or sets total regular hours for a time entity.
  ''' </summary>
  Public Property RegularHours As Decimal Implements Base.BusinessBase.ItimeBase.RegularHours
    Get
      Return mCPVars.GetProperty("RegularHours")
    End Get
    Set(ByVal Value As Decimal)
      mCPVars.SetProperty("RegularHours", DbType.Decimal, Value)
    End Set
  End Property

  ''' <summary>
  ''' Retrieves or sets the Resource identity
  ''' </summary>
  Public Property Resource As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.ITimeBase.Resource
    Get
      Return mCPVars.GetProperty("Resource")
    End Get
    Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
      ' Stored without a DbType, unlike the scalar properties.
      mCPVars.SetProperty("Resource", value)
    End Set
  End Property

  ''' <summary>
  ''' Retrieves or sets the Start time. 
  ''' </summary>
  Public Property StartTime As DateTime Implements ITimeBase.StartTime
    Get
      Return mCPVars.GetProperty("StartTime")
    End Get
    Set(ByVal Value As DateTime)
      mCPVars.SetProperty("StartTime", DbType.DateTime, Value)
    End Set
  End Property

  ''' <summary>
  ''' Retrieves or sets task identity for the time entity.
  ''' </summary>
  Public Property Task As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.ITimeEngagementItem.Task, ITimeBase.Task
    Get
      Return mCPVars.GetProperty("Task")
    End Get
    Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
      mCPVars.SetProperty("Task", value)
    End Set
  End Property
  ''' <summary>
  ''' Retrieves or sets time code1
  ''' </summary>
  Public Property TimeCode1 As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.ITimeBase.TimeCode1
    Get
      Return mCPVars.GetProperty("TimeCode1")
    End Get
    Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
      mCPVars.SetProperty("TimeCode1", value)
    End Set
  End Property

  ''' <summary>
  ''' Retrieves or sets time code2
  ''' </summary>
  Public Property TimeCode2 As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.ITimeBase.TimeCode2
    Get
      Return mCPVars.GetProperty("TimeCode2")
    End Get
    Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
      mCPVars.SetProperty("TimeCode2", value)
    End Set
  End Property

  ''' <summary>
  ''' Retrieves or sets time code3
  ''' </summary>
  Public Property TimeCode3 As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.ITimeBase.TimeCode3
    Get
      Return mCPVars.GetProperty("TimeCode3")
    End Get
    Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
      mCPVars.SetProperty("TimeCode3", value)
    End Set
  End Property

  ''' <summary>
  ''' Retrieves or sets the date for the time entity.
  ''' </summary>
  Public Property TimeDate As DateTime Implements Base.BusinessBase.ITimeBase.TimeDate
    Get
      Return mCPVars.GetProperty("TimeDate")
    End Get
    Set(ByVal Value As DateTime)
      ' Stored as DbType.Date, while StartTime is stored as DbType.DateTime.
      mCPVars.SetProperty("TimeDate", DbType.Date, Value)
    End Set
  End Property

  ''' <summary>
  ''' Retrieves or sets the unqiue ID of the time entity.
  ''' </summary>
  Public Property TimeId As String Implements ITimeBase.TimeId
    Get
      Return mCPVars.GetProperty("TimeId")
    End Get
    Set(ByVal Value As String)
      mCPVars.SetProperty("TimeId", DbType.String, Value)
    End Set
  End Property


  ''' <summary>
  ''' Retrieves or sets the Work Code identity.
  ''' </summary>
  Public Property WorkCode As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.ITimeBase.WorkCode
    Get
      Return mCPVars.GetProperty("WorkCode")
    End Get
    Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
      mCPVars.SetProperty("WorkCode", value)
    End Set
  End Property

  ''' <summary>
  ''' Retrieves or sets Work Code Category identity.
  ''' </summary>
  Public Property WorkCodeCategory As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.ITimeBase.WorkCodeCategory
    Get
      Return mCPVars.GetProperty("WorkCodeCategory")
    End Get
    Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
      mCPVars.SetProperty("WorkCodeCategory", value)
    End Set
  End Property

  ''' <summary>
  ''' Retrieves or sets the work location identity. 
  ''' </summary>
  Public Property WorkLocation As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.ITimeBase.WorkLocation
    Get
      Return mCPVars.GetProperty("WorkLocation")
    End Get
    Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
      mCPVars.SetProperty("WorkLocation", value)
    End Set
  End Property

  ''' <summary>
  ''' Retrieves or sets the Work location group identity
  ''' </summary>
  Public Property WorkLocationGroup As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.ITimeBase.WorkLocationGroup
    Get
      Return mCPVars.GetProperty("WorkLocationGroup")
    End Get
    Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
      mCPVars.SetProperty("WorkLocationGroup", value)
    End Set
  End Property

  ''' <summary>
  ''' The setter ignores its value; the value read here comes from mCPVars, not from _bFedAudit.
  ''' </summary>
  Public Property FedAudit() As Boolean Implements ITimeBase.FedAudit
    Get
      Return mCPVars.GetProperty("FedAudit")
    End Get
    Set(ByVal value As Boolean)
    End Set
  End Property

  Private _bFedAudit As Boolean = False
  ''' <summary>
  ''' XML shape of one time entry. Identity-valued members are nested elements holding id, name and
  ''' alternate names, and every element starts empty except fedaudit, which starts as false.
  ''' Element names must match the lowercase names given in setMetadataFields.
  ''' </summary>
  Private _TimeXMLTemplate As String = "<root><time><bypassmetadatacheck /><comments /><createdbyid /><createdon /><updatedbyid /><updatedon /><timeid /><adjustedovertimehours /><adjustedregularhours /><adjustmentstatus /><adjustmenttimeparent /><adjustmenttimestatus /><billable /><bookedbyresource><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></bookedbyresource><customer><id /><name /><alternatename /><userdefinedid /></customer><description /><engagement><id /><name /><alternatename /><userdefinedid /></engagement><fedaudit>false</fedaudit><historycomments /><overtimehours /><project><id /><name /><alternatename /><userdefinedid /></project><regularhours /><resource><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></resource><starttime /><task><id /><name /><alternatename /></task><timecode1><id /><name /><alternatename /></timecode1><timecode2><id /><name /><alternatename /></timecode2><timecode3><id /><name /><alternatename /></timecode3><timedate /><editable /><workcode><id /><name /><alternatename /><userdefinedid /></workcode><workcodecategory><id /><name /><alternatename /><userdefinedid /></workcodecategory><worklocation><id /><name /><alternatename /><userdefinedid /></worklocation><worklocationgroup><id /><name /><alternatename /><userdefinedid /></worklocationgroup></time></root>"

  ''' <summary>
  ''' Puts a new entity into a usable state. It registers field metadata, gives every Identity and
  ''' Signature member an empty instance so readers never get Nothing, and dates the entry today.
  ''' </summary>
  Protected Overrides Sub initial()
    MyBase.initial()
    mCPEx = New ApiException
    mCPEx.SetSource(New StackFrame())
    ' Runs before any default below is stored, so the metadata for these fields is in place when
    ' the first values are written.
    setMetadataFields()
    ' Sets the auto-property backing fields directly.
    _CreatedBy = New Signature
    _UpdatedBy = New Signature
    Task = New Identity
    Resource = New Identity
    mCPVars.SetProperty("BookedByResource", New Identity)
    TimeCode1 = New Identity
    TimeCode2 = New Identity
    TimeCode3 = New Identity
    WorkLocationGroup = New Identity
    WorkLocation = New Identity
    WorkCodeCategory = New Identity
    WorkCode = New Identity
    ' Today is the local date at midnight. TimeDate and StartTime therefore both start at 00:00 of
    ' the creation day, and StartTime carries no time of day until it is set.
    TimeDate = Today
    StartTime = Today
    Comments = String.Empty
    ' Customer, Engagement and Project have setters that discard their value, so their defaults
    ' are written straight into mCPVars.
    mCPVars.SetProperty("Customer", New Identity(""), "", "")
    mCPVars.SetProperty("Engagement", New Identity(""), "", "")
    mCPVars.SetProperty("Project", New Identity(""), "", "")
    ByPassLagDayCheck = False
  End Sub

  ''' <summary>
  ''' Creates an entity with the defaults set by initial().
  ''' </summary>
  Public Sub New()
    ' mCPEx is assigned before initial(); initial() replaces it with a new instance and then
    ' calls SetSource on that instance.
    mCPEx = New ApiException
    initial()
  End Sub

  ''' <summary>
  ''' Runs after the serializer has filled the object. Formatters that honour this attribute build
  ''' the instance without running its constructor, so initial() never ran and these members may
  ''' arrive as Nothing.
  ''' </summary>
  <OnDeserialized()>
  Private Sub OnDeserialized(context As StreamingContext)
    ' Only the two signatures and the string properties below are repaired; the Identity
    ' properties are left as they came out of the stream.
    If _CreatedBy Is Nothing Then
      _CreatedBy = New Signature
    End If
    If _UpdatedBy Is Nothing Then
      _UpdatedBy = New Signature
    End If
    ' A missing string becomes String.Empty, so callers can compare or concatenate it without
    ' first checking for Nothing.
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
    If TimeId Is Nothing Then
      TimeId = String.Empty
    End If
    If Comments Is Nothing Then
      Comments = String.Empty
    End If
  End Sub

  ''' <summary>
  ''' Registers metadata for only these seven fields. The first argument is the property name used
  ''' with mCPVars, and the third is the lowercase element name that also appears in
  ''' _TimeXMLTemplate. The Identity-valued fields are registered as DbType.Object because each
  ''' carries a nested id/name structure rather than a scalar.
  ''' </summary>
  Private Sub setMetadataFields()
    Dim var = mCPVars
    With var
      .SetMetadata("Description", "Description", "description", DbType.String)
      .SetMetadata("RegularHours", "RegHrs", "regularhours", DbType.Decimal)
      .SetMetadata("OvertimeHours", "OTHrs", "overtimehours", DbType.Decimal)
      .SetMetadata("WorkLocationGroup", "WorkGrp", "worklocationgroup", DbType.Object)
      .SetMetadata("WorkLocation", "WorkLoc", "worklocation", DbType.Object)
      .SetMetadata("WorkCodeCategory", "WorkCat", "workcodecategory", DbType.Object)
      .SetMetadata("WorkCode", "WorkCode", "workcode", DbType.Object)
    End With
  End Sub

#End Region
End Class
