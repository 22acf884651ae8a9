Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase

''' -----------------------------------------------------------------------------
''' Project	 : CysaLia
''' Class	 : ApiResourceAddress
''' 
''' -----------------------------------------------------------------------------
''' <summary>
'''     Class to define the ResourceAddress in API2
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
<System.Runtime.InteropServices.Guid(ApiResourceAddress.ClassId)>
Public Class ApiResourceAddress
	Inherits APIBase
	Implements Albezo.Base.BusinessBase.IResourceAddressBase


#Region " Public GUID "

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Public GUID
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Friend Const ClassId As String = "3FF05473-F2DB-4759-8BA4-E01181B3D8D1"

#End Region

#Region " Declarations "

	''' <summary>
	''' Property values live in mCPVars keyed by property name; the fields below hold only
	''' object state. The flow is: load stored data once (GetById or SetValues), let caller
	''' values override it, then save through the resource entity in Update.
	''' </summary>
	Private _mVersion As String = "15.00"
	Private _Entity As Albezo.CommonServices.Enumerations.CPEntity = Albezo.CommonServices.Enumerations.CPEntity.ResourceAddress
	Private _Deleted As Boolean = False

	Private _Action As Albezo.Base.BusinessBase.CPObjectAction
	Private _oAPIMetadata As ApiMetadata
	Private _oResource As BusinessServices.Resource.ResourceEntity
	Private Const _NULLGUID As String = "{00000000-0000-0000-0000-000000000000}"
	Private Const _ExternalClient As Boolean = True
	''' <summary>
	''' Set to True by GetById and SetValues and never cleared, not even by initial(). Once
	''' True, SetPropertiesByXML, SetValues and Update no longer reload stored data.
	''' </summary>
	Private _bCurrDataLoaded As Boolean = False

#End Region

