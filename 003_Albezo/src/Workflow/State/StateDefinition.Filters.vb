' These methods read the workflow layout and entity filter rows of the current state definition
' (`structStateDefinition`) and turn them into layout XML, a delimited filter string or a DataSet
' for display. Stored filter rows hold only a field and a value id. `GetFilterFieldName` and
' `GetFilterFieldValue` resolve these into a language-specific caption and display text through
' metadata tables. For REQUEST definitions, `FindRequestTypeValue` first supplies the request
' type, so a "PR" request's Category field is resolved as an opportunity Type. Most methods create
' their own `DBAccess`, close the reader and release it in `Finally`, and rethrow failures as a
' new Exception with the original message.
Imports Albezo.Core
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Utility
Imports Albezo.CommonServices.DataAccess
Imports System.Text

Namespace Workflow.State

	Partial Public Class StateDefinition
		Inherits BusinessBase

#Region "Public (friend) Properties"

#End Region

#Region "Private Methods"

		''' <summary>
		''' Builds
		''' "&lt;layout&gt;&lt;shapes&gt;…&lt;/shapes&gt;&lt;connections&gt;…&lt;/connections&gt;&lt;/layout&gt;".
		''' When `sStateList` is not empty, a shape is kept only if its GUID text occurs anywhere
		''' inside that string (a substring match through CHARINDEX). A connection is emitted only
		''' when both of its end states were emitted as shapes.
		''' </summary>
		Private Function GetXMLForLayoutControlHelper(ByVal sStateList As String) As String
			Dim objDBAccess As New DBAccess
			Dim objParameters As ArrayList = Nothing
			Dim dataReader As IDataReader = Nothing
			Dim strQuery As StringBuilder = New StringBuilder
			Dim strXML As StringBuilder = New StringBuilder
			Dim gShapesID As Guid
			Dim iShapePosX, iShapePosY As Integer
			Dim strShapeName, strShapeCode As String
			Dim gConnectionID, gFromStateId, gToStateId As Guid
			Dim DisplayImage As String = String.Empty
			Dim bInitialStataFlag As Boolean
			Dim DialogURL As String = String.Empty
			' Holds the id of every emitted shape so that the transition loop can drop transitions
			' whose ends fall outside the shape set. Hashtable.Add throws on a duplicate key, so a
			' ShapeId returned twice by the join ends in the Catch block.
			Dim HashtableStateIds As Hashtable = New Hashtable

			Try
				strQuery.Append("SELECT wsl.ShapeId, wsl.PosX, wsl.PosY, wss.Name, wsl.ShapeCode, ws.LayoutImageURL, ws.DialogURL, wss.InitialState  FROM WorkflowShapeLayout wsl  WITH (NOLOCK) ")
				strQuery.Append("JOIN WorkflowShapes ws  WITH (NOLOCK) ON wsl.ShapeCode=ws.Code ")
				strQuery.Append("JOIN  WorkflowStateStep wss on wss.StateStepId= wsl.ShapeId WHERE wsl.DefinitionID = ? and wss.Deleted=0 and wsl.Deleted=0 ")
				' The "?" placeholders are positional, so the parameters must be added in query
				' order: the definition id first, then the state list.
				If sStateList.Length > 0 Then
					strQuery.Append("and CHARINDEX(CAST(wsl.ShapeId AS VARCHAR(38)), ?) > 0")
				End If
				objParameters = New ArrayList
				objParameters.Add(New CPDBParameter("@DefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
				If sStateList.Length > 0 Then
					objParameters.Add(New CPDBParameter("@StateList", DbType.String, sStateList))
				End If
				' With CloseConnection, closing this reader also closes its connection.
				dataReader = objDBAccess.ExecuteReader(strQuery.ToString, objParameters, CommandType.Text, CommandBehavior.CloseConnection, 0)

				strXML.Append("<layout><shapes>")
				While dataReader.Read
					' Ordinals follow the SELECT list. The string columns are read with GetString
					' and no DBNull check, so name, image and dialog URL are expected to be
					' non-null.
					gShapesID = CType(dataReader.GetValue(0), Guid)
					HashtableStateIds.Add(gShapesID, gShapesID)
					iShapePosX = CType(dataReader.GetValue(1), Integer)
					iShapePosY = CType(dataReader.GetValue(2), Integer)
					strShapeName = dataReader.GetString(3)
					strShapeCode = CType(dataReader.GetValue(4), String)
					DisplayImage = dataReader.GetString(5)
					DialogURL = dataReader.GetString(6)
					bInitialStataFlag = dataReader.GetBoolean(7)

					' Only the shape name is passed through ConvToHTML. The id, code, image and
					' dialog URL are written into the attributes unchanged.
					strXML.Append("<shape id=""" & gShapesID.ToString & """ name=""" & Utility.ConvToHTML(strShapeName, True, False) & """ type=""" & strShapeCode)
					strXML.Append(""" posX=""" & iShapePosX.ToString & """ posY=""" & iShapePosY.ToString & """ img=""")

					' A shape with code "STT" that is flagged as the initial state gets the fixed
					' InitialState image instead of the shape type's own image.
					If bInitialStataFlag And strShapeCode = "STT" Then
						strXML.Append("../../images/Workflow/InitialState.gif")
					Else
						strXML.Append(DisplayImage)
					End If

					strXML.Append(""" dialogURL=""" & DialogURL & """/>")
				End While


				' The first reader and its connection are released here so that the same
				' `objDBAccess` can run the transition query. The `Finally` block closes whichever
				' reader is current at exit.
				If Not dataReader Is Nothing Then
					dataReader.Close()
					dataReader.Dispose()
				End If
				If Not objDBAccess Is Nothing Then objDBAccess.ReleaseObjects()
				strXML.Append("</shapes>")

				strXML.Append("<connections>")

				' Replacing the whole text with an empty string clears the builder, so the second
				' query starts from nothing.
				strQuery.Replace(strQuery.ToString, String.Empty)
				strQuery.Append("SELECT wst.TransitionId, wst.FromStateId, wst.ToStateId, wst.Name, ws.LayoutImageURL, ws.DialogURL, ")
				' This correlated subquery yields the transition's non-deleted process definition
				' id, or NULL when there is none. SQL Server raises an error if more than one such
				' row exists.
				strQuery.Append("(SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition wpd  WITH (NOLOCK)  ")
				strQuery.Append("WHERE wpd.TransitionId=wst.TransitionId and wpd.Deleted=0) As ProcessDefinitionId ")
				strQuery.Append("FROM WorkflowStateTransition wst  WITH (NOLOCK) JOIN WorkflowStateStep wss  WITH (NOLOCK) ")
				' Transitions are tied to the definition only through their from-state.
				strQuery.Append("ON wss.StateStepId=wst.FromStateId and wst.Deleted=0 and wss.Deleted=0 and wss.WorkflowStateDefinitionId=? ")
				strQuery.Append("JOIN WorkflowShapes ws  WITH (NOLOCK) ON wst.ShapeCode= ws.Code")

				objParameters = New ArrayList
				objParameters.Add(New CPDBParameter("@DefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
				dataReader = objDBAccess.ExecuteReader(strQuery.ToString, objParameters, CommandType.Text, CommandBehavior.CloseConnection, 0)
				While dataReader.Read
					gConnectionID = CType(dataReader.GetValue(0), Guid)
					gFromStateId = CType(dataReader.GetValue(1), Guid)
					gToStateId = CType(dataReader.GetValue(2), Guid)
					strShapeName = dataReader.GetString(3)
					DisplayImage = dataReader.GetString(4)
					DialogURL = dataReader.GetString(5)
					' Both ends must be known shapes. With a state list, a transition from a
					' listed state to an unlisted one is skipped.
					If (HashtableStateIds.ContainsKey(gFromStateId) And HashtableStateIds.ContainsKey(gToStateId)) Then
						' Column 6 selects the connection kind. NULL gives type "TRA" with the
						' shape's image. A linked process definition gives "TRA-process" with a
						' fixed link image.
						If dataReader.IsDBNull(6) Then
							strXML.Append("<connection ID=""" & gConnectionID.ToString & """ fromID=""" & gFromStateId.ToString)
							strXML.Append(""" toID=""" & gToStateId.ToString & """ type=""TRA"" name=""" & Utility.ConvToHTML(strShapeName.ToString, True, False) & """ img=""" & DisplayImage)
							strXML.Append(""" dialogURL=""" & DialogURL & """/>")
						Else
							strXML.Append("<connection ID=""" & gConnectionID.ToString & """ fromID=""" & gFromStateId.ToString)
							strXML.Append(""" toID=""" & gToStateId.ToString & """ type=""TRA-process"" name=""" & Utility.ConvToHTML(strShapeName.ToString, True, False) & """ img=""../../images/Workflow/InitalLink.gif")
							strXML.Append(""" dialogURL=""" & DialogURL & """ ")
							strXML.Append("/>")
						End If
					End If
				End While
				strXML.Append("</connections>")
				strXML.Append("</layout>")
				Return strXML.ToString
			Catch objException As Exception
				' The new exception carries the message and the caught exception's InnerException,
				' not the caught exception itself.
				Throw New System.Exception(objException.Message, objException.InnerException)
			Finally
				If Not dataReader Is Nothing Then
					dataReader.Close()
					dataReader.Dispose()
				End If
				If Not objDBAccess Is Nothing Then objDBAccess.ReleaseObjects()
			End Try
		End Function

		''' <summary>
		''' Only used for request to find request type value
		''' </summary>
		''' <returns>Request type value</returns>
		''' <remarks></remarks>
		Private Function FindRequestTypeValue(ByVal strStateDefinitionId As String) As String
			' The criteria string holds "field|value" pairs joined by "||". For example,
			' "Type|pr||Category|x" splits into two pairs, the first matches TYPE
			' case-insensitively, and the method returns "PR".
			Dim strFilterCriteria As String
			Dim strCriteria() As String
			Dim objCommonUIComponents As New CommonUIComponents
			Dim arFilter As ArrayList
			Dim iIndex As Integer
			strFilterCriteria = GetFilterCriteriaByStatedefinitionId(strStateDefinitionId)
			' The "||" test must come first, because a multi-pair string also contains "|". The
			' test is "> 0", so a delimiter at position 0 is not treated as found. A string with
			' no TYPE pair returns empty.
			If strFilterCriteria.IndexOf("||") > 0 Then
				arFilter = objCommonUIComponents.ExtractField(strFilterCriteria, "||")
				For iIndex = 0 To arFilter.Count - 1
					strCriteria = arFilter(iIndex).ToString.Split("|"c)
					If strCriteria(0).ToUpper = "TYPE" Then
						Return strCriteria(1).Trim.ToUpper
					End If
				Next
			ElseIf strFilterCriteria.IndexOf("|") > 0 Then
				strCriteria = strFilterCriteria.Split("|"c)
				If strCriteria(0).ToUpper = "TYPE" Then
					Return strCriteria(1).Trim.ToUpper
				End If
			End If


			Return String.Empty

		End Function

		''' <summary>
		''' Returns a DataSet with one "StateDefinition" table. It has one row per non-deleted
		''' definition of `structStateDefinition.Entity`, in Name order, with Criteria text such as
		''' "Office=North; Type=Internal".
		''' </summary>
		Private Function GetStateDefinitionByEntityHelper(ByVal slangId As String) As DataSet
			Dim objDBAccess As New DBAccess
			' A second `DBAccess` runs the per-definition filter query while the outer reader is
			' still open on its own connection.
			Dim doDBAccess As New DBAccess
			Dim objParameters As ArrayList = Nothing
			Dim dataReader As IDataReader = Nothing
			Dim StateDataReader As IDataReader = Nothing
			Dim strQuery As String = String.Empty
			Dim strBuilder As New StringBuilder
			Dim iCounter As Integer = 0
			Dim objDs As New DataSet
			Dim objDataTable As New DataTable("StateDefinition")
			Dim objDataRow As DataRow
			Dim strfindRequestType As String = String.Empty

			Try
				strQuery = "SELECT WorkflowStateDefinitionId, Name, Active,editable FROM WorkflowStateDefinition  WITH (NOLOCK) WHERE Entity=? and Deleted=0 order by Name"
				objParameters = New ArrayList
				' Placeholders bind by position, so this parameter supplies the Entity value
				' whatever its name says.
				objParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.String, structStateDefinition.Entity))
				dataReader = objDBAccess.ExecuteReader(strQuery, objParameters, CommandType.Text, CommandBehavior.CloseConnection, 0)

				objDataTable.Columns.Add(New DataColumn("StateDefinitionId", GetType(Guid)))
				objDataTable.Columns.Add(New DataColumn("StateWorkflowName", GetType(String)))
				objDataTable.Columns.Add(New DataColumn("Criteria", GetType(String)))
				objDataTable.Columns.Add(New DataColumn("Active", GetType(Boolean)))
				objDataTable.Columns.Add(New DataColumn("Editable", GetType(Boolean)))

				strQuery = "SELECT FilterField, FilterFieldValue FROM WorkflowStateEntityFilter  WITH (NOLOCK) WHERE WorkflowStateDefinitionId = ? and deleted=0"

				While dataReader.Read
					' The request type is looked up per definition, and only for REQUEST, so that
					' `GetFilterFieldName` and `GetFilterFieldValue` can redirect PR Category
					' filters.
					If structStateDefinition.Entity = "REQUEST" Then
						strfindRequestType = FindRequestTypeValue(dataReader(0).ToString)
					End If
					objParameters = New ArrayList
					objParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, dataReader.GetValue(0)))
					StateDataReader = doDBAccess.ExecuteReader(strQuery, objParameters, CommandType.Text, CommandBehavior.CloseConnection, 0)

					objDataRow = objDataTable.NewRow
					objDataRow(0) = dataReader.GetValue(0)
					objDataRow(1) = dataReader.GetString(1)
					objDataRow(3) = dataReader.GetValue(2)
					' Editable is stored inverted: a stored value of True becomes False in the
					' table.
					objDataRow(4) = Not dataReader.GetValue(3)
					' The first filter is appended without a separator and each later one is
					' prefixed with "; ". A definition with no filter rows leaves Criteria as
					' DBNull.
					If StateDataReader.Read Then
						strBuilder.Append(GetFilterFieldName(structStateDefinition.Entity, StateDataReader.GetString(0), slangId, strfindRequestType) & "=" & GetFilterFieldValue(StateDataReader.GetString(1), StateDataReader.GetString(0), strfindRequestType))
						While StateDataReader.Read
							strBuilder.Append("; " & GetFilterFieldName(structStateDefinition.Entity, StateDataReader.GetString(0), slangId, strfindRequestType) & "=" & GetFilterFieldValue(StateDataReader.GetString(1), StateDataReader.GetString(0), strfindRequestType))
						End While
						objDataRow(2) = strBuilder
						' The builder is emptied so the next definition's criteria start fresh.
						strBuilder.Replace(strBuilder.ToString, String.Empty)
					End If

					' Inserting at an increasing counter keeps the reader's Name order.
					objDataTable.Rows.InsertAt(objDataRow, iCounter)
					iCounter = iCounter + 1
					' The inner reader is closed on every pass, which also closes its connection
					' before the next ExecuteReader on `doDBAccess`.
					StateDataReader.Close()
					StateDataReader.Dispose()
				End While

				objDs.Tables.Add(objDataTable)
				objDs.AcceptChanges()
				Return objDs
			Catch objException As Exception
				Throw New System.Exception(objException.Message, objException.InnerException)
			Finally
				If Not StateDataReader Is Nothing Then
					StateDataReader.Close()
					StateDataReader.Dispose()
				End If
				If Not objDBAccess Is Nothing Then objDBAccess.ReleaseObjects()
				If Not doDBAccess Is Nothing Then doDBAccess.ReleaseObjects()
			End Try
		End Function

		''' <summary>
		''' Returns all filters of the definition ordered by FilterField. Each filter is
		''' "field|caption|value|valueText|OBS" and filters are joined by "||". A definition with no
		''' filters gives an empty string.
		''' </summary>
		Private Function GetFiltersHelper(ByVal slangId As String) As String
			Dim objDBAccess As New DBAccess
			Dim objParameters As New ArrayList
			Dim strQuery As String = String.Empty
			Dim dataReader As IDataReader = Nothing
			Dim advancedSearchStr As New StringBuilder
			Dim reqType As String = String.Empty

			Try
				strQuery = "SELECT  FilterField, FilterFieldValue FROM WorkflowStateEntityFilter  WITH (NOLOCK) WHERE WorkflowStateDefinitionId=? and deleted=0 order by FilterField "

				objParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
				dataReader = objDBAccess.ExecuteReader(strQuery, objParameters, CommandType.Text, CommandBehavior.CloseConnection, 0)

				If structStateDefinition.Entity = "REQUEST" Then
					' The request type is found before rows are read, so every filter of a PR
					' request is resolved with the redirect.
					reqType = FindRequestTypeValue(structStateDefinition.StateDefinitionId)
				End If
				If dataReader.Read Then
					advancedSearchStr.Append(dataReader.GetString(0) & "|" & GetFilterFieldName(structStateDefinition.Entity, dataReader.GetString(0), slangId, reqType) & "|")
					advancedSearchStr.Append(dataReader.GetString(1) & "|" & GetFilterFieldValue(dataReader.GetString(1), dataReader.GetString(0), reqType) & "|")
					' The OBS part comes from metadata, or is entity and field run together when
					' no metadata row exists.
					advancedSearchStr.Append(WFGetFilterOBS(structStateDefinition.Entity, dataReader.GetString(0)))
					While dataReader.Read
						advancedSearchStr.Append("||" & dataReader.GetString(0) & "|" & GetFilterFieldName(structStateDefinition.Entity, dataReader.GetString(0), slangId, reqType) & "|")
						advancedSearchStr.Append(dataReader.GetString(1) & "|" & GetFilterFieldValue(dataReader.GetString(1), dataReader.GetString(0), reqType) & "|")
						advancedSearchStr.Append(WFGetFilterOBS(structStateDefinition.Entity, dataReader.GetString(0)))
					End While
				End If
				Return advancedSearchStr.ToString

			Catch objException As Exception
				Throw New System.Exception(objException.Message, objException.InnerException)
			Finally
				If Not dataReader Is Nothing Then
					dataReader.Close()
					dataReader.Dispose()
				End If
				If Not objDBAccess Is Nothing Then objDBAccess.ReleaseObjects()
			End Try
		End Function

		''' <summary>
		''' Returns the OBS path from CPMetadataExtension for the entity and field. With no row, it
		''' returns the two inputs concatenated, for example "REQUEST" and "Category" give
		''' "REQUESTCategory".
		''' </summary>
		Private Function WFGetFilterOBS(ByVal sEntity As String, ByVal sField As String) As String
			Dim objDBAccess As New DBAccess
			Dim objParameters As New ArrayList
			Dim strQuery As String = String.Empty
			Dim dataReader As IDataReader = Nothing
			Dim strReturn As String = String.Empty

			Try
				strQuery = "SELECT OBS FROM CPMetadataExtension  WITH (NOLOCK) WHERE Entity=? and Field=?"
				objParameters.Add(New CPDBParameter("@Entity", DbType.String, sEntity))
				objParameters.Add(New CPDBParameter("@Field", DbType.String, sField))
				dataReader = objDBAccess.ExecuteReader(strQuery, objParameters, CommandType.Text, CommandBehavior.CloseConnection, 0)

				If dataReader.Read Then
					strReturn = dataReader.GetString(0)
					dataReader.Close()
					dataReader.Dispose()
				Else
					strReturn = sEntity & sField
				End If

				Return strReturn

			Catch objException As Exception
				Throw New System.Exception(objException.Message, objException.InnerException)
			Finally
				If Not dataReader Is Nothing Then
					dataReader.Close()
					dataReader.Dispose()
				End If
				If Not objDBAccess Is Nothing Then objDBAccess.ReleaseObjects()
			End Try
		End Function

		''' <summary>
		''' Returns the field's caption in language `slangId`, or a single space when the query
		''' yields no row. The language id and product id are placed into the SQL text itself, while
		''' entity and field go in as parameters.
		''' </summary>
		Private Function GetFilterFieldName(ByVal strEntity As String, ByVal sFilterField As String, ByVal slangId As String, Optional ByVal strReqType As String = "") As String
			Dim objDBAccess As New DBAccess
			Dim objParameters As ArrayList = Nothing
			Dim advancedSearchStr As New StringBuilder
			Dim dataReader As IDataReader = Nothing
			Dim strFilterString As String = String.Empty
			Dim strFilterFieldValue As String = String.Empty
			Dim strFilterValue As String = " "
			Dim strGetProductId As String = "0"

			' The product id passed to the caption functions is "1" when the CompanyProfile
			' setting matches this value and "0" otherwise. This runs outside the Try, so a
			' missing setting fails with a NullReferenceException from ToUpper.
			If System.Configuration.ConfigurationManager.AppSettings("CompanyProfile").ToUpper.Equals("ITD") Then
				strGetProductId = "1"
			End If

			' Doubling single quotes keeps the language id inside its SQL string literal.
			If slangId IsNot Nothing Then slangId = slangId.Replace("'", "''")

			Try
				Dim entityCheck As String = strEntity
				Dim fieldCheck As String = sFilterField
				''CM-7109
				If strEntity = "REQUEST" And strReqType = "PR" AndAlso sFilterField = "Category" Then
					entityCheck = "OPPORTUNITY"
					fieldCheck = "Type"
				End If

				' PR Category gets a fixed caption: the opportunity type caption followed by a
				' page-content text in parentheses.
				If strEntity = "REQUEST" And strReqType = "PR" And sFilterField = "Category" Then
					advancedSearchStr.Append("SELECT dbo.F_GetCaption('E','Opportunity','OpportunityType'," & strGetProductId & ") + ' (' + dbo.F_GetPageContent('203688','" & slangId & "'," & strGetProductId & ") + ')' as FieldName ")
				Else
					'check if the field is not truly a data field
					If Not String.Equals(fieldCheck, "FPBillingOffice") Then
						' The CASE picks the caption source in order. First comes a page-content
						' lookup with colons removed when PageContentId > 0. Next is a
						' title-definition caption when a TitleDefinition row joins on
						' Entity+Field. Then comes the singular-title caption, and finally the raw
						' field name if that caption is empty.
						advancedSearchStr.Append("SELECT CASE WHEN cm.PageContentId > 0 THEN REPLACE(dbo.f_getStringLookup('" & slangId & "',cm.PageContentId," & strGetProductId & "),':','') ")
						advancedSearchStr.Append("WHEN td.TitleDefinitionType is not null THEN dbo.F_GetCaption('" & slangId & "',td.TitleDefinitionType,td.Item," & strGetProductId & ") ")
						advancedSearchStr.Append("ELSE CASE WHEN LEN(dbo.F_GetCaption('" & slangId & "','SingularTitle',cm.Field," & strGetProductId & "))=0 THEN cm.Field ELSE dbo.F_GetCaption('" & slangId & "','SingularTitle',cm.Field," & strGetProductId & ") END END as FieldName ")
						advancedSearchStr.Append("FROM CpMetadata cm  WITH (NOLOCK) left outer join TitleDefinition td  WITH (NOLOCK) ")
						advancedSearchStr.Append("ON td.Item=cm.Entity + cm.Field ")
						advancedSearchStr.Append("WHERE cm.Entity=? and cm.Field=?")

						objParameters = New ArrayList
						objParameters.Add(New CPDBParameter("@Entity", DbType.String, entityCheck))
						objParameters.Add(New CPDBParameter("@Field", DbType.String, fieldCheck))
					Else
						' This fixed caption uses no parameters, so `objParameters` stays Nothing.
						' The PR Category query above also leaves it Nothing.
						advancedSearchStr.Append("SELECT Replace(dbo.F_GetPageContent('90629', '" & slangId & "'," & strGetProductId & "), ':', '')")
					End If
				End If

				dataReader = objDBAccess.ExecuteReader(advancedSearchStr.ToString, objParameters, CommandType.Text, CommandBehavior.CloseConnection, 0)
				If dataReader.Read Then
					strFilterValue = dataReader.GetString(0)
				End If

				Return strFilterValue
			Catch objException As Exception
				Throw New System.Exception(objException.Message, objException.InnerException)
			Finally
				If Not dataReader Is Nothing Then
					dataReader.Close()
					dataReader.Dispose()
				End If
				If Not objDBAccess Is Nothing Then objDBAccess.ReleaseObjects()
			End Try
		End Function

		''' <summary>
		''' Turns a stored filter value id into display text, or a single space when nothing
		''' matches. With a CPMetadataExtension row, it filters that row's lookup statement by its
		''' key column. Without one, it reads the CodeDetail description.
		''' </summary>
		Private Function GetFilterFieldValue(ByVal sFilterId As String, ByVal sFilterField As String, Optional ByVal strReqType As String = "") As String
			Dim objDBAccess As New DBAccess
			Dim objParameters As ArrayList = Nothing
			Dim strQuery As String = String.Empty
			Dim dataReader As IDataReader = Nothing
			Dim strFilterString As String = String.Empty
			Dim strDataType As String = String.Empty
			Dim strFilterValue As String = " "
			Dim strEntity As String
			Dim strLookUpStatement As String = String.Empty
			Dim iIndex As Integer = 0

			Try
				strEntity = structStateDefinition.Entity
				' The same PR Category redirect as in `GetFilterFieldName`, so that name and value
				' are resolved from the same metadata.
				If structStateDefinition.Entity = "REQUEST" And strReqType = "PR" AndAlso sFilterField = "Category" Then
					strEntity = "OPPORTUNITY"
					sFilterField = "Type"
				End If

				strQuery = "SELECT KeyIdName, KeyIdDataType, LookupStatement FROM CPMetadataExtension  WITH (NOLOCK) WHERE Entity=? and Field=?"
				objParameters = New ArrayList
				objParameters.Add(New CPDBParameter("@Entity", DbType.String, strEntity))
				objParameters.Add(New CPDBParameter("@Field", DbType.String, sFilterField))

				dataReader = objDBAccess.ExecuteReader(strQuery, objParameters, CommandType.Text, CommandBehavior.CloseConnection, 0)
				If dataReader.Read Then
					strFilterString = dataReader.GetString(2)
					strDataType = dataReader.GetString(1)
					strLookUpStatement = dataReader.GetString(2)

					' Everything from the first "WHERE" onward is cut, which also drops any ORDER
					' BY after it. For example, "select Id, Name from Office where Deleted=0"
					' becomes "select * from (select Id, Name from Office ) t WHERE Id=?". A WHERE
					' at position 0 is not cut.
					iIndex = strLookUpStatement.ToUpper.IndexOf("WHERE")
					If iIndex > 0 Then
						strLookUpStatement = strLookUpStatement.Remove(iIndex, (strLookUpStatement.Length - iIndex))
					End If
					strQuery = "select * from (" & strLookUpStatement & ") t WHERE " + dataReader.GetString(0) + "=?"
					' The metadata reader and its connection are released before `objDBAccess` is
					' reused for the lookup query.
					If Not dataReader Is Nothing Then
						dataReader.Close()
						dataReader.Dispose()
					End If
					If Not objDBAccess Is Nothing Then objDBAccess.ReleaseObjects()

					objParameters = New ArrayList
					' KeyIdDataType is matched case-insensitively. STRING binds the id as text and
					' GUID binds it as a GUID, while any other type adds no parameter.
					If String.Compare(strDataType, "STRING", True) = 0 Then
						objParameters.Add(New CPDBParameter("@Field", DbType.String, sFilterId))
					ElseIf String.Compare(strDataType, "GUID", True) = 0 Then
						objParameters.Add(New CPDBParameter("@Field", DbType.Guid, Utility.GetGUID(sFilterId)))
					End If
					dataReader = objDBAccess.ExecuteReader(strQuery, objParameters, CommandType.Text, CommandBehavior.CloseConnection, 0)

					If dataReader.Read Then
						' Ordinal 1 is the second column of the lookup statement's own select
						' list, which is taken as the display text.
						strFilterValue = dataReader.GetString(1)
					End If
				Else
					If Not dataReader Is Nothing Then
						dataReader.Close()
						dataReader.Dispose()
					End If
					If Not objDBAccess Is Nothing Then objDBAccess.ReleaseObjects()
					strQuery = "select Description from CodeDetail  WITH (NOLOCK) where Deleted=0 and CodeType=? and CodeDetail=?"
					objParameters = New ArrayList
					' The code type is entity and field concatenated, for example
					' "REQUESTCategory", and the value id is bound as a GUID.
					objParameters.Add(New CPDBParameter("@CodeType", DbType.String, strEntity & sFilterField))
					objParameters.Add(New CPDBParameter("@CodeDetail", DbType.Guid, Utility.GetGUID(sFilterId)))
					dataReader = objDBAccess.ExecuteReader(strQuery, objParameters, CommandType.Text, CommandBehavior.CloseConnection, 0)
					If dataReader.Read Then
						strFilterValue = dataReader.GetString(0)
					End If
				End If

				Return strFilterValue
			Catch objException As Exception
				Throw New System.Exception(objException.Message, objException.InnerException)
			Finally
				If Not dataReader Is Nothing Then
					dataReader.Close()
					dataReader.Dispose()
				End If
				If Not objDBAccess Is Nothing Then objDBAccess.ReleaseObjects()
			End Try
		End Function

		''' <summary>
		''' Runs `sQuery` as given, with no parameters, and returns a list that starts with
		''' `sFirstElement` followed by the first column of every row.
		''' </summary>
		Private Function GetComboBoxListOld(ByVal sQuery As String, ByVal sFirstElement As String) As ArrayList
			Dim dataReader As IDataReader = Nothing
			Dim objDBAccess As DBAccess = New DBAccess
			Dim arr As ArrayList = New ArrayList
			Dim counter As Integer = 0

			dataReader = objDBAccess.ExecuteReader(sQuery, Nothing, CommandType.Text, CommandBehavior.CloseConnection, 0)
			arr.Add(sFirstElement)

			While dataReader.Read()
				arr.Add(dataReader.GetString(0))
				counter = counter + 1
			End While

			If Not dataReader Is Nothing Then
				dataReader.Close()
				dataReader.Dispose()
			End If

			If Not objDBAccess Is Nothing Then
				objDBAccess.ReleaseObjects()
			End If

			Return arr
		End Function

		''' <summary>
		''' Replaces `arrPath` with the lookup chain of the field and its dotted OBS ancestors,
		''' ordered outermost first. Each entry is a string array: OBS, LookupStatement, KeyIdName,
		''' KeyIdDataType, ParentIdName, Field and a trailing part. Returns True when an ancestor's
		''' OBS occurs in `sFilterCriteriaList`.
		''' </summary>
		Private Function GetFilterPath(ByVal sEntity As String, ByVal sField As String, ByVal sFilterCriteriaList As String, ByRef arrPath As ArrayList) As Boolean
			Dim strQuery As String = String.Empty
			Dim sPath As String = String.Empty
			Dim iPos As Integer
			Dim i As Integer
			Dim bFound As Boolean = False
			Dim sParent As String = String.Empty
			Dim objDBAccess As New DBAccess
			Dim objParameters As ArrayList = Nothing
			Dim dataReader As IDataReader = Nothing
			Dim sLine As String = String.Empty
			Dim oFields As String = String.Empty
			Dim strArr As Object
			Dim sCriteria As String = String.Empty

			Try

				arrPath = New ArrayList

				' The extra "|" lets the final segment match the "|path|" search. `strArr` holds
				' the single filters split on "||".
				sCriteria = sFilterCriteriaList & "|"
				strArr = Split(sFilterCriteriaList, "||")

				'select first filter field
				strQuery = "select OBS, LookupStatement+'|'+KeyIdName+'|'+KeyIdDataType+'|'+isnull(ParentIdName,'')+'|'+Field  from cpMetaDataExtension  WITH (NOLOCK) where Entity=? and Field=?"
				objParameters = New ArrayList
				objParameters.Add(New CPDBParameter("@Entity", DbType.String, sEntity))
				objParameters.Add(New CPDBParameter("@Field", DbType.String, sField))
				dataReader = objDBAccess.ExecuteReader(strQuery, objParameters, CommandType.Text, CommandBehavior.CloseConnection, 0)

				If dataReader.Read Then
					sLine = dataReader.GetString(0) & "|" & dataReader.GetString(1) & "|"
					arrPath.Add(sLine.Split("|"c))
					sPath = dataReader.GetString(0)
				Else
					'i.e. this is a codetail
					sLine = sEntity + sField & "|select CodeDetail, Description as Name from CodeDetail  WITH (NOLOCK) where Deleted=0 and CodeType='" & sEntity + sField & "'|"
					sLine = sLine & "CodeType|String||" & sField & "|"
					arrPath.Add(sLine.Split("|"c))
				End If
				If Not dataReader Is Nothing Then
					dataReader.Close()
					dataReader.Dispose()
				End If
				If Not objDBAccess Is Nothing Then objDBAccess.ReleaseObjects()

				'build a string with unique filter fields from the filter criteria so we can check it against the path, 
				'this is needed because project group has 2 paths, one through ProjectGroupLead and one through ProjectGroupMembers
				'if the user chooses ProjectGroupMembers then it's workflow filter will have ProjectGroupMembers.ProjectGroup.Project.Office but our path will
				'be from code detail PROJECTGROUPLEAD and will end with ProjectGroupLead.ProjectGroup.Project.Office


				strQuery = "select OBS, LookupStatement+'|'+KeyIdName+'|'+KeyIdDataType+'|'+isnull(ParentIdName,'')+'|'+Field  from cpMetaDataExtension  WITH (NOLOCK) where OBS=?"
				' Each pass drops the last dotted segment, for example "A.B.C" becomes "A.B" and
				' then "A". Because `iPos` is reset to -1, the walk goes on only when that
				' ancestor has a metadata row and is not in the criteria. It stops at the first
				' matching ancestor, a missing row, or when no dot is left.
				iPos = sPath.LastIndexOf(".")
				While iPos > -1
					sPath = Left(sPath, iPos)
					iPos = -1

					objParameters = New ArrayList
					objParameters.Add(New CPDBParameter("@OBS", DbType.String, sPath))
					dataReader = objDBAccess.ExecuteReader(strQuery, objParameters, CommandType.Text, CommandBehavior.CloseConnection, 0)

					If dataReader.Read Then

						If sCriteria.IndexOf("|" & sPath & "|") > -1 Then
							i = 0
							' `strArr` is declared Object, so length and split are late-bound.
							' Setting `i` to the length ends the scan after the first matching
							' filter.
							While i < strArr.length
								sLine = strArr(i) + "|"
								If sLine.IndexOf("|" & sPath & "|") > -1 Then
									' The third "|" part of the matching filter is kept; in the
									' layout `GetFiltersHelper` builds, that is the value id.
									oFields = strArr(i).split("|")(2)
									bFound = True
									i = strArr.length
								End If
								i = i + 1
							End While
						Else
							iPos = sPath.LastIndexOf(".")
						End If

						' `oFields` becomes this entry's trailing part. It stays empty for the
						' ancestors added before a match.
						sLine = dataReader.GetString(0) & "|" & dataReader.GetString(1) & "|" & oFields

						arrPath.Add(sLine.Split("|"c))
						dataReader.Close()
						dataReader.Dispose()
					End If
				End While

				' Reversing puts the outermost ancestor first and the field's own entry last.
				arrPath.Reverse()

				Return bFound
			Catch objException As Exception
				Throw New System.Exception(objException.Message, objException.InnerException)
			Finally
				If Not dataReader Is Nothing Then
					dataReader.Close()
					dataReader.Dispose()
				End If
				If Not objDBAccess Is Nothing Then objDBAccess.ReleaseObjects()
			End Try
		End Function

#End Region

	End Class
End Namespace
