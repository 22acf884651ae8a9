' Exposes one contact record as a COM-visible business object whose properties mostly live in the
' mCPVars store rather than in fields of the class. Each store-backed getter reads an entry by a
' string key and converts it with CStr, CBool, CDate or CType to Identity. Each setter writes the
' value back under that same key: scalar values pass a DbType, while Identity values use a
' four-argument SetProperty call without one. A few values stay in private fields or constants
' instead: the created and updated signatures, the deleted flag, the metadata-check setting, the
' history text, the entity type and the version string. Getter and setter keys are typed out by
' hand, so a rename must change both sides, or the value will no longer round-trip.
Option Explicit On

Imports Albezo.Base.BusinessBase
Imports System.Runtime.InteropServices
Imports System.EnterpriseServices
Imports System.Xml

''' -----------------------------------------------------------------------------
''' Project	 : CysaLia
''' Class	 : ApiContact
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Application implementation for Contact for dCustomerContact
''' This File based on the TESTemplate.vb (Version 0.0.1) as of 12/02/2008 (12th Feb 2008)
'''    - Fixed Set RecordStatus
'''    - Changed Naming from SN to Name
''' </summary>
''' <remarks>
''' </remarks>
''' 


<ClassInterface(ClassInterfaceType.AutoDual), GuidAttribute("EA32589B-7ECD-4dbe-800C-7682C7F85211")> _
Partial Public Class ApiContact

    Inherits APIBase
    Implements Albezo.Base.BusinessBase.IContactBase

#Region " Required variables for this BO type "

    ''' <summary>
    ''' Holds the same GUID text as the GuidAttribute on the class and is visible to Friend code in
    ''' the assembly; if one of the two is changed without the other, they no longer match.
    ''' </summary>
    Friend Const ClassId As String = "EA32589B-7ECD-4dbe-800C-7682C7F85211"


    ' Entity type for this object
    Private Const _Entity As Albezo.CommonServices.Enumerations.CPEntity = CPEntity.Contact

    'Version
    'This Field has a purpose of matching the client and server version of the component.
    'It is not used in the first release (1.0.0.x) of AlbeZo, but is compulsory,
    'as the release goes further, the component will validate this fields and send an 
    'error message if the component doesn't match, causing AlbeZo to stop 
    'See TESTemplate.mtc AlbeZoServer file for more info

    Private Const _mVersion As String = "15.00"

    Private Const _ExternalClient As Boolean = True  ' Albezo Client (True/False)
    Private Const GUEST_LIC_TYPE As Short = 7 ' Guest License type.
    Private Const NULLGUID As String = "{00000000-0000-0000-0000-000000000000}"


    ' _CreatedBy holds the native ID of the attendee who added the record, if available.
    ' _UpdatedBy holds the native ID of the attendee who last modified the record.
    ' _Deleted is the first class property of ApiContact.  In this sample, _Deleted is an 'int'
    '  in the database.  In the interfaces, it is represented as a boolean, and BOConvertFromString
    '  and BOConvertToString are used to convert it between real 'int' and boolean types.
    ' _Action tracks whether the SUT was added or modified, and how many times.  The result is placed in
    '  the Historical table, so that the developer will be able to see what changes were made by the user.
    ' _BypassMetadataCheck is used to indicate to the database that it should not perform verification that
    '  the SUT has any valid attachments in dCustomField.  This is the standard behaviour - there should not
    '  be any unused attachments hanging around.
    '
    Private _CreatedBy As Albezo.CommonServices.DataTypes.Signature
    Private _UpdatedBy As Albezo.CommonServices.DataTypes.Signature
    Private _Deleted As Boolean
    Private _Action As Albezo.Base.BusinessBase.CPObjectAction
    Private _BypassMetadataCheck As Short
    ''' <summary>
    ''' Exposes the stored Short as a CPMetadataCheck. The getter casts with CType and the setter
    ''' narrows with CShort, so an enum value outside the Short range would make the setter throw an
    ''' OverflowException. The value lives in the _BypassMetadataCheck field and is never passed
    ''' through GetProperty or SetProperty.
    ''' </summary>
    Public Property BypassMetadataCheck() As Albezo.Base.UIBase.CPMetadataCheck
        Get
            Return CType(_BypassMetadataCheck, Albezo.Base.UIBase.CPMetadataCheck)
        End Get
        Set(ByVal Value As Albezo.Base.UIBase.CPMetadataCheck)
            _BypassMetadataCheck = CShort(Value)
        End Set
    End Property

    ''' <summary>
    ''' Returns whatever was last assigned to _CreatedBy, or the type's default value if nothing was
    ''' assigned; unlike most contact fields below, it is not kept in mCPVars.
    ''' </summary>
    Public Property CreatedBy() As Signature Implements Albezo.Base.BusinessBase.IContactBase.CreatedBy
        Get
            Return _CreatedBy
        End Get
        Set(ByVal Value As Signature)
            _CreatedBy = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads the msHistory field, which is distinct from the HistoryUpdates entry kept in mCPVars;
    ''' neither accessor copies one value into the other.
    ''' </summary>
    Public Property History() As String
        Get
            Return msHistory
        End Get
        Set(ByVal Value As String)
        End Set
    End Property


    'Work Location Group Name
    Private msWorkLocationGroupName1 As String
    ''' <summary>
    ''' Names for three numbered work location group and location pairs, held as plain strings. They
    ''' are separate from the Identity-valued HomeWorkLocation, BusinessWorkLocation and
    ''' OtherWorkLocation properties, which go through mCPVars, so a change to one kind does not
    ''' update the other.
    ''' </summary>
    Private msWorkLocationName1 As String
    Private msWorkLocationGroupName2 As String
    Private msWorkLocationName2 As String
    Private msWorkLocationGroupName3 As String
    Private msWorkLocationName3 As String
    ' This is used to track historical.
    Private msHistory As String