#Region " Properties "
	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Get the mVersion of the ApiResourceAddress class
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public ReadOnly Property mVersion() As String
		Get
			Return _mVersion
		End Get
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Gets the object entity
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public ReadOnly Property Entity() As Albezo.CommonServices.Enumerations.CPEntity
		Get
			Return _Entity
		End Get
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Reads/writes data to UpdatedBy
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property UpdatedBy() As Albezo.CommonServices.DataTypes.Signature
		Get
			'' Return the Signature object for the UpdatedBy List
			If mCPVars.HasValue("UpdatedById") Then
				' A missing name or alternate name becomes String.Empty and a missing date
				' becomes Date.MinValue. Without UpdatedById, a signature built from _NULLGUID
				' is returned.
				Return New Albezo.CommonServices.DataTypes.Signature(CStr(mCPVars.GetProperty("UpdatedById")), _
					CStr(IIf(mCPVars.GetProperty("UpdatedByName") Is Nothing, String.Empty, mCPVars.GetProperty("UpdatedByName"))),
					CStr(IIf(mCPVars.GetProperty("UpdatedByAlternateName") Is Nothing, String.Empty, mCPVars.GetProperty("UpdatedByAlternateName"))),
					CDate(IIf(mCPVars.GetProperty("UpdatedOn") Is Nothing, Date.MinValue, mCPVars.GetProperty("UpdatedOn"))))
			Else
				Return New Albezo.CommonServices.DataTypes.Signature(_NULLGUID)
			End If
		End Get
		Set(ByVal Value As Albezo.CommonServices.DataTypes.Signature)
			'' Write the event data into mCPVars collection
			If Not Value Is Nothing Then
				mCPVars.SetProperty("UpdatedById", DbType.Guid, Value.ActionPerson.Id, "", "updatedby", False)
				mCPVars.SetProperty("UpdatedByName", DbType.String, Value.ActionPerson.Name)
				mCPVars.SetProperty("UpdatedByAlternateName", DbType.String, Value.ActionPerson.AlternateName)
				' A non-date ActionDate is stored as Date.MinValue. A Nothing signature is
				' ignored by the setter.
				mCPVars.SetProperty("UpdatedOn", DbType.Date, IIf(IsDate(Value.ActionDate), Value.ActionDate, Date.MinValue), "", "updatedon", False)
			End If
		End Set
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Reads/writes data to Deleted
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property Deleted() As Boolean
		Get
			Return CBool(IIf(mCPVars.GetProperty("Deleted") Is Nothing, False, mCPVars.GetProperty("Deleted")))
		End Get
		Set(ByVal Value As Boolean)
			mCPVars.SetProperty("Deleted", DbType.Boolean, Value, "", "deleted", False)
		End Set
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Reads/writes data to AddressLine
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property AddressLine() As String Implements Base.BusinessBase.IResourceAddressBase.AddressLine
		Get
			Return CStr(IIf(mCPVars.GetProperty("AddressLine") Is Nothing, String.Empty, mCPVars.GetProperty("AddressLine")))
		End Get
		Set(ByVal Value As String)
			mCPVars.SetProperty("AddressLine", DbType.String, Value, "", "addressline", False)
		End Set
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Reads/writes data to City
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property City() As String Implements Base.BusinessBase.IResourceAddressBase.City
		Get
			Return CStr(IIf(mCPVars.GetProperty("City") Is Nothing, String.Empty, mCPVars.GetProperty("City")))
		End Get
		Set(ByVal Value As String)
			mCPVars.SetProperty("City", DbType.String, Value, "", "city", False)
		End Set
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Reads/writes data to StateProvince
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property StateProvince() As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IResourceAddressBase.StateProvince
		Get
			Return CType(mCPVars.GetProperty("StateProvince"), Albezo.CommonServices.DataTypes.Identity)
		End Get
		Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
			mCPVars.SetProperty("StateProvince", Value)
		End Set
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Reads/writes data to Country
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property Country() As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IResourceAddressBase.Country
		Get
			Return CType(mCPVars.GetProperty("Country"), Albezo.CommonServices.DataTypes.Identity)
		End Get
		Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
			mCPVars.SetProperty("Country", Value)
		End Set
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Reads/writes data to PostalCode
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property PostalCode() As String Implements Base.BusinessBase.IResourceAddressBase.PostalCode
		Get
			Return CStr(IIf(mCPVars.GetProperty("PostalCode") Is Nothing, String.Empty, mCPVars.GetProperty("PostalCode")))
		End Get
		Set(ByVal Value As String)
			mCPVars.SetProperty("PostalCode", DbType.String, Value, "", "postalcode", False)
		End Set
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Reads/writes data to ResourceId
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property ResourceId() As String Implements Base.BusinessBase.IResourceAddressBase.ResourceId
		Get
			Return CStr(IIf(mCPVars.GetProperty("ResourceId") Is Nothing, String.Empty, mCPVars.GetProperty("ResourceId")))
		End Get
		Set(ByVal Value As String)
			' Values containing "new" in any case, or empty ones, are stored without id
			' validation. In VB, Nothing equals String.Empty, so Nothing takes this path too.
			If InStr(Value, "new", CompareMethod.Text) > 0 Or Value = String.Empty Then
				mCPVars.SetProperty("ResourceId", DbType.String, Value, "", "resourceid", False)
				Exit Property
			End If
			COMUtility.IsValidId(Value, False)
			mCPVars.SetProperty("ResourceId", DbType.String, Value, "", "resourceid", False)
		End Set
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Reads/writes data to Location
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property Location() As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IResourceAddressBase.Location
		Get
			Return CType(mCPVars.GetProperty("Location"), Albezo.CommonServices.DataTypes.Identity)
		End Get
		Set(ByVal Value As Albezo.CommonServices.DataTypes.Identity)
			mCPVars.SetProperty("Location", Value)
		End Set
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Reads/writes data to OfficePhone
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property OfficePhone() As String Implements Base.BusinessBase.IResourceAddressBase.OfficePhone
		Get
			Return CStr(IIf(mCPVars.GetProperty("OfficePhone") Is Nothing, String.Empty, mCPVars.GetProperty("OfficePhone")))
		End Get
		Set(ByVal Value As String)
			mCPVars.SetProperty("OfficePhone", DbType.String, Value, "", "officephone", False)
		End Set
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Reads/writes data to OfficePhoneExt
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property OfficePhoneExt() As String Implements Base.BusinessBase.IResourceAddressBase.OfficePhoneExt
		Get
			Return CStr(IIf(mCPVars.GetProperty("OfficePhoneExt") Is Nothing, String.Empty, mCPVars.GetProperty("OfficePhoneExt")))
		End Get
		Set(ByVal Value As String)
			mCPVars.SetProperty("OfficePhoneExt", DbType.String, Value, "", "officephoneext", False)
		End Set
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Reads/writes data to HomePhone
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property HomePhone() As String Implements Base.BusinessBase.IResourceAddressBase.HomePhone
		Get
			Return CStr(IIf(mCPVars.GetProperty("HomePhone") Is Nothing, String.Empty, mCPVars.GetProperty("HomePhone")))
		End Get
		Set(ByVal Value As String)
			mCPVars.SetProperty("HomePhone", DbType.String, Value, "", "homephone", False)
		End Set
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Reads/writes data to CellPhone
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property CellPhone() As String Implements Base.BusinessBase.IResourceAddressBase.CellPhone
		Get
			Return CStr(IIf(mCPVars.GetProperty("CellPhone") Is Nothing, String.Empty, mCPVars.GetProperty("CellPhone")))
		End Get
		Set(ByVal Value As String)
			mCPVars.SetProperty("CellPhone", DbType.String, Value, "", "cellphone", False)
		End Set
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Reads/writes data to Pager
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property Pager() As String Implements Base.BusinessBase.IResourceAddressBase.Pager
		Get
			Return CStr(IIf(mCPVars.GetProperty("Pager") Is Nothing, String.Empty, mCPVars.GetProperty("Pager")))
		End Get
		Set(ByVal Value As String)
			mCPVars.SetProperty("Pager", DbType.String, Value, "", "pager", False)
		End Set
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Reads/writes data to Fax
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property Fax() As String Implements Base.BusinessBase.IResourceAddressBase.Fax
		Get
			Return CStr(IIf(mCPVars.GetProperty("Fax") Is Nothing, String.Empty, mCPVars.GetProperty("Fax")))
		End Get
		Set(ByVal Value As String)
			mCPVars.SetProperty("Fax", DbType.String, Value, "", "fax", False)
		End Set
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Reads/writes data to Email
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property Email() As String Implements Base.BusinessBase.IResourceAddressBase.Email
		Get
			Return CStr(IIf(mCPVars.GetProperty("Email") Is Nothing, String.Empty, mCPVars.GetProperty("Email")))
		End Get
		Set(ByVal Value As String)
			mCPVars.SetProperty("Email", DbType.String, Value, "", "email", False)
		End Set
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Reads/writes data to ShowCell
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property ShowCell() As Boolean Implements IResourceAddressBase.ShowCell
		Get
			Return CBool(IIf(mCPVars.GetProperty("ShowCell") Is Nothing, False, mCPVars.GetProperty("ShowCell")))
		End Get
		Set(ByVal Value As Boolean)
			mCPVars.SetProperty("ShowCell", DbType.Boolean, Value, "", "showcell", False)
		End Set
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Reads/writes data to ShowHome
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property ShowHome() As Boolean Implements IResourceAddressBase.ShowHome
		Get
			Return CBool(IIf(mCPVars.GetProperty("ShowHome") Is Nothing, False, mCPVars.GetProperty("ShowHome")))
		End Get
		Set(ByVal Value As Boolean)
			mCPVars.SetProperty("ShowHome", DbType.Boolean, Value, "", "showhome", False)
		End Set
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Reads/writes data to ShowPager
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property ShowPager() As Boolean Implements IResourceAddressBase.ShowPager
		Get
			Return CBool(IIf(mCPVars.GetProperty("ShowPager") Is Nothing, False, mCPVars.GetProperty("ShowPager")))
		End Get
		Set(ByVal Value As Boolean)
			mCPVars.SetProperty("ShowPager", DbType.Boolean, Value, "", "showpager", False)
		End Set
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Reads/writes the user's option for the metadata check
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property BypassMetadataCheck() As Albezo.Base.UIBase.CPMetadataCheck
		Get
			' The value is stored as the lowercased enum name, e.g. BypassAll is stored as
			' "bypassall", which matches the setter below.
			If mCPVars.HasValue("BypassMetadataCheck") Then
				Select Case mCPVars.GetProperty("BypassMetadataCheck").ToString
					Case "bypassall"
						Return Albezo.Base.UIBase.CPMetadataCheck.BypassAll
					Case "checkall"
						Return Albezo.Base.UIBase.CPMetadataCheck.CheckAll
					Case "onlymandatory"
						Return Albezo.Base.UIBase.CPMetadataCheck.OnlyMandatory
				End Select
			Else
				Return Albezo.Base.UIBase.CPMetadataCheck.CheckAll
			End If
		End Get
		Set(ByVal Value As Albezo.Base.UIBase.CPMetadataCheck)
			' Stored under the common-services name of the value (checkall, bypassall, onlymandatory), which the getter reads.
			mCPVars.SetProperty("BypassMetadataCheck", DbType.String, CType(Value, Albezo.CommonServices.BO.CPMetadataCheck).ToString.ToLower, "", "bypassmetadatacheck", False)
		End Set
	End Property

#End Region

