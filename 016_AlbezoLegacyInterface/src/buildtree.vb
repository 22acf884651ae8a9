Imports ADODB
Imports System.Xml

''' <summary>
''' COM-visible builder of the desubmit tree. It turns one resource's rows for a date range into
''' an XML tree of customers, engagements, requests, projects and tasks. The tree is returned as
''' an MSXML document.
''' </summary>
<System.Runtime.InteropServices.ProgId("DesubmitTime.BuildTree"), System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), System.Runtime.InteropServices.Guid("5868d7d2-f555-46a3-a30f-664800ff741a")> Public Class buildtree
	Inherits DBConnectedObject
	
	''' <summary>
	''' LoadRequestORTime creates its elements from this shared document, so it must be assigned
	''' before any call to that method.
	''' </summary>
	Dim xmlDoc As XmlDocument
	
	''' <summary>
	''' iType picks the tree shape. 0 groups rows into Engagement nodes under the root. 1 groups
	''' them into Customer nodes, each holding its Engagement nodes. 2 lists one Resource node
	''' per row. Any other value creates no root and no nodes.
	''' </summary>
	Function LoadTreeViewByTypes(ByVal sUserId As String, ByVal sId As String, ByVal sName As String, ByVal iType As Object, ByVal sDate As Date, ByVal eDate As Date) As Object
		Const PROCEDURE_NAME As String = "LoadTreeViewByTypes"
		
		Dim iLoop As Short
		
		Dim paraArray(4) As Object
		Dim sSQL As String = String.Empty
		Dim oRecordset As Recordset
		Dim sClientCode As String = String.Empty
		Dim sProjectCode As String = String.Empty
		Dim sTaskCode As String = String.Empty
		Dim sBillable As String = String.Empty
		Dim sTaskId As String = String.Empty
		Dim sRequestId As String = String.Empty
		Dim result As Object = Nothing
		Dim maxRow As Short
		Dim iPMAlert As Short
		Dim oXMLDocument As Object
		
		Dim rootNode As XmlElement = Nothing
		Dim EngagementNode As XmlElement = Nothing
		Dim headerNode As XmlElement = Nothing
		
		On Error GoTo ErrHandler
		