#End Region
#Region " Required variables for the Query Framework "

    ' connection to cp server
    Private myCPConnection As ApiConnection
    ' lookup object
    Private _oLookup As ApiLookup

    ' this is the XML configging file for this object.

#End Region

    ''' <summary>
    ''' Backed by the _Deleted field, so setting it changes only this object's Boolean. The int
    ''' conversion described in the field notes above is not done in this accessor.
    ''' </summary>
    Public Property Deleted() As Boolean Implements IContactBase.Deleted
        Get
            Return _Deleted
        End Get
        Set(ByVal Value As Boolean)
            _Deleted = Value
        End Set
    End Property

    ''' <summary>
    ''' Always CPEntity.Contact, fixed by a constant; there is no setter.
    ''' </summary>
    Public ReadOnly Property Entity() As CPEntity Implements IContactBase.Entity
        Get
            Return _Entity
        End Get
    End Property
    ''' <summary>
    ''' Returns the fixed _mVersion constant, so every instance built from this code reports the
    ''' same string; the value changes only when the constant is edited.
    ''' </summary>
    Public ReadOnly Property mVersion() As String Implements IContactBase.mVersion
        Get
            Return _mVersion
        End Get
    End Property
    ''' <summary>
    ''' Works like CreatedBy: it returns the last value assigned to _UpdatedBy, and the signature is
    ''' not stored in mCPVars.
    ''' </summary>
    Public Property UpdatedBy() As Signature Implements Albezo.Base.BusinessBase.IContactBase.UpdatedBy
        Get
            Return _UpdatedBy
        End Get
        Set(ByVal Value As Signature)
            _UpdatedBy = Value
        End Set
    End Property

    ''' <summary>
    ''' First of the store-backed properties. The getter converts the entry with CBool: if
    ''' GetProperty returns Nothing, the result is False, and a non-Boolean string such as "yes"
    ''' makes CBool throw an InvalidCastException. The setter tags the entry DbType.Boolean.
    ''' </summary>
    Public Property Reference() As Boolean Implements IContactBase.Reference
        Get
            Return CBool(mCPVars.GetProperty("Reference"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("Reference", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Not part of IContactBase, so it can be reached only through the class itself or its AutoDual
    ''' COM interface. The value is kept as a DbType.String entry under the HistoryUpdates key.
    ''' </summary>
    Public Property HistoryUpdates() As String
        Get
            Return CStr(mCPVars.GetProperty("HistoryUpdates"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("HistoryUpdates", DbType.String, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Identity-valued entries use the four-argument SetProperty form, with no DbType and no
    ''' trailing flag. On read, an entry holding an object of some other type makes CType throw an
    ''' InvalidCastException.
    ''' </summary>
    Public Property Customer() As Identity Implements IContactBase.Customer
        Get
            Return CType(mCPVars.GetProperty("Customer"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("Customer", Value, "", "")
        End Set
    End Property

    ''' <summary>
    ''' Kept as text like the other string fields. These accessors do not check it for format or
    ''' uniqueness, and if GetProperty returns Nothing, CStr passes Nothing back to the caller.
    ''' </summary>
    Public Property ContactId() As String Implements IContactBase.ContactId
        Get
            Return CStr(mCPVars.GetProperty("ContactId"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("ContactId", DbType.String, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Prefix, FirstName, MiddleName, LastName and Suffix are each separate entries; setting one
    ''' does not change the others or the Name entry.
    ''' </summary>
    Public Property Prefix() As String Implements IContactBase.Prefix
        Get
            Return CStr(mCPVars.GetProperty("Prefix"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Prefix", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property FirstName() As String Implements IContactBase.FirstName
        Get
            Return CStr(mCPVars.GetProperty("FirstName"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("FirstName", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property LastName() As String Implements IContactBase.LastName
        Get
            Return CStr(mCPVars.GetProperty("LastName"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("LastName", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property MiddleName() As String Implements IContactBase.MiddleName
        Get
            Return CStr(mCPVars.GetProperty("MiddleName"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("MiddleName", DbType.String, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Name reads its own entry and is not built from the name parts. A caller that changes
    ''' FirstName or LastName has to set Name as well if the full name should follow.
    ''' </summary>
    Public Property Name() As String Implements IContactBase.Name
        Get
            Return CStr(mCPVars.GetProperty("Name"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Name", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property Suffix() As String Implements IContactBase.Suffix
        Get
            Return CStr(mCPVars.GetProperty("Suffix"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Suffix", DbType.String, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Stored as an Identity in the same way as Customer, so the same InvalidCastException applies
    ''' if the entry holds another type.
    ''' </summary>
    Public Property ContactType() As Identity Implements IContactBase.ContactType
        Get
            Return CType(mCPVars.GetProperty("ContactType"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("ContactType", Value, "", "")
        End Set
    End Property

    Public Property Description() As String Implements IContactBase.Description
        Get
            Return CStr(mCPVars.GetProperty("Description"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Description", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property Title() As String Implements IContactBase.Title
        Get
            Return CStr(mCPVars.GetProperty("Title"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Title", DbType.String, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Department, Office and Profession are independent free-text entries with no lookup behind
    ''' them, unlike the Identity-valued ContactType.
    ''' </summary>
    Public Property Department() As String Implements IContactBase.Department
        Get
            Return CStr(mCPVars.GetProperty("Department"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Department", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property Office() As String Implements IContactBase.Office
        Get
            Return CStr(mCPVars.GetProperty("Office"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Office", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property Profession() As String Implements IContactBase.Profession
        Get
            Return CStr(mCPVars.GetProperty("Profession"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Profession", DbType.String, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' ManagerName and AssistantName hold text only; the matching ManagerPhone and AssistantPhone
    ''' further down are separate entries and are not linked to these.
    ''' </summary>
    Public Property ManagerName() As String Implements IContactBase.ManagerName
        Get
            Return CStr(mCPVars.GetProperty("ManagerName"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("ManagerName", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property AssistantName() As String Implements IContactBase.AssistantName
        Get
            Return CStr(mCPVars.GetProperty("AssistantName"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("AssistantName", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property SpouseName() As String Implements IContactBase.SpouseName
        Get
            Return CStr(mCPVars.GetProperty("SpouseName"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("SpouseName", DbType.String, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Stored with DbType.Date and read back with CDate. If the entry comes back as a string, CDate
    ''' parses it using the current culture settings; if GetProperty returns Nothing, the result is
    ''' the default Date value rather than an error.
    ''' </summary>
    Public Property Birthday() As Date Implements IContactBase.Birthday
        Get
            Return CDate(mCPVars.GetProperty("Birthday"))
        End Get
        Set(ByVal Value As Date)
            mCPVars.SetProperty("Birthday", DbType.Date, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Read and written exactly like Birthday, under the Anniversary key, so the same culture and
    ''' Nothing rules apply.
    ''' </summary>
    Public Property Anniversary() As Date Implements IContactBase.Anniversary
        Get
            Return CDate(mCPVars.GetProperty("Anniversary"))
        End Get
        Set(ByVal Value As Date)
            mCPVars.SetProperty("Anniversary", DbType.Date, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Start of the business address block: three free-text lines, then city and postal code as
    ''' strings, with province and country as Identity references. The Home and Other blocks below
    ''' use the same keys apart from the prefix, for example BusinessCity, HomeCity and OtherCity.
    ''' </summary>
    Public Property BusinessAddress() As String Implements IContactBase.BusinessAddress
        Get
            Return CStr(mCPVars.GetProperty("BusinessAddress"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("BusinessAddress", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property BusinessAddressLine2() As String Implements IContactBase.BusinessAddressLine2
        Get
            Return CStr(mCPVars.GetProperty("BusinessAddressLine2"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("BusinessAddressLine2", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property BusinessAddressLine3() As String Implements IContactBase.BusinessAddressLine3
        Get
            Return CStr(mCPVars.GetProperty("BusinessAddressLine3"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("BusinessAddressLine3", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property BusinessCity() As String Implements IContactBase.BusinessCity
        Get
            Return CStr(mCPVars.GetProperty("BusinessCity"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("BusinessCity", DbType.String, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Province and country are set independently; these setters do not check that the province
    ''' belongs to the chosen country.
    ''' </summary>
    Public Property BusinessProvince() As Identity Implements IContactBase.BusinessProvince
        Get
            Return CType(mCPVars.GetProperty("BusinessProvince"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("BusinessProvince", Value, "", "")
        End Set
    End Property

    Public Property BusinessCountry() As Identity Implements IContactBase.BusinessCountry
        Get
            Return CType(mCPVars.GetProperty("BusinessCountry"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("BusinessCountry", Value, "", "")
        End Set
    End Property

    Public Property BusinessPostal() As String Implements IContactBase.BusinessPostal
        Get
            Return CStr(mCPVars.GetProperty("BusinessPostal"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("BusinessPostal", DbType.String, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Home address block, laid out key for key like the business block above.
    ''' </summary>
    Public Property HomeAddress() As String Implements IContactBase.HomeAddress
        Get
            Return CStr(mCPVars.GetProperty("HomeAddress"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("HomeAddress", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property HomeAddressLine2() As String Implements IContactBase.HomeAddressLine2
        Get
            Return CStr(mCPVars.GetProperty("HomeAddressLine2"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("HomeAddressLine2", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property HomeAddressLine3() As String Implements IContactBase.HomeAddressLine3
        Get
            Return CStr(mCPVars.GetProperty("HomeAddressLine3"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("HomeAddressLine3", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property HomeCity() As String Implements IContactBase.HomeCity
        Get
            Return CStr(mCPVars.GetProperty("HomeCity"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("HomeCity", DbType.String, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Like BusinessProvince, this is an Identity reference that is not checked against
    ''' HomeCountry.
    ''' </summary>
    Public Property HomeProvince() As Identity Implements IContactBase.HomeProvince
        Get
            Return CType(mCPVars.GetProperty("HomeProvince"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("HomeProvince", Value, "", "")
        End Set
    End Property

    Public Property HomeCountry() As Identity Implements IContactBase.HomeCountry
        Get
            Return CType(mCPVars.GetProperty("HomeCountry"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("HomeCountry", Value, "", "")
        End Set
    End Property

    Public Property HomePostal() As String Implements IContactBase.HomePostal
        Get
            Return CStr(mCPVars.GetProperty("HomePostal"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("HomePostal", DbType.String, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Kept in mCPVars as a Boolean, apart from the BypassMetadataCheck field near the top; setting
    ''' either one leaves the other unchanged.
    ''' </summary>
    Public Property IgnoreSomeMetaDataChecks() As Boolean Implements IContactBase.IgnoreSomeMetaDataChecks
        Get
            Return CBool(mCPVars.GetProperty("IgnoreSomeMetaDataChecks"))
        End Get
        Set(ByVal Value As Boolean)
            mCPVars.SetProperty("IgnoreSomeMetaDataChecks", DbType.Boolean, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Other address block, the third copy of the business layout, under keys starting with Other.
    ''' </summary>
    Public Property OtherAddress() As String Implements IContactBase.OtherAddress
        Get
            Return CStr(mCPVars.GetProperty("OtherAddress"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("OtherAddress", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property OtherAddressLine2() As String Implements IContactBase.OtherAddressLine2
        Get
            Return CStr(mCPVars.GetProperty("OtherAddressLine2"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("OtherAddressLine2", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property OtherAddressLine3() As String Implements IContactBase.OtherAddressLine3
        Get
            Return CStr(mCPVars.GetProperty("OtherAddressLine3"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("OtherAddressLine3", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property OtherCity() As String Implements IContactBase.OtherCity
        Get
            Return CStr(mCPVars.GetProperty("OtherCity"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("OtherCity", DbType.String, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Identity reference set through the four-argument overload; it is not checked against
    ''' OtherCountry.
    ''' </summary>
    Public Property OtherProvince() As Identity Implements IContactBase.OtherProvince
        Get
            Return CType(mCPVars.GetProperty("OtherProvince"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("OtherProvince", Value, "", "")
        End Set
    End Property

    Public Property OtherCountry() As Identity Implements IContactBase.OtherCountry
        Get
            Return CType(mCPVars.GetProperty("OtherCountry"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("OtherCountry", Value, "", "")
        End Set
    End Property

    Public Property OtherPostal() As String Implements IContactBase.OtherPostal
        Get
            Return CStr(mCPVars.GetProperty("OtherPostal"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("OtherPostal", DbType.String, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Phone and fax numbers are stored as raw strings under their own keys, with no formatting or
    ''' validation in these accessors.
    ''' </summary>
    Public Property AssistantPhone() As String Implements IContactBase.AssistantPhone
        Get
            Return CStr(mCPVars.GetProperty("AssistantPhone"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("AssistantPhone", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property BusinessPhone() As String Implements IContactBase.BusinessPhone
        Get
            Return CStr(mCPVars.GetProperty("BusinessPhone"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("BusinessPhone", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property BusinessPhone2() As String Implements IContactBase.BusinessPhone2
        Get
            Return CStr(mCPVars.GetProperty("BusinessPhone2"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("BusinessPhone2", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property BusinessFax() As String Implements IContactBase.BusinessFax
        Get
            Return CStr(mCPVars.GetProperty("BusinessFax"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("BusinessFax", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property CarPhone() As String Implements IContactBase.CarPhone
        Get
            Return CStr(mCPVars.GetProperty("CarPhone"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("CarPhone", DbType.String, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' HomePhone and HomePhone2 are two independent slots; writing one never moves or clears the
    ''' other.
    ''' </summary>
    Public Property HomePhone() As String Implements IContactBase.HomePhone
        Get
            Return CStr(mCPVars.GetProperty("HomePhone"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("HomePhone", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property HomePhone2() As String Implements IContactBase.HomePhone2
        Get
            Return CStr(mCPVars.GetProperty("HomePhone2"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("HomePhone2", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property HomeFax() As String Implements IContactBase.HomeFax
        Get
            Return CStr(mCPVars.GetProperty("HomeFax"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("HomeFax", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property ManagerPhone() As String Implements IContactBase.ManagerPhone
        Get
            Return CStr(mCPVars.GetProperty("ManagerPhone"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("ManagerPhone", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property MobilePhone() As String Implements IContactBase.MobilePhone
        Get
            Return CStr(mCPVars.GetProperty("MobilePhone"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("MobilePhone", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property OtherPhone() As String Implements IContactBase.OtherPhone
        Get
            Return CStr(mCPVars.GetProperty("OtherPhone"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("OtherPhone", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property OtherFax() As String Implements IContactBase.OtherFax
        Get
            Return CStr(mCPVars.GetProperty("OtherFax"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("OtherFax", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property Pager() As String Implements IContactBase.Pager
        Get
            Return CStr(mCPVars.GetProperty("Pager"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Pager", DbType.String, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' PrimaryPhone is its own entry; it is not picked from or copied to any of the other phone
    ''' properties here.
    ''' </summary>
    Public Property PrimaryPhone() As String Implements IContactBase.PrimaryPhone
        Get
            Return CStr(mCPVars.GetProperty("PrimaryPhone"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("PrimaryPhone", DbType.String, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Three e-mail slots stored independently, each read back through CStr with the same Nothing
    ''' behaviour as the other text fields.
    ''' </summary>
    Public Property Email1() As String Implements IContactBase.Email1
        Get
            Return CStr(mCPVars.GetProperty("Email1"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Email1", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property Email2() As String Implements IContactBase.Email2
        Get
            Return CStr(mCPVars.GetProperty("Email2"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Email2", DbType.String, Value, "", "", False)
        End Set
    End Property

    Public Property Email3() As String Implements IContactBase.Email3
        Get
            Return CStr(mCPVars.GetProperty("Email3"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("Email3", DbType.String, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Stored exactly as given; the accessor does not check the text as a URL.
    ''' </summary>
    Public Property WebAddress() As String Implements IContactBase.WebAddress
        Get
            Return CStr(mCPVars.GetProperty("WebAddress"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("WebAddress", DbType.String, Value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Work location group and work location are separate Identity entries, one pair for each
    ''' address block. The setters do not check that a location belongs to its group, so callers set
    ''' both to keep them consistent.
    ''' </summary>
    Public Property HomeWorkLocationGroup() As Identity Implements IContactBase.HomeWorkLocationGroup
        Get
            Return CType(mCPVars.GetProperty("HomeWorkLocationGroup"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("HomeWorkLocationGroup", Value, "", "")
        End Set
    End Property

    Public Property HomeWorkLocation() As Identity Implements IContactBase.HomeWorkLocation
        Get
            Return CType(mCPVars.GetProperty("HomeWorkLocation"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("HomeWorkLocation", Value, "", "")
        End Set
    End Property

    ''' <summary>
    ''' Business pair of the work location entries, handled the same way as the Home pair above.
    ''' </summary>
    Public Property BusinessWorkLocationGroup() As Identity Implements IContactBase.BusinessWorkLocationGroup
        Get
            Return CType(mCPVars.GetProperty("BusinessWorkLocationGroup"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("BusinessWorkLocationGroup", Value, "", "")
        End Set
    End Property

    Public Property BusinessWorkLocation() As Identity Implements IContactBase.BusinessWorkLocation
        Get
            Return CType(mCPVars.GetProperty("BusinessWorkLocation"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("BusinessWorkLocation", Value, "", "")
        End Set
    End Property

    ''' <summary>
    ''' Other pair of the work location entries, again with the group and the location stored under
    ''' separate keys.
    ''' </summary>
    Public Property OtherWorkLocationGroup() As Identity Implements IContactBase.OtherWorkLocationGroup
        Get
            Return CType(mCPVars.GetProperty("OtherWorkLocationGroup"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("OtherWorkLocationGroup", Value, "", "")
        End Set
    End Property

    ''' <summary>
    ''' Last of the Identity pairs; like the others, it is written through the four-argument
    ''' SetProperty overload and read back with CType.
    ''' </summary>
    Public Property OtherWorkLocation() As Identity Implements IContactBase.OtherWorkLocation
        Get
            Return CType(mCPVars.GetProperty("OtherWorkLocation"), Identity)
        End Get
        Set(ByVal Value As Identity)
            mCPVars.SetProperty("OtherWorkLocation", Value, "", "")
        End Set
    End Property
End Class
