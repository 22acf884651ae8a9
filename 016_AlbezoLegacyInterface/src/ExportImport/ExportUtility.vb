' Holds module-wide state for importing customer and contact records, mainly two field tables
' whose rows are name, input column position, mandatory flag, maximum size and type tag.
' subVarInit must run before any lookup: it resets the shared lists, fills both tables with fixed
' entries, and asks GetFieldformat for the type of the three CustomerText columns. It then reads
' the TitleDefinition tables and, for each user-defined code or text item, finds the matching row
' by name and marks it mandatory. fGetCustAttrByName does that name search for customers,
' returning 0 with the row's attributes and index, or -1 when the name is absent. The other public
' fields are shared slots that the rest of the import code reads and writes.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Xml
Imports System.Data.SqlTypes

Namespace ExportImport
Partial Friend Module ExportUtility

	Public Const TEMP_FOLDER As String = "C:\WINNT\TEMP"
	''' <summary>
	''' Evaluated once, when the module is first accessed, so a later change to the session's DSN
	''' property is not seen here. Every query in this module passes it as both connection arguments
	''' of MainExecute.
	''' </summary>
	Public msUtility_ConnectionString As String = ApplicationSettings.GetSessionProperty("DSN")

	''' <summary>
	''' Rows of the first dimension are 0 name, 1 input column position (-1 means unmapped), 2
	''' mandatory flag, 3 maximum size, 4 type tag. The second dimension 0 to 57 gives 58 customer
	''' fields, and subVarInit assigns every one of them.
	''' </summary>
	Public asCustomerFields(4, 57) As Object
	''' <summary>
	''' Same row layout as the customer table, with 64 contact fields (0 to 63), all filled by
	''' subVarInit.
	''' </summary>
	Public asContactFields(4, 63) As Object
	''' <summary>
	''' Six characters (indexes 0 to 5), set by subVarInit, which by its comment mark where a string
	''' is cut off.
	''' </summary>
	Public asClose(5) As Object
	Public oXMLDoc As XmlDocument

	Public oErrorNode As XmlElement
	Public oImportNode As XmlElement
	Public oImportComp As XmlElement
	Public oImportCont As XmlElement

	Public moCon As ADODB.Connection
	Public msXtype As String
	Public mLanguage As String

	Public iMaxClose As Short


	Public msResourceId As String

	Public bDiscardDelComp As Boolean
	Public bDiscardDelCont As Boolean

	''' <summary>
	''' These three lists are reset to one element each time subVarInit runs.
	''' </summary>
	Public udtUpdCList() As STRUCT_ROW
	Public udtQlist() As STRUCT_ROW
	Public udtNewCList() As STRUCT_ROW
	Public garCustomer As Object
	Public garvCont As Object

	Private msCountryCode1 As String ' lookup code for Bus1Country or HomeCountry
	Private msCountryCode2 As String ' lookup code for Bus2Country or OtherCountry
	Private msCountryCode3 As String ' lookup code for Bus3Country
	Private msHomeCountryCode As String
	Private msBusCountryCode As String
	Private msOtherCountryCode As String

	''' <summary>
	''' Rebuilds all import state from scratch, so calling it again discards earlier lists and
	''' mandatory flags. Any failure, including one in the database query, ends in the handler,
	''' which re-raises with code vbObjectError + 3.
	''' </summary>
	Public Sub subVarInit()
		On Error GoTo subVarInit_Err

		' ReDim without Preserve drops any rows left from an earlier import and leaves a single
		' empty element in each list.
		ReDim udtQlist(0)
		ReDim udtNewCList(0)
		ReDim udtUpdCList(0)

		'Set up characters to stop string at
		asClose(0) = "."
		asClose(1) = ","
		asClose(2) = "-"
		asClose(3) = "/"
		asClose(4) = "?"
		asClose(5) = "|"

		' Standard Customer Fields
		' Item Name (as in clabels)
		' Item Pos (Column pos, it's holder number )
		' Mandatory
		' Size
		' Type
		Dim iCount As Integer
		' Runs over every column before the fixed entries are written, so each field starts
		' unmapped (-1) and optional. Sizes and types are not reset here; the assignments below
		' set them for every index.
		For iCount = 0 To UBound(asCustomerFields, 2)
			asCustomerFields(1, iCount) = -1    ' Column pos in Holder
			asCustomerFields(2, iCount) = False ' Mandatory
		Next iCount

		asCustomerFields(0, 0) = "Name"
		' Only Name, AccountType, SalesStatus and CustomerStatus (indexes 0 to 3) are mandatory by
		' default; later steps can add to this set but never remove from it.
		asCustomerFields(2, 0) = True 'Mandatory
		asCustomerFields(3, 0) = 255
		asCustomerFields(4, 0) = "NVarchar"
		asCustomerFields(0, 1) = "AccountType"
		asCustomerFields(2, 1) = True 'Mandatory
		asCustomerFields(3, 1) = 16
		' Type tags are plain strings, and nothing in this module interprets them, so a spelling
		' change here must match whatever code reads row 4.
		asCustomerFields(4, 1) = "IDLookup"
		asCustomerFields(0, 2) = "SalesStatus"
		asCustomerFields(2, 2) = True 'Mandatory
		asCustomerFields(3, 2) = 3
		asCustomerFields(4, 2) = "Lookup"
		asCustomerFields(0, 3) = "CustomerStatus"
		asCustomerFields(2, 3) = True 'Mandatory
		asCustomerFields(3, 3) = 16
		asCustomerFields(4, 3) = "IDLookup"
		asCustomerFields(0, 4) = "TelemarketerID"
		asCustomerFields(2, 4) = False 'Mandatory
		asCustomerFields(3, 4) = 16
		asCustomerFields(4, 4) = "IDLookup"
		asCustomerFields(0, 5) = "IndustryType"
		asCustomerFields(2, 5) = False 'Mandatory
		asCustomerFields(3, 5) = 16
		asCustomerFields(4, 5) = "IDLookup"
		asCustomerFields(0, 6) = "AnnualRevenue"
		asCustomerFields(2, 6) = False 'Mandatory
		asCustomerFields(3, 6) = 16
		asCustomerFields(4, 6) = "IDLookup"
		asCustomerFields(0, 7) = "Employees"
		asCustomerFields(2, 7) = False 'Mandatory
		asCustomerFields(3, 7) = 16
		asCustomerFields(4, 7) = "IDLookup"
		asCustomerFields(0, 8) = "AccountManagerId"
		asCustomerFields(2, 8) = False 'Mandatory
		asCustomerFields(3, 8) = 16
		asCustomerFields(4, 8) = "IDLookup"
		asCustomerFields(0, 9) = "SalesRepId"
		asCustomerFields(2, 9) = False 'Mandatory
		asCustomerFields(3, 9) = 16
		asCustomerFields(4, 9) = "IDLookup"
		asCustomerFields(0, 10) = "SalesRegion"
		asCustomerFields(2, 10) = False 'Mandatory
		asCustomerFields(3, 10) = 16
		asCustomerFields(4, 10) = "IDLookup"
		asCustomerFields(0, 11) = "CampaignId"
		asCustomerFields(2, 11) = False 'Mandatory
		asCustomerFields(3, 11) = 16
		asCustomerFields(4, 11) = "IDLookup"
		asCustomerFields(0, 12) = "CustomerCode1"
		asCustomerFields(2, 12) = False 'Mandatory
		asCustomerFields(3, 12) = 16
		' The three customer codes carry the tag "UDFCode", while the contact codes below use
		' "IDLookup".
		asCustomerFields(4, 12) = "UDFCode"
		asCustomerFields(0, 13) = "CustomerCode2"
		asCustomerFields(2, 13) = False 'Mandatory
		asCustomerFields(3, 13) = 16
		asCustomerFields(4, 13) = "UDFCode"
		asCustomerFields(0, 14) = "CustomerCode3"
		asCustomerFields(2, 14) = False 'Mandatory
		asCustomerFields(3, 14) = 16
		asCustomerFields(4, 14) = "UDFCode"
		asCustomerFields(0, 15) = "CustomerText1"
		asCustomerFields(2, 15) = False 'Mandatory
		asCustomerFields(3, 15) = 255
		' The type of each CustomerText field comes from a database lookup, so it can be
		' "NVarchar", "Numeric", "Date" or "Unknown" depending on CPMetadata. That makes three
		' queries per call to subVarInit.
		asCustomerFields(4, 15) = GetFieldformat("CustomerText1")
		asCustomerFields(0, 16) = "CustomerText2"
		asCustomerFields(2, 16) = False 'Mandatory
		asCustomerFields(3, 16) = 255
		asCustomerFields(4, 16) = GetFieldformat("CustomerText2")
		asCustomerFields(0, 17) = "CustomerText3"
		asCustomerFields(2, 17) = False 'Mandatory
		asCustomerFields(3, 17) = 255
		asCustomerFields(4, 17) = GetFieldformat("CustomerText3")
		asCustomerFields(0, 18) = "Customer_Description"
		asCustomerFields(2, 18) = False 'Mandatory
		asCustomerFields(3, 18) = 2048
		asCustomerFields(4, 18) = "NText"
		asCustomerFields(0, 19) = "Business1Address"
		asCustomerFields(2, 19) = False 'Mandatory
		asCustomerFields(3, 19) = 100
		asCustomerFields(4, 19) = "NVarchar"
		asCustomerFields(0, 20) = "Business1AddressLine2"
		asCustomerFields(2, 20) = False 'Mandatory
		asCustomerFields(3, 20) = 100
		asCustomerFields(4, 20) = "NVarchar"
		asCustomerFields(0, 21) = "Business1AddressLine3"
		asCustomerFields(2, 21) = False 'Mandatory
		asCustomerFields(3, 21) = 100
		asCustomerFields(4, 21) = "NVarchar"
		asCustomerFields(0, 22) = "Business1City"
		asCustomerFields(2, 22) = False 'Mandatory
		asCustomerFields(3, 22) = 50
		asCustomerFields(4, 22) = "NVarchar"
		asCustomerFields(0, 23) = "Business1Province"
		asCustomerFields(2, 23) = False 'Mandatory
		asCustomerFields(3, 23) = 16
		' Province entries use the tag "ID" with size 16, the same size as the IDLookup columns.
		asCustomerFields(4, 23) = "ID"
		asCustomerFields(0, 24) = "Business1Country"
		asCustomerFields(2, 24) = False 'Mandatory
		asCustomerFields(3, 24) = 3
		' Country entries are three characters wide and use the combined tag "Lookup/Country".
		asCustomerFields(4, 24) = "Lookup/Country"
		asCustomerFields(0, 25) = "Business1Postal"
		asCustomerFields(2, 25) = False 'Mandatory
		asCustomerFields(3, 25) = 20
		asCustomerFields(4, 25) = "NVarchar"
		asCustomerFields(0, 26) = "Business2Address"
		asCustomerFields(2, 26) = False 'Mandatory
		asCustomerFields(3, 26) = 100
		asCustomerFields(4, 26) = "NVarchar"
		asCustomerFields(0, 27) = "Business2AddressLine2"
		asCustomerFields(2, 27) = False 'Mandatory
		asCustomerFields(3, 27) = 100
		asCustomerFields(4, 27) = "NVarchar"
		asCustomerFields(0, 28) = "Business2AddressLine3"
		asCustomerFields(2, 28) = False 'Mandatory
		asCustomerFields(3, 28) = 100
		asCustomerFields(4, 28) = "NVarchar"
		asCustomerFields(0, 29) = "Business2City"
		asCustomerFields(2, 29) = False 'Mandatory
		asCustomerFields(3, 29) = 50
		asCustomerFields(4, 29) = "NVarchar"
		asCustomerFields(0, 30) = "Business2Province"
		asCustomerFields(2, 30) = False 'Mandatory
		asCustomerFields(3, 30) = 16
		asCustomerFields(4, 30) = "ID"
		asCustomerFields(0, 31) = "Business2Country"
		asCustomerFields(2, 31) = False 'Mandatory
		asCustomerFields(3, 31) = 3
		asCustomerFields(4, 31) = "Lookup/Country"
		asCustomerFields(0, 32) = "Business2Postal"
		asCustomerFields(2, 32) = False 'Mandatory
		asCustomerFields(3, 32) = 20
		asCustomerFields(4, 32) = "NVarchar"
		asCustomerFields(0, 33) = "Business3Address"
		asCustomerFields(2, 33) = False 'Mandatory
		asCustomerFields(3, 33) = 100
		asCustomerFields(4, 33) = "NVarchar"
		asCustomerFields(0, 34) = "Business3AddressLine2"
		asCustomerFields(2, 34) = False 'Mandatory
		asCustomerFields(3, 34) = 100
		asCustomerFields(4, 34) = "NVarchar"
		asCustomerFields(0, 35) = "Business3AddressLine3"
		asCustomerFields(2, 35) = False 'Mandatory
		asCustomerFields(3, 35) = 100
		asCustomerFields(4, 35) = "NVarchar"
		asCustomerFields(0, 36) = "Business3City"
		asCustomerFields(2, 36) = False 'Mandatory
		asCustomerFields(3, 36) = 50
		asCustomerFields(4, 36) = "NVarchar"
		asCustomerFields(0, 37) = "Business3Province"
		asCustomerFields(2, 37) = False 'Mandatory
		asCustomerFields(3, 37) = 16
		asCustomerFields(4, 37) = "ID"
		asCustomerFields(0, 38) = "Business3Country"
		asCustomerFields(2, 38) = False 'Mandatory
		asCustomerFields(3, 38) = 3
		asCustomerFields(4, 38) = "Lookup/Country"
		asCustomerFields(0, 39) = "Business3Postal"
		asCustomerFields(2, 39) = False 'Mandatory
		asCustomerFields(3, 39) = 20
		asCustomerFields(4, 39) = "NVarchar"
		asCustomerFields(0, 40) = "CustomerServicePhone"
		asCustomerFields(2, 40) = False 'Mandatory
		asCustomerFields(3, 40) = 25
		asCustomerFields(4, 40) = "NVarchar"
		asCustomerFields(0, 41) = "ExecutiveOfficePhone"
		asCustomerFields(2, 41) = False 'Mandatory
		asCustomerFields(3, 41) = 25
		asCustomerFields(4, 41) = "NVarchar"
		asCustomerFields(0, 42) = "FaxPhone"
		asCustomerFields(2, 42) = False 'Mandatory
		asCustomerFields(3, 42) = 25
		asCustomerFields(4, 42) = "NVarchar"
		asCustomerFields(0, 43) = "HRPhone"
		asCustomerFields(2, 43) = False 'Mandatory
		asCustomerFields(3, 43) = 25
		asCustomerFields(4, 43) = "NVarchar"
		asCustomerFields(0, 44) = "MainPhone"
		asCustomerFields(2, 44) = False 'Mandatory
		asCustomerFields(3, 44) = 25
		asCustomerFields(4, 44) = "NVarchar"
		asCustomerFields(0, 45) = "MarketingPhone"
		asCustomerFields(2, 45) = False 'Mandatory
		asCustomerFields(3, 45) = 25
		asCustomerFields(4, 45) = "NVarchar"
		asCustomerFields(0, 46) = "Customer_OtherPhone"
		asCustomerFields(2, 46) = False 'Mandatory
		asCustomerFields(3, 46) = 25
		asCustomerFields(4, 46) = "NVarchar"
		asCustomerFields(0, 47) = "SalesPhone"
		asCustomerFields(2, 47) = False 'Mandatory
		asCustomerFields(3, 47) = 25
		asCustomerFields(4, 47) = "NVarchar"
		asCustomerFields(0, 48) = "SecurityPhone"
		asCustomerFields(2, 48) = False 'Mandatory
		asCustomerFields(3, 48) = 25
		asCustomerFields(4, 48) = "NVarchar"
		asCustomerFields(0, 49) = "TechnicalSupportPhone"
		asCustomerFields(2, 49) = False 'Mandatory
		asCustomerFields(3, 49) = 25
		asCustomerFields(4, 49) = "NVarchar"
		asCustomerFields(0, 50) = "TollFreePhone"
		asCustomerFields(2, 50) = False 'Mandatory
		asCustomerFields(3, 50) = 25
		asCustomerFields(4, 50) = "NVarchar"
		asCustomerFields(0, 51) = "Website"
		asCustomerFields(2, 51) = False 'Mandatory
		asCustomerFields(3, 51) = 255
		asCustomerFields(4, 51) = "NVarchar"
		asCustomerFields(0, 52) = "AllowEngagement"
		asCustomerFields(2, 52) = False 'Mandatory
		asCustomerFields(3, 52) = 1
		' Boolean columns are given a size of 1.
		asCustomerFields(4, 52) = "Boolean"
		asCustomerFields(0, 53) = "UserDefinedCustomerId"
		asCustomerFields(2, 53) = False 'Mandatory
		asCustomerFields(3, 53) = 50
		asCustomerFields(4, 53) = "NVarchar"
		asCustomerFields(0, 54) = "Customer_AvailableToAll"
		asCustomerFields(2, 54) = False 'Mandatory
		asCustomerFields(3, 54) = 1
		asCustomerFields(4, 54) = "Boolean"
		asCustomerFields(0, 55) = "Customer_Reference"
		asCustomerFields(2, 55) = False 'Mandatory
		asCustomerFields(3, 55) = 1
		asCustomerFields(4, 55) = "Boolean"
		asCustomerFields(0, 56) = "Qualified"
		asCustomerFields(2, 56) = False 'Mandatory
		asCustomerFields(3, 56) = 1
		asCustomerFields(4, 56) = "Boolean"
		' Index 57 is the table's last slot (UBound of dimension 2). Adding a customer field means
		' enlarging the declaration as well as adding a block here.
		asCustomerFields(0, 57) = "BillingOfficeId"
		asCustomerFields(2, 57) = False 'Mandatory
		asCustomerFields(3, 57) = 16
		asCustomerFields(4, 57) = "IDLookup"

		'Contact Fields
		'Item Name (as in clabels)
		'Item Pos (Column pos, it's holder number )
		'Mandatory
		'Size
		'Type
		For iCount = 0 To UBound(asContactFields, 2)
			' Same reset as for customers, over all 64 contact columns.
			asContactFields(1, iCount) = -1
			asContactFields(2, iCount) = False
		Next iCount

		' FirstName and LastName are the only contact fields mandatory by default.
		asContactFields(0, 0) = "FirstName"
		asContactFields(2, 0) = True ' Mandatory
		asContactFields(3, 0) = 50
		asContactFields(4, 0) = "NVarchar"
		asContactFields(0, 1) = "LastName"
		asContactFields(2, 1) = True 'Mandatory
		asContactFields(3, 1) = 50
		asContactFields(4, 1) = "NVarchar"
		asContactFields(0, 2) = "ContactType"
		asContactFields(2, 2) = False 'Mandatory
		asContactFields(3, 2) = 16
		asContactFields(4, 2) = "IDLookup"
		asContactFields(0, 3) = "ContactCode1"
		asContactFields(2, 3) = False 'Mandatory
		asContactFields(3, 3) = 16
		asContactFields(4, 3) = "IDLookup"
		asContactFields(0, 4) = "ContactCode2"
		asContactFields(2, 4) = False 'Mandatory
		asContactFields(3, 4) = 16
		asContactFields(4, 4) = "IDLookup"
		asContactFields(0, 5) = "ContactCode3"
		asContactFields(2, 5) = False 'Mandatory
		asContactFields(3, 5) = 16
		asContactFields(4, 5) = "IDLookup"
		' Unlike CustomerText1 to 3, the contact text fields have a fixed NVarchar type and are
		' not looked up in CPMetadata.
		asContactFields(0, 6) = "ContactText1"
		asContactFields(2, 6) = False 'Mandatory
		asContactFields(3, 6) = 100
		asContactFields(4, 6) = "NVarchar"
		asContactFields(0, 7) = "ContactText2"
		asContactFields(2, 7) = False 'Mandatory
		asContactFields(3, 7) = 100
		asContactFields(4, 7) = "NVarchar"
		asContactFields(0, 8) = "ContactText3"
		asContactFields(2, 8) = False 'Mandatory
		asContactFields(3, 8) = 100
		asContactFields(4, 8) = "NVarchar"
		asContactFields(0, 9) = "MiddleName"
		asContactFields(2, 9) = False 'Mandatory
		asContactFields(3, 9) = 50
		asContactFields(4, 9) = "NVarchar"
		asContactFields(0, 10) = "Prefix"
		asContactFields(2, 10) = False 'Mandatory
		asContactFields(3, 10) = 20
		asContactFields(4, 10) = "NVarchar"
		asContactFields(0, 11) = "Suffix"
		asContactFields(2, 11) = False 'Mandatory
		asContactFields(3, 11) = 20
		asContactFields(4, 11) = "NVarchar"
		asContactFields(0, 12) = "Contact_Description"
		asContactFields(2, 12) = False 'Mandatory
		asContactFields(3, 12) = 2048
		asContactFields(4, 12) = "NText"
		asContactFields(0, 13) = "Title"
		asContactFields(2, 13) = False 'Mandatory
		asContactFields(3, 13) = 100
		asContactFields(4, 13) = "NVarchar"
		asContactFields(0, 14) = "Department"
		asContactFields(2, 14) = False 'Mandatory
		asContactFields(3, 14) = 100
		asContactFields(4, 14) = "NVarchar"
		asContactFields(0, 15) = "Office"
		asContactFields(2, 15) = False 'Mandatory
		asContactFields(3, 15) = 100
		asContactFields(4, 15) = "NVarchar"
		asContactFields(0, 16) = "Profession"
		asContactFields(2, 16) = False 'Mandatory
		asContactFields(3, 16) = 100
		asContactFields(4, 16) = "NVarchar"
		asContactFields(0, 17) = "ManagerName"
		asContactFields(2, 17) = False 'Mandatory
		asContactFields(3, 17) = 100
		asContactFields(4, 17) = "NVarchar"
		asContactFields(0, 18) = "AssistantName"
		asContactFields(2, 18) = False 'Mandatory
		asContactFields(3, 18) = 100
		asContactFields(4, 18) = "NVarchar"
		asContactFields(0, 19) = "NickName"
		asContactFields(2, 19) = False 'Mandatory
		asContactFields(3, 19) = 50
		asContactFields(4, 19) = "NVarchar"
		asContactFields(0, 20) = "SpouseName"
		asContactFields(2, 20) = False 'Mandatory
		asContactFields(3, 20) = 50
		asContactFields(4, 20) = "NVarchar"
		asContactFields(0, 21) = "Birthday"
		asContactFields(2, 21) = False 'Mandatory
		asContactFields(3, 21) = 8
		' Date fields are given a size of 8.
		asContactFields(4, 21) = "Date"
		asContactFields(0, 22) = "Anniversary"
		asContactFields(2, 22) = False 'Mandatory
		asContactFields(3, 22) = 8
		asContactFields(4, 22) = "Date"
		asContactFields(0, 23) = "BusinessAddress"
		asContactFields(2, 23) = False 'Mandatory
		asContactFields(3, 23) = 100
		asContactFields(4, 23) = "NVarchar"
		asContactFields(0, 24) = "BusinessAddressLine2"
		asContactFields(2, 24) = False 'Mandatory
		asContactFields(3, 24) = 100
		asContactFields(4, 24) = "NVarchar"
		asContactFields(0, 25) = "BusinessAddressLine3"
		asContactFields(2, 25) = False 'Mandatory
		asContactFields(3, 25) = 100
		asContactFields(4, 25) = "NVarchar"
		asContactFields(0, 26) = "BusinessCity"
		asContactFields(2, 26) = False 'Mandatory
		asContactFields(3, 26) = 50
		asContactFields(4, 26) = "NVarchar"
		asContactFields(0, 27) = "BusinessProvince"
		asContactFields(2, 27) = False 'Mandatory
		asContactFields(3, 27) = 16
		asContactFields(4, 27) = "ID"
		asContactFields(0, 28) = "BusinessCountry"
		asContactFields(2, 28) = False 'Mandatory
		asContactFields(3, 28) = 3
		asContactFields(4, 28) = "Lookup/Country"
		asContactFields(0, 29) = "BusinessPostal"
		asContactFields(2, 29) = False 'Mandatory
		asContactFields(3, 29) = 20
		asContactFields(4, 29) = "NVarchar"
		asContactFields(0, 30) = "HomeAddress"
		asContactFields(2, 30) = False 'Mandatory
		asContactFields(3, 30) = 100
		asContactFields(4, 30) = "NVarchar"
		asContactFields(0, 31) = "HomeAddressLine2"
		asContactFields(2, 31) = False 'Mandatory
		asContactFields(3, 31) = 100
		asContactFields(4, 31) = "NVarchar"
		asContactFields(0, 32) = "HomeAddressLine3"
		asContactFields(2, 32) = False 'Mandatory
		asContactFields(3, 32) = 100
		asContactFields(4, 32) = "NVarchar"
		asContactFields(0, 33) = "HomeCity"
		asContactFields(2, 33) = False 'Mandatory
		asContactFields(3, 33) = 50
		asContactFields(4, 33) = "NVarchar"
		asContactFields(0, 34) = "HomeProvince"
		asContactFields(2, 34) = False 'Mandatory
		asContactFields(3, 34) = 16
		asContactFields(4, 34) = "ID"
		asContactFields(0, 35) = "HomeCountry"
		asContactFields(2, 35) = False 'Mandatory
		asContactFields(3, 35) = 3
		asContactFields(4, 35) = "Lookup/Country"
		asContactFields(0, 36) = "HomePostal"
		asContactFields(2, 36) = False 'Mandatory
		asContactFields(3, 36) = 20
		asContactFields(4, 36) = "NVarchar"
		asContactFields(0, 37) = "OtherAddress"
		asContactFields(2, 37) = False 'Mandatory
		asContactFields(3, 37) = 100
		asContactFields(4, 37) = "NVarchar"
		asContactFields(0, 38) = "OtherAddressLine2"
		asContactFields(2, 38) = False 'Mandatory
		asContactFields(3, 38) = 100
		asContactFields(4, 38) = "NVarchar"
		asContactFields(0, 39) = "OtherAddressLine3"
		asContactFields(2, 39) = False 'Mandatory
		asContactFields(3, 39) = 100
		asContactFields(4, 39) = "NVarchar"
		asContactFields(0, 40) = "OtherCity"
		asContactFields(2, 40) = False 'Mandatory
		asContactFields(3, 40) = 50
		asContactFields(4, 40) = "NVarchar"
		asContactFields(0, 41) = "OtherProvince"
		asContactFields(2, 41) = False 'Mandatory
		asContactFields(3, 41) = 16
		asContactFields(4, 41) = "ID"
		asContactFields(0, 42) = "OtherCountry"
		asContactFields(2, 42) = False 'Mandatory
		asContactFields(3, 42) = 3
		asContactFields(4, 42) = "Lookup/Country"
		asContactFields(0, 43) = "OtherPostal"
		asContactFields(2, 43) = False 'Mandatory
		asContactFields(3, 43) = 20
		asContactFields(4, 43) = "NVarchar"
		asContactFields(0, 44) = "AssistantPhone"
		asContactFields(2, 44) = False 'Mandatory
		asContactFields(3, 44) = 25
		asContactFields(4, 44) = "NVarchar"
		asContactFields(0, 45) = "BusinessPhone"
		asContactFields(2, 45) = False 'Mandatory
		asContactFields(3, 45) = 25
		asContactFields(4, 45) = "NVarchar"
		asContactFields(0, 46) = "BusinessPhone2"
		asContactFields(2, 46) = False 'Mandatory
		asContactFields(3, 46) = 25
		asContactFields(4, 46) = "NVarchar"
		asContactFields(0, 47) = "BusinessFax"
		asContactFields(2, 47) = False 'Mandatory
		asContactFields(3, 47) = 50
		asContactFields(4, 47) = "NVarchar"
		asContactFields(0, 48) = "CarPhone"
		asContactFields(2, 48) = False 'Mandatory
		asContactFields(3, 48) = 25
		asContactFields(4, 48) = "NVarchar"
		asContactFields(0, 49) = "HomePhone"
		asContactFields(2, 49) = False 'Mandatory
		asContactFields(3, 49) = 25
		asContactFields(4, 49) = "NVarchar"
		asContactFields(0, 50) = "HomePhone2"
		asContactFields(2, 50) = False 'Mandatory
		asContactFields(3, 50) = 25
		asContactFields(4, 50) = "NVarchar"
		asContactFields(0, 51) = "HomeFax"
		asContactFields(2, 51) = False 'Mandatory
		asContactFields(3, 51) = 50
		asContactFields(4, 51) = "NVarchar"
		asContactFields(0, 52) = "ManagerPhone"
		asContactFields(2, 52) = False 'Mandatory
		asContactFields(3, 52) = 25
		asContactFields(4, 52) = "NVarchar"
		asContactFields(0, 53) = "MobilePhone"
		asContactFields(2, 53) = False 'Mandatory
		asContactFields(3, 53) = 25
		asContactFields(4, 53) = "NVarchar"
		asContactFields(0, 54) = "OtherFax"
		asContactFields(2, 54) = False 'Mandatory
		asContactFields(3, 54) = 50
		asContactFields(4, 54) = "NVarchar"
		asContactFields(0, 55) = "Pager"
		asContactFields(2, 55) = False 'Mandatory
		asContactFields(3, 55) = 50
		asContactFields(4, 55) = "NVarchar"
		asContactFields(0, 56) = "PrimaryPhone"
		asContactFields(2, 56) = False 'Mandatory
		asContactFields(3, 56) = 25
		asContactFields(4, 56) = "NVarchar"
		asContactFields(0, 57) = "Email1"
		asContactFields(2, 57) = False 'Mandatory
		asContactFields(3, 57) = 50
		' The e-mail and web address fields use the tag "Varchar" rather than "NVarchar".
		asContactFields(4, 57) = "Varchar"
		asContactFields(0, 58) = "Email2"
		asContactFields(2, 58) = False 'Mandatory
		asContactFields(3, 58) = 50
		asContactFields(4, 58) = "Varchar"
		asContactFields(0, 59) = "Email3"
		asContactFields(2, 59) = False 'Mandatory
		asContactFields(3, 59) = 50
		asContactFields(4, 59) = "Varchar"
		asContactFields(0, 60) = "WebAddress"
		asContactFields(2, 60) = False 'Mandatory
		asContactFields(3, 60) = 100
		asContactFields(4, 60) = "Varchar"
		asContactFields(0, 61) = "Contact_AvailableToAll"
		asContactFields(2, 61) = False
		asContactFields(3, 61) = 1
		asContactFields(4, 61) = "Boolean"
		asContactFields(0, 62) = "Contact_OtherPhone"
		asContactFields(2, 62) = False 'Mandatory
		asContactFields(3, 62) = 25
		asContactFields(4, 62) = "NVarchar"
		asContactFields(0, 63) = "Contact_Reference"
		asContactFields(2, 63) = False
		asContactFields(3, 63) = 1
		asContactFields(4, 63) = "Boolean"

		' These receive the ByRef outputs of the name lookups. Only lTemp, the matched row index,
		' is used afterwards.
		Dim sFieldformat As String = String.Empty
		Dim lTemp As Integer
		Dim bFReq As Boolean
		Dim lPos As Integer
		Dim lFsize As Integer


		' Selects each distinct user-defined code or text item together with its Mandatory and
		' UnUsed flags. The two tables are joined on both Item and TitleDefinitionType.
		Dim strSQLQuery As String = "SELECT DISTINCT TD.TitleDefinitionType, TD.Item, T.Mandatory, T.UnUsed " &
																"FROM TitleDefinitionDescription TD, TitleDefinition T " &
																"WHERE TD.Item = T.Item AND " &
																"TD.TitleDefinitionType = T.TitleDefinitionType AND " &
																"(TD.TitleDefinitionType = 'ContactCode' OR " &
																"TD.TitleDefinitionType = 'ContactText' OR " &
																"TD.TitleDefinitionType = 'CustomerCode' OR " &
																"TD.TitleDefinitionType = 'CustomerText')"

		Dim recSQL As Recordset
		recSQL = COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, strSQLQuery)
		Do While Not recSQL.EOF

			' These three checks skip rows whose Item is NULL, Nothing or empty before any name
			' lookup is tried.
			If Not IsDBNull(recSQL.Fields("Item").Value) Then
				If Not IsNothing(recSQL.Fields("Item").Value) Then
					If recSQL.Fields("Item").Value <> "" Then
						' Customer names are tried first, and the return value is 0 only when a
						' row matched, leaving its index in lTemp. For example, Item
						' "CustomerCode1" gives lTemp = 12, so the flag at asCustomerFields(2, 12)
						' can be set.
						If fGetCustAttrByName(CStr(recSQL.Fields("Item").Value), lPos, bFReq, lFsize, sFieldformat, lTemp) = 0 Then
							' The flag is set only when the item is mandatory and not marked
							' unused, and it is never cleared, so the built-in mandatory fields
							' stay mandatory. Under Option Strict Off a NULL in either column
							' cannot convert to Boolean, which sends control to the error handler.
							If recSQL.Fields("Mandatory").Value AndAlso Not recSQL.Fields("UnUsed").Value Then
								asCustomerFields(2, lTemp) = True
							End If
						ElseIf fGetContAttrByName(CStr(recSQL.Fields("Item").Value), lPos, bFReq, lFsize, sFieldformat, lTemp) = 0 Then
							If recSQL.Fields("Mandatory").Value AndAlso Not recSQL.Fields("UnUsed").Value Then
								asContactFields(2, lTemp) = True
							End If
						End If
					End If
				End If
			End If
			recSQL.MoveNext()

		Loop

		' Reached only after every row was read, so the tables are complete at this point.
		recSQL.Close()
		recSQL = Nothing
		Exit Sub

