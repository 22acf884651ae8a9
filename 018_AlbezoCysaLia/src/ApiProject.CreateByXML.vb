Imports System.Xml

Imports Albezo.Base.UIBase
Imports Albezo.Base.BusinessBase
Imports Albezo.CommonServices.DataAccess

Partial Public Class ApiProject : Inherits APIEntityBase
  Implements IProjectBase, IProjectWorkCodeLocation

  '''***************************************************************************
  ''' <Description>
  ''' Get Projects list under an Engagement or a Customer.
  ''' </Description>
  ''' <param name="sCustomerId">string, CustomerId which the Project belongs to.</param>
  ''' <param name="sEngagementId">string, EngagementId which the Project belongs to.</param>
  ''' <param name="iRetRows">Number of rows to be returned. Default=-1, return all.</param>
  ''' <remarks></remarks>
  ''' <returns>DataSet.</returns>
  ''' <example>
  ''' <code>
  ''' Dim oP as New APIProject
  ''' Dim dst as DataSet
  ''' dst=oP.GetList(sCustomerId, sEngagementId, "-1")
  ''' </code>
  ''' </example>
  '''***************************************************************************
  Overloads Function GetList(ByVal sCustomerId As String, ByVal sEngagementId As String, Optional ByVal iRetRows As Short = -1) As DataSet
    ' This is a per-call clone, so this call's errors and logs are gathered separately and merged
    ' into mCPEx in Finally.
    Dim oEx As ApiException = mCPEx.Clone
    oEx.SetSource(New StackFrame())
    oEx.SetLogs(CPLogLevelType.Trace, sCustomerId, "sCustomerId:")
    oEx.SetLogs(CPLogLevelType.Trace, sEngagementId, "sEngagementId:")
    oEx.SetLogs(CPLogLevelType.Trace, iRetRows, "iRetRows:")
    GetList = Nothing

    Dim sSQL As String
    Dim oParam As ArrayList
    Dim oDB As ApiLookup
    Try

      ' An empty id means no filter on that column, while a non-empty one must be a valid id or
      ' the result is Nothing.
      If sCustomerId.Length > 0 Then
        If Not COMUtility.IsValidId(sCustomerId) Then
          oEx.SetError(APIErrors.IdInvalidParamSet, "sCustomerId")
          Exit Function
        End If
      End If

      If sEngagementId.Length > 0 Then
        If Not COMUtility.IsValidId(sEngagementId) Then
          oEx.SetError(APIErrors.IdInvalidParamSet, "sEngagementId")
          Exit Function
        End If
      End If

      ' When both ids are empty, the call goes to the single-argument overload with no filter.
      ' Finally still runs and merges oEx.
      If sCustomerId.Length = 0 And sEngagementId.Length = 0 Then
        Return GetList(iRetRows)
      End If

      Dim sSort As String
      oParam = New ArrayList

      ' With a row limit, only the engagement-only case sorts by CustomerId and EngagementId
      ' before Name, which decides which rows TOP keeps.
      If sCustomerId.Length = 0 And sEngagementId.Length > 0 Then '*** Projects in Engagement
        ' Any negative iRetRows, including the default -1, returns all rows, and 0 returns none.
        ' Because iRetRows is a Short, only the digits 0 to 32767 are inserted, e.g. 50 gives
        ' "SELECT TOP 50 ...".
        If iRetRows > -1 Then
          sSort = "SELECT TOP " & iRetRows & " CustomerId, EngagementId, ProjectId, Name AS ProjectName, UserDefinedProjectId" & _
           " FROM Project WITH (NOLOCK)" & _
           " WHERE Deleted=0 AND EngagementId=?" & _
           " ORDER BY CustomerId, EngagementId, Name"
        Else
          sSort = "SELECT CustomerId, EngagementId, ProjectId, Name AS ProjectName, UserDefinedProjectId" & _
           " FROM Project WITH (NOLOCK)" & _
           " WHERE Deleted=0 AND EngagementId=?" & _
           " ORDER BY Name"
        End If
        oParam.Add(New CPDBParameter("@EngagementId", DbType.Guid, COMUtility.String2Guid(sEngagementId, True)))
      ElseIf sCustomerId.Length > 0 And sEngagementId.Length = 0 Then '*** Projects in Customer
        If iRetRows > -1 Then
          sSort = "SELECT TOP " & iRetRows & " CustomerId, EngagementId, ProjectId, Name AS ProjectName, UserDefinedProjectId" & _
           " FROM Project WITH (NOLOCK)" & _
           " WHERE Deleted=0 AND CustomerId=?" & _
           " ORDER BY Name"
        Else
          sSort = "SELECT CustomerId, EngagementId, ProjectId, Name AS ProjectName, UserDefinedProjectId" & _
           " FROM Project WITH (NOLOCK)" & _
           " WHERE Deleted=0 AND CustomerId=?" & _
           " ORDER BY Name"
        End If
        oParam.Add(New CPDBParameter("@CustomerId", DbType.Guid, COMUtility.String2Guid(sCustomerId, True)))
      Else
        If iRetRows > -1 Then
          sSort = "SELECT TOP " & iRetRows & " CustomerId, EngagementId, ProjectId, Name AS ProjectName, UserDefinedProjectId" & _
           " FROM Project WITH (NOLOCK)" & _
           " WHERE Deleted=0 AND CustomerId=? AND EngagementId=?" & _
           " ORDER BY Name"
        Else
          sSort = "SELECT CustomerId, EngagementId, ProjectId, Name AS ProjectName, UserDefinedProjectId" & _
           " FROM Project WITH (NOLOCK)" & _
           " WHERE Deleted=0 AND CustomerId=? AND EngagementId=?" & _
           " ORDER BY Name"
        End If
        ' The ? placeholders are positional, so CustomerId must be added before EngagementId to
        ' match the WHERE clause.
        oParam.Add(New CPDBParameter("@CustomerId", DbType.Guid, COMUtility.String2Guid(sCustomerId, True)))
        oParam.Add(New CPDBParameter("@EngagementId", DbType.Guid, COMUtility.String2Guid(sEngagementId, True)))
      End If
      sSQL = sSort

      If mCPCon Is Nothing OrElse Not mCPCon.Connected Then
        mCPEx.SetError(APIErrors.ConnectionInvalid)
        Exit Function
      End If

      'CP-8085-3-159-1 
      oDB = New ApiLookup()
      oDB.CPConnection = mCPCon

      GetList = oDB.executeDataSet(sSQL, oParam)

      ' Query failures come back through oDB.CPException rather than as an exception, and any
      ' partial result is discarded.
      If oDB.CPException.HasError Then
        oEx.CopyError(oDB.CPException)
        GetList = Nothing
      End If

      oParam.Clear()
      oParam = Nothing
      oDB.Dispose()
      Exit Function
    Catch ex As Exception
      GetList = Nothing
      oEx.CopyError(ex, True)
    Finally
      ' Unlike GetManager, this always merges and writes logs, including on success.
      mCPEx.CopyError(oEx)
      oEx.WriteLogs()
      oEx.Dispose()
    End Try
  End Function

  '***************************************************************************
  ''' <Description>
  ''' Get the Manager id and name along with the provided ProjectId.
  ''' </Description>
  ''' <param name="sProjectId">string, Project id.</param>
  ''' <remarks></remarks>
  ''' <returns>DataSet.</returns>
  ''' <example>
  ''' <code>
  ''' Dim oProject as New APIProject
  ''' Dim dst as DataSet
  ''' dst=oProject.GetManager("1234")
  ''' </code>
  ''' </example>
  '''***************************************************************************
  Function GetManager(Optional ByVal sProjectId As String = "") As DataSet
    Dim oEx As ApiException = mCPEx.Clone
    oEx.SetSource(New StackFrame())
    GetManager = Nothing

    Try
      ' A non-empty argument replaces the object's ProjectId as a side effect. An empty one uses
      ' the project already loaded.
      If Len(sProjectId) > 0 Then
        ProjectId = sProjectId
      End If
      oEx.SetLogs(CPLogLevelType.Trace, ProjectId, "ProjectId:")

      If Not COMUtility.IsValidId(ProjectId) Then
        oEx.SetError(APIErrors.IdInvalidParamSet, "[ProjectId]", True)
      End If

      Dim sSQL As String
      ' Deleted resources are excluded in the join. A project with several ManageMember rows
      ' returns several managers, and one with none returns an empty result.
      sSQL = "SELECT r.ResourceId As ManagerId, r.Name As ManagerName" & _
       " FROM Resources r WITH (NOLOCK)" & _
       " INNER JOIN ManageMember m WITH (NOLOCK) ON m.ResourceId=r.ResourceId AND R.Deleted=0" & _
       " WHERE m.ProjectId=?"

      validateConnection()
      Dim oParam As New ArrayList
      oParam.Add(New CPDBParameter("@ProjectId", DbType.Guid, COMUtility.String2Guid(ProjectId, True)))

      Dim oDB As ApiLookup = New ApiLookup()
      oDB.CPConnection = mCPCon
      GetManager = oDB.executeDataSet(sSQL, oParam)
      If oDB.CPException.HasError Then
        oEx.CopyError(oDB.CPException)
        GetManager = Nothing
      End If
      oDB.Dispose()

    Catch ex As Exception
      GetManager = Nothing
      oEx.CopyError(ex, True)
    Finally
      ' Logs are written only when an error occurred.
      If oEx.HasError Then
        mCPEx.CopyError(oEx)
        oEx.WriteLogs()
      End If
      oEx.Dispose()
    End Try
  End Function

  Function CreateByXMLTemplate() As String
    Return _CreateByXMLTemplate
  End Function
  
  '***************************************************************************
  ''' <Description>
  ''' Create or update projects.
  ''' </Description>
  ''' <param name="sXML">XML string.</param>
  ''' <param name="sManagerId">Project manager id.</param>
  ''' <param name="bIgnoreWarning">Boolean value, add or update the project even with warning(s). Possible warnings are 
  '''   project template is inactive, project status is inactive and project type is inactive.
  '''   Default=False.</param>
  ''' <Example>
  '''   <code>
  ''' Dim sManagerId="4E0A888D-8659-43A3-9FAF-7A310A68018A"
  ''' Dim sXML as String
  ''' Dim lRet As Long
  ''' sXML = "<root>" & _
  '''          "    <Project>" & _
  '''          "      <Name>Test project 001</Name>" & _
  '''          "      <CustomerId>64E528EF-20A5-4582-9060-A7177C9254C1</CustomerId>" & _
  '''          "      <ContactId></ContactId>" & _
  '''          "      <DefaultRateTable>Standard</DefaultRateTable>" & _
  '''          "      <TemplateName></TemplateName>" & _
  '''          "      <StatusName>Active</StatusName>" & _
  '''          "      <TypeName>Consulting</TypeName>" & _
  '''          "      <SecurityName>Private</SecurityName>" & _
  '''          "      <Note>Test only</Note>" & _
  '''          "      <UserDefinedProjectId></UserDefinedProjectId>" & _
  '''          "      <SoldHours>0</SoldHours>" & _
  '''          "      <SoldLabor>0</SoldLabor>" & _
  '''          "      <SoldExpense>0</SoldExpense>" & _
  '''          "      <SoldUnits>0</SoldUnits>" & _
  '''          "      <SoldMaterial>0</SoldMaterial>" & _
  '''          "      <ProjectedFees>0</ProjectedFees>" & _
  '''          "      <ProjectedStart>Jan 1, 2005</ProjectedStart>" & _
  '''          "      <ProjectedFinish>missing</ProjectedFinish>" & _
  '''          "      <iUpdate>1</iUpdate>" & _
  '''          "</root>"
  ''' lRet = oP.CreateByXML(sManagerId, sXML)
  '''   </code>
  ''' </Example>
  '''***************************************************************************
  Public Function CreateByXML(ByVal sManagerId As String, ByVal sXML As String, Optional ByVal bIgnoreWarning As Boolean = False, Optional ByRef sId As String = "") As Integer
    Dim returnValue As Integer
    Dim oEx As ApiException = mCPEx.Clone
    oEx.SetSource(New StackFrame())
    Try
      oEx.SetLogs(CPLogLevelType.Trace, sManagerId, "sManagerId:")
      oEx.SetLogs(CPLogLevelType.Trace, sXML, "sXML:")
      If Len(sId) > 0 Then oEx.SetLogs(CPLogLevelType.Trace, sId, "sId:")
      Dim bOperate As Boolean
      Dim bTaskChange As Boolean
      Dim iTaskCount As Short
      Dim iProjectCount As Integer
      If Not COMUtility.IsValidId(sManagerId) Then
        oEx.SetError(APIErrors.IdInvalidParamSet, "[sManagerId]", True)
      End If
      If Len(sXML) = 0 Then
        oEx.SetError(APIErrors.IdInvalidParamSet, "[sXML]", True)
      End If
      If Len(sId) > 0 Then
        If Not COMUtility.IsValidId(sId) Then
          oEx.SetError(APIErrors.IdInvalidParamSet, "[sId]", True)
        End If
      End If

      '*** Load XML
      Dim oXML As New XmlDocument
      ' A load failure is recorded here and not rethrown, so execution continues to the Project
      ' lookup.
      Try
        oXML.LoadXml(sXML)
      Catch ex As Exception
        oEx.SetError(APIErrors.XMLLoadErr, "Load XML failed.")
        oEx.CopyError(ex, True)
      End Try
      If oXML Is Nothing Then
        oEx.SetError(APIErrors.XMLLoadErr, "Load XML failed.", True)
      End If
      Dim oProjectCol As XmlNodeList
      ' "//Project" matches at any depth, but only the first match is processed. With three
      ' Project nodes the log reports 3, and only Item(0) is created or updated.
      oProjectCol = oXML.SelectNodes("//Project")
      If oProjectCol Is Nothing OrElse oProjectCol.Count = 0 Then
        oEx.SetError(APIErrors.IdInvalidParamSet, "Cannot find Project in the XML.", True)
      End If
      oEx.SetLogs(CPLogLevelType.Info, oProjectCol.Count, "Total Projects in XML:")
      Dim oProjectNode As XmlNode
      oProjectNode = oProjectCol.Item(0)

      '*** Check if there is any Task/TaskAssignment update
      oProjectCol = oProjectNode.SelectNodes("./Tasks/Task[iUpdate=1 or iUpdate=2 or iUpdate=3]")
      If Not oProjectCol Is Nothing AndAlso oProjectCol.Count > 0 Then
        bTaskChange = True
        iTaskCount = oProjectCol.Count
      End If
      oEx.SetLogs(CPLogLevelType.Info, iTaskCount, "Total Tasks need to modify:")
      ' The count is reset so a project with tasks but no changed assignments logs 0 assignments
      ' rather than the task count.
      iTaskCount = 0

      ' Changed assignments alone are enough to run the task batch, even when no Task itself is
      ' marked.
      oProjectCol = oProjectNode.SelectNodes("./Tasks/Task/TaskAssignments/Assignment[iUpdate=1 or iUpdate=2 or iUpdate=3]")
      If Not oProjectCol Is Nothing AndAlso oProjectCol.Count > 0 Then
        bTaskChange = True
        iTaskCount = oProjectCol.Count
      End If
      oEx.SetLogs(CPLogLevelType.Info, iTaskCount, "Total TaskAssignments need to modify:")

      ' Clearing the document detaches its nodes, but oProjectNode keeps its own subtree, so its
      ' OuterXml is still read below for the project and task calls.
      oXML.RemoveAll()
      oXML = Nothing
      oProjectCol = Nothing

      '*** Call SetPropertiesByXML() 
      ProjectId = String.Empty
      returnValue = SetPropertiesByXML(oProjectNode.OuterXml)
      ' NoOperationPerformed from reading the XML is not a failure: the project level may have
      ' nothing to do while tasks still do.
      If returnValue <> 0 And returnValue <> APIErrors.NoOperationPerformed Then
        oEx.SetError(returnValue, "Read Project value failed.")
        Return returnValue
      End If
      returnValue = 0

      If Len(ProjectId) > 0 Then
        If Not COMUtility.IsValidId(ProjectId) Then
          oEx.SetError(APIErrors.IdInvalidParamSet, "[ProjectId]")
          Return APIErrors.IdInvalidParamSet
        End If
      End If

      ' Delete is rejected and reported as IdInvalidParamSet, not NoOperationPerformed.
      If mAction = CPObjectAction.Delete Then
        returnValue = APIErrors.IdInvalidParamSet
        oEx.SetError(APIErrors.IdInvalidParamSet, "The Delete action on Project is not supported.")
        Return returnValue
      End If

      Select Case mAction
        Case CPObjectAction.Add
          bOperate = True
          ' On Add, an id in the XML and sId must agree. When sId is empty it takes the XML id,
          ' and because sId is ByRef the caller sees the reassignment.
          If Len(ProjectId) > 0 Then
            If Len(sId) > 0 AndAlso sId <> ProjectId Then
              oEx.SetError(APIErrors.IdInvalidParamSet, "[ProjectId] is conflicted with [sId].")
              Return APIErrors.IdInvalidParamSet
            ElseIf Len(sId) = 0 Then
              sId = ProjectId
              oEx.SetLogs(CPLogLevelType.Warning, "[sId] has been reassigned as [" & sId & "] from XML ProjectId.")
            End If
          End If

          ' The manager id is set before Add or Update so it is saved with the project.
          ProjectManager.Id = sManagerId
          returnValue = Add(sId)
          iProjectCount = 1

          If returnValue = 0 Then
            oEx.SetLogs(CPLogLevelType.Milestone, sId, "New project created as:")
          End If

        Case CPObjectAction.Update
          bOperate = True
          ProjectManager.Id = sManagerId
          returnValue = Update()
          iProjectCount = 1

        Case Else
          oEx.SetLogs(CPLogLevelType.Warning, "No action on Project level.")
      End Select

      If mAction = CPObjectAction.Add Or mAction = CPObjectAction.Update Then
        oEx.SetLogs(CPLogLevelType.Milestone, iProjectCount, "Total Projects successfully processed:")
        If returnValue <> 0 Then
          oEx.SetLogs(CPLogLevelType.Error, "Returns:" & returnValue, "Add/Update Project failed:")
          oEx.CopyError(mCPEx, True)
        End If
        oEx.SetLogs(CPLogLevelType.Info, "Add/Update Project success.")
      End If

      If bTaskChange Then
        '*** Call ApiTask function to operate
        bOperate = True
        Dim oTask As New ApiTask
        oTask.CPConnection = mCPCon
        oTask.BypassMetadataCheck = BypassMetadataCheck
        oTask.IgnoreWarning = bIgnoreWarning
        Dim iProjectRet As Integer = returnValue
        ' ProjectId is the project just added or updated, or otherwise whatever the XML set, so
        ' tasks are saved against that project.
        returnValue = oTask.operateBatchXML(oProjectNode.OuterXml, ProjectId)
        oEx.CopyError(oTask.CPException)
        If returnValue = 0 Then
          oEx.SetLogs(CPLogLevelType.Info, "Save Task/TaskAssignment success.")
        Else
          oEx.SetLogs(CPLogLevelType.Info, "Returns=" & returnValue, "Save Task/TaskAssignment failed:")
          oEx.CopyError(oTask.CPException)

          ' When a project was added or updated but the task batch then fails, the result becomes
          ' NoOperationPerformed instead of the task error code. When there was no project action,
          ' the task error code is returned as it is.
          If iProjectCount = 1 Then
            returnValue = APIErrors.NoOperationPerformed
          End If
        End If
        If iProjectRet <> 0 Then returnValue = iProjectRet
        oTask = Nothing
      Else
        oEx.SetLogs(CPLogLevelType.Warning, "No action on Task/TaskAssignment level.")
      End If

      ' bOperate is False only when there was neither a project action nor a task change.
      If Not bOperate Then
        returnValue = APIErrors.NoOperationPerformed
        oEx.SetLogs(CPLogLevelType.Warning, "No action found.")
      Else
        ' On any operation sId is handed back to the caller as the resulting ProjectId.
        sId = ProjectId
      End If

    Catch ex As Exception
      oEx.CopyError(ex, True)
    Finally
      mCPEx.CopyError(oEx)
      oEx.WriteLogs()
      oEx.Dispose()
    End Try
    Return returnValue
  End Function

  '***************************************************************************
  ''' <Description>
  ''' Get user defined fields' label and values or codes, along with the loaded project id.
  ''' </Description>
  ''' <param name="retOption">CPUdfReturnType (as Integer), the format of user defined fields, either query result in a
  '''   ADO recordset (retOption=rsOnly) or a XML with schema and content (retOption=schemaAndData, default).</param>
  ''' <Example>
  ''' <code>
  ''' Dim oP as New APIProject
  ''' Dim sID As String
  ''' Dim sXML As String
  ''' oP.Load(sId)
  ''' sXML=oP.GetUDF
  ''' </code>
  ''' </Example>
  '''***************************************************************************
  Function GetUDF(Optional ByVal retOption As CPUDFReturnType = CPUDFReturnType.SchemaAndData) As String
    Dim oEx As ApiException = mCPEx.Clone
    oEx.SetSource(New StackFrame())
    Try
      oEx.SetLogs(CPLogLevelType.Trace, retOption, "retOption:")
      Dim api As New ApiUDF
      api.Entity = CPEntity.Project
      ' When no project is loaded, EntityId is left unset.
      If Len(ProjectId) > 0 Then
        api.EntityId = ProjectId
      End If
      api.CPConnection = mCPCon
      ' The result is kept on the object as well as returned.
      _sxmlUDF = api.GetUDF(retOption)
      api.Dispose()

      Return _sxmlUDF
    Catch ex As Exception
      oEx.CopyError(ex, True)
      Return String.Empty
    Finally
      mCPEx.CopyError(oEx)
      oEx.WriteLogs()
      oEx.Dispose()
    End Try
  End Function

  '***************************************************************************
  ''' <Description>
  ''' Save loaded Project's user defined fields.
  ''' </Description>
  ''' <param name="sUDF">XML doc containing user defined fields.</param>
  ''' <Example>
  ''' <code>
  ''' dim sXML as String
  ''' dim sProjectid as String
  ''' Dim oProject As New APIProject
  ''' sXML = oProject.GetUDF()
  ''' sProjectId = oProject.Id
  ''' oProject.Load(sProjectID)
  ''' sXML = oProject.GetUDF()
  ''' lRet = oProject.SaveUDF(sXML)
  ''' </code>
  ''' </Example>
  '''***************************************************************************
  Function SaveUDF(Optional ByVal sUDF As String = "") As Integer
    Dim oEx As ApiException = mCPEx.Clone
    oEx.SetSource(New StackFrame())
    Try
      oEx.SetLogs(CPLogLevelType.Trace, sUDF, "[sUDF]:")
      oEx.SetLogs(CPLogLevelType.Trace, "Project", "[Entity]:")
      oEx.SetLogs(CPLogLevelType.Trace, ProjectId, "[EntityId]:")
      validateConnection()
      ' Exit Function inside Try still runs Finally, so the logs are merged. An exception returns
      ' GeneralErr.
      SaveUDF = interSaveUDF(sUDF, True)
      Exit Function
    Catch ex As Exception
      oEx.CopyError(ex, False)
      SaveUDF = APIErrors.GeneralErr
    Finally
      mCPEx.CopyError(oEx)
      oEx.WriteLogs()
      oEx = Nothing
    End Try
  End Function    

  '***************************************************************************
  ''' <Description>
  ''' Retrieves the drop down list of the user-defined field, codename, under specific filter fields.
  ''' </Description>
  ''' <param name="codeName">The codeName is the unique field name.</param>
  ''' <param name="searchString">(optional) &apos;A value used to restrict the codeOptions returned.&apos;</param>
  ''' <Example>
  ''' <code>
  ''' Dim api as New ApiProject
  ''' dim sXML as String
  ''' api.Load("779D0DA9-004B-47C7-AE63-85E49C954241")
  ''' sXML = api.GetUDFCodeOptions(codeName)
  ''' </code>
  ''' </Example>
  '''***************************************************************************
  Function GetUDFCodeOptions(codeName As String, Optional searchString As String = "") As String Implements IProjectBase.GetUDFCodeOptions

    '27255-start
    Dim oEx As ApiException = mCPEx.Clone
    oEx.SetSource(New StackFrame())
    Dim xmlCodeOptions As String = String.Empty
    Try
      oEx.SetLogs(CPLogLevelType.Trace, codeName, "codeName:")
      oEx.SetLogs(CPLogLevelType.Trace, searchString, "searchString:")


      ' A loaded project is required: ProjectId, Customer.Id and ProjectStatus must all be
      ' non-empty.
      If Len(ProjectId) = 0 Or Len(Customer.Id) = 0 Or Len(ProjectStatus) = 0 Then
        oEx.SetError(APIErrors.ParentNotLoaded, "You must load Project before this function has been called.", True)
      End If

      '*** Apply filter fields
      Dim api As New ApiUDF
      api.Entity = CPEntity.Project
      api.EntityId = ProjectId
      api.CPConnection = mCPCon
      If Len(sxmlUDF) > 0 Then api.sxmlUDF = sxmlUDF
      xmlCodeOptions = api.GetFilterFields(codeName)

      ' "<root/>" means the field has no filter fields, so the options are fetched unfiltered.
      If xmlCodeOptions = "<root/>" Then
        xmlCodeOptions = api.GetCodeOptions(codeName, String.Empty, searchString)
      Else
        '*** Assign value into XML
        Dim oFilterFields As New XmlDocument
        oFilterFields.LoadXml(xmlCodeOptions)
        Dim oNode As XmlNode = oFilterFields.SelectSingleNode("root/entity/id")
        If Not oNode Is Nothing Then oNode.InnerText = ProjectId
        oNode = oFilterFields.SelectSingleNode("root/entity/name")
        If Not oNode Is Nothing Then oNode.InnerText = Name

        Dim oList As XmlNodeList = oFilterFields.SelectNodes("root/entity/field")
        If Not oList Is Nothing AndAlso oList.Count > 0 Then
          Dim j As Integer
          Dim sUDFCodeName As String, sValue As String, sText As String
          Dim oDictEntry As System.Collections.DictionaryEntry
          Dim oCPStructure As CPStructure
          Dim oLookup As New ApiLookup
          oLookup.CPConnection = mCPCon

          For j = 0 To oList.Count - 1
            sValue = String.Empty
            sText = String.Empty
            ' A field node is only filled when it has exactly three children: position 0 holds the
            ' code name, 1 the value and 2 the display text. Nodes of any other shape are left as
            ' they are.
            If oList.Item(j).HasChildNodes AndAlso oList.Item(j).ChildNodes.Count = 3 Then
              sUDFCodeName = oList.Item(j).FirstChild.InnerText
              If Len(sUDFCodeName) > 0 Then
                ' The "ProjMgr" field is filled from ProjectManager.Id, never from mCPVars.
                If sUDFCodeName = "ProjMgr" Then
                  If Len(ProjectManager.Id) > 0 Then
                    sValue = ProjectManager.Id
                  End If
                Else
                  ' The first mCPVars entry whose metadata column matches decides the value. For a
                  ' Guid column an invalid id stops the search with sValue empty, so that field
                  ' stays unfilled.
                  For Each oDictEntry In mCPVars
                    oCPStructure = CType(oDictEntry.Value, CPStructure)
                    If oCPStructure.cpMetadataColumn = sUDFCodeName Then
                      If oCPStructure.cpDataType = DbType.Guid Then
                        If COMUtility.IsValidId(oCPStructure.cpValue) Then
                          ' Guid values are passed through String2Guid so the text written is in
                          ' the standard Guid format regardless of how it was stored.
                          sValue = COMUtility.String2Guid(CStr(oCPStructure.cpValue), False).ToString
                          Exit For
                        Else
                          Exit For
                        End If
                      Else
                        sValue = oCPStructure.cpValue.ToString
                        Exit For
                      End If
                    End If
                  Next
                End If
                '*** Add filter field value
                If Len(sValue) > 0 Then
                  ' The value is written whenever one was found, while the display text is only
                  ' written when the lookup returns something.
                  oList.Item(j).ChildNodes(1).InnerText = sValue
                  sText = oLookup.LookupFilterFieldsValue(CPEntity.Project, sUDFCodeName, sValue)
                  If Len(sText) > 0 Then
                    oList.Item(j).ChildNodes(2).InnerText = sText
                  End If
                End If
              End If
            End If
          Next
          oLookup.Dispose()
          oDictEntry = Nothing
          oCPStructure = Nothing
        End If

        ' The filled filter XML becomes the input of GetCodeOptions, which filters the options by
        ' these values.
        xmlCodeOptions = oFilterFields.InnerXml
        oFilterFields.RemoveAll()
        If Len(xmlCodeOptions) > 0 Then
          '*** Codes which used to be included as filter fields will receive a new tag called Included=True in the XML
          xmlCodeOptions = api.GetCodeOptions(codeName, xmlCodeOptions, searchString)
        End If
        oFilterFields = Nothing
      End If

      api.Dispose()

    Catch ex As Exception
      xmlCodeOptions = String.Empty
      oEx.CopyError(ex, True)
    Finally
      mCPEx.CopyError(oEx)
      oEx.WriteLogs()
      oEx.Dispose()
    End Try
    Return xmlCodeOptions
    '27255-end
  End Function


  '***************************************************************************
  ''' <Description>
  ''' Get existing baseline information from DS.ScheduledBaselines table based on given ProjectId.
  ''' </Description>
  ''' <param name="sProjectId">Project Id string, if not provided, use the loaded Project Id.</param>
  ''' <Example>
  ''' <code>
  ''' Dim oP as New APIProject
  ''' Dim sId As String
  ''' dim rsScheduledBaselines as ADODB.Recordset
  ''' sId = "D10EEF7A-40C9-4FC4-82CE-0FF06BE8D6FE"
  ''' Set rsScheduledBaselines = oP.GetBaselineHistory(sId)
  ''' </code>
  ''' </Example>
  '''***************************************************************************
  Function GetBaselineHistory(ByVal sProjectId As String) As DataSet Implements IProjectBase.GetBaselineHistory
    Dim oEx As ApiException = mCPEx.Clone
    oEx.SetSource(New StackFrame())
    Try
      ' A non-empty argument replaces the object's ProjectId, and the rows come back newest first.
      If Len(sProjectId) > 0 Then
        ProjectId = sProjectId
      End If
      oEx.SetLogs(CPLogLevelType.Trace, ProjectId, "ProjectId:")

      If Not COMUtility.IsValidId(ProjectId) Then
        oEx.SetError(APIErrors.IdInvalidParamSet, "[ProjectId]", True)
      End If

      Dim sSQL As String
      sSQL = "SELECT * FROM DS_ProjectBaseline WHERE ProjectId=? ORDER BY CreatedOn desc"

      validateConnection()
      Dim oParam As New ArrayList
      oParam.Add(New CPDBParameter("@ProjectId", DbType.Guid, COMUtility.String2Guid(ProjectId, True)))

      Dim oDB As New ApiLookup  
      oDB.CPConnection = mCPCon
      GetBaselineHistory = oDB.executeDataSet(sSQL, oParam)

      If oDB.CPException.HasError Then
        oEx.CopyError(oDB.CPException)
        GetBaselineHistory = Nothing
      End If
      oDB.Dispose()

    Catch ex As Exception
      GetBaselineHistory = Nothing
      oEx.CopyError(ex, True)
    Finally
      ' Logs are written only when an error occurred.
      If oEx.HasError Then
        mCPEx.CopyError(oEx)
        oEx.WriteLogs()
      End If
      oEx.Dispose()
    End Try
  End Function

  '***************************************************************************
  ''' <Description>
  ''' Call SaveBaselines SQL procedure to do Project Baseline.
  ''' </Description>
  ''' <param name="sProjectId">The loaded Project Id.</param>
  ''' <Remarks>This function replicated the Project Baseline function from Base frame window project details using luUserDefinedField.
  ''' </Remarks>
  '''***************************************************************************
  Function SaveBaseline(ByVal sProjectId As String) As Integer Implements IProjectBase.SaveBaseline
    Dim oEx As ApiException = mCPEx.Clone
    oEx.SetSource(New StackFrame())
    ' This returns NoError by default, the procedure's error number when oDB reports one, and
    ' GeneralErr on an exception.
    SaveBaseline = APIErrors.NoError

    Try
      If Len(sProjectId) > 0 Then
        ProjectId = sProjectId
      End If
      oEx.SetLogs(CPLogLevelType.Trace, ProjectId, "ProjectId:")

      If Not COMUtility.IsValidId(ProjectId) Then
        oEx.SetError(APIErrors.IdInvalidParamSet, "[ProjectId]", True)
      End If

      ' Validate Connection
      validateConnection()
      Dim sSQL As String
      sSQL = String.Empty
      sSQL = "dbo.SaveBaselines"

      Dim oParam As New ArrayList
      ' The entity type "PRJ" marks this baseline as a project baseline.
      oParam.Add(New CPDBParameter("@EntityType", DbType.String, "PRJ"))
      oParam.Add(New CPDBParameter("@EntityId", DbType.Guid, COMUtility.String2Guid(ProjectId, True)))
      ' The baseline is recorded as created by the user logged in on mCPCon.
      oParam.Add(New CPDBParameter("@CreatedBy", DbType.Guid, COMUtility.String2Guid(mCPCon.LoginUser.UserId, True)))
      oParam.Add(New CPDBParameter("@sAllowSBLWOUppTSK", DbType.String, "0"))

      Dim oDB As New ApiLookup()
      oDB.CPConnection = mCPCon
      oDB.executeNonQuery(sSQL, oParam, CommandType.StoredProcedure)

      If oDB.CPException.HasError Then
        oEx.CopyError(oDB.CPException)
        SaveBaseline = oDB.CPException.Number
      End If
      oDB.Dispose()

    Catch ex As Exception
      SaveBaseline = APIErrors.GeneralErr
      oEx.CopyError(ex, True)
    Finally
      If oEx.HasError Then
        mCPEx.CopyError(oEx)
        oEx.WriteLogs()
      End If
      oEx.Dispose()
    End Try
  End Function
'******************************************************************************
''' <Description>
''' Returns the ProjectId of an APD based on the UDF label and value. 
'''</Description>
''' <param name="sUDFField">The UDF Label field name. For example, "Project Client PO".</param>
''' <param name="sUDFValue">The value of UDF Label. The max length of sUDFValue is based on the max length of the selected UDF in the config (max length of the column that selected UDF is pointing to). In this case, 20 characters.</param>
  '''<example>
  ''' <code>
  ''' Dim sUDFField As String   = "Project Client PO"
  ''' Dim sUDFValue As String   = "APD0001"
  ''' Dim api As New ApiProject()
  ''' Dim oRet As String
  ''' oRet = api.GetIdByUDFText(sUDFField, sUDFValue)
  ''' </code>
  ''' </example>
  '''
  ''' <Remarks></Remarks>
  Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As String Implements IProjectBase.GetIdByUDFText
    Dim oData As Data.DataSet : oData = New DataSet()
    Dim oEx As ApiException = mCPEx.Clone()
    Dim oApi As ApiLookup = New ApiLookup()
    Dim oContent As String : oContent = String.Empty
    Dim stack = New StackFrame()
    Try
      oEx.SetSource(stack)
      stack = Nothing
      oEx.SetLogs(CPLogLevelType.Trace, sUDFField, "sUDFField: ")
      oEx.SetLogs(CPLogLevelType.Trace, sUDFValue, "sUDFValue: ")

      ' Both the field label and the value are required.
      If Len(sUDFField) = 0 Or Len(sUDFValue) = 0 Then
        oEx.SetError(APIErrors.IdInvalidParamSet, String.Empty, True)
      End If
      '*** Process request
      '*** Lookup

      oApi.CPConnection = mCPCon
      ' An empty string means no match or a lookup error, so callers must check for empty.
      oContent = oApi.GetIdByUDFText(CPEntity.Project, sUDFField, sUDFValue)

      If oApi.CPException.HasError Then
        oEx.CopyError(oApi.CPException)
        oContent = String.Empty
      End If

    Catch ex As Exception
      oContent = String.Empty
      oEx.CopyError(ex, True)
      ' The Return in Catch still runs Finally, so the error reaches mCPEx.
      Return oContent
    Finally
      mCPEx.CopyError(oEx)
      mCPEx.WriteLogs()
      oEx.Dispose()
      'CP-8085-2-550-4
      oApi.Dispose()
      oApi = Nothing
    End Try
    Return oContent
  End Function
End Class
