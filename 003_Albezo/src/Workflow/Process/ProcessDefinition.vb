Imports System.Text
Imports System.Data.SqlClient

Imports System.Xml
Imports Albezo.Workflow.Process
Imports Albezo.Core
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Enumerations

Imports Albezo.CommonServices.DataExtensions
Imports Albezo.CommonServices.Extensions

Namespace Workflow.Process
Public Class ProcessDefinition

	'***************************************************************************
	' Struc Definition Declarations
	'***************************************************************************
	Public structDropDownList As New CommonUIComponents.DropDownList
  ''' <summary>
  ''' Working state for one definition. It holds the keys and user that every query here reads, and
  ''' the fields that WFLoadDefinition fills from the database.
  ''' </summary>
  Public structProcessDefinition As ProcessDefinition.e

  ''' <summary>
  ''' Field bag for one process definition. DefinitionId, TransitionId, WorkflowStateDefinitionId
  ''' and ResourceId hold GUIDs as text and are converted with Utility.GetGUID before each query.
  ''' Name and Description are written on save, while StateWorkflowName, FromState and ToState are
  ''' only filled by a load. SuspendWorkflow and Deleted are not read or written by the methods of
  ''' this class.
  ''' </summary>
  Structure e
    Public WorkflowStateDefinitionId As String
    Public DefinitionId As String
    Public StateWorkflowName As String
    Public FromState As String
    Public ToState As String
    Public TransitionId As String
    Public Name As String
    Public Description As String
    Public SuspendWorkflow As Boolean
    Public Deleted As Boolean
    Public ResourceId As String
  End Structure

  ''' <summary>
  ''' Starts with an empty drop-down query so the list properties do not work from leftover
  ''' settings. structProcessDefinition starts with its default values: Nothing for strings and
  ''' False for booleans.
  ''' </summary>
  Public Sub New()
    ' Initialize the drop down list to NULL values

    InitializeDropDownList()
  End Sub

  ''' <summary>
  ''' Returns whatever CommonUIComponents.GetComboBoxList builds from structDropDownList. A new
  ''' CommonUIComponents instance is created on each read.
  ''' </summary>
  Public ReadOnly Property GetList() As ICollection
    Get
      ' Instantiate new wob object and all drop down SQL information
      Dim wob As New CommonUIComponents
      Dim icDropDownList As ICollection

      ' Retrieve drop down list
      icDropDownList = wob.GetComboBoxList(structDropDownList)

      ' Return function value
      Return icDropDownList
    End Get
  End Property

  ''' <summary>
  ''' Default property, so callers can write obj(sId). It returns a DataSet of the live process
  ''' definitions attached to transitions whose From state belongs to the given state definition,
  ''' one row per transition with its From and To state names.
  ''' </summary>
  Default Public ReadOnly Property GetProcessDefinition(ByVal sWorkflowStateDefinitionId As String) As DataSet
    Get

      GetProcessDefinition = GetProcessDefinitionHelper(sWorkflowStateDefinitionId)
    End Get
  End Property
  'This is forgetting the XML data which will be used for layout
  Public ReadOnly Property GetXMLForLayoutControl() As String
    Get
      ' Reads the current layout of structProcessDefinition.DefinitionId as an XML string. The
      ' database is queried again on every read.
      GetXMLForLayoutControl = GetXMLForLayoutControlHelper()
    End Get
  End Property


  ''' <summary>
  ''' Uses the same settings as GetList but returns the DataSet from GetDataSet instead of a
  ''' collection.
  ''' </summary>
  Public ReadOnly Property GetXMLForMultiDropDown() As DataSet
    Get
      ' Instantiate new wob object and all drop down SQL information
      Dim wob As New CommonUIComponents

      ' Retrieve multi drop down data
      GetXMLForMultiDropDown = wob.GetDataSet(structDropDownList)
    End Get
  End Property


  ''' <summary>
  ''' Looks up the name for structProcessDefinition.WorkflowStateDefinitionId. The result is empty
  ''' when no undeleted row matches.
  ''' </summary>
  Public ReadOnly Property WorkflowStateDefinitionName() As String
    Get
      WorkflowStateDefinitionName = GetWorkflowStateDefinitionName()
    End Get
  End Property


  ''' <summary>
  ''' Finds the definition id stored for structProcessDefinition.TransitionId. The result is an
  ''' empty string when that transition has no undeleted definition.
  ''' </summary>
  Public ReadOnly Property WorkflowProcessDefinitionId() As String
    Get
      WorkflowProcessDefinitionId = GetWorkflowProcessDefinitionId()
    End Get
  End Property

  ''' <summary>
  ''' The name and description lookups below are both keyed on DefinitionId. Each returns empty text
  ''' when the row is missing or marked deleted.
  ''' </summary>
  Public ReadOnly Property WorkflowProcessDefinitionName() As String
    Get
      WorkflowProcessDefinitionName = GetProcessDefinitionName()
    End Get
  End Property

  ''' <summary>
  ''' True when any undeleted definition already uses structProcessDefinition.TransitionId. Checking
  ''' this before SaveDefinition shows whether a transition already has a process.
  ''' </summary>
  Public ReadOnly Property ExistWorkflowProcess() As Boolean
    Get
      ExistWorkflowProcess = ExistWorkflowProcessHelper()
    End Get
  End Property


  Public ReadOnly Property WorkflowProcessDescription() As String
    Get
      WorkflowProcessDescription = GetProcessDescription()
    End Get
  End Property


  ''' <summary>
  ''' Soft-deletes the definition and all its dependent rows in one transaction. It returns True
  ''' once the batch is committed; any failure rolls back and raises an exception instead of
  ''' returning False.
  ''' </summary>
  Public Function DeleteProcessDefinition() As Boolean
    DeleteProcessDefinition = WFDeleteProcessDefinition()
  End Function

  ''' <summary>
  ''' Updates the row for DefinitionId. When no row exists it inserts one and creates its start and
  ''' end steps; see WFSaveDefinition.
  ''' </summary>
  Public Sub SaveDefinition()
    WFSaveDefinition()
  End Sub

  ''' <summary>
  ''' Public entry for saving a layout. Both arguments are required, and the token's resource must
  ''' hold the "WFA" feature before any database work starts.
  ''' </summary>
  Public Sub SaveLayoutShapes(ByVal oToken As SecurityToken, ByVal oXMLDoc As XmlDocument)
    ' A missing token or document raises an ArgumentException that carries no message.
    If oToken Is Nothing Or oXMLDoc Is Nothing Then
      Throw New ArgumentException
    Else
      If Not CPFeatures.CheckFeature(oToken.ResourceId, "WFA") Then
        Throw New Exception("Albezo.Workflow.Process.ProcessDefinition.SaveLayoutShapes() - User Does not have required feature!")
      Else
        ' Exceptions from the save, already wrapped by WFSaveLayoutShapes after its rollback, are
        ' passed on to the caller.
        Try
          WFSaveLayoutShapes(oXMLDoc)
        Catch ex As Exception
          Throw ex
        End Try
      End If
    End If

  End Sub

  ''' <summary>
  ''' Fills Name, Description, the state names and the ids in structProcessDefinition from
  ''' DefinitionId. The fields keep their old values when no live row matches.
  ''' </summary>
  Public Sub LoadDefinition()
    WFLoadDefinition()
  End Sub

  'Even though I am saving the workflow definition
  'the process layout need to be done before this method is finished
  'This is because a default state is assign to the new process
  Private Sub WFSaveDefinition()
    ' Upsert of the definition row. The UPDATE runs first, and the definition is treated as new
    ' only when it touches zero rows, so the start and end steps are created just once, on first
    ' save. Step creation needs TransitionId to name a transition whose From and To states exist,
    ' because each step takes its name and code from one of those states.
    Dim oObjCmdStringBuilder As New StringBuilder
    Dim strStartingState As String = String.Empty
    Dim strEndState As String
    Dim oObjDBAccess As DBAccess = Nothing
    Dim oObjArrayList As New ArrayList

    Try

      oObjDBAccess = New DBAccess

      ' The question-mark placeholders are bound in the order the parameters are added below:
      ' Name, Description, UpdatedBy, then the id in the WHERE clause.
      oObjCmdStringBuilder.Append("UPDATE WorkflowProcessDefinition SET Name=?, Description=?, UpdatedBy=?, UpdatedOn=GetDate() Where WorkflowProcessDefinitionId=?")


      oObjArrayList.Add(New CPDBParameter("@Name", DbType.String, structProcessDefinition.Name))
      oObjArrayList.Add(New CPDBParameter("@Description", DbType.String, structProcessDefinition.Description))
      ' ResourceId is recorded as the user who made the change. The insert and step creation below
      ' record the same value as CreatedBy.
      oObjArrayList.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.ResourceId)))
      oObjArrayList.Add(New CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.DefinitionId)))

      Dim affectedLineCount As Integer = oObjDBAccess.ExecuteNonQuery(oObjCmdStringBuilder.ToString, oObjArrayList, CommandType.Text, 0)
      oObjArrayList.Clear()

      ' Zero rows means no definition has this id yet. The new row is inserted with Deleted and
      ' Locked set to 0.
      If affectedLineCount = 0 Then
        ' Replacing the builder's whole current text with an empty string clears it, so the INSERT
        ' starts fresh. The other methods use the same idiom between statements.
        oObjCmdStringBuilder.Replace(oObjCmdStringBuilder.ToString, String.Empty)

        oObjCmdStringBuilder.Append("INSERT INTO WorkflowProcessDefinition (WorkflowProcessDefinitionId, Name, TransitionId, Description, ")
        oObjCmdStringBuilder.Append(" CreatedBy, CreatedOn, Deleted, Locked,WorkflowStateDefinitionId) VALUES ")
        oObjCmdStringBuilder.Append("(?,?,?,?,?, GetDate(),0,0,?)")

        With structProcessDefinition
          ' The parameters follow the six placeholders: id, Name, TransitionId, Description,
          ' CreatedBy, and then WorkflowStateDefinitionId, which comes after the GetDate(),0,0
          ' literals.
          oObjArrayList.Add(New CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(.DefinitionId)))
          oObjArrayList.Add(New CPDBParameter("@Name", DbType.String, .Name))
          oObjArrayList.Add(New CPDBParameter("@TransitionId", DbType.Guid, CommonServices.Utility.GetGUID(.TransitionId)))
          oObjArrayList.Add(New CPDBParameter("@Description", DbType.String, .Description))
          oObjArrayList.Add(New CPDBParameter("@CreatedBy", DbType.Guid, CommonServices.Utility.GetGUID(.ResourceId)))
          oObjArrayList.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(.WorkflowStateDefinitionId)))
        End With

        Dim intRowsAffecte As Integer = oObjDBAccess.ExecuteNonQuery(oObjCmdStringBuilder.ToString, oObjArrayList, CommandType.Text, 0)
        oObjArrayList.Clear()

        ' Steps are created only when the insert succeeded. CreateState stores the definition id
        ' as the step's WFProcessId and returns the new step id, or an empty string when nothing
        ' was inserted.
        If intRowsAffecte > 0 Then
          strStartingState = CreateState(structProcessDefinition.TransitionId, _
                              structProcessDefinition.DefinitionId, _
                              True)

          ' The step id is reused as the shape id, which is how GetXMLForLayoutControlHelper joins
          ' a shape back to its step. The start shape goes at (159, 307) and the end shape at
          ' (648, 307), so both sit on one row with the start on the left.
          If strStartingState.Length > 0 Then
            PlaceShape(structProcessDefinition.DefinitionId, _
                       strStartingState, _
                       159, _
                       307)
          End If

          ' Passing False makes CreateState use the transition's To state and store FirstStep as
          ' False. The layout XML turns that into an end-step shape type.
          strEndState = CreateState(structProcessDefinition.TransitionId, _
                          structProcessDefinition.DefinitionId, _
                          False)


          If strEndState.Length > 0 Then
            PlaceShape(structProcessDefinition.DefinitionId, _
                       strEndState, _
                       648, _
                       307)
          End If
        End If
      End If

    Catch ex As Exception
      ' Wraps any failure in a new Exception with the original as its inner exception. The Finally
      ' block still releases the DBAccess.
      Throw New Exception(ex.Message, ex)
    Finally
      If Not oObjDBAccess Is Nothing Then
        oObjDBAccess.ReleaseObjects()
        oObjDBAccess = Nothing
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Makes the stored layout of DefinitionId match the shapes in oXMLDoc. Rows for shapes absent
  ''' from the document are deleted, then each listed shape is updated or inserted. All statements
  ''' go through ExecuteWithTran on one DBAccess and are committed together, and a failure at any
  ''' step rolls the whole save back.
  ''' </summary>
  Private Sub WFSaveLayoutShapes(ByVal oXMLDoc As XmlDocument)
    Dim oObjCmdStringBuilder As New StringBuilder
    Dim strShapes As String = String.Empty
    Dim oObjDBAccess As DBAccess = Nothing
    Dim oObjArrayList As New ArrayList

    Try

      oObjDBAccess = New DBAccess

      ' Builds the comma-separated shape ids from the document; for example, three shapes with ids
      ' A, B and C give "A,B,C". An empty shapes element gives an empty string.
      strShapes = GetShapesId(oXMLDoc)

      ' The shapes that were deleted in the layout must be deleted in the database
      oObjCmdStringBuilder.Append("DELETE FROM WorkflowShapeLayout Where DefinitionId=? and ")
      ' The NOT IN list is built from the same id string that AppendParameters turns into Guid
      ' parameters below, split on commas. The DefinitionId parameter is added first because its
      ' placeholder comes first in the statement.
      oObjCmdStringBuilder.Append("ShapeId NOT IN (" & CPProviderFactory.BuildParameters(strShapes) & ")")

      oObjArrayList.Add(New CPDBParameter("@DefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.DefinitionId)))
      oObjArrayList.AddRange(CPProviderFactory.AppendParameters(strShapes, DbType.Guid, ","c, ""))

      oObjDBAccess.ExecuteWithTran(oObjCmdStringBuilder.ToString, oObjArrayList, CommandType.Text, 0)

      ' Passes the open DBAccess so the updates and inserts run in the same transaction as the
      ' DELETE. CommitTran runs only after every shape has been written.
      Me.UpdateLayoutShapes(oXMLDoc, oObjDBAccess)

      oObjDBAccess.CommitTran()

    Catch ex As Exception
      oObjDBAccess.RollbackTran()
      Throw New Exception(ex.Message, ex.InnerException)
    Finally
      If Not oObjDBAccess Is Nothing Then
        oObjDBAccess.ReleaseObjects()
        oObjDBAccess = Nothing
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Joins the definition to its transition, the From and To state steps and the state definition,
  ''' and copies the first row into structProcessDefinition. The column order in the SELECT fixes
  ''' the ordinals read below: 0 name, 1 description, 2 state definition name, 3 From state, 4 To
  ''' state, 5 transition id, 6 state definition id. GUID columns are stored back as strings so
  ''' later queries can convert them again.
  ''' </summary>
  Private Sub WFLoadDefinition()
    Dim oObjCmdStringBuilder As New StringBuilder
    Dim oObjDbDataReader As IDataReader = Nothing
    Dim oObjDBAccess As DBAccess = Nothing
    Dim oObjArrayList As New ArrayList

    Try
      oObjDBAccess = New DBAccess

      oObjCmdStringBuilder.Append("SELECT wpd.Name, wpd.Description, wsd.Name, wss.Name, wss2.Name, wpd.TransitionId, wpd.WorkflowStateDefinitionId ")
      oObjCmdStringBuilder.Append("FROM WorkflowProcessDefinition wpd  WITH (NOLOCK) ")
      oObjCmdStringBuilder.Append("JOIN WorkflowStateTransition wst  WITH (NOLOCK) ON wpd.TransitionId=wst.TransitionId ")
      oObjCmdStringBuilder.Append("JOIN WorkflowStateStep wss  WITH (NOLOCK) ON wss.StateStepId=wst.FromStateId ")
      oObjCmdStringBuilder.Append("JOIN WorkflowStateStep wss2  WITH (NOLOCK) ON wss2.StateStepId=wst.ToStateId ")
      oObjCmdStringBuilder.Append("JOIN WorkflowStateDefinition wsd  WITH (NOLOCK) ON wsd.WorkflowStateDefinitionId=wss.WorkflowStateDefinitionId ")
      oObjCmdStringBuilder.Append("WHERE wpd.Deleted=0 and wst.Deleted=0 and wss.Deleted=0 and wsd.Deleted=0 and wpd.WorkflowProcessDefinitionId=? ")

      oObjArrayList.Add(New CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.DefinitionId)))

      ' With CommandBehavior.CloseConnection, closing the reader also closes its connection. The
      ' Finally block therefore closes and disposes the reader before releasing the DBAccess.
      oObjDbDataReader = oObjDBAccess.ExecuteReader(oObjCmdStringBuilder.ToString, oObjArrayList, CommandType.Text, CommandBehavior.CloseConnection, 0)
      oObjArrayList.Clear()

      ' Only the first matching row is read. With no row, the struct is left unchanged and no
      ' error is raised.
      If oObjDbDataReader.Read Then
        With structProcessDefinition
          .Name = oObjDbDataReader.GetString(0)
          .Description = oObjDbDataReader.GetString(1)
          .StateWorkflowName = oObjDbDataReader.GetString(2)
          .FromState = oObjDbDataReader.GetString(3)
          .ToState = oObjDbDataReader.GetString(4)
          .TransitionId = oObjDbDataReader.GetGuid(5).ToString
          .WorkflowStateDefinitionId = oObjDbDataReader.GetGuid(6).ToString
        End With
      End If

    Catch ex As Exception
      Throw New Exception(ex.Message, ex.InnerException)
    Finally
      If Not oObjDbDataReader Is Nothing Then
        If Not oObjDbDataReader.IsClosed Then
          oObjDbDataReader.Close()
        End If
        oObjDbDataReader.Dispose()
        oObjDbDataReader = Nothing
      End If

      If Not oObjDBAccess Is Nothing Then
        oObjDBAccess.ReleaseObjects()
        oObjDBAccess = Nothing
      End If
    End Try
  End Sub


  ''' <summary>
  ''' Walks the child nodes of the document's shapes element. Each node must carry id, posX and posY
  ''' attributes, plus type when the shape is new. A missing attribute makes .Value fail on Nothing,
  ''' and the whole save then rolls back in WFSaveLayoutShapes.
  ''' </summary>
  Private Sub UpdateLayoutShapes(ByVal oXMLDoc As XmlDocument, ByVal oDbAccess As DBAccess)
    Dim strCmdSql As String = String.Empty
    Dim oObjXMLNode As XmlNode
    Dim oObjArrayList As New ArrayList

    Try
      oObjXMLNode = oXMLDoc.DocumentElement.Item("shapes").FirstChild
      While Not oObjXMLNode Is Nothing
        strCmdSql = "UPDATE WorkflowShapeLayout SET posX=?, posY=? WHERE ShapeId=? and DefinitionId=?"

        ' posX and posY are passed as the attribute text with an Int32 type, so they must be whole
        ' numbers.
        oObjArrayList.Add(New CPDBParameter("@posX", DbType.Int32, oObjXMLNode.Attributes("posX").Value))
        oObjArrayList.Add(New CPDBParameter("@posY", DbType.Int32, oObjXMLNode.Attributes("posY").Value))
        oObjArrayList.Add(New CPDBParameter("@ShapeId", DbType.Guid, CommonServices.Utility.GetGUID(oObjXMLNode.Attributes("id").Value)))
        oObjArrayList.Add(New CPDBParameter("@ProcessDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.DefinitionId)))

        Dim oShapesUpdated As Integer = oDbAccess.ExecuteWithTran(strCmdSql.ToString, oObjArrayList, CommandType.Text, 0)
        oObjArrayList.Clear()

        ' Update first, insert second. Zero rows updated means the shape is new to this
        ' definition, so it is inserted with its ShapeCode taken from the node's type attribute.
        ' For example, a node whose id already has a row only moves, while a node with a fresh id
        ' gets a new row.
        If oShapesUpdated = 0 Then
          strCmdSql = "INSERT INTO WorkflowShapeLayout (ShapeId, DefinitionId, PosX, PosY, ShapeCode) VALUES (?,?,?,?,?)"

          ' Values follow the placeholder order ShapeId, DefinitionId, PosX, PosY, ShapeCode. The
          ' second value is structProcessDefinition.DefinitionId.
          oObjArrayList.Add(New CPDBParameter("@ShapeId", DbType.Guid, CommonServices.Utility.GetGUID(oObjXMLNode.Attributes("id").Value)))
          oObjArrayList.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.DefinitionId)))
          oObjArrayList.Add(New CPDBParameter("@posX", DbType.Int32, oObjXMLNode.Attributes("posX").Value))
          oObjArrayList.Add(New CPDBParameter("@posY", DbType.Int32, oObjXMLNode.Attributes("posY").Value))
          oObjArrayList.Add(New CPDBParameter("@type", DbType.String, oObjXMLNode.Attributes("type").Value))

          oDbAccess.ExecuteWithTran(strCmdSql.ToString, oObjArrayList, CommandType.Text, 0)
          oObjArrayList.Clear()
        End If

        oObjXMLNode = oObjXMLNode.NextSibling
      End While

    Catch ex As Exception
      ' Rethrows with the message kept. The caller WFSaveLayoutShapes then rolls back the
      ' transaction.
      Throw New Exception(ex.Message, ex.InnerException)
    End Try
  End Sub

  ''' <summary>
  ''' Resets every field of structDropDownList: empty strings, new empty lists, AnsiString as the
  ''' data type, a zero count and IsParameterList False. It is public so callers can clear the
  ''' settings between queries.
  ''' </summary>
  Public Sub InitializeDropDownList()
    ' Initialize query
    With structDropDownList
      .Query = String.Empty
      .Parameter = String.Empty
      .ParameterList = New ArrayList
      .ParameterValue = String.Empty
      .ParameterValueList = New ArrayList
      .ParameterDataType = DbType.AnsiString
      .ParameterDataTypeList = New ArrayList
      .FirstElement = String.Empty
      .DataTextField = String.Empty
      .DataValueField = String.Empty
      .IsParameterList = False
      .Count = 0

    End With

  End Sub

  ''' <summary>
  ''' Inserts one WorkflowProcessStep for the definition. Its name and code come from GetState,
  ''' StepType is STP, FirstStep follows bStartingState, and the previous-step, participant and
  ''' template ids are Guid.Empty. sProcessInstanceId is stored as WFProcessId; WFSaveDefinition
  ''' passes the definition id, which the layout and delete queries later match against WFProcessId.
  ''' The new step id is generated here and returned only when a row was inserted, otherwise an
  ''' empty string is returned.
  ''' </summary>
  Private Function CreateState(ByVal sStateTransitionId As String, ByVal sProcessInstanceId As String, ByVal bStartingState As Boolean) As String
    Dim cmdString As New StringBuilder
    Dim oObjState As ArrayList
    Dim strStateId As String = Guid.NewGuid.ToString
    Dim oObjDBAccess As DBAccess = Nothing
    Dim oObjArrayList As New ArrayList
    Dim strResult As String = String.Empty


    Try
      oObjDBAccess = New DBAccess

      ' GetState returns an empty list when the transition has no matching state. Indexing that
      ' list below then throws, and no step is inserted.
      oObjState = GetState(sStateTransitionId, bStartingState)

      cmdString.Append("INSERT INTO WorkflowProcessStep (ProcessStepId, WFProcessId, Name, Description,ParticipantType, PreviousStepId, ParticipantCode, ")
      cmdString.Append("ParticipantId, StepType, StepStatus, FirstStep, CreatedBy, CreatedOn, UpdatedBy, UpdatedOn, Deleted, Reminder, Email, TemplateId, Code) VALUES ")
      ' Eighteen placeholders plus two GetDate() calls for CreatedOn and UpdatedOn. The parameters
      ' below are added in placeholder order.
      cmdString.Append("(?,?,?,?,?,?,?,?,?,?,?,?,GetDate(),?,GetDate(),?,?,?,?,?)")

      oObjArrayList.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, CommonServices.Utility.GetGUID(strStateId)))
      oObjArrayList.Add(New CPDBParameter("@WFProcessId", DbType.Guid, CommonServices.Utility.GetGUID(sProcessInstanceId)))
      oObjArrayList.Add(New CPDBParameter("@Name", DbType.String, oObjState(0).ToString))
      oObjArrayList.Add(New CPDBParameter("@Description", DbType.String, String.Empty))
      oObjArrayList.Add(New CPDBParameter("@ParticipantType", DbType.String, String.Empty))
      oObjArrayList.Add(New CPDBParameter("@PreviousStepId", DbType.Guid, Guid.Empty))
      oObjArrayList.Add(New CPDBParameter("@ParticipantCode", DbType.String, String.Empty))
      oObjArrayList.Add(New CPDBParameter("@ParticipantId", DbType.Guid, Guid.Empty))
      oObjArrayList.Add(New CPDBParameter("@StepType", DbType.String, "STP"))
      oObjArrayList.Add(New CPDBParameter("@StepStatus", DbType.String, String.Empty))

      If bStartingState Then
        oObjArrayList.Add(New CPDBParameter("@FirstStep", DbType.Boolean, True))
      Else
        oObjArrayList.Add(New CPDBParameter("@FirstStep", DbType.Boolean, False))
      End If

      oObjArrayList.Add(New CPDBParameter("@CreatedBy", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.ResourceId)))
      oObjArrayList.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.ResourceId)))
      oObjArrayList.Add(New CPDBParameter("@Deleted", DbType.Boolean, False))
      oObjArrayList.Add(New CPDBParameter("@Reminder", DbType.Boolean, False))
      oObjArrayList.Add(New CPDBParameter("@Email", DbType.Boolean, False))
      oObjArrayList.Add(New CPDBParameter("@TemplateId", DbType.Guid, Guid.Empty))
      oObjArrayList.Add(New CPDBParameter("@Code", DbType.String, oObjState(1).ToString))

      Dim intRowsAffected As Integer = oObjDBAccess.ExecuteNonQuery(cmdString.ToString, oObjArrayList, CommandType.Text, 0)
      oObjArrayList.Clear()

      ' A zero count leaves strResult empty. WFSaveDefinition reads that as "no step" and places
      ' no shape.
      If intRowsAffected > 0 Then strResult = strStateId

    Catch ex As Exception
      Throw New Exception(ex.Message, ex)
    Finally
      If Not oObjDBAccess Is Nothing Then
        oObjDBAccess.ReleaseObjects()
        oObjDBAccess = Nothing
      End If
    End Try

    Return strResult
  End Function

  ''' <summary>
  ''' Inserts one layout row for sShapeId at the given coordinates with shape code STP and Deleted
  ''' False. It returns the number of rows inserted, which WFSaveDefinition does not use.
  ''' </summary>
  Private Function PlaceShape(ByVal sProcessDefinitionId As String, ByVal sShapeId As String, ByVal xCord As Integer, ByVal yCord As Integer) As Integer
    Dim cmdString As New StringBuilder
    Dim intRowsAffected As Integer
    Dim oObjDBAccess As DBAccess = Nothing
    Dim oObjArrayList As New ArrayList

    Try
      oObjDBAccess = New DBAccess

      cmdString.Append("INSERT INTO WorkflowShapeLayout (ShapeId, DefinitionId, PosX, PosY, ShapeCode, Deleted, UpdatedBy, UpdatedOn) VALUES")
      cmdString.Append("(?,?,?,?,?,?,?,GetDate())")

      oObjArrayList.Add(New CPDBParameter("@ShapeId", DbType.Guid, CommonServices.Utility.GetGUID(sShapeId)))
      oObjArrayList.Add(New CPDBParameter("@ProcessDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sProcessDefinitionId)))
      ' The coordinates are stored as given. GetXMLForLayoutControlHelper later writes them back
      ' out as the posX and posY attributes.
      oObjArrayList.Add(New CPDBParameter("@PosX", DbType.Int32, xCord))
      oObjArrayList.Add(New CPDBParameter("@PosY", DbType.Int32, yCord))
      oObjArrayList.Add(New CPDBParameter("@ShapeCode", DbType.String, "STP"))
      oObjArrayList.Add(New CPDBParameter("@Deleted", DbType.Boolean, False))
      oObjArrayList.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.ResourceId)))

      intRowsAffected = oObjDBAccess.ExecuteNonQuery(cmdString.ToString, oObjArrayList, CommandType.Text, 0)
      oObjArrayList.Clear()

    Catch ex As Exception
      Throw New Exception(ex.Message, ex)
    Finally
      If Not oObjDBAccess Is Nothing Then
        oObjDBAccess.ReleaseObjects()
        oObjDBAccess = Nothing
      End If
    End Try

    Return intRowsAffected
  End Function

  ''' <summary>
  ''' Reads the Name and Code of the state step at one end of the transition: the From state when
  ''' bStartState is True, the To state otherwise.
  ''' </summary>
  Private Function GetState(ByVal sStateTransitionId As String, ByVal bStartState As Boolean) As ArrayList
    ' Retrieve state information and place in collection
    Dim oObjState As New ArrayList
    Dim cmdString As New StringBuilder
    Dim oObjDBDataReader As IDataReader = Nothing
    Dim oObjDBAccess As DBAccess = Nothing
    Dim oObjArrayList As New ArrayList

    Try
      oObjDBAccess = New DBAccess

      If bStartState Then
        cmdString.Append("SELECT Name, Code FROM WorkflowStateStep WHERE StateStepId in (")
        cmdString.Append("SELECT FromStateId  FROM WorkflowStateTransition WHERE  TransitionId=?)")
      Else
        cmdString.Append("SELECT Name, Code FROM WorkflowStateStep WHERE StateStepId in (")
        cmdString.Append("SELECT ToStateId  FROM WorkflowStateTransition WHERE  TransitionId=?)")
      End If

      oObjArrayList.Add(New CPDBParameter("@TransitionId", DbType.Guid, CommonServices.Utility.GetGUID(sStateTransitionId)))

      oObjDBDataReader = oObjDBAccess.ExecuteReader(cmdString.ToString, oObjArrayList, CommandType.Text, CommandBehavior.CloseConnection, 0)
      oObjArrayList.Clear()

      ' Returns a two-item list [Name, Code] from the first row, or an empty list when nothing
      ' matches. CreateState relies on this order, using item 0 as the step name and item 1 as its
      ' code.
      If oObjDBDataReader.Read Then
        ' Retrieve state information and store in collection
        oObjState.Add(oObjDBDataReader.GetString(0))
        oObjState.Add(oObjDBDataReader.GetString(1))
      End If

    Catch ex As Exception
      Throw New Exception(ex.Message, ex.InnerException)
    Finally
      If Not oObjDBDataReader Is Nothing Then
        If Not oObjDBDataReader.IsClosed Then
          oObjDBDataReader.Close()
        End If
        oObjDBDataReader.Dispose()
        oObjDBDataReader = Nothing
      End If

      If Not oObjDBAccess Is Nothing Then
        oObjDBAccess.ReleaseObjects()
        oObjDBAccess = Nothing
      End If
    End Try

    Return oObjState
  End Function

  Private Function ExistWorkflowProcessHelper() As Boolean
    Dim strCmdSql As String = String.Empty
    Dim oObjDBAccess As DBAccess = Nothing
    Dim oObjArrayList As New ArrayList
    Dim oResult As Boolean = False

    Try
      oObjDBAccess = New DBAccess

      strCmdSql = "SELECT 1 FROM WorkflowProcessDefinition  WITH (NOLOCK) WHERE Deleted=0 and TransitionId=?"
      oObjArrayList.Add(New CPDBParameter("@TransitionId", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.TransitionId)))

      ' The query selects the constant 1, so any returned value counts as existing. The code
      ' treats Nothing from ExecuteScalar as no row.
      Dim obj As Object = oObjDBAccess.ExecuteScalar(strCmdSql, oObjArrayList, CommandType.Text, 0)
      oObjArrayList.Clear()

      ' Retrieve result
      If obj Is Nothing Then
        oResult = False
      Else
        oResult = True
      End If

    Catch ex As Exception
      Throw New Exception(ex.Message, ex.InnerException)
    Finally
      If Not oObjDBAccess Is Nothing Then
        oObjDBAccess.ReleaseObjects()
        oObjDBAccess = Nothing
      End If
    End Try

    Return oResult
  End Function

  Private Function GetProcessDefinitionName() As String
    Dim cmdString As String = String.Empty
    Dim obj As Object
    Dim oObjDBAccess As DBAccess = Nothing
    Dim oObjArrayList As New ArrayList
    Dim REName As String = String.Empty

    Try
      oObjDBAccess = New DBAccess

      cmdString = "SELECT Name FROM WorkflowProcessDefinition  WITH (NOLOCK) WHERE Deleted=0 and WorkflowProcessDefinitionId=?"
      oObjArrayList.Add(New CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.DefinitionId)))

      ' Only a non-Nothing scalar replaces the empty default, so a missing or deleted definition
      ' yields an empty name.
      obj = oObjDBAccess.ExecuteScalar(cmdString.ToString, oObjArrayList, CommandType.Text, 0)
      oObjArrayList.Clear()

      ' Retrieve result
      If Not obj Is Nothing Then
        REName = obj.ToString
      End If

    Catch ex As Exception
      Throw New Exception(ex.Message, ex.InnerException)
    Finally
      If Not oObjDBAccess Is Nothing Then
        oObjDBAccess.ReleaseObjects()
        oObjDBAccess = Nothing
      End If
    End Try

    Return REName
  End Function

  Private Function GetProcessDescription() As String
    Dim cmdString As String = String.Empty
    Dim obj As Object
    Dim oObjDBAccess As DBAccess = Nothing
    Dim oObjArrayList As New ArrayList
    Dim REName As String = String.Empty

    Try
      oObjDBAccess = New DBAccess

      cmdString = "SELECT Description FROM WorkflowProcessDefinition  WITH (NOLOCK) WHERE Deleted=0 and WorkflowProcessDefinitionId=?"
      oObjArrayList.Add(New CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.DefinitionId)))

      ' Same pattern as the name lookup: the description is empty when the row is missing or
      ' deleted.
      obj = oObjDBAccess.ExecuteScalar(cmdString, oObjArrayList, CommandType.Text, 0)
      oObjArrayList.Clear()

      ' Retrieve result
      If Not obj Is Nothing Then
        REName = obj.ToString
      End If

    Catch ex As Exception
      Throw New Exception(ex.Message, ex.InnerException)
    Finally
      If Not oObjDBAccess Is Nothing Then
        oObjDBAccess.ReleaseObjects()
        oObjDBAccess = Nothing
      End If
    End Try

    Return REName
  End Function


  ''' <summary>
  ''' Soft delete: every statement sets Deleted=1 rather than removing rows, and all go through
  ''' ExecuteWithTran so they commit together at the end. The definition row is marked first, then
  ''' its steps, layout, escalations, project phases and configs, step transitions in both
  ''' directions, join and split decisions, action steps and notifications.
  ''' </summary>
  Private Function WFDeleteProcessDefinition() As Boolean
    Dim cmdString As New StringBuilder
    Dim cmdString2 As New StringBuilder
    Dim oObjDBAccess As DBAccess = Nothing
    Dim oObjArrayList As New ArrayList

    Try
      oObjDBAccess = New DBAccess

      ' Shared subquery that selects every step of this definition. It does not filter on Deleted,
      ' so it still finds the steps after the WorkflowProcessStep update below has marked them. In
      ' the statements that also set UpdatedBy, its placeholder takes the second parameter, the
      ' definition id.
      cmdString2.Append("(SELECT ProcessStepId FROM WorkflowProcessStep WHERE WFProcessId=?) ")

      cmdString.Append("UPDATE WorkflowProcessDefinition SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE WorkflowProcessDefinitionId=? and Deleted=0 ")
      oObjArrayList.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.ResourceId)))
      oObjArrayList.Add(New CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.DefinitionId)))
      oObjDBAccess.ExecuteWithTran(cmdString.ToString, oObjArrayList, CommandType.Text, 0)
      oObjArrayList.Clear()

      cmdString.Replace(cmdString.ToString, String.Empty)
      ' Steps are matched on WFProcessId, which holds the definition id because CreateState stores
      ' it there.
      cmdString.Append("UPDATE WorkflowProcessStep SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE DELETED=0  and WFProcessId =? ")
      oObjArrayList.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.ResourceId)))
      oObjArrayList.Add(New CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.DefinitionId)))
      oObjDBAccess.ExecuteWithTran(cmdString.ToString, oObjArrayList, CommandType.Text, 0)
      oObjArrayList.Clear()

      cmdString.Replace(cmdString.ToString, String.Empty)
      cmdString.Append("UPDATE WorkflowShapeLayout SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE Deleted=0 and DefinitionId=? ")
      oObjArrayList.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.ResourceId)))
      oObjArrayList.Add(New CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.DefinitionId)))
      oObjDBAccess.ExecuteWithTran(cmdString.ToString, oObjArrayList, CommandType.Text, 0)
      oObjArrayList.Clear()

      cmdString.Replace(cmdString.ToString, String.Empty)
      cmdString.Append("UPDATE WorkflowProcessEscalation SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE Deleted=0 and ProcessStepId IN ")
      cmdString.Append(cmdString2)
      oObjArrayList.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.ResourceId)))
      oObjArrayList.Add(New CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.DefinitionId)))
      oObjDBAccess.ExecuteWithTran(cmdString.ToString, oObjArrayList, CommandType.Text, 0)
      oObjArrayList.Clear()

      cmdString.Replace(cmdString.ToString, String.Empty)
      ' Phases are reached through their configs, so the nested subquery needs the extra closing
      ' parenthesis appended below. This statement has no Deleted=0 filter, so phases that were
      ' already deleted also get new UpdatedBy and UpdatedOn values.
      cmdString.Append("UPDATE WorkflowProcessStepPrjPhase SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE ProcessStepPrjConfigId IN ")
      cmdString.Append("(SELECT ProcessStepPrjConfigId FROM WorkflowProcessStepPrjConfig WHERE ProcessStepId IN ")
      cmdString.Append(cmdString2)
      cmdString.Append(")")
      oObjArrayList.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.ResourceId)))
      oObjArrayList.Add(New CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.DefinitionId)))
      oObjDBAccess.ExecuteWithTran(cmdString.ToString, oObjArrayList, CommandType.Text, 0)
      oObjArrayList.Clear()

      cmdString.Replace(cmdString.ToString, String.Empty)
      cmdString.Append("UPDATE WorkflowProcessStepPrjConfig SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE Deleted=0 and ProcessStepId IN ")
      cmdString.Append(cmdString2)
      oObjArrayList.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.ResourceId)))
      oObjArrayList.Add(New CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.DefinitionId)))
      oObjDBAccess.ExecuteWithTran(cmdString.ToString, oObjArrayList, CommandType.Text, 0)
      oObjArrayList.Clear()

      cmdString.Replace(cmdString.ToString, String.Empty)
      ' Transitions are marked from both ends, here by FromStepId and next by ToStepId. This way
      ' any transition entering or leaving a step of this definition is deleted.
      cmdString.Append("UPDATE WorkflowProcessStepTransition SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE Deleted=0 and FromStepId IN ")
      cmdString.Append(cmdString2)
      oObjArrayList.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.ResourceId)))
      oObjArrayList.Add(New CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.DefinitionId)))
      oObjDBAccess.ExecuteWithTran(cmdString.ToString, oObjArrayList, CommandType.Text, 0)
      oObjArrayList.Clear()
      cmdString.Replace(cmdString.ToString, String.Empty)

      cmdString.Append("UPDATE WorkflowProcessStepTransition SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE Deleted=0 and ToStepId IN ")
      cmdString.Append(cmdString2)
      oObjArrayList.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.ResourceId)))
      oObjArrayList.Add(New CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.DefinitionId)))
      oObjDBAccess.ExecuteWithTran(cmdString.ToString, oObjArrayList, CommandType.Text, 0)
      oObjArrayList.Clear()

      cmdString.Replace(cmdString.ToString, String.Empty)
      ' Join and split decisions are found through a join to the definition's steps instead of
      ' through cmdString2, and only the WFProcessID placeholder is bound. These two statements do
      ' not set UpdatedBy or UpdatedOn.
      cmdString.Append("UPDATE WorkflowProcessJoinDecision SET Deleted=1 WHERE ProcessStepID in (select distinct WPJD.ProcessStepId from  WorkflowProcessJoinDecision WPJD inner join WorkflowProcessStep WPS on WPJD.ProcessStepId  = WPS.ProcessStepId and WPS.WFProcessID = ?) ")
      oObjArrayList.Add(New CPDBParameter("@WFProcessID", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.DefinitionId)))
      oObjDBAccess.ExecuteWithTran(cmdString.ToString, oObjArrayList, CommandType.Text, 0)
      oObjArrayList.Clear()

      cmdString.Replace(cmdString.ToString, String.Empty)

      cmdString.Append("UPDATE WorkflowProcessSplitDecision SET Deleted=1 WHERE ProcessStepID in (select distinct WPJD.ProcessStepId from  WorkflowProcessSplitDecision WPJD inner join WorkflowProcessStep WPS on WPJD.ProcessStepId  = WPS.ProcessStepId and WPS.WFProcessID = ?) ")
      oObjArrayList.Add(New CPDBParameter("@WFProcessID", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.DefinitionId)))
      oObjDBAccess.ExecuteWithTran(cmdString.ToString, oObjArrayList, CommandType.Text, 0)
      oObjArrayList.Clear()

      cmdString.Replace(cmdString.ToString, String.Empty)

      ' The only placeholder sits inside cmdString2, so the definition id is the only parameter.
      cmdString.Append("UPDATE WorkflowProcessActionStep SET Deleted=1 WHERE Deleted=0 and ProcessStepId IN ")
      cmdString.Append(cmdString2)
      oObjArrayList.Add(New CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.DefinitionId)))
      oObjDBAccess.ExecuteWithTran(cmdString.ToString, oObjArrayList, CommandType.Text, 0)
      oObjArrayList.Clear()


      'start changes 82946
      cmdString.Replace(cmdString.ToString, String.Empty)
      ' Notifications follow the same pattern as escalations: UpdatedBy first, then the definition
      ' id for the shared subquery.
      cmdString.Append("UPDATE WorkflowProcessNotification SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE Deleted=0 and ProcessStepId IN ")
      cmdString.Append(cmdString2)
      oObjArrayList.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.ResourceId)))
      oObjArrayList.Add(New CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.DefinitionId)))
      oObjDBAccess.ExecuteWithTran(cmdString.ToString, oObjArrayList, CommandType.Text, 0)
      oObjArrayList.Clear()
      'end changes 82946

      cmdString.Replace(cmdString.ToString, String.Empty)

      ' Commits only after all twelve statements have run. An exception at any point goes to the
      ' Catch block, which rolls the batch back.
      oObjDBAccess.CommitTran()

    Catch ex As Exception
      oObjDBAccess.RollbackTran()
      Throw New Exception(ex.Message, ex.InnerException)
    Finally
      If Not oObjDBAccess Is Nothing Then
        oObjDBAccess.ReleaseObjects()
        oObjDBAccess = Nothing
      End If
    End Try

    Return True
  End Function

  Private Function GetWorkflowProcessDefinitionId() As String
    ' Declaration variables
    Dim strCmdSql As String = String.Empty
    Dim obj As Object
    Dim oObjDBAccess As DBAccess = Nothing
    Dim oObjArrayList As New ArrayList
    Dim REDefinitionId As String = String.Empty

    Try
      oObjDBAccess = New DBAccess

      ' If several undeleted definitions share the transition, the value returned is the first
      ' column of the first row the query produces.
      strCmdSql = "SELECT WorkflowProcessDefinitionId FROM WorkflowProcessDefinition  WITH (NOLOCK) WHERE TransitionId=? and Deleted=0"
      oObjArrayList.Add(New CPDBParameter("@TransitionId", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.TransitionId)))

      obj = oObjDBAccess.ExecuteScalar(strCmdSql.ToString, oObjArrayList, CommandType.Text, 0)
      oObjArrayList.Clear()

      ' Retrieve result
      If Not obj Is Nothing Then
        REDefinitionId = obj.ToString
      End If

    Catch ex As Exception
      Throw New Exception(ex.Message, ex)
    Finally
      If Not oObjDBAccess Is Nothing Then
        oObjDBAccess.ReleaseObjects()
        oObjDBAccess = Nothing
      End If
    End Try

    Return REDefinitionId
  End Function

  Private Function GetWorkflowStateDefinitionName() As String
    ' Declaration variables
    Dim cmdString As String = String.Empty
    Dim obj As Object
    Dim oObjDBAccess As DBAccess = Nothing
    Dim oObjArrayList As New ArrayList
    Dim REDefinitionId As String = String.Empty

    Try
      oObjDBAccess = New DBAccess

      ' The lookup is empty when the state definition is missing or marked deleted.
      cmdString = "SELECT Name FROM WorkflowStateDefinition WHERE WorkflowStateDefinitionId=? and Deleted=0"
      oObjArrayList.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.WorkflowStateDefinitionId)))

      obj = oObjDBAccess.ExecuteScalar(cmdString.ToString, oObjArrayList, CommandType.Text, 0)
      oObjArrayList.Clear()

      ' Retrieve result
      If Not obj Is Nothing Then
        REDefinitionId = obj.ToString
      End If

    Catch ex As Exception
      Throw New Exception(ex.Message, ex)
    Finally
      If Not oObjDBAccess Is Nothing Then
        oObjDBAccess.ReleaseObjects()
        oObjDBAccess = Nothing
      End If
    End Try

    Return REDefinitionId
  End Function

  ''' <summary>
  ''' Joins the id attribute of each child of the shapes element with commas and no trailing comma:
  ''' the first id is written alone and each later one is prefixed. A shapes element with no
  ''' children gives an empty string, while a document with no shapes element makes Item return
  ''' Nothing and the call fail.
  ''' </summary>
  Private Function GetShapesId(ByVal oXMLDoc As XmlDocument) As String
    Dim oObjXMLNode As XmlNode
    Dim strShapes As New StringBuilder

    Try
      ' Retrieve shape data
      oObjXMLNode = oXMLDoc.DocumentElement.Item("shapes").FirstChild
      If Not oObjXMLNode Is Nothing Then

        strShapes.Append(oObjXMLNode.Attributes("id").Value)
        oObjXMLNode = oObjXMLNode.NextSibling

        While Not oObjXMLNode Is Nothing
          strShapes.Append("," & oObjXMLNode.Attributes("id").Value)
          oObjXMLNode = oObjXMLNode.NextSibling
        End While
      End If

      GetShapesId = strShapes.ToString

    Catch ex As Exception
      Throw New Exception(ex.Message, ex.InnerException)
    End Try

  End Function

  ''' <summary>
  ''' Builds the layout XML in two passes over one DBAccess: first the live shapes of DefinitionId
  ''' joined to their shape type and process step, then the live step transitions leaving steps of
  ''' this definition. The output has the form
  ''' &lt;layout&gt;&lt;shapes&gt;&lt;shape/&gt;…&lt;/shapes&gt;&lt;connections&gt;&lt;connection/&gt;…&lt;/connections&gt;&lt;/layout&gt;.
  ''' Names go through ConvToHTML before being placed in attributes; ids, coordinates and URLs are
  ''' written as they are.
  ''' </summary>
  Private Function GetXMLForLayoutControlHelper() As String
    Dim oObjDBDataReader As IDataReader = Nothing
    Dim cmdString As New StringBuilder
    Dim xmlString As New StringBuilder

    Dim shapeId As Guid
    Dim posX As Integer
    Dim posY As Integer
    Dim shapeName As String
    Dim shapeType As String
    Dim fromID As Guid
    Dim toID As Guid
    Dim connectionId As Guid

    Dim ShapeImageURL As String = String.Empty
    Dim ShapeDialogURL As String = String.Empty
    Dim oObjDBAccess As DBAccess = Nothing
    Dim oObjArrayList As New ArrayList

    Try
      oObjDBAccess = New DBAccess

      ' The column order sets the ordinals read below: 0 id, 1 x, 2 y, 3 step name, 4 shape code,
      ' 5 image URL, 6 dialog URL, 7 FirstStep. Because of the join on ProcessStepId, a layout row
      ' appears only when a live process step has the same id.
      cmdString.Append("SELECT wsl.ShapeId, wsl.PosX, wsl.PosY, wps.Name, wsl.ShapeCode, ws.LayoutImageURL, ws.DialogURL, wps.FirstStep  FROM WorkflowShapeLayout wsl  WITH (NOLOCK) ")
      cmdString.Append("JOIN WorkflowShapes ws  WITH (NOLOCK) ON wsl.ShapeCode=ws.Code ")
      cmdString.Append("JOIN WorkflowProcessStep wps  WITH (NOLOCK) ON wps.ProcessStepId =  wsl.ShapeId ")
      cmdString.Append("WHERE wsl.DefinitionID = ? and wsl.Deleted=0 and wps.Deleted=0")

      oObjArrayList.Add(New CPDBParameter("@DefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.DefinitionId)))

      oObjDBDataReader = oObjDBAccess.ExecuteReader(cmdString.ToString, oObjArrayList, CommandType.Text, CommandBehavior.CloseConnection, 0)
      oObjArrayList.Clear()

      xmlString.Append("<layout><shapes>")

      ' One shape element is written per row. No rows gives an empty <shapes></shapes> pair.
      While oObjDBDataReader.Read
        'get shape data
        shapeId = If(oObjDBDataReader.GetValue(0) Is Nothing, Guid.Empty, DirectCast(oObjDBDataReader.GetValue(0), Guid))
        posX = CInt(oObjDBDataReader.GetValue(1))
        posY = CInt(oObjDBDataReader.GetValue(2))
        shapeName = oObjDBDataReader.GetString(3)

        ' The shape code is compared without regard to case. A step shape with FirstStep False
        ' gets ENDSTEP appended, so the start step created on first save is written as STP and the
        ' end step as STPENDSTEP. Every other code passes through unchanged.
        If String.Compare(oObjDBDataReader.GetString(4), "STP", True) = 0 Then 'case sensitive false
          If oObjDBDataReader.GetValue(7) = False Then 'If the FirstStep is false, the shape is actually end step.
            shapeType = oObjDBDataReader.GetString(4) & "ENDSTEP"
          Else
            shapeType = oObjDBDataReader.GetString(4)
          End If
        Else
          shapeType = oObjDBDataReader.GetString(4)
        End If

        ShapeImageURL = oObjDBDataReader.GetString(5)
        ShapeDialogURL = oObjDBDataReader.GetString(6)

        ' Only the name goes through ConvToHTML, since it is free text. The ids are GUIDs and the
        ' coordinates are integers.
        xmlString.Append("<shape id=""" & shapeId.ToString & """ name=""" & CommonServices.Utility.ConvToHTML(shapeName, True, False) & """ type=""" & shapeType)
        xmlString.Append(""" posX=""" & posX.ToString & """ posY=""" & posY.ToString & """ img=""" & ShapeImageURL & """ dialogURL=""" & ShapeDialogURL & """/>")

      End While

      ' Closing the first reader here lets the second query run on the same DBAccess.
      oObjDBDataReader.Close()
      xmlString.Append("</shapes>")

      xmlString.Append("<connections>")

      cmdString.Replace(cmdString.ToString, String.Empty)
      cmdString.Append("SELECT wst.TransitionId, wst.FromStepId, wst.ToStepId, wst.Name, ws.LayoutImageURL, ws.DialogURL ")
      cmdString.Append("FROM WorkflowProcessStepTransition wst  WITH (NOLOCK) JOIN WorkflowProcessStep wps  WITH (NOLOCK) ")
      ' A transition is included when its From step belongs to this definition, and both the
      ' transition and that step must be undeleted. The connection image and dialog URLs come from
      ' the shape code on the transition row.
      cmdString.Append("ON wps.ProcessStepId=wst.FromStepId and wst.Deleted=0 and wps.Deleted=0 and wps.WFProcessId=? ")
      cmdString.Append("JOIN WorkflowShapes ws  WITH (NOLOCK) ON wst.ShapeCode= ws.Code")

      oObjArrayList.Add(New CPDBParameter("@DefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(structProcessDefinition.DefinitionId)))

      oObjDBDataReader = oObjDBAccess.ExecuteReader(cmdString.ToString, oObjArrayList, CommandType.Text, CommandBehavior.CloseConnection, 0)
      oObjArrayList.Clear()

      While oObjDBDataReader.Read
        'Get Decision path information
        connectionId = If(oObjDBDataReader.GetValue(0) Is Nothing, Guid.Empty, DirectCast(oObjDBDataReader.GetValue(0), Guid))
        fromID = If(oObjDBDataReader.GetValue(1) Is Nothing, Guid.Empty, DirectCast(oObjDBDataReader.GetValue(1), Guid))
        toID = If(oObjDBDataReader.GetValue(2) Is Nothing, Guid.Empty, DirectCast(oObjDBDataReader.GetValue(2), Guid))
        shapeName = oObjDBDataReader.GetString(3)

        ShapeImageURL = oObjDBDataReader.GetString(4)
        ShapeDialogURL = oObjDBDataReader.GetString(5)


        ' Every connection is written with the fixed type TRP, whatever its shape code, and
        ' carries its own transition id plus the ids of the two steps it links.
        xmlString.Append("<connection ID=""" & connectionId.ToString & """ fromID=""" & fromID.ToString)
        xmlString.Append(""" toID=""" & toID.ToString & """ type=""TRP"" name=""" & CommonServices.Utility.ConvToHTML(shapeName.ToString, True, False))
        xmlString.Append(""" img=""" & ShapeImageURL & """ dialogURL=""" & ShapeDialogURL & """/>")
      End While

      xmlString.Append("</connections>")

      xmlString.Append("</layout>")

    Catch ex As Exception
      Throw New Exception(ex.Message, ex.InnerException)
    Finally
      If Not oObjDBDataReader Is Nothing Then
        If Not oObjDBDataReader.IsClosed Then
          oObjDBDataReader.Close()
        End If
        oObjDBDataReader.Dispose()
        oObjDBDataReader = Nothing
      End If

      If Not oObjDBAccess Is Nothing Then
        oObjDBAccess.ReleaseObjects()
        oObjDBAccess = Nothing
      End If
    End Try

    Return xmlString.ToString
  End Function

  ''' <summary>
  ''' Returns one table with the columns TransitionId, WorkflowProcessDefinitionId, Process
  ''' Workflow, Field, From State and To State. A row appears only when every joined record is
  ''' undeleted, and an unknown id yields no rows.
  ''' </summary>
  Private Function GetProcessDefinitionHelper(ByVal sWorkflowStateDefinitionId As String) As DataSet
    Dim cmdString As New StringBuilder
    Dim workflowData As New DataSet
    Dim oObjDBAccess As DBAccess = Nothing
    Dim oObjArrayList As New ArrayList

    Try
      oObjDBAccess = New DBAccess

      With cmdString
        .Append("Select wst.TransitionId, wpd.WorkflowProcessDefinitionId,  wpd.Name as 'Process Workflow' , wsd.Field, wss.Name as 'From State', wss2.Name as 'To State' ")
        .Append("FROM WorkflowStateDefinition wsd  WITH (NOLOCK) JOIN WorkflowStateStep  wss ON wss.WorkflowStateDefinitionId=wsd.WorkflowStateDefinitionId ")
        .Append("JOIN WorkflowStateTransition wst  WITH (NOLOCK) ON wss.StateStepId = wst.FromStateId ")
        .Append("JOIN WorkflowStateStep wss2  WITH (NOLOCK) ON wss2.StateStepId=wst.ToStateId ")
        .Append("JOIN WorkflowProcessDefinition wpd  WITH (NOLOCK) ON wpd.TransitionId=wst.TransitionId ")
        .Append("WHERE wsd.WorkflowStateDefinitionId=? and wsd.Deleted=0 and wss.Deleted=0 and wst.Deleted=0 and wss2.Deleted=0 and wpd.Deleted=0")
      End With

      oObjArrayList.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

      ' MissingSchemaAction.Add lets the DataSet take its columns from the query result, including
      ' the aliased names with spaces.
      workflowData = oObjDBAccess.ExecuteDataSet(cmdString.ToString, oObjArrayList, CommandType.Text, MissingSchemaAction.Add, 0)
      oObjArrayList.Clear()

    Catch ex As Exception
      Throw New Exception(ex.Message, ex.InnerException)
    Finally
      If Not oObjDBAccess Is Nothing Then
        oObjDBAccess.ReleaseObjects()
        oObjDBAccess = Nothing
      End If
    End Try

    Return workflowData
  End Function

  ''' <summary>
  ''' Same query as the single-argument overload, except that wsd.Revision must also match
  ''' sRevision.
  ''' </summary>
  Private Function GetProcessDefinitionHelper(ByVal sWorkflowStateDefinitionId As String, ByVal sRevision As String) As DataSet
    Dim cmdString As New StringBuilder
    Dim workflowData As New DataSet
    Dim oObjDBAccess As DBAccess = Nothing
    Dim oObjArrayList As New ArrayList

    Try
      oObjDBAccess = New DBAccess

      With cmdString
        .Append("Select wst.TransitionId, wpd.WorkflowProcessDefinitionId,  wpd.Name as 'Process Workflow' , wsd.Field, wss.Name as 'From State', wss2.Name as 'To State' ")
        .Append("FROM WorkflowStateDefinition wsd  WITH (NOLOCK) JOIN WorkflowStateStep  wss ON wss.WorkflowStateDefinitionId=wsd.WorkflowStateDefinitionId ")
        .Append("JOIN WorkflowStateTransition wst  WITH (NOLOCK) ON wss.StateStepId = wst.FromStateId ")
        .Append("JOIN WorkflowStateStep wss2  WITH (NOLOCK) ON wss2.StateStepId=wst.ToStateId ")
        .Append("JOIN WorkflowProcessDefinition wpd  WITH (NOLOCK) ON wpd.TransitionId=wst.TransitionId ")
        .Append("WHERE wsd.WorkflowStateDefinitionId=? and wsd.Revision=? and wsd.Deleted=0 and wss.Deleted=0 and wst.Deleted=0 and wss2.Deleted=0 and wpd.Deleted=0")
      End With

      oObjArrayList.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))
      ' The revision is bound as a string after the id, in the same order as its placeholder in
      ' the WHERE clause.
      oObjArrayList.Add(New CPDBParameter("@Revision", DbType.String, sRevision))

      workflowData = oObjDBAccess.ExecuteDataSet(cmdString.ToString, oObjArrayList, CommandType.Text, MissingSchemaAction.Add, 0)
      oObjArrayList.Clear()

    Catch ex As Exception
      Throw New Exception(ex.Message, ex.InnerException)
    Finally
      If Not oObjDBAccess Is Nothing Then
        oObjDBAccess.ReleaseObjects()
        oObjDBAccess = Nothing
      End If
    End Try

    Return workflowData
  End Function

End Class
End Namespace
