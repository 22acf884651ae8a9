' Exposes one resource rate to COM clients. Its values live in the mCPVars variable set: GetById
' loads them from the rate name-value lists, SetPropertiesByXML fills them from XML, and Add or
' Update write them back through the owning ResourceEntity's Rates collection. Each method clones
' mCPEx into a local exception, records its source and copies the errors back in Finally, so
' failures reach mCPEx and its logs instead of being thrown to the caller. Add and Update check
' amounts and metadata in ValidateMe, build or change the rate item in
' PopulateResourceEntityforRate, and then save the resource. SetValues merges the stored record
' only into fields the caller has not assigned, and _bCurrDataLoaded stops the stored record from
' being loaded a second time.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Xml
Imports System.Reflection
Imports System.Text
Imports Albezo.BusinessServices.Resource
Imports Albezo.BusinessServices.Common

Imports Csla

Imports Albezo.CommonServices
Imports Albezo.CommonServices.BO
Imports Albezo.BusinessServices
Imports Albezo.BusinessServices.Util
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports CPMetadataCheck = Albezo.Base.UIBase.CPMetadataCheck

''' <summary>
''' The Guid attribute fixes the COM class identity. AutoDual exposes the public members to both
''' early-bound and late-bound COM clients.
''' </summary>
<Guid("5FD2BA6D-8D7F-4c07-9907-E6EB35BB3D50"), ClassInterface(ClassInterfaceType.AutoDual)>
Public Class ApiResourceRate
	Inherits APIBase
	Implements IResourceRateBase

	''' <summary>
	''' Repeats the Guid attribute's value as text, so the two must be changed together.
	''' </summary>
	Friend Const ClassId As String = "5FD2BA6D-8D7F-4c07-9907-E6EB35BB3D50"

	''' <summary>
	''' Layout of one rate. GetXMLStructure returns it unchanged. ToXMLNode loads it and overwrites
	''' each child element it recognises with the current property value, so the zeros and
	''' active=true here are only placeholder text.
	''' </summary>
	Private Const RATETEMPLATE As String = _
			 "<root>" &
				   "<resourcerates>" &
					   "<rate>" &
						"<updatedby />" &
						"<updatedon />" &
						"<active>true</active>" &
						"<comments />" &
						"<commentshistory />" &
						"<currency />" &
						"<dailybilling>0</dailybilling>" &
						"<dailycost>0</dailycost>" &
						"<effectivedate />" &
						"<hourlybilling>0</hourlybilling>" &
						"<hourlycost>0</hourlycost>" &
						"<overtimebilling>0</overtimebilling>" &
						"<overtimecost>0</overtimecost>" &
						"<rate1>0</rate1>" &
						"<rate2>0</rate2>" &
						"<rate3>0</rate3>" &
						"<resourcerateid />" &
						"<resource>" &
						   "<id />" &
						   "<firstname />" &
						   "<lastname />" &
						   "<alternatename />" &
						   "<name />" &
						   "<userdefinedid />" &
						"</resource>" &
						"<bypassmetadatacheck />" &
					   "</rate>" &
				   "</resourcerates>" &
			 "</root>"
	Private _mVersion As String = "15.00"
	Private _Entity As CPEntity = CPEntity.ResourceRate
	''' <summary>
	''' Add and Update set this before validation and hand it to the metadata validator. After
	''' initial() it stays Undefined until one of them runs.
	''' </summary>
	Private _Action As CPObjectAction
	''' <summary>
	''' The resource whose Rates collection receives the new or changed rate. SetCOMResource can
	''' share one in; otherwise Add and Update load it by resource id. After a save it holds the
	''' object that Save returned.
	''' </summary>
	Private _oCPResource As ResourceEntity
	Private _oAPIMetaData As ApiMetadata
	Private _BypassMetadataCheck As CPMetadataCheck
	''' <summary>
	''' Null GUID text. It is the id carried by an empty UpdatedBy signature, and ResourceExists
	''' treats a found id equal to it as no match.
	''' </summary>
	Private Const _NULLGUID As String = "{00000000-0000-0000-0000-000000000000}"
	Const _ExternalClient As Boolean = True
	''' <summary>
	''' Becomes True after a successful GetById or SetValues. While it is True, SetPropertiesByXML
	''' and Update do not reload the stored record, so values set afterwards are not overwritten.
	''' </summary>
	Private _bCurrDataLoaded As Boolean = False
	''' <summary>
	''' Id of the rate item created by PopulateResourceEntityforRate. Add returns it through its
	''' ByRef sId after a successful save.
	''' </summary>
	Private sNewRateId As String = String.Empty
	''' <summary>
	''' Date that UpdatedBy reports when an updater id is stored but no UpdatedOn is.
	''' </summary>
	Private Const _BASEDATE As Date = #1/1/1753#

	Public ReadOnly Property mVersion() As String
		Get
			Return _mVersion
		End Get
	End Property

	ReadOnly Property Entity() As CPEntity Implements IResourceRateBase.Entity
		Get
			Return _Entity
		End Get
	End Property

	Public Property UpdatedBy() As Signature Implements IResourceRateBase.UpdatedBy
		Get
			' A signature is built only when an updater id is stored. A missing name or alternate
			' name becomes an empty string and a missing date becomes _BASEDATE. With no id, the
			' result carries _NULLGUID.
			If mCPVars.HasValue("UpdatedById") Then
				Return New Signature(CStr(mCPVars.GetProperty("UpdatedById")), CStr(IIf(mCPVars.GetProperty("UpdatedByName") Is Nothing, String.Empty, mCPVars.GetProperty("UpdatedByName"))), CStr(IIf(mCPVars.GetProperty("UpdatedByAlternateName") Is Nothing, String.Empty, mCPVars.GetProperty("UpdatedByAlternateName"))), CDate(IIf(mCPVars.GetProperty("UpdatedOn") Is Nothing, _BASEDATE, mCPVars.GetProperty("UpdatedOn"))))
			Else
				Return New Signature(_NULLGUID)
			End If
		End Get
		Set(ByVal Value As Signature)
			' A Nothing signature is ignored, so the stored updater values stay as they are.
			If Value Is Nothing = False Then
				' Only the id and UpdatedOn carry an XML tag. The name and alternate name are kept
				' for building the signature and have no tag or column.
				mCPVars.SetProperty("UpdatedById", DbType.String, Value.ActionPerson.Id, String.Empty, "updatedby", False)
				mCPVars.SetProperty("UpdatedByName", DbType.String, Value.ActionPerson.Name, String.Empty, String.Empty, False)
				mCPVars.SetProperty("UpdatedByAlternateName", DbType.String, Value.ActionPerson.AlternateName, String.Empty, String.Empty, False)
				' When ActionDate matches the literal compared here or is not a date, the current
				' time is stored instead of ActionDate.
				mCPVars.SetProperty("UpdatedOn", DbType.DateTime, IIf(Value.ActionDate = "#12:00:00 AM#" Or Not IsDate(Value.ActionDate), Now, Value.ActionDate), String.Empty, "updatedon", False)
			End If
		End Set
	End Property
	Public Property Active() As Boolean Implements IResourceRateBase.Active
		Get
			' An unset flag reads as False, even though the XML template defaults active to true.
			Return IIf(mCPVars.GetProperty("Active") Is Nothing, False, mCPVars.GetProperty("Active"))
		End Get
		Set(ByVal Value As Boolean)
			mCPVars.SetProperty("Active", DbType.String, Value, String.Empty, "active", False)
		End Set
	End Property

	Public Property Comments() As String Implements IResourceRateBase.Comments
		Get
			Return IIf(mCPVars.GetProperty("Comments") Is Nothing, String.Empty, mCPVars.GetProperty("Comments"))
		End Get
		Set(ByVal Value As String)
			mCPVars.SetProperty("Comments", DbType.String, Value, String.Empty, "comments", False)
		End Set
	End Property

	Public Property CommentsHistory() As String Implements IResourceRateBase.CommentsHistory
		Get
			Return IIf(mCPVars.GetProperty("CommentsHistory") Is Nothing, String.Empty, mCPVars.GetProperty("CommentsHistory"))
		End Get
		Set(ByVal Value As String)
			mCPVars.SetProperty("CommentsHistory", DbType.String, Value, String.Empty, "CommentsHistory", False)
		End Set
	End Property

	Public Property Currency() As String Implements IResourceRateBase.Currency
		Get
			Return IIf(mCPVars.GetProperty("Currency") Is Nothing, String.Empty, mCPVars.GetProperty("Currency"))
		End Get
		Set(ByVal Value As String)
			mCPVars.SetProperty("Currency", DbType.String, Value, String.Empty, "currency", False)
		End Set
	End Property

	''' <summary>
	''' MarshalAs Currency presents this and the other Decimal amounts to COM callers as the COM
	''' CURRENCY type. Every amount getter returns 0 until a value is stored.
	''' </summary>
	Public Property DailyBilling() As <MarshalAs(UnmanagedType.Currency)> Decimal Implements IResourceRateBase.DailyBilling
		'Daily Hourly rate
		Get
			Return IIf(mCPVars.GetProperty("DailyBilling") Is Nothing, 0, mCPVars.GetProperty("DailyBilling"))
		End Get
		Set(ByVal Value As Decimal)
			mCPVars.SetProperty("DailyBilling", DbType.Decimal, Value, String.Empty, "dailybilling", False)
		End Set
	End Property

	Public Property DailyCost() As <MarshalAs(UnmanagedType.Currency)> Decimal Implements IResourceRateBase.DailyCost
		'Daily cost
		Get
			Return IIf(mCPVars.GetProperty("DailyCost") Is Nothing, 0, mCPVars.GetProperty("DailyCost"))
		End Get
		Set(ByVal Value As Decimal)
			mCPVars.SetProperty("DailyCost", DbType.Decimal, Value, String.Empty, "dailycost", False)
		End Set
	End Property

	Public Property EffectiveDate() As Date Implements IResourceRateBase.EffectiveDate
		Get
			' An unset effective date reads as today's date, without a time part.
			Return IIf(mCPVars.GetProperty("EffectiveDate") Is Nothing, Now.Date, mCPVars.GetProperty("EffectiveDate"))
		End Get
		Set(ByVal Value As Date)
			' The IsDate check falls back to Date.Today. initial() and InitializeOnAdd pass Now,
			' so a time part can be stored.
			mCPVars.SetProperty("EffectiveDate", DbType.Date, IIf(Not IsDate(Value), Date.Today, Value), String.Empty, "effectivedate", False)
		End Set
	End Property

	Public Property HourlyBilling() As <MarshalAs(UnmanagedType.Currency)> Decimal Implements IResourceRateBase.HourlyBilling
		Get
			Return IIf(mCPVars.GetProperty("HourlyBilling") Is Nothing, 0, mCPVars.GetProperty("HourlyBilling"))
		End Get
		Set(ByVal Value As Decimal)
			mCPVars.SetProperty("HourlyBilling", DbType.Decimal, Value, String.Empty, "hourlybilling", False)
		End Set
	End Property

	Public Property HourlyCost() As <MarshalAs(UnmanagedType.Currency)> Decimal Implements IResourceRateBase.HourlyCost
		Get
			Return IIf(mCPVars.GetProperty("HourlyCost") Is Nothing, 0, mCPVars.GetProperty("HourlyCost"))
		End Get
		Set(ByVal Value As Decimal)
			mCPVars.SetProperty("HourlyCost", DbType.Decimal, Value, String.Empty, "hourlycost", False)
		End Set
	End Property

	Public Property OverTimeBilling() As <MarshalAs(UnmanagedType.Currency)> Decimal Implements IResourceRateBase.OverTimeBilling
		Get
			Return IIf(mCPVars.GetProperty("OverTimeBilling") Is Nothing, 0, mCPVars.GetProperty("OverTimeBilling"))
		End Get
		Set(ByVal Value As Decimal)
			mCPVars.SetProperty("OverTimeBilling", DbType.Decimal, Value, String.Empty, "overtimebilling", False)
		End Set
	End Property

	Public Property OverTimeCost() As <MarshalAs(UnmanagedType.Currency)> Decimal Implements IResourceRateBase.OverTimeCost
		Get
			Return IIf(mCPVars.GetProperty("OverTimeCost") Is Nothing, 0, mCPVars.GetProperty("OverTimeCost"))
		End Get
		Set(ByVal Value As Decimal)
			mCPVars.SetProperty("OverTimeCost", DbType.Decimal, Value, String.Empty, "overtimecost", False)
		End Set
	End Property

	Public Property Rate1() As <MarshalAs(UnmanagedType.Currency)> Decimal Implements IResourceRateBase.Rate1
		Get
			Return IIf(mCPVars.GetProperty("Rate1") Is Nothing, 0, mCPVars.GetProperty("Rate1"))
		End Get
		Set(ByVal Value As Decimal)
			mCPVars.SetProperty("Rate1", DbType.Decimal, Value, String.Empty, "rate1", False)
		End Set
	End Property

	Public Property Rate2() As <MarshalAs(UnmanagedType.Currency)> Decimal Implements IResourceRateBase.Rate2
		Get
			Return IIf(mCPVars.GetProperty("Rate2") Is Nothing, 0, mCPVars.GetProperty("Rate2"))
		End Get
		Set(ByVal Value As Decimal)
			mCPVars.SetProperty("Rate2", DbType.Decimal, Value, String.Empty, "rate2", False)
		End Set
	End Property

	Public Property Rate3() As <MarshalAs(UnmanagedType.Currency)> Decimal Implements IResourceRateBase.Rate3
		Get
			Return IIf(mCPVars.GetProperty("Rate3") Is Nothing, 0, mCPVars.GetProperty("Rate3"))
		End Get
		Set(ByVal Value As Decimal)
			mCPVars.SetProperty("Rate3", DbType.Decimal, Value, String.Empty, "rate3", False)
		End Set
	End Property

	Public Property ResourceRateId() As String Implements IResourceRateBase.ResourceRateId
		Get
			Return IIf(mCPVars.GetProperty("ResourceRateId") Is Nothing, String.Empty, mCPVars.GetProperty("ResourceRateId"))
		End Get
		Set(ByVal Value As String)
			' An id containing "new" in any letter case, such as "NewRate1", is stored exactly as
			' given. Any other value, including the empty string that initial() assigns, is stored
			' in the form ValidatedId returns. The IsValidId result on the next line is not used
			' to reject the value.
			If InStr(Value, "new", CompareMethod.Text) > 0 Then
				mCPVars.SetProperty("ResourceRateId", DbType.String, Value, String.Empty, "resourcerateid", False)
			Else
				Call IsValidId(Value, False)
				mCPVars.SetProperty("ResourceRateId", DbType.String, ValidatedId(Value, True, False), String.Empty, "resourcerateid", False)
			End If
		End Set
	End Property

	Public Property Resource() As Identity Implements IResourceRateBase.Resource
		Get
			' initial() and InitializeOnAdd store a blank Identity, so callers normally get an
			' object even before a resource is chosen.
			Return mCPVars.GetProperty("Resource")
		End Get
		Set(ByVal value As Identity)
			' Stored without a DbType, matching the Object type registered for it in initial().
			mCPVars.SetProperty("Resource", value, String.Empty, String.Empty)
		End Set
	End Property

	Public Property BypassMetadataCheck() As CPMetadataCheck Implements IResourceRateBase.BypassMetadataCheck
		Get
			If mCPVars.HasValue("BypassMetadataCheck") Then
				' Reads back the lower-case names written by the setter. Any other stored text
				' falls out of the Select without a Return and yields the enum's default value.
				Select Case mCPVars.GetProperty("BypassMetadataCheck").ToString
					Case "bypassall"
						Return CPMetadataCheck.BypassAllChecking
					Case "checkall"
						Return CPMetadataCheck.CheckAll
					Case "onlymandatory"
						Return CPMetadataCheck.CheckMandatoryOnly
				End Select
			Else
				' When nothing is stored, every check applies.
				Return CPMetadataCheck.CheckAll
			End If
		End Get
		Set(ByVal Value As CPMetadataCheck)
			' Stored as the lower-cased enum name.
			' Stored under the common-services name of the value (checkall, bypassall, onlymandatory), which the getter reads.
			mCPVars.SetProperty("BypassMetadataCheck", DbType.String, CType(Value, Albezo.CommonServices.BO.CPMetadataCheck).ToString.ToLower, String.Empty, "bypassmetadatacheck", False)
		End Set
	End Property

	''' <summary>
	''' Maps an external bypass setting to the enum. Numeric input: "1" means BypassAllChecking, "2"
	''' means CheckMandatoryOnly, and every other number, such as "0" or "7", means CheckAll. Text
	''' input must match a member name exactly, so "bypassall" or any unknown text also gives
	''' CheckAll. SetPropertiesByXML picks the mode with IsNumeric; ToXMLNode passes the enum value
	''' as text.
	''' </summary>
	Private Function BypassMetadataCheckConvert(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As CPMetadataCheck
		Dim oRet As CPMetadataCheck
		If bisInputNumeric Then
			Select Case CStr(oSwitchSetting)
				Case "1"
					oRet = CPMetadataCheck.BypassAllChecking
				Case "2"
					oRet = CPMetadataCheck.CheckMandatoryOnly
				Case Else
					oRet = CPMetadataCheck.CheckAll
			End Select
		Else
			Select Case oSwitchSetting.ToString
				Case "BypassAllChecking"
					oRet = CPMetadataCheck.BypassAllChecking
				Case "CheckMandatoryOnly"
					oRet = CPMetadataCheck.CheckMandatoryOnly
				Case Else
					oRet = CPMetadataCheck.CheckAll
			End Select
		End If
		Return oRet
	End Function

	''' <summary>
	''' Returns True only when connected, sId is non-empty and valid, and the query returns a real
	''' id for a resource that is not marked deleted. An empty or invalid sId skips the query and
	''' returns False without recording an error.
	''' </summary>
	Private Function ResourceExists(Optional ByVal sId As String = "") As Boolean
		Dim oFrame As New StackFrame
		Dim oCmd As DataAccess.DBAccess = Nothing
		Dim sSQL As String
		Dim aParams As New ArrayList
		Dim bRet As Boolean = False
		Dim sFoundId As String = String.Empty

		Dim objException As ApiException = mCPEx.Clone

		Try
			objException.SetSource(oFrame)
			oFrame = Nothing

			' Without a connection, error -25 is recorded and False is returned.
			If mCPCon.Connected Then
				oCmd = New DataAccess.DBAccess(mCPCon.ConnectionString, "SqlClient")
				aParams = New ArrayList

				'Check ResourceId
				If sId <> String.Empty And IsValidId(sId, False) Then
					sSQL = "SELECT ResourceId FROM Resources WITH (NOLOCK) WHERE ResourceId = ? And Deleted = 0"
					aParams.Add(New DataAccess.CPDBParameter("@ResourceId", DbType.Guid, New Guid(sId), ParameterDirection.Input))
					oCmd = New DataAccess.DBAccess(mCPCon.ConnectionString, "SqlClient")
					sFoundId = COMUtility.Guid2String(CType(oCmd.ExecuteScalar(sSQL, aParams, CommandType.Text, 0), Guid))
				Else 'ignore the Id
					bRet = False
				End If

				' A lookup that finds nothing, or that converts to the null GUID text, counts as
				' not found.
				If sFoundId <> String.Empty And sFoundId <> _NULLGUID Then
					bRet = True
				End If
			Else
				objException.SetError(-25, String.Empty, True, String.Empty)
			End If

		Catch ex As Exception
			' A failing query or a GUID that cannot be parsed lands here, so the caller sees False
			' and the error is left in mCPEx.
			objException.CopyError(ex, True)

		Finally
			mCPEx.CopyError(objException, False)
			mCPEx.WriteLogs(False)
			objException.Dispose()

			aParams = Nothing

			If Not oCmd Is Nothing Then
				oCmd.ReleaseObjects()
			End If

		End Try

		Return bRet
	End Function

	''' <summary>
	''' Resets the object to a blank rate. It replaces mCPVars, mCPEx and mCPCon with new instances,
	''' so every value and any connection set earlier are discarded.
	''' </summary>
	Private Shadows Sub initial()
		mCPVars = New CPVariable
		mCPEx = New ApiException
		mCPCon = New ApiConnection
		' Each entry links a property name to its database column, XML tag and DbType. An empty
		' column means the value is not mapped to a column. The property setters below store their
		' values against these names.
		With mCPVars
			.SetMetadata("UpdatedById", String.Empty, "updatedby", DbType.Guid)
			.SetMetadata("UpdatedByName", String.Empty, String.Empty, DbType.String)
			.SetMetadata("UpdatedByAlternateName", String.Empty, String.Empty, DbType.String)
			.SetMetadata("UpdatedOn", String.Empty, "updatedon", DbType.Date)
			.SetMetadata("Deleted", String.Empty, "deleted", DbType.Boolean)
			.SetMetadata("Active", String.Empty, "active", DbType.Boolean)
			.SetMetadata("Comments", "Comments", "comments", DbType.String)
			.SetMetadata("CommentsHistory", "CommentsHistory", "commentshistory", DbType.String)

			.SetMetadata("EffectiveDate", "RateEffDate", "effectivedate", DbType.Date)
			.SetMetadata("Currency", "Currency", "currency", DbType.String)

			.SetMetadata("HourlyBilling", "HrRate", "hourlybilling", DbType.Decimal)
			.SetMetadata("HourlyCost", "HrCost", "hourlycost", DbType.Decimal)
			.SetMetadata("DailyBilling", "DailyRate", "dailybilling", DbType.Decimal)
			.SetMetadata("DailyCost", "DailyCost", "dailycost", DbType.Decimal)
			.SetMetadata("OverTimeBilling", "OTRate", "overtimebilling", DbType.Decimal)
			.SetMetadata("OverTimeCost", "OTCost", "overtimecost", DbType.Decimal)
			.SetMetadata("Rate1", "Rate1", "rate1", DbType.Decimal)
			.SetMetadata("Rate2", "Rate2", "rate2", DbType.Decimal)
			.SetMetadata("Rate3", "Rate3", "rate3", DbType.Decimal)

			.SetMetadata("ResourceRateId", String.Empty, "resourcerateid", DbType.String)
			.SetMetadata("BypassMetadataCheck", String.Empty, "bypassmetadatacheck", DbType.String)
			.SetMetadata("Resource", String.Empty, "resource", DbType.Object)
		End With

		_Action = CPObjectAction.Undefined
		' A fresh metadata validator. ValidateMetaData gives it the current connection before each
		' use.
		_oAPIMetaData = New ApiMetadata

		' Assigning through the properties runs each setter's own conversion. The empty id goes
		' through ValidatedId, and BypassMetadataCheck = 0 is stored as the lower-case name of the
		' common-services enum member with value 0.
		ResourceRateId = String.Empty

		Comments = String.Empty
		CommentsHistory = String.Empty
		EffectiveDate = Now
		Currency = String.Empty
		BypassMetadataCheck = 0

		Resource = New Identity("")
	End Sub

	''' <summary>
	''' Defaults only the fields the caller has not assigned, and leaves values set by
	''' SetPropertiesByXML, SetValues or the properties alone. Add calls it before resolving the
	''' resource. Update calls it after SetValues has merged the stored record, so only fields still
	''' missing get defaults.
	''' </summary>
	Private Sub InitializeOnAdd()
		If Not mCPVars("ResourceRateId").ValueAssigned Then
			ResourceRateId = String.Empty
		End If

		If Not mCPVars("Comments").ValueAssigned Then
			Comments = String.Empty
		End If

		If Not mCPVars("CommentsHistory").ValueAssigned Then
			CommentsHistory = String.Empty
		End If

		If Not mCPVars("EffectiveDate").ValueAssigned Then
			EffectiveDate = Now()
		End If

		If Not mCPVars("Currency").ValueAssigned Then
			Currency = String.Empty
		End If

		If Not mCPVars("BypassMetadataCheck").ValueAssigned Then
			BypassMetadataCheck = CPMetadataCheck.CheckAll
		End If

		If Not mCPVars("Resource").ValueAssigned Then
			Resource = New Identity("")
		End If

	End Sub

	''' <summary>
	''' For an existing rate, the stored record is loaded into a separate instance so the
	''' validator receives both the new and the stored values. If that load fails, the error is
	''' recorded and Nothing is returned.
	''' </summary>
	Private Function ValidateMetaData() As CPLogs
		Dim objException As ApiException = mCPEx.Clone
		Dim oFrame As New StackFrame
		objException.SetSource(oFrame)
		oFrame = Nothing

		Dim vsLogs As New CPLogs
		Dim existingrate As ApiResourceRate
		Dim iRet As Integer

		Try
			' Recreated here in case it was cleared, because the validator is needed on every
			' call.
			If _oAPIMetaData Is Nothing Then
				_oAPIMetaData = New ApiMetadata
			End If

			_oAPIMetaData.CPConnection = mCPCon
			' A valid ResourceRateId means an existing rate, which is validated against its stored
			' values. Otherwise the rate is validated as new, with no comparison record.
			If IsValidId(ResourceRateId, False) Then
				existingrate = New ApiResourceRate
				existingrate.CPConnection = mCPCon
				' The stored copy is loaded into a separate instance so that this instance's
				' values, which are the ones being validated, stay untouched.
				iRet = existingrate.GetById(ResourceRateId, Resource.Id.ToString)
				If iRet = CPError.NO_ERROR Then
					vsLogs = _oAPIMetaData.Validate(Entity, mCPVars, BypassMetadataCheck, _Action, ResourceRateId, existingrate.mCPVars, String.Empty)
				Else
					' Nothing tells ValidateMe that the stored record could not be read, and it
					' reports that as error -89.
					vsLogs = Nothing
					objException.SetError(iRet, String.Empty, True, String.Empty)
				End If
			Else
				vsLogs = _oAPIMetaData.Validate(Entity, mCPVars, BypassMetadataCheck, _Action, String.Empty, Nothing, String.Empty)
			End If

		Catch ex As Exception
			objException.CopyError(ex, True)
		Finally
			mCPEx.CopyError(objException, False)
			mCPEx.WriteLogs(False)
			objException.Dispose()
			existingrate = Nothing
		End Try

		Return vsLogs
	End Function

	''' <summary>
	''' Checks whether the resource's password is empty. When the check reports not Found, it
	''' returns a fixed placeholder string; otherwise it returns an empty string. A resource id that
	''' is not a GUID throws, the error is logged, and the empty string is returned.
	''' </summary>
	Private Function GetWebPassword(ByVal sResourceId As String) As String

		Dim oFrame As New StackFrame
		Dim objException As ApiException = mCPEx.Clone

		Dim oRet As String = String.Empty

		Try
			objException.SetSource(oFrame)
			objException.SetLogs(LOG_LEVEL_DEBUG, sResourceId, "sResourceId:")
			oFrame = Nothing

			Dim oResCheck As ResourceCommand
			oResCheck = ResourceCommand.CheckIfPasswordEmpty(New System.Guid(sResourceId))

			' The placeholder is assigned to WebPassword by PopulateResourceEntityforRate before
			' the resource is saved.
			If Not oResCheck.Found Then
				'return a fake password.
				oRet = "ZzZzZzZzZzZzZzZz"
			End If

		Catch ex As Exception
			objException.CopyError(ex, True)
		Finally
			objException.WriteLogs(False)
			mCPEx.CopyError(objException, False)
		End Try

		Return oRet

	End Function

	''' <summary>
	''' Copies this rate into _oCPResource, which must already be set; Add and Update load or
	''' receive it first. An existing rate, identified by a valid ResourceRateId, changes only
	''' Active and Comments, so amounts, currency and effective date are not written for it. Any
	''' other id adds a new rate item carrying every field.
	''' </summary>
	Private Sub PopulateResourceEntityforRate()

		Dim oFrame As New StackFrame
		Dim objException As ApiException = mCPEx.Clone

		Try
			objException.SetSource(oFrame)
			oFrame = Nothing

			Dim oRates As RateEntity

			If IsValidId(ResourceRateId, False) Then
				' Ids are compared in their ValidatedId form on both sides, so braces or letter
				' case in either id do not prevent a match.
				oRates = _oCPResource.Rates.FirstOrDefault(Function(item) COMUtility.ValidatedId(item.ResourceRateId.ToString, False, False).Equals(COMUtility.ValidatedId(ResourceRateId.ToString, False, False)))
				If oRates IsNot Nothing Then
					oRates.Active = Active
					oRates.Comments = Comments
					' Marks the item so that saving the resource writes the change.
					oRates.Modified = True
				Else
					' A rate missing from the loaded resource is only a warning (-10). The
					' resource is still prepared and can still be saved without changing any rate.
					objException.SetWarnings(-10, "The resource rate cannot be found for the resource: [" & _oCPResource.ResourceId.ToString & "]")
				End If
			Else
				' NewItem creates the rate inside the resource's collection. Its generated id is
				' kept in sNewRateId below so that Add can return it.
				oRates = _oCPResource.Rates.NewItem
				oRates.EffectiveDate = EffectiveDate
				oRates.HourlyBillRate = Convert.ToDecimal(IIf(HourlyBilling.ToString = String.Empty, 0, HourlyBilling))
				oRates.HourlyCostRate = HourlyCost
				oRates.DailyBillRate = Convert.ToDecimal(IIf(DailyBilling.ToString = String.Empty, 0, DailyBilling))
				oRates.DailyCostRate = Convert.ToDecimal(IIf(DailyCost.ToString = String.Empty, 0, DailyCost))
				oRates.OvertimeBillRate = Convert.ToDecimal(IIf(OverTimeBilling.ToString = String.Empty, 0, OverTimeBilling))
				oRates.OvertimeCostRate = Convert.ToDecimal(IIf(OverTimeCost.ToString = String.Empty, 0, OverTimeCost))
				oRates.Rate1 = Convert.ToDecimal(IIf(Rate1.ToString = String.Empty, 0, Rate1))
				oRates.Rate2 = Convert.ToDecimal(IIf(Rate2.ToString = String.Empty, 0, Rate2))
				oRates.Rate3 = Convert.ToDecimal(IIf(Rate3.ToString = String.Empty, 0, Rate3))
				oRates.Currency = Currency
				oRates.Active = Active
				' For a new rate, the comment text goes into NewComment rather than Comments.
				oRates.NewComment = Comments
				sNewRateId = oRates.ResourceRateId.ToString
			End If

			' The entity's own metadata checks are bypassed here. Add and Update run ValidateMe
			' before this method is called.
			_oCPResource.ExternalClient = True
			_oCPResource.SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.BypassAll)
			_oCPResource.WebPassword = GetWebPassword(_oCPResource.ResourceId.ToString)
		Catch ex As Exception
			objException.CopyError(ex, True)
		Finally
			mCPEx.CopyError(objException, False)
			objException.WriteLogs(False)
			objException = Nothing
		End Try

	End Sub

	''' <summary>
	''' Escapes stray ampersands and leaves &amp;quot;, &amp;lt;, &amp;gt;, &amp;amp; and &amp;#39;
	''' as they are. Any other entity, such as a numeric reference other than &amp;#39;, also gets
	''' its ampersand escaped. For example, "A &amp; B &amp;amp; C": the first ampersand starts
	''' "&amp; B &amp;a", which matches no reference, so "A &amp;amp;" is added to sLeft. The second
	''' ampersand matches "&amp;amp;" and is copied unchanged, giving "A &amp;amp; B &amp;amp; C".
	''' </summary>
	Private Function CleanXMLString(ByVal sXMLString As String) As String
		'this checks for special characters that might cause xml processes to fail
		'although ampersands cause problems, a wrapped string with encoding=utf16
		'can include quotes as well as < > symbols.  The danger areas are the ampersands
		'which do not encase the unicode numbers, or are not part of a markup.

		Dim iInstr As Integer = -1
		Dim sLeft As String = String.Empty
		Dim sRight As String = sXMLString
		Dim sSubString As String = String.Empty

		' iInstr starts at -1 so the loop runs at least once. A recognised reference sets it back
		' to -1 to keep searching, and the loop ends only when InStr finds no ampersand.
		While iInstr <> 0
			'look for ampersand character
			iInstr = InStr(sRight, "&")
			If iInstr = 0 Then Exit While
			'found an ampersand character
			'strip out stuff to the left including the ampersand and add it to the sLeft string
			sLeft += Left(sRight, iInstr - 1)
			'strip out stuff to the left including the ampersand for next step,
			sRight = Right(sRight, sRight.Length - (iInstr - 1))  ' new leftmost character is the ampersand

			'check for quotes, &quot;, lt &lt;, gt &gt; amp &amp; #39 &#39;
			'check for official markup
			sSubString = sRight.Substring(0, 6)
			' The six-character check comes first. The shorter checks that follow are made on the
			' same sRight only when this one did not match.
			If sSubString = "&quot;" Then
				sRight = sRight.Substring(6)
				'move the substring over to the left
				sLeft += sSubString
				'set instr to -1 so we look for another ampersand
				iInstr = -1
			End If
			If iInstr <> -1 Then
				'check for lt and gt
				'get next four characters, add 6 chars if quot to rest is for backward compatability
				sSubString = sRight.Substring(0, 4)
				If sSubString = "&lt;" Or sSubString = "&gt;" Then
					sRight = sRight.Substring(4)
					'move the substring over to the left
					sLeft += sSubString
					'set instr to -1 so we look for another ampersand
					iInstr = -1
				End If
			End If
			If iInstr <> -1 Then
				'check for apos and quote
				'get next five characters
				sSubString = sRight.Substring(0, 5)
				'xsd code below is not understanding these translations so we have to stop
				'the damage from being bequethed to the parsing process
				If sSubString = "&amp;" Or sSubString = _
						"&#39;" Then
					sRight = sRight.Substring(5)
					'move the substring over to the left
					sLeft += sSubString
					'set instr to -1 so we look for another ampersand, etc.
					iInstr = -1
				Else
					' Reaching here means the ampersand starts no recognised reference. It is
					' written out as &amp; and dropped from sRight, so the next search begins
					' after it.
					If iInstr > 0 Then
						'if it is not valid markup and there is stuff to the left of the ampersand then it is a hanging ampersand
						' replace it with &amp;
						sLeft += "&amp;"
						'get rid of the ampersand... 2 is to get rid of incremented pointer as well
						sRight = Mid(sRight, 2)
					End If
				End If
			End If
		End While

		'add what is left to the right string or the ending data
		sXMLString = sLeft + sRight

		Return sXMLString

	End Function

	''' <summary>
	''' Range test that includes both ends. With dRange 99999999.99, the values 99999999.99 and
	''' -99999999.99 pass, while 100000000 fails and returns False.
	''' </summary>
	Friend Function ValidateNumeric(ByVal vData As Decimal, ByVal dRange As Decimal) As Boolean

		Dim oFrame As New StackFrame
		Dim objException As ApiException = mCPEx.Clone

		Try
			objException.SetSource(oFrame)
			oFrame = Nothing

			ValidateNumeric = False

			' Check for double types
			If vData <= dRange And vData >= (-dRange) Then
				ValidateNumeric = True
			End If

		Catch ex As Exception
			objException.CopyError(ex, True)
		Finally
			mCPEx.CopyError(objException, False)
			mCPEx.WriteLogs(False)
			objException.Dispose()
		End Try
	End Function

	''' <summary>
	''' Counts ResourceRate rows with the given id and, unlike ResourceExists, does not filter on a
	''' deleted flag. The default empty sId cannot be parsed as a GUID, so the exception is logged
	''' and False is returned. Without a connection, error -25 is recorded.
	''' </summary>
	Friend Function Exists(Optional ByVal sId As String = "") As Boolean
		Dim oFrame As New StackFrame
		Dim oCmd As DataAccess.DBAccess = Nothing
		Dim sSQL As String
		Dim aParams As New ArrayList
		Dim bRet As Boolean = False

		Dim objException As ApiException = mCPEx.Clone

		Try
			objException.SetSource(oFrame)
			oFrame = Nothing

			If mCPCon.Connected Then
				sSQL = "SELECT Count(*) FROM ResourceRate WITH (NOLOCK) WHERE ResourceRateId = ?"
				aParams = New ArrayList
				aParams.Add(New DataAccess.CPDBParameter("@ResourceRateId", DbType.Guid, New Guid(sId)))
				oCmd = New DataAccess.DBAccess(mCPCon.ConnectionString, "SqlClient")
				If CInt(oCmd.ExecuteScalar(sSQL, aParams, CommandType.Text, 0)) > 0 Then
					bRet = True
				End If
			Else
				objException.SetError(-25, String.Empty, True, String.Empty)
			End If

		Catch ex As Exception
			objException.CopyError(ex, True)

		Finally
			mCPEx.CopyError(objException, False)
			mCPEx.WriteLogs(False)
			objException.Dispose()

			If Not oCmd Is Nothing Then
				oCmd.ReleaseObjects()
			End If

			aParams = Nothing
		End Try

		Return bRet
	End Function

	''' <summary>
	''' Lets the caller share a resource entity already loaded elsewhere. Add and Update then save
	''' into that object instead of loading the resource again, and replace this field with Save's
	''' result.
	''' </summary>
	Friend Sub SetCOMResource(ByRef oResource As ResourceEntity)
		_oCPResource = oResource
	End Sub

	''' <summary>
	''' Two stages. First, every amount above zero must lie within plus or minus 99,999,999.99; zero
	''' and negative amounts skip the range test. Second, if no error was recorded and checking is
	''' not fully bypassed, the metadata validator runs and each log it returns is added here.
	''' Errors among those logs become -89.
	''' </summary>
	Friend Function ValidateMe() As Boolean
		Dim oFrame As New StackFrame
		Dim bRet As Boolean = False
		Dim lForceError As Integer = -1

		Dim objException As ApiException = mCPEx.Clone
		objException.SetSource(oFrame)
		oFrame = Nothing

		Try
			' Each amount is read through its getter, so an unset amount counts as 0 and is
			' skipped.
			If CDbl(HourlyBilling) > 0 Then
				If Not ValidateNumeric(HourlyBilling, 99999999.99D) Then
					objException.SetError(-(lForceError = -397), "HourlyBillingRate", False, String.Empty)
				End If
			End If

			If CDbl(HourlyCost) > 0 Then
				If Not ValidateNumeric(HourlyCost, 99999999.99D) Then
					objException.SetError(-(lForceError = -397), "HourlyCostRate", False, String.Empty)
				End If
			End If

			If CDbl(DailyBilling) > 0 Then
				If Not ValidateNumeric(DailyBilling, 99999999.99D) Then
					objException.SetError(-(lForceError = -397), "DailyBillingRate", False, String.Empty)
				End If
			End If

			If CDbl(DailyCost) > 0 Then
				If Not ValidateNumeric(DailyCost, 99999999.99D) Then
					objException.SetError(-(lForceError = -397), "DailyCostRate", False, String.Empty)
				End If
			End If

			If CDbl(OverTimeBilling) > 0 Then
				If Not ValidateNumeric(OverTimeBilling, 99999999.99D) Then
					objException.SetError(-(lForceError = -397), "OverTimeBillingRate", False, String.Empty)
				End If
			End If

			If CDbl(OverTimeCost) > 0 Then
				If Not ValidateNumeric(OverTimeCost, 99999999.99D) Then
					objException.SetError(-(lForceError = -397), "OverTimeCostRate", False, String.Empty)
				End If
			End If

			If CDbl(Rate1) > 0 Then
				If Not ValidateNumeric(Rate1, 99999999.99D) Then
					objException.SetError(-(lForceError = -397), "Rate1", False, String.Empty)
				End If
			End If

			If CDbl(Rate2) > 0 Then
				If Not ValidateNumeric(Rate2, 99999999.99D) Then
					objException.SetError(-(lForceError = -397), "Rate2", False, String.Empty)
				End If
			End If

			If CDbl(Rate3) > 0 Then
				If Not ValidateNumeric(Rate3, 99999999.99D) Then
					objException.SetError(-(lForceError = -397), "Rate3", False, String.Empty)
				End If
			End If

			' And evaluates both sides, so reading BypassMetadataCheck happens even when there is
			' already an error. With BypassAllChecking, the metadata step is skipped completely.
			If Not objException.HasError And BypassMetadataCheck <> CPMetadataCheck.BypassAllChecking Then
				Dim vsLogs As CPLogs = ValidateMetaData()
				If vsLogs Is Nothing Then
					objException.SetError(-89, "Error retrieving current data", False, String.Empty)
					bRet = False
				ElseIf vsLogs.Count > 0 Then
					For iCount As Integer = 0 To vsLogs.Count - 1
						objException.AddLog(vsLogs.Item(iCount))
					Next
					If objException.HasError Then
						objException.SetError(-89, String.Empty, False, String.Empty)
						bRet = False
					End If
				Else
					bRet = True
				End If
			End If

			' This covers the paths that leave bRet False without an error, such as a bypassed
			' metadata check. Example: all amounts in range and BypassAllChecking set leads to
			' True here.
			If Not objException.HasError AndAlso bRet = False Then
				bRet = True
			End If

		Catch ex As Exception
			objException.CopyError(ex, True)
			bRet = False
		Finally
			mCPEx.CopyError(objException, False)
			mCPEx.WriteLogs(False)
			objException.Dispose()
		End Try
		Return bRet
	End Function

	''' <summary>
	''' Fills a copy of RATETEMPLATE from the current properties and returns its rate element. The
	''' element still belongs to that copy's document. If anything throws, the error is logged and
	''' Nothing is returned.
	''' </summary>
	Friend Function ToXMLNode() As XmlNode
		Dim oXMLDoc As New XmlDocument
		Dim oXMLItems As XmlNodeList
		Dim oXMLElements As XmlNodeList = Nothing
		Dim sParentXPath As String = String.Empty

		Dim oFrame As New StackFrame
		Dim oElement As XmlElement

		Dim objException As ApiException = mCPEx.Clone
		Dim oRateNode As XmlNode = Nothing

		Try
			objException.SetSource(oFrame)
			oFrame = Nothing

			oXMLDoc.LoadXml(RATETEMPLATE)
			oXMLItems = oXMLDoc.SelectSingleNode("//rate").ChildNodes

			' Only elements present in the template are visited, so a Case has effect only when
			' the template has an element with that name.
			For Each oElement In oXMLItems
				Select Case oElement.Name
					Case "updatedby"
						oElement.InnerText = UpdatedBy.ActionPerson.Id
					Case "updatedbyname"
						oElement.InnerText = UpdatedBy.ActionPerson.Name
					Case "updatedbyalternatename"
						oElement.InnerText = UpdatedBy.ActionPerson.AlternateName
					Case "updatedon"
						oElement.InnerText = UpdatedBy.ActionDate.ToString

					Case "active"
						oElement.InnerText = Active.ToString
					Case "comments"
						oElement.InnerText = Comments
					Case "commentshistory"
						oElement.InnerText = CommentsHistory
					Case "currency"
						oElement.InnerText = Currency
					Case "dailybilling"
						oElement.InnerText = DailyBilling.ToString
					Case "dailycost"
						oElement.InnerText = DailyCost.ToString
					Case "effectivedate"
						oElement.InnerText = EffectiveDate.ToString
					Case "hourlybilling"
						oElement.InnerText = HourlyBilling.ToString
					Case "hourlycost"
						oElement.InnerText = HourlyCost.ToString
					Case "overtimebilling"
						oElement.InnerText = OverTimeBilling.ToString
					Case "overtimecost"
						oElement.InnerText = OverTimeCost.ToString
					Case "rate1"
						oElement.InnerText = Rate1.ToString
					Case "rate2"
						oElement.InnerText = Rate2.ToString
					Case "rate3"
						oElement.InnerText = Rate3.ToString
					Case "resourcerateid"
						oElement.InnerText = ResourceRateId
					Case "resource"
						' The resource's id and name fields are written into the existing child
						' elements of resource by COMUtility.AssignIdentityFieldValues rather than
						' as a single text value.
						If oElement.HasChildNodes Then oXMLElements = oElement.ChildNodes
						COMUtility.AssignIdentityFieldValues(oXMLElements, Resource, True)
					Case "bypassmetadatacheck"
						' BypassMetadataCheck is passed through its member name, which the text
						' branch of the converter maps back to the same mode.
						oElement.InnerText = BypassMetadataCheckConvert(BypassMetadataCheck, False)
				End Select
			Next
			oRateNode = oXMLDoc.SelectSingleNode("//rate")

		Catch ex As Exception
			objException.CopyError(ex, True)
		Finally
			mCPEx.CopyError(objException, False)
			mCPEx.WriteLogs(False)
			objException.Dispose()

			oXMLDoc = Nothing
			oXMLItems = Nothing
		End Try

		Return oRateNode
	End Function

	''' <summary>
	''' Wraps the rate element in root and apiresourcerates. This outer element differs from the
	''' resourcerates wrapper in RATETEMPLATE and GetXMLStructure.
	''' </summary>
	Friend Function ToXML() As String
		Dim oRateNode As XmlNode = ToXMLNode()
		ToXML = "<root><apiresourcerates>" & oRateNode.OuterXml & "</apiresourcerates></root>"
	End Function

	''' <summary>
	''' Merges the stored rate into this object. A temporary instance loads the record by id, and
	''' each field this object has not assigned is copied from it. Comments and CommentsHistory are
	''' not among the copied fields. The result starts as -9, so a call made after the data is
	''' already loaded returns -9 without doing anything.
	''' </summary>
	Friend Function SetValues(ByVal sResRateId As String, ByVal sResourceId As String) As Integer

		SetValues = -9

		Dim oRate As New ApiResourceRate

		If Not _bCurrDataLoaded Then
			' The temporary instance needs this object's connection for GetById.
			oRate.CPConnection = mCPCon

			If sResRateId.Length = 0 Then
				oRate.ResourceRateId = ResourceRateId
			End If

			SetValues = oRate.GetById(sResRateId, sResourceId)

			' When loading fails, the GetById error code is returned and nothing is copied.
			If SetValues = CPError.NO_ERROR Then
				If Not mCPVars("UpdatedById").ValueAssigned Then
					UpdatedBy = oRate.UpdatedBy
				End If

				If Not mCPVars("Active").ValueAssigned Then
					Active = oRate.Active
				End If

				If Not mCPVars("EffectiveDate").ValueAssigned Then
					EffectiveDate = oRate.EffectiveDate
				End If

				If Not mCPVars("Currency").ValueAssigned Then
					Currency = oRate.Currency
				End If

				If Not mCPVars("HourlyBilling").ValueAssigned Then
					HourlyBilling = oRate.HourlyBilling
				End If
				If Not mCPVars("HourlyCost").ValueAssigned Then
					HourlyCost = oRate.HourlyCost
				End If
				If Not mCPVars("DailyBilling").ValueAssigned Then
					DailyBilling = oRate.DailyBilling
				End If
				If Not mCPVars("DailyCost").ValueAssigned Then
					DailyCost = oRate.DailyCost
				End If
				If Not mCPVars("OverTimeBilling").ValueAssigned Then
					OverTimeBilling = oRate.OverTimeBilling
				End If
				If Not mCPVars("OverTimeCost").ValueAssigned Then
					OverTimeCost = oRate.OverTimeCost
				End If
				If Not mCPVars("Rate1").ValueAssigned Then
					Rate1 = oRate.Rate1
				End If
				If Not mCPVars("Rate2").ValueAssigned Then
					Rate2 = oRate.Rate2
				End If
				If Not mCPVars("Rate3").ValueAssigned Then
					Rate3 = oRate.Rate3
				End If
				If Not mCPVars("ResourceRateId").ValueAssigned Then
					ResourceRateId = oRate.ResourceRateId
				End If
				If Not mCPVars("BypassMetadataCheck").ValueAssigned Then
					BypassMetadataCheck = oRate.BypassMetadataCheck
				End If
				If Not mCPVars("Resource").ValueAssigned Then
					Resource = oRate.Resource
				End If
				SetValues = CPError.NO_ERROR

				' Later calls to SetValues, SetPropertiesByXML and Update now skip the reload.
				_bCurrDataLoaded = True
			End If

		End If
		oRate = Nothing
	End Function