#Region "Private Methods"

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Sets defaults for a object.
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Private Shadows Sub initial()
		'' CPVariable, CPException, and CPConnection objects
		mCPVars = New CPVariable
		mCPEx = New ApiException
		mCPCon = New ApiConnection

		' Every key is registered before the defaults below are assigned through the property
		' setters, which write into mCPVars under these names.
		mCPVars.SetMetadata("UpdatedById", String.Empty, "updatedbyid", System.Data.DbType.Guid)
		mCPVars.SetMetadata("UpdatedByName", String.Empty, String.Empty, System.Data.DbType.String)
		mCPVars.SetMetadata("UpdatedByAlternateName", String.Empty, String.Empty, System.Data.DbType.String)
		mCPVars.SetMetadata("UpdatedOn", String.Empty, "updatedon", System.Data.DbType.Date)
		mCPVars.SetMetadata("Deleted", String.Empty, "deleted", System.Data.DbType.Boolean)
		mCPVars.SetMetadata("AddressLine", "Address", "addressline", System.Data.DbType.String)
		mCPVars.SetMetadata("City", "City", "city", System.Data.DbType.String)
		mCPVars.SetMetadata("StateProvince", "Prov", "stateprovince", System.Data.DbType.Object)
		mCPVars.SetMetadata("Country", "Country", "country", System.Data.DbType.Object)
		mCPVars.SetMetadata("PostalCode", "PostalCode", "postalcode", System.Data.DbType.String)
		mCPVars.SetMetadata("ResourceId", String.Empty, "resourceid", System.Data.DbType.String)
		mCPVars.SetMetadata("Location", "Location", "location", System.Data.DbType.Object)
		mCPVars.SetMetadata("OfficePhone", "OfficePh", "officephone", System.Data.DbType.String)
		mCPVars.SetMetadata("OfficePhoneExt", "OfficeExt", "officephoneext", System.Data.DbType.String)
		mCPVars.SetMetadata("HomePhone", "HomePh", "homephone", System.Data.DbType.String)
		mCPVars.SetMetadata("CellPhone", "Cell", "cellphone", System.Data.DbType.String)
		mCPVars.SetMetadata("Pager", "Pager", "pager", System.Data.DbType.String)
		mCPVars.SetMetadata("Fax", "Fax", "fax", System.Data.DbType.String)
		mCPVars.SetMetadata("Email", "Email", "email", System.Data.DbType.String)
		mCPVars.SetMetadata("ShowCell", String.Empty, "showcell", System.Data.DbType.Boolean)
		mCPVars.SetMetadata("ShowHome", String.Empty, "showhome", System.Data.DbType.Boolean)
		mCPVars.SetMetadata("ShowPager", String.Empty, "showpager", System.Data.DbType.Boolean)
		mCPVars.SetMetadata("BypassMetadataCheck", String.Empty, "bypassmetadatacheck", System.Data.DbType.String)

		' This replaces any metadata object passed through SetToResourceMetadata. Calling
		' initial() again discards a shared instance.
		_oAPIMetadata = New ApiMetadata

		'' Setting the properties' values to null
		AddressLine = String.Empty
		City = String.Empty
		StateProvince = New Identity(_NULLGUID)
		Country = New Identity(String.Empty)
		PostalCode = String.Empty
		ResourceId = String.Empty
		Location = New Identity(_NULLGUID)
		OfficePhone = String.Empty
		OfficePhoneExt = String.Empty
		HomePhone = String.Empty
		CellPhone = String.Empty
		Pager = String.Empty
		Fax = String.Empty
		Email = String.Empty

	End Sub

	''' <summary>
	''' Fills only fields with no assigned value. Email, the Show flags and BypassMetadataCheck
	''' are not touched here.
	''' </summary>
	Private Sub InitializeOnAdd()
		If Not mCPVars("AddressLine").ValueAssigned Then
			AddressLine = String.Empty
		End If
		If Not mCPVars("City").ValueAssigned Then
			City = String.Empty
		End If
		If Not mCPVars("StateProvince").ValueAssigned Then
			StateProvince = New Identity(_NULLGUID)
		End If
		If Not mCPVars("Country").ValueAssigned Then
			Country = New Identity(String.Empty)    '' This column will not have default value
		End If
		If Not mCPVars("PostalCode").ValueAssigned Then
			PostalCode = String.Empty
		End If
		If Not mCPVars("ResourceId").ValueAssigned Then
			ResourceId = String.Empty
		End If
		If Not mCPVars("Location").ValueAssigned Then
			Location = New Identity(_NULLGUID)
		End If
		If Not mCPVars("OfficePhone").ValueAssigned Then
			OfficePhone = String.Empty
		End If
		If Not mCPVars("OfficePhoneExt").ValueAssigned Then
			OfficePhoneExt = String.Empty
		End If
		If Not mCPVars("HomePhone").ValueAssigned Then
			HomePhone = String.Empty
		End If
		If Not mCPVars("CellPhone").ValueAssigned Then
			CellPhone = String.Empty
		End If
		If Not mCPVars("Pager").ValueAssigned Then
			Pager = String.Empty
		End If
		If Not mCPVars("Fax").ValueAssigned Then
			Fax = String.Empty
		End If
	End Sub

	'''-----------------------------------------------------------------------------
	''' <summary>
	'''     Convert numeric or string values of CPMetadataCheck to ApiMetadataCheck enum
	''' </summary>
	''' <remarks>
	''' </remarks>
	'''-----------------------------------------------------------------------------
	Private Function BypassMetadataCheckConvert(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As Albezo.Base.UIBase.CPMetadataCheck
		' Numeric input is compared with the enum's underlying value as a string. Text input
		' is compared with the CommonServices.BO enum names. Anything unrecognised maps to
		' CheckAll.
		If bisInputNumeric Then
			Select Case CStr(oSwitchSetting)
				Case CStr(Albezo.Base.UIBase.CPMetadataCheck.BypassAll)
					Return Albezo.Base.UIBase.CPMetadataCheck.BypassAll
				Case CStr(Albezo.Base.UIBase.CPMetadataCheck.OnlyMandatory)
					Return Albezo.Base.UIBase.CPMetadataCheck.OnlyMandatory
				Case Else
					Return Albezo.Base.UIBase.CPMetadataCheck.CheckAll
			End Select
		Else
			Select Case oSwitchSetting.ToString
				Case Albezo.CommonServices.BO.CPMetadataCheck.BypassAll.ToString
					Return Albezo.Base.UIBase.CPMetadataCheck.BypassAll
				Case Albezo.CommonServices.BO.CPMetadataCheck.OnlyMandatory.ToString
					Return Albezo.Base.UIBase.CPMetadataCheck.OnlyMandatory
				Case Else
					Return Albezo.Base.UIBase.CPMetadataCheck.CheckAll
			End Select
		End If
	End Function

	'''-----------------------------------------------------------------------------
	''' <summary>
	'''     Converts special characters in a string into XML safe and return the result.
	''' </summary>
	''' <remarks>
	''' </remarks>
	'''-----------------------------------------------------------------------------
	Private Function CleanXMLString(ByVal sXMLString As String) As String
		' Replace only the & that is not used to specify special characters
		Dim i As Integer = -1
		Dim sReplacedXMLString As String = String.Empty
		Dim sTempXMLString As String = sXMLString
		Dim sCurrentString As String = String.Empty

		' Escapes every bare "&" so LoadXml can parse the text, but leaves the five forms
		' &quot;, &lt;, &gt;, &amp; and &#39; as they are. Any other entity, e.g. &#233;,
		' becomes &amp;#233;. Example: "A & B &amp; C" becomes "A &amp; B &amp; C". The loop
		' ends only when no "&" is left in the unprocessed tail.
		Do Until i = 0
			i = InStr(sTempXMLString, "&")
			If i = 0 Then Exit Do
			' Text before the "&" moves to the output. The tail now starts at the "&", e.g.
			' "x&lt;y" gives output "x" and tail "&lt;y".
			sReplacedXMLString = sReplacedXMLString & Left(sTempXMLString, i - 1)
			sTempXMLString = Right(sTempXMLString, sTempXMLString.Length - (i - 1))

			' skip all valid xml special characters
			sCurrentString = sTempXMLString.Substring(0, 6)
			If sCurrentString = "&quot;" Then
				sTempXMLString = sTempXMLString.Substring(6)
				sReplacedXMLString = sReplacedXMLString & sCurrentString
				' Setting i to -1 marks that an entity was matched, so the shorter checks
				' below are skipped and the loop keeps running.
				i = -1
			End If
			If i <> -1 Then
				sCurrentString = sTempXMLString.Substring(0, 4)
				If sCurrentString = "&lt;" Or sCurrentString = "&gt;" Then
					sTempXMLString = sTempXMLString.Substring(4)
					sReplacedXMLString = sReplacedXMLString & sCurrentString
					i = -1
				End If
			End If
			If i <> -1 Then
				sCurrentString = sTempXMLString.Substring(0, 5)
				If sCurrentString = "&amp;" Or sCurrentString = "&#39;" Then
					sTempXMLString = sTempXMLString.Substring(5)
					sReplacedXMLString = sReplacedXMLString & sCurrentString
					i = -1
				Else
					' A bare "&": write "&amp;" and drop only the one "&" character from the
					' tail, so the next scan starts right after it.
					If i > 0 Then
						sReplacedXMLString = sReplacedXMLString & "&amp;"
						sTempXMLString = Mid(sTempXMLString, 2)
					End If
				End If
			End If
		Loop

		' Whatever follows the last "&" was never copied inside the loop and is appended here.
		sTempXMLString = sReplacedXMLString & sTempXMLString

		Return sTempXMLString

	End Function

	''' <summary>
	'''	Checks metadata for any invalid entry
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' <returns></returns>
	Private Function ValidateMetadata() As Albezo.CommonServices.DataTypes.CPLogs
		' Add validates the current values only. Update loads the stored copy into a separate
		' instance and passes both sets. If that load fails, or for any other action, an empty
		' log list is returned. Exceptions are logged, not thrown.
		Dim sResId As String
		Dim mLogs As New Albezo.CommonServices.DataTypes.CPLogs
		Dim oApiResAddr As ApiResourceAddress

		Dim oExTemp As ApiException = mCPEx.Clone
		Dim oStackFrame As New StackFrame
		oExTemp.SetSource(oStackFrame)
		oStackFrame = Nothing

		Try
			sResId = CStr(mCPVars("ResourceId").cpValue)

			'' need to verify if this object already exists in the db
			''Call metadata validation function, passing "Self" and the varible set
			If _oAPIMetadata Is Nothing Then
				_oAPIMetadata = New ApiMetadata
			End If
			_oAPIMetadata.CPConnection = Me.mCPCon

			' _Action is set by GetById (Search) and Update (Update) before this runs.
			If _Action = Base.BusinessBase.CPObjectAction.Add Then
				mLogs = _oAPIMetadata.Validate(_Entity, mCPVars, BypassMetadataCheck, _Action)
			End If

			'' check for metadata at new, changed and readonly fields
			If _Action = Base.BusinessBase.CPObjectAction.Update Then
				''get original value
				oApiResAddr = New ApiResourceAddress
				oApiResAddr.CPConnection = Me.mCPCon
				If oApiResAddr.GetById(sResId) = 0 Then
					mLogs = _oAPIMetadata.Validate(_Entity, Me.mCPVars, BypassMetadataCheck, _Action, sResId, oApiResAddr.mCPVars)
				End If
			End If
		Catch ex As Exception
			oExTemp.CopyError(ex, True)
		Finally
			mCPEx.CopyError(oExTemp)
			mCPEx.WriteLogs()
			oExTemp.Dispose()
			oApiResAddr = Nothing
		End Try

		Return mLogs

	End Function

	''' <summary>
	'''	Checks for a valid Email format
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' <returns></returns>
	Private Function ValidateEmail(ByVal sResId As String, ByVal sEmail As String) As Long
		' Returns 0 when the address is free, -114 when another non-deleted resource uses it,
		' -7 for an invalid ResourceId and -25 with no connection.
		Dim oExTemp As ApiException = mCPEx.Clone
		Dim oStackFrame As New StackFrame
		Dim dbAccess As CommonServices.DataAccess.DBAccess = Nothing
		Dim myArrayList As New ArrayList
		Dim lCount As Integer = -1
		Dim strSQL As String = String.Empty

		Try
			oExTemp.SetSource(oStackFrame)
			oStackFrame = Nothing
			oExTemp.SetLogs(CPLogLevelType.LogLevelDetail, "sResId, sEmail", "Parameters sResId, sEmail:")

			If Me.mCPCon.Connected Then
				If COMUtility.IsValidId(sResId) Then
					dbAccess = New CommonServices.DataAccess.DBAccess(Me.mCPCon.ConnectionString, "SqlClient")
					myArrayList = New ArrayList

					' make sure no one else is using the same email address 
					strSQL = "SELECT Count(*) FROM ResourceAddress RA WITH (NOLOCK) " & _
						" inner join Resources R WITH (NOLOCK) ON RA.ResourceID = R.ResourceID " & _
						"WHERE UPPER(RA.EmailAddress) = ? AND RA.ResourceId <> ? And R.Deleted = 0"

					myArrayList.Add(New CommonServices.DataAccess.CPDBParameter("@EmailAddress", DbType.String, sEmail, ParameterDirection.Input))
					myArrayList.Add(New CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResId), ParameterDirection.Input))

					lCount = CInt(IIf(CInt(dbAccess.ExecuteScalar(strSQL, myArrayList, CommandType.Text, 0)) > 0, -114, 0))
				Else
					lCount = -7
					oExTemp.SetError(lCount, "Invalid ResourceId")
				End If
			Else
				lCount = -25
				oExTemp.SetError(lCount, "No Connection to the database", True)
			End If

			If lCount = -1 Then
				oExTemp.SetError(-1, "Unhandled error", True)
			End If

		Catch ex As Exception
			oExTemp.CopyError(ex, True)
		Finally
			mCPEx.CopyError(oExTemp)
			mCPEx.WriteLogs()
			oExTemp.Dispose()
			If Not dbAccess Is Nothing Then
				dbAccess.ReleaseObjects()
			End If
			myArrayList = Nothing
		End Try

		Return lCount

	End Function

	''' <summary>
	'''	Return StateProvinceId 
	''' </summary>
	''' <remarks>
	'''     Add paremeter to check if the given CountryId
	'''     is empty or whether the sStateProvince does nto exist in dB, in which case return blank
	''' </remarks>
	''' <returns>StateProvinceId or string.empty if not exits in dB</returns>
	Private Function GetStateProvinceId(ByVal CountryId As String, ByVal sStateProvince As String) As String

		Dim oExTemp As ApiException = mCPEx.Clone
		Dim oStackFrame As New StackFrame
		Dim dbAccess As CommonServices.DataAccess.DBAccess = Nothing
		Dim myArrayList As New ArrayList
		Dim strSQL As String
		Dim strStateId As String = String.Empty

		Try
			oExTemp.SetSource(oStackFrame)
			oStackFrame = Nothing
			oExTemp.SetLogs(CPLogLevelType.LogLevelDetail, "CountryId", "Parameter CountryId:")
			oExTemp.SetLogs(CPLogLevelType.LogLevelDetail, "sStateProvince", "Parameter sStateProvince:")

			' An empty country or province returns String.Empty without a database call.
			If CountryId.Length = 0 Or sStateProvince.Length = 0 Then
				Exit Try
			End If

			If Me.mCPCon.Connected Then
				dbAccess = New CommonServices.DataAccess.DBAccess(mCPCon.ConnectionString, "SqlClient")
				myArrayList = New ArrayList

				strSQL = "SELECT ProvinceId FROM Province WITH (NOLOCK) WHERE Name = ? and CountryCode = ?"

				myArrayList.Add(New CommonServices.DataAccess.CPDBParameter("@ProvinceName", DbType.String, sStateProvince, ParameterDirection.Input))
				myArrayList.Add(New CommonServices.DataAccess.CPDBParameter("@CountryCode", DbType.String, IIf(CountryId.Length = 0, _NULLGUID, CountryId), ParameterDirection.Input))

				strStateId = CStr(dbAccess.ExecuteScalar(strSQL, myArrayList, CommandType.Text, 0))
				' No match, or a result that is not a valid id, both yield String.Empty.
				If strStateId.Length > 0 Then
					If Not COMUtility.IsValidId(strStateId) Then
						strStateId = String.Empty
					End If
				Else
					strStateId = String.Empty
				End If
			Else
				oExTemp.SetError(-25, "", True)
			End If

		Catch ex As Exception
			oExTemp.CopyError(ex, True)
		Finally
			mCPEx.CopyError(oExTemp)
			mCPEx.WriteLogs()
			oExTemp.Dispose()
			myArrayList = Nothing
			If Not dbAccess Is Nothing Then
				dbAccess.ReleaseObjects()
			End If
		End Try

		Return strStateId
	End Function

	Private Function getCountryCode(ByVal sCountry As String) As String

		Dim oExTemp As ApiException = mCPEx.Clone
		Dim oStackFrame As New StackFrame
		Dim dbAccess As CommonServices.DataAccess.DBAccess = Nothing
		Dim myArrayList As New ArrayList
		Dim strSQL As String
		Dim strCountryCode As String = String.Empty

		Try
			oExTemp.SetSource(oStackFrame)
			oStackFrame = Nothing

			' Nothing or an empty description returns String.Empty without a query.
			If Not sCountry Is Nothing AndAlso sCountry <> String.Empty Then
				oExTemp.SetLogs(CPLogLevelType.LogLevelDetail, "sCountry", "Parameter sCountry:")

				If Me.mCPCon.Connected Then
					dbAccess = New CommonServices.DataAccess.DBAccess(mCPCon.ConnectionString, "SqlClient")
					myArrayList = New ArrayList

					strSQL = "SELECT Code FROM Country WITH (NOLOCK) WHERE Description = ?"

					myArrayList.Add(New CommonServices.DataAccess.CPDBParameter("@Code", DbType.String, sCountry, ParameterDirection.Input))

					strCountryCode = dbAccess.ExecuteScalar(strSQL, myArrayList, CommandType.Text, 0).ToString()
				Else
					oExTemp.SetError(-25, "", True)
				End If
			End If

		Catch ex As Exception
			oExTemp.CopyError(ex, True)
		Finally
			mCPEx.CopyError(oExTemp)
			mCPEx.WriteLogs()
			oExTemp.Dispose()
			myArrayList = Nothing
			If Not dbAccess Is Nothing Then
				dbAccess.ReleaseObjects()
			End If
		End Try

		Return strCountryCode

	End Function

	''' <summary>
	''' True only when exactly one non-deleted Resources row matches. An empty id returns False
	''' without a query. A non-GUID id makes New Guid throw, which is logged, and the result is
	''' False.
	''' </summary>
	Private Function ResourceExists(Optional ByVal sId As String = "") As Boolean
		Dim oStackFrame As New StackFrame
		Dim dbAccess As CommonServices.DataAccess.DBAccess = Nothing
		Dim myArrayList As New ArrayList
		Dim lCount As Integer
		Dim strSQL As String
		Dim bResult As Boolean = False
		Dim oExTemp As ApiException = mCPEx.Clone

		Try
			oExTemp.SetSource(oStackFrame)
			oStackFrame = Nothing
			oExTemp.SetLogs(CPLogLevelType.LogLevelDetail, sId, "Parameter sId:")

			If Me.mCPCon.Connected Then
				dbAccess = New CommonServices.DataAccess.DBAccess(mCPCon.ConnectionString, "SqlClient")
				myArrayList = New ArrayList

				If sId <> String.Empty Then
					strSQL = "SELECT COUNT(*) FROM Resources WITH (NOLOCK) WHERE ResourceId = ? And Deleted = 0"

					myArrayList.Add(New CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, New Guid(sId), ParameterDirection.Input))

					lCount = CInt(dbAccess.ExecuteScalar(strSQL, myArrayList, CommandType.Text, 0))
				Else
					''for the given blank ResourceId, the resource does not exist
					bResult = False
				End If

				If lCount = 1 Then
					bResult = True
				End If
			Else
				oExTemp.SetError(-25, "", True)
			End If

		Catch ex As Exception
			oExTemp.CopyError(ex, True)
		Finally
			mCPEx.CopyError(oExTemp)
			mCPEx.WriteLogs()
			oExTemp.Dispose()
			myArrayList = Nothing
			If Not dbAccess Is Nothing Then
				dbAccess.ReleaseObjects()
			End If
		End Try

		Return bResult
	End Function

	''' <summary>
	''' gets the password of the resource
	''' </summary>
	''' <param name="sResourceId"></param>
	''' <returns>'string.empty if an empty password exists else ZzZzZzZzZzZzZzZz</returns>
	''' <remarks>If the password does not return empty => then its blank</remarks>
	Private Function GetWebPassword(ByVal sResourceId As String) As String
		' Returns String.Empty when the stored password is empty and the fixed marker
		' otherwise. The actual password is never loaded in this method.
		Dim oStackFrame As New StackFrame
		Dim oExTemp As ApiException = mCPEx.Clone
		Dim sPassword As String = String.Empty

		Try
			oExTemp.SetSource(oStackFrame)
			oExTemp.SetLogs(CPLogLevelType.LogLevelDetail, sResourceId, "sResourceId:")
			oStackFrame = Nothing
			If Not BusinessServices.Resource.ResourceCommand.CheckIfPasswordEmpty(New System.Guid(sResourceId)).Found Then
				sPassword = "ZzZzZzZzZzZzZzZz"
			End If
		Catch ex As Exception
			sPassword = "ZzZzZzZzZzZzZzZz"
			oExTemp.CopyError(ex, True)
		Finally
			oExTemp.WriteLogs()
			mCPEx.CopyError(oExTemp)
		End Try
		Return sPassword
	End Function


	''' <summary>
	''' _oResource must already be set. Entity-level metadata checking is set to BypassAll; this
	''' object's metadata rules are applied by ValidateMe before Update calls this.
	''' </summary>
	Private Sub PopulateResourceEntityforAddress()
		Dim oStackFrame As New StackFrame
		Dim oExTemp As ApiException = mCPEx.Clone
		Try
			oExTemp.SetSource(oStackFrame)
			oStackFrame = Nothing

			With _oResource
				.ExternalClient = _ExternalClient
				.SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.BypassAll)
				.EmailAddress = Email
				.Address = AddressLine
				.City = City
				.Country = COMUtility.Empty2CodeField(Country.Id)
				' Empty StateProvince and Location ids are replaced by _NULLGUID before
				' conversion.
				.Province = COMUtility.Empty2IdentityField(IIf(StateProvince.Id = "", _NULLGUID, StateProvince.Id))
				.PostalCode = PostalCode
				.AddressLocation = COMUtility.Empty2IdentityField(IIf(Location.Id = "", _NULLGUID, Location.Id))
				.MobileNumber = CellPhone
				.OfficeNumber = OfficePhone
				.OfficeNumberExt = OfficePhoneExt
				.FaxNumber = Fax
				.PagerNumber = Pager
				.HomePhoneNumber = HomePhone
				' The entity gets the marker from GetWebPassword rather than a password read
				' here.
				.WebPassword = GetWebPassword(_oResource.ResourceId.ToString())
			End With

		Catch ex As Exception
			oExTemp.CopyError(ex, True)
		Finally
			mCPEx.CopyError(oExTemp)
			oExTemp.WriteLogs()
			oExTemp = Nothing
		End Try
	End Sub

#End Region

#Region "Internal Methods"

	''' <summary>
	'''	Allows data to be transferred to the Resource Metadata
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' <returns></returns>
	Friend Sub SetToResourceMetadata(ByRef oResMetadata As ApiMetadata)
		' ByRef shares the caller's instance. Validation then uses that object until initial()
		' replaces it.
		_oAPIMetadata = oResMetadata
	End Sub

	''' <summary>
	'''	Checks whether a row in dB for this resource ID exists
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' <returns></returns>
	Friend Function Exists(Optional ByVal sId As String = "") As Boolean
		' Counts ResourceAddress rows, not Resources rows. An invalid id returns False without
		' a query, and any count above zero returns True.
		Dim oStackFrame As New StackFrame
		Dim dbAccess As CommonServices.DataAccess.DBAccess = Nothing
		Dim sSQL As String
		Dim alParms As New ArrayList
		Dim oExTemp As ApiException = mCPEx.Clone

		Try
			oExTemp.SetSource(oStackFrame)
			oStackFrame = Nothing

			If Me.mCPCon.Connected Then
				dbAccess = New CommonServices.DataAccess.DBAccess(mCPCon.ConnectionString, "SqlClient")

				'' Use a constant guid if no valid ResourceId is passed in
				If Not COMUtility.IsValidId(sId, True) Then
					sId = _NULLGUID
					COMUtility.IsValidId(sId, True)
				Else
					sSQL = "SELECT Count(*) FROM ResourceAddress WITH (NOLOCK) WHERE ResourceId = ?"

					alParms = New ArrayList
					alParms.Add(New CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, New Guid(sId)))

					If CInt(dbAccess.ExecuteScalar(sSQL, alParms)) > 0 Then
						Exists = True
					End If
				End If

			Else
				oExTemp.SetError(-25, "", True)
			End If

		Catch ex As Exception
			oExTemp.CopyError(ex, True)
		Finally
			mCPEx.CopyError(oExTemp)
			mCPEx.WriteLogs()
			oExTemp.Dispose()
			If Not dbAccess Is Nothing Then
				dbAccess.ReleaseObjects()
			End If
			alParms = Nothing
		End Try

	End Function

	''' <summary>
	'''	Checks if values are entered for rules that cannot be checked inside metadata
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' <returns></returns>
	Friend Function ValidateMe() As Boolean
		' Check order: the ids first, then the e-mail only when the ids are valid, then
		' metadata only when nothing has failed and the check is not BypassAll. Returns False
		' on any of these errors.
		Dim oStackFrame As New StackFrame
		ValidateMe = True

		Dim oExTemp As ApiException = mCPEx.Clone
		oExTemp.SetSource(oStackFrame)
		oStackFrame = Nothing

		Try
			If Not COMUtility.IsValidId(ResourceId) Then
				oExTemp.SetError(-7, "ResourceAddress.ResourceId")
			End If

			' StateProvince and Location are checked only when assigned and non-blank, so the
			' defaults from initial() pass. Whitespace-only ids are treated as blank.
			If mCPVars("StateProvince").ValueAssigned AndAlso Trim(StateProvince.Id).Length > 0 Then
				If Not COMUtility.IsValidId(StateProvince.Id, True) Then
					oExTemp.SetError(-7, "ResourceAddress.StateProvince.Id")
				End If
			End If

			If mCPVars("Location").ValueAssigned AndAlso Trim(Location.Id).Length > 0 Then
				If Not COMUtility.IsValidId(Location.Id, True) Then
					oExTemp.SetError(-7, "ResourceAddress.Location.Id")
				End If
			End If

			If Not oExTemp.HasError Then
				'' Validate Email
				If Email.Length > 0 Then
					Dim lError As Integer
					lError = CInt(ValidateEmail(ResourceId, Email))
					If lError <> 0 Then
						ValidateMe = False
						oExTemp.SetError(lError, "Email format error")
					End If
				End If
			Else
				ValidateMe = False
			End If

			'Check metadata 
			If Not oExTemp.HasError AndAlso Me.BypassMetadataCheck <> CPMetadataCheck.BypassAll Then
				Dim mLogs As CPLogs = Me.ValidateMetadata()

				'if metadata errors, retrieve the correct error/processing and return
				If mLogs.Count > 0 Then

					'first, add the logs to the existing log stack
					Dim i As Integer
					For i = 0 To mLogs.Count - 1
						oExTemp.AddLog(mLogs(i))
					Next

					' After the metadata logs are added, HasError decides whether they contain
					' errors. Plain warnings let validation pass.
					If oExTemp.HasError Then
						'then if error, set error so entry fails
						oExTemp.SetError(-89, String.Empty) 'add the metadata error to stop the method
						'set validate flag to false so saving stops
						ValidateMe = False
					End If

				End If
			End If

		Catch ex As Exception
			oExTemp.CopyError(ex, True)
		Finally
			mCPEx.CopyError(oExTemp)
			mCPEx.WriteLogs()
			oExTemp.Dispose()
		End Try
	End Function

	'''-----------------------------------------------------------------------------
	''' <summary>
	'''     Sets the resource COM entity
	''' </summary>
	''' <remarks> 
	''' </remarks>
	'''-----------------------------------------------------------------------------
	Friend Sub SetCOMResource(ByRef oResource As BusinessServices.Resource.ResourceEntity)
		' Once set, GetById reads from this entity, and Update skips both SetValues and
		' GetResource.
		_oResource = oResource
	End Sub

	''' <summary>
	'''	Method used in Member Resource method update
	'''	Updates current value on empty properties
	'''	Records with empty variables are tied in the current version 
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' <returns></returns>
	Friend Function SetValues(ByVal sResId As String) As Integer
		' Returns -9 without any lookup when data is already loaded. Otherwise it returns the
		' GetById code of a separate instance, so this object's entity is not reused.
		Dim oApiResAddr As ApiResourceAddress
		SetValues = -9

		oApiResAddr = New ApiResourceAddress


		'' get the current values before setting any new values
		If Not _bCurrDataLoaded Then
			oApiResAddr.CPConnection = Me.mCPCon

			If sResId.Length = 0 Then
				oApiResAddr.ResourceId = ResourceId
				sResId = ResourceId
			End If
			SetValues = oApiResAddr.GetById(sResId)

			If SetValues = 0 Then
				If Not mCPVars("UpdatedById").ValueAssigned Then
					Me.UpdatedBy = oApiResAddr.UpdatedBy
				End If

				' Deleted is always forced to False, whatever the stored row held.
				mCPVars.SetProperty("Deleted", DbType.Boolean, False)

				' Only fields the caller has not assigned take the stored value, so caller
				' input always wins.
				If Not mCPVars("AddressLine").ValueAssigned Then
					Me.AddressLine = oApiResAddr.AddressLine
				End If
				If Not mCPVars("City").ValueAssigned Then
					Me.City = oApiResAddr.City
				End If
				If Not mCPVars("StateProvince").ValueAssigned Then
					Me.StateProvince = oApiResAddr.StateProvince
				End If
				If Not mCPVars("Country").ValueAssigned Then
					Me.Country = oApiResAddr.Country
				End If
				If Not mCPVars("PostalCode").ValueAssigned Then
					Me.PostalCode = oApiResAddr.PostalCode
				End If
				If Not mCPVars("ResourceId").ValueAssigned Then
					Me.ResourceId = oApiResAddr.ResourceId
				End If
				If Not mCPVars("Location").ValueAssigned Then
					Me.Location = oApiResAddr.Location
				End If
				If Not mCPVars("OfficePhone").ValueAssigned Then
					Me.OfficePhone = oApiResAddr.OfficePhone
				End If
				If Not mCPVars("OfficePhoneExt").ValueAssigned Then
					Me.OfficePhoneExt = oApiResAddr.OfficePhoneExt
				End If
				If Not mCPVars("HomePhone").ValueAssigned Then
					Me.HomePhone = oApiResAddr.HomePhone
				End If
				If Not mCPVars("CellPhone").ValueAssigned Then
					Me.CellPhone = oApiResAddr.CellPhone
				End If
				If Not mCPVars("Pager").ValueAssigned Then
					Me.Pager = oApiResAddr.Pager
				End If
				If Not mCPVars("Fax").ValueAssigned Then
					Me.Fax = oApiResAddr.Fax
				End If
				If Not mCPVars("Email").ValueAssigned Then
					Me.Email = oApiResAddr.Email
				End If
				If Not mCPVars("ShowCell").ValueAssigned Then
					Me.ShowCell = oApiResAddr.ShowCell
				End If
				If Not mCPVars("ShowHome").ValueAssigned Then
					Me.ShowHome = oApiResAddr.ShowHome
				End If
				If Not mCPVars("ShowPager").ValueAssigned Then
					Me.ShowPager = oApiResAddr.ShowPager
				End If
				If Not mCPVars("BypassMetadataCheck").ValueAssigned Then
					Me.BypassMetadataCheck = oApiResAddr.BypassMetadataCheck
				End If

				SetValues = 0
				_bCurrDataLoaded = True
			End If
		End If

		oApiResAddr = Nothing
	End Function

