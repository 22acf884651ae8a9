' Holds one knowledge item (title, category and code values, file bytes, a link to another record,
' and view and edit lists) and reads, searches, creates, updates and deletes such items in
' KMAttachment and its access tables. GetKMById and GetKMByName return a new instance filled from
' the stored row. Writes take an instance, run ValidateKMData, call the legacy KnowledgeManagement
' component, then UpdateAttachment for the bytes and UpdateAccessList for the lists. Every
' database method works on a clone of mCPEx and copies it back in Finally, so failures reach
' callers through mCPEx and return codes rather than exceptions, and each first requires mCPCon to
' validate.
Imports Albezo.Base.BusinessBase
Imports Albezo.LegacyInterface
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic

''' <Summary>
''' This class is used to manipulate knowledge management items including attachments and hyperlinks.
''' </Summary>
<ClassInterface(ClassInterfaceType.AutoDual), _
	Guid("AA851AC8-993E-4884-B0AF-425AA01A4D7C")> _
Public Class ApiKnowledgeManagement
	Inherits APIBase
	'=================================================================
	' * ClassId should be kept in sync with the Guid attribute above
	Friend Const ClassId As String = "AA851AC8-993E-4884-B0AF-425AA01A4D7C"


	Const _Entity As CPEntity = CPEntity.AttachmentItem
	Const _mVersion As String = "15.00"
	Const GUEST_LIC_TYPE As Short = 7

	' *** PROPERTY DECLARATIONS
	Public Property AttachmentId As String
		Get
			Return msAttachmentId
		End Get
		Set(ByVal Value As String)
			msAttachmentId = Value
		End Set
	End Property

	''' <summary>
	''' Free text naming the linked record's table. ValidateKMData trims it and accepts it only if
	''' it matches, ignoring case, one of the names in mVarRefTableList. UpdateKMById adds link text
	''' only when it equals "Customer".
	''' </summary>
	Public Property ReferenceTable As String
		Get
			Return msReferenceTable
		End Get
		Set(ByVal Value As String)
			msReferenceTable = Value
		End Set
	End Property

	''' <summary>
	''' The stored value is what COMUtility.ValidatedId(Value, True, False) returns, not the raw
	''' input. CreateKM and UpdateKMById choose their parameter layout by whether this is empty.
	''' </summary>
	Public Property ReferenceId As String
		Get
			Return msReferenceId
		End Get
		Set(ByVal Value As String)
			msReferenceId = COMUtility.ValidatedId(Value, True, False)
		End Set
	End Property

	Public Property IsAvailable As Short
		Get
			Return miIsAvailable
		End Get
		Set(ByVal Value As Short)
			miIsAvailable = Value
		End Set
	End Property

	Public Property Title As String
		Get
			Return msTitle
		End Get
		Set(ByVal Value As String)
			msTitle = Value
		End Set
	End Property

	Public Property FileDescription As String
		Get
			Return msFileDescription
		End Get
		Set(ByVal Value As String)
			msFileDescription = Value
		End Set
	End Property

	Public Property Description As String
		Get
			Return msDescription
		End Get
		Set(ByVal Value As String)
			msDescription = Value
		End Set
	End Property

	Public Property WebLink As String
		Get
			Return msWebLink
		End Get
		Set(ByVal Value As String)
			msWebLink = Value
		End Set
	End Property

	Public Property Keywords As String
		Get
			Return msKeywords
		End Get
		Set(ByVal Value As String)
			msKeywords = Value
		End Set
	End Property

	Public Property ResourceId As String
		Get
			Return msResourceId
		End Get
		Set(ByVal Value As String)
			msResourceId = Value
		End Set
	End Property

	''' <summary>
	''' Sent as the Shared parameter on create and update, and loaded back from the Shared column by
	''' GetKMById.
	''' </summary>
	Public Property IsShared As Boolean
		Get
			Return mbIsShared
		End Get
		Set(ByVal Value As Boolean)
			mbIsShared = Value
		End Set
	End Property

	Public Property Favorite As Boolean
		Get
			Return mbFavorite
		End Get
		Set(ByVal Value As Boolean)
			mbFavorite = Value
		End Set
	End Property

	Public Property CampaignCategoryId As String
		Get
			Return msCampaignCategoryId
		End Get
		Set(ByVal Value As String)
			msCampaignCategoryId = Value
		End Set
	End Property

	Public Property CustomerId As String
		Get
			Return msCustomerid
		End Get
		Set(ByVal Value As String)
			msCustomerid = Value
		End Set
	End Property

	Public Property ProductCategoryId As String
		Get
			Return msProductCategoryId
		End Get
		Set(ByVal Value As String)
			msProductCategoryId = Value
		End Set
	End Property

	Public Property EngagementId As String
		Get
			Return msEngagementId
		End Get
		Set(ByVal Value As String)
			msEngagementId = Value
		End Set
	End Property

	Public Property ImportedProject As Boolean
		Get
			Return mbImportedProject
		End Get
		Set(ByVal Value As Boolean)
			mbImportedProject = Value
		End Set
	End Property

	''' <summary>
	''' Stored through ValidatedId with both flags True, unlike the other id properties.
	''' ValidateKMData allows it blank but returns -1010 for non-blank text that fails IsValidId(…,
	''' True). Writes send a blank value as the fixed GUID text from ReplaceEmptyToNullId.
	''' </summary>
	Public Property ProjectId As String
		Get
			Return msProjectId
		End Get
		Set(ByVal Value As String)
			msProjectId = COMUtility.ValidatedId(Value, True, True)
		End Set
	End Property

	Public Property Deleted As Boolean
		Get
			Return mbDeleted
		End Get
		Set(ByVal Value As Boolean)
			mbDeleted = Value
		End Set
	End Property

	Public Property Password As String
		Get
			Return msPassword
		End Get
		Set(ByVal Value As String)
			msPassword = Value
		End Set
	End Property

	''' <summary>
	''' As a DateTime it is never Nothing; an item that never had it set carries DateTime.MinValue,
	''' and that value is sent on create and update.
	''' </summary>
	Public Property ExpiryDate As DateTime
		Get
			Return msExpiryDate
		End Get
		Set(ByVal Value As DateTime)
			msExpiryDate = Value
		End Set
	End Property

	Public Property CreatedOn As DateTime
		Get
			Return msCreatedOn
		End Get
		Set(ByVal Value As DateTime)
			msCreatedOn = Value
		End Set
	End Property

	Public Property UpdatedOn As DateTime
		Get
			Return msUpdatedOn
		End Get
		Set(ByVal Value As DateTime)
			msUpdatedOn = Value
		End Set
	End Property

	''' <summary>
	''' UpdateKMById passes this as the first id argument of UpdateKM. In the branch with no
	''' ReferenceId a blank value is first replaced by ReplaceEmptyToNullId; in the other branch it
	''' is passed unchanged. CreateKM does not read it.
	''' </summary>
	Public Property CreatedBy As String
		Get
			Return msCreatedBy
		End Get
		Set(ByVal Value As String)
			msCreatedBy = Value
		End Set
	End Property

	Public Property UpdatedBy As String
		Get
			Return msUpdatedBy
		End Get
		Set(ByVal Value As String)
			msUpdatedBy = Value
		End Set
	End Property

	''' <summary>
	''' ValidateKMData returns -1002 when this is blank or fails IsValidId(…, False), so every
	''' create or update needs a category id.
	''' </summary>
	Public Property Category As String
		Get
			Return msCategory
		End Get
		Set(ByVal Value As String)
			msCategory = COMUtility.ValidatedId(Value, True, False)
		End Set
	End Property

	''' <summary>
	''' ValidateKMData returns -1003 when this is blank, so by the time CreateKM and UpdateKMById
	''' choose a branch it is never empty.
	''' </summary>
	Public Property SubCategory As String
		Get
			Return msSubCategory
		End Get
		Set(ByVal Value As String)
			msSubCategory = COMUtility.ValidatedId(Value, True, False)
		End Set
	End Property

	''' <summary>
	''' Kept as a string although GetKMById loads it from an integer column; CInt(3) assigned here
	''' becomes "3".
	''' </summary>
	Public Property SortOrder As String
		Get
			Return msSortOrder
		End Get
		Set(ByVal Value As String)
			msSortOrder = Value
		End Set
	End Property

	''' <summary>
	''' GetKMById reads the attachment bytes only when this is non-empty. Writes send at most its
	''' first 100 characters.
	''' </summary>
	Public Property FileName As String
		Get
			Return msFileName
		End Get
		Set(ByVal Value As String)
			msFileName = Value
		End Set
	End Property

	''' <summary>
	''' Holds the file bytes. GetKMById stores a Byte array here; CreateKM and UpdateKMById cast it
	''' to Byte() when it is not Nothing, so any other type makes the cast throw and ends in their
	''' Catch.
	''' </summary>
	Public Property attachment As Object
		Get
			Return msAttachment
		End Get
		Set(ByVal Value As Object)
			msAttachment = Value
		End Set
	End Property

	Public Property FileExtension As String
		Get
			Return msFileExtension
		End Get
		Set(ByVal Value As String)
			msFileExtension = Value
		End Set
	End Property

	''' <summary>
	''' The three code properties hold ids, each passed through ValidatedId. Writes send an empty
	''' value as DBNull, and ValidateKMData returns -1004, -1005 or -1006 when a code marked
	''' mandatory by GetCodeTextFields is empty.
	''' </summary>
	Public Property KMCode1 As String
		Get
			Return msKMCode1
		End Get
		Set(ByVal Value As String)
			msKMCode1 = COMUtility.ValidatedId(Value, True, False)
		End Set
	End Property

	Public Property KMCode2 As String
		Get
			Return msKMCode2
		End Get
		Set(ByVal Value As String)
			msKMCode2 = COMUtility.ValidatedId(Value, True, False)
		End Set
	End Property

	Public Property KMCode3 As String
		Get
			Return msKMCode3
		End Get
		Set(ByVal Value As String)
			msKMCode3 = COMUtility.ValidatedId(Value, True, False)
		End Set
	End Property

	''' <summary>
	''' The three text properties are sent with a declared size of 100. ValidateKMData returns
	''' -1007, -1008 or -1009 when a text marked mandatory is empty.
	''' </summary>
	Public Property KMText1 As String
		Get
			Return msKMText1
		End Get
		Set(ByVal Value As String)
			msKMText1 = Value
		End Set
	End Property

	Public Property KMText2 As String
		Get
			Return msKMText2
		End Get
		Set(ByVal Value As String)
			msKMText2 = Value
		End Set
	End Property

	Public Property KMText3 As String
		Get
			Return msKMText3
		End Get
		Set(ByVal Value As String)
			msKMText3 = Value
		End Set
	End Property

	Public Property Confidential As Boolean
		Get
			Return mbConfidential
		End Get
		Set(ByVal Value As Boolean)
			mbConfidential = Value
		End Set
	End Property

	''' <summary>
	''' Filled only by GetKMById, from FormatCPLink on the row's ReferenceTable and ReferenceId.
	''' Create and update do not send it.
	''' </summary>
	Public Property AlbezoLink As String
		Get
			Return msAlbezoLink
		End Get
		Set(ByVal Value As String)
			msAlbezoLink = Value
		End Set
	End Property

	''' <summary>
	''' GetKMById sets this to the name in Resources whose ResourceId equals the row's CreatedBy; it
	''' stays "" when no such resource exists.
	''' </summary>
	Public Property Author As String
		Get
			Return msAuthor
		End Get
		Set(ByVal Value As String)
			msAuthor = Value
		End Set
	End Property

	Public Property RestrictAttachment As Boolean
		Get
			Return mbRestrictAttachment
		End Get
		Set(ByVal Value As Boolean)
			mbRestrictAttachment = Value
		End Set
	End Property

	''' <summary>
	''' Cache of the "Code" result of GetCodeTextFields, one column per code field, with the
	''' mandatory flag in row 3. ValidateKMData fills it on the item being checked only while it is
	''' not yet an array, then reuses it.
	''' </summary>
	Private Property CodeList As Array
		Get
			Return mvarCodeList
		End Get
		Set(ByVal Value As Array)
			mvarCodeList = Value
		End Set
	End Property

	''' <summary>
	''' Same as CodeList but for the "Text" fields; row 2 of each column is always "".
	''' </summary>
	Private Property TextList As Array
		Get
			Return mvarTextList
		End Get
		Set(ByVal Value As Array)
			mvarTextList = Value
		End Set
	End Property

	'Access List
	Public Property AllowViewCount As Short
		Get
			Return mVarAllowViewCount
		End Get
		Set(ByVal Value As Short)
			mVarAllowViewCount = Value
		End Set
	End Property

	''' <summary>
	''' Default indexed property holding resource or workgroup ids. Reading an index that was never
	''' written fails, since the array starts unallocated.
	''' </summary>
	Default Public Property AllowView(ByVal Index As Short) As String
		Get
			Return mVarAllowView(Index)
		End Get
		Set(ByVal Value As String)
			' Writing past the current end grows the array with ReDim Preserve, so writing indexes
			' 0, 1, 2 in turn, as GetKMById does, adds one slot per write.
			On Error GoTo ErrorHandler
			If UBound(mVarAllowView) < Index Then
				ReDim Preserve mVarAllowView(Index)
			End If
			mVarAllowView(Index) = Value
			Exit Property
ErrorHandler:
			' Only error number 9 causes the array to be reset to a single slot; Resume Next then
			' carries on with the statement after the one that failed.
			If Err.Number = 9 Then
				ReDim mVarAllowView(0)
			End If
			Resume Next
		End Set
	End Property

	''' <summary>
	''' Display names kept at the same index as AllowView; GetKMById fills both together, and
	''' UpdateAccessList reads only the ids.
	''' </summary>
	Public Property AllowViewName(ByVal Index As Short) As String
		Get
			Return mVarAllowViewName(Index)
		End Get
		Set(ByVal Value As String)
			On Error GoTo ErrorHandler
			If UBound(mVarAllowViewName) < Index Then
				ReDim Preserve mVarAllowViewName(Index)
			End If
			mVarAllowViewName(Index) = Value
			Exit Property
ErrorHandler:
			If Err.Number = 9 Then
				ReDim mVarAllowViewName(0)
			End If
			Resume Next
		End Set
	End Property

	Public Property Version As Short
		Get
			Return mVersion
		End Get
		Set(ByVal Value As Short)
			mVersion = Value
		End Set
	End Property

	Public Property CheckedOutBy As String
		Get
			Return mCheckedOutBy
		End Get
		Set(ByVal Value As String)
			mCheckedOutBy = Value
		End Set
	End Property

	''' <summary>
	''' Stored as DateTime but exposed as text. The setter parses with CDate, so text that is not a
	''' date throws InvalidCastException; the getter formats with CStr, so a value round-trips
	''' through the current culture's date format.
	''' </summary>
	Public Property CheckedOutOn As String
		Get
			Return CStr(mCheckedOutOn)
		End Get
		Set(ByVal Value As String)
			' A Nothing value resets the stored date to the DateTime default instead of parsing.
			If Value Is Nothing Then
				mCheckedOutOn = Nothing
			Else
				mCheckedOutOn = CDate(Value)
			End If
		End Set
	End Property

	Public Property Comment As String
		Get
			Return mComment
		End Get
		Set(ByVal Value As String)
			mComment = Value
		End Set
	End Property

	Public Property CheckedOut As Boolean
		Get
			Return mCheckedout
		End Get
		Set(ByVal Value As Boolean)
			mCheckedout = Value
		End Set
	End Property

	''' <summary>
	''' Same role as AllowViewCount, for the AllowEdit and AllowEditName arrays.
	''' </summary>
	Public Property AllowEditCount As Short
		Get
			Return mVarAllowEditCount
		End Get
		Set(ByVal Value As Short)
			mVarAllowEditCount = Value
		End Set
	End Property

	''' <summary>
	''' Edit-access ids, grown on write exactly like AllowView; UpdateAccessList reads the first
	''' AllowEditCount entries.
	''' </summary>
	Public Property AllowEdit(ByVal Index As Short) As String
		Get
			Return mVarAllowEdit(Index)
		End Get
		Set(ByVal Value As String)
			On Error GoTo ErrorHandler
			If UBound(mVarAllowEdit) < Index Then
				ReDim Preserve mVarAllowEdit(Index)
			End If
			mVarAllowEdit(Index) = Value
			Exit Property
