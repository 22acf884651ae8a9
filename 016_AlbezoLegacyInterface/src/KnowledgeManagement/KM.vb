Imports ADODB

Namespace KnowledgeManagement

	''' <summary>
	''' COM clients create this class by its ProgId, and the AutoDual class interface exposes every
	''' public function. The functions read and write KMAttachment rows and the optional
	''' CustomerHistory entry, or fetch lookup lists and code/text field settings. They all report
	''' failures the same way. The return value is set to a failure marker (Nothing, DBNull, False
	''' or -1), and then COMUtils.RaiseErrorToEventLog is called. The connection string they use is
	''' msConnectionString, which is not declared in this class body.
	''' </summary>
	<System.Runtime.InteropServices.ProgId("BRITETEC.KnowledgeManagement")> <System.Runtime.InteropServices.Guid("eef12605-cf8f-46d0-a234-0186f7013ec5")> <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> <System.Runtime.InteropServices.ComVisible(True)> Public Class KnowledgeManagement
		Inherits Executor

		Const msOBJECT_NAME As String = "Albezo.KnowledgeManagement"

		Dim mPrm As ADODB.Parameter = Nothing

		''' <summary>
		''' Finds the first case-insensitive match of sFindString, then the first sEndString at or
		''' after it. The text from the start of the match up to, but not including, the end marker
		''' becomes the span. Every case-insensitive copy of that span in sSource is replaced.
		''' Example: source "a&lt;b&gt;c&lt;/b&gt;", find "&lt;b&gt;", end "&lt;/b&gt;": start is 2
		''' and end is 6, so the span is "&lt;b&gt;c" and the result with "X" is "aX&lt;/b&gt;". The
		''' ByRef arguments are read but never assigned.
		''' </summary>
		Private Function ReplaceString(ByRef sSource As String, ByRef sFindString As String, ByRef sEndString As String, ByRef sReplaceString As String)
			Dim intStartIndex As Integer
			Dim intEndIndex As Integer
			Dim sReplacedString As String

			intStartIndex = InStr(1, sSource, sFindString, vbTextCompare)
			intEndIndex = InStr(intStartIndex, sSource, sEndString, vbTextCompare)

			' With no end marker, the span is intStartIndex characters long, taken from
			' intStartIndex. A match at position 3 therefore replaces the 3 characters from there.
			If intEndIndex > 0 Then
				sReplacedString = Mid(sSource, intStartIndex, intEndIndex - intStartIndex)
			Else
				sReplacedString = Mid(sSource, intStartIndex, intStartIndex)
			End If

			ReplaceString = Replace(sSource, sReplacedString, sReplaceString, 1, -1, vbTextCompare)
		End Function

		''' <summary>
		''' Returns the recordset from the LoadKMSubCategory call for one category and resource.
		''' Both values are bound as GUID input parameters, ResourceId first and CategoryCode
		''' second.
		''' </summary>
		Public Function LoadKMCategoryItems(ByVal sCategoryCode As String, ByVal sResourceId As String)
			Dim lDataParams(1) As Object
			On Error GoTo ErrLabel

			' An empty category code returns Nothing without touching the database.
			If Len(sCategoryCode) = 0 Then Exit Function

			lDataParams(0) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sResourceId}
			lDataParams(1) = New Object() {"CategoryCode", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sCategoryCode}

			' The class connection string is given both in the connection-object position and as
			' the connection string, so no caller connection or transaction takes part.
			LoadKMCategoryItems = COMUtils.MainExecuteSP(msConnectionString, msConnectionString, True, "LoadKMSubCategory", New Object() {lDataParams})
			Exit Function
ErrLabel:
			LoadKMCategoryItems = Nothing
			COMUtils.RaiseErrorToEventLog(True)
		End Function

		''' <summary>
		''' Same pattern as LoadKMCategoryItems, with only the resource GUID bound, and it calls
		''' LoadKMCategory. No empty-input guard is applied to sResourceId.
		''' </summary>
		Public Function LoadKMCategories(ByVal sResourceId As String)
			Dim lDataParams(0) As Object
			On Error GoTo ErrLabel

			lDataParams(0) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sResourceId}

			LoadKMCategories = COMUtils.MainExecuteSP(msConnectionString, msConnectionString, True, "LoadKMCategory", New Object() {lDataParams})
			Exit Function
ErrLabel:
			LoadKMCategories = Nothing
			COMUtils.RaiseErrorToEventLog(True)
		End Function

		''' <summary>
		''' Loads one KMAttachment row by AttachmentId, optionally limited to the columns named in
		''' vFields. For example, vFields "Title","FileName" gives SELECT [Title],[FileName] FROM
		''' KMAttachment WHERE AttachmentId = ?. With no field names it selects every column.
		''' </summary>
		Public Function LoadKMArticle(ByVal sKMId As Object, ParamArray vFields() As Object)
			Dim lsSQL As String
			Dim lDataParams(0) As Object
			Dim i As Int16
			On Error GoTo ErrLabel

			' An empty id returns Nothing, and so does an id of Nothing, because Len(Nothing) is
			' 0.
			If Len(sKMId) = 0 Then Exit Function
			' A ParamArray called with no extra arguments is a zero-length array whose UBound is
			' -1, which selects the SELECT * branch.
			If UBound(vFields) > -1 Then
				lsSQL = "SELECT "
				' Every name goes through QuoteIdentifier before it is spliced into the SQL. A
				' comma goes after each name except the last.
				For i = LBound(vFields) To UBound(vFields)
					If i = UBound(vFields) Then
						lsSQL = lsSQL & QuoteIdentifier(vFields(i))
					Else
						lsSQL = lsSQL & QuoteIdentifier(vFields(i)) & ","
					End If
				Next
				lsSQL = lsSQL & " FROM KMAttachment WHERE AttachmentId = ?"
			Else
				lsSQL = "SELECT * FROM KMAttachment WHERE AttachmentId = ?"
			End If
			' The id is bound rather than concatenated, as the single "?" in either form of the
			' query.
			lDataParams(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sKMId}
			LoadKMArticle = COMUtils.MainExecute(msConnectionString, msConnectionString, True, lsSQL, New Object() {lDataParams})
			Exit Function