#Region " COM Class Constructor & Terminator "

	''' <summary>
	''' initial() sets up the variable set, the connection and the defaults, so every property has a
	''' value before any call.
	''' </summary>
	Public Sub New()
		MyBase.New()
		mCPEx = New ApiException
		initial()
	End Sub

#End Region

#Region " Public Methods "
	''' <summary>
	'''   Defines properties by the given XML string, in a format that conforms to the
	'''     ALBEZO_BASE_DIRECTORY\schema\cp_api_resourcerates_vXX.xsd schema document.
	''' </summary>
	''' <param name="sXML">Required.
	'''   <br />If bNotInitialize is false and the sate rate id exists, the XML string can specify only specific properties.
	'''           The properties that are not specified retain their current values.
	'''           To change a property value to blank (for string values only), specify the corresponding XML tag without a value.
	'''   <br />If bNotinitialize is True, the XML string should define all mandatory properties in addition to any other properties that are required for your implementation.
	''' </param>
	''' <param name="bNotInitialize">Optional.
	'''   <br />Default is true.
	'''   <br />If true, the function does not initialize the object before setting properties.
	'''         Initialization is a process that clears the properties that are configured for the object.
	'''   <br />If false, the function initializes the object before it attempts to set the properties.</param>
	''' <returns>An integer value.
	'''   <br /> 0, if the method completes successfully. 
	'''   <br /> Any other value is an error code. For more information about error codes, see Error Codes.</returns>
	''' <remarks>For more information about how to implement this method, see E-Clips API support article 119774.</remarks>
	Public Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Integer
		Dim oFrame As New StackFrame
		Dim objException As ApiException = mCPEx.Clone
		Dim strId As String = String.Empty
		Dim xmlDoc As New Xml.XmlDocument
		Dim sResRateId As String = String.Empty
		Dim sResourceId As String = String.Empty

		Try
			objException.SetSource(oFrame)
			oFrame = Nothing

			' get rid of opening and closing root brackets.
			If sXML.LastIndexOf("/root") > 0 Then
				sXML = sXML.Replace("<root>", String.Empty)
				sXML = sXML.Replace("</root>", String.Empty)
			End If

			' Stray ampersands are escaped before parsing so that LoadXml does not fail on them.
			xmlDoc.LoadXml(CleanXMLString(sXML))
			' When a resourcerates wrapper is present, its inner XML is reparsed, so the rate
			' element becomes the document element. That inner XML must contain exactly one
			' top-level element.
			If Not xmlDoc.SelectSingleNode("//resourcerates") Is Nothing Then
				xmlDoc.LoadXml(xmlDoc.SelectSingleNode("//resourcerates").InnerXml)
			End If

			' Passing False clears every value first, including the connection, because initial()
			' replaces mCPCon.
			If Not bNotInitialize Then initial()

			If Not xmlDoc.SelectSingleNode("//resourcerateid") Is Nothing Then
				sResRateId = xmlDoc.SelectSingleNode("//resourcerateid").InnerText
			Else
				sResRateId = String.Empty
			End If

			If Not xmlDoc.SelectSingleNode("//resource") Is Nothing Then
				If Not xmlDoc.SelectSingleNode("//resource/id") Is Nothing Then
					sResourceId = xmlDoc.SelectSingleNode("//resource/id").InnerText
				End If
			End If

			' When a rate id is present, the stored record is loaded into this object before the
			' XML is applied, so properties the XML leaves out keep their stored values. The load
			' happens only once per object.
			If sResRateId.Length > 0 Then
				If Not IsValidId(sResRateId, False) Then
					SetPropertiesByXML = -7
					objException.SetError(SetPropertiesByXML, "Invalid ResourceRateId in xml string sXML", True, String.Empty)
				Else
					If Not _bCurrDataLoaded Then
						SetPropertiesByXML = GetById(sResRateId, sResourceId)

						If SetPropertiesByXML <> CPError.NO_ERROR Then
							objException.SetError(SetPropertiesByXML, "Error retrieving current data", True, String.Empty)
						End If
					End If
				End If
			End If

			' The setting may be given as a number or as a member name; an absent element resets
			' it to CheckAll. The element is then removed from the document element so that
			' xmlNodeToEntity does not process it a second time.
			If Not xmlDoc.SelectSingleNode("//bypassmetadatacheck") Is Nothing Then
				BypassMetadataCheck = BypassMetadataCheckConvert(xmlDoc.SelectSingleNode("//bypassmetadatacheck").InnerText, IsNumeric(xmlDoc.SelectSingleNode("//bypassmetadatacheck").InnerText))
				xmlDoc.DocumentElement.RemoveChild(xmlDoc.SelectSingleNode("//bypassmetadatacheck"))
			Else
				BypassMetadataCheck = CPMetadataCheck.CheckAll
			End If

			' The remaining rate elements are applied through their XML tags, which initial()
			' registered for each property.
			xmlNodeToEntity(xmlDoc.SelectSingleNode("//rate"), False)

			SetPropertiesByXML = CPError.NO_ERROR
		Catch ex As Exception
			objException.CopyError(ex, True)
		Finally
			mCPEx.CopyError(objException, False)
			mCPEx.WriteLogs(False)
			objException.Dispose()

			xmlDoc = Nothing
		End Try
	End Function

	''' <summary>
	''' Returns the template layout with default values and not the current values; ToXML gives the
	''' current values.
	''' </summary>
	Public Function GetXMLStructure() As String
		Return RATETEMPLATE
	End Function

	''' <summary>
	'''  Retrieves the specified resource rate data.
	''' </summary>
	''' <param name="sId">Required.
	'''   <br />Valid value: An existing resource rate identifier</param>
	''' <param name="sResourceId">Optional.
	'''   <br />Valid value: An existing resource identifier
	''' </param>
	''' <returns>An integer value.
	'''  <br /> 0, if the method completes successfully. 
	'''  <br /> Any other value is an error code. For more information about error codes, see Error Codes.
	'''  </returns>
	''' <remarks></remarks>
	Public Function GetById(ByVal sId As String, Optional ByVal sResourceId As String = "") As Integer
		Dim oFrame As New StackFrame
		GetById = -9

		Dim objException As ApiException = mCPEx.Clone

		Try
			objException.SetSource(oFrame)
			oFrame = Nothing

			' Runs before the connection check, as it does in Add and Update.
			InitializeGlobalContext()

			If Not validateConnection() Then
				GetById = CPERR_CONNECTION_NOT_VALID 'return no connection available
				mCPEx.SetError(GetById, String.Empty, True, String.Empty)
			End If

			' Without a valid rate id, the GUID conversion below throws. That exception is caught
			' and logged with the -7 error recorded here.
			If sId = String.Empty Or Not IsValidId(sId, False) Then
				objException.SetError(-7, "Missing or invalid parameter", True, String.Empty)
			End If

			Dim oResRates As Albezo.CommonServices.Shared.NameValueLists.ResourceRatesNameValueList
			' When the resource id is missing or invalid, the rate is looked up by its own id
			' only; otherwise the lookup is narrowed to that resource.
			If sResourceId = String.Empty Or Not IsValidId(sResourceId, False) Then
				oResRates = Albezo.CommonServices.Shared.NameValueLists.ResourceRatesNameValueList.GetRate(New Guid(sId))
			Else
				oResRates = Albezo.CommonServices.Shared.NameValueLists.ResourceRatesNameValueList.GetRateById(New Guid(sId), New Guid(sResourceId))
			End If

			' Only the first entry is used. An empty result returns -10 and records "No data
			' found." as a non-fatal error.
			If oResRates IsNot Nothing And oResRates.Count > 0 Then
				Dim sTempId As String

				sTempId = oResRates(0).Value.ResourceId.ToString
				' The resource is rebuilt from the entry with its id in ValidatedId form, together
				' with the name and alternate name.
				Resource = New Identity(ValidatedId(sTempId, True, False), oResRates(0).Value.ResourceName, oResRates(0).Value.ResourceAlternateName)

				HourlyBilling = oResRates(0).Value.HourlyBillRate
				HourlyCost = oResRates(0).Value.HourlyCostRate
				DailyBilling = oResRates(0).Value.DailyBillRate
				OverTimeBilling = oResRates(0).Value.OvertimeBillRate
				DailyCost = oResRates(0).Value.DailyCostRate
				OverTimeCost = oResRates(0).Value.OvertimeCostRate
				Rate1 = oResRates(0).Value.Rate1
				Rate2 = oResRates(0).Value.Rate2
				Rate3 = oResRates(0).Value.Rate3
				' A missing update date gives a signature with only the updater id and today's
				' date; otherwise the full name and date are used.
				If Empty2DataTypeMini(oResRates(0).Value.UpdatedOn, DbType.DateTime, CPEmptyGuidType.ReturnEmptyString) = Date.MinValue Then
					sTempId = oResRates(0).Value.UpdatedBy.ToString
					UpdatedBy = New Signature(ValidatedId(sTempId, True, False), Now.Date)
				Else
					sTempId = oResRates(0).Value.UpdatedBy.ToString
					UpdatedBy = New Signature(ValidatedId(sTempId, True, False), oResRates(0).Value.UpdatedByName, oResRates(0).Value.UpdatedByAlternateName, DBNull2Nothing(oResRates(0).Value.UpdatedOn.Date))
				End If
				' The id that was passed in is stored, not the id from the entry.
				ResourceRateId = ValidatedId(sId, False, False)
				Currency = oResRates(0).Value.Currency
				' A stored effective date that is not a date falls back to today's date.
				EffectiveDate = IIf(IsDate(oResRates(0).Value.EffectiveDate), oResRates(0).Value.EffectiveDate, Now.Date)
				Active = oResRates(0).Value.Active

				' Only the comments history is loaded. Comments keeps whatever value it already
				' had.
				CommentsHistory = oResRates(0).Value.CommentsHistory

				' A loaded rate always starts with full metadata checking.
				BypassMetadataCheck = CPMetadataCheck.CheckAll
				GetById = CPError.NO_ERROR

				' Marks the stored record as loaded, so SetPropertiesByXML and Update will not
				' reload it over later changes.
				_bCurrDataLoaded = True
			Else
				GetById = -10
				objException.SetError(GetById, "No data found.", False, String.Empty)
			End If

			' Still -9 means no branch set a result, so a fatal error is recorded.
			If GetById = -9 Then
				objException.SetError(GetById, "Unhandled error in ApiResourceRate.GetByid", True, String.Empty)
			End If

		Catch ex As Exception
			objException.CopyError(ex, True)
		Finally
			mCPEx.CopyError(objException, False)
			mCPEx.WriteLogs(False)
			objException.Dispose()
		End Try
	End Function

	''' <summary>
	'''  <args>sResId. Required. Valid value: any existing resource identifier.
	'''         Identifies the resource to which this rate belongs.</args>
	'''  <args>sId. Optional. Return value. Any existing resource rate identifier.
	'''         Identifies the new resource rate.</args>
	''' </summary>
	''' <returns>An integer value.
	'''  <br /> 0, if the method completes successfully. 
	'''  <br /> Any other value is an error code. For more information about error codes, see Error Codes.
	'''  </returns>
	''' <remarks></remarks>
	Public Function Add(Optional ByVal sResId As String = "{00000000-0000-0000-0000-000000000000}", Optional ByRef sId As String = "") As Integer
		' -9 marks "no outcome yet" and is turned into a fatal error at the end if no branch
		' replaces it.
		Add = -9
		Dim oFrame As New StackFrame
		Dim objException As ApiException = mCPEx.Clone

		Try
			objException.SetSource(oFrame)
			oFrame = Nothing

			' The metadata validator run inside ValidateMe reads this action.
			_Action = CPObjectAction.Add

			InitializeGlobalContext()

			' Without a valid connection, Add returns the connection error at once. The Exit
			' Function still passes through Finally, so the error reaches the logs.
			If Not validateConnection() Then
				Add = CPERR_CONNECTION_NOT_VALID 'return no connection available
				mCPEx.SetError(Add, String.Empty, False, String.Empty)
				Exit Function
			End If

			'set defaults
			InitializeOnAdd()

			' A non-empty sResId must be a valid id. The default value is the null GUID text,
			' which is not empty, so it is checked here as well.
			If sResId.Length > 0 Then
				If Not IsValidId(sResId, True) Then 'Validate the input resource Id.
					Add = -7
					objException.SetError(Add, "Invalid parameter", False, String.Empty)
					Exit Function
				End If
			End If

			' The resource is chosen in order: the sResId argument if it names an existing
			' resource, otherwise the Resource property's id. When neither exists, -104 or -1216
			' is recorded.
			If sResId.Length = 0 Then ' If no value is passed
				If ResourceExists(Resource.Id) Then 'Check the value of the resource on the interface object.
					sResId = Resource.Id
				Else
					Add = -104
					objException.SetError(Add, String.Empty, True, String.Empty)
				End If
			Else
				If Not ResourceExists(sResId) Then 'Check if the input Id is an existing Id.
					If ResourceExists(Resource.Id) Then 'As the input Id is invalid, attempt to check the resource Id value stored in the interface object.
						sResId = Resource.Id
					Else
						Add = -1216
						objException.SetError(Add, String.Empty, False, String.Empty) 'No valid values was passed both as an input parameter and as a LINK to the ApiResource object.
					End If
				End If
			End If

			' The currency must be exactly three characters; for example, "USD" passes and "" or
			' "US" returns -1231 at once.
			If Me.Currency.Length <> 3 Then
				Add = -1231
				objException.SetError(Add, "Invalid or missing Currency. Currency: " & Me.Currency, False, String.Empty)
				Exit Function
			End If

			If IsDate(EffectiveDate) Then
				' A failed validation records -14 as a fatal error before the resource is
				' prepared.
				If Not ValidateMe() Then
					Add = -14
					objException.SetError(Add, "Error in validating rates data.", True, String.Empty)
				End If

				' The resource is loaded only when none was shared in through SetCOMResource.
				If _oCPResource Is Nothing Then
					_oCPResource = ResourceEntity.GetResource(New System.Guid(sResId), False)
				End If
				PopulateResourceEntityforRate()

				' Save is attempted only when the business object reports it as savable. Otherwise
				' each broken rule's name and description is reported, one per line, under -1.
				If _oCPResource.IsSavable() Then
					Try
						' Save returns a new object, so the field is replaced to keep the saved
						' state.
						_oCPResource = _oCPResource.Save
						Add = CPError.NO_ERROR
						' sNewRateId is filled only when a new rate item was created, so an Add
						' that matched an existing ResourceRateId returns an empty id here.
						sId = sNewRateId
					Catch ex As Exception
						Add = -1
						objException.CopyError(ex, True)
					End Try
				Else
					Add = -1
					Dim oBrokenRulesStringBuilder As New StringBuilder()
					For Each br As Csla.Rules.BrokenRule In _oCPResource.GetAllBrokenRules
						oBrokenRulesStringBuilder.AppendFormat("RuleName: {0} Description: {1}", br.RuleName, br.Description)
						oBrokenRulesStringBuilder.AppendLine()
					Next
					objException.SetError(-1, oBrokenRulesStringBuilder.ToString, False, String.Empty)
				End If
			Else
				Add = -150
				objException.SetError(-150, String.Empty, False, String.Empty)
			End If

			If Add = -9 Then
				objException.SetError(Add, "Unhandled error in ApiResourceRate.Add", True, String.Empty)
			End If

		Catch ex As Exception
			objException.CopyError(ex, True)
		Finally
			mCPEx.CopyError(objException, False)
			mCPEx.WriteLogs(False)
			objException.Dispose()
		End Try

	End Function

	Public Function Update() As Integer

		' Same -9 convention as Add: a result never set becomes a fatal error at the end.
		Update = -9
		Dim oFrame As New StackFrame
		Dim objException As ApiException = mCPEx.Clone

		Try
			objException.SetSource(oFrame)
			oFrame = Nothing

			_Action = CPObjectAction.Update

			InitializeGlobalContext()

			If Not validateConnection() Then
				Update = CPERR_CONNECTION_NOT_VALID 'return no connection available
				mCPEx.SetError(Update, String.Empty, False, String.Empty)
				Exit Function
			End If

			' Empty ids pass this check. An empty rate id later takes the new-rate path. An empty
			' resource id makes the GUID conversion below throw, which ends in -9.
			If ResourceRateId.Length <> 0 AndAlso Not IsValidId(ResourceRateId, False) Then                 'validate ResouceRateId and ResourceId params before other action
				objException.SetError(-7, "Invalid or missing ResourceRateId, update cancelled.", False, String.Empty)
				Exit Function
			End If

			If Resource.Id.Length <> 0 AndAlso Not IsValidId(Resource.Id, True) Then
				objException.SetError(-7, "Invalid or missing ResourceId, update cancelled.", False, String.Empty)
				Exit Function
			End If

			' ValidateMe runs before SetValues merges the stored record, so its range checks see
			' only the values set so far. The metadata validator loads the stored record itself.
			If Not ValidateMe() Then
				Update = -14
				objException.SetError(Update, "Error in validating rates data.", True, String.Empty)
			End If

			' The resource is loaded by the Resource property's id unless SetCOMResource already
			' supplied one.
			If _oCPResource Is Nothing Then
				_oCPResource = ResourceEntity.GetResource(New System.Guid(Resource.Id.ToString), False)
			End If

			' A non-empty rate id is an existing rate. Stored values fill any unassigned fields,
			' and InitializeOnAdd then defaults whatever is still missing. An empty id adds a new
			' rate instead, and that path needs a three-character currency just as Add does.
			If ResourceRateId.Length > 0 Then
				If Not _bCurrDataLoaded Then
					Update = SetValues(ResourceRateId, Resource.Id.ToString)

					If Update <> CPError.NO_ERROR Then
						objException.SetError(Update, "Error in method SetValues", True, String.Empty)
					End If
				End If

				_Action = CPObjectAction.Update
				InitializeOnAdd()
				objException.SetLogs(LOG_LEVEL_VERBOSE, "Updating rate data", "ApiResourceRate.Update")
			Else
				If Me.Currency.Length <> 3 Then
					Update = -1231
					objException.SetError(Update, "Invalid or missing Currency. Currency: " & Me.Currency, False, String.Empty)
					Exit Function
				End If

				objException.SetLogs(LOG_LEVEL_VERBOSE, "Adding New rate data", "ApiResourceRate.Update")
			End If

			' For an existing rate only Active and Comments reach the resource; an empty rate id
			' makes this create a new rate item.
			PopulateResourceEntityforRate()

			If _oCPResource.IsSavable() Then
				Try
					' As in Add, the returned object replaces the field so that it holds the saved
					' state.
					_oCPResource = _oCPResource.Save
					Update = CPError.NO_ERROR
				Catch ex As Exception
					Update = -1
					objException.CopyError(ex, True)
				End Try
			Else
				Update = -1
				Dim oBrokenRulesStringBuilder As New StringBuilder()
				For Each br As Csla.Rules.BrokenRule In _oCPResource.GetAllBrokenRules
					oBrokenRulesStringBuilder.AppendFormat("RuleName: {0} Description: {1}", br.RuleName, br.Description)
					oBrokenRulesStringBuilder.AppendLine()
				Next
				objException.SetError(-1, oBrokenRulesStringBuilder.ToString, False, String.Empty)
			End If

			' check for general unhandled error logged in SetValues()
			If Update = -9 Then
				objException.SetError(Update, "Unhandled error in ApiResourceRate.Update", True, String.Empty)
			End If

		Catch ex As Exception
			objException.CopyError(ex, True)
			' Any exception in Update ends with -9, whatever result had been set before it.
			Update = -9
		Finally
			mCPEx.CopyError(objException, False)
			mCPEx.WriteLogs(False)
			objException.Dispose()
		End Try
	End Function

#End Region

End Class