ErrorHandler:
			If Err.Number = 9 Then
				ReDim mVarAllowEdit(0)
			End If
			Resume Next
		End Set
	End Property

	''' <summary>
	''' Display names at the same index as AllowEdit, filled by GetKMById.
	''' </summary>
	Public Property AllowEditName(ByVal Index As Short) As String
		Get
			Return mVarAllowEditName(Index)
		End Get
		Set(ByVal Value As String)
			On Error GoTo ErrorHandler
			If UBound(mVarAllowEditName) < Index Then
				ReDim Preserve mVarAllowEditName(Index)
			End If
			mVarAllowEditName(Index) = Value
			Exit Property
ErrorHandler:
			If Err.Number = 9 Then
				ReDim mVarAllowEditName(0)
			End If
			Resume Next
		End Set
	End Property

	' *** Variable declarations
	Private msAttachmentId As String
	Private msReferenceTable As String
	Private msReferenceId As String
	Private miIsAvailable As Short

	Private msTitle As String
	Private msFileDescription As String
	Private msDescription As String
	Private msWebLink As String
	Private msResourceId As String
	Private msCampaignCategoryId As String
	Private msCustomerid As String
	Private msProductCategoryId As String
	Private msEngagementId As String
	Private mbImportedProject As Boolean
	Private msProjectId As String

	Private msPassword As String
	Private msCategory As String
	Private msSubCategory As String
	Private msKeywords As String
	Private mbFavorite As Boolean
	Private msSortOrder As String
	Private mbIsShared As Boolean
	Private msFileName As String
	Private msAttachment As Object
	Private msExpiryDate As DateTime
	Private msCreatedOn As DateTime

	Private msCreatedBy As String
	Private msUpdatedOn As DateTime
	Private msUpdatedBy As String
	Private mbDeleted As Boolean
	Private msFileExtension As String

	Private msKMCode1 As String
	Private msKMCode2 As String
	Private msKMCode3 As String
	Private msKMText1 As String
	Private msKMText2 As String
	Private msKMText3 As String
	Private mbConfidential As Boolean
	Private mbRestrictAttachment As Boolean
	Private msAlbezoLink As String
	Private msAuthor As String

	Private mVersion As Short
	Private mCheckedOutBy As String
	''' <summary>
	''' Backing value for the CheckedOutOn text property.
	''' </summary>
	Private mCheckedOutOn As DateTime
	Private mComment As String

	Private mCheckedout As Boolean

	''' <summary>
	''' GetCodeTextFields also stores its "Code" result here on the instance that runs it, separate
	''' from the copy ValidateKMData puts on the item it checks.
	''' </summary>
	Private mvarCodeList As Array
	Private mvarTextList As Array

	Private mVarAllowViewCount As Short

	''' <summary>
	''' Ids are stored without a type; UpdateAccessList decides between "RES" and "WG" by looking
	''' each id up in Resources.
	''' </summary>
	Private mVarAllowView() As String
	Private mVarAllowViewName() As String

	Private mVarAllowEditCount As Short

	Private mVarAllowEdit() As String
	Private mVarAllowEditName() As String
	''' <summary>
	''' Runs every parameterised query here. Calls pass the connection string, SQL with ? marks, and
	''' either one parameter array {name, type, direction, size, value} or an array of them in the
	''' order of the ? marks.
	''' </summary>
	Private oUtility As LegacyInterface.Utility.Main

	''Added for ValidateKMData
	Private mVarRefTableList() As String


	''' <summary>
	''' initial replaces mCPEx and sets the string fields to "", so the Length checks used
	''' throughout do not meet Nothing; the utility object must exist before any data method runs. A
	''' new instance has no mCPCon until one is assigned.
	''' </summary>
	Public Sub New()
		MyBase.New()
		initial()
		oUtility = New LegacyInterface.Utility.Main()
	End Sub


	''' <summary>
	''' Finds items whose Title matches sKMName ignoring case and returns the first one loaded
	''' through GetKMById. With no match or any failure it returns a blank new instance, so callers
	''' tell success apart through mCPEx.
	''' </summary>
	Public Function GetKMByName(ByVal sKMName As String) As ApiKnowledgeManagement
		Dim moRs As New ADODB.Recordset
		Dim mapiKm As New ApiKnowledgeManagement
		Dim blnDuplicateRecord As Boolean
		Dim sf As New System.Diagnostics.StackFrame
		' Errors go to a clone and are merged into mCPEx in Finally, so every exit path, including
		' Exit Try and the Catch, records and logs exactly once per call.
		Dim myCPE As ApiException = mCPEx.Clone()

		Try

			' The StackFrame created above refers to this method, letting mCPEx label its log
			' entries with it; the local reference is dropped right after.
			mCPEx.SetSource(sf)
			sf = Nothing

			blnDuplicateRecord = False

			' No query runs until the connection checks out; the error is recorded and the blank
			' instance is returned.
			If (mCPCon.ValidateConnection() <> CPErrors.SUCCESS) Then
				myCPE.SetError(CPERR_CONNECTION_NOT_VALID, "", False, "")
				Exit Try
			End If

			' An empty name gives -7; a Nothing name throws here and is recorded by the Catch
			' instead.
			If sKMName.Length = 0 Then
				myCPE.SetError(-7, "", True, "")
				Exit Try
			End If


			' Both sides are upper-cased, so "Sales Deck" matches a stored "SALES DECK" or "sales
			' deck". The parameter size is the length of the name as given.
			moRs = oUtility.Execute(mCPCon.ADOConnectionString, _
									"SELECT attachmentid FROM KMAttachment WITH (NOLOCK) WHERE upper(Title) = ?", _
									New Object() {"Title", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, Len(sKMName), UCase(sKMName)})

			' A Nothing recordset from the utility is reported as -10.
			If moRs Is Nothing Then
				myCPE.SetError(-10, "", True, "")
				Exit Try
			End If

			' GetKMById runs on this instance, using this connection, and its result replaces
			' mapiKm.
			If Not moRs.EOF Then
				mapiKm.mCPCon = mCPCon
				mapiKm = GetKMById(CStr(moRs.Fields("AttachmentId").Value))
			End If

			' More than one matching title is reported as -11, while the first row is still the
			' one returned.
			If moRs.RecordCount > 1 Then
				blnDuplicateRecord = True
			End If

			If blnDuplicateRecord Then
				myCPE.SetError(-11, "", False, "")
			End If

		Catch ex As Exception
			myCPE.CopyError(ex, True)
		Finally
			mCPEx.CopyError(myCPE, False)
			mCPEx.WriteLogs(False)
		End Try

		' Returned on every path, including after an error.
		Return mapiKm

	End Function

	''' <summary>
	''' Loads one item by id into a new instance: every column of KMAttachment, the attachment
	''' bytes, the link text from FormatCPLink, the creator's name, and the edit and view lists from
	''' the legacy Access object. When no row matches, the blank instance from the declaration is
	''' returned.
	''' </summary>
	Public Function GetKMById(ByVal sKMId As String) As ApiKnowledgeManagement
		Dim objRS As New ADODB.Recordset
		Dim objTempRS As ADODB.Recordset
		Dim mApiKmTb As New ApiKnowledgeManagement
		Dim sProjName As String
		Dim sTaskname As String
		Dim iCount As Short
		Dim objKnowledgeManagement As LegacyInterface.KnowledgeManagement.Access
		Dim sf As New System.Diagnostics.StackFrame
		Dim myCPE As ApiException = mCPEx.Clone()

		' The attachment is read in 100-byte chunks; LngOffset is where the next chunk goes in the
		' buffer and starts at 0.
		Dim LngOffset As Long
		Dim ChunkSize As Integer = 100

		Try
			mCPEx.SetSource(sf)
			sf = Nothing


			' GoTo to the label at the end of the Try still passes through Finally, so the error
			' is logged.
			If (mCPCon.ValidateConnection() <> CPErrors.SUCCESS) Then
				myCPE.SetError(CPERR_CONNECTION_NOT_VALID, "", False, "")
				GoTo TransEndGetKMById
			End If
			' An empty or invalid id gives -7 before any query.
			If sKMId.Length = 0 OrElse Not COMUtility.IsValidId(sKMId, True) Then
				myCPE.SetError(-7, "", True, "")
				GoTo TransEndGetKMById
			End If


			' An id parameter of type adGUID with size 0, the same form used for every GUID
			' parameter in this class.
			objRS = oUtility.Execute(mCPCon.ADOConnectionString, _
									 "SELECT * FROM KMAttachment WITH (NOLOCK) WHERE AttachmentId = ?", _
									 New Object() {"KMId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sKMId})

			If objRS Is Nothing Then
				myCPE.SetError(-10, "", True, "")
				GoTo TransEndGetKMById
			End If

			If Not objRS.EOF Then
				' A fresh instance receives this connection so it can run queries of its own
				' later.
				mApiKmTb = New ApiKnowledgeManagement
				mApiKmTb.mCPCon = mCPCon
				With mApiKmTb
					.AttachmentId = COMUtility.DBNull2Empty(objRS.Fields("AttachmentId").Value, DbType.String).ToString()
					.ReferenceTable = COMUtility.DBNull2Empty(objRS.Fields("ReferenceTable").Value, DbType.String).ToString()
					.ReferenceId = COMUtility.DBNull2Empty(objRS.Fields("ReferenceId").Value, DbType.String).ToString()
					' DBNull becomes 0 through DBNull2Empty, so the result is the stored value or
					' 0 when the column is NULL.
					.IsAvailable = CShort(IIf(CInt(COMUtility.DBNull2Empty(objRS.Fields("IsAvailable").Value, DbType.Int32)) = 0, 0, CInt(COMUtility.DBNull2Empty(objRS.Fields("IsAvailable").Value, DbType.Int32))))
					.Title = COMUtility.DBNull2Empty(objRS.Fields("Title").Value, DbType.String).ToString()
					.FileDescription = COMUtility.DBNull2Empty(objRS.Fields("FileDescription").Value, DbType.String).ToString()
					.Description = COMUtility.DBNull2Empty(objRS.Fields("Description").Value, DbType.String).ToString()
					.WebLink = COMUtility.DBNull2Empty(objRS.Fields("WebLink").Value, DbType.String).ToString()

					' Built from the raw columns rather than the properties just set, so the
					' ValidatedId applied by the ReferenceId setter plays no part.
					.AlbezoLink = FormatCPLink(COMUtility.DBNull2Empty(objRS.Fields("ReferenceTable").Value, DbType.String).ToString(), COMUtility.DBNull2Empty(objRS.Fields("ReferenceId").Value, DbType.String).ToString())

					.ResourceId = COMUtility.DBNull2Empty(objRS.Fields("ResourceId").Value, DbType.String).ToString()
					.CampaignCategoryId = COMUtility.DBNull2Empty(objRS.Fields("CampaignCategoryId").Value, DbType.String).ToString()
					.CustomerId = COMUtility.DBNull2Empty(objRS.Fields("CustomerId").Value, DbType.String).ToString()
					.ProductCategoryId = COMUtility.DBNull2Empty(objRS.Fields("ProductCategoryId").Value, DbType.String).ToString()
					.EngagementId = COMUtility.DBNull2Empty(objRS.Fields("EngagementId").Value, DbType.String).ToString()
					' Read without DBNull2Empty, so this column must hold a value; a NULL cannot
					' be converted to Boolean and the load ends in the Catch with the instance
					' only partly filled.
					.ImportedProject = objRS.Fields("ImportedProject").Value
					.ProjectId = COMUtility.DBNull2Empty(objRS.Fields("ProjectId").Value, DbType.String).ToString()
					.Password = COMUtility.DBNull2Empty(objRS.Fields("Password").Value, DbType.String).ToString()

					.Category = COMUtility.DBNull2Empty(objRS.Fields("Category").Value, DbType.String).ToString()
					.SubCategory = COMUtility.DBNull2Empty(objRS.Fields("SubCategory").Value, DbType.String).ToString()
					.Keywords = COMUtility.DBNull2Empty(objRS.Fields("Keywords").Value, DbType.String).ToString()
					.Favorite = COMUtility.DBNull2Empty(objRS.Fields("Favorite").Value, DbType.String)
					' The integer is converted to text by the SortOrder string property.
					.SortOrder = CInt(COMUtility.DBNull2Empty(objRS.Fields("SortOrder").Value, DbType.Int32))
					.IsShared = COMUtility.DBNull2Empty(objRS.Fields("Shared").Value, DbType.Boolean)


					.FileName = COMUtility.DBNull2Empty(objRS.Fields("FileName").Value, DbType.String).ToString()
					' Bytes are read only when a file name is present and the field value is not
					' Nothing.
					If .FileName.Length > 0 And objRS.Fields("attachment").Value IsNot Nothing Then
						Dim lngActualSize As Long = objRS.Fields("attachment").ActualSize
						Dim Blob As Byte()
						' The buffer is sized to the field's ActualSize, so a 250-byte attachment
						' gets indexes 0 to 249.
						ReDim Blob(CInt(lngActualSize) - 1)
						' For 250 bytes the chunks land at offsets 0, 100 and 200; GetChunk
						' returns only the remaining 50 bytes on the last call, and the loop stops
						' when the offset reaches 300.
						While LngOffset < lngActualSize
							CType(objRS.Fields("attachment").GetChunk(ChunkSize), Byte()).CopyTo(Blob, LngOffset)
							LngOffset += ChunkSize
						End While
						.attachment = Blob
					End If

					' A NULL expiry date goes through DBNull2Empty for DbType.Date rather than
					' failing.
					.ExpiryDate = COMUtility.DBNull2Empty(objRS.Fields("ExpiryDate").Value, DbType.Date)

					' Like ImportedProject, CreatedOn, CreatedBy, Deleted, Confidential,
					' RestrictAttachment and CheckedOut are read directly, so NULL in any of them
					' ends the load in the Catch.
					.CreatedOn = objRS.Fields("CreatedOn").Value
					.CreatedBy = objRS.Fields("CreatedBy").Value.ToString()
					.UpdatedOn = COMUtility.DBNull2Empty(objRS.Fields("UpdatedOn").Value, DbType.Date)
					.UpdatedBy = COMUtility.DBNull2Empty(objRS.Fields("UpdatedBy").Value, DbType.String).ToString()
					.Deleted = objRS.Fields("Deleted").Value
					.FileExtension = COMUtility.DBNull2Empty(objRS.Fields("FileExtension").Value, DbType.String).ToString()
					.KMCode1 = COMUtility.DBNull2Empty(objRS.Fields("KMCode1").Value, DbType.String).ToString()
					.KMCode2 = COMUtility.DBNull2Empty(objRS.Fields("KMCode2").Value, DbType.String).ToString()
					.KMCode3 = COMUtility.DBNull2Empty(objRS.Fields("KMCode3").Value, DbType.String).ToString()
					.KMText1 = COMUtility.DBNull2Empty(objRS.Fields("KMText1").Value, DbType.String).ToString()
					.KMText2 = COMUtility.DBNull2Empty(objRS.Fields("KMText2").Value, DbType.String).ToString()
					.KMText3 = COMUtility.DBNull2Empty(objRS.Fields("KMText3").Value, DbType.String).ToString()
					.Confidential = objRS.Fields("Confidential").Value
					.RestrictAttachment = objRS.Fields("RestrictAttachment").Value
					.Version = CInt(COMUtility.DBNull2Empty(objRS.Fields("Version").Value, DbType.Int32))
					.CheckedOutBy = COMUtility.DBNull2Empty(objRS.Fields("CheckedOutBy").Value, DbType.String).ToString()
					' The date is turned into text here and parsed back by the CheckedOutOn
					' setter.
					.CheckedOutOn = COMUtility.DBNull2Empty(objRS.Fields("CheckedOutOn").Value, DbType.Date).ToString()
					.Comment = COMUtility.DBNull2Empty(objRS.Fields("Comment").Value, DbType.String).ToString()
					.CheckedOut = objRS.Fields("CheckedOut").Value

					' The creator's name comes from a separate query keyed by the same id; the
					' subquery takes CreatedBy from the stored row.
					objTempRS = oUtility.Execute(mCPCon.ADOConnectionString, _
												 "Select name from resources WITH (NOLOCK) where ResourceId=(select createdby from KMAttachment WITH (NOLOCK) where AttachmentId=?)", _
												 New Object() {"sId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sKMId})

					' Leaving here returns the instance with the main columns already set but no
					' author or lists.
					If objTempRS Is Nothing Then
						myCPE.SetError(-10, "", True, "")
						GoTo TransEndGetKMById
					End If

					If Not objTempRS.EOF Then
						.Author = objTempRS.Fields("Name").Value.ToString()
					End If

					' GetAllowEditTo yields one row per edit grant with AllowEditTo and Name
					' columns; rows are copied in order starting at index 0.
					objKnowledgeManagement = New LegacyInterface.KnowledgeManagement.Access
					objTempRS = objKnowledgeManagement.GetAllowEditTo(mCPCon.ADOConnectionString, sKMId)

					iCount = 0

					If Not objTempRS.EOF Then

						Do While Not objTempRS.EOF

							' Writing at iCount grows the arrays through the indexed setters, one
							' slot per row.
							.AllowEdit(iCount) = objTempRS.Fields("AllowEditTo").Value

							sProjName = objTempRS.Fields("Name").Value.ToString()
							.AllowEditName(iCount) = sProjName
							objTempRS.MoveNext()
							iCount += 1
						Loop
						' Set after the loop so the count equals the rows copied; with no rows it
						' keeps its default of 0.
						.AllowEditCount = iCount
					End If


					' The view list is filled the same way from GetAvailableTo, using the
					' AvailableTo and Name columns.
					objTempRS = objKnowledgeManagement.GetAvailableTo(mCPCon.ADOConnectionString, sKMId)


					iCount = 0

					If Not objTempRS.EOF Then

						Do While Not objTempRS.EOF
							.AllowView(iCount) = objTempRS.Fields("AvailableTo").Value
							sTaskname = objTempRS.Fields("Name").Value.ToString()
							.AllowViewName(iCount) = sTaskname
							objTempRS.MoveNext()
							iCount += 1

						Loop
						.AllowViewCount = iCount

					End If

				End With
			End If

TransEndGetKMById:

		Catch ex As Exception
			myCPE.CopyError(ex, True)
		Finally
			mCPEx.CopyError(myCPE, False)
			mCPEx.WriteLogs(False)
		End Try

		' The populated instance when the row was found, otherwise the blank one.
		Return mApiKmTb

	End Function

	''' <summary>
	''' Runs the KMSearch stored procedure for the connected user with the given search and filter
	''' values and returns its rows as a DataSet table named "NewTable".
	''' </summary>
	Public Function GetKMs( _
					Optional ByVal sSearchString As String = "", _
					Optional ByVal sKMCategory As String = "", _
					Optional ByVal sKMSubCategory As String = "", _
					Optional ByVal sKMCode1 As String = "", _
					Optional ByVal sKMCode2 As String = "", _
					Optional ByVal sKMCode3 As String = "") As DataSet
		Dim objRS As New ADODB.Recordset
		Dim sf As New System.Diagnostics.StackFrame
		Dim myCPE As ApiException = mCPEx.Clone()

		Try
			mCPEx.SetSource(sf)
			sf = Nothing

			If (mCPCon.ValidateConnection() <> CPErrors.SUCCESS) Then
				myCPE.SetError(CPERR_CONNECTION_NOT_VALID, "", False, "")
				Exit Try
			End If


			' A blank or all-space argument is replaced by a marker string before the call: the
			' search text becomes "all" and each filter becomes "empty", so "  " is sent as "all".
			If Len(Trim(sSearchString)) = 0 Then
				sSearchString = "all"
			End If

			If Len(Trim(sKMCategory)) = 0 Then
				sKMCategory = "empty"
			End If

			If Len(Trim(sKMSubCategory)) = 0 Then
				sKMSubCategory = "empty"
			End If

			If Len(Trim(sKMCode1)) = 0 Then
				sKMCode1 = "empty"
			End If

			If Len(Trim(sKMCode2)) = 0 Then
				sKMCode2 = "empty"
			End If

			If Len(Trim(sKMCode3)) = 0 Then
				sKMCode3 = "empty"
			End If

			' The user id goes in as P1 after the search text and the two category values; the
			' codes follow, each declared with size 38.
			objRS = oUtility.ExecuteSP(mCPCon.ADOConnectionString, _
									   "KMSearch", _
									   New Object() {New Object() {"P3", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 100, sSearchString}, _
													 New Object() {"P4", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 38, sKMCategory}, _
													 New Object() {"P5", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 38, sKMSubCategory}, _
													 New Object() {"P1", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 38, mCPCon.AlbezoUserId}, _
													 New Object() {"KMCode1", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 38, sKMCode1}, _
													 New Object() {"KMCode2", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 38, sKMCode2}, _
													 New Object() {"KMCode3", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 38, sKMCode3}})

			' A Nothing result is recorded as -7; the conversion below still runs.
			If objRS Is Nothing Then
				myCPE.SetError(-7, "", False, "")
				Exit Try
			End If
		Catch ex As Exception
			myCPE.CopyError(ex, True)
		Finally

			mCPEx.CopyError(myCPE, False)
			mCPEx.WriteLogs(False)
		End Try
		' Conversion happens outside the Try, so an exception here reaches the caller instead of
		' mCPEx.
		Return COMUtility.Recordset2DataSet(objRS, "NewTable")
	End Function

	''' <summary>
	''' Returns the KM categories that LoadKMCategory yields for the connected user, as table
	''' "NewTable".
	''' </summary>
	Public Function GetKMCategories() As DataSet
		Dim objRS As New ADODB.Recordset
		Dim sf As New System.Diagnostics.StackFrame
		Dim myCPE As ApiException = mCPEx.Clone()

		Try
			mCPEx.SetSource(sf)
			sf = Nothing


			If (mCPCon.ValidateConnection() <> CPErrors.SUCCESS) Then
				myCPE.SetError(CPERR_CONNECTION_NOT_VALID, "", False, "")
				Exit Try
			End If


			' The user id is the procedure's only parameter.
			objRS = oUtility.ExecuteSP(mCPCon.ADOConnectionString, _
									   "LoadKMCategory", _
									   New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, mCPCon.AlbezoUserId})

			' No categories is recorded as -10 but the empty result is still converted and
			' returned.
			If objRS.EOF Then
				myCPE.SetError(-10, "", False, "")
			End If

		Catch ex As Exception
			myCPE.CopyError(ex, True)
		Finally

			mCPEx.CopyError(myCPE, False)
			mCPEx.WriteLogs(False)
		End Try
		Return COMUtility.Recordset2DataSet(objRS, "NewTable")
	End Function


	''' <summary>
	''' Returns the subcategories of one category for the connected user, from LoadKMSubCategory.
	''' </summary>
	Public Function GetKMSubCategories(ByVal sKMCategory As String) As DataSet
		Dim objRS As New ADODB.Recordset
		Dim sId As Guid
		Dim sf As New System.Diagnostics.StackFrame
		Dim myCPE As ApiException = mCPEx.Clone()

		Try
			mCPEx.SetSource(sf)
			sf = Nothing

			If (mCPCon.ValidateConnection() <> CPErrors.SUCCESS) Then
				myCPE.SetError(CPERR_CONNECTION_NOT_VALID, "", False, "")
				Exit Try
			End If

			' An empty category gives -7 and an empty conversion of the unopened recordset.
			If Len(sKMCategory) = 0 Then
				myCPE.SetError(-7, "", True, "")
				Exit Try
			End If
			' New Guid throws FormatException for text that is not a GUID, so malformed input ends
			' in the Catch before the procedure runs.
			sId = New Guid(sKMCategory)
			COMUtility.IsValidId(sKMCategory, False)

			' Both the user id and the category go in as GUID parameters.
			objRS = oUtility.ExecuteSP(mCPCon.ADOConnectionString, _
									   "LoadKMSubCategory", _
									   New Object() {New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, mCPCon.AlbezoUserId}, _
													 New Object() {"KMCategoryCode", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sKMCategory}})

			If objRS.EOF Then
				myCPE.SetError(-10, "", False, "")
			End If

		Catch ex As Exception
			myCPE.CopyError(ex, True)
		Finally
			mCPEx.CopyError(myCPE, False)
			mCPEx.WriteLogs(False)
		End Try
		Return COMUtility.Recordset2DataSet(objRS, "NewTable")
	End Function

	''' <summary>
	''' Returns the code-field table from GetCodeTextFields: one column per code field in use, with
	''' row 0 the field name such as "KMCode1", row 1 its caption, row 2 an array of {Description,
	''' Code} pairs or "", and row 3 the mandatory flag.
	''' </summary>
	Public Function GetKMCodeFields(ByVal sResourceId As String) As Object(,)

		' A single empty column is what the caller gets when the connection check fails.
		Dim mvarCodeList(3, 0) As Object
		Dim sf As New System.Diagnostics.StackFrame
		Dim myCPE As ApiException = mCPEx.Clone()

		Try
			mCPEx.SetSource(sf)
			sf = Nothing

			If (mCPCon.ValidateConnection() <> CPErrors.SUCCESS) Then
				myCPE.SetError(CPERR_CONNECTION_NOT_VALID, "", False, "")
				' GoTo out of the Try still runs Finally before reaching myExit.
				GoTo myExit
			End If

			' sResourceId decides whose workgroups, language and settings shape the table.
			mvarCodeList = GetCodeTextFields(sResourceId, "Code")

		Catch ex As Exception

			myCPE.CopyError(ex, True)

		Finally

			mCPEx.CopyError(myCPE, False)
			mCPEx.WriteLogs(False)

		End Try

myExit:

		Return mvarCodeList
	End Function

	''' <summary>
	''' Same as GetKMCodeFields for the three text fields; row 2 of each column is "" because text
	''' fields have no value lists.
	''' </summary>
	Public Function GetKMTextFields(ByVal sResourceId As String) As Object(,)

		Dim mvarTextList(3, 0) As Object
		Dim sf As New System.Diagnostics.StackFrame
		Dim myCPE As ApiException = mCPEx.Clone()

		Try
			mCPEx.SetSource(sf)
			sf = Nothing

			If (mCPCon.ValidateConnection() <> CPErrors.SUCCESS) Then
				myCPE.SetError(CPERR_CONNECTION_NOT_VALID, "", False, "")
				GoTo myExit
			End If

			mvarTextList = GetCodeTextFields(sResourceId, "Text")

		Catch ex As Exception

			myCPE.CopyError(ex, True)

		Finally

			mCPEx.CopyError(myCPE, False)
			mCPEx.WriteLogs(False)

		End Try

myExit:

		Return mvarTextList
	End Function

	''' <summary>
	''' Creates an item from mKM: checks connection, user and item, runs ValidateKMData, inserts
	''' through AddKM, writes the new id back onto mKM.AttachmentId, then stores the bytes and
	''' rebuilds the access lists. Returns 0 or a negative code.
	''' </summary>
	Public Function CreateKM(ByVal mKM As ApiKnowledgeManagement) As Integer
		Dim objKM As LegacyInterface.KnowledgeManagement.KnowledgeManagement
		Dim nResult As Integer
		Dim sf As New System.Diagnostics.StackFrame
		Dim myCPE As ApiException = mCPEx.Clone()

		Try
			mCPEx.SetSource(sf)
			sf = Nothing

			If (mCPCon.ValidateConnection() <> CPErrors.SUCCESS) Then
				nResult = CPERR_CONNECTION_NOT_VALID
				myCPE.SetError(nResult, "", False, "")
				Return nResult
			End If

			' Creation needs a logged-in user id, since it is sent to AddKM as the creator; -1
			' otherwise.
			If mCPCon.AlbezoUserId.Length = 0 Then
				nResult = -1
				myCPE.SetError(nResult, "", True, "")
				Return nResult
			End If

			If mKM Is Nothing Then
				nResult = -1
				myCPE.SetError(nResult, "", True, "")
				Return nResult
			End If

			' mKM is passed ByRef and modified: ReferenceTable is trimmed and CodeList and
			' TextList are cached on it.
			nResult = ValidateKMData(mKM, True)
			If (nResult <> 0) Then
				myCPE.SetError(nResult, "", True, "")
				Return nResult
			End If

			objKM = New LegacyInterface.KnowledgeManagement.KnowledgeManagement()

			With mKM
				' Since ValidateKMData has already rejected an empty SubCategory, the choice rests
				' on ReferenceId: with one, the first layout sends it; without, the second omits
				' it.
				If .SubCategory <> "" And .ReferenceId <> "" Then

					' Sizes are length plus one and long texts are cut: a 150-character Title is
					' sent as its first 100 characters with size 100, a 20-character one with size
					' 21. A 200-character FileName gets size 201 but only 100 characters. Empty
					' codes become DBNull.
					.AttachmentId = CStr(objKM.AddKM(mCPCon.ADOConnectionString, mCPCon.AlbezoUserId, "", _
									 New Object() {New String() {"Shared", CStr(ADODB.DataTypeEnum.adBoolean), CStr(0), CStr(.IsShared)}, _
										 New String() {"Title", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(Left(.Title, 99).Length + 1), Left(.Title, 100)}, _
										 New String() {"Description", CStr(ADODB.DataTypeEnum.adLongVarWChar), CStr(.Description.Length + 1), .Description}, _
										 New String() {"Keywords", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(Left(.Keywords, 99).Length + 1), Left(.Keywords, 100)}, _
										 New Object() {"Category", ADODB.DataTypeEnum.adGUID, 0, .Category}, _
										 New Object() {"SubCategory", ADODB.DataTypeEnum.adGUID, 0, .SubCategory}, _
										 New String() {"WebLink", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(.WebLink.Length + 1), .WebLink}, _
										 New String() {"ReferenceTable", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(.ReferenceTable.Length + 1), .ReferenceTable}, _
										 New Object() {"ReferenceId", ADODB.DataTypeEnum.adGUID, 0, IIf(.ReferenceId.Length = 0, DBNull.Value, .ReferenceId)}, _
										 New String() {"FileName", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(Len(Left(.FileName, 254)) + 1), Left(.FileName, 100)}, _
										 New String() {"FileDescription", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(255), .FileDescription}, _
										 New Object() {"KMCode1", ADODB.DataTypeEnum.adGUID, 0, IIf(.KMCode1.Length = 0, DBNull.Value, .KMCode1)}, _
										 New Object() {"KMCode2", ADODB.DataTypeEnum.adGUID, 0, IIf(.KMCode2.Length = 0, DBNull.Value, .KMCode2)}, _
										 New Object() {"KMCode3", ADODB.DataTypeEnum.adGUID, 0, IIf(.KMCode3.Length = 0, DBNull.Value, .KMCode3)}, _
										 New String() {"KMText1", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(100), .KMText1}, _
										 New String() {"KMText2", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(100), .KMText2}, _
										 New String() {"KMText3", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(100), .KMText3}, _
										 New String() {"ExpiryDate", CStr(ADODB.DataTypeEnum.adDate), CStr(0), CStr(.ExpiryDate)}, _
										 New String() {"RestrictAttachment", CStr(ADODB.DataTypeEnum.adBoolean), CStr(0), CStr(.RestrictAttachment)}, _
										 New String() {"Confidential", CStr(ADODB.DataTypeEnum.adBoolean), CStr(0), CStr(.Confidential)}, _
										 New Object() {"ProjectId", ADODB.DataTypeEnum.adGUID, 0, ReplaceEmptyToNullId(.ProjectId)}}))

				' The same fields as typed values instead of text, without ReferenceId; ExpiryDate
				' and the flags keep their native types here.
				ElseIf .ReferenceId = "" Then

					.AttachmentId = CStr(objKM.AddKM(mCPCon.ADOConnectionString, mCPCon.AlbezoUserId, "", _
									 New Object() {New Object() {"Shared", ADODB.DataTypeEnum.adBoolean, 0, .IsShared}, _
									 New Object() {"Title", ADODB.DataTypeEnum.adVarWChar, Len(Left(.Title, 99)) + 1, Left(.Title, 100)}, _
									 New Object() {"Description", ADODB.DataTypeEnum.adLongVarWChar, Len(.Description) + 1, .Description}, _
									 New Object() {"Keywords", ADODB.DataTypeEnum.adVarWChar, Len(Left(.Keywords, 99)) + 1, Left(.Keywords, 100)}, _
									 New Object() {"Category", ADODB.DataTypeEnum.adGUID, 0, .Category}, _
									 New Object() {"SubCategory", ADODB.DataTypeEnum.adGUID, 0, .SubCategory}, _
									 New Object() {"WebLink", ADODB.DataTypeEnum.adVarWChar, .WebLink.Length + 1, .WebLink}, _
									 New Object() {"ReferenceTable", ADODB.DataTypeEnum.adVarWChar, .ReferenceTable.Length + 1, .ReferenceTable}, _
									 New Object() {"FileName", ADODB.DataTypeEnum.adVarWChar, Left(.FileName, 254).Length + 1, Left(.FileName, 100)}, _
									 New Object() {"FileDescription", ADODB.DataTypeEnum.adVarWChar, 255, .FileDescription}, _
									 New Object() {"KMCode1", ADODB.DataTypeEnum.adGUID, 0, IIf(.KMCode1.Length = 0, DBNull.Value, .KMCode1)}, _
									 New Object() {"KMCode2", ADODB.DataTypeEnum.adGUID, 0, IIf(.KMCode2.Length = 0, DBNull.Value, .KMCode2)}, _
									 New Object() {"KMCode3", ADODB.DataTypeEnum.adGUID, 0, IIf(.KMCode3.Length = 0, DBNull.Value, .KMCode3)}, _
									 New Object() {"KMText1", ADODB.DataTypeEnum.adVarWChar, 100, .KMText1}, _
									 New Object() {"KMText2", ADODB.DataTypeEnum.adVarWChar, 100, .KMText2}, _
									 New Object() {"KMText3", ADODB.DataTypeEnum.adVarWChar, 100, .KMText3}, _
									 New Object() {"ExpiryDate", ADODB.DataTypeEnum.adDate, 0, .ExpiryDate}, _
									 New Object() {"RestrictAttachment", ADODB.DataTypeEnum.adBoolean, 0, .RestrictAttachment}, _
									 New Object() {"Confidential", ADODB.DataTypeEnum.adBoolean, 0, .Confidential}, _
									 New Object() {"ProjectId", ADODB.DataTypeEnum.adGUID, 0, ReplaceEmptyToNullId(.ProjectId)}}))


				End If

				' AddKM returned no id, so nothing further is written and -187 is returned.
				If .AttachmentId.Length = 0 Then
					nResult = -187
					myCPE.SetError(nResult, "", True, "")
					Return nResult
				End If

			End With

			' The bytes are written after the row exists, because UpdateAttachment opens the row
			' by this id.
			If Not (mKM.attachment Is Nothing) Then
				nResult = UpdateAttachment(CType(mKM.attachment, Byte()), mKM.AttachmentId)
			End If

			' Assigned last, so the method's result is the value UpdateAccessList returns.
			nResult = UpdateAccessList(mKM, mKM.AttachmentId)

		Catch ex As Exception

			myCPE.CopyError(ex, True)

		Finally

			mCPEx.CopyError(myCPE, False)
			mCPEx.WriteLogs(False)

		End Try

		' 0 for success on the main path; on a caught exception nResult keeps whatever it held
		' before.
		Return nResult

	End Function

	''' <summary>
	''' Finds an item by title ignoring case and hands it to UpdateKMById; with several matches the
	''' first row is used, and no duplicate error is raised here.
	''' </summary>
	Public Function UpdateKMByName(ByVal sKMName As String, ByRef mKM As ApiKnowledgeManagement) As Integer
		Dim moRs As New ADODB.Recordset
		Dim sKMId As String = ""
		Dim nResult As Integer
		Dim sf As New System.Diagnostics.StackFrame
		Dim myCPE As ApiException = mCPEx.Clone()

		Try
			mCPEx.SetSource(sf)
			sf = Nothing


			If (mCPCon.ValidateConnection() <> CPErrors.SUCCESS) Then
				nResult = CPERR_CONNECTION_NOT_VALID
				myCPE.SetError(nResult, "", False, "")
				Return nResult
			End If
			' An empty name gives -1; a Nothing name is not empty under Len, so it reaches the
			' query.
			If Len(sKMName) = 0 Then
				nResult = -1
				myCPE.SetError(nResult, "", False, "")
				Return nResult
			End If

			' Same upper-cased title match as GetKMByName.
			moRs = oUtility.Execute(mCPCon.ADOConnectionString, _
									"SELECT AttachmentID from KMAttachment WITH (NOLOCK) where upper(Title)=?", _
									New Object() {"title", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, sKMName.Length, UCase(sKMName)})

			If moRs Is Nothing Then
				nResult = -1
				myCPE.SetError(nResult, "", True, "")
				Return nResult
			End If
			' The id is upper-cased and passed through ValidatedId before use.
			If Not moRs.EOF Then
				sKMId = moRs.Fields("AttachmentId").Value.ToString().ToUpper()
				sKMId = COMUtility.ValidatedId(sKMId, True, False)
			End If
			' An empty id means no title matched, so -1.
			If sKMId.Length = 0 Then
				nResult = -1
				myCPE.SetError(nResult, "", True, "")
				Return nResult
			End If


			'add KM and access lists
			nResult = UpdateKMById(sKMId, mKM)

		Catch ex As Exception
			myCPE.CopyError(ex, True)
		Finally
			mCPEx.CopyError(myCPE, False)
			mCPEx.WriteLogs(False)
		End Try

		Return nResult

	End Function

	''' <summary>
	''' Overwrites the item sKMId with the values in mKM through UpdateKM, then replaces its
	''' attachment when bytes are present and rebuilds the view and edit lists. mKM is changed in
	''' place by ValidateKMData.
	''' </summary>
	Public Function UpdateKMById(ByVal sKMId As String, ByRef mKM As ApiKnowledgeManagement) As Integer
		Dim objKM As LegacyInterface.KnowledgeManagement.KnowledgeManagement
		Dim nResult As Integer
		Dim sCPLink As String


		Dim sf As New System.Diagnostics.StackFrame
		Dim myCPE As ApiException = mCPEx.Clone()

		Try
			mCPEx.SetSource(sf)
			sf = Nothing


			If mCPCon.ValidateConnection() <> CPErrors.SUCCESS Then
				nResult = CPERR_CONNECTION_NOT_VALID
				myCPE.SetError(nResult, "", False, "")
				Return nResult
			End If
			If Len(mCPCon.AlbezoUserId) = 0 Then
				nResult = -1
				myCPE.SetError(nResult, "", True, "")
				Return nResult
			End If
			' Checked with IsValidId(…, False), while the read and delete methods use True.
			If sKMId.Length = 0 OrElse Not COMUtility.IsValidId(sKMId, False) Then
				nResult = -7
				myCPE.SetError(nResult, "", True, "")
				Return nResult
			End If
			If mKM Is Nothing Then
				nResult = -1
				myCPE.SetError(nResult, "Parameter mKm As ApiKnowledgeManagement references nothing.", True, "")
				Return nResult
			End If

			' Fails with the first rule ValidateKMData breaks, -1001 to -1011.
			nResult = ValidateKMData(mKM, True)
			If (nResult <> 0) Then
				myCPE.SetError(nResult, "", True, "")
				Return nResult
			End If
			sCPLink = ""
			' Link text is sent only for items linked to "Customer"; for every other table sCPLink
			' stays "".
			If mKM.ReferenceTable = "Customer" Then
				sCPLink = "Knowledge Item Created by Albezo API:|2||" & mKM.Title & "|1||Created by:|2||"
			End If

			objKM = New LegacyInterface.KnowledgeManagement.KnowledgeManagement

			With mKM

				' As in CreateKM, the branch depends on whether ReferenceId is set, since
				' validation leaves SubCategory non-empty.
				If .SubCategory <> "" And .ReferenceId <> "" Then

					' Arguments are connection, the item's CreatedBy, the current user, the item
					' id, the link text and the field array; all field values are sent as text
					' except ids and codes.
					nResult = objKM.UpdateKM( _
								 mCPCon.ADOConnectionString, .CreatedBy, mCPCon.AlbezoUserId, sKMId, sCPLink, _
								 New Object() {New String() {"Shared", CStr(ADODB.DataTypeEnum.adBoolean), CStr(0), CStr(.IsShared)}, _
									 New String() {"Title", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(Left(.Title, 99).Length + 1), Left(.Title, 100)}, _
									 New String() {"Description", CStr(ADODB.DataTypeEnum.adLongVarWChar), CStr(.Description.Length + 1), .Description}, _
									 New String() {"Keywords", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(Left(.Keywords, 99).Length + 1), Left(.Keywords, 100)}, _
									 New Object() {"Category", ADODB.DataTypeEnum.adGUID, 0, .Category}, _
									 New Object() {"SubCategory", ADODB.DataTypeEnum.adGUID, 0, .SubCategory}, _
									 New String() {"WebLink", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(.WebLink.Length + 1), .WebLink}, _
									 New String() {"ReferenceTable", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(.ReferenceTable.Length + 1), .ReferenceTable}, _
									 New Object() {"ReferenceId", ADODB.DataTypeEnum.adGUID, 0, .ReferenceId}, _
									 New String() {"FileName", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(Left(.FileName, 254).Length + 1), Left(.FileName, 100)}, _
									 New String() {"FileDescription", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(255), .FileDescription}, _
									 New Object() {"KMCode1", ADODB.DataTypeEnum.adGUID, 0, IIf(.KMCode1.Length = 0, DBNull.Value, .KMCode1)}, _
									 New Object() {"KMCode2", ADODB.DataTypeEnum.adGUID, 0, IIf(.KMCode2.Length = 0, DBNull.Value, .KMCode2)}, _
									 New Object() {"KMCode3", ADODB.DataTypeEnum.adGUID, 0, IIf(.KMCode3.Length = 0, DBNull.Value, .KMCode3)}, _
									 New String() {"KMText1", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(100), .KMText1}, _
									 New String() {"KMText2", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(100), .KMText2}, _
									 New String() {"KMText3", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(100), .KMText3}, _
									 New String() {"ExpiryDate", CStr(ADODB.DataTypeEnum.adDate), CStr(0), CStr(.ExpiryDate)}, _
									 New String() {"RestrictAttachment", CStr(ADODB.DataTypeEnum.adBoolean), CStr(0), CStr(.RestrictAttachment)}, _
									 New String() {"Confidential", CStr(ADODB.DataTypeEnum.adBoolean), CStr(0), CStr(.Confidential)}, _
									 New Object() {"ProjectId", ADODB.DataTypeEnum.adGUID, 0, ReplaceEmptyToNullId(.ProjectId)}})

				ElseIf .ReferenceId = "" Then

					' Differs from the branch above by passing CreatedBy through
					' ReplaceEmptyToNullId and by leaving out ReferenceId.
					nResult = objKM.UpdateKM( _
								 mCPCon.ADOConnectionString, ReplaceEmptyToNullId(.CreatedBy), mCPCon.AlbezoUserId, sKMId, sCPLink, _
								 New Object() {New String() {"Shared", CStr(ADODB.DataTypeEnum.adBoolean), CStr(0), CStr(.IsShared)}, _
									 New String() {"Title", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(Left(.Title, 99).Length + 1), Left(.Title, 100)}, _
									 New String() {"Description", CStr(ADODB.DataTypeEnum.adLongVarWChar), CStr(.Description.Length + 1), .Description}, _
									 New String() {"Keywords", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(Left(.Keywords, 99).Length + 1), Left(.Keywords, 100)}, _
									 New Object() {"Category", ADODB.DataTypeEnum.adGUID, 0, .Category}, _
									 New Object() {"SubCategory", ADODB.DataTypeEnum.adGUID, 0, .SubCategory}, _
									 New String() {"WebLink", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(.WebLink.Length + 1), .WebLink}, _
									 New String() {"ReferenceTable", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(.ReferenceTable.Length + 1), .ReferenceTable}, _
									 New String() {"FileName", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(Left(.FileName, 254).Length + 1), Left(.FileName, 100)}, _
									 New String() {"FileDescription", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(255), .FileDescription}, _
									 New Object() {"KMCode1", ADODB.DataTypeEnum.adGUID, 0, IIf(.KMCode1.Length = 0, DBNull.Value, .KMCode1)}, _
									 New Object() {"KMCode2", ADODB.DataTypeEnum.adGUID, 0, IIf(.KMCode2.Length = 0, DBNull.Value, .KMCode2)}, _
									 New Object() {"KMCode3", ADODB.DataTypeEnum.adGUID, 0, IIf(.KMCode3.Length = 0, DBNull.Value, .KMCode3)}, _
									 New String() {"KMText1", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(100), .KMText1}, _
									 New String() {"KMText2", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(100), .KMText2}, _
									 New String() {"KMText3", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(100), .KMText3}, _
									 New String() {"ExpiryDate", CStr(ADODB.DataTypeEnum.adDate), CStr(0), CStr(.ExpiryDate)}, _
									 New String() {"RestrictAttachment", CStr(ADODB.DataTypeEnum.adBoolean), CStr(0), CStr(.RestrictAttachment)}, _
									 New String() {"Confidential", CStr(ADODB.DataTypeEnum.adBoolean), CStr(0), CStr(.Confidential)}, _
									 New Object() {"ProjectId", ADODB.DataTypeEnum.adGUID, 0, ReplaceEmptyToNullId(.ProjectId)}})

				End If

			End With

			' Nothing in attachment leaves the stored bytes as they are.
			If Not (mKM.attachment Is Nothing) Then
				nResult = UpdateAttachment(CType(mKM.attachment, Byte()), sKMId)
			End If

			' The access-list result replaces the earlier results, so it is what this method
			' returns.
			nResult = UpdateAccessList(mKM, sKMId)

		Catch ex As Exception

			myCPE.CopyError(ex, True)

		Finally

			mCPEx.CopyError(myCPE, False)
			mCPEx.WriteLogs(False)

		End Try

		Return nResult

	End Function

	''' <summary>
	''' Deletes the item whose title matches ignoring case, via DeleteKMById; -10 when no title
	''' matches.
	''' </summary>
	Public Function DeleteKMByName(ByVal sKMName As String) As Integer

		Dim sKMId As String
		Dim objKMRS As New ADODB.Recordset
		Dim nResult As Integer
		Dim sf As New System.Diagnostics.StackFrame
		Dim myCPE As ApiException = mCPEx.Clone()

		Try
			mCPEx.SetSource(sf)
			sf = Nothing


			If (mCPCon.ValidateConnection() <> CPErrors.SUCCESS) Then

				nResult = CPERR_CONNECTION_NOT_VALID
				myCPE.SetError(nResult, "", True, "")
				GoTo myExit

			End If

			If sKMName.Length = 0 Then

				nResult = -1
				myCPE.SetError(nResult, "", True, "")
				GoTo myExit

			End If

			' Parameters are passed as a string array here, the size as the text of the name's
			' length.
			objKMRS = oUtility.Execute(mCPCon.ADOConnectionString, _
									   "SELECT AttachmentID from KMAttachment WITH (NOLOCK) where upper(Title)=?", _
									   New String() {"title", CStr(ADODB.DataTypeEnum.adWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(Len(sKMName)), UCase(sKMName)})

			If objKMRS Is Nothing Then

				nResult = -1
				myCPE.SetError(nResult, "", True, "")
				GoTo myExit

			End If

			' Only the first matching row is deleted when several items share a title.
			If Not objKMRS.EOF Then
				sKMId = COMUtility.ValidatedId(COMUtility.DBNull2Empty(objKMRS.Fields("AttachmentId").Value, DbType.Guid).ToString(), True, False)
			Else

				'no km with this name found
				nResult = -10
				myCPE.SetError(nResult, "", True, "")
				GoTo myExit

			End If

			' The result is whatever DeleteKMById returns.
			nResult = DeleteKMById(sKMId)

		Catch ex As Exception

			myCPE.CopyError(ex, True)

		Finally

			mCPEx.CopyError(myCPE, False)
			mCPEx.WriteLogs(False)

		End Try

myExit:

		Return nResult

	End Function


	''' <summary>
	''' Removes the item and its dependent rows by id; returns 0 when the statements run, -7 for a
	''' bad id.
	''' </summary>
	Public Function DeleteKMById(ByVal sKMId As String) As Integer
		Dim moRS As New ADODB.Recordset
		Dim nResult As Integer
		Dim sf As New System.Diagnostics.StackFrame
		Dim myCPE As ApiException = mCPEx.Clone()

		Try
			mCPEx.SetSource(sf)
			sf = Nothing

			If (mCPCon.ValidateConnection() <> CPErrors.SUCCESS) Then
				nResult = CPERR_CONNECTION_NOT_VALID
				myCPE.SetError(nResult, "", True, "")
				GoTo myExit
			End If

			If sKMId.Length = 0 OrElse Not COMUtility.IsValidId(sKMId, True) Then
				nResult = -7
				myCPE.SetError(nResult, "", True, "")
				GoTo myExit
			End If

			' Access, edit and version rows go before the KMAttachment row. Each delete is its own
			' Execute call, so if one throws, the Catch records it and the deletes after it do not
			' run.
			oUtility.Execute( _
							 mCPCon.ADOConnectionString, "Delete from KMAvailableTo where AttachmentID=?", _
							 New Object() {"KMId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sKMId})

			oUtility.Execute( _
							 mCPCon.ADOConnectionString, "Delete from KMAllowEditTo where AttachmentID=?", _
							 New Object() {"KMId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sKMId})

			oUtility.Execute( _
							 mCPCon.ADOConnectionString, "Delete from KMVersion where AttachmentID=?", _
							 New Object() {"KMId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sKMId})

			oUtility.Execute( _
							 mCPCon.ADOConnectionString, "Delete from KMAttachment where AttachmentID=?", _
							 New Object() {"KMId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sKMId})

		Catch ex As Exception

			myCPE.CopyError(ex, True)

		Finally

			mCPEx.CopyError(myCPE, False)
			mCPEx.WriteLogs(False)

		End Try

myExit:

		' Stays 0 after a caught exception, so callers must also check mCPEx.
		Return nResult

	End Function

	''' <summary>
	''' Lists the records of type sRefType that the connected user may link to, as Id and Name
	''' columns (some with AlternateName), in table "NewTable".
	''' </summary>
	Public Function GetCPLinkList(ByRef sRefType As String) As DataSet
		Dim objRs As New ADODB.Recordset
		Dim sSql As String
		Dim sSearchWildcards As String
		Dim sLoggedUserId As String
		Dim sScenarioType As String
		Dim dsDataSet As New DataSet
		Dim sf As New System.Diagnostics.StackFrame
		Dim myCPE As ApiException = mCPEx.Clone()

		Try
			mCPEx.SetSource(sf)
			sf = Nothing

			If (mCPCon.ValidateConnection() <> CPErrors.SUCCESS) Then
				myCPE.SetError(CPERR_CONNECTION_NOT_VALID, "", True, "")
				GoTo myExit
			End If

			' An empty type gives -7 and an empty DataSet.
			If sRefType.Length = 0 Then
				myCPE.SetError(-7, "", True, "")
				GoTo myExit
			End If

			' Every access filter below uses the connected user's id.
			sLoggedUserId = mCPCon.AlbezoUserId

			If sLoggedUserId.Length = 0 Then
				myCPE.SetError(-1, "", True, "")
				GoTo myExit
			End If

			' A single "%" fills every LIKE parameter, so all accessible, undeleted records match;
			' the ESCAPE '|' clauses only matter if a pattern carries a literal % or _.
			sSearchWildcards = "%"
			sScenarioType = ""

			' A type not listed leaves objRs as the unopened recordset from the declaration, which
			' is then converted.
			Select Case sRefType
				Case "Project"
					' Projects the user created, plus those where the user is in managemember or
					' comanagemember, merged by UNION.
					sSql = " SELECT ProjectId as Id, Name, AlternateName FROM Project WITH (NOLOCK) WHERE Deleted = 0 AND CreatedBy = ? AND " & _
						   "(UPPER(Name) like ? ESCAPE '|' OR UPPER(AlternateName) like ? ESCAPE '|' ) Union select p.projectid, p.Name, AlternateName from managemember mm" & _
						   " WITH (NOLOCK) INNER JOIN project p WITH (NOLOCK) ON p.projectid = mm.projectid WHERE (UPPER(Name) like ? ESCAPE '|' OR UPPER(AlternateName) like ? ESCAPE '|' ) and" & _
						   " mm.resourceid = ? and p.deleted = 0 Union select p.projectid, p.Name, AlternateName from comanagemember cmm" & _
						   " WITH (NOLOCK) INNER JOIN project p WITH (NOLOCK) ON p.projectid = cmm.projectid WHERE cmm.resourceid = ?" & _
						   " AND (UPPER(Name) like ? ESCAPE '|' OR UPPER(AlternateName) like ? ESCAPE '|' ) and p.deleted = 0"

					' Parameters are positional and follow the ? marks in the SQL: user, two
					' patterns, two patterns, user, user, two patterns.
					objRs = oUtility.Execute(mCPCon.ADOConnectionString, sSql, _
							 New Object() {New Object() {"CreatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sLoggedUserId}, _
								 New String() {"Name", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards}, _
								 New String() {"AlternateName", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards}, _
								 New String() {"Name", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards}, _
								 New String() {"AlternateName", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards}, _
								 New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sLoggedUserId}, _
								 New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sLoggedUserId}, _
								 New String() {"Name", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards}, _
								 New String() {"AlternateName", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards}})
				Case "Task"
					' Tasks assigned to the user plus tasks of projects the user manages or
					' co-manages, ordered by name.
					sSql = "select t.taskid  as Id ,name from tasks t With (NOLOCK),taskassignment ta With (NOLOCK) where t.taskid = ta.taskid and t.deleted = 0 and ta.deleted=0 and" & _
						   " ta.resourceid = ? and (UPPER(Name) like ? ESCAPE '|' )" & _
						   " union select t.Taskid, t.name from Tasks t WITH (NOLOCK) INNER JOIN managemember m WITH (NOLOCK) ON t.deleted = 0 and t.projectid = m.projectid WHERE m.resourceid = ? and" & _
						   " (UPPER(Name) like ? ESCAPE '|' )" & _
						   " union select t.Taskid, t.name  from Tasks t WITH (NOLOCK) INNER JOIN comanagemember m WITH (NOLOCK) ON t.deleted = 0 and t.projectid = m.projectid WHERE m.resourceid = ? and (UPPER(Name)" & _
						   " like ? ESCAPE '|' ) AND Deleted = 0 order by Name"

					objRs = oUtility.Execute(mCPCon.ADOConnectionString, sSql, _
						New Object() {New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sLoggedUserId}, _
								New String() {"Name", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards}, _
								New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sLoggedUserId}, _
								New String() {"Name", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards}, _
								New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sLoggedUserId}, _
								New String() {"Name", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards}})


				Case "Customer"
					' Customers the user created, those available to all, and those granted
					' through CustomerAvailableTo, matched on name, alternate name or user-defined
					' id.
					sSql = "SELECT DISTINCT c.CustomerId  as Id, c.Name, c.AlternateName FROM Customer c With (NOLOCK) WHERE (c.CreatedBy = ? OR c.AvailableToAll = 1" & _
						   " OR (EXISTS(SELECT CA.CustomerId FROM CustomerAvailableTo CA WITH (NOLOCK) WHERE CA.ResourceId = ? AND CA.CustomerId = C.CustomerId)))" & _
						   " AND (UPPER(c.Name) like ? ESCAPE '|' OR UPPER(c.AlternateName) like ? ESCAPE '|' OR UPPER(c.UserDefinedCustomerId) like ? ESCAPE '|' )" & _
						   " AND c.Deleted = 0 ORDER BY c.Name"

					objRs = oUtility.Execute(mCPCon.ADOConnectionString, sSql, _
							 New Object() {New Object() {"CreatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sLoggedUserId}, _
								 New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sLoggedUserId}, _
								 New String() {"Name", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards}, _
								 New String() {"AlternateName", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards}, _
								 New String() {"UserDefinedCustomerId", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards}})

				Case "Contact"
					' Contacts granted through ContactAvailableTo, created by the user, or
					' available to all, matched on first or last name.
					sSql = "SELECT c.ContactId  as Id, c.Name FROM Contact c With (Nolock) WHERE (c.ContactId in (SELECT ca.ContactId WITH (NOLOCK) FROM ContactAvailableTo ca" & _
						   " WHERE ca.ResourceId = ?) or c.CreatedBy = ? or c.AvailableToAll =1) AND (UPPER(c.FirstName) like ? ESCAPE '|' OR UPPER(c.LastName) like ? ESCAPE '|' ) AND" & _
						   " c.Deleted = 0 ORDER BY c.Name"

					objRs = oUtility.Execute(mCPCon.ADOConnectionString, sSql, _
							 New Object() {New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sLoggedUserId}, _
								 New Object() {"CreatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sLoggedUserId}, _
								 New String() {"FirstName", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards}, _
								 New String() {"LastName", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards}})

				Case "Campaign"
					' Campaigns are not filtered by user; any undeleted one is listed.
					sSql = "SELECT CampaignId  as Id, Name FROM Campaign With (Nolock) WHERE (UPPER(Name) like ? ESCAPE '|' ) AND Deleted = 0 order by name"

					objRs = oUtility.Execute(mCPCon.ADOConnectionString, sSql, _
							 New String() {"Name", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards})

				Case "Competitor"
					sSql = "SELECT CompetitorId  as Id, Name FROM Competitors With (Nolock) WHERE (UPPER(Name) like ? ESCAPE '|' ) AND Deleted = 0 order by name"

					objRs = oUtility.Execute(mCPCon.ADOConnectionString, sSql, _
							 New String() {"Name", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards})

				Case "Opportunity"
					' Opportunities where the user is a member, the creator, or the record is
					' available to all.
					sSql = "select o.OpportunityId  as Id,o.Name from opportunity o With (Nolock) where (o.OpportunityId in (" & _
						   "select om.OpportunityId from opportunitymembers om where om.resourceid = ?) or o.createdby = ? or AvailableToAll = 1) AND (UPPER(o.Name) like ? ESCAPE '|' ) and o.deleted =0" & _
						   " order by o.name"

					objRs = oUtility.Execute(mCPCon.ADOConnectionString, sSql, _
							 New Object() {New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sLoggedUserId}, _
								 New Object() {"CreatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sLoggedUserId}, _
								 New String() {"Name", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards}})

				Case "Engagement"
					' Engagements granted to the user, available to all, or created by the user,
					' limited to those whose MainEngagementId equals the fixed GUID text passed
					' last.
					sSql = "Select en.EngagementId  as Id, en.Name, en.AlternateName From Engagement en With (Nolock) Where (en.EngagementId In (Select ea.EngagementId From" & _
						   " EngagementAvailableTo ea With (Nolock) Where ea.ResourceId=?) or en.AvailableToAll=1 Or en.CreatedBy=?) AND (UPPER(en.Name) like ? ESCAPE '|'" & _
						   " OR UPPER(en.AlternateName) like ? ESCAPE '|' ) And en.deleted=0 AND EN.MainEngagementId=? Order By en.Name "

					objRs = oUtility.Execute(mCPCon.ADOConnectionString, sSql, _
							 New Object() {New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sLoggedUserId}, _
								 New Object() {"CreatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sLoggedUserId}, _
								 New String() {"Name", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards}, _
								 New String() {"AlternateName", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards}, _
								 New Object() {"EngId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, "{00000000-0000-0000-0000-000000000000}"}})


				Case "Resource"
					' Resources in any current membership of the workgroups
					' FT_GetAccessibleWorkGroups returns for the user, plus the user's own record.
					sSql = "select resourceid  as Id,name,alternatename from resources with (nolock) where resourceid in (select distinct resourceid from workgroupmember where historical=0 and workgroupid in" & _
						   " (select workgroupid from dbo.FT_GetAccessibleWorkGroups(?, 1, 0, 0, null))) AND" & _
						   " (UPPER(Name) like ? ESCAPE '|' OR UPPER(AlternateName) like ? ESCAPE '|' ) Union select resourceid,name,alternatename from Resources where ResourceId=?" & _
						   " AND (UPPER(Name) like ? ESCAPE '|' OR UPPER(AlternateName) like ? ESCAPE '|' ) order by name"

					objRs = oUtility.Execute(mCPCon.ADOConnectionString, sSql, _
							 New Object() {New Object() {"LoggedUserId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sLoggedUserId}, _
								 New String() {"Name", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards}, _
								 New String() {"AlternateName", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards}, _
								 New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sLoggedUserId}, _
								 New String() {"Name", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards}, _
								 New String() {"AlternateName", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards}})

				Case "Product"
					' Products are listed from ProductName, renamed to Name so the result has the
					' same columns as the other types.
					sSql = "SELECT ProductId  as Id,ProductName as Name FROM Product WITH (NOLOCK) WHERE (UPPER(ProductName) like ? ESCAPE '|' ) AND Deleted = 0 order by ProductName"

					objRs = oUtility.Execute(mCPCon.ADOConnectionString, sSql, _
							 New String() {"Name", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards})

				' The four scenario types share one query and differ only by the type code stored
				' in Scenario.
				Case "CandidateScenario", "RequestScenario", "ProjPortfolioScenario", "ResDemandScenario"
					If sRefType = "CandidateScenario" Then
						sScenarioType = "OPP"
					ElseIf sRefType = "RequestScenario" Then
						sScenarioType = "REQ"
					ElseIf sRefType = "ProjPortfolioScenario" Then
						sScenarioType = "RRJ"
					ElseIf sRefType = "ResDemandScenario" Then
						sScenarioType = "DEM"
					End If

					' sScenarioType is always one of the four constants set just above, as this
					' Case is reached only for those four names.
					sSql = "select ScenarioId  as Id, name from Scenario WITH (NOLOCK) where deleted=0 and type='" & sScenarioType & "' and UPPER(Name) like ? ESCAPE '|' order by Name"


					objRs = oUtility.Execute(mCPCon.ADOConnectionString, sSql, _
							 New String() {"Name", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards})

				Case "PortfolioItemMetrics"

					' The Id is the metric id and the portfolio item id, each cast to 36
					' characters and joined with ';'. Rows come from portfolios the user may view
					' directly or through a current workgroup, plus portfolios with no access
					' rows.
					sSql = "select distinct cast(i.metricid as char(36))+ ';' + cast(i.portfolioitemid as char(36)) as Id ,p.name || ' -- ' || pr.name || ' -- ' || m.name as name,i.Portfolioid" & _
						   " from portfolio p WITH (NOLOCK) join portfolioitemmetrics i WITH (NOLOCK) on p.portfolioid=i.portfolioid join project pr WITH (NOLOCK) on pr.projectid=i.portfolioitemid join" & _
						   " ipimetric m WITH (NOLOCK) on m.metricid=i.metricid where p.deleted=0 and UPPER(p.Name) like ? ESCAPE '|' and i.portfolioid in (select portfolioid from portfolioaccess" & _
						   " WITH (NOLOCK) where useraccessid =? and upper(PortfolioAccessType)='RES' and upper(Accesslevel)='V' union select portfolioid from portfolioaccess WITH (NOLOCK) where" & _
						   " useraccessid in (Select workgroupid from WorkgroupMember WITH (NOLOCK) where resourceid=? and historical=0) and Upper(PortfolioAccessType)='WG' and upper(Accesslevel)='V')" & _
						   " union select distinct cast(i.metricid as char(36))+ ';' + cast(i.portfolioitemid as char(36)) , p.name || ' -- ' || pr.name || ' -- ' || m.name as name,i.Portfolioid" & _
						   " from portfolio p WITH (NOLOCK) join portfolioitemmetrics i WITH (NOLOCK) on p.portfolioid=i.portfolioid join project pr WITH (NOLOCK) on pr.projectid=i.portfolioitemid join" & _
						   " ipimetric m WITH (NOLOCK) on m.metricid=i.metricid where p.deleted=0 and UPPER(p.Name) like ? ESCAPE '|' and NOT EXISTS(select * from portfolioaccess WITH (NOLOCK) where" & _
						   " portfolioid=i.portfolioid) group by i.Portfolioid,i.portfolioitemid,i.metricid,p.name,pr.name,m.name order by name"

					objRs = oUtility.Execute(mCPCon.ADOConnectionString, sSql, _
							 New Object() {New String() {"p1", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(Len(sSearchWildcards)), sSearchWildcards}, _
								 New Object() {"id", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sLoggedUserId}, _
								 New Object() {"id", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sLoggedUserId}, _
								 New String() {"p1", CStr(ADODB.DataTypeEnum.adVarWChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(sSearchWildcards.Length), sSearchWildcards}})

			End Select

			' A Nothing result is recorded as -10 and the empty DataSet is returned.
			If objRs Is Nothing Then
				myCPE.SetError(-10, "", False, "")
			Else
				dsDataSet = COMUtility.Recordset2DataSet(objRs, "NewTable")
			End If


		Catch ex As Exception

			myCPE.CopyError(ex, True)

		Finally

			mCPEx.CopyError(myCPE, False)
			mCPEx.WriteLogs(False)

		End Try

myExit:

		Return dsDataSet

	End Function

	''' <summary>
	''' Lists the preferred resources of sResourceId that are not deleted and have a current
	''' workgroup membership, ordered by name.
	''' </summary>
	Public Function GetResourcesForKM(ByVal sResourceId As String) As DataSet
		Dim objRS As New ADODB.Recordset
		Dim sSQL As String = ""
		Dim ds As New DataSet
		Dim sf As New System.Diagnostics.StackFrame
		Dim myCPE As ApiException = mCPEx.Clone()

		Try
			mCPEx.SetSource(sf)
			sf = Nothing

			' The id is checked for length before the connection, so an empty id gives -7 even
			' with no connection; returning from inside the Try still runs Finally.
			If sResourceId.Length = 0 Then
				myCPE.SetError(-7, "", True, "")
				Return ds
			End If

			If (mCPCon.ValidateConnection() <> CPErrors.SUCCESS) Then
				myCPE.SetError(CPERR_CONNECTION_NOT_VALID, "", True, "")
				Return ds
			End If

			If Not COMUtility.IsValidId(sResourceId, False) Then
				myCPE.SetError(-7, "", True, "")
				Return ds
			End If

			' The WorkgroupMember join can produce one row per current membership of the same
			' resource.
			sSQL = "SELECT r.Name, r.ResourceId, r.AlternateName" & _
				   " FROM Resources r WITH (NOLOCK) INNER JOIN PreferredResource pr WITH (NOLOCK) ON " & _
				   " r.ResourceId = pr.PResourceId INNER JOIN WorkgroupMember WITH (NOLOCK) ON " & _
				   " r.ResourceId = WorkgroupMember.ResourceId " & _
				   " WHERE (pr.ResourceId = ?) AND (r.Deleted = 0) AND (WorkgroupMember.Historical = 0) " & _
				   " ORDER BY r.Name"

			objRS = oUtility.Execute(mCPCon.ADOConnectionString, sSQL,
									 {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sResourceId})

			If objRS Is Nothing Then
				myCPE.SetError(-10, "", True, "")
			Else
				ds = COMUtility.Recordset2DataSet(objRS, "NewTable")
			End If

		Catch ex As Exception

			myCPE.CopyError(ex, True)

		Finally

			mCPEx.CopyError(myCPE, False)
			mCPEx.WriteLogs(False)

		End Try

		Return ds
	End Function


	''' <summary>
	''' Lists the workgroups in which sResourceId has a current, non-historical membership, as
	''' workgroupid and name.
	''' </summary>
	Public Function GetWorkgroupForKM(ByVal sResourceId As String) As DataSet
		Dim objRS As New ADODB.Recordset
		Dim sSQL As String = ""
		Dim ds As New DataSet
		Dim sf As New System.Diagnostics.StackFrame
		Dim myCPE As ApiException = mCPEx.Clone()

		Try
			mCPEx.SetSource(sf)
			sf = Nothing

			If sResourceId.Length = 0 OrElse Not COMUtility.IsValidId(sResourceId, True) Then
				myCPE.SetError(-7, "", True, "")
				Return ds
			End If

			If (mCPCon.ValidateConnection() <> CPErrors.SUCCESS) Then
				myCPE.SetError(CPERR_CONNECTION_NOT_VALID, "", True, "")
				Return ds
			End If

			' historical=0 leaves out past memberships.
			sSQL = "select w.workgroupid,w.name from WorkgroupMember wm WITH (NOLOCK) INNER JOIN workgroup w WITH (NOLOCK) ON wm.workgroupid=w.workgroupid" & _
				   " WHERE wm.resourceid=? and historical=0 "

			objRS = oUtility.Execute(mCPCon.ADOConnectionString, sSQL,
									 {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sResourceId})

			If objRS Is Nothing Then
				myCPE.SetError(-10, "", True, "")
			Else
				ds = COMUtility.Recordset2DataSet(objRS, "NewTable")
			End If

		Catch ex As Exception

			myCPE.CopyError(ex, True)

		Finally

			mCPEx.CopyError(myCPE, False)
			mCPEx.WriteLogs(False)

		End Try

		Return ds
	End Function


	''' <summary>
	''' Resets this instance: new error object, all string fields set to "", and the list of
	''' accepted reference tables. Dates, booleans, counts and arrays keep their type defaults.
	''' </summary>
	Protected Overrides Sub initial()
		' A fresh ApiException here means errors from one instance are not shared with another.
		mCPEx = New ApiException

		msAttachmentId = ""
		msReferenceTable = ""
		msReferenceId = ""

		msTitle = ""
		msFileDescription = ""
		msDescription = ""
		msWebLink = ""
		msResourceId = ""
		msCampaignCategoryId = ""
		msCustomerid = ""
		msProductCategoryId = ""
		msEngagementId = ""
		msProjectId = ""

		msPassword = ""
		msCategory = ""
		msSubCategory = ""
		msKeywords = ""
		msSortOrder = ""
		msFileName = ""

		msCreatedBy = ""
		msUpdatedBy = ""
		msFileExtension = ""

		msKMCode1 = ""
		msKMCode2 = ""
		msKMCode3 = ""
		msKMText1 = ""
		msKMText2 = ""
		msKMText3 = ""
		msAlbezoLink = ""
		msAuthor = ""

		mCheckedOutBy = ""
		mComment = ""

		' ValidateKMData accepts exactly these 19 names, ignoring case; it is wider than
		' FormatCPLink's 15 names and GetCPLinkList's types, so "Request" is accepted but has no
		' link text.
		mVarRefTableList = New String() {"Campaign", "CandidateScenario", "Competitor", "Contact", "Customer", _
										 "Engagement", "Opportunity", "PortfolioItemMetrics", "Product", "Project", _
										 "ProjPortfolioScenario", "Request", "RequestScenario", "ResDemandScenario", "Resource", "ResourceRequest", _
										 "RollupPortfolioItemMetrics", "Task", "WFStep"}


	End Sub


	''' <summary>
	''' Builds the code or text field table for a resource: reads its workgroups and language, asks
	''' the legacy component which fields are unused and which mandatory, reads captions, then adds
	''' one column per used field, in order 1, 2, 3. sType "Code" gives code fields with value
	''' lists; any other value gives text fields.
	''' </summary>
	Private Function GetCodeTextFields(ByVal sResourceId As String, ByVal sType As String) As Object(,)

		Dim objTempRS As New ADODB.Recordset
		Dim sGlobalWorkgroupId As String = ""
		Dim sWorkgroupId As String = ""
		Dim sCode1 As String = ""
		Dim sCode2 As String = ""
		Dim sCode3 As String = ""
		Dim sLanguage As String = ""
		Dim sText1 As String = ""
		Dim sText2 As String = ""
		Dim sText3 As String = ""
		' This local array hides the field of the same name; only the "Code" branch copies it back
		' into the field.
		Dim mvarCodeList(0, 0) As Object

		Dim mvarCodeTextArray(0) As Object
		Dim arCodeTextItemValue(1) As String
		Dim sCodeTextItemDescription As String = ""
		Dim dCode1, dCode2, dCode3, dText1, dText2, dText3 As Boolean
		Dim bCode1Mandatory, bCode2Mandatory, bCode3Mandatory, bText1Mandatory, bText2Mandatory, bText3Mandatory As Boolean
		Dim iCount As Short
		Dim bFirstTime As Boolean
		Dim sf As New System.Diagnostics.StackFrame
		Dim myCPE As ApiException = mCPEx.Clone()

		Try
			mCPEx.SetSource(sf)
			sf = Nothing

			If (mCPCon.ValidateConnection() <> CPErrors.SUCCESS) Then
				myCPE.SetError(CPERR_CONNECTION_NOT_VALID, "", True, "")
				GoTo myExit
			End If

			' An empty or invalid resource id gives -7 and a single empty column.
			If sResourceId.Length = 0 OrElse Not COMUtility.IsValidId(sResourceId, True) Then
				myCPE.SetError(-7, "", True, "")
				GoTo myExit
			End If

			' GetResourceInformation supplies the global workgroup, workgroup and language used
			' for every later call.
			objTempRS = oUtility.ExecuteSP(mCPCon.ADOConnectionString, "GetResourceInformation", New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sResourceId})

			' A resource with no information row gives -10.
			If objTempRS Is Nothing OrElse objTempRS.RecordCount = 0 Then
				myCPE.SetError(-10, "", False, "")
				GoTo myExit
			End If

			If Not objTempRS.EOF Then
				' The three values are converted to strings on assignment.
				sGlobalWorkgroupId = objTempRS.Fields("GlobalWorkgroupId").Value
				sWorkgroupId = objTempRS.Fields("WorkgroupId").Value
				sLanguage = objTempRS.Fields("dbLanguage").Value
			End If


			Dim oKM As LegacyInterface.KnowledgeManagement.KnowledgeManagement

			oKM = New LegacyInterface.KnowledgeManagement.KnowledgeManagement

			' The six flags come back ByRef; True marks a field as unused, so it gets no column.
			oKM.IsKMUnUsed(mCPCon.ADOConnectionString, sLanguage, dCode1, dCode2, dCode3, dText1, dText2, dText3)
			' Mandatory flags go to row 3 of each column, where ValidateKMData reads them.
			oKM.IsKMMandatory(mCPCon.ADOConnectionString, sLanguage, bCode1Mandatory, bCode2Mandatory, bCode3Mandatory, bText1Mandatory, bText2Mandatory, bText3Mandatory)

			' Captions are looked up for the "KM" item prefix in the resource's language.
			Call GetKMCodeTextCaptions("KM", sLanguage, sCode1, sCode2, sCode3, sText1, sText2, sText3)

			' The table starts with one empty column; bFirstTime lets the first used field fill it
			' instead of adding a second.
			ReDim mvarCodeList(3, 0)
			bFirstTime = True

			' For example, with KMCode1 unused and the other two used, column 0 is KMCode2 and
			' column 1 is KMCode3; with all three unused the single column stays empty, which is
			' why ValidateKMData skips columns whose name is Nothing.
			If sType = "Code" Then

				If Not dCode1 Then
					If Not bFirstTime Then
						ReDim Preserve mvarCodeList(3, UBound(mvarCodeList, 2) + 1)
					Else
						bFirstTime = False
					End If

					' Rows are name, caption, value list (filled below) and mandatory flag, always
					' written into the last column.
					mvarCodeList.SetValue("KMCode1", 0, UBound(mvarCodeList, 2))
					mvarCodeList.SetValue(sCode1, 1, UBound(mvarCodeList, 2))
					mvarCodeList.SetValue("", 2, UBound(mvarCodeList, 2))
					mvarCodeList.SetValue(bCode1Mandatory, 3, UBound(mvarCodeList, 2))


					' PopulateKMCode returns the allowed values for this code in the resource's
					' workgroups, one row per value.
					objTempRS = GetCodeDetails("KMCode1", sGlobalWorkgroupId, sWorkgroupId)
					' Each code starts with a one-slot list; the first value replaces the ""
					' placeholder.
					ReDim mvarCodeTextArray(0)
					mvarCodeTextArray.SetValue("", 0)
					sCodeTextItemDescription = ""
					If objTempRS IsNot Nothing Then
						Do While Not objTempRS.EOF

							ReDim arCodeTextItemValue(1)
							arCodeTextItemValue(0) = objTempRS.Fields("Description").Value
							arCodeTextItemValue(1) = objTempRS.Fields("Code").Value

							' The first row sets the marker and fills slot 0; later rows append
							' one slot each, so three rows give three {Description, Code} pairs.
							If sCodeTextItemDescription = "" Then
								sCodeTextItemDescription = "KMCode1"
								mvarCodeTextArray.SetValue(arCodeTextItemValue, 0)
							ElseIf sCodeTextItemDescription = "KMCode1" Then
								ReDim Preserve mvarCodeTextArray(UBound(mvarCodeTextArray) + 1)
								mvarCodeTextArray.SetValue(arCodeTextItemValue, UBound(mvarCodeTextArray))
							Else
								For iCount = 0 To UBound(mvarCodeList, 2)
									If mvarCodeList.GetValue(0, iCount) = sCodeTextItemDescription Then
										mvarCodeList.SetValue(mvarCodeTextArray, 2, iCount)
										Exit For
									End If
								Next
								sCodeTextItemDescription = "KMCode1"
								mvarCodeTextArray.SetValue(arCodeTextItemValue, 0)
							End If
							objTempRS.MoveNext()
						Loop

						' The list goes into row 2 of the column named by the marker; with no rows
						' the marker stays "", no column matches, and row 2 keeps "".
						For iCount = 0 To UBound(mvarCodeList, 2)
							If mvarCodeList.GetValue(0, iCount) = sCodeTextItemDescription Then
								mvarCodeList.SetValue(mvarCodeTextArray, 2, iCount)
								Exit For
							End If
						Next

					Else
						' No value list for KMCode1 gives -1 and returns the table built so far,
						' without KMCode2 or KMCode3.
						myCPE.SetError(-1, "", True, "")
						GoTo myExit
					End If

				End If

				If Not dCode2 Then
					If Not bFirstTime Then
						ReDim Preserve mvarCodeList(3, UBound(mvarCodeList, 2) + 1)
					Else
						bFirstTime = False
					End If

					mvarCodeList.SetValue("KMCode2", 0, UBound(mvarCodeList, 2))
					mvarCodeList.SetValue(sCode2, 1, UBound(mvarCodeList, 2))
					mvarCodeList.SetValue("", 2, UBound(mvarCodeList, 2))
					mvarCodeList.SetValue(bCode2Mandatory, 3, UBound(mvarCodeList, 2))


					' KMCode2 is built the same way as KMCode1.
					objTempRS = GetCodeDetails("KMCode2", sGlobalWorkgroupId, sWorkgroupId)
					ReDim mvarCodeTextArray(0)
					mvarCodeTextArray.SetValue("", 0)
					sCodeTextItemDescription = ""
					If objTempRS IsNot Nothing Then

						Do While Not objTempRS.EOF

							ReDim arCodeTextItemValue(1)
							arCodeTextItemValue(0) = objTempRS.Fields("Description").Value
							arCodeTextItemValue(1) = objTempRS.Fields("Code").Value


							If sCodeTextItemDescription = "" Then
								sCodeTextItemDescription = "KMCode2"
								mvarCodeTextArray.SetValue(arCodeTextItemValue, 0)
							ElseIf sCodeTextItemDescription = "KMCode2" Then

								ReDim Preserve mvarCodeTextArray(UBound(mvarCodeTextArray) + 1)
								mvarCodeTextArray.SetValue(arCodeTextItemValue, UBound(mvarCodeTextArray))
							Else
								For iCount = 0 To UBound(mvarCodeList, 2)
									If mvarCodeList(0, iCount).ToString = sCodeTextItemDescription Then
										mvarCodeList.SetValue(mvarCodeTextArray, 2, iCount)
										Exit For
									End If
								Next
								sCodeTextItemDescription = "KMCode2"
								mvarCodeTextArray.SetValue(arCodeTextItemValue, 0)
							End If
							objTempRS.MoveNext()
						Loop

						For iCount = 0 To UBound(mvarCodeList, 2)
							If mvarCodeList(0, iCount).ToString = sCodeTextItemDescription Then
								mvarCodeList.SetValue(mvarCodeTextArray, 2, iCount)
								Exit For
							End If
						Next
					Else
						' Unlike KMCode1, a missing value list here leaves without recording an
						' error.
						GoTo myExit
					End If

				End If

				If Not dCode3 Then
					If Not bFirstTime Then
						ReDim Preserve mvarCodeList(3, UBound(mvarCodeList, 2) + 1)
					Else
						bFirstTime = False
					End If

					mvarCodeList.SetValue("KMCode3", 0, UBound(mvarCodeList, 2))
					mvarCodeList.SetValue(sCode3, 1, UBound(mvarCodeList, 2))
					mvarCodeList.SetValue("", 2, UBound(mvarCodeList, 2))
					mvarCodeList.SetValue(bCode3Mandatory, 3, UBound(mvarCodeList, 2))

					' KMCode3 follows the same steps, copying Description and Code with SetValue.
					objTempRS = GetCodeDetails("KMCode3", sGlobalWorkgroupId, sWorkgroupId)
					ReDim mvarCodeTextArray(0)
					mvarCodeTextArray.SetValue("", 0)
					sCodeTextItemDescription = ""
					If objTempRS IsNot Nothing Then
						Do While Not objTempRS.EOF

							ReDim arCodeTextItemValue(1)
							arCodeTextItemValue.SetValue((objTempRS.Fields("Description").Value), 0)
							arCodeTextItemValue.SetValue((objTempRS.Fields("Code").Value), 1)

							If sCodeTextItemDescription = "" Then
								sCodeTextItemDescription = "KMCode3"
								mvarCodeTextArray.SetValue(arCodeTextItemValue, 0)
							ElseIf sCodeTextItemDescription = "KMCode3" Then
								ReDim Preserve mvarCodeTextArray(UBound(mvarCodeTextArray) + 1)
								mvarCodeTextArray.SetValue(arCodeTextItemValue, UBound(mvarCodeTextArray))
							Else
								For iCount = 0 To UBound(mvarCodeList, 2)
									If mvarCodeList.GetValue(0, iCount) = sCodeTextItemDescription Then
										mvarCodeList.SetValue(mvarCodeTextArray, 2, iCount)
										Exit For
									End If
								Next
								sCodeTextItemDescription = "KMCode3"
								mvarCodeTextArray.SetValue(arCodeTextItemValue, 0)
							End If
							objTempRS.MoveNext()
						Loop

						For iCount = 0 To UBound(mvarCodeList, 2)
							If mvarCodeList.GetValue(0, iCount) = sCodeTextItemDescription Then
								mvarCodeList.SetValue(mvarCodeTextArray, 2, iCount)
								Exit For
							End If
						Next
					Else
						GoTo myExit
					End If

				End If
				' The finished code table is also kept on this instance.
				Me.mvarCodeList = mvarCodeList
			Else
				' Text fields get only name, caption, "" and the mandatory flag, as they have no
				' value lists.
				If Not dText1 Then
					If Not bFirstTime Then
						ReDim Preserve mvarCodeList(3, UBound(mvarCodeList, 2) + 1)
					Else
						bFirstTime = False
					End If

					mvarCodeList.SetValue("KMText1", 0, UBound(mvarCodeList, 2))
					mvarCodeList.SetValue(sText1, 1, UBound(mvarCodeList, 2))
					mvarCodeList.SetValue("", 2, UBound(mvarCodeList, 2))
					mvarCodeList.SetValue(bText1Mandatory, 3, UBound(mvarCodeList, 2))

				End If

				If Not dText2 Then
					If Not bFirstTime Then
						ReDim Preserve mvarCodeList(3, UBound(mvarCodeList, 2) + 1)
					Else
						bFirstTime = False
					End If

					mvarCodeList.SetValue("KMText2", 0, UBound(mvarCodeList, 2))
					mvarCodeList.SetValue(sText2, 1, UBound(mvarCodeList, 2))
					mvarCodeList.SetValue("", 2, UBound(mvarCodeList, 2))
					mvarCodeList.SetValue(bText2Mandatory, 3, UBound(mvarCodeList, 2))
				End If

				If Not dText3 Then
					If Not bFirstTime Then
						ReDim Preserve mvarCodeList(3, UBound(mvarCodeList, 2) + 1)
					Else
						bFirstTime = False
					End If

					mvarCodeList.SetValue("KMText3", 0, UBound(mvarCodeList, 2))
					mvarCodeList.SetValue(sText3, 1, UBound(mvarCodeList, 2))
					mvarCodeList.SetValue("", 2, UBound(mvarCodeList, 2))
					mvarCodeList.SetValue(bText3Mandatory, 3, UBound(mvarCodeList, 2))
				End If

			End If

		Catch ex As Exception

			myCPE.CopyError(ex, True)

		Finally

			mCPEx.CopyError(myCPE, False)
			mCPEx.WriteLogs(False)

		End Try

myExit:

		Return mvarCodeList

	End Function


	''' <summary>
	''' Returns the rows PopulateKMCode gives for one code field name and the two workgroup ids; -10
	''' is recorded when that is Nothing.
	''' </summary>
	Private Function GetCodeDetails(ByVal LoadEntity As String, ByVal sGlobalWorkgroupId As String, ByVal sWorkgroupId As String) As ADODB.Recordset

		Dim moRs As New ADODB.Recordset
		Dim sf As New System.Diagnostics.StackFrame
		Dim myCPE As ApiException = mCPEx.Clone()

		Try
			mCPEx.SetSource(sf)
			sf = Nothing

			If (mCPCon.ValidateConnection() <> CPErrors.SUCCESS) Then
				myCPE.SetError(CPERR_CONNECTION_NOT_VALID, "", True, "")
				GoTo myExit
			End If

			' A new legacy component object is created for each call.
			moRs = (New LegacyInterface.KnowledgeManagement.KnowledgeManagement()).PopulateKMCode(mCPCon.ADOConnectionString, LoadEntity, sGlobalWorkgroupId, sWorkgroupId)

			If moRs Is Nothing Then
				myCPE.SetError(-10, "", False, "")
			End If

		Catch ex As Exception

			myCPE.CopyError(ex, True)

		Finally

			mCPEx.CopyError(myCPE, False)
			mCPEx.WriteLogs(False)

		End Try

myExit:

		Return moRs

	End Function

	''' <summary>
	''' Fills the six caption arguments from MTS_GetCodeTextCaptions for the given language and item
	''' prefix; any caption not in the result keeps the value the caller passed in.
	''' </summary>
	Private Function GetKMCodeTextCaptions(ByVal sType As String, ByVal sLanguage As String, _
										   ByRef sCode1Caption As String, ByRef sCode2Caption As String, ByRef sCode3Caption As String, _
										   ByRef sText1Caption As String, ByRef sText2Caption As String, ByRef sText3Caption As String) As Integer

		Dim objRS As ADODB.Recordset
		Dim sCaption As String = ""
		Dim nResult As Integer
		Dim sf As New System.Diagnostics.StackFrame
		Dim myCPE As ApiException = mCPEx.Clone()

		Try
			mCPEx.SetSource(sf)
			sf = Nothing

			If (mCPCon.ValidateConnection() <> CPErrors.SUCCESS) Then
				myCPE.SetError(CPERR_CONNECTION_NOT_VALID, "", True, "")
				GoTo myExit
			End If

			' Language is declared with size 3 and the type with size 15, and the flag argument is
			' sent as the text "0".
			objRS = oUtility.ExecuteSP(mCPCon.ADOConnectionString, "MTS_GetCodeTextCaptions", New Object() {New String() {"Language", CStr(ADODB.DataTypeEnum.adVarChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(3), sLanguage}, _
																											 New String() {"Type", CStr(ADODB.DataTypeEnum.adVarChar), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(15), sType}, _
																											 New String() {"ITDFlag", CStr(ADODB.DataTypeEnum.adBoolean), CStr(ADODB.ParameterDirectionEnum.adParamInput), Nothing, CStr(0)}})


			' A Nothing result gives -1 and an empty one -10; the caller ignores the return value,
			' so these reach it only through mCPEx.
			If objRS Is Nothing Then
				nResult = -1
				myCPE.SetError(nResult, "", True, "")
			ElseIf objRS.RecordCount = 0 Then
				nResult = -10
				myCPE.SetError(nResult, "", True, "")
			End If

			If Not objRS.EOF Then
				Do While Not objRS.EOF
					' Appending "" turns a DBNull caption or item into an empty string.
					sCaption = objRS.Fields("caption").Value & ""
					Dim o = objRS.Fields("Item").Value & ""
					' Items are matched by prefix plus name: with sType "KM", an item "KMText2"
					' sets sText2Caption and an item outside the six names is ignored.
					If o = sType & "Code1" Then
						sCode1Caption = sCaption
					ElseIf o = sType & "Code2" Then
						sCode2Caption = sCaption
					ElseIf o = sType & "Code3" Then
						sCode3Caption = sCaption
					ElseIf o = sType & "Text1" Then
						sText1Caption = sCaption
					ElseIf o = sType & "Text2" Then
						sText2Caption = sCaption
					ElseIf o = sType & "Text3" Then
						sText3Caption = sCaption
					End If

					objRS.MoveNext()
				Loop
			End If

		Catch ex As Exception

			myCPE.CopyError(ex, True)

		Finally

			mCPEx.CopyError(myCPE, False)
			mCPEx.WriteLogs(False)

		End Try

myExit:

		Return nResult

	End Function


	''' <summary>
	''' Builds the text shown as AlbezoLink. It is the matched table name, followed by ":" and
	''' the record's name when the record is found; for example, name Alpha and alternate name
	''' Beta in Project give "Project:Alpha-Beta". Returns "" when the table is blank or the id
	''' fails IsValidId, and the bare table name when no record is found.
	''' </summary>
	Private Function FormatCPLink(ByVal sReferenceTable As String, ByVal sReferenceId As String) As String

		Dim sCPLink As String = ""
		Dim mvarRefTableList(15) As String
		Dim sRefTable As String = ""
		Dim iCount As Short
		Dim rsCPLINK As New ADODB.Recordset
		Dim sName As String
		Dim sAltName As String
		Dim sf As New System.Diagnostics.StackFrame
		Dim myCPE As ApiException = mCPEx.Clone()

		Try
			mCPEx.SetSource(sf)
			sf = Nothing

			If (mCPCon.ValidateConnection() <> CPErrors.SUCCESS) Then
				myCPE.SetError(CPERR_CONNECTION_NOT_VALID, "", False, "")
				GoTo myExit
			End If

			' A blank table or an invalid id returns "" without a lookup.
			If Len(sReferenceTable) = 0 Or Not COMUtility.IsValidId(sReferenceId, True) Then
				GoTo myExit
			End If

			' Slots 0 to 14 hold the names; the order matters because the first contained name
			' wins.
			mvarRefTableList.SetValue("Project", 0)
			mvarRefTableList.SetValue("Task", 1)
			mvarRefTableList.SetValue("Customer", 2)
			mvarRefTableList.SetValue("Contact", 3)
			mvarRefTableList.SetValue("Campaign", 4)
			mvarRefTableList.SetValue("Competitor", 5)
			mvarRefTableList.SetValue("Opportunity", 6)
			mvarRefTableList.SetValue("Engagement", 7)
			mvarRefTableList.SetValue("Resource", 8)
			mvarRefTableList.SetValue("Product", 9)
			mvarRefTableList.SetValue("PortfolioItemMetrics", 10)
			mvarRefTableList.SetValue("RequestScenario", 11)
			mvarRefTableList.SetValue("ProjPortfolioScenario", 12)
			mvarRefTableList.SetValue("ResDemandScenario", 13)
			mvarRefTableList.SetValue("CandidateScenario", 14)

			' Matching is by containment ignoring case, not equality: "ResourceRequest" contains
			' "Resource", so it is looked up in Resources, and "RollupPortfolioItemMetrics"
			' matches "PortfolioItemMetrics".
			For iCount = 0 To 14
				If InStr(1, sReferenceTable, mvarRefTableList.GetValue(iCount).ToString(), CompareMethod.Text) > 0 Then
					sRefTable = mvarRefTableList.GetValue(iCount).ToString()
					Exit For
				End If
			Next

			' Each case reads the record's name, and where the table has one, its alternate name
			' joined by ConCat.
			Select Case sRefTable
				Case "Project"
					rsCPLINK = oUtility.Execute( _
						mCPCon.ADOConnectionString, _
						"SELECT Name, AlternateName FROM Project WITH (NOLOCK) WHERE ProjectId=?", _
						{"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sReferenceId})

					' An exception in a lookup goes to the Catch, and the bare table name found so
					' far is returned.
					If Not rsCPLINK.EOF Then
						sName = rsCPLINK.Fields("Name").Value.ToString()
						sAltName = rsCPLINK.Fields("AlternateName").Value.ToString()

						sCPLink = ConCat(sName, sAltName)
					Else
						sCPLink = ""
					End If
				Case "Task"
					rsCPLINK = oUtility.Execute( _
						mCPCon.ADOConnectionString, _
						"SELECT Name FROM Tasks WITH (NOLOCK) WHERE TaskId=?", _
						{"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sReferenceId})

					If Not rsCPLINK.EOF Then
						sName = rsCPLINK.Fields("Name").Value.ToString()
						sCPLink = sName
					Else
						sCPLink = ""
					End If
				Case "Customer"
					rsCPLINK = oUtility.Execute( _
						mCPCon.ADOConnectionString, _
						"SELECT Name, AlternateName FROM Customer WITH (NOLOCK) WHERE CustomerId=?", _
						{"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sReferenceId})

					If Not rsCPLINK.EOF Then
						sName = rsCPLINK.Fields("Name").Value.ToString()
						sAltName = rsCPLINK.Fields("AlternateName").Value.ToString()

						sCPLink = ConCat(sName, sAltName)
					Else
						sCPLink = ""
					End If

				Case "Contact"

					rsCPLINK = oUtility.Execute( _
						mCPCon.ADOConnectionString, _
						"SELECT Name FROM Contact WITH (NOLOCK) WHERE ContactId=?", _
						{"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sReferenceId})

					If Not rsCPLINK.EOF Then
						sName = rsCPLINK.Fields("Name").Value.ToString()
						sCPLink = sName
					Else
						sCPLink = ""
					End If

				Case "Campaign"

					rsCPLINK = oUtility.Execute( _
						mCPCon.ADOConnectionString, _
						"SELECT Name FROM Campaign WITH (NOLOCK) WHERE CampaignId=?", _
						{"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sReferenceId})

					If Not rsCPLINK.EOF Then
						sName = rsCPLINK.Fields("Name").Value.ToString()
						sCPLink = sName
					Else
						sCPLink = ""
					End If

				Case "Competitor"

					rsCPLINK = oUtility.Execute( _
						mCPCon.ADOConnectionString, _
						"SELECT Name FROM Competitors WITH (NOLOCK) WHERE CompetitorId=?", _
						{"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sReferenceId})

					If Not rsCPLINK.EOF Then
						sName = rsCPLINK.Fields("Name").Value.ToString()
						sCPLink = sName
					Else
						sCPLink = ""
					End If

				Case "Opportunity"

					rsCPLINK = oUtility.Execute( _
						mCPCon.ADOConnectionString, _
						"SELECT Name, AlternateName FROM Opportunity WITH (NOLOCK) WHERE OpportunityId=?", _
						{"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sReferenceId})

					If Not rsCPLINK.EOF Then
						sName = rsCPLINK.Fields("Name").Value.ToString()
						sAltName = rsCPLINK.Fields("AlternateName").Value.ToString()

						sCPLink = ConCat(sName, sAltName)
					Else
						sCPLink = ""
					End If
				Case "Engagement"
					rsCPLINK = oUtility.Execute( _
						mCPCon.ADOConnectionString, _
						"SELECT Name, AlternateName FROM Engagement WITH (NOLOCK) WHERE EngagementId=?", _
						{"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sReferenceId})

					If Not rsCPLINK.EOF Then
						sName = rsCPLINK.Fields("Name").Value.ToString()
						sAltName = rsCPLINK.Fields("AlternateName").Value.ToString()

						sCPLink = ConCat(sName, sAltName)
					Else
						sCPLink = ""
					End If

				Case "Resource"

					rsCPLINK = oUtility.Execute( _
						mCPCon.ADOConnectionString, _
						"SELECT Name, AlternateName FROM Resources WITH (NOLOCK) WHERE ResourceId=?", _
						{"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sReferenceId})

					If Not rsCPLINK.EOF Then
						sName = rsCPLINK.Fields("Name").Value.ToString()
						sAltName = rsCPLINK.Fields("AlternateName").Value.ToString()
						sCPLink = ConCat(sName, sAltName)
					Else
						sCPLink = ""
					End If

				Case "Product"

					rsCPLINK = oUtility.Execute( _
						mCPCon.ADOConnectionString, _
						"SELECT ProductName FROM Product WITH (NOLOCK) WHERE ProductId=?", _
						{"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sReferenceId})

					If Not rsCPLINK.EOF Then
						sName = rsCPLINK.Fields("ProductName").Value.ToString()
						sCPLink = sName
					Else
						sCPLink = ""
					End If

				Case "RequestScenario", "ProjPortfolioScenario", "ResDemandScenario", "CandidateScenario"

					rsCPLINK = oUtility.Execute( _
						mCPCon.ADOConnectionString, _
						"SELECT Name FROM Scenario WITH (NOLOCK) WHERE Deleted = 0 AND ScenarioId=?", _
						{"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sReferenceId})

					If Not rsCPLINK.EOF Then
						sName = rsCPLINK.Fields("Name").Value.ToString()
						sCPLink = sName
					Else
						sCPLink = ""
					End If

				' Metrics have no lookup, so this type always yields the bare table name.
				Case "PortfolioItemMetrics"

			End Select

			If sCPLink <> "" Then
				sRefTable = sRefTable & ":" & sCPLink
			End If

		Catch ex As Exception

			myCPE.CopyError(ex, True)

		Finally

			mCPEx.CopyError(myCPE, False)
			mCPEx.WriteLogs(False)

		End Try

myExit:

		' The table name, joined to the record name when one was found.
		Return sRefTable

	End Function

	''' <summary>
	''' Rebuilds both access lists of sKMId from oKM: removes every view grant and re-adds one per
	''' AllowView entry, then does the same for edit grants. An id found in Resources is stored as
	''' "RES", any other id as "WG".
	''' </summary>
	Private Function UpdateAccessList(ByRef oKM As ApiKnowledgeManagement, ByVal sKMId As String) As Integer

		Dim objTempRS As New ADODB.Recordset
		Dim objKMAccess As LegacyInterface.KnowledgeManagement.Access
		Dim nResult As Integer
		Dim iCount As Short
		Dim sf As New System.Diagnostics.StackFrame
		Dim myCPE As ApiException = mCPEx.Clone()


		Try
			mCPEx.SetSource(sf)
			sf = Nothing

			If (mCPCon.ValidateConnection() <> CPErrors.SUCCESS) Then
				myCPE.SetError(CPERR_CONNECTION_NOT_VALID, "", True, "")
				GoTo myExit
			End If

			If sKMId.Length = 0 Then
				myCPE.SetError(-7, "", True, "")
				GoTo myExit
			End If

			objKMAccess = New LegacyInterface.KnowledgeManagement.Access()

			'DELETE ALL ACCESS TO AVAILABLE
			nResult = objKMAccess.RemoveAccess(mCPCon.ADOConnectionString, sKMId, "")

			' With a count of 0 the view grants stay removed and none are added, so an item sent
			' with no view list loses all its view grants.
			With oKM

				If .AllowViewCount > 0 Then

					For iCount = 0 To .AllowViewCount - 1
						' A lookup per id decides the grant type; an id that matches no resource,
						' such as a workgroup id, is saved as "WG".
						If Not oUtility.Execute( _
								mCPCon.ADOConnectionString, _
								"Select name from Resources WITH (NOLOCK) where Resourceid=?", _
								New String() {"rId", CStr(ADODB.DataTypeEnum.adGUID), CStr(ADODB.ParameterDirectionEnum.adParamInput), CStr(0), .AllowView(iCount)}).EOF Then
							objKMAccess.AddAccess(mCPCon.ADOConnectionString, sKMId, .AllowView(iCount), "RES")
						Else
							objKMAccess.AddAccess(mCPCon.ADOConnectionString, sKMId, .AllowView(iCount), "WG")
						End If
					Next

				End If


				'DELETE ALL ALLOW EDIT TO USERS AND RECREATE NEW ENTRIES
				nResult = objKMAccess.RemoveAllowEditTo(mCPCon.ADOConnectionString, sKMId, "")
				' Edit grants are rebuilt only after the view loop finishes; an exception there,
				' such as a count above the array size, skips this part.
				If .AllowEditCount > 0 Then
					For iCount = 0 To .AllowEditCount - 1
						If Not oUtility.Execute( _
								mCPCon.ADOConnectionString, _
								"Select name from Resources WITH (NOLOCK) where Resourceid=?", _
								New Object() {"rId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, .AllowEdit(iCount)}).EOF Then
							objKMAccess.AddAllowEditTo(mCPCon.ADOConnectionString, sKMId, .AllowEdit(iCount), "RES")
						Else
							objKMAccess.AddAllowEditTo(mCPCon.ADOConnectionString, sKMId, .AllowEdit(iCount), "WG")
						End If

					Next
				End If

			End With

		Catch ex As Exception

			myCPE.CopyError(ex, True)

		Finally

			mCPEx.CopyError(myCPE, False)
			mCPEx.WriteLogs(False)

		End Try

myExit:

		' Holds the result of RemoveAllowEditTo; the AddAccess and AddAllowEditTo results are not
		' kept.
		Return nResult

	End Function

	''' <summary>
	''' Writes attachment into the attachment column of the KMAttachment row sKMId, opening its own
	''' ADO connection for an updatable recordset.
	''' </summary>
	Private Function UpdateAttachment(ByVal attachment() As Byte, ByVal sKMId As String) As Integer


		Dim objConn As New ADODB.Connection
		Dim objRS As New ADODB.Recordset
		Dim objCmd As New ADODB.Command
		Dim sConnString As String
		Dim nResult As Integer
		Dim slSql As String
		Dim sf As New System.Diagnostics.StackFrame
		Dim myCPE As ApiException = mCPEx.Clone()

		Try
			mCPEx.SetSource(sf)
			sf = Nothing

			If (mCPCon.ValidateConnection() <> CPErrors.SUCCESS) Then
				nResult = CPERR_CONNECTION_NOT_VALID
				myCPE.SetError(nResult, "", True, "")
				GoTo myExit
			End If

			If Not IsArray(attachment) Then
				nResult = -1
				myCPE.SetError(nResult, "", True, "")
				GoTo myExit
			End If

			If Not COMUtility.IsValidId(sKMId, True) Then
				nResult = -7
				myCPE.SetError(nResult, "", True, "")
				GoTo myExit
			End If

			' The legacy component turns the shared connection string into the one used for this
			' direct connection.
			sConnString = (New LegacyInterface.KnowledgeManagement.KnowledgeManagement()).GetConnectionString(mCPCon.ADOConnectionString)

			' This connection belongs to this call and is closed in Finally.
			objConn.Open(sConnString, , , -1)

			slSql = "SELECT * FROM  KMAttachment WHERE  AttachmentId = ?"
			objCmd.ActiveConnection = objConn
			objCmd.CommandText = slSql
			objCmd.Parameters.Append(objCmd.CreateParameter("KMId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sKMId))
			' Opened with a keyset cursor (1) and optimistic locking (3), which lets the row be
			' changed and saved through the recordset.
			objRS.Open(objCmd, , 1, 3)
			If objRS Is Nothing Then
				nResult = -1
				myCPE.SetError(nResult, "", True, "")
				GoTo myExit
			End If

			If Not objRS.EOF Then
				' The first AppendChunk on a field replaces its previous contents, so the stored
				' file is exactly these bytes; with no matching row nothing is written and 0 is
				' returned.
				objRS.Fields("attachment").AppendChunk(attachment)
				objRS.Update(Missing.Value, Missing.Value)
			End If

		Catch ex As Exception

			myCPE.CopyError(ex, True)

		Finally

			' Closing is wrapped in its own Try blocks so a failure to close cannot skip the error
			' copy and logging below.
			Try
				If objRS IsNot Nothing AndAlso (objRS.State And ADODB.ObjectStateEnum.adStateOpen) <> 0 Then objRS.Close()
			Catch
			End Try
			Try
				If (objConn.State And ADODB.ObjectStateEnum.adStateOpen) <> 0 Then objConn.Close()
			Catch
			End Try
			mCPEx.CopyError(myCPE, False)
			mCPEx.WriteLogs(False)

		End Try

myExit:

		Return nResult

	End Function


	''' <summary>
	''' Checks an item before create or update and returns 0 or the first failing code, in this
	''' order: title -1001, category -1002, subcategory -1003, project id -1010, mandatory codes
	''' -1004 to -1006, mandatory texts -1007 to -1009, reference table -1011. It changes sKM: trims
	''' ReferenceTable and caches CodeList and TextList.
	''' </summary>
	Private Function ValidateKMData(ByRef sKM As ApiKnowledgeManagement, _
									ByVal bValidate As Boolean) As Integer

		Dim i As Integer
		Dim bRefTableExist As Boolean
		Dim nResult As Integer
		Dim myCPE As ApiException = mCPEx.Clone()
		Dim sName As String
		Dim sf As New System.Diagnostics.StackFrame()

		Try
			mCPEx.SetSource(sf)
			sf = Nothing

			With sKM

				' A title of only spaces counts as blank.
				If Trim(.Title).Length = 0 Then
					nResult = -1001 'Temporary assigned
					myCPE.SetError(nResult, "", False, "")
					GoTo myExit
				End If

				' Or evaluates both sides, so IsValidId runs even for a blank category.
				If Trim(.Category).Length = 0 Or Not COMUtility.IsValidId(.Category, False) Then
					nResult = -1002
					myCPE.SetError(nResult, "", False, "")
					GoTo myExit
				End If

				'sub category alway required
				If Trim(.SubCategory).Length = 0 Or Not COMUtility.IsValidId(.Category, False) Then
					nResult = -1003
					myCPE.SetError(nResult, "", False, "")
					GoTo myExit
				End If

				'check if CP link is valid ID
				If Trim(.ProjectId).Length <> 0 And Not COMUtility.IsValidId(.ProjectId, True) Then
					' A blank ProjectId passes; only non-blank text that fails IsValidId(…, True)
					' is rejected.
					nResult = -1010
					myCPE.SetError(nResult, "", False, "")
					GoTo myExit
				End If

				' The field table is built from the connected user's settings, not the item's
				' creator.
				If Not IsArray(.CodeList) Then
					.CodeList = GetCodeTextFields(mCPCon.AlbezoUserId, "Code")
				End If

				' Columns whose name is Nothing are the empty placeholder left when every code
				' field is unused.
				For i = 0 To UBound(.CodeList, 2)
					If .CodeList.GetValue(0, i) IsNot Nothing Then
						sName = CStr(.CodeList.GetValue(0, i))

						' Only fields flagged mandatory in row 3 are checked, and only for an
						' empty value.
						If CBool(.CodeList.GetValue(3, i)) Then
							Select Case sName
								Case "KMCode1"
									If .KMCode1.Length = 0 Then
										nResult = -1004
										myCPE.SetError(nResult, "", False, "")
										GoTo myExit
									End If
								Case "KMCode2"
									If .KMCode2.Length = 0 Then
										nResult = -1005
										myCPE.SetError(nResult, "", False, "")
										GoTo myExit
									End If

								Case "KMCode3"
									If .KMCode3.Length = 0 Then
										nResult = -1006
										myCPE.SetError(nResult, "", False, "")
										GoTo myExit
									End If

							End Select

						End If
					End If
				Next


				' Text fields are checked the same way against a table fetched with sType "Text".
				If Not IsArray(.TextList) Then
					.TextList = GetCodeTextFields(mCPCon.AlbezoUserId, "Text")
				End If

				For i = 0 To UBound(.TextList, 2)
					If .TextList.GetValue(0, i) IsNot Nothing Then
						sName = .TextList.GetValue(0, i).ToString()

						' The flag is read back through its text, so "True" and "False" both
						' convert.
						If CBool(.TextList.GetValue(3, i).ToString()) Then
							Select Case sName
								Case "KMText1"
									If .KMText1.Length = 0 Then

										nResult = -1007
										myCPE.SetError(nResult, "", False, "")
										GoTo myExit
									End If

								Case "KMText2"
									If .KMText2.Length = 0 Then
										nResult = -1008
										myCPE.SetError(nResult, "", False, "")
										GoTo myExit
									End If

								Case "KMText3"
									If .KMText3.Length = 0 Then
										nResult = -1009
										myCPE.SetError(nResult, "", False, "")
										GoTo myExit
									End If

							End Select

						End If
					End If
				Next


				'Trim spaces from reference table
				.ReferenceTable = Trim(.ReferenceTable)

				'Validate for existing reference table only if reference table is not empty
				If .ReferenceTable.Length <> 0 Then


					' The loop bound comes from the item's list and the names from this
					' instance's; initial fills both with the same 19 names.
					For i = 0 To .mVarRefTableList.Length - 1

						' Comparison ignores case: "customer" is accepted, "Customers" gives -1011
						' with "[Customers]" in the message.
						If .ReferenceTable.ToUpper() = mVarRefTableList(i).ToUpper() Then
							bRefTableExist = True
							Exit For
						End If
					Next

					' An empty ReferenceTable never reaches here, so items without a link are
					' accepted.
					If Not bRefTableExist Then
						nResult = -1011
						myCPE.SetError(nResult, "[" & .ReferenceTable & "]", False, "")
						GoTo myExit
					End If

				End If

			End With


		Catch ex As Exception
			myCPE.CopyError(ex, True)
		Finally
			mCPEx.CopyError(myCPE, False)
			mCPEx.WriteLogs(False)
		End Try

myExit:

		' 0 when every check passes.
		Return nResult


	End Function


#Region "Conversion Functions"

	''' <summary>
	''' Turns 0 into DBNull and returns any other number unchanged.
	''' </summary>
	Private Function ReplaceZeroToNull(ByVal iItem As Short) As Object
		If iItem = 0 Then
			Return DBNull.Value
		Else
			Return iItem
		End If
	End Function

	''' <summary>
	''' DBNull.Value.ToString() is an empty string, so an empty input comes back as "".
	''' </summary>
	Private Function ReplaceEmptyToNull(ByVal sItem As String) As String
		If Len(sItem) = 0 Then
			Return DBNull.Value.ToString()
		Else
			Return sItem
		End If
	End Function

	''' <summary>
	''' An empty id becomes the fixed GUID text; create and update use it for ProjectId, and one
	''' update branch for CreatedBy.
	''' </summary>
	Private Function ReplaceEmptyToNullId(ByVal sId As String) As String
		If Len(sId) = 0 Then
			Return "{00000000-0000-0000-0000-000000000000}"
		Else
			Return sId
		End If

	End Function

	''' <summary>
	''' Joins the two names with "-" only when the alternate name has a non-space character:
	''' ("Alpha", "Beta") gives "Alpha-Beta", ("Alpha", "  ") gives "Alpha".
	''' </summary>
	Private Function ConCat(ByVal pName As String, ByVal pAltName As String) As String
		If Trim(pAltName) <> "" And pAltName.Length > 0 Then
			Return pName & "-" & pAltName
		Else
			Return pName
		End If
	End Function

#End Region


	''' <summary>
	''' After deserialization, string properties left as Nothing are set to String.Empty, so the
	''' Length checks and comparisons in CreateKM, UpdateKMById and ValidateKMData do not throw;
	''' Category, SubCategory, ReferenceId and the codes go back through their ValidatedId setters.
	''' </summary>
	<System.Runtime.Serialization.OnDeserialized()> _
	Private Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
		If AttachmentId Is Nothing Then AttachmentId = String.Empty
		If Category Is Nothing Then Category = String.Empty
		If AlbezoLink Is Nothing Then AlbezoLink = String.Empty
		If CheckedOutOn Is Nothing Then CheckedOutOn = DateTime.MinValue.ToString
		If Comment Is Nothing Then Comment = String.Empty
		If Description Is Nothing Then Description = String.Empty
		If FileDescription Is Nothing Then FileDescription = String.Empty
		If FileExtension Is Nothing Then FileExtension = String.Empty
		If FileName Is Nothing Then FileName = String.Empty
		If Keywords Is Nothing Then Keywords = String.Empty
		If KMCode1 Is Nothing Then KMCode1 = String.Empty
		If KMCode2 Is Nothing Then KMCode2 = String.Empty
		If KMCode3 Is Nothing Then KMCode3 = String.Empty
		If KMText1 Is Nothing Then KMText1 = String.Empty
		If KMText2 Is Nothing Then KMText2 = String.Empty
		If KMText3 Is Nothing Then KMText3 = String.Empty
		If SortOrder Is Nothing Then SortOrder = String.Empty
		If SubCategory Is Nothing Then SubCategory = String.Empty
		If ReferenceId Is Nothing Then ReferenceId = String.Empty
		If ReferenceTable Is Nothing Then ReferenceTable = String.Empty
		If WebLink Is Nothing Then WebLink = String.Empty
	End Sub

End Class