' At this point the tables may be only partly filled. The recordset is closed only when it exists
' and is still open, since the failure may have happened before or after it was opened.
subVarInit_Err:
		If Not recSQL Is Nothing Then
			If recSQL.State = ObjectStateEnum.adStateOpen Then
				recSQL.Close()
			End If
			recSQL = Nothing
		End If

		' The message joins the original description and number, so the caller sees the first
		' failure under the new code vbObjectError + 3.
		Err.Raise(vbObjectError + 3, "<SubInit>", "<SubInit>: " & Err.Description & Err.Number)

	End Sub

	''' <summary>
	''' Maps the CPMetadata FieldFormat code for a field to a type tag: 2 gives "NVarchar", 3
	''' "Numeric", 4 "Date", and any other code or a missing row gives "Unknown". Errors are
	''' absorbed and also return "Unknown", so this function never raises to subVarInit.
	''' </summary>
	Private Function GetFieldformat(ByVal sItemName As String) As String
		Dim vParams(0) As Object
		On Error GoTo GetFieldformat_Err

		' A blank or all-space name returns an empty string without querying the database.
		If Len(Trim(sItemName)) = 0 Then
			Return String.Empty
		End If

		Dim sSQL As String
		Dim rs As ADODB.Recordset
		Dim sFieldformat As String

		' The parameter is compared with the concatenation of ENTITY and FIELD, so a single name
		' has to match both columns joined together.
		sSQL = "SELECT FieldFormat FROM CPMetadata  WITH (NOLOCK) WHERE ENTITY+FIELD=? "
		' The array holds the parameter's name, ADO type, direction, size and value. The size is
		' the length of the name as given, for example 13 for "CustomerText1", and the value
		' passes through VB2SQLString first.
		vParams(0) = New Object() {"p1", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len(sItemName), COMUtils.VB2SQLString(sItemName)}

		' The single parameter description is wrapped in an outer array before it is handed to
		' MainExecute.
		rs = COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSQL, New Object() {vParams})

		' Only the first returned row is read; an empty result takes the "Unknown" branch.
		If Not (rs.EOF) AndAlso Not (rs.BOF) Then
			Select Case rs.Fields("FieldFormat").Value
				Case 2
					sFieldformat = "NVarchar"
				Case 3
					sFieldformat = "Numeric"
				Case 4
					sFieldformat = "Date"
				Case Else
					sFieldformat = "Unknown"
			End Select
		Else
			sFieldformat = "Unknown"
		End If

		' The result is stored before the recordset is closed. If Close raises, the handler
		' replaces it with "Unknown".
		GetFieldformat = sFieldformat

		rs.Close()
		rs = Nothing
		Exit Function

GetFieldformat_Err:

		' rs is still Nothing when MainExecute itself failed, so it is tested before its state is
		' checked.
		If Not rs Is Nothing Then
			If rs.State = ObjectStateEnum.adStateOpen Then
				rs.Close()
			End If
			rs = Nothing
		End If

		Return "Unknown"

	End Function

	''' <summary>
	''' Does a linear, case-insensitive search of the customer table by name. On a match it copies
	''' position, mandatory flag, size and type into the ByRef arguments, puts the row index into lP
	''' and returns 0. On no match it returns -1 and leaves those arguments unchanged.
	''' </summary>
	Public Function fGetCustAttrByName(ByVal sName As String, ByRef lpos As Integer, ByRef bFReq As Boolean, ByRef lFsize As Integer, ByRef sFtype As String, Optional ByRef lP As Integer = 0) As Integer
		On Error GoTo fGetCustAttrByName_Err

		Dim bGotIt As Boolean
		Dim lTemp As Integer

		fGetCustAttrByName = 0
		bGotIt = False

		For lTemp = 0 To UBound(asCustomerFields, 2)

			' Only the name being searched for is trimmed; the stored names are compared as they
			' are, in lower case.
			If LCase(asCustomerFields(0, lTemp)) = LCase(Trim(sName)) Then
				lpos = CInt(asCustomerFields(1, lTemp))
				bFReq = CBool(asCustomerFields(2, lTemp))
				lFsize = CInt(asCustomerFields(3, lTemp))
				sFtype = CStr(asCustomerFields(4, lTemp))
				If Not IsNothing(lP) Then
					' Gives the row index, for example 0 for "name" or 57 for "BillingOfficeId",
					' which subVarInit uses to set the mandatory flag directly.
					lP = lTemp
				End If
				bGotIt = True
				' The search stops at the first matching row.
				Exit For
			End If

		Next lTemp

		' -1 tells callers such as subVarInit that the name is not a customer field, so they can
		' try the contact table instead.
		If bGotIt = False Then
			Return -1
		End If

		' Leaves the function with the 0 set at its start, which means found.
		Exit Function

fGetCustAttrByName_Err:
		' Lookup failures are re-raised under code vbObjectError + 4, with the original
		' description and number appended.
		Err.Raise(vbObjectError + 4, "<CustAttrbyName>", "<CustAttrbyName>: " & Err.Description & Err.Number)

		Return fGetCustAttrByName

	End Function

End Module
End Namespace