#End Region

#Region "Public Methods"

	Public Sub New()
		mCPEx = New ApiException
		initial()
	End Sub

	'''-----------------------------------------------------------------------------
	''' <summary>
	'''     Sets the object properties by the input of XML file
	''' </summary>
	''' <remarks>
	''' </remarks>
	'''-----------------------------------------------------------------------------
	Public Function SetPropertiesByXML(ByVal sXML As String, _
		Optional ByVal bNotInitialize As Boolean = True) As Integer

		Dim oStackFrame As New StackFrame
		Dim strActualBy As String = String.Empty
		Dim strState As String = String.Empty
		Dim xmlDoc As New Xml.XmlDocument
		Dim sKeyValue As String = String.Empty

		SetPropertiesByXML = 0
		Dim oExTemp As ApiException = mCPEx.Clone

		Try
			oExTemp.SetSource(oStackFrame)
			oStackFrame = Nothing

			'Remove the replaceable characters before passing the xml string into DOMDocument object
			If sXML.LastIndexOf("/root") > 0 Then
				sXML = sXML.Replace("<root>", "")
				sXML = sXML.Replace("</root>", "")
			End If

			' Clean the string first to prevent "&" influencing node return
			xmlDoc.LoadXml(CleanXMLString(sXML))
			' bNotInitialize defaults to True, which keeps current values. Passing False calls
			' initial(), which rebuilds mCPVars and resets every field before the nodes are
			' read. _bCurrDataLoaded is not reset by that.
			If Not bNotInitialize Then
				initial()
			End If

			'Set resource ID
			If Not xmlDoc.SelectSingleNode("//resourceid") Is Nothing Then
				sKeyValue = xmlDoc.SelectSingleNode("//resourceid").InnerText
			End If

			' An empty or absent resourceid skips both validation and loading. Only a
			' non-empty id is checked and used to load stored values.
			If sKeyValue.Length > 0 Then
				If Not COMUtility.IsValidId(sKeyValue) Then
					SetPropertiesByXML = -7
					oExTemp.SetError(-7, "Invalid or missing ResourceId in xml string sXML", True)
				Else
					'check if the current values are loaded
					If Not _bCurrDataLoaded Then
						'load the resource values.
						SetPropertiesByXML = Me.GetById(sKeyValue)
						If SetPropertiesByXML <> 0 Then
							oExTemp.SetError(SetPropertiesByXML, "Error Retrieving current data.")
							Exit Try
						End If
					End If
				End If
			End If

			If Not xmlDoc.SelectSingleNode("//bypassmetadatacheck") Is Nothing Then
				Dim sBypassMetadataCheck As String = String.Empty

				'set the bypass metadata value.
				sBypassMetadataCheck = xmlDoc.SelectSingleNode("//bypassmetadatacheck").InnerText

				'Check if the bypassmetadata option is a ported one from UI Object. 
				'The following self def method will check the value and convert the value 
				'into the same one. 
				Me.BypassMetadataCheck = BypassMetadataCheckConvert(sBypassMetadataCheck, IsNumeric(sBypassMetadataCheck))

				'Set bypass metadata check value
				xmlDoc.DocumentElement.RemoveChild(xmlDoc.SelectSingleNode("//bypassmetadatacheck"))
			Else
				' With no node present, the check is reset to CheckAll even if a caller had
				' set another value before this call.
				BypassMetadataCheck = CPMetadataCheck.CheckAll
			End If

			xmlNodeToEntity(xmlDoc.SelectSingleNode("//address"), False)

			SetPropertiesByXML = 0

			'finally, remove all the nodes from the node list.
			xmlDoc.RemoveAll()

		Catch ex As Exception
			' Any exception, including malformed XML from LoadXml, yields -9, and the details
			' go to mCPEx.
			SetPropertiesByXML = -9
			oExTemp.CopyError(ex, True)
		Finally
			mCPEx.CopyError(oExTemp)
			mCPEx.WriteLogs()
			oExTemp.Dispose()
			xmlDoc = Nothing
		End Try

	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Gets the object given the id
	''' </summary>
	''' <remarks>
	'''	Missing data get filled with default values
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Function GetById(Optional ByVal sId As String = "") As Integer

		' Return codes: -103 no connection, -7 invalid id, -10 resource not found, -9 other
		' failure, 0 loaded.
		GetById = -9

		Dim oStackFrame As New StackFrame
		Dim oExTemp As ApiException = mCPEx.Clone

		Try
			oExTemp.SetSource(oStackFrame)
			oStackFrame = Nothing

			oExTemp.SetLogs(CPLogLevelType.LogLevelDetail, sId, "sId:")

			'' Initialize the Global Context at beginning of method, before metadata check
			_Action = CPObjectAction.Search
			InitializeGlobalContext()

			If Not validateConnection() Then
				GetById = CPERR_CONNECTION_NOT_VALID
				mCPEx.SetError(CPERR_CONNECTION_NOT_VALID, "")
				Exit Try
			End If

			If Not COMUtility.IsValidId(sId) Then
				GetById = -7
				oExTemp.SetError(-7, "sId")
				Exit Try
			End If

			Try
				' An entity already held, whether loaded earlier or given by SetCOMResource,
				' is not reloaded. The values below then come from that entity whatever sId
				' is.
				If _oResource Is Nothing Then
					_oResource = BusinessServices.Resource.ResourceEntity.GetResource(New Guid(sId), False)
				End If
			Catch cspdex As Csla.DataPortalException When TypeOf (cspdex.BusinessException) Is CommonServices.BO.RecordNotFoundException
				GetById = -10
				oExTemp.SetError(-10, "The Resource does not exist.", True)
			End Try

			' Load the value from COM resource entity
			ResourceId = COMUtility.ValidatedId(sId, True, True)

			' Location, StateProvince and Country are only replaced when the entity has a
			' value. Otherwise the defaults set by initial() stay.
			If Not COMUtility.DBNull2Nothing((_oResource.AddressLocation)) Is Nothing Then
				Location = New Identity(COMUtility.Guid2String(_oResource.AddressLocation.Id), _
				_oResource.AddressLocation.Name)
			End If

			AddressLine = COMUtility.DBNull2Nothing(_oResource.Address)
			City = COMUtility.DBNull2Nothing(_oResource.City)

			If Not COMUtility.DBNull2Nothing((_oResource.Province)) Is Nothing Then
				StateProvince = New Identity(COMUtility.Guid2String(_oResource.Province.Id), _
				_oResource.Province.Name)
			End If

			If Not COMUtility.DBNull2Nothing((_oResource.Country)) Is Nothing Then
				Country = New Identity(_oResource.Country.Id, _oResource.Country.Name)
			End If

			PostalCode = COMUtility.DBNull2Nothing(_oResource.PostalCode)
			OfficePhone = COMUtility.DBNull2Nothing(_oResource.OfficeNumber)
			Email = COMUtility.DBNull2Nothing(_oResource.EmailAddress)
			OfficePhoneExt = COMUtility.DBNull2Nothing(_oResource.OfficeNumberExt)

			Fax = COMUtility.DBNull2Nothing(_oResource.FaxNumber)
			ShowCell = COMUtility.DBNull2Nothing(_oResource.MobileShow)
			CellPhone = COMUtility.DBNull2Nothing(_oResource.MobileNumber)
			ShowPager = COMUtility.DBNull2Nothing(_oResource.PagerShow)
			Pager = COMUtility.DBNull2Nothing(_oResource.PagerNumber)
			ShowHome = COMUtility.DBNull2Nothing(_oResource.HomePhoneShow)
			HomePhone = COMUtility.DBNull2Nothing(_oResource.HomePhoneNumber)

			' Only the date part of UpdatedOn is kept.
			mCPVars.SetProperty("UpdatedOn", DbType.Date, COMUtility.DBNull2Nothing((_oResource.UpdatedOn.Date)), "", "updatedon", False)
			If Not COMUtility.DBNull2Nothing((_oResource.UpdatedBy)) Is Nothing Then
				mCPVars.SetProperty("UpdatedById", DbType.Guid, COMUtility.Guid2String(_oResource.UpdatedBy.Id.Value), "updatedbyid", "", False)
			End If

			' Loading always resets the check to CheckAll. Callers that need another setting
			' must set it after GetById.
			BypassMetadataCheck = CPMetadataCheck.CheckAll

			'If we got all the columns, flag this data as being loaded.
			GetById = 0
			_bCurrDataLoaded = True

		Catch ex As Exception
			oExTemp.CopyError(ex, True)
		Finally
			'Copy the error to the readonly class
			mCPEx.CopyError(oExTemp)
			'Write messages on object close
			mCPEx.WriteLogs()
			'Close CPException
			oExTemp.Dispose()

		End Try

	End Function

	''' <summary>
	'''	 Updates the database with the current population of the Resource entity
	'''	 We will allow update of just one single field
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' <returns></returns>
	Public Function Update() As Integer
		' Return codes: -103 no connection, -104 empty ResourceId, -10 no non-deleted
		' resource, the SetValues code, -14 validation failed, -1 save failed or broken rules,
		' 0 saved.
		Dim oStackFrame As New StackFrame
		Dim oExTemp As ApiException
		Dim sbExMessage As New System.Text.StringBuilder

		Update = -9

		Try
			oExTemp = mCPEx.Clone
			oExTemp.SetSource(oStackFrame)
			oStackFrame = Nothing

			'' Initialize the Global Context at beginning of method, before metadata check
			_Action = Base.BusinessBase.CPObjectAction.Update
			InitializeGlobalContext()

			If Not validateConnection() Then
				Update = CPERR_CONNECTION_NOT_VALID
				mCPEx.SetError(CPERR_CONNECTION_NOT_VALID, "")
				Exit Try
			End If

			' Ids containing "new" pass the ResourceId setter unchecked. Here they reach
			' ResourceExists, where New Guid throws, the result is False, and Update returns
			' -10.
			If CStr(mCPVars("ResourceId").cpValue).Length = 0 Then
				Update = -104
				oExTemp.SetError(-104, "")
				Exit Try
			End If

			'' check if ResourceId exists then update or quit
			If Not ResourceExists(ResourceId) Then
				Update = -10
				oExTemp.SetError(-10, "")
				Exit Try
			End If

			InitializeOnAdd()

			'' Set all other values if we have a valid ID and are not adding.
			If Not _bCurrDataLoaded And _oResource Is Nothing Then
				Update = SetValues(ResourceId)
				If Update <> 0 Then
					oExTemp.SetError(Update, "Error in method SetValues", True)
					Exit Try
				End If
			End If

			If COMUtility.IsValidId(mCPCon.AlbezoUserId) Then
				UpdatedBy = New Signature(mCPCon.AlbezoUserId, Date.Today)
			End If

			'' Make sure the function validateme is okay.
			If Not ValidateMe() Then
				Update = -14
				oExTemp.SetError(-14, "Error in validating address data.", True)
				Exit Try
			End If

			If _oResource Is Nothing Then
				_oResource = BusinessServices.Resource.ResourceEntity.GetResource(New Guid(ResourceId), False)
			End If

			PopulateResourceEntityforAddress()

			If _oResource.IsSavable Then
				Try
					' CSLA Save returns a new object instance, so _oResource must be replaced
					' by the result or later reads would see the old one.
					_oResource = _oResource.Save
					Update = 0
				Catch ex As Exception
					Update = -1
					oExTemp.CopyError(ex, True)
				End Try
			Else
				'there is a validation rule error. Retrieve it. 
				Update = -1
				' Each broken rule becomes one line in the form "RuleName: X Description: Y"
				' within the -1 error message.
				For Each oBrokenRule As Csla.Rules.BrokenRule In _oResource.GetAllBrokenRules 'get all the error into the string builder 
					sbExMessage.AppendFormat("RuleName: {0} Description: {1}", oBrokenRule.RuleName, oBrokenRule.Description)
					sbExMessage.AppendLine()
				Next

				'append the failed brokenrule messages to the error message.
				oExTemp.SetError(-1, sbExMessage.ToString)
			End If

			If Update = -9 Then
				oExTemp.SetError(-9, "Unhandled error in ApiResourceAddress.Update", True)
				Exit Try
			End If

		Catch ex As Exception
			oExTemp.CopyError(ex, True)
		Finally
			'Copy the error to the readonly class
			mCPEx.CopyError(oExTemp)
			'Write messages on object close
			mCPEx.WriteLogs()
			'Close CPException
			oExTemp.Dispose()
		End Try

	End Function

#End Region

End Class