ErrLabel:
			LoadKMArticle = Nothing
			COMUtils.RaiseErrorToEventLog(True)
		End Function

		''' <summary>
		''' Inserts a new KMAttachment row and returns its generated AttachmentId, or DBNull on
		''' failure. Each vParameters element is an array whose index 0 is the column name and index
		''' 3 is the value. When sHistoryTrace is non-empty and server settings enable it, a
		''' CustomerHistory row is also written. Everything runs in the transaction of a
		''' TransactionHelper built over the class connection string.
		''' </summary>
		Public Function SaveKMArticle(ByVal sCreatedById As Object, ByVal sHistoryTrace As String, ByVal ParamArray vParameters() As Object)
			Dim ltrans As New TransactionHelper("", msConnectionString)
			Dim lsSQL, lsValues As String
			Dim i, j As Int16
			Dim FileExtonsion As Object = Nothing
			Dim lvarParams, lvarTemp As Object
			Dim strAttachmentId As String
			Dim rsTemp As Recordset
			On Error GoTo error_handler
			' With no column arrays the function exits before any SQL, returning Nothing.
			If UBound(vParameters) = -1 Then Exit Function
			'CPA 2654: Building the Query using the multi dim Aray and After finding the extention from the filename
			lsSQL = "INSERT INTO KMAttachment(AttachmentId,"
			' The new id is inlined as a quoted literal, so the placeholders start with the first
			' caller column. For example, two columns Title and FileName give VALUES('id',?,?,
			' GetDate(),?,?), which is four placeholders.
			strAttachmentId = COMUtils.GetUniqueId()
			lsValues = "'" & strAttachmentId & "',"
			For i = 0 To UBound(vParameters)
				lsSQL = lsSQL & QuoteIdentifier(vParameters(i)(0)) & ","
				lsValues = lsValues & "?,"
			Next
			' CreatedOn comes from the server's GetDate(). The last two placeholders must be
			' CreatedBy and FileExtension, in that order, to match lvarParams(j + 1) and
			' lvarParams(j + 2).
			lsSQL = lsSQL & "CreatedOn, CreatedBy,FileExtension) VALUES(" & lsValues & " GetDate(),?,?)"
			' Only an element named exactly "FileName" supplies the extension, and if several
			' match, the last one wins. If none matches, FileExtonsion stays Nothing.
			For i = 0 To UBound(vParameters)
				If vParameters(i)(0) = "FileName" Then
					FileExtonsion = GetExtension(CStr(vParameters(i)(3)))
				End If
			Next
			' The converted array's upper bound j is the anchor for the two extra slots. The
			' placeholder count only matches if the conversion yields one entry per vParameters
			' element, in the same order.
			lvarTemp = COMUtils.ASPParmTOADOParm(New Object() {vParameters})
			j = UBound(lvarTemp)
			ReDim lvarParams(j + 2)
			For i = 0 To j
				lvarParams(i) = lvarTemp(i)
			Next
			lvarParams(j + 1) = New Object() {"CreatedBy", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, sCreatedById}
			lvarParams(j + 2) = New Object() {"FileExtension", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 10, FileExtonsion}
			' The insert and the history writes run in the same helper transaction. A failure in
			' any later step therefore rolls the new attachment back as well.
			ltrans.StartTransactionIfNotStarted()
			COMUtils.MainExecute(ltrans, msConnectionString, True, lsSQL, New Object() {lvarParams})
			' The id is returned here, but the error handler replaces it with DBNull if the
			' history steps fail afterwards.
			SaveKMArticle = strAttachmentId
			' Any non-empty trace string counts as true and enables the history path. An empty
			' string skips it.
			If Len(sHistoryTrace) Then
				Dim lfCustomerHistoryTracking As Boolean
				Dim sTrace As String
				lsSQL = "Select CustomerHistoryTracking from ServerSettings"
				ltrans.StartTransactionIfNotStarted()
				' Reads CustomerHistoryTracking from ServerSettings. If that table has no row,
				' reading the field at EOF raises an error, which goes to the handler and aborts
				' the whole save.
				rsTemp = COMUtils.MainExecute(ltrans, msConnectionString, True, lsSQL)
				lfCustomerHistoryTracking = rsTemp.Fields("CustomerHistoryTracking").Value
				rsTemp.Close()
				If lfCustomerHistoryTracking Then
					' The creator's Name is looked up only among resources that are not deleted.
					' If none is found, the trace is empty, but the history row is still inserted.
					lsSQL = "Select Name, AlternateName FROM Resources where ResourceId = ? AND Deleted = 0"
					lvarParams = New Object(0) {}
					lvarParams(0) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, sCreatedById}
					ltrans.StartTransactionIfNotStarted()
					rsTemp = COMUtils.MainExecute(ltrans, msConnectionString, True, lsSQL, New Object() {lvarParams})
					If Not rsTemp.EOF Then
						sTrace = sHistoryTrace & rsTemp.Fields("Name").Value
					Else
						sTrace = ""
					End If
					rsTemp.Close()
					lsSQL = "Insert INTO CustomerHistory (CustomerId, HistoryId, CustomerHistoryType, Filter, Trace, Comments, CreatedBy) Values(?,?,?,0,?,?,?)"
					lvarParams = New Object(5) {}
					' The customer id is the value (index 3) of the ninth column array. Callers
					' that want history must therefore pass at least nine columns, with the
					' customer id ninth. With fewer, the index error aborts the insert too.
					lvarParams(0) = New Object() {"CustomerId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, vParameters(8)(3)}
					lvarParams(1) = New Object() {"HistoryId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, COMUtils.GetUniqueId()}
					' The history type is always the literal "Knowledge Item", and the Filter
					' column is fixed to 0 in the SQL text.
					lvarParams(2) = New Object() {"Type", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 15, "Knowledge Item"}
					lvarParams(3) = New Object() {"Trace", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 1024, sTrace}
					lvarParams(4) = New Object() {"Comments", DataTypeEnum.adLongVarWChar, ParameterDirectionEnum.adParamInput, 2048, ""}
					lvarParams(5) = New Object() {"CreatedBy", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, sCreatedById}
					ltrans.StartTransactionIfNotStarted()
					COMUtils.MainExecute(ltrans, msConnectionString, True, lsSQL, New Object() {lvarParams})
					rsTemp = Nothing
				End If
			End If
			' Commit happens only after both the insert and the optional history row have
			' succeeded.
			ltrans.CompleteTransactionIfActive()
			Exit Function
error_handler:
			' The handler may run with the recordset still open, for example if reading a field
			' failed, so it closes it only when its State is open.
			If Not rsTemp Is Nothing Then
				If rsTemp.State = ADODB.ObjectStateEnum.adStateOpen Then
					rsTemp.Close()
				End If
				rsTemp = Nothing
			End If
			' The transaction is rolled back before the return value is set and the error is
			' reported.
			ltrans.AbortTransactionIfActive()
			SaveKMArticle = DBNull.Value
			COMUtils.RaiseErrorToEventLog(True)
			COMUtils.RaiseErrorToEventLog(True)
		End Function

		''' <summary>
		''' Loads an attachment joined to one of its KMVersion rows, chosen by VersionId, through
		''' the caller's connection. vFields works as in LoadKMArticle. Table-qualified names are
		''' allowed: "KM.Title" becomes [KM].[Title]. With no fields, SELECT * returns the columns
		''' of both tables.
		''' </summary>
		Public Function LoadKMArticleHistory(ByVal oDBConnection As Object, ByVal sVerId As Object, ParamArray vFields() As Object)
			Dim lsSQL As String
			Dim lDataParams(0) As Object
			Dim i As Int16
			On Error GoTo ErrLabel

			' An empty version id returns Nothing without a query.
			If Len(sVerId) = 0 Then Exit Function
			If UBound(vFields) > -1 Then
				lsSQL = "SELECT "
				For i = LBound(vFields) To UBound(vFields)
					If i = UBound(vFields) Then
						lsSQL = lsSQL & QuoteIdentifier(vFields(i))
					Else
						lsSQL = lsSQL & QuoteIdentifier(vFields(i)) & ","
					End If
				Next
				lsSQL = lsSQL & " FROM KMAttachment KM INNER JOIN KMVersion KV ON KV.Attachmentid = KM.Attachmentid and KV.VersionId = ?"
			Else
				lsSQL = "SELECT * FROM KMAttachment KM INNER JOIN KMVersion KV ON KV.Attachmentid = KM.Attachmentid and KV.VersionId = ?"
			End If
			lDataParams(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sVerId}
			LoadKMArticleHistory = COMUtils.MainExecute(oDBConnection, msConnectionString, True, lsSQL, New Object() {lDataParams})
			Exit Function
ErrLabel:
			LoadKMArticleHistory = Nothing
			COMUtils.RaiseErrorToEventLog(True)
		End Function

		''' <summary>
		''' Same insert and history flow as SaveKMArticle, but it uses the caller's connection. The
		''' connection is wrapped in a TransactionHelper, and every statement is executed through
		''' that helper. It returns the new AttachmentId, or DBNull on failure.
		''' </summary>
		Public Function AddKM(ByVal oDBConnection As Object, ByVal sCreatedById As Object, ByVal sHistoryTrace As String, ByVal ParamArray vParameters() As Object)
			Dim ltrans As New TransactionHelper(oDBConnection, msConnectionString)
			' oDBConnection is ByVal, so reassigning it to the helper only affects this call.
			' Every later MainExecute call uses the helper instead of the raw connection.
			oDBConnection = ltrans
			Dim lsSQL As String
			Dim i, j As Int16
			Dim strAttachmentId As String
			'CPA 2654: To Find the Extension from Filename
			Dim lsValues As String
			Dim lvarParams, lvarTemp As Object
			Dim FileExtonsion As Object = Nothing
			Dim rsTemp As Recordset
			On Error GoTo error_handler
			If UBound(vParameters) = -1 Then Exit Function

			' The column list and placeholders are built as in SaveKMArticle. The generated id is
			' inlined, and each caller column adds one "?".
			lsSQL = "INSERT INTO KMAttachment(AttachmentId,"
			strAttachmentId = COMUtils.GetUniqueId()
			lsValues = "'" & strAttachmentId & "',"

			For i = 0 To UBound(vParameters)
				lsSQL = lsSQL & QuoteIdentifier(vParameters(i)(0)) & ","
				lsValues = lsValues & "?,"
			Next
			lsSQL = lsSQL & "CreatedOn, CreatedBy,FileExtension) VALUES(" & lsValues & " GetDate(),?,?)"

			'CPA 2654: Finding the Extension From the filename
			For i = 0 To UBound(vParameters)
				If vParameters(i)(0) = "FileName" Then
					FileExtonsion = GetExtension(vParameters(i)(3))
				End If
			Next
			lvarTemp = COMUtils.ASPParmTOADOParm(New Object() {vParameters})
			j = UBound(lvarTemp)
			ReDim lvarParams(j + 2)
			For i = 0 To j
				lvarParams(i) = lvarTemp(i)
			Next
			lvarParams(j + 1) = New Object() {"CreatedBy", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, sCreatedById}
			lvarParams(j + 2) = New Object() {"FileExtension", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 10, FileExtonsion}
			' The transaction starts only after the SQL and parameters are fully built. Errors
			' while building therefore leave nothing to roll back.
			ltrans.StartTransactionIfNotStarted()
			COMUtils.MainExecute(oDBConnection, msConnectionString, True, lsSQL, New Object() {lvarParams})
			AddKM = strAttachmentId
			If Len(sHistoryTrace) Then
				Dim lfCustomerHistoryTracking As Boolean
				Dim sTrace As String
				lsSQL = "Select CustomerHistoryTracking from ServerSettings"
				ltrans.StartTransactionIfNotStarted()
				rsTemp = COMUtils.MainExecute(oDBConnection, msConnectionString, True, lsSQL)
				lfCustomerHistoryTracking = rsTemp.Fields("CustomerHistoryTracking").Value
				rsTemp.Close()
				If lfCustomerHistoryTracking Then
					lsSQL = "Select Name, AlternateName FROM Resources where ResourceId = ? AND Deleted = 0"
					lvarParams = New Object(0) {}
					lvarParams(0) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, sCreatedById}
					ltrans.StartTransactionIfNotStarted()
					rsTemp = COMUtils.MainExecute(oDBConnection, msConnectionString, True, lsSQL, New Object() {lvarParams})
					If Not rsTemp.EOF Then
						sTrace = sHistoryTrace & rsTemp.Fields("Name").Value
					Else
						sTrace = ""
					End If
					rsTemp.Close()
					lsSQL = "Insert INTO CustomerHistory (CustomerId, HistoryId, CustomerHistoryType, Filter, Trace, Comments, CreatedBy) Values(?,?,?,0,?,?,?)"
					lvarParams = New Object(5) {}
					' As in SaveKMArticle, the history row's CustomerId is read from element 8,
					' index 3, of vParameters.
					lvarParams(0) = New Object() {"CustomerId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, vParameters(8)(3)}
					lvarParams(1) = New Object() {"HistoryId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, COMUtils.GetUniqueId()}
					lvarParams(2) = New Object() {"Type", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 15, "Knowledge Item"}
					lvarParams(3) = New Object() {"Trace", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 1024, sTrace}
					lvarParams(4) = New Object() {"Comments", DataTypeEnum.adLongVarWChar, ParameterDirectionEnum.adParamInput, 2048, ""}
					lvarParams(5) = New Object() {"CreatedBy", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, sCreatedById}
					ltrans.StartTransactionIfNotStarted()
					COMUtils.MainExecute(oDBConnection, msConnectionString, True, lsSQL, New Object() {lvarParams})
					rsTemp = Nothing
				End If
			End If
			' The commit covers the insert and, when written, the history row.
			ltrans.CompleteTransactionIfActive()

			Exit Function
error_handler:
			If Not rsTemp Is Nothing Then
				If rsTemp.State = ADODB.ObjectStateEnum.adStateOpen Then
					rsTemp.Close()
				End If
				rsTemp = Nothing
			End If
			' On any failure, the open recordset is closed, the helper's transaction is aborted,
			' and DBNull is returned.
			ltrans.AbortTransactionIfActive()
			AddKM = DBNull.Value
			COMUtils.RaiseErrorToEventLog(True)
			COMUtils.RaiseErrorToEventLog(True)
		End Function

		''' <summary>
		''' Updates the KMAttachment row identified by sKMId, through the caller's connection
		''' wrapped in a TransactionHelper. It returns True after the statement runs, False on
		''' failure, and Nothing when sKMId is empty. The audit columns depend on UpdatedById. If it
		''' is non-empty, UpdatedOn and UpdatedBy are set; otherwise CreatedOn and CreatedBy are
		''' overwritten.
		''' </summary>
		Public Function UpdateKM(ByVal oDBConnection As Object, ByVal sCreatedById As Object, ByVal UpdatedById As Object, ByVal sKMId As Object, ByVal sHistoryTrace As String, ByVal ParamArray vParameters() As Object)
			Dim ltrans As New TransactionHelper(oDBConnection, msConnectionString)
			oDBConnection = ltrans
			Dim lsSQL As String
			Dim i, j As Int16
			'CPA 2654: Getting the Extension from the Filename
			Dim FileExtonsion As Object = Nothing
			Dim lvarParams, lvarTemp As Object
			Dim rsTemp As Recordset
			On Error GoTo error_handler
			' With no column arrays the SET list holds only the audit, extension and id parts,
			' which is still a valid statement.
			If Len(sKMId) = 0 Then Exit Function
			lsSQL = "UPDATE KMAttachment SET "
			For i = 0 To UBound(vParameters)
				' Each caller column becomes "[name] = ?,". The trailing comma is absorbed by the
				' audit columns appended next.
				lsSQL = lsSQL & QuoteIdentifier(vParameters(i)(0)) & " = ?,"
			Next
			If UpdatedById <> "" Then
				lsSQL = lsSQL & "UpdatedOn = ?, UpdatedBy = ?,FileExtension=? WHERE AttachmentId = ?"
			Else
				lsSQL = lsSQL & "CreatedOn = ?, CreatedBy = ?,FileExtension=? WHERE AttachmentId = ?"
			End If
			'CPA 2654: Finding the Extension From the filename
			For i = 0 To UBound(vParameters)
				If vParameters(i)(0) = "FileName" Then
					FileExtonsion = GetExtension(vParameters(i)(3))
				End If
			Next
			' With no FileName column, FileExtonsion is Nothing, and ISNULL falls back to the
			' stored extension when the bound value is null. A FileName without a dot gives DBNull
			' instead, which keeps the plain form and writes NULL.
			If FileExtonsion Is Nothing Then lsSQL = Replace(lsSQL, "FileExtension=?", "FileExtension=ISNULL(?,FileExtension)")
			lvarTemp = COMUtils.ASPParmTOADOParm(New Object() {vParameters})
			j = UBound(lvarTemp)
			ReDim lvarParams(j)
			For i = 0 To j
				lvarParams(i) = lvarTemp(i)
			Next
			' The four extra values must follow the placeholder order on/by/extension/id. With two
			' columns, indexes 0–1 are the columns, 2 is the timestamp, 3 the user, 4 the
			' extension and 5 the AttachmentId.
			ReDim Preserve lvarParams(j + 4)
			If UpdatedById <> "" Then
				' The timestamp comes from this machine's clock (Now), while the insert methods
				' use the server's GetDate().
				lvarParams(j + 1) = New Object() {"UpdatedOn", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 8, Now}
				lvarParams(j + 2) = New Object() {"UpdatedBy", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, UpdatedById}
				lvarParams(j + 3) = New Object() {"FileExtension", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 10, FileExtonsion}
				lvarParams(j + 4) = New Object() {"AttId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, sKMId}
			Else
				lvarParams(j + 1) = New Object() {"CreatedOn", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 8, Now}
				lvarParams(j + 2) = New Object() {"CreatedBy", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, sCreatedById}
				lvarParams(j + 3) = New Object() {"FileExtension", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 10, FileExtonsion}
				lvarParams(j + 4) = New Object() {"AttId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, sKMId}
			End If
			ltrans.StartTransactionIfNotStarted()
			COMUtils.MainExecute(oDBConnection, msConnectionString, True, lsSQL, New Object() {lvarParams})
			' True is returned without checking the affected-row count. An id that matches no row
			' still reports success.
			UpdateKM = True
			If Len(sHistoryTrace) Then
				Dim lfCustomerHistoryTracking As Boolean
				Dim sTrace As String
				lsSQL = "Select CustomerHistoryTracking from ServerSettings"
				ltrans.StartTransactionIfNotStarted()
				rsTemp = COMUtils.MainExecute(oDBConnection, msConnectionString, True, lsSQL)
				lfCustomerHistoryTracking = rsTemp.Fields("CustomerHistoryTracking").Value
				rsTemp.Close()
				If lfCustomerHistoryTracking Then
					lsSQL = "Select Name, AlternateName FROM Resources where ResourceId = ? AND Deleted = 0"
					lvarParams = New Object(0) {}
					' The history trace and CreatedBy always use sCreatedById, even when the
					' update was stamped with UpdatedById.
					lvarParams(0) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, sCreatedById}
					ltrans.StartTransactionIfNotStarted()
					rsTemp = COMUtils.MainExecute(oDBConnection, msConnectionString, True, lsSQL, New Object() {lvarParams})
					If Not rsTemp.EOF Then
						sTrace = sHistoryTrace & rsTemp.Fields("Name").Value
					Else
						sTrace = ""
					End If
					rsTemp.Close()
					lsSQL = "Insert INTO CustomerHistory (CustomerId, HistoryId, CustomerHistoryType, Filter, Trace, Comments, CreatedBy) Values(?,?,?,0,?,?,?)"
					lvarParams = New Object(5) {}
					' As in the insert methods, the history CustomerId is the value of the ninth
					' column array.
					lvarParams(0) = New Object() {"CustomerId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, vParameters(8)(3)}
					lvarParams(1) = New Object() {"HistoryId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, COMUtils.GetUniqueId()}
					lvarParams(2) = New Object() {"Type", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 15, "Knowledge Item"}
					lvarParams(3) = New Object() {"Trace", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 1024, sTrace}
					lvarParams(4) = New Object() {"Comments", DataTypeEnum.adLongVarWChar, ParameterDirectionEnum.adParamInput, 2048, ""}
					lvarParams(5) = New Object() {"CreatedBy", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, sCreatedById}
					ltrans.StartTransactionIfNotStarted()
					COMUtils.MainExecute(oDBConnection, msConnectionString, True, lsSQL, New Object() {lvarParams})
					rsTemp = Nothing
				End If
			End If
			ltrans.CompleteTransactionIfActive()
			Exit Function
error_handler:
			If Not rsTemp Is Nothing Then
				If rsTemp.State = ADODB.ObjectStateEnum.adStateOpen Then
					rsTemp.Close()
				End If
				rsTemp = Nothing
			End If
			' The update and any history row are rolled back together before False is returned.
			ltrans.AbortTransactionIfActive()
			UpdateKM = False
			COMUtils.RaiseErrorToEventLog(True)
			COMUtils.RaiseErrorToEventLog(True)
		End Function

		''' <summary>
		''' Same update and history logic as UpdateKM. It builds its own TransactionHelper over the
		''' class connection string instead of taking a caller connection, and passes that helper to
		''' every MainExecute call.
		''' </summary>
		Public Function UpdateKMArticle(ByVal sCreatedById As Object, ByVal UpdatedById As Object, ByVal sKMId As Object, ByVal sHistoryTrace As String, ByVal ParamArray vParameters() As Object)
			Dim ltrans As New TransactionHelper("", msConnectionString)
			Dim lsSQL As String
			Dim i, j As Int16
			'CPA 2654: To get Extension from Filename
			Dim lvarParams, lvarTemp As Object
			Dim FileExtonsion As Object = Nothing
			Dim rsTemp As Recordset
			On Error GoTo error_handler
			If Len(sKMId) = 0 Then Exit Function
			lsSQL = "UPDATE KMAttachment SET "
			For i = 0 To UBound(vParameters)
				lsSQL = lsSQL & QuoteIdentifier(vParameters(i)(0)) & " = ?,"
			Next

			If UpdatedById <> "" Then
				lsSQL = lsSQL & "UpdatedOn = ?, UpdatedBy = ?,FileExtension=? WHERE AttachmentId = ?"
			Else
				lsSQL = lsSQL & "CreatedOn = ?, CreatedBy = ?,FileExtension=? WHERE AttachmentId = ?"
			End If
			'CPA 2654: Fiding the Extension from the filename
			For i = 0 To UBound(vParameters)
				If vParameters(i)(0) = "FileName" Then
					FileExtonsion = GetExtension(vParameters(i)(3))
				End If
			Next
			' The ISNULL fallback is chosen only when no FileName column was supplied at all.
			If FileExtonsion Is Nothing Then lsSQL = Replace(lsSQL, "FileExtension=?", "FileExtension=ISNULL(?,FileExtension)")
			lvarTemp = COMUtils.ASPParmTOADOParm(New Object() {vParameters})
			j = UBound(lvarTemp)
			ReDim lvarParams(j)
			For i = 0 To j
				lvarParams(i) = lvarTemp(i)
			Next
			' ReDim Preserve keeps the converted column parameters and adds four slots, filled in
			' the same order as the placeholders appended above.
			ReDim Preserve lvarParams(j + 4)
			If UpdatedById <> "" Then
				lvarParams(j + 1) = New Object() {"UpdatedOn", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 8, Now}
				lvarParams(j + 2) = New Object() {"UpdatedBy", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, UpdatedById}
				lvarParams(j + 3) = New Object() {"FileExtension", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 10, FileExtonsion}
				lvarParams(j + 4) = New Object() {"AttId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, sKMId}
			Else
				lvarParams(j + 1) = New Object() {"CreatedOn", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 8, Now}
				lvarParams(j + 2) = New Object() {"CreatedBy", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, sCreatedById}
				lvarParams(j + 3) = New Object() {"FileExtension", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 10, FileExtonsion}
				lvarParams(j + 4) = New Object() {"AttId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, sKMId}
			End If
			ltrans.StartTransactionIfNotStarted()
			COMUtils.MainExecute(ltrans, msConnectionString, True, lsSQL, New Object() {lvarParams})
			' The update's success is recorded before the optional history steps. A later failure
			' turns it into False and undoes the update.
			UpdateKMArticle = True
			If Len(sHistoryTrace) Then
				Dim lfCustomerHistoryTracking As Boolean
				Dim sTrace As String
				lsSQL = "Select CustomerHistoryTracking from ServerSettings"
				ltrans.StartTransactionIfNotStarted()
				rsTemp = COMUtils.MainExecute(ltrans, msConnectionString, True, lsSQL)
				lfCustomerHistoryTracking = rsTemp.Fields("CustomerHistoryTracking").Value
				rsTemp.Close()
				If lfCustomerHistoryTracking Then
					lsSQL = "Select Name, AlternateName FROM Resources where ResourceId = ? AND Deleted = 0"
					lvarParams = New Object(0) {}
					lvarParams(0) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, sCreatedById}
					ltrans.StartTransactionIfNotStarted()
					rsTemp = COMUtils.MainExecute(ltrans, msConnectionString, True, lsSQL, New Object() {lvarParams})
					If Not rsTemp.EOF Then
						sTrace = sHistoryTrace & rsTemp.Fields("Name").Value
					Else
						sTrace = ""
					End If
					rsTemp.Close()
					lsSQL = "Insert INTO CustomerHistory (CustomerId, HistoryId, CustomerHistoryType, Filter, Trace, Comments, CreatedBy) Values(?,?,?,0,?,?,?)"
					lvarParams = New Object(5) {}
					lvarParams(0) = New Object() {"CustomerId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, vParameters(8)(3)}
					lvarParams(1) = New Object() {"HistoryId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, COMUtils.GetUniqueId()}
					lvarParams(2) = New Object() {"Type", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 15, "Knowledge Item"}
					lvarParams(3) = New Object() {"Trace", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 1024, sTrace}
					lvarParams(4) = New Object() {"Comments", DataTypeEnum.adLongVarWChar, ParameterDirectionEnum.adParamInput, 2048, ""}
					lvarParams(5) = New Object() {"CreatedBy", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, sCreatedById}
					ltrans.StartTransactionIfNotStarted()
					COMUtils.MainExecute(ltrans, msConnectionString, True, lsSQL, New Object() {lvarParams})
					rsTemp = Nothing
				End If
			End If
			' The commit comes only after the update and the optional history insert have both run
			' without error.
			ltrans.CompleteTransactionIfActive()
			Exit Function
error_handler:
			If Not rsTemp Is Nothing Then
				If rsTemp.State = ADODB.ObjectStateEnum.adStateOpen Then
					rsTemp.Close()
				End If
				rsTemp = Nothing
			End If
			ltrans.AbortTransactionIfActive()
			UpdateKMArticle = False
			COMUtils.RaiseErrorToEventLog(True)
			COMUtils.RaiseErrorToEventLog(True)
		End Function

		''' <summary>
		''' Returns an id/name list for one reference type, limited to rows the given resource is
		''' tied to. Most types filter on CreatedBy, and "Resource" returns only that resource
		''' itself. An unmatched RefType leaves lsSQL Nothing, and Len(Nothing) = 0 makes the
		''' function return Nothing.
		''' </summary>
		Public Function LoadReferenceTables(ByVal ResourceId, ByVal RefType)
			On Error GoTo ErrLabel
			Dim lsSQL As String = Nothing
			Dim lvarParams As Object
			Select Case RefType
				Case "Project"
					' For projects, UNION merges three sources: projects the resource created,
					' projects it is a managemember of, and projects it is a comanagemember of.
					' UNION removes duplicates, so a project both created and managed by the
					' resource appears once.
					lsSQL = " SELECT ProjectId, Name FROM Project " &
						 " WHERE Deleted = 0 AND CreatedBy = ?" &
						 " Union " &
						 "select p.projectid, p.Name from managemember mm, project p " &
						 "Where p.projectid = mm.projectid and mm.resourceid = ? and p.deleted = 0 " &
						 "Union " &
						 "select p.projectid, p.Name from comanagemember cmm, project p " &
						 "Where p.projectid = cmm.projectid and cmm.resourceid = ? and p.deleted = 0 "
				Case "Task"
					lsSQL = "SELECT TaskId, Name FROM Tasks WHERE Deleted = 0 AND CreatedBy = ?"
				Case "Customer"
					lsSQL = "SELECT CustomerId, Name FROM Customer WHERE Deleted = 0 AND CreatedBy = ?"
				Case "Contact"
					lsSQL = "SELECT ContactId, Name FROM Contact WHERE Deleted = 0 AND CreatedBy = ?"
				Case "Campaign"
					lsSQL = "SELECT CampaignId, Name FROM Campaign WHERE Deleted = 0  AND CreatedBy = ?"
				Case "Competitor"
					lsSQL = "SELECT CompetitorId, Name FROM Competitors WHERE Deleted = 0 AND CreatedBy = ?"
				Case "Opportunity"
					lsSQL = "SELECT OpportunityId, Name FROM Opportunity WHERE Deleted = 0 AND CreatedBy = ?"
				Case "Activity"
					lsSQL = "SELECT ActivityId, Description FROM Activity WHERE Deleted = 0 AND CreatedBy = ?"
				Case "Engagement"
					' Engagement rows get an extra fixed MainEngagementID filter besides the usual
					' Deleted and CreatedBy tests.
					lsSQL = "SELECT EngagementId, Name FROM Engagement WHERE MainEngagementID='{00000000-0000-0000-0000-000000000000}' AND Deleted = 0 AND CreatedBy = ?"
				Case "Resource"
					lsSQL = "SELECT ResourceId, Name FROM Resources WHERE Deleted = 0 and Resourceid = ?"
				Case "Product"
					lsSQL = "SELECT ProductId, ProductName FROM Product WHERE Deleted = 0 AND CreatedBy = ?"
			End Select
			If Len(lsSQL) = 0 Then Exit Function
			lvarParams = New Object(0) {}
			' Every query has at least one "?", bound to ResourceId as a GUID.
			lvarParams(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, ResourceId}
			' The Project query has three placeholders, so the same ResourceId is bound three
			' times as P1 to P3.
			If RefType = "Project" Then
				ReDim Preserve lvarParams(2)
				lvarParams(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, ResourceId}
				lvarParams(2) = New Object() {"P3", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, ResourceId}
			End If
			LoadReferenceTables = COMUtils.MainExecute(msConnectionString, msConnectionString, True, lsSQL, New Object() {lvarParams})
			Exit Function
ErrLabel:
			LoadReferenceTables = Nothing
			COMUtils.RaiseErrorToEventLog(True)
		End Function

		''' <summary>
		''' Returns the text from the last dot to the end, dot included, or DBNull when there is no
		''' dot. For example, "report.final.pdf" gives ".pdf". The search does not stop at path
		''' separators, so "v1.2\notes" gives ".2\notes". Because i is a Short, a last dot beyond
		''' position 32767 raises an overflow.
		''' </summary>
		Private Function GetExtension(ByVal sValue As String) As Object
			Dim i As Short
			i = InStrRev(sValue, ".")
			If i <> 0 Then
				GetExtension = Mid(sValue, i)
			Else
				GetExtension = DBNull.Value
			End If

		End Function

		''' <summary>
		''' Splits the name on every dot and trims each part. One existing pair of enclosing
		''' brackets is removed, turning "]]" back into "]". Each part is then re-bracketed with "]"
		''' doubled, and "*" parts are left bare. For example, "KM.Title" gives "[KM].[Title]",
		''' "KM.*" gives "[KM].*", and "[a]]b]" stays "[a]]b]". A dot inside brackets still splits,
		''' so "[a.b]" becomes "[[a].[b]]]".
		''' </summary>
		Private Function QuoteIdentifier(ByVal vName As Object) As String
			Dim lsParts() As String = CStr(vName).Trim().Split("."c)
			Dim k As Integer
			For k = 0 To lsParts.Length - 1
				Dim lsPart As String = lsParts(k).Trim()
				If lsPart.Length >= 2 AndAlso lsPart.StartsWith("[") AndAlso lsPart.EndsWith("]") Then
					lsPart = lsPart.Substring(1, lsPart.Length - 2).Replace("]]", "]")
				End If
				If lsPart = "*" Then
					lsParts(k) = lsPart
				Else
					lsParts(k) = "[" & lsPart.Replace("]", "]]") & "]"
				End If
			Next
			Return String.Join(".", lsParts)
		End Function
#Region "Code For User Settings"

		''' <summary>
		''' Fills up to six caption outputs from the rows of MTS_GetCodeTextCaptions for one type
		''' and language. It returns 0 on success or empty input, and -1 on error. Outputs with no
		''' matching row keep their incoming values.
		''' </summary>
		Public Function GetCodeTextCaptions(oDBConnection As Object, sConnection As String, sType As String, sLanguage As String, ByRef sCode1Caption As Object, ByRef sCode2Caption As Object, ByRef sCode3Caption As Object, ByRef sText1Caption As Object, ByRef sText2Caption As Object, ByRef sText3Caption As Object, bMTS As Boolean) As Integer

			Dim lParams(2) As Object
			Dim rs As ADODB.Recordset
			Dim sCaption As String
			Dim bIsDefault As Boolean = False

			' This property check runs before On Error is set, so a failure here escapes to the
			' caller instead of going to error_handler. An upper-cased CompanyProfile equal to
			' "ITD" sends ITDFlag as True.
			If UCase(ApplicationSettings.GetApplicationProperty("CompanyProfile")) = "ITD" Then
				bIsDefault = True
			End If

			On Error GoTo error_handler
			' An empty language or type skips the query. The Integer result is then its default,
			' 0, and no output is touched.
			If Len(sLanguage) = 0 Or Len(sType) = 0 Then Exit Function
			lParams(0) = New Object() {"Language", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 3, sLanguage}
			lParams(1) = New Object() {"Type", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 15, sType}
			lParams(2) = New Object() {"ITDFlag", DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, Nothing, bIsDefault}
			rs = COMUtils.MainExecuteSP(oDBConnection, sConnection, True, "MTS_GetCodeTextCaptions", New Object() {lParams})

			While Not rs.EOF
				sCaption = (rs.Fields("Caption").Value() & vbNullString)
				' Rows are matched by Item equal to the type followed by the field name. For
				' example, type "KM" maps Item "KMCode2" to sCode2Caption. Rows with any other
				' Item are ignored.
				Select Case rs.Fields("Item").Value() & vbNullString
					Case sType & "Code1"
						sCode1Caption = sCaption
					Case sType & "Code2"
						sCode2Caption = sCaption
					Case sType & "Code3"
						sCode3Caption = sCaption
					Case sType & "Text1"
						sText1Caption = sCaption
					Case sType & "Text2"
						sText2Caption = sCaption
					Case sType & "Text3"
						sText3Caption = sCaption
				End Select
				rs.MoveNext()
			End While
			rs.Close()
			rs = Nothing
			Exit Function
error_handler:
			If Not rs Is Nothing Then
				If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
					rs.Close()
				End If
				rs = Nothing
			End If
			GetCodeTextCaptions = -1
			' Err.Number is tested so that only an actual error is reported.
			If Err.Number <> 0 Then
				COMUtils.RaiseErrorToEventLog(True)
			End If
			rs = Nothing
		End Function

		''' <summary>
		''' Sets the six ByRef flags from the Mandatory column returned by
		''' MTS_GetCodeTextMandatoryUnused, called with its Mandatory parameter set to 1. It returns
		''' 0 on success or empty input, and -1 on error.
		''' </summary>
		Public Function IsCodeTextMandatory(oDBConnection As Object, sConnection As String, sType As Object, sLanguage As String, ByRef bCode1Mandatory As Object, ByRef bCode2Mandatory As Object, ByRef bCode3Mandatory As Object, ByRef bText1Mandatory As Object, ByRef bText2Mandatory As Object, ByRef bText3Mandatory As Object, bMTS As Boolean) As Integer
			Dim lParams(2) As Object
			Dim rs As ADODB.Recordset
			Dim bCaption As Boolean

			On Error GoTo error_handler
			If Len(sLanguage) = 0 Or Len(sType) = 0 Then Exit Function
			lParams(0) = New Object() {"Language", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 3, sLanguage}
			lParams(1) = New Object() {"Type", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 15, sType}
			lParams(2) = New Object() {"Mandatory", DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, Nothing, 1}
			rs = COMUtils.MainExecuteSP(oDBConnection, sConnection, True, "MTS_GetCodeTextMandatoryUnused", New Object() {lParams})

			While Not rs.EOF
				' A numeric value converted to a non-zero Short counts as mandatory. For example,
				' 1 or "1" gives True, while 0, Null or text gives False. A value beyond the Short
				' range raises an overflow, which goes to the handler.
				If IsNumeric(rs.Fields("Mandatory").Value()) Then
					If CShort(rs.Fields("Mandatory").Value()) <> 0 Then
						bCaption = True
					Else
						bCaption = False
					End If
				Else
					bCaption = False
				End If
				' Item matching works as in GetCodeTextCaptions, so flags with no row keep the
				' caller's values.
				Select Case rs.Fields("Item").Value() & vbNullString
					Case sType & "Code1"
						bCode1Mandatory = bCaption
					Case sType & "Code2"
						bCode2Mandatory = bCaption
					Case sType & "Code3"
						bCode3Mandatory = bCaption
					Case sType & "Text1"
						bText1Mandatory = bCaption
					Case sType & "Text2"
						bText2Mandatory = bCaption
					Case sType & "Text3"
						bText3Mandatory = bCaption
				End Select
				rs.MoveNext()
			End While
			rs.Close()
			rs = Nothing
			Exit Function
error_handler:
			If Not rs Is Nothing Then
				If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
					rs.Close()
				End If
				rs = Nothing
			End If
			IsCodeTextMandatory = -1
			If Err.Number <> 0 Then
				COMUtils.RaiseErrorToEventLog(True)
			End If
			rs = Nothing
		End Function

		''' <summary>
		''' Calls the same procedure as IsCodeTextMandatory but passes 0 for its Mandatory
		''' parameter, and reads the UnUsed column instead. Each flag becomes True when the UnUsed
		''' value is numeric and non-zero.
		''' </summary>
		Public Function IsCodeTextUnUsed(oDBConnection As Object, sConnection As String, sType As String, sLanguage As String, ByRef bCode1Used As Object, ByRef bCode2Used As Object, ByRef bCode3Used As Object, ByRef bText1Used As Object, ByRef bText2Used As Object, ByRef bText3Used As Object, bMTS As Boolean) As Integer
			Dim lParams(2) As Object
			Dim rs As ADODB.Recordset
			Dim bCaption As Boolean

			On Error GoTo error_handler
			If Len(sLanguage) = 0 Or Len(sType) = 0 Then Exit Function
			lParams(0) = New Object() {"Language", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 3, sLanguage}
			lParams(1) = New Object() {"Type", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 15, sType}
			lParams(2) = New Object() {"Mandatory", DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, Nothing, 0}
			rs = COMUtils.MainExecuteSP(oDBConnection, sConnection, True, "MTS_GetCodeTextMandatoryUnused", New Object() {lParams})

			While Not rs.EOF
				If IsNumeric(rs.Fields("UnUsed").Value()) Then
					If CShort(rs.Fields("UnUsed").Value()) <> 0 Then
						bCaption = True
					Else
						bCaption = False
					End If
				Else
					bCaption = False
				End If
				Select Case rs.Fields("Item").Value() & vbNullString
					Case sType & "Code1"
						bCode1Used = bCaption
					Case sType & "Code2"
						bCode2Used = bCaption
					Case sType & "Code3"
						bCode3Used = bCaption
					Case sType & "Text1"
						bText1Used = bCaption
					Case sType & "Text2"
						bText2Used = bCaption
					Case sType & "Text3"
						bText3Used = bCaption
				End Select
				rs.MoveNext()
			End While
			rs.Close()
			rs = Nothing
			Exit Function
error_handler:
			If Not rs Is Nothing Then
				If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
					rs.Close()
				End If
				rs = Nothing
			End If
			IsCodeTextUnUsed = -1
			If Err.Number <> 0 Then
				COMUtils.RaiseErrorToEventLog(True)
			End If
			rs = Nothing
		End Function

		''' <summary>
		''' Uses the fixed type "KM" and the class connection string. It passes the result of
		''' GetCodeTextCaptions through, so it is 0 on success and -1 when the inner call failed. An
		''' empty language returns 0 without a query.
		''' </summary>
		Public Function GetKMCodeTextCaptions(oDBConnection As Object, sLanguage As String, ByRef sCode1Caption As Object, ByRef sCode2Caption As Object, ByRef sCode3Caption As Object, ByRef sText1Caption As Object, ByRef sText2Caption As Object, ByRef sText3Caption As Object) As Integer
			On Error GoTo error_handler
			If Len(sLanguage) = 0 Then Exit Function
			GetKMCodeTextCaptions = GetCodeTextCaptions(oDBConnection, msConnectionString, "KM", sLanguage, sCode1Caption, sCode2Caption, sCode3Caption, sText1Caption, sText2Caption, sText3Caption, True)
			Exit Function
error_handler:
			COMUtils.RaiseErrorToEventLog(True)
			GetKMCodeTextCaptions = -1
		End Function

		''' <summary>
		''' KM wrapper over IsCodeTextMandatory. The fixed type is "KM" and the inner function's
		''' result is passed through.
		''' </summary>
		Public Function IsKMMandatory(oDBConnection As Object, sLanguage As String, ByRef bCode1Mandatory As Object, ByRef bCode2Mandatory As Object, ByRef bCode3Mandatory As Object, ByRef bText1Mandatory As Object, ByRef bText2Mandatory As Object, ByRef bText3Mandatory As Object) As Integer
			On Error GoTo error_handler
			If Len(sLanguage) = 0 Then Exit Function
			IsKMMandatory = IsCodeTextMandatory(oDBConnection, msConnectionString, "KM", sLanguage, bCode1Mandatory, bCode2Mandatory, bCode3Mandatory, bText1Mandatory, bText2Mandatory, bText3Mandatory, True)
			Exit Function
error_handler:
			IsKMMandatory = -1
			COMUtils.RaiseErrorToEventLog(True)
		End Function

		''' <summary>
		''' KM wrapper over IsCodeTextUnUsed. The fixed type is "KM" and the inner function's result
		''' is passed through.
		''' </summary>
		Public Function IsKMUnUsed(oDBConnection As Object, sLanguage As String, ByRef bCode1Used As Object, ByRef bCode2Used As Object, ByRef bCode3Used As Object, ByRef bText1Used As Object, ByRef bText2Used As Object, ByRef bText3Used As Object) As Integer
			On Error GoTo error_handler
			If Len(sLanguage) = 0 Then Exit Function
			IsKMUnUsed = IsCodeTextUnUsed(oDBConnection, msConnectionString, "KM", sLanguage, bCode1Used, bCode2Used, bCode3Used, bText1Used, bText2Used, bText3Used, True)
			Exit Function
error_handler:
			IsKMUnUsed = -1
			COMUtils.RaiseErrorToEventLog(True)

		End Function

		''' <summary>
		''' Calls FindCodeDetail with the global workgroup (P1) and workgroup (P2) as GUIDs, and the
		''' code type (P3) as a string of up to 30 characters. Each value is first passed through
		''' COMUtils.VB2SQLString. The call always uses the class connection string.
		''' </summary>
		Public Function PopulateCodeDetail(oDBConnection As Object, sConnection As String, sCodeType As Object, sGlobalWorkGroupId As Object, sWorkGroupId As String, bMTS As Boolean) As Recordset
			Dim lDataParams(2) As Object
			On Error GoTo error_handler
			lDataParams(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sGlobalWorkGroupId)}
			lDataParams(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sWorkGroupId)}
			lDataParams(2) = New Object() {"P3", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 30, COMUtils.VB2SQLString(sCodeType)}
			' There is no Exit Function, so success also falls into error_handler. Err.Number is
			' then 0, nothing is reported, and the recordset is returned.
			PopulateCodeDetail = COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, "FindCodeDetail", New Object() {lDataParams})
error_handler:
			If Err.Number <> 0 Then
				COMUtils.RaiseErrorToEventLog(True)
			End If
		End Function

		Public Function PopulateKMCode(oDBConnection As Object, sCodeType As String, sGlobalWorkGroupId As Object, sWorkGroupId As String) As Recordset
			On Error GoTo error_handler
			' Starting from a new, unopened Recordset means that missing inputs return an empty
			' recordset object instead of Nothing.
			PopulateKMCode = New Recordset
			' All three inputs must be non-empty before FindCodeDetail is queried.
			If Len(sGlobalWorkGroupId) = 0 Or Len(sWorkGroupId) = 0 Or Len(sCodeType) = 0 Then Exit Function
			PopulateKMCode = PopulateCodeDetail(oDBConnection, msConnectionString, sCodeType, sGlobalWorkGroupId, sWorkGroupId, True)
			Exit Function
error_handler:
			COMUtils.RaiseErrorToEventLog(True)
		End Function

		''' <summary>
		''' When a value is supplied, it calls COMUtils.GetDatabaseType on it and discards the
		''' result. It then returns COMUtils.DecryptString applied to that same value. With Nothing,
		''' it returns String.Empty without either call.
		''' </summary>
		Public Function GetConnectionString(oDBConnection As Object) As String

			Dim sConnectionString As String

			sConnectionString = String.Empty

			If oDBConnection <> Nothing Then
				Call COMUtils.GetDatabaseType(oDBConnection)
				sConnectionString = COMUtils.DecryptString(oDBConnection)
			End If

			Return sConnectionString

		End Function

#End Region

	End Class

End Namespace