'~~> sId is the attached resource whose engagements are to be loaded in to the tree
		
		
		iType = CType(iType, Integer)
		' Starting at -1 keeps the row loop from running when the procedure returns no rows;
		' in that case no root element is created either.
		maxRow = -1
		iLoop = 0
           ' A new document on each call, so nodes from an earlier call never carry over.
           xmlDoc = New XmlDocument

           '~~> Prepare The parameter array
		
		paraArray(0) = New Object() {"UserId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, sUserId}
		paraArray(1) = New Object() {"ID", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, sId}
		paraArray(2) = New Object() {"Type", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, Nothing, iType}
		paraArray(3) = New Object() {"sdate", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, Nothing, sDate}
		paraArray(4) = New Object() {"edate", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, Nothing, eDate}

		' sUserId and sId are sent as GUIDs; the length of 38 matches a GUID written with
		' braces.
		oRecordset = COMUtils.MainExecuteSP(msConnectionString, msConnectionString, True, "DesubmitTreeViewByType", New Object() {paraArray})
		
		If Not oRecordset.EOF Then
			' GetRows returns fields by rows, so values are read as result(column, row) and
			' the bound of dimension 2 is the last row index.
			result = oRecordset.GetRows
			maxRow = UBound(result, 2)
			
			' Every branch creates the same root element. Only the type attribute differs, and
			' it tells the caller which tree shape follows.
			Select Case iType
                   Case 0 ' Client is clicked so the root should be client and after that it should lead to 
                       '~~> Project node as child of this 
                       rootNode = xmlDoc.CreateElement("root")
                       rootNode.SetAttribute("type", 0)
                       rootNode.InnerText = sName
                       xmlDoc.AppendChild(rootNode)

                   Case 1 ' Client is clicked so the root should be client and after that it should lead to 
                       '~~> Project node as child of this 
                       rootNode = xmlDoc.CreateElement("root")
                       rootNode.SetAttribute("type", 1)
                       rootNode.InnerText = sName
                       xmlDoc.AppendChild(rootNode)


                   Case 2 ' Resource is clicked so the root should be resource and after that it should lead to 
                       '~~> Project node as child of this 
                       rootNode = xmlDoc.CreateElement("root")
                       rootNode.SetAttribute("type", 2)
                       rootNode.InnerText = sName
                       xmlDoc.AppendChild(rootNode)

				Case Else
			
			End Select
		End If
		
		' The rows are already copied into result, so the recordset is closed before the tree
		' is built.
		oRecordset.Close()
		oRecordset = Nothing
		sClientCode = Nothing
		sProjectCode = Nothing
		
		' Row indices are Short, so a result of 32,768 or more rows overflows and goes to
		' ErrHandler.
		Do While iLoop <= maxRow
			'~~> Inner Loop of the Row - Each Resource row has all the attached resources listed. Note that each data row can be a client or project or engagement
			Select Case iType
				Case 0 ' Load Client-> Project -> Engagement

					' StrComp returns nonzero when the codes differ, and the comparison
					' ignores case. A new Engagement node starts only when the code changes
					' from the previous row, so rows must arrive ordered by column 0 or the
					' same engagement appears more than once.
					If StrComp(sProjectCode, COMUtils.SQL2VBString(result(0, iLoop)), CompareMethod.Text) Then
						'~~> Get the Project Code - kind of making the projects unique
						sProjectCode = COMUtils.SQL2VBString(result(0, iLoop))

						'~~> Check if the Project is Billable
						If CBool(result(3, iLoop)) Then

                               '~~> If billable then create an engagement node with attribute set to 1
                               EngagementNode = xmlDoc.CreateElement("Engagement")
                               EngagementNode.SetAttribute("billable", 1)
                               EngagementNode.InnerText = COMUtils.SQL2VBString(result(1, iLoop))
                               rootNode.AppendChild(EngagementNode)
                           Else
                               EngagementNode = xmlDoc.CreateElement("Engagement")
                               EngagementNode.SetAttribute("billable", 0)
                               EngagementNode.InnerText = COMUtils.SQL2VBString(result(1, iLoop))
                               rootNode.AppendChild(EngagementNode)
                           End If

                           '~~> LoadRequestORTime is used to load the Requests and Time Entry for this Project
                           LoadRequestORTime(sProjectCode, Nothing, 0, 0, EngagementNode, sId, sDate, eDate)
                           ' Requests are loaded before tasks, so within an Engagement every
                           ' Request node comes before the Project and Task nodes.
                           LoadRequestORTime(sProjectCode, Nothing, 1, 0, EngagementNode, sId, sDate, eDate)
                       End If

                   Case 1 ' Load Project -> Engagement
                       ' Customer headers are grouped the same way on column 0. Rows must arrive
                       ' ordered by client so that each client gets a single Customer node.
                       If StrComp(sClientCode, COMUtils.SQL2VBString(result(0, iLoop)), CompareMethod.Text) Then
                           sClientCode = COMUtils.SQL2VBString(result(0, iLoop))

                           '~~> Create an INSTANCE of the Customer Nodes - the parent of all nodes is the xmlDoc object
                           headerNode = xmlDoc.CreateElement("Customer")
                           headerNode.InnerText = COMUtils.SQL2VBString(result(1, iLoop))
                           rootNode.AppendChild(headerNode)
                       End If

                       '~~> the fourth member of the result array contains the Engagement Code and the seventh whether billable
                       '~~> these determine the code paths
                       If StrComp(sProjectCode, COMUtils.SQL2VBString(result(3, iLoop)), CompareMethod.Text) Then
                       '~~> Check if the Project is Billable
                           sProjectCode = COMUtils.SQL2VBString(result(3, iLoop))
						If CBool(result(6, iLoop)) Then
							'~~> If billable then create an engagement node with attribute set to 1
                               EngagementNode = xmlDoc.CreateElement("Engagement")
							EngagementNode.SetAttribute("billable", 1)
							EngagementNode.InnerText = COMUtils.SQL2VBString(result(4, iLoop))
							headerNode.AppendChild(EngagementNode)
						Else
							EngagementNode = xmlDoc.CreateElement("Engagement")
							EngagementNode.SetAttribute("billable", 0)
							EngagementNode.InnerText = COMUtils.SQL2VBString(result(4, iLoop))
							headerNode.AppendChild(EngagementNode)
						End If
                           '~~> LoadRequestORTime is used to load the Requests and Time Entry for this Project
                           LoadRequestORTime(sProjectCode, sId, 0, 1, EngagementNode, sId, sDate, eDate)
                           ' Here sId is also sent as ID2, and Type2 = 1 makes the child nodes
                           ' carry itype 3 for requests and 11 for tasks, instead of 2 and 0.
                           LoadRequestORTime(sProjectCode, sId, 1, 1, EngagementNode, sId, sDate, eDate)

                       End If

                   Case 2 ' Load SubiResource/ChildResource -> Engagement

					' Resources are not grouped, so each row gives one node. pid ties every
					' child resource back to the resource passed in sId.
					EngagementNode = xmlDoc.CreateElement("Resource")
					EngagementNode.SetAttribute("pid", sId)
					EngagementNode.SetAttribute("id", COMUtils.SQL2VBString(result(0, iLoop)))
					EngagementNode.SetAttribute("itype", 4)
					EngagementNode.InnerText = COMUtils.SQL2VBString(result(1, iLoop))
					rootNode.AppendChild(EngagementNode)
				Case Else
			End Select
			
			iLoop += 1
		Loop 
		
		' The System.Xml tree is serialised and reloaded into an MSXML DOM, which is the
		' object COM callers receive.
		oXMLDocument = CreateObject("MSXML.DOMDOCUMENT")
		oXMLDocument.async = False
           oXMLDocument.LoadXML(COMXMLUtils.GetXMLFromDocument(xmlDoc))
		LoadTreeViewByTypes = oXMLDocument
		
           xmlDoc = Nothing
           rootNode = Nothing
           EngagementNode = Nothing
           headerNode = Nothing

           Exit Function

ErrHandler: 
		' Resume Next keeps a failure during cleanup from raising again out of the handler.
		' The function result is not assigned on this path.
		COMUtils.RaiseErrorToEventLog(True)
		On Error Resume Next
           xmlDoc = Nothing
           rootNode = Nothing
           EngagementNode = Nothing
           headerNode = Nothing
           If Not oRecordset Is Nothing Then
			' 1 is adStateOpen; only an open recordset is closed.
			If oRecordset.State = ADODB.ObjectStateEnum.adStateOpen Then oRecordset.Close()
			oRecordset = Nothing
		End If

	End Function
	
	''' <summary>
	''' For one engagement, appends Request nodes (iType 0) or Project and Task nodes (iType 1)
	''' under parentElement. iType2 is 0 for the client tree and 1 for the project tree, and it
	''' selects the itype values written. This method relies on xmlDoc already being set.
	''' </summary>
	Private Sub LoadRequestORTime(ByVal sDataId As String, ByVal sDataid2 As String, ByVal iType As Short, ByVal iType2 As Short, ByRef parentElement As XmlElement, ByVal sId As String, ByVal sDate As Date, ByVal eDate As Date)
		Const PROCEDURE_NAME As String = "LoadRequestORTime"
		
		Dim iLoop As Short
		Dim iRow As Short
		Dim paraArray(5) As Object
		Dim oRecordset As Recordset
		Dim sRequestId As String = String.Empty
		Dim sProjectCode As String = String.Empty
		Dim sTaskId As String = String.Empty
		
		Dim result As Object
		Dim row_count As Short
		Dim iType3 As Short
		Dim iType4 As Short
		
		Dim mRequestNode As XmlElement = Nothing
           Dim RequestNodes As XmlElement = Nothing
           Dim CustomerNodes As XmlElement = Nothing
		
		
		On Error GoTo ErrHandler
		iRow = 0
           '~~> We are calling the procedure to get Requests ot Tasks for a resource 
           '~~> (as a leaf node for an Engagement)
		
           '~~> sDataid is the engagement id

		paraArray(0) = New Object() {"ID", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, COMUtils.VB2SQLString(sDataId)}
		paraArray(1) = New Object() {"ID2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 38, COMUtils.VB2SQLString(sDataid2)}
		paraArray(2) = New Object() {"Type", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, Nothing, iType}
           paraArray(3) = New Object() {"Type2", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, Nothing, iType2}
           paraArray(4) = New Object() {"sdate", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, Nothing, sDate}
           paraArray(5) = New Object() {"edate", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, Nothing, eDate}
		
		oRecordset = COMUtils.MainExecuteSP(msConnectionString, msConnectionString, True, "DesubmitTreeByRequestORTime", New Object() {paraArray})
		
           ' Maps the two types to the itype attribute. A request gets 2 when iType2 is 0 and 3
           ' when it is 1. A task gets 0 when iType2 is 0 and 11 when it is 1. Any other iType2
           ' leaves the value at 0.
           If iType = 0 Then
               If iType2 = 0 Then
                   iType3 = 2
               ElseIf iType2 = 1 Then
                   iType3 = 3
               End If
           ElseIf iType = 1 Then
               If iType2 = 0 Then
                   iType4 = 0
               ElseIf iType2 = 1 Then
                   iType4 = 11
               End If
           End If
		
		If Not oRecordset.EOF Then
			result = oRecordset.GetRows
			row_count = UBound(result, 2)
			
			Select Case iType
				Case 0
                       'Request
                       '~~> Each row in the recordset is either a Request or Task Row

                       '~~> Lopping through the data Rows that are returned
                       While iRow <= row_count

                           '~~> Check if the Request is different from the previous one..
                           '~~> sRequestNode is a variable that stores the current request. If this
                           '~~> is not the same as the one that comes in now, then a new request is created
                           If StrComp(sRequestId, COMUtils.SQL2VBString(result(0, iRow)), CompareMethod.Text) Then
                               ' Rows for one request must be consecutive, because the id is
                               ' compared with the previous row only.
                               sRequestId = COMUtils.SQL2VBString(result(0, iRow))
                               mRequestNode = xmlDoc.CreateElement("Request")
                               mRequestNode.SetAttribute("id", sRequestId)
                               mRequestNode.SetAttribute("pid", sId)
                               mRequestNode.SetAttribute("itype", iType3)
                               mRequestNode.InnerText = COMUtils.SQL2VBString(result(1, iRow))
                               parentElement.AppendChild(mRequestNode)
                           End If
                           iRow = iRow + 1
                       End While

                       'Task
                   Case 1


                       '~~> Each row in the recordset is either a Request or Task Row

                       '~~> Lopping through the data Rows that are returned
                       While iRow <= row_count


                           '~~> Check if the Project is different from the previous one..
                           '~~> sProjectCode is a variable that stores the current project code. If this
                           '~~> is not the same as the one that comes in now, then a new project is created
                           If StrComp(sProjectCode, COMUtils.SQL2VBString(result(0, iRow)), CompareMethod.Text) Then
                               ' Task nodes go under the most recent Project node, so rows must
                               ' be ordered by project with that project's tasks following.
                               sProjectCode = COMUtils.SQL2VBString(result(0, iRow))
                               RequestNodes = xmlDoc.CreateElement("Project")
                               RequestNodes.InnerText = COMUtils.SQL2VBString(result(1, iRow))
                               parentElement.AppendChild(RequestNodes)
                           End If


                           '~~> Check if the Task is different from the previous one..
                           '~~> sTaskId is a variable that stores the current Task id. If this
                           '~~> is not the same as the one that comes in now, then a new task is created
                           If StrComp(sTaskId, COMUtils.SQL2VBString(result(2, iRow)), CompareMethod.Text) <> 0 Then
                               ' A task whose id matches the previous row gets no new node, even
                               ' when the project changed on that row.
                               sTaskId = COMUtils.SQL2VBString(result(2, iRow))
                               CustomerNodes = xmlDoc.CreateElement("Task")
                               CustomerNodes.SetAttribute("id", sTaskId)
                               CustomerNodes.SetAttribute("pid", sId)
                               CustomerNodes.SetAttribute("itype", iType4)
                               CustomerNodes.InnerText = COMUtils.SQL2VBString(result(3, iRow))
                               RequestNodes.AppendChild(CustomerNodes)
                           End If
                           iRow = iRow + 1
                       End While
               End Select
           End If
		
		oRecordset.Close()
		oRecordset = Nothing
		RequestNodes = Nothing
		mRequestNode = Nothing
		CustomerNodes = Nothing
		
           Exit Sub

ErrHandler:   
		' The recordset is closed first; the error is then logged and raised to the caller.
		If Not oRecordset Is Nothing Then
			If oRecordset.State = ADODB.ObjectStateEnum.adStateOpen Then oRecordset.Close()
			oRecordset = Nothing
		End If
		xmlDoc = Nothing
		RequestNodes = Nothing
		mRequestNode = Nothing
		CustomerNodes = Nothing
		COMUtils.RaiseErrorToEventLog(True)
		
	End Sub
	
	
End Class
