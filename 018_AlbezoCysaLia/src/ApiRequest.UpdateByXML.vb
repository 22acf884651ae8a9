' Handles requests through XML and UDF data: it updates an existing request, creates a new one,
' reads UDF structure or data, stores a binary attachment row and resolves UDF code options and
' saves UDF XML for the loaded request. Each method clones mCPEx into a local oEx, records errors
' and logs on that clone inside Try, and in Finally copies it back to mCPEx and writes logs, so
' callers read mCPEx to learn what failed. Integer results are 0 on success and negative codes
' otherwise, starting at -9 until a step assigns them. UpdateByXML resolves a request id, loads a
' separate ApiRequest by that id, applies the XML to it and calls Update. GetUDF,
' GetUDFCodeOptions and SaveUDF read RequestId, RequestType.Id, mCPVars or sxmlUDF from this
' instance, so a request is normally loaded first.
Imports System.Xml
Imports Albezo.Base.BusinessBase
Imports Albezo.CommonServices
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices.DataAccess

Partial Public Class ApiRequest
	Inherits APIBase
	Implements IRequestBase

       ''' <summary>
       ''' Returns 0 on success, -7 for an invalid id, -10 for an unknown request, or the code from
       ''' the lookup, GetById, SetPropertiesByXML or Update. The request id comes from the first
       ''' source that supplies one: the sRequestId argument, then a requestid element in the XML,
       ''' then this instance's RequestId, and last a lookup by requestnumber or by the primary-key
       ''' entity value.
       ''' </summary>
       Public Function UpdateByXML(Optional ByVal sXML As String = "", Optional ByVal sRequestId As String = "") As Integer
           Dim frame As New System.Diagnostics.StackFrame()
           Dim oXML As New XmlDocument()
           ' Errors are gathered on this clone and merged into mCPEx only in Finally, so every
           ' exit path reports through the same object.
           Dim oEx As ApiException = mCPEx.Clone()
           ' Stays -9 if an exception is thrown before any step assigns a result, for example when
           ' LoadXml fails.
           Dim nReturn As Integer = -9
           ' The update is made on this fresh instance. This object only supplies the connection
           ' and, possibly, its RequestId.
           Dim oRequest As New ApiRequest
           Dim sRequestNumberFromXML As String = String.Empty 'VS 26104
           Dim oDS As New DataSet()
           Dim sRequestNumber As String = String.Empty
           Dim sEntityValue As String = String.Empty
           Dim nodeEntity As XmlNode
           Dim sPrimaryKey As String = String.Empty     'ValueMatrix# 21019


           Try
               oEx.SetSource(frame)
               frame = Nothing
               oEx.SetLogs(CPLogLevelType.Input, sXML, "sXML:")
               oEx.SetLogs(CPLogLevelType.Input, sRequestId, "sRequestId:") 'VS 23972

               ' The string is cleaned before parsing. Malformed XML makes LoadXml throw, which is
               ' handled in Catch and leaves the result at -9.
               oXML.LoadXml(COMUtility.CleanXMLString(sXML))

               '00036677-START
               _Action = CPObjectAction.Update
               '00036677-END

               '****** Issue # 20995 *********
               If sRequestId = String.Empty Then
                   If oXML.SelectSingleNode("//requestid") IsNot Nothing Then
                       ' //requestid takes the first requestid element anywhere in the document.
                       ' InnerXml keeps any markup inside it, while the later writes use
                       ' InnerText.
                       sRequestNumberFromXML = oXML.SelectSingleNode("//requestid").InnerXml
                   End If
               Else
                   sRequestNumberFromXML = sRequestId
               End If

               ' A request already loaded in this instance is the last fallback before the lookup
               ' by number or key.
               If sRequestNumberFromXML.Length = 0 AndAlso RequestId IsNot Nothing AndAlso RequestId.Length > 0 Then
                   'just in case this is set already
                   sRequestNumberFromXML = RequestId
               End If

               'If we have searching criteria then we will found our Request first
               If sRequestNumberFromXML.Length > 0 Then
                   ' An id that fails IsValidId records -7. The flow still goes on to the XML and
                   ' existence steps below.
                   If Not COMUtility.IsValidId(sRequestNumberFromXML, True) Then
                       nReturn = -7
                       oEx.SetError(nReturn, "The request id is missing or not correct", True, "")
                   End If
                   'VS 24641
                   If oXML.SelectSingleNode("//requestid") Is Nothing Then
                       ' The document needs a request element here. Without one, oSlaParent is
                       ' Nothing and AppendChild raises an exception that ends in Catch.
                       Dim oSlaParent As XmlNode = oXML.SelectSingleNode("//request")
                       Dim nodeSLA As XmlNode = oXML.CreateElement("requestid")
                       nodeSLA.InnerText = sRequestNumberFromXML
                       ' The resolved id is written into the XML so that SetPropertiesByXML later
                       ' works on the same id that was loaded.
                       oSlaParent.AppendChild(nodeSLA)
                   Else
                       ' An existing requestid is overwritten. If the argument is "A" and the XML
                       ' says "B", the XML now says "A".
                       oXML.SelectSingleNode("//requestid").InnerText = sRequestNumberFromXML
                   End If
               Else
                   'VS 26104
                   If oXML.SelectSingleNode("//requestnumber") IsNot Nothing Then
                       ' Surrounding whitespace is trimmed so the number matches in getRequestId.
                       sRequestNumber = Trim$(oXML.SelectSingleNode("//requestnumber").InnerText)
                   End If

                   'ValueMatrix# 21019 Primary key handling
                   If oXML.SelectSingleNode("//additionalinfo/pkfields/entity") IsNot Nothing Then
                       ' Gives the name of the UDF field that acts as the primary key when no
                       ' request number or id is given.
                       sPrimaryKey = oXML.SelectSingleNode("//additionalinfo/pkfields/entity").InnerText
                   End If

                   ' The name is normalised so that only its first letter is upper case.
                   ' "COSTCENTER" becomes "costcenter" and then "Costcenter". This matches the
                   ' case-sensitive name attribute of the cptext element.
                   If Len(sPrimaryKey) > 0 Then
                       'we need to make the node name to look like Request number, Costcenter, etc
                       sPrimaryKey = sPrimaryKey.ToLower()
                       sPrimaryKey = sPrimaryKey.Substring(0, 1).ToUpper + sPrimaryKey.Substring(1)
                       ' The XPath compares @name exactly, so a key whose case differs from the
                       ' normalised form finds nothing and sEntityValue stays empty.
                       nodeEntity = oXML.SelectSingleNode("//udf/fields/fielditem/cptext[@name='" + sPrimaryKey + "']")
                       If nodeEntity IsNot Nothing Then
                           ' The matched cptext element must carry a value attribute. Without one,
                           ' GetNamedItem returns Nothing and reading .Value throws.
                           sEntityValue = nodeEntity.Attributes.GetNamedItem("value").Value
                       End If
                   End If
                   ' ValueMatrix# 21019------------START-----------------

                   sRequestNumberFromXML = getRequestId(sRequestNumber, sPrimaryKey, sEntityValue)
                   ' The lookup counts as failed only when mCPEx reports an error and no id came
                   ' back. An empty id with no error falls through to the Exists check.
                   If mCPEx.HasError And Len(sRequestNumberFromXML) = 0 Then
                       nReturn = mCPEx.Number
                       oEx.CopyError(mCPEx, True)
                       Exit Try
                   End If

               End If

               ' An id missing from the store records -10. GetById below then assigns nReturn
               ' again, so the value returned is GetById's code.
               If Not Exists(sRequestNumberFromXML) Then
                   nReturn = -10
                   oEx.SetError(nReturn, String.Format("Request: {0} does not exist", sRequestNumberFromXML), True, "")
               End If
               'VS 23972

               oRequest.CPConnection = mCPCon

               ' The whole request is loaded first so that the XML only changes the fields it
               ' contains.
               nReturn = oRequest.GetById(sRequestNumberFromXML)
               ' The loaded object is marked for update before its properties are set.
               oRequest._Action = CPObjectAction.Update
               'Trying to retrieve our request
               If nReturn = 0 Then
                   ' Without child nodes under request, nothing is changed and nReturn keeps
                   ' GetById's 0.
                   If oXML.SelectSingleNode("//request").HasChildNodes Then
                       ' The whole document is passed here, while CreateByXML passes only the
                       ' request element's OuterXml.
                       nReturn = oRequest.SetPropertiesByXML(oXML.OuterXml, True)

                       If nReturn = 0 Then
                           nReturn = oRequest.Update
                       Else
                           oEx.SetError(nReturn, "Error in call to SetPropertiesByXML.", True, "")
                       End If

                       ' This also runs after a SetPropertiesByXML failure, so two errors are
                       ' recorded for one failed call.
                       If nReturn <> 0 Then
                           oEx.SetError(nReturn, String.Format("Error updating request: {0}", oRequest.RequestNumber), True, "")
                       End If
                   End If
               Else
                   oEx.SetError(nReturn, "GetByXML: Error retrieving request data.", True, "")
                   Exit Try
               End If

           Catch oException As Exception
               ' Any exception, including XML parse errors, is turned into an error on the clone
               ' rather than rethrown.
               oEx.CopyError(oException, True)
           Finally
               ' Merges the local errors back into the instance-level object (second argument
               ' False) and writes the logs, then releases the clone.
               mCPEx.CopyError(oEx, False)
               mCPEx.WriteLogs(False)
               oEx.Dispose()
               oXML = Nothing
               oRequest = Nothing
           End Try

           Return nReturn
       End Function

	''' <summary>
	''' Creates request in the database.
	''' </summary>
	''' <param name="sXML"></param>
	''' <param name="sId"></param>
	''' <returns></returns>
	''' <remarks></remarks>

	Public Function CreateByXML(ByVal sXML As String, Optional ByRef sId As String = "") As Integer
		' Mirrors UpdateByXML but adds a new request. It returns 0 on success, the code from
		' SetPropertiesByXML or Add, or -9.
		Dim frame As New System.Diagnostics.StackFrame()
		Dim oXML As New XmlDocument()
		Dim oEx As ApiException = mCPEx.Clone()
		' A fresh instance is filled and added. This object supplies only the connection.
		Dim oRequest As New ApiRequest
		Dim nReturn As Integer = -9


		Try
			oEx.SetSource(frame)
			frame = Nothing

			oEx.SetLogs(CPLogLevelType.Input, sXML, "sXML:")
			oEx.SetLogs(CPLogLevelType.MethodEntry, "Begin ApiRequest.CreateByXML", "CreateByXML")

			' Bad XML throws here and is reported through Catch, leaving -9.
			oXML.LoadXml(COMUtility.CleanXMLString(sXML))
			
			' The action is set before SetPropertiesByXML so the properties are applied as for a
			' new record.
			oRequest._Action = CPObjectAction.Add
			oRequest.CPConnection = mCPCon

			' A request element with no children leaves nReturn at -9 without recording an error.
			' A missing request element throws inside Try.
			If oXML.SelectSingleNode("//request").HasChildNodes Then
				' Only the request subtree is passed, so any sibling content in the input is
				' ignored.
				nReturn = oRequest.SetPropertiesByXML(oXML.SelectSingleNode("//request").OuterXml, True)

				If nReturn = 0 Then
					' sId is passed straight through to Add.
					nReturn = oRequest.Add(sId)
				Else
					oEx.SetError(nReturn, "Error in CreateByXML.", True, "")
				End If

				' A failed SetPropertiesByXML reaches this too, so its failure is recorded twice,
				' the second time with the request number.
				If nReturn <> 0 Then
					oEx.SetError(nReturn, String.Format("Error in ApiRequest.CreateByXML for request: {0}", oRequest.RequestNumber), True, "")
				Else
					' Success is logged at MethodEntry level with the new request's number.
					oEx.SetLogs(CPLogLevelType.MethodEntry, String.Format("Request was successfully created: {0}", oRequest.RequestNumber), "Create request")
				End If
			End If
		Catch oException As Exception
			oEx.CopyError(oException, True)
		Finally
			mCPEx.CopyError(oEx, False)
			mCPEx.WriteLogs(False)
			oEx = Nothing
			oXML = Nothing
			oRequest = Nothing
		End Try

		Return nReturn
	End Function

	''' <summary>
	''' Returns an xml string containing the structure of the additional information based on the request type and user language.
	''' </summary>
	''' <param name="sReqTypeId"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function GetUDFXMLStructure(ByVal sReqTypeId As String) As String
		' Returns the UDF schema XML for a request type, or an empty string on exception.
		Dim frame As New System.Diagnostics.StackFrame()
		Dim oEx As ApiException = mCPEx.Clone
		Dim sXML As String = String.Empty

		Try
			oEx.SetSource(frame)
			frame = Nothing

			_Action = CPObjectAction.Read

			' A type id is accepted only with 1 to 3 characters. "" or "ABCD" falls back to the
			' loaded RequestType.Id.
			If sReqTypeId.Length = 0 Or sReqTypeId.Length > 3 Then
				sReqTypeId = RequestType.Id
			End If

			' If neither source gives a usable id, -9 is recorded. The GetUDF call below still
			' receives that id.
			If sReqTypeId.Length = 0 Or sReqTypeId.Length > 3 Then
				oEx.SetError(-9, "RequestType not specified.", True, "")
			End If
			_oLookup.CPConnection = mCPCon
			' An empty entity id asks for the structure only, not any request's values. The user
			' id is passed along with the type.
			sXML = _oLookup.GetUDF(CPEntity.Request, CPUDFReturnType.XMLSchema, "", sReqTypeId, mCPCon.AlbezoUserId)

		Catch ex As Exception
			oEx.CopyError(ex, True)
		Finally
			mCPEx.CopyError(oEx, False)
			mCPEx.WriteLogs(False)
			oEx.Dispose()
		End Try

		' sXML stays empty when an exception occurs before GetUDF returns.
		Return sXML
       End Function


       ''' <summary>
       ''' Uploades data to RequestAttachment table
       ''' </summary>
       ''' <param name="sRequestId"></param>
       ''' <param name="sName"></param>
       ''' <param name="sDesc"></param>
       ''' <param name="sFileName"></param>
       ''' <param name="iShared"></param>
       ''' <param name="arrAttachment"></param>
       ''' <returns></returns>
       ''' <remarks></remarks>
       Public Function UploadAttachment(ByVal sRequestId As String, ByVal sName As String, _
           ByVal sDesc As String, ByVal sFileName As String, ByVal iShared As Integer, ByRef arrAttachment() As Byte) As String
           ' Returns the new attachment's id, or an empty string on any failure. The reason is
           ' then recorded in mCPEx.
           Dim frame As New System.Diagnostics.StackFrame()
           Dim oEx As ApiException = mCPEx.Clone
           Dim oRs As New DataSet()
           Dim sAttachmentId As String = String.Empty
           Dim sQuery As String
           Dim dbaccess As DBAccess = Nothing
           Dim parameters As New ArrayList
           Dim id As Guid = Guid.Empty

           Try
               oEx.SetSource(frame)
               frame = Nothing
               oEx.SetLogs(CPLogLevelType.Input, sRequestId, "sRequestId:")
               oEx.SetLogs(CPLogLevelType.Input, sName, "sName:")
               oEx.SetLogs(CPLogLevelType.Input, sDesc, "sDesc:")
               oEx.SetLogs(CPLogLevelType.Input, sFileName, "sFileName:")
               oEx.SetLogs(CPLogLevelType.Input, iShared, "iShared:")
               ' The binary content is not logged, only a placeholder text.
               oEx.SetLogs(CPLogLevelType.Input, "byte array", "arrAttachment:")

               ' Without a live connection, -25 is recorded and nothing is queried.
               If mCPCon.Connected Then
                   'Add new Attachment for a request
                   _oLookup.CPConnection = mCPCon

                   'if all nessary information to add new attachment present
                   If sRequestId.Length <> 0 And sFileName.Length <> 0 And sName.Length <> 0 Then
                       'let load the minimum information need from few query
                       oRs = _oLookup.GetLookupFields("Request", "CustomerId", "EngagementId", "", String.Format(" RequestId = '{0}'", sRequestId.Replace("'", "''")))

                       ' A missing request row records -1200 instead of inserting an orphan
                       ' attachment.
                       If oRs.Tables.Count > 0 AndAlso oRs.Tables(0).Rows.Count > 0 Then


                           ' The ten ? markers are filled in order by the parameter list below, so
                           ' the column list, the markers and the parameters must stay in the same
                           ' order. CreatedOn comes from the server's GetDate().
                           sQuery = "INSERT INTO RequestAttachment(" & _
                                   "RequestId, " & _
                                   "CustomerId, " & _
                                   "EngagementId, " & _
                                   "AttachmentId, " & _
                                   "Name, " & _
                                   "Description, " & _
                                   "FileName, " & _
                                   "Shared, " & _
                                   "Attachment, " & _
                                   "CreatedOn, " & _
                                   "CreatedBy) VALUES (?,?,?,?,?,?,?,?,?, GetDate(),?)"


                           ' A dedicated DBAccess on the SqlClient provider runs the insert. It is
                           ' released in Finally.
                           dbaccess = New DBAccess(mCPCon.ConnectionString, "SqlClient")
                           ' The id is generated here so it can be returned without reading the
                           ' row back.
                           id = Guid.NewGuid

                           ' New Guid throws a FormatException for a request id that is not a GUID
                           ' string. That ends in Catch.
                           parameters.Add(New CPDBParameter("@P1", DbType.Guid, New Guid(sRequestId), ParameterDirection.Input))
                           parameters.Add(New CPDBParameter("@P2", DbType.Guid, oRs.Tables(0).Rows(0)(0), ParameterDirection.Input))
                           parameters.Add(New CPDBParameter("@P3", DbType.Guid, oRs.Tables(0).Rows(0)(1), ParameterDirection.Input))
                           parameters.Add(New CPDBParameter("@P4", DbType.Guid, id, ParameterDirection.Input))
                           parameters.Add(New CPDBParameter("@P5", DbType.String, sName, ParameterDirection.Input))
                           parameters.Add(New CPDBParameter("@P6", DbType.String, sDesc, ParameterDirection.Input))
                           parameters.Add(New CPDBParameter("@P7", DbType.String, sFileName, ParameterDirection.Input))
                           parameters.Add(New CPDBParameter("@P8", DbType.Int32, iShared, ParameterDirection.Input))
                           parameters.Add(New CPDBParameter("@P9", DbType.Binary, arrAttachment, ParameterDirection.Input))
                           ' The current user's id becomes CreatedBy and must also parse as a
                           ' GUID.
                           parameters.Add(New CPDBParameter("@P10", DbType.Guid, New Guid(mCPCon.AlbezoUserId), ParameterDirection.Input))


                           ' Success means at least one row was affected. Zero rows records -1 and
                           ' leaves the returned id empty.
                           If dbaccess.ExecuteNonQuery(sQuery, parameters, CommandType.Text, 0) > 0 Then
                               'we successfully inserted new attachment
                               sAttachmentId = COMUtility.ValidatedId(id.ToString, True, False)
                           Else
                               'some error during insert
                               oEx.SetError(-1, String.Format("Error adding new attachment: {0} to the Request", sName), False, "")
                           End If

                       Else
                           ' no Request in DB
                           oEx.SetError(-1200, String.Format("RequestId: {0} not found. Cannot link attachment.", sRequestId), False, "")
                       End If
                   Else
                       ' Any empty required field (request id, file name or name) records -7 with
                       ' no message.
                       oEx.SetError(-7, "", False, "")
                   End If
               Else
                   oEx.SetError(-25, "No connection to the database.", False, "")
                   Exit Try
               End If

           Catch ex As Exception
               oEx.CopyError(ex, True)
           Finally
               mCPEx.CopyError(oEx, False)
               mCPEx.WriteLogs(False)
               oEx.Dispose()

               ' dbaccess is created only on the insert path, hence the Nothing check.
               If dbaccess IsNot Nothing Then
                   dbaccess.ReleaseObjects()
               End If
               parameters = Nothing
               oRs = Nothing
           End Try

           ' Callers must treat an empty string as failure and look at mCPEx for the reason.
           Return sAttachmentId

       End Function

       ''' <summary>
       ''' Returns the UDFs in XML format pertaining to the singular request that is currently loaded in memory.
       ''' Refer to WebAPI Documentation for UDFOption parameter.
       ''' </summary>
       ''' <param name="UDFOption"></param>
       ''' <returns></returns>
       '''
       Public Function GetUDF(Optional ByVal UDFOption As CPUDFReturnType = CPUDFReturnType.XmlData) As String
           ' Returns UDFs for the request loaded in this instance, in the format chosen by
           ' UDFOption.
           Dim frame As New System.Diagnostics.StackFrame()
           Dim oEx As ApiException = mCPEx.Clone()
           Dim sRetVal As String

           Try
               oEx.SetSource(frame)
               frame = Nothing

               _Action = CPObjectAction.Read
               _oLookup.CPConnection = mCPCon
               ' The loaded RequestId and RequestType.Id select the data. Unloaded values are
               ' passed on as they are.
               sRetVal = _oLookup.GetUDF(CPEntity.Request, UDFOption, RequestId, RequestType.Id, mCPCon.AlbezoUserId)

           Catch ex As Exception
               oEx.CopyError(ex, True)
               ' On exception the result is forced to an empty string rather than left unassigned.
               sRetVal = String.Empty
           Finally
               mCPEx.CopyError(oEx, False)
               mCPEx.WriteLogs(False)
               oEx.Dispose()
           End Try

           Return sRetVal
       End Function

       ''' <summary>
       ''' Returns UDF Options (Code) in XML format. These are UDF specific limited list options.
       '''  value should be passed to string searchString parameter. For example, GetUDFCodeOptions ("resourcecode") Or Ex. GetUDFCodeOptions ("resourcecode", "007") to further refine the returned data.
       '''  There is no unique configurable SYSCODE table view in Albezo. However a number of joins have been provided within the stored procedure. To get a valid UDF code option list, pass any of the following string values as an input parameter
       '''  for additional 31 entities.
       ''' The filter fields are currently composed of the following object entities - Project Entity, Client, Billing Group.
       '''  This code options list is meant to enhance the ActiveX functionality that lists code options for UDFs on the Albezo UI. It is generated and stored as part of the UDF Utility process.
       ''' </summary>
       ''' <param name="sCodeName"></param>
       ''' <param name="sSearchString"></param>
       ''' <returns></returns>
       '''
       Public Function GetUDFCodeOptions(ByVal sCodeName As String, Optional ByVal sSearchString As String = "") As String
           ' Returns code-option XML for sCodeName. When the code has filter fields, they are
           ' first filled from the loaded request's values.
           Dim oEx As ApiException = mCPEx.Clone()
           Dim oApiUDF As ApiUDF
           Dim oXML As XmlDocument
           Dim oNodes As XmlNodeList
           Dim oNode As XmlNode

           oEx.SetSource(New System.Diagnostics.StackFrame())
           Dim sXML As String = String.Empty

           Try

               oEx.SetLogs(CPLogLevelType.Input, sCodeName, "codeName:")
               oEx.SetLogs(CPLogLevelType.Input, sSearchString, "searchString:")

               ' An empty RequestId is allowed. Only a non-empty, invalid one records -9.
               If (RequestId.Length > 0) And Not COMUtility.IsValidId(RequestId, False) Then
                   oEx.SetError(-9, "Incorrect or invalid RequestId specified.", True, "")
               End If

               ' A request type is required, since the options depend on it.
               If RequestType.Id.Length = 0 Or RequestType.Id = _NULLGUID Then
                   oEx.SetError(-12, "You must load Request before this function can been called.", True, "")
               End If

               ' ApiUDF is pointed at the loaded request and its type before any lookup.
               oApiUDF = New ApiUDF()

               oApiUDF.Entity = CPEntity.Request
               oApiUDF.EntityId = RequestId
               oApiUDF.AdditionalId = RequestType.Id
               oApiUDF.CPConnection = mCPCon


               ' UDF XML already held by this instance is passed on, so the lookup works from it.
               If Len(sxmlUDF) > 0 Then
                   oApiUDF.sxmlUDF = sxmlUDF
               End If
               'getting filter fields as a simple node string and looking for it together with sCodeName and optional search string
               sXML = oApiUDF.GetFilterFields(sCodeName)

               ' "<root/>" means the code has no filter fields, so options are fetched without
               ' filter XML.
               If sXML = "<root/>" Then
                   sXML = oApiUDF.GetCodeOptions(sCodeName, String.Empty, sSearchString, "")
               Else    'HERE WE NEED TO FILL OUT FILTER FIELDS AND GET FILTER OPTIONS
                   oXML = New XmlDocument
                   oXML.LoadXml(sXML)

                   'Fill out information about entity
                   oNode = oXML.SelectSingleNode("root/entity/id")
                   ' The template's entity id and name are filled from the loaded request when
                   ' those nodes exist.
                   If oNode IsNot Nothing Then
                       oNode.InnerText = RequestId
                   End If

                   oNode = oXML.SelectSingleNode("root/entity/name")
                   If oNode IsNot Nothing Then
                       oNode.InnerText = RequestNumber
                   End If

                   oNodes = oXML.SelectNodes("root/entity/field")

                   If oNodes IsNot Nothing AndAlso oNodes.Count > 0 Then
                       Dim iCnt As Integer
                       Dim sFilterField As String
                       Dim sFilterValue As String
                       Dim sFilterText As String
                       Dim mDE As DictionaryEntry
                       Dim item As Albezo.Base.UIBase.CPStructure
                       Dim oLocalLookup As New ApiLookup()

                       oLocalLookup.CPConnection = mCPCon

                       For iCnt = 0 To oNodes.Count - 1

                           sFilterValue = String.Empty
                           sFilterText = String.Empty

                           If oNodes(iCnt).HasChildNodes Then
                               ' Only field nodes with exactly six children are filled. The first
                               ' child holds the field name, the second gets the value and the
                               ' third gets its display text.
                               If oNodes(iCnt).ChildNodes.Count = 6 Then  'MUST be always 6
                                   sFilterField = oNodes(iCnt).FirstChild.InnerText
                                   If Len(sFilterField) > 0 Then
                                       ' OpportunityCategory takes its value from
                                       ' GetOpportunityCategories rather than from mCPVars.
                                       If sFilterField = "OpportunityCategory" Then
                                           sFilterValue = GetOpportunityCategories.GetXml
                                       Else
                                           'ok here I have to find that value in mcpVars and get text for it
                                           For Each mDE In mCPVars
                                               item = CType(mDE.Value, CPStructure)
                                               If item.cpMetadataColumn = sFilterField Then
                                                   ' A GUID value that fails IsValidId leaves
                                                   ' sFilterValue empty, so the field is left unfilled.
                                                   ' A valid one is normalised through String2Guid.
                                                   If item.cpDataType = DbType.Guid Then
                                                       'this to protect from when DB has id like {{ive5666-....
                                                       If Not COMUtility.IsValidId(item.cpValue, False) Then
                                                           Exit For
                                                       End If
                                                       sFilterValue = (COMUtility.String2Guid(CType(item.cpValue, String), False)).ToString
                                                       Exit For
                                                   Else
                                                       sFilterValue = item.cpValue.ToString
                                                       Exit For
                                                   End If
                                               End If
                                           Next
                                       End If

                                       'Here I need to add this to xml and gettextvalue
                                       If Len(sFilterValue) > 0 Then
                                           ' A value is written only when one was found. Its
                                           ' display text is then looked up and written only if
                                           ' the lookup returns something.
                                           oNodes(iCnt).ChildNodes(1).InnerText = sFilterValue
                                           sFilterText = oLocalLookup.LookupFilterFieldsValue(CPEntity.Request, sFilterField, sFilterValue)
                                           If Len(sFilterText) > 0 Then
                                               oNodes(iCnt).ChildNodes(2).InnerText = sFilterText
                                           End If
                                       End If
                                   End If 'End If Len(sFilterField) > 0
                               End If 'End If oNodes(iCnt).ChildNodes.Count = 6
                           End If 'End If oNodes(iCnt).HasChildNodes

                       Next iCnt
                       oLocalLookup.Dispose()
                   End If

                   ' InnerXml of the document is the filled root element, with no XML declaration.
                   sXML = oXML.InnerXml

                   If Len(sXML) > 0 Then
                       ' The filled filter XML narrows the options returned for sCodeName and the
                       ' search string.
                       sXML = oApiUDF.GetCodeOptions(sCodeName, sXML, sSearchString, "")
                   End If

               End If
               oApiUDF.Dispose()
           Catch ex As Exception
               sXML = String.Empty
               oEx.CopyError(ex, True)
           Finally
               mCPEx = oEx
               oEx.WriteLogs(False)
               oEx.Dispose()

           End Try

           Return sXML
       End Function

       ''' <summary>
       ''' Returns 0 on success, -7 for missing ids, -15 when there is no UDF XML anywhere, or the
       ''' code from the lookup's SaveUDF.
       ''' </summary>
       Public Function SaveUDF(Optional ByVal sXMl As String = "", Optional ByVal bypassMetadata As Albezo.Base.UIBase.CPMetadataCheck = CPMetadataCheck.None) As Integer
           Dim frame As New System.Diagnostics.StackFrame()
           Dim oEx As ApiException = mCPEx.Clone()
           Dim iResult As Integer = -9
           Dim sRequestId As String = String.Empty
           Dim sTypeId As String = String.Empty
           Dim oXML As New XmlDocument()
           Dim byPassVal As CPMetadataCheck = CPMetadataCheck.None

           Try

               oEx.SetSource(frame)
               frame = Nothing
               ' When the property and the argument differ, the property wins unless it is None.
               ' Property None with argument X gives X; property Y with argument X gives Y. When
               ' they are equal, the property is used.
               If Me.BypassMetadataCheck <> bypassMetadata Then
                   If Me.BypassMetadataCheck <> CPMetadataCheck.None Then
                       byPassVal = Me.BypassMetadataCheck
                   ElseIf bypassMetadata <> CPMetadataCheck.None Then
                       byPassVal = bypassMetadata
                   End If
               Else
                   byPassVal = Me.BypassMetadataCheck
               End If
               _oLookup.CPConnection = mCPCon
               oEx.SetLogs(CPLogLevelType.Input, sXMl, "sXML: ")
               ' Explicit XML is saved when given. Otherwise the UDF XML already held in sxmlUDF
               ' is saved.
               If sXMl.Length > 0 Then
                   oXML.LoadXml(COMUtility.CleanXMLString(sXMl))

                   ' The XML's entityid and additionalid are read only when the request is not
                   ' fully loaded. A missing node throws and ends in Catch.
                   If RequestId.Length = 0 Or RequestType.Id.Length = 0 Then
                       sRequestId = oXML.SelectSingleNode("//entityid").InnerText
                       sTypeId = oXML.SelectSingleNode("//additionalid").InnerText
                   End If

                   ' A loaded request's id and type take precedence over the ids in the XML.
                   If RequestId.Length <> 0 And RequestType.Id.Length <> 0 Then
                       sRequestId = RequestId
                       sTypeId = RequestType.Id
                   End If

                   ' If the type is still unknown, the loaded type is used, even if empty.
                   If sTypeId.Length = 0 Then
                       sTypeId = RequestType.Id
                   End If
                   ' Or does not short-circuit, so every check is evaluated. -7 is recorded, but
                   ' the save below still runs and assigns iResult again.
                   If Not COMUtility.IsValidId(sRequestId, True) Or sTypeId.Length = 0 Or sTypeId.Length > 3 Then
                       iResult = -7
                       oEx.SetError(iResult, "Missing or invalid values in UDF xml string for fields EntityId or AdditionalId", True, "")
                   End If

                   ' The request id and type id are passed separately from the XML.
                   iResult = _oLookup.SaveUDF(CPEntity.Request, sRequestId, sXMl, sTypeId, True, byPassVal)
                   If iResult <> 0 Then
                       oEx.SetError(iResult, "Error saving UDF data", True, "")
                   End If
               Else
                   If sxmlUDF IsNot Nothing AndAlso sxmlUDF.Length > 0 Then
                       ' A loaded request with a valid id and a 1 to 3 character type supplies the
                       ' ids. Otherwise they are read from the stored XML, which is parsed without
                       ' CleanXMLString.
                       If COMUtility.IsValidId(RequestId, True) And (RequestType.Id.Length > 0 And RequestType.Id.Length < 4) Then
                           sRequestId = RequestId
                           sTypeId = RequestType.Id
                       Else
                           oXML.LoadXml(sxmlUDF)
                           sRequestId = oXML.SelectSingleNode("//entityid").InnerText
                           sTypeId = oXML.SelectSingleNode("//additionalid").InnerText
                       End If
                   Else
                       ' With nothing to save, a warning rather than an error is recorded and -15
                       ' is returned.
                       oEx.SetWarnings("No UDF xml in input parameter or in the object, no UDF data to save.")
                       iResult = -15
                       Exit Try
                   End If

                   ' The stored sxmlUDF is saved with the same bypass choice as the explicit-XML
                   ' path.
                   iResult = _oLookup.SaveUDF(CPEntity.Request, sRequestId, sxmlUDF, sTypeId, True, byPassVal)
                   If iResult <> 0 Then
                       oEx.SetError(iResult, "Error saving UDF data", True, "")
                   End If
               End If
           Catch ex As Exception
               oEx.CopyError(ex, True)
           Finally
               mCPEx.CopyError(oEx, False)
               mCPEx.WriteLogs(False)
               oEx.Dispose()
           End Try

           Return iResult
       End Function

   End Class
