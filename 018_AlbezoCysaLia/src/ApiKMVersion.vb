' Exposes knowledge-management article versions to COM clients. An instance carries one version's
' fields, and its methods load a version from history, read version-control settings, update a
' version, reset checkout flags and delete version items, all through the legacy
' KnowledgeManagement component and stored procedures. Every public method has the same shape: it
' clones mCPEx into a local ex, checks mCPCon's connection, validates ids and calls the legacy
' layer, then in Finally copies ex back into mCPEx and writes the logs. KMUpdateVersion depends on
' ValidateKMData. ValidateKMData fills the private CodeList and TextList arrays on first use,
' through GetCodeTextFields, GetCodeDetails and GetKMCodeTextCaptions.
#Region " Imports "

Imports System.Runtime.InteropServices
Imports Albezo.LegacyInterface
Imports System.Runtime.Serialization
Imports ADODB
Imports Albezo.Base.UIBase

Imports Albezo.LegacyInterface.Utility
Imports Albezo.LegacyInterface.ModuleConstants

#End Region


''' <summary>
''' AutoDual gives COM clients a dual interface, usable both early and late bound, and the Guid
''' fixes the class identity; ClassId repeats the same GUID as a string constant.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual), _
  Guid("5DC094ED-C645-44cb-BB2A-791CF2F2D79B")> _
Public Class ApiKMVersion
	Inherits APIBase

	Friend Const ClassId As String = "5DC094ED-C645-44cb-BB2A-791CF2F2D79B"


#Region "Member Variables"
	''' <summary>
	''' Version GUID string; LoadKMArticleHist sets it from its argument rather than from the loaded
	''' row.
	''' </summary>
	Private mVersionId As String
	Private msAttachmentId As String
	Private msReferenceTable As String
	Private msReferenceId As String
	Private msTitle As String
	Private msFileDescription As String
	Private msDescription As String
	Private msWebLink As String
	Private msProjectId As String
	Private msPassword As String
	Private msCategory As String
	Private msSubCategory As String
	Private msKeywords As String
	Private msSortOrder As String
	Private mbIsShared As Boolean
	Private msFileName As String
	''' <summary>
	''' Typed Object because it holds either the raw bytes read with GetChunk or a String when no
	''' file is attached.
	''' </summary>
	Private msAttachment As Object
	Private msExpiryDate As Date
	Private msCreatedOn As Date
	Private msCreatedBy As String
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
	Private mVersion As Short
	''' <summary>
	''' Cached field configuration built by GetCodeTextFields, shaped (0 to 3, entry): row 0 is the
	''' field name, row 1 the caption, row 2 the code details and row 3 the mandatory flag.
	''' </summary>
	Private mvarCodeList As Array
	Private mvarTextList As Array
	Private mComment As String

	''' <summary>
	''' Runs the GetResourceInformation and caption stored procedures; New creates it after initial
	''' has run.
	''' </summary>
	Private oUtility As LegacyInterface.Utility.Main
	''' <summary>
	''' Reference tables a version may point at, filled by initial and matched without regard to
	''' case in ValidateKMData.
	''' </summary>
	Private mVarRefTableList() As String
#End Region

#Region " Property Methods  "

	Public Property VersionId() As String
		Get
			VersionId = mVersionId
		End Get
		Set(ByVal Value As String)
			mVersionId = Value

		End Set
	End Property

	Public Property AttachmentId() As String
		Get
			AttachmentId = msAttachmentId
		End Get
		Set(ByVal Value As String)
			msAttachmentId = Value

		End Set
	End Property

	Public Property Version() As Short
		Get
			Version = mVersion
		End Get
		Set(ByVal Value As Short)
			mVersion = Value
		End Set
	End Property

	Public Property ReferenceTable() As String
		Get
			ReferenceTable = msReferenceTable
		End Get
		Set(ByVal Value As String)
			msReferenceTable = Value

		End Set
	End Property

	Public Property ReferenceId() As String
		Get
			ReferenceId = msReferenceId
		End Get
		Set(ByVal Value As String)
			msReferenceId = Value

		End Set
	End Property

	Public Property Title() As String
		Get
			Title = msTitle
		End Get
		Set(ByVal Value As String)
			msTitle = Value

		End Set
	End Property

	Public Property FileDescription() As String
		Get
			FileDescription = msFileDescription
		End Get
		Set(ByVal Value As String)
			msFileDescription = Value

		End Set
	End Property

	Public Property Description() As String
		Get
			Description = msDescription
		End Get
		Set(ByVal Value As String)
			msDescription = Value

		End Set
	End Property

	Public Property WebLink() As String
		Get
			WebLink = msWebLink
		End Get
		Set(ByVal Value As String)
			msWebLink = Value

		End Set
	End Property

	Public Property ProjectId() As String
		Get
			ProjectId = msProjectId
		End Get
		Set(ByVal Value As String)
			msProjectId = Value

		End Set
	End Property

	Public Property Password() As String
		Get
			Password = msPassword
		End Get
		Set(ByVal Value As String)
			msPassword = Value

		End Set
	End Property

	Public Property Category() As String
		Get
			Category = msCategory
		End Get
		Set(ByVal Value As String)
			msCategory = Value

		End Set
	End Property

	Public Property SubCategory() As String
		Get
			SubCategory = msSubCategory
		End Get
		Set(ByVal Value As String)
			msSubCategory = Value

		End Set
	End Property

	Public Property Keywords() As String
		Get
			Keywords = msKeywords
		End Get
		Set(ByVal Value As String)
			msKeywords = Value

		End Set
	End Property

	Public Property SortOrder() As String
		Get
			SortOrder = msSortOrder
		End Get
		Set(ByVal Value As String)
			msSortOrder = Value

		End Set
	End Property

	Public Property IsShared() As Boolean
		Get
			IsShared = mbIsShared
		End Get
		Set(ByVal Value As Boolean)
			mbIsShared = Value

		End Set
	End Property

	Public Property FileName() As String
		Get
			FileName = msFileName
		End Get
		Set(ByVal Value As String)
			msFileName = Value

		End Set
	End Property

	Public Property attachment() As Object
		Get
			attachment = msAttachment
		End Get
		Set(ByVal Value As Object)
			msAttachment = Value

		End Set
	End Property

	''' <summary>
	''' LoadKMArticleHist sets this to Now when the stored expiry is null, and KMUpdateVersion sends
	''' it as a timestamp parameter.
	''' </summary>
	Public Property ExpiryDate() As Date
		Get
			ExpiryDate = msExpiryDate
		End Get
		Set(ByVal Value As Date)
			msExpiryDate = Value

		End Set
	End Property

	Public Property CreatedOn() As Date
		Get
			CreatedOn = msCreatedOn
		End Get
		Set(ByVal Value As Date)
			msCreatedOn = Value

		End Set
	End Property

	Public Property CreatedBy() As String
		Get
			CreatedBy = msCreatedBy
		End Get
		Set(ByVal Value As String)
			msCreatedBy = Value

		End Set
	End Property

	Public Property Deleted() As Boolean
		Get
			Deleted = mbDeleted
		End Get
		Set(ByVal Value As Boolean)
			mbDeleted = Value

		End Set
	End Property

	Public Property FileExtension() As String
		Get
			FileExtension = msFileExtension
		End Get
		Set(ByVal Value As String)
			msFileExtension = Value

		End Set
	End Property

	Public Property KMCode1() As String
		Get
			KMCode1 = msKMCode1
		End Get
		Set(ByVal Value As String)
			msKMCode1 = Value

		End Set
	End Property

	Public Property KMCode2() As String
		Get
			KMCode2 = msKMCode2
		End Get
		Set(ByVal Value As String)
			msKMCode2 = Value

		End Set
	End Property

	Public Property KMCode3() As String
		Get
			KMCode3 = msKMCode3
		End Get
		Set(ByVal Value As String)
			msKMCode3 = Value

		End Set
	End Property

	Public Property KMText1() As String
		Get
			KMText1 = msKMText1
		End Get
		Set(ByVal Value As String)
			msKMText1 = Value

		End Set
	End Property

	Public Property KMText2() As String
		Get
			KMText2 = msKMText2
		End Get
		Set(ByVal Value As String)
			msKMText2 = Value

		End Set
	End Property

	Public Property KMText3() As String
		Get
			KMText3 = msKMText3
		End Get
		Set(ByVal Value As String)
			msKMText3 = Value

		End Set
	End Property

	Public Property Confidential() As Boolean
		Get
			Confidential = mbConfidential
		End Get
		Set(ByVal Value As Boolean)
			mbConfidential = Value

		End Set
	End Property

	Public Property RestrictAttachment() As Boolean
		Get
			RestrictAttachment = mbRestrictAttachment
		End Get
		Set(ByVal Value As Boolean)
			mbRestrictAttachment = Value

		End Set
	End Property

	Public Property Comment() As String
		Get
			Comment = mComment
		End Get
		Set(ByVal Value As String)
			mComment = Value

		End Set
	End Property

	''' <summary>
	''' Private, so only ValidateKMData reads it; once it holds an array, the configuration is not
	''' fetched again for this instance.
	''' </summary>
	Private Property CodeList() As Array
		Get
			CodeList = mvarCodeList
		End Get
		Set(ByVal Value As Array)
			mvarCodeList = Value

		End Set
	End Property

	Private Property TextList() As Array
		Get
			TextList = mvarTextList
		End Get
		Set(ByVal Value As Array)
			mvarTextList = Value

		End Set
	End Property

#End Region

#Region "Public Methods"

	''' <summary>
	''' initial runs first so that mCPEx and mVarRefTableList exist before any method uses them;
	''' oUtility is created afterwards.
	''' </summary>
	Public Sub New()
		MyBase.New()
		Call initial()
		oUtility = New LegacyInterface.Utility.Main
	End Sub

	''' <summary>
	''' Builds a new ApiKMVersion from one history row. On an invalid connection, a bad id, a
	''' missing row or an exception it returns a blank instance rather than Nothing, so the outcome
	''' has to be read from this instance's mCPEx.
	''' </summary>
	Public Function LoadKMArticleHist(ByVal sVerId As String) As ApiKMVersion

		' ---------------------------------------------------------------------------
		' Function Name: LoadKMArticleHist
		' Purpose:       This procedure is calling GMP Legacy dll to
		'                load KM Article Version History
		'
		'
		' Change History:
		' Date        Reason
		' 03/01/2006  New
		'
		' ---------------------------------------------------------------------------
		' Returns :
		'         -7   - (CPERR_NULLPARAMETER)         - Missing argument
		'         -10  - (CPERR_RECORDNOTFOUND)        - No GMP record(s) found
		'         -103 - (CPERR_CONNECTION_NOT_VALID)  - No valid database connection
		'         -239 - (CPERR_INVALID_KMAT_ATTACH_GUID) - Invalid Attachment ID

		' Parameters:
		'         ByVal sVerId AS String - Version ID of the KM article history record

		Dim oKMArticleHist As New ApiKMVersion
		Dim rsKMArticleHist As New ADODB.Recordset
		' Declared with 61 slots but replaced below by a literal of 31 column names, and that
		' literal is what the legacy loader receives.
		Dim sFieldList(60) As String
		Dim oStack As New System.Diagnostics.StackFrame
		' Errors are recorded on this clone and copied back to mCPEx in Finally, so every Exit Try
		' path still ends in logging.
		Dim ex As ApiException = mCPEx.Clone()

		Try
			mCPEx.SetSource(oStack)
			oStack = Nothing

			' The columns carry table aliases: Title comes from the KV alias and the rest from KM.
			' The returned row is then read by the bare column names.
			With ex

				'set the list
				sFieldList = {"KM.AttachmentId", _
				"KM.Version", _
				"KM.ReferenceTable", _
				"KM.ReferenceId", _
				"KV.Title", _
				"KM.FileDescription", _
				"KM.Description", _
				"KM.WebLink", _
				"KM.ProjectId", _
				"KM.Password", _
				"KM.Category", _
				"KM.SubCategory", _
				"KM.Keywords", _
				"KM.SortOrder", _
				"KM.Shared", _
				"KM.FileName", _
				"KM.attachment", _
				"KM.ExpiryDate", _
				"KM.CreatedOn", _
				"KM.CreatedBy", _
				"KM.Deleted", _
				"KM.FileExtension", _
				"KM.KMCode1", _
				"KM.KMCode2", _
				"KM.KMCode3", _
				"KM.KMText1", _
				"KM.KMText2", _
				"KM.KMText3", _
				"KM.Confidential", _
				"KM.RestrictAttachment", _
				"KM.Comment" _
					}

				' Each check records its error on ex and leaves through Exit Try, which still runs
				' Finally.
				If mCPCon.ValidateConnection <> CPERR_SUCCESS Then
					.SetError(CPERR_CONNECTION_NOT_VALID)
					Exit Try
				End If

				' Logging calls run only when the connection's log level is above off, and they do
				' not change the result.
				If mCPCon.CPException.LogLevel > cpLog_Off Then
					mCPCon.CPException.SetLogs(CPLogLevelType.cpLL_SourceCodeEx, "COM API KMVersion.LoadKMArticleHist", "Source:") 'EMPTY Gets ignored.
				End If

				' An invalid id is reported with the attachment-id error code, not as a null
				' parameter.
				If Not IsValidId(sVerId, True) Then
					.SetError(CPERR_INVALID_KMAT_ATTACH_GUID, "", False)
					Exit Try
				End If
				If mCPCon.CPException.LogLevel > cpLog_Off Then
					mCPCon.CPException.SetLogs(CPLogLevelType.cpLL_Warning, "Validation passed")
				End If

				'call Legacy Method
				rsKMArticleHist = New KnowledgeManagement.KnowledgeManagement().LoadKMArticleHistory(mCPCon.ADOConnectionString, sVerId, sFieldList)
				If mCPCon.CPException.LogLevel > cpLog_Off Then
					mCPCon.CPException.SetLogs(CPLogLevelType.cpLL_Warning, "Get KMArticleHist")
				End If

				' When no row is found, the blank instance created at the declaration is returned
				' and no error is set.
				If Not rsKMArticleHist.EOF Then

					oKMArticleHist = New ApiKMVersion()
					With oKMArticleHist
						' VersionId comes from the argument because the column list does not
						' request it.
						.VersionId = sVerId
						' The conversion helpers normalise null column values before ToString.
						' Version, Deleted, Confidential and RestrictAttachment are assigned raw,
						' so those columns need values in the history row.
						.AttachmentId = Empty2Nothing(rsKMArticleHist.Fields("AttachmentId").Value, DbType.String, CPRetType.ReturnNothing, "").ToString
						.Version = rsKMArticleHist.Fields("Version").Value
						.ReferenceTable = Empty2Nothing(rsKMArticleHist.Fields("ReferenceTable").Value, DbType.String, CPRetType.ReturnDataTypeMini).ToString
						.ReferenceId = Empty2Nothing(rsKMArticleHist.Fields("ReferenceId").Value, DbType.String, CPRetType.ReturnDataTypeMini).ToString
						.Title = rsKMArticleHist.Fields("Title").Value.ToString
						.FileDescription = DBNull2Empty(rsKMArticleHist.Fields("FileDescription").Value, DbType.String).ToString
						.Description = DBNull2Empty(rsKMArticleHist.Fields("Description").Value, DbType.String).ToString
						.WebLink = DBNull2Empty(rsKMArticleHist.Fields("WebLink").Value, DbType.String).ToString
						.ProjectId = DBNull2Empty(rsKMArticleHist.Fields("ProjectId").Value, DbType.String).ToString
						.Password = DBNull2Empty(rsKMArticleHist.Fields("Password").Value, DbType.String).ToString
						.Category = DBNull2Empty(rsKMArticleHist.Fields("Category").Value, DbType.String).ToString
						.SubCategory = DBNull2Empty(rsKMArticleHist.Fields("SubCategory").Value, DbType.String).ToString
						.Keywords = DBNull2Empty(rsKMArticleHist.Fields("Keywords").Value, DbType.String).ToString
						.SortOrder = DBNull2Empty(rsKMArticleHist.Fields("SortOrder").Value, DbType.String).ToString
						.IsShared = DBNull2Empty(rsKMArticleHist.Fields("Shared").Value, DbType.Boolean)
						.FileName = DBNull2Empty(rsKMArticleHist.Fields("FileName").Value, DbType.String).ToString

						' A file name together with a non-null attachment means binary content,
						' and GetChunk(ActualSize) reads the whole field in one call. Otherwise
						' the attachment becomes a String, which is empty when the column is null.
						If .FileName.Length > 0 And Not IsDBNull(rsKMArticleHist.Fields("attachment").Value) Then
							.attachment = rsKMArticleHist.Fields("attachment").GetChunk(rsKMArticleHist.Fields("attachment").ActualSize)
						Else
							.attachment = DBNull2Empty(rsKMArticleHist.Fields("attachment").Value, DbType.String).ToString
						End If

						' A null expiry becomes the current time rather than an empty Date.
						.ExpiryDate = IIf(IsDBNull(rsKMArticleHist.Fields("ExpiryDate").Value), Now, CDate(DBNull2Empty(rsKMArticleHist.Fields("ExpiryDate").Value, DbType.Date)))
						.CreatedOn = CDate(DBNull2Empty(rsKMArticleHist.Fields("CreatedOn").Value, DbType.Date))
						.CreatedBy = DBNull2Empty(rsKMArticleHist.Fields("CreatedBy").Value, DbType.String).ToString
						.Deleted = rsKMArticleHist.Fields("Deleted").Value
						.FileExtension = DBNull2Empty(rsKMArticleHist.Fields("FileExtension").Value, DbType.String).ToString
						.KMCode1 = DBNull2Empty(rsKMArticleHist.Fields("KMCode1").Value, DbType.String).ToString
						.KMCode2 = DBNull2Empty(rsKMArticleHist.Fields("KMCode2").Value, DbType.String).ToString
						.KMCode3 = DBNull2Empty(rsKMArticleHist.Fields("KMCode3").Value, DbType.String).ToString
						.KMText1 = DBNull2Empty(rsKMArticleHist.Fields("KMText1").Value, DbType.String).ToString
						.KMText2 = DBNull2Empty(rsKMArticleHist.Fields("KMText2").Value, DbType.String).ToString
						.KMText3 = DBNull2Empty(rsKMArticleHist.Fields("KMText3").Value, DbType.String).ToString
						.Confidential = rsKMArticleHist.Fields("Confidential").Value
						.RestrictAttachment = rsKMArticleHist.Fields("RestrictAttachment").Value
						.Comment = DBNull2Empty(rsKMArticleHist.Fields("Comment").Value, DbType.String).ToString

					End With

				End If
				If mCPCon.CPException.LogLevel > cpLog_Off Then
					mCPCon.CPException.SetLogs(CPLogLevelType.cpLL_SourceCode, "KMVersion.LoadKMArticleHist End")
				End If

			End With

		Catch excError As Exception
			' An unexpected exception is folded into ex, and the method still returns whatever
			' instance it holds.
			ex.CopyError(excError, True)

		Finally
			' Copying ex back to mCPEx is how callers learn the outcome, since the returned object
			' carries no status.
			With mCPEx
				.CopyError(ex)
				.WriteLogs()
			End With
		End Try

		Return oKMArticleHist

	End Function

	''' <summary>
	''' Returns the attachment's version, checkout state and comment, joined to its category's
	''' check-in and version-control settings. Invalid input or an invalid connection yields the
	''' empty DataSet created here, with the error recorded on mCPEx.
	''' </summary>
	Public Function GetVersionControl(ByVal AttachmentId As String) As DataSet
		'----------------------------
		'Get Version COntrol informaton
		'2009/04/07    Created.
		'----------------------------


		Dim rs As New ADODB.Recordset
		Dim sql As String
		Dim oData As New System.Data.DataSet
		Dim ret As Integer
		Dim oStack As New System.Diagnostics.StackFrame
		Dim ex As ApiException = mCPEx.Clone()

		Try
			mCPEx.SetSource(oStack)
			oStack = Nothing

			With ex
				'check validation
				If mCPCon.ValidateConnection <> CPERR_SUCCESS Then
					.SetError(CPERR_CONNECTION_NOT_VALID)
					Exit Try
				End If

				If mCPCon.CPException.LogLevel > cpLog_Off Then
					mCPCon.CPException.SetLogs(CPLogLevelType.cpLL_SourceCodeEx, "COM API KMVersion.GetVersionControl", "Source:") 'EMPTY Gets ignored.
				End If

				' A malformed or empty id is reported as a null parameter.
				If Not IsValidId(AttachmentId, True) Then
					.SetError(CPERR_NULLPARAMETER)
					Exit Try
				End If

				If mCPCon.CPException.LogLevel > cpLog_Off Then
					mCPCon.CPException.SetLogs(CPLogLevelType.cpLL_Warning, "Get Version Control infomation")
				End If

				' NOLOCK reads without taking shared locks, so the result can include uncommitted
				' changes. The inner join returns nothing for an attachment whose Category has no
				' matching KMCategory Code.
				sql = "SELECT km.version, km.CheckedoutBy,km.CheckedoutOn,km.Checkedout AS CheckedFlag,km.comment, kmc.CheckedIn AS CheckedControl,kmc.VersionControl AS VersionControl, kmc.versionlimit" _
				& " FROM KMAttachment km WITH (NOLOCK) INNER JOIN KMCategory kmc WITH (NOLOCK)" _
				& " ON km.Category = kmc.Code" _
				& " WHERE km.AttachmentId=?"

				' The parameter array is name, type, direction, size and value, and it is bound to
				' the single ? placeholder.
				rs = New KnowledgeManagement.KnowledgeManagement().Execute(mCPCon.ADOConnectionString, sql, _
									   {"AttachmentId", _
											cpGuid, _
											adParamInput, _
											Nothing, _
											AttachmentId _
									   })
				'output
				oData = Recordset2DataSet(rs)

			End With

		Catch excError As Exception
				ex.CopyError(excError, True)
		Finally
			With mCPEx
				.CopyError(ex)
				.WriteLogs()
			End With
		End Try

		Return oData

	End Function

	''' <summary>
	''' Returns 0 on success or the first error code met. The steps run in a fixed order:
	''' connection, null check, ValidateKMData, a lookup of the stored row, then the KMUpdateVersion
	''' procedure. Any failing step stops before the update.
	''' </summary>
	Public Function KMUpdateVersion(ByVal mKM As ApiKMVersion, ByVal AttachUpdate As Boolean) As Integer
		' -------------------------------------------------------------------------------------
		' Function Name: KMUpdateVersion
		' Purpose:       This procedure is calling Legacy dll to update version information
		'
		' Change History:
		' Date        Reason
		' 10/31/2007  Created.
		' -------------------------------------------------------------------------------------

		' Returns :
		'           0       Success
		'          -2       Can't connect to Database
		'          -7-     Invalid argument was passed
		'          -10     (CPERR_RECORDNOTFOUND) - Record was not found

		' Parameters:
		'           ByVal   AttachUpdate boolean, if AttachUpdate = false, update KMAttachmentHist without attachment field.
		'                   if AttachUpdate = true, update KMAttachmentHist including attachment field;

		Dim oKM As Albezo.LegacyInterface.KnowledgeManagement.KnowledgeManagement
		Dim rsKM As ADODB.Recordset
		Dim bKMCheckout As Boolean
		Dim bAvailToGuest As Boolean
		Dim sSQLStmt As String = ""
		Dim oStack As New System.Diagnostics.StackFrame
		Dim ret As Integer = 0
		Dim ex As ApiException = mCPEx.Clone()

		Try

			ex.SetSource(oStack)
			oStack = Nothing

			With ex

				If mCPCon.ValidateConnection <> CPERR_SUCCESS Then
					ret = CPERR_CONNECTION_NOT_VALID
					.SetError(ret)
					Exit Try
				End If

				If mCPCon.CPException.LogLevel > cpLog_Off Then
					mCPCon.CPException.SetLogs(CPLogLevelType.cpLL_Function, "KMVersion.KMUpdateVersion Begin")
				End If

				If mKM Is Nothing Then
					ret = CPERR_NULLPARAMETER
					.SetError(ret)
					Exit Try
				End If

				'Validate
				ret = Me.ValidateKMData(mKM, True)

				' ValidateKMData works on mKM by reference and trims its ReferenceTable, so the
				' value sent below is the trimmed one; a nonzero code is passed straight back to
				' the caller.
				If ret <> 0 Then
					If mCPCon.CPException.LogLevel > cpLog_Off Then
						mCPCon.CPException.SetLogs(CPLogLevelType.cpLL_Function, "KMVersion.KMUpdateVersion Validate Failed")
					End If

					.SetError(ret, "", False)
					Exit Try
				End If

				If mCPCon.CPException.LogLevel > cpLog_Off Then
					mCPCon.CPException.SetLogs(CPLogLevelType.cpLL_Function, "KMVersion.KMUpdateVersion Validate passed")
				End If

				'---------------------------------------------------------------------------------------
				' Check whether the KM article is checked out or use the KM article
				'---------------------------------------------------------------------------------------
				oKM = New KnowledgeManagement.KnowledgeManagement
				' The stored row decides two things the caller does not supply: whether the
				' article is checked out, and its AvailToGuest flag, which is sent back to the
				' procedure unchanged.
				sSQLStmt = "SELECT km.Checkedout, km.AvailToGuest FROM KMAttachment km WITH (NOLOCK) WHERE km.AttachmentId=?"

				rsKM = oKM.Execute(mCPCon.ADOConnectionString, sSQLStmt, _
								   {"AttachmentId", _
								   adGuid, _
								   adParamInput, _
								   Nothing, _
								   mKM.AttachmentId _
								   })
				' A missing row means no attachment has this id, so nothing is updated and
				' CPERR_RECORDNOTFOUND is returned.
				If rsKM.EOF Then
					If mCPCon.CPException.LogLevel > cpLog_Off Then
						mCPCon.CPException.SetLogs(CPLogLevelType.cpLL_Function, "KMVersion.KMUpdateVersion Validate Failed")
					End If
					ret = CPERR_RECORDNOTFOUND
					.SetError(ret, "", False)
					Exit Try
				Else
					' Fields are read by position, matching the SELECT order: 0 is Checkedout and
					' 1 is AvailToGuest.
					bKMCheckout = rsKM.Fields(0).Value
					bAvailToGuest = rsKM.Fields(1).Value
					' A checked-out article is refused with CPERR_CHECKEDOUT before any write.
					If bKMCheckout = True Then
						If mCPCon.CPException.LogLevel > cpLog_Off Then
							mCPCon.CPException.SetLogs(CPLogLevelType.cpLL_Function, "The knowlegement is checked out, KMVersion.KMUpdateVersion Validate Failed")
						End If
						ret = CPERR_CHECKEDOUT
						.SetError(ret)
						Exit Try
					End If
				End If

				' Each parameter row is name, ADO type, direction, size and value, and variable
				' strings get their length plus one as size. Example: a 150-character Title gives
				' size 99 + 1 = 100 and sends its first 100 characters; Keywords works the same
				' way, and FileName sends at most 100 characters. Empty optional GUID strings pass
				' through Empty2DataTypeMini with ReturnDBNull. UpdatedBy is the connected user,
				' not a field of mKM.
				With mKM
					rsKM = oKM.ExecuteSP(mCPCon.ADOConnectionString, "KMUpdateVersion", _
										 {New Object() {"AttachUpdate", adBoolean, adParamInput, 0, AttachUpdate}, _
										 New Object() {"AttachmentId", adGuid, adParamInput, 0, Empty2Nothing(.AttachmentId, DbType.Guid, CPRetType.ReturnForXMLNode)}, _
										 New Object() {"UpdatedBy", adGuid, adParamInput, 0, mCPCon.AlbezoUserId}, _
										 New String() {"ReferenceTable", AdVarChar, adParamInput, .ReferenceTable.Length + 1, .ReferenceTable}, _
										 New Object() {"ReferenceId", adGuid, adParamInput, 0, Empty2Nothing(.ReferenceId, DbType.Guid, CPRetType.ReturnForXMLNode)}, _
										 New String() {"Title", AdVarChar, adParamInput, Len(Left(.Title, 99)) + 1, Left(.Title, 100)}, _
										 New String() {"FileDescription", adVarChar, adParamInput, 255, .FileDescription}, _
										 New String() {"Description", adString, adParamInput, .Description.Length + 1, .Description}, _
										 New String() {"WebLink", adVarChar, adParamInput, Len(.WebLink) + 1, .WebLink}, _
										 New Object() {"ProjectId", adGuid, adParamInput, 0, Empty2DataTypeMini(.ProjectId, DbType.Guid, CPEmptyGuidType.ReturnDBNull)}, _
										 New Object() {"Category", adGuid, adParamInput, 0, Empty2DataTypeMini(.Category, DbType.Guid, CPEmptyGuidType.ReturnDBNull)}, _
										 New Object() {"SubCategory", adGuid, adParamInput, 0, Empty2DataTypeMini(.SubCategory, DbType.Guid, CPEmptyGuidType.ReturnDBNull)}, _
										 New String() {"Keywords", AdVarChar, adParamInput, Left(.Keywords, 99).Length + 1, Left(.Keywords, 100)}, _
										New Object() {"Shared", adBoolean, adParamInput, 0, .IsShared}, _
										New Object() {"ExpiryDate", adDBTimeStamp, adParamInput, 0, .ExpiryDate}, _
									   New Object() {"KMCode1", adGuid, adParamInput, 0, Empty2DataTypeMini(.KMCode1, DbType.Guid, CPEmptyGuidType.ReturnDBNull)}, _
										New Object() {"KMCode2", adGuid, adParamInput, 0, Empty2DataTypeMini(.KMCode2, DbType.Guid, CPEmptyGuidType.ReturnDBNull)}, _
										New Object() {"KMCode3", adGuid, adParamInput, 0, Empty2DataTypeMini(.KMCode3, DbType.Guid, CPEmptyGuidType.ReturnDBNull)}, _
										 New String() {"KMText1", adVarChar, adParamInput, 100, .KMText1}, _
										 New String() {"KMText2", adVarChar, adParamInput, 100, .KMText2}, _
										 New String() {"KMText3", adVarChar, adParamInput, 100, .KMText3}, _
										 New Object() {"Confidential", adBoolean, adParamInput, 0, .Confidential}, _
										 New Object() {"RestrictAttachment", adBoolean, adParamInput, 0, .RestrictAttachment}, _
										  New String() {"Comment", adString, adParamInput, Len(.Comment) + 1, .Comment}, _
										 New String() {"FileName", AdVarChar, adParamInput, Left(.FileName, 254).Length + 1, Left(.FileName, 100)}, _
										 New Object() {"AvailToGuest", adBoolean, adParamInput, 0, bAvailToGuest} _
										})
				End With
			End With

		Catch excError As Exception
			' An exception sets ret to CPERR_UNKNOWN, whatever step it came from.
			ex.CopyError(excError, True)
			ret = CPERR_UNKNOWN

		Finally
			mCPEx.CopyError(ex)
			ex.WriteLogs()
			ex = Nothing
		End Try

		Return ret
	End Function

	''' <summary>
	''' ret is set only when the connection check fails, so the outcomes of the lookup and the
	''' procedure call are reported through mCPEx.
	''' </summary>
	Public Function KMResetCheckedout(ByVal sAttachmentId As String) As Integer
		' -------------------------------------------------------------------------------------
		' Function Name: KMResetCheckedout
		' Purpose:       Clear checkedout, CheckedoutOn and CheckedoutBy field in table KMAttachment
		'
		' Change History:
		' Date        Reason
		' --------------------------------------------------------------------------------------
		' 2008/05/26  Created.
		' 2008/07/30  Return user ID if no attachment ID is passed in
		' --------------------------------------------------------------------------------------

		' Returns :
		'                   0 = Success
		'          -2       Can't connect to Database

		' Parameters:
		'           ByVal   sAttachmentId

		Dim ret As Integer
		Dim oKM As Albezo.LegacyInterface.KnowledgeManagement.KnowledgeManagement
		Dim rsKM As ADODB.Recordset
		Dim sSQLStmt As String = ""
		Dim oStack As New System.Diagnostics.StackFrame
		Dim sCreatedBy As String
		Dim ex As ApiException = mCPEx.Clone()

		Try

			mCPEx.SetSource(oStack)
			oStack = Nothing

			With ex

				If mCPCon.ValidateConnection <> CPERR_SUCCESS Then
					ret = CPERR_CONNECTION_NOT_VALID
					.SetError(ret)
					Exit Try
				End If

				If mCPCon.CPException.LogLevel > cpLog_Off Then
					mCPCon.CPException.SetLogs(CPLogLevelType.cpLL_Function, "KMVersion.KMResetCheckedout Begin")
				End If

				'--------------------------------
				'prepare Create information from KMAttachment
				'---------------------------------
				oKM = New KnowledgeManagement.KnowledgeManagement()
				' Without a usable attachment id no lookup is made, and CreatedBy becomes a fixed
				' all-zero GUID string; the same string is used when the lookup finds no row.
				If Not IsValidId(sAttachmentId) Then
					sCreatedBy = "{00000000-0000-0000-0000-000000000000}"
				Else
					sSQLStmt = "Select CreatedBy from kmattachment WITH (NOLOCK) where attachmentid=?"

					rsKM = oKM.Execute(mCPCon.ADOConnectionString, sSQLStmt, _
									   {"AttachmentId", _
											adGuid, _
											adParamInput, _
											Nothing, _
											sAttachmentId _
									   })

					If Not rsKM.EOF Then
						' Empty2DataTypeMini with ReturnNullIdString turns the stored creator into
						' a string id before it is passed on.
						sCreatedBy = Empty2DataTypeMini(rsKM.Fields("CreatedBy").Value, DbType.String, CPEmptyGuidType.ReturnNullIdString).ToString
					Else
						sCreatedBy = "{00000000-0000-0000-0000-000000000000}"
					End If

				End If

				If mCPCon.CPException.LogLevel > cpLog_Off Then
					mCPCon.CPException.SetLogs(CPLogLevelType.cpLL_Warning, "Get CreatedBy")
				End If

				' The attachment id and the resolved creator are both sent as GUID parameters.
				rsKM = oKM.ExecuteSP(mCPCon.ADOConnectionString, "KMResetCheckedout", _
									 {New Object() {"AttachmentId", adGuid, adParamInput, Nothing, sAttachmentId}, _
									 New Object() {"CreatedBy", adGuid, adParamInput, Nothing, sCreatedBy} _
									})
				If mCPCon.CPException.LogLevel > cpLog_Off Then
					mCPCon.CPException.SetLogs(CPLogLevelType.cpLL_Function, "KMVersion.KMResetCheckedout End")
				End If
			End With

		Catch excError As Exception
			ex.CopyError(excError, True)

		Finally
			With mCPEx
				.CopyError(ex)
				.WriteLogs()
			End With
		End Try

		Return ret
	End Function

	''' <summary>
	''' Deletes one version item, or calls the procedure with a null version id when sVersionid is
	''' empty. Returns 0, CPERR_NULLPARAMETER for bad ids, CPERR_CONNECTION_NOT_VALID, or
	''' CPERR_UNKNOWN after an exception.
	''' </summary>
	Public Function KMDeleteVersionItem(ByVal sAttachmentId As String, ByVal sVersionid As String) As Integer
		' -------------------------------------------------------------------------------------
		' Function Name: KMDeleteVersionItem
		' Purpose:       This procedure is calling Legacy dll to Delete version item 
		'
		' Change History:
		' Date        Reason
		' --------------------------------------------------------------------------------------
		' 2009/04/22  Created.
		' --------------------------------------------------------------------------------------

		' Returns :

		' Parameters: sAttachmentId, sVersionid

		Dim oKM As New Albezo.LegacyInterface.KnowledgeManagement.KnowledgeManagement
		Dim oStack As New System.Diagnostics.StackFrame
		Dim ret As Integer = 0
		Dim ex As ApiException = mCPEx.Clone()

		Try

			mCPEx.SetSource(oStack)
			oStack = Nothing

			With ex
				If mCPCon.ValidateConnection <> CPERR_SUCCESS Then
					ret = CPERR_CONNECTION_NOT_VALID
					.SetError(ret)
					Exit Try
				End If
				If mCPCon.CPException.LogLevel > cpLog_Off Then
					mCPCon.CPException.SetLogs(CPLogLevelType.cpLL_Function, "KMVersion.KMDeleteVersionItem Begin")
				End If

				If Not IsValidId(sAttachmentId, True) Then
					ret = CPERR_NULLPARAMETER
					.SetError(ret)
					Exit Try
				End If

				' The version id is optional and only a non-empty value is checked. A Nothing
				' value raises on Length, and the Catch turns that into CPERR_UNKNOWN.
				If sVersionid.Length > 0 Then
					If Not IsValidId(sVersionid) Then
						ret = CPERR_NULLPARAMETER
						.SetError(ret)
						Exit Try
					End If

				End If
				oKM = New KnowledgeManagement.KnowledgeManagement
				If mCPCon.CPException.LogLevel > cpLog_Off Then
					mCPCon.CPException.SetLogs(CPLogLevelType.cpLL_Warning, "Implement KMDeleteVersionItem")
				End If

				' IIf maps an empty version id to DBNull.Value, so the stored procedure receives a
				' database null rather than an empty string.
				oKM.ExecuteSP(mCPCon.ADOConnectionString, "KMDeleteVersionItem", _
								   {New Object() {"KmAttachmentId", adGuid, adParamInput, Nothing, sAttachmentId}, _
								   New Object() {"Versionid", adGuid, adParamInput, Nothing, IIf(sVersionid.Length = 0, DBNull.Value, sVersionid)} _
								   })
				If mCPCon.CPException.LogLevel > cpLog_Off Then
					mCPCon.CPException.SetLogs(CPLogLevelType.cpLL_Function, "KMVersion.KMDeleteVersionItem End")
				End If

			End With


		Catch excError As Exception
			ex.CopyError(excError, True)
			ret = CPERR_UNKNOWN

		Finally
			With mCPEx
				.CopyError(ex)
				.WriteLogs()

			End With
		End Try

		Return ret
	End Function

	''' <summary>
	''' Calls KMDeleteBatchVersionItems for one attachment within one category, and bDeleteAllFlag
	''' is passed through for the procedure to interpret.
	''' </summary>
	Public Function KMDeleteBatchVersionItems(ByVal sAttachmentId As String, ByVal sCategory As String, ByVal bDeleteAllFlag As Boolean) As Integer
		' -------------------------------------------------------------------------------------
		' Function Name: KMDeleteBatchVersionItems
		' Purpose:       This procedure is calling Legacy dll to Delete version item 
		'
		' Change History:
		' Date        Reason
		' 2009/09/23  Created.
		'2009/10/13 SD-21982
		' --------------------------------------------------------------------------------------

		' Returns :

		' Parameters: sAttachmentId, sCategory, bDeleteAllFlag

		Dim oKM As New Albezo.LegacyInterface.KnowledgeManagement.KnowledgeManagement
		Dim oStack As New System.Diagnostics.StackFrame
		' Unassigned, it starts at 0, which is the value returned after a successful call.
		Dim ret As Integer
		Dim ex As ApiException = mCPEx.Clone()

		Try

			mCPEx.SetSource(oStack)
			oStack = Nothing

			With ex
				If mCPCon.ValidateConnection <> CPERR_SUCCESS Then
					ret = CPERR_CONNECTION_NOT_VALID
					.SetError(ret)
					Exit Try
				End If

				' Or evaluates both sides, so IsValidId also runs on an empty string; either
				' condition rejects the input with CPERR_NULLPARAMETER.
				If sAttachmentId.Length = 0 Or Not IsValidId(sAttachmentId) Then
					ret = CPERR_NULLPARAMETER
					.SetError(ret, "Invalid or missing parameters")
					Exit Try
				End If

				If sCategory.Length = 0 Or Not IsValidId(sCategory) Then
					ret = CPERR_NULLPARAMETER
					.SetError(ret, "Invalid or missing parameters")
					Exit Try
				End If

				If mCPCon.CPException.LogLevel > cpLog_Off Then
					mCPCon.CPException.SetLogs(CPLogLevelType.cpLL_Function, "KMVersion.KMDeleteBatchVersionItems Begin")
				End If
				oKM = New KnowledgeManagement.KnowledgeManagement

				If mCPCon.CPException.LogLevel > cpLog_Off Then
					mCPCon.CPException.SetLogs(CPLogLevelType.cpLL_Warning, "Implement KMDeleteBatchVersionItems")
				End If

				' Parameters follow the name, type, direction, size, value layout used throughout,
				' with size left as Nothing for GUID and Boolean values.
				oKM.ExecuteSP(mCPCon.ADOConnectionString, "KMDeleteBatchVersionItems", _
								   {New Object() {"KmAttachmentId", adGuid, adParamInput, Nothing, Empty2Nothing(sAttachmentId, DbType.String, CPRetType.ReturnDataTypeMini).ToString}, _
								   New Object() {"Category", adGuid, adParamInput, Nothing, Empty2Nothing(sCategory, DbType.String, CPRetType.ReturnDataTypeMini).ToString}, _
									New Object() {"DeleteAllFlag", adBoolean, adParamInput, Nothing, bDeleteAllFlag} _
								   })
				If mCPCon.CPException.LogLevel > cpLog_Off Then
					mCPCon.CPException.SetLogs(CPLogLevelType.cpLL_Function, "KMVersion.KMDeleteBatchVersionItems End")
				End If

			End With


		Catch excError As Exception
			ex.CopyError(excError, True)
			ret = CPERR_UNKNOWN

		Finally
			With mCPEx
				.CopyError(ex)
				.WriteLogs()

			End With
		End Try

		Return ret
	End Function

#End Region

#Region "Private Methods"

	''' <summary>
	''' Overrides the base hook called from New. It replaces mCPEx with a fresh ApiException and
	''' fills the reference-table list.
	''' </summary>
	Protected Overrides Sub initial()

		mCPEx = New ApiException

		' ReDim with 18 gives 19 slots, indices 0 to 18, so adding a table means raising this
		' bound and assigning the new index.
		ReDim mVarRefTableList(18)
		mVarRefTableList(0) = "Campaign"
		mVarRefTableList(1) = "CandidateScenario"
		mVarRefTableList(2) = "Competitor"
		mVarRefTableList(3) = "Contact"
		mVarRefTableList(4) = "Customer"
		mVarRefTableList(5) = "Engagement"
		mVarRefTableList(6) = "Opportunity"
		mVarRefTableList(7) = "PortfolioItemMetrics"
		mVarRefTableList(8) = "Product"
		mVarRefTableList(9) = "Project"
		mVarRefTableList(10) = "ProjPortfolioScenario"
		mVarRefTableList(11) = "Request"
		mVarRefTableList(12) = "RequestScenario"
		mVarRefTableList(13) = "ResDemandScenario"
		mVarRefTableList(14) = "Resource"
		mVarRefTableList(15) = "ResourceRequest"
		mVarRefTableList(16) = "RollupPortfolioItemMetrics"
		mVarRefTableList(17) = "Task"
		mVarRefTableList(18) = "WFStep"

	End Sub

	''' <summary>
	''' Checks a version in this order and returns the first failing code, or 0: attachment id,
	''' title, category, subcategory, optional project id, configured code fields, configured text
	''' fields, then reference table. sKM is changed in place: its CodeList and TextList may be
	''' filled, and its ReferenceTable is trimmed.
	''' </summary>
	Private Function ValidateKMData(ByRef sKM As ApiKMVersion, ByVal bValidate As Boolean) As Integer
		' -------------------------------------------------------------------------------------
		' Function Name: ValidateKMData
		' Purpose: Validate input data
		' --------------------------------------------------------------------------------------
		' Returns :

		' Parameters: sKM
		' -------------------------------------------------------------------------------------
		Dim bTmpValid As Boolean
		Dim oStack As New System.Diagnostics.StackFrame
		Dim ret As Integer
		Dim Ind As Integer
		Dim bFlag As Boolean
		Dim sTmp As String
		Dim ex As ApiException = mCPEx.Clone()

		Try

			mCPEx.SetSource(oStack)
			oStack = Nothing

			' Returns CPERR_CONNECTION_NOT_VALID before reading any field when the connection
			' check fails.
			If mCPCon.ValidateConnection <> CPERR_SUCCESS Then
				ret = CPERR_CONNECTION_NOT_VALID
				ex.SetError(ret)
				Exit Try
			End If

			With sKM

				' OrElse skips IsValidId when the trimmed id is empty.
				If Len(Trim(.AttachmentId)) = 0 OrElse Not IsValidId(.AttachmentId) Then
					ret = CPERR_NULLPARAMETER
					ex.SetError(ret, "AttachmentId is missing or not a valid uniqueidentifier", False)
					Exit Try
				End If

				' Title only has to be non-blank after Trim; its length is limited later, when
				' KMUpdateVersion truncates it.
				If Len(Trim(.Title)) = 0 Then
					ret = CPERR_REQUIRED_TITLE
					ex.SetError(ret)
					Exit Try
				End If

				If Len(Trim(.Category)) = 0 OrElse Not IsValidId(.Category) Then
					ret = CPERR_REQUIRED_CATEGORY
					ex.SetError(ret, "Category is missing or not a valid uniqueidentifier", False)
					Exit Try
				End If

				If Len(Trim(.SubCategory)) = 0 OrElse Not IsValidId(.SubCategory) Then
					ret = -1003
					ex.SetError(ret, "SubCategory is missing or not a valid uniqueidentifier", False)
					Exit Try
				End If

				' ProjectId is optional, and only a non-blank value must be a valid id.
				If Len(Trim(.ProjectId)) > 0 And Not IsValidId(.ProjectId, True) Then
					ret = CPERR_NULLPARAMETER
					ex.SetError(ret, "ProjectId is not a valid uniqueidentifier", False)
					Exit Try
				End If

				' The configuration is fetched once per instance. GetCodeTextFields also stores it
				' in this object's mvarCodeList, while its result is assigned to sKM.
				If Not IsArray(.CodeList) Then
					.CodeList = GetCodeTextFields(mCPCon.AlbezoUserId, "Code")
				End If
				' Columns are the configured fields and row 3 is the mandatory flag. Example: with
				' KMCode2 mandatory and KMCode1 optional, an empty KMCode2 returns
				' CPERR_REQUIRED_KMCODE2 while an empty KMCode1 passes. When every code field is
				' disabled the single column holds Nothing: CBool gives False, no case matches,
				' and it is skipped.
				For Ind = 0 To UBound(.CodeList, 2)
					bTmpValid = CBool(.CodeList(3, Ind))
					sTmp = .CodeList(0, Ind)
					If bTmpValid Then
						'Mandatory
						Select Case sTmp
							Case "KMCode1"
								If .KMCode1.Length <> 0 Then
									If IsValidId(.KMCode1) AndAlso sKM.KMCode1.Length <> 0 Then
										' Continue For moves on to the next configured field;
										' falling through to the lines below means the value was
										' empty or not a valid id.
										Continue For
									End If
								End If

								ret = CPERR_REQUIRED_KMCODE1
								ex.SetError(ret, "KMCode1 is missing or not a valid uniqueidentifier", False)
								Exit Try

							Case "KMCode2"
								If .KMCode2.Length <> 0 Then
									If IsValidId(.KMCode2) Then
										Continue For
									End If
								End If

								ret = CPERR_REQUIRED_KMCODE2
								ex.SetError(ret, "KMCode2 is missing or not a valid uniqueidentifier", False)
								Exit Try

							Case "KMCode3"
								If .KMCode3.Length <> 0 Then
									If IsValidId(.KMCode3) Then
										Continue For
									End If
								End If

								ret = CPERR_REQUIRED_KMCODE3
								ex.SetError(ret, "KMCode3 is missing or not a valid uniqueidentifier", False)
								Exit Try

						End Select
					Else
						'NOT Mandatory
						Select Case sTmp
							Case "KMCode1"
								' An optional code may be empty, but when present it must be a
								' valid id; And evaluates IsValidId even for the empty string.
								If .KMCode1.Length > 0 And Not IsValidId(.KMCode1) Then
									ret = CPERR_NULLPARAMETER
									ex.SetError(ret, "KMCode1 is not a valid uniqueidentifier", False)
									Exit Try
								End If

							Case "KMCode2"
								If .KMCode2.Length > 0 And Not IsValidId(.KMCode2) Then
									ret = CPERR_NULLPARAMETER
									ex.SetError(ret, "KMCode2 is not a valid uniqueidentifier", False)
									Exit Try
								End If

							Case "KMCode3"
								If .KMCode3.Length > 0 And Not IsValidId(.KMCode3) Then
									ret = CPERR_NULLPARAMETER
									ex.SetError(ret, "KMCode3 is not a valid uniqueidentifier", False)
									Exit Try
								End If

						End Select
					End If
				Next

				' Text configuration is cached on sKM in the same way as the code configuration.
				If Not IsArray(.TextList) Then
					.TextList = GetCodeTextFields(mCPCon.AlbezoUserId, "Text")
				End If
				' Text fields only have a presence rule: a mandatory text must be non-empty with
				' no format check, and optional texts are not checked.
				For Ind = 0 To UBound(.TextList, 2)
					sTmp = .TextList(0, Ind)
					bTmpValid = CBool(.TextList(3, Ind))

					If bTmpValid Then
						Select Case sTmp
							Case "KMText1"
								If .KMText1.Length = 0 Then
									ret = CPERR_REQUIRED_KMTEXT1
									ex.SetError(ret)
									Exit Try
								End If

							Case "KMText2"
								If .KMText2.Length = 0 Then
									ret = CPERR_REQUIRED_KMTEXT2
									ex.SetError(ret)
									Exit Try
								End If

							Case "KMText3"
								If .KMText3.Length = 0 Then
									ret = CPERR_REQUIRED_KMTEXT3
									ex.SetError(ret)
									Exit Try
								End If

						End Select
					End If

				Next

				' The trimmed value is written back to sKM, so the caller's object keeps it; an
				' empty reference table skips the check.
				.ReferenceTable = Trim(.ReferenceTable)
				If .ReferenceTable.Length <> 0 Then

					For Ind = 0 To .mVarRefTableList.Length - 1
						' Matching ignores case: ' project ' trims to 'project', its upper-case
						' form equals that of the 'Project' entry, so bFlag is set.
						If .ReferenceTable.ToUpper = mVarRefTableList(Ind).ToUpper Then
							bFlag = True
							Exit For
						End If
					Next

					' A name outside the list is reported with the name in brackets as the error
					' detail.
					If Not bFlag Then
						ret = CPERR_INVALID_REFERENCE_TABLE
						ex.SetError(ret, "[" & .ReferenceTable & "]", False)
						Exit Try
					End If
				End If
			End With


		Catch excError As Exception
			ex.CopyError(excError, False)
			ret = CPERR_UNKNOWN

		Finally
			With mCPEx
				.CopyError(ex)
				.WriteLogs()
			End With
		End Try

		Return ret
	End Function

	''' <summary>
	''' Builds the Object(3, n) configuration array for the code fields when sType is 'Code', and
	''' for the text fields for any other sType. It keeps only the fields not disabled for the
	''' resource's language, and also stores the result in mvarCodeList or mvarTextList. On an error
	''' it returns whatever was built, which may still be the initial 1-by-1 array.
	''' </summary>
	Private Function GetCodeTextFields(ByVal sResourceId As String, ByVal sType As String) As Object(,)
		'----------------------------
		'Get Code1, Code2, Code3, Text1, Text2 and Text3 fields
		'----------------------------
		Dim rsArticle As ADODB.Recordset
		Dim rsCodeDetail As ADODB.Recordset
		Dim sGlobalWorkgroupId As String = ""
		Dim sWorkgroupId As String = ""
		Dim sResourceLanguage As String = ""
		Dim sCode1Caption As String = ""
		Dim sCode2Caption As String = ""
		Dim sCode3Caption As String = ""
		Dim sText1Caption As String = ""
		Dim sText2Caption As String = ""
		Dim sText3Caption As String = ""
		Dim bCode1Disabled As Boolean
		Dim bCode2Disabled As Boolean
		Dim bCode3Disabled As Boolean
		Dim bText1Disabled As Boolean
		Dim bText2Disabled As Boolean
		Dim bText3Disabled As Boolean
		Dim bCode1Mand As Boolean
		Dim bCode2Mand As Boolean
		Dim bCode3Mand As Boolean
		Dim bText1Mand As Boolean
		Dim bText2Mand As Boolean
		Dim bText3Mand As Boolean
		Dim vtmpIleList(0, 0) As Object
		Dim ritem() As Object
		Dim vTemp(1) As String
		Dim sTmp As String = ""
		Dim Ind As Short
		Dim bFirstItem As Boolean
		Dim oStack As New System.Diagnostics.StackFrame
		Dim ex As ApiException = mCPEx.Clone()


		Try
			mCPEx.SetSource(oStack)
			oStack = Nothing

			If mCPCon.ValidateConnection <> CPERR_SUCCESS Then
				ex.SetError(CPERR_CONNECTION_NOT_VALID)
				Exit Try
			End If
			' OrElse keeps IsValidId from running on an empty id.
			If sResourceId.Length = 0 OrElse Not IsValidId(sResourceId, True) Then
				ex.SetError(CPERR_NULLPARAMETER)
				Exit Try
			End If

			'Get resource's language
			rsArticle = oUtility.ExecuteSP(mCPCon.ADOConnectionString, "GetResourceInformation", {"ResourceId", adGuid, adParamInput, Nothing, sResourceId})
			' A Nothing recordset stops with CPERR_RECORDNOTFOUND, but an empty one continues with
			' blank workgroup ids and a blank language.
			If rsArticle Is Nothing Then
				ex.SetError(CPERR_RECORDNOTFOUND)
				Exit Try
			End If
			' Only the first row supplies the global workgroup, the workgroup and the language.
			If Not rsArticle.EOF Then
				sGlobalWorkgroupId = rsArticle.Fields("GlobalWorkgroupId").Value
				sWorkgroupId = rsArticle.Fields("WorkgroupId").Value
				sResourceLanguage = rsArticle.Fields("dbLanguage").Value
			End If

			Dim oKM As New KnowledgeManagement.KnowledgeManagement
			' The six flag variables passed here are read below as the disabled and mandatory
			' settings, one for each of the Code1–3 and Text1–3 fields. The captions are filled by
			' reference through GetKMCodeTextCaptions.
			oKM.IsKMUnUsed(mCPCon.ADOConnectionString, sResourceLanguage, bCode1Disabled, bCode2Disabled, bCode3Disabled, bText1Disabled, bText2Disabled, bText3Disabled)
			oKM.IsKMMandatory(mCPCon.ADOConnectionString, sResourceLanguage, bCode1Mand, bCode2Mand, bCode3Mand, bText1Mand, bText2Mand, bText3Mand)
			GetKMCodeTextCaptions("KM", sResourceLanguage, sCode1Caption, sCode2Caption, sCode3Caption, sText1Caption, sText2Caption, sText3Caption)

			' ReDim Preserve can only grow the last dimension, so the four attributes form the
			' first dimension and the fields the second. The first enabled field fills column 0,
			' and each later one first adds a column. Example: with KMCode1 disabled, KMCode2
			' fills column 0 and KMCode3 grows the array to (3, 1) to fill column 1.
			ReDim vtmpIleList(3, 0)
			bFirstItem = True
			If sType = "Code" Then
				If Not bCode1Disabled Then
					If bFirstItem Then
						bFirstItem = False
					Else
						ReDim Preserve vtmpIleList(3, UBound(vtmpIleList, 2) + 1)
					End If

					vtmpIleList.SetValue("KMCode1", 0, UBound(vtmpIleList, 2))
					vtmpIleList.SetValue(sCode1Caption, 1, UBound(vtmpIleList, 2))
					vtmpIleList.SetValue("", 2, UBound(vtmpIleList, 2)) 'store index or code value
					vtmpIleList.SetValue(bCode1Mand, 3, UBound(vtmpIleList, 2))

					'get code details, and store into vitm() array
					rsCodeDetail = GetCodeDetails("KMCode1", sGlobalWorkgroupId, sWorkgroupId)
					' If the recordset has no rows, sTmp stays empty, the final search matches no
					' field name, and row 2 keeps the empty string set above.
					ReDim ritem(0)
					ritem.SetValue("", 0)
					sTmp = ""
					If Not rsCodeDetail Is Nothing Then

						Do While Not rsCodeDetail.EOF
							vTemp.SetValue(rsCodeDetail.Fields("Description").Value, 0) 'description
							vTemp.SetValue(rsCodeDetail.Fields("Code").Value, 1) 'code value
							' sTmp marks whether a record has been taken for this field: the first
							' record fills ritem(0), and each later one grows ritem by one and
							' appends vTemp.
							If sTmp = "" Then
								sTmp = "KMCode1"
								ritem.SetValue(vTemp, 0)
							ElseIf sTmp = "KMCode1" Then
								ReDim Preserve ritem(ritem.GetUpperBound(0) + 1)
								ritem.SetValue(vTemp, ritem.GetUpperBound(0))
							Else
								For Ind = 0 To vtmpIleList.GetUpperBound(1)
									If vtmpIleList.GetValue(0, Ind).ToString = sTmp Then
										vtmpIleList.SetValue(ritem, 2, Ind)
										Exit For
									End If
								Next
								sTmp = "KMCode1"
								ritem.SetValue(vTemp, 0)
							End If

							rsCodeDetail.MoveNext()
						Loop

						' After the loop, ritem is stored in row 2 of the column whose name equals
						' sTmp, which is this field's column.
						For Ind = 0 To vtmpIleList.GetUpperBound(1)
							If vtmpIleList.GetValue(0, Ind).ToString = sTmp Then
								vtmpIleList.SetValue(ritem, 2, Ind)
								Exit For
							End If
						Next
					Else
						' A Nothing recordset from GetCodeDetails records an error and stops the
						' build, leaving the array filled only up to this field.
						ex.SetError(1)
						Exit Try
					End If
				End If
				If Not bCode2Disabled Then
					If bFirstItem Then
						bFirstItem = False
					Else
						ReDim Preserve vtmpIleList(3, UBound(vtmpIleList, 2) + 1)
					End If

					vtmpIleList.SetValue("KMCode2", 0, UBound(vtmpIleList, 2))
					vtmpIleList.SetValue(sCode2Caption, 1, UBound(vtmpIleList, 2))
					vtmpIleList.SetValue("", 2, UBound(vtmpIleList, 2)) 'store index or code value
					vtmpIleList.SetValue(bCode2Mand, 3, UBound(vtmpIleList, 2))

					'get code details, and store into vitm() array
					rsCodeDetail = GetCodeDetails("KMCode2", sGlobalWorkgroupId, sWorkgroupId)
					ReDim ritem(0)
					ritem.SetValue("", 0)
					sTmp = ""
					If Not rsCodeDetail Is Nothing Then

						Do While Not rsCodeDetail.EOF
							vTemp(0) = rsCodeDetail.Fields("Description").Value 'description
							vTemp(1) = rsCodeDetail.Fields("Code").Value 'code value
							If sTmp = "" Then
								sTmp = "KMCode2"
								ritem.SetValue(vTemp, 0)
							ElseIf sTmp = "KMCode2" Then
								ReDim Preserve ritem(ritem.GetUpperBound(0) + 1)
								ritem.SetValue(vTemp, ritem.GetUpperBound(0))
							Else
								For Ind = 0 To vtmpIleList.GetUpperBound(1)
									If vtmpIleList.GetValue(0, Ind) = sTmp Then
										vtmpIleList.SetValue(ritem, 2, Ind)
										Exit For
									End If
								Next
								sTmp = "KMCode2"
								ritem.SetValue(vTemp, 0)
							End If
							rsCodeDetail.MoveNext()
						Loop

						For Ind = 0 To vtmpIleList.GetUpperBound(1)
							If vtmpIleList.GetValue(0, Ind) = sTmp Then
								vtmpIleList.SetValue(ritem, 2, Ind)
								Exit For
							End If
						Next
					Else
						ex.SetError(1)
						Exit Try
					End If
				End If
				If Not bCode3Disabled Then
					If bFirstItem Then
						bFirstItem = False
					Else
						ReDim Preserve vtmpIleList(3, UBound(vtmpIleList, 2) + 1)
					End If

					vtmpIleList.SetValue("KMCode3", 0, UBound(vtmpIleList, 2))
					vtmpIleList.SetValue(sCode3Caption, 1, UBound(vtmpIleList, 2))
					vtmpIleList.SetValue("", 2, UBound(vtmpIleList, 2)) 'store index or code value
					vtmpIleList.SetValue(bCode3Mand, 3, UBound(vtmpIleList, 2))

					'get code details, and store into vitm() array
					rsCodeDetail = GetCodeDetails("KMCode3", sGlobalWorkgroupId, sWorkgroupId)
					ReDim ritem(0)
					ritem.SetValue("", 0)
					sTmp = ""
					If Not rsCodeDetail Is Nothing Then

						Do While Not rsCodeDetail.EOF
							vTemp(0) = rsCodeDetail.Fields("Description").Value 'description
							vTemp(1) = rsCodeDetail.Fields("Code").Value 'code value

							If sTmp = "" Then
								sTmp = "KMCode3"
								ritem.SetValue(vTemp, 0)
							ElseIf sTmp = "KMCode3" Then
								ReDim Preserve ritem(ritem.GetUpperBound(0) + 1)
								ritem.SetValue(vTemp, ritem.GetUpperBound(0))
							Else
								For Ind = 0 To vtmpIleList.GetUpperBound(1)
									If vtmpIleList.GetValue(0, Ind) = sTmp Then
										vtmpIleList.SetValue(ritem, 2, Ind)
										Exit For
									End If
								Next
								sTmp = "KMCode3"
								ritem.SetValue(vTemp, 0)
							End If
							rsCodeDetail.MoveNext()
						Loop

						For Ind = 0 To vtmpIleList.GetUpperBound(1)
							If vtmpIleList.GetValue(0, Ind) = sTmp Then
								vtmpIleList.SetValue(ritem, 2, Ind)
								Exit For
							End If
						Next

					Else
						ex.SetError(1, "", False)
						Exit Try
					End If
				End If
				' Stored on this instance and also returned.
				mvarCodeList = vtmpIleList
			Else
				' Text fields carry no details, so row 2 stays an empty string for them.
				If Not bText1Disabled Then
					If bFirstItem Then
						bFirstItem = False
					Else
						ReDim Preserve vtmpIleList(3, UBound(vtmpIleList, 2) + 1)
					End If

					vtmpIleList.SetValue("KMText1", 0, UBound(vtmpIleList, 2))
					vtmpIleList.SetValue(sText1Caption, 1, UBound(vtmpIleList, 2))
					vtmpIleList.SetValue("", 2, UBound(vtmpIleList, 2)) 'store index or code value
					vtmpIleList.SetValue(bText1Mand, 3, UBound(vtmpIleList, 2))
				End If
				If Not bText2Disabled Then
					If bFirstItem Then
						bFirstItem = False
					Else
						ReDim Preserve vtmpIleList(3, UBound(vtmpIleList, 2) + 1)
					End If

					vtmpIleList.SetValue("KMText2", 0, UBound(vtmpIleList, 2))
					vtmpIleList.SetValue(sText2Caption, 1, UBound(vtmpIleList, 2))
					vtmpIleList.SetValue("", 2, UBound(vtmpIleList, 2)) 'store index or code value
					vtmpIleList.SetValue(bText2Mand, 3, UBound(vtmpIleList, 2))
				End If
				If Not bText3Disabled Then
					If bFirstItem Then
						bFirstItem = False
					Else
						ReDim Preserve vtmpIleList(3, UBound(vtmpIleList, 2) + 1)
					End If

					vtmpIleList.SetValue("KMText3", 0, UBound(vtmpIleList, 2))
					vtmpIleList.SetValue(sText3Caption, 1, UBound(vtmpIleList, 2))
					vtmpIleList.SetValue("", 2, UBound(vtmpIleList, 2)) 'store index or code value
					vtmpIleList.SetValue(bText3Mand, 3, UBound(vtmpIleList, 2))
				End If
				mvarTextList = vtmpIleList
			End If

		Catch excError As Exception
			ex.CopyError(excError, True)
		Finally
			With mCPEx
				.CopyError(ex)
				.WriteLogs()
			End With
		End Try

		Return vtmpIleList
	End Function

	''' <summary>
	''' Returns the code values for one of KMCode1–3 within the given workgroups, taken from the
	''' legacy PopulateKMCode call; GetCodeTextFields reads its Description and Code columns.
	''' </summary>
	Private Function GetCodeDetails(ByVal LoadEntity As String, ByVal sGlobalWorkgroupId As String, _
									ByVal sWorkgroupId As String) As ADODB.Recordset
		'----------------------------
		'Get Code1, Code2 and Code3 values and descriptions
		'----------------------------
		Dim rs As New ADODB.Recordset
		Dim oStack As New System.Diagnostics.StackFrame
		Dim ex As ApiException = mCPEx.Clone()

		Try
			mCPEx.SetSource(oStack)
			oStack = Nothing

			If mCPCon.ValidateConnection <> CPERR_SUCCESS Then
				ex.SetError(CPERR_CONNECTION_NOT_VALID)
				Exit Try

			Else
				rs = New KnowledgeManagement.KnowledgeManagement() _
					 .PopulateKMCode(mCPCon.ADOConnectionString, LoadEntity, sGlobalWorkgroupId, sWorkgroupId)
				If rs Is Nothing Then
					ex.SetError(CPERR_RECORDNOTFOUND)
					Exit Try

				End If
			End If

		Catch excError As Exception
			ex.CopyError(excError, True)

		Finally
			With mCPEx
				.CopyError(ex)
				.WriteLogs()
			End With
		End Try

		Return rs
	End Function

	''' <summary>
	''' Fills the six caption arguments by reference from the MTS_GetCodeTextCaptions procedure. It
	''' returns 0 unless the connection check fails or the procedure yields no recordset, and a
	''' caption with no matching row keeps the value the caller passed in.
	''' </summary>
	Private Function GetKMCodeTextCaptions(ByVal sType As String, ByVal sLanguage As String, _
		   ByRef sCode1Caption As String, ByRef sCode2Caption As String, ByRef sCode3Caption As String, _
		   ByRef sText1Caption As String, ByRef sText2Caption As String, ByRef sText3Caption As String) As Integer
		'----------------------------
		'Get Global KM code caption information
		'----------------------------
		Dim rsCodecaption As ADODB.Recordset
		Dim sTmp As String
		Dim oStack As New System.Diagnostics.StackFrame
		Dim ex As ApiException = mCPEx.Clone()
		Dim ret As Integer


		Try
			mCPEx.SetSource(oStack)
			oStack = Nothing

			With ex
				If mCPCon.ValidateConnection <> CPERR_SUCCESS Then
					ret = CPERR_CONNECTION_NOT_VALID
					.SetError(ret)
					Exit Try

				End If
				'Customer caption
				rsCodecaption = oUtility.ExecuteSP(mCPCon.ADOConnectionString, _
									"MTS_GetCodeTextCaptions", _
									New Object() _
									{New String() {"Language", AdVarChar, adParamInput, 3, sLanguage}, _
									 New String() {"Type", AdVarChar, adParamInput, 15, sType}, _
									 New Object() {"ITDFlag", adBoolean, adParamInput, Nothing, 0}})

				' A Nothing result is treated as a failed procedure call; ITDFlag is sent as 0 and
				' Language is sized to 3 characters.
				If rsCodecaption Is Nothing Then
					ret = CPERR_UNKNOWN 'Invalid Stored procedure or parameters
					.SetError(ret)
					Exit Try
				End If

				If Not rsCodecaption.EOF Then
					Do While Not rsCodecaption.EOF
						sTmp = rsCodecaption.Fields("caption").Value & vbNullString
						' Item names carry sType as a prefix. With sType 'KM', a row whose Item is
						' 'KMText2' sets sText2Caption, and rows with other items are ignored. A
						' later row with the same Item overwrites the earlier caption.
						Select Case rsCodecaption.Fields("Item").Value & Nothing
							Case sType & "Code1"
								sCode1Caption = sTmp
							Case sType & "Code2"
								sCode2Caption = sTmp
							Case sType & "Code3"
								sCode3Caption = sTmp
							Case sType & "Text1"
								sText1Caption = sTmp
							Case sType & "Text2"
								sText2Caption = sTmp
							Case sType & "Text3"
								sText3Caption = sTmp
						End Select

						rsCodecaption.MoveNext()
					Loop
				End If

			End With

		Catch excError As Exception
			ex.CopyError(excError, True)
		Finally
			With mCPEx
				.CopyError(ex)
				.WriteLogs()
			End With
		End Try

		Return ret
	End Function

	''' <summary>
	''' Runs after deserialization and replaces Nothing string properties with empty strings,
	''' because ValidateKMData and KMUpdateVersion call Length on several of them. Title, ProjectId,
	''' Password, CreatedBy and VersionId are not normalised here.
	''' </summary>
	<OnDeserialized()> _
	Private Sub OnDeserialized(ByVal context As StreamingContext)

		If AttachmentId Is Nothing Then
			AttachmentId = String.Empty
		End If

		If Category Is Nothing Then
			Category = String.Empty
		End If

		If Comment Is Nothing Then
			Comment = String.Empty
		End If

		If Description Is Nothing Then
			Description = String.Empty
		End If

		If FileDescription Is Nothing Then
			FileDescription = String.Empty
		End If

		If FileExtension Is Nothing Then
			FileExtension = String.Empty
		End If

		If FileName Is Nothing Then
			FileName = String.Empty
		End If

		If Keywords Is Nothing Then
			Keywords = String.Empty
		End If

		If KMCode1 Is Nothing Then
			KMCode1 = String.Empty
		End If

		If KMCode2 Is Nothing Then
			KMCode2 = String.Empty
		End If

		If KMCode3 Is Nothing Then
			KMCode3 = String.Empty
		End If

		If KMText1 Is Nothing Then
			KMText1 = String.Empty
		End If

		If KMText2 Is Nothing Then
			KMText2 = String.Empty
		End If

		If KMText3 Is Nothing Then
			KMText3 = String.Empty
		End If

		If SortOrder Is Nothing Then
			SortOrder = String.Empty
		End If

		If SubCategory Is Nothing Then
			SubCategory = String.Empty
		End If

		If ReferenceId Is Nothing Then
			ReferenceId = String.Empty
		End If

		If ReferenceTable Is Nothing Then
			ReferenceTable = String.Empty
		End If

		If WebLink Is Nothing Then
			WebLink = String.Empty
		End If

	End Sub

#End Region

End Class
