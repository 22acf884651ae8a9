' Builds the display data for workflow process instances: an HTML legend of step states, an XML
' layout of one instance's step shapes and transitions, a drop-down DataSet, and a list of the
' current participants for an entity. Every method opens its own DBAccess, reads with an
' IDataReader, and closes the reader and releases the access object in a Finally block. The layout
' XML depends on structProcessInstance.ProcessInstanceID being set beforehand. The drop-down
' DataSet uses structDropDownList, which the constructors reset and the caller then fills.
' Participant lookup runs two passes, one for directly assigned participants and one for 'UDF'
' participant codes.
Imports System.Text
Imports System.Collections
Imports Albezo.GLOBAL.CommonUIComponents
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices

Namespace Workflow.ProcessInstance
    ''' <summary>
    ''' Callers create it with either constructor, set the public structures, and then read the
    ''' properties or call the participant lookup.
    ''' </summary>
    Public Class ProcessInst

        ''' <summary>
        ''' Holds the process instance whose layout GetXMLForLayoutControlHelper renders; its
        ''' ProcessInstanceID is converted with Utility.GetGUID for both layout queries, so set it
        ''' before reading GetXMLForLayoutControl.
        ''' </summary>
        Public structProcessInstance As ProcessInstance

        ''' <summary>
        ''' One entry of the list built by WorkflowParticipantByEntity: the process instance ID as a
        ''' string, the process definition name, the state definition's entity and field, and one
        ''' resolved participant name or caption.
        ''' </summary>
        Public Structure WorkflowParticipantStruct
            Public WFProcessInstanceID As String
            Public WFProcessProcessDefName As String
            Public EntityName As String
            Public EntityField As String
            Public Participant As String
        End Structure

        ''' <summary>
        ''' Query settings handed to CommonUIComponents.GetDataSet by GetXMLForMultiDropDown;
        ''' InitializeDropDownList resets it to empty values and new lists.
        ''' </summary>
        Public structDropDownList As CommonUIComponents.DropDownList = New CommonUIComponents.DropDownList()
        ''' <summary>
        ''' Defaults to "SqlClient"; the two-argument constructor replaces it only when a non-empty
        ''' connection string and a non-empty provider are passed.
        ''' </summary>
        Public sProviderString As String = "SqlClient"
        Private sConnectionString As String

        ''' <summary>
        ''' Wraps the instance ID as a string so callers can assign it without a Guid; it is parsed
        ''' only when a query parameter is built.
        ''' </summary>
        Public Structure ProcessInstance
            Public ProcessInstanceID As String
        End Structure

#Region " Constructors "
        ''' <summary>
        ''' Leaves sConnectionString unset and the provider at its default, and resets the drop-down
        ''' settings.
        ''' </summary>
        Public Sub New()
            InitializeDropDownList()
        End Sub

        ''' <summary>
        ''' An empty ConnString makes the constructor read the "SQLSettings" app setting and leaves
        ''' sProviderString at its default. A non-empty string is stored as given, and sProvider
        ''' then chooses the provider.
        ''' </summary>
        Public Sub New(ByVal ConnString As String, ByVal sProvider As String)
            If ConnString = String.Empty Then
                sConnectionString = System.Configuration.ConfigurationManager.AppSettings("SQLSettings")
            Else
                ' A blank provider falls back to "SqlClient", so an explicit empty value never
                ' clears the default.
                If sProvider.Length > 0 Then
                    sProviderString = sProvider
                Else
                    sProviderString = "SqlClient"
                End If

                If ConnString.Length > 0 Then
                    sConnectionString = ConnString
                Else
                    sConnectionString = ""
                End If

            End If

            ' Runs on both branches, so structDropDownList always starts with empty strings, fresh
            ' lists and Count 0.
            InitializeDropDownList()
        End Sub
#End Region

        ''' <summary>
        ''' Calls method WorkflowParticipantByEntity
        ''' </summary>
        ''' <param name="oToken">Albezo.Core.SecurityToken</param>
        ''' <param name="strEntityID">string - Project Label</param>
        ''' <param name="strEntity">string - Project</param>
        ''' <returns>ArrayList of WorkflowParticipantStruct</returns>
        ''' <remarks></remarks>
        Public Function GetWorkflowParticipantByEntity(ByVal oToken As Core.SecurityToken, ByVal strEntityID As String, ByVal strEntity As String) As ArrayList
            ' Hands the work to WorkflowParticipantByEntity; oToken is not passed on.
            Try
                Return Me.WorkflowParticipantByEntity(strEntityID, strEntity)
            Catch ex As Exception
                ' Rethrows with the same message and keeps the caught exception as the inner one.
                Throw New Exception(ex.Message, ex)
            End Try
        End Function


        ''' <summary>
        ''' Property Used to get the Form Control Legend
        ''' </summary>
        ''' <returns>Form Control Legend</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property GetLegend() As String
            Get
                ' Runs a database query on every read of the property; nothing is cached.
                Return Me.GetLegendHelper
            End Get
        End Property

        ''' <summary>
        ''' Helper Method used to get the Form Control Legend
        ''' </summary>
        ''' <returns>Form Control Legend</returns>
        ''' <remarks></remarks>
        Private Function GetLegendHelper() As String
            Dim iDataReader As IDataReader = Nothing
            Dim sSqlString As String
            Dim strBuild As New System.Text.StringBuilder()
            Dim strImgSrc As String
            Dim strCurrCode As String
            Dim dbObj As DBAccess = Nothing

            Try
                dbObj = New DBAccess()
                ' Reads each distinct Code and Description pair among the non-deleted step states,
                ' ordered by description, so each legend entry appears once.
                sSqlString = " select  distinct Code, Description from workflowprocessstepstate where deleted=0  order by Description"
                ' CommandBehavior.CloseConnection ties the connection's lifetime to the reader,
                ' which the Finally block closes.
                iDataReader = dbObj.ExecuteReader(sSqlString, Nothing, CommandType.Text, CommandBehavior.CloseConnection, 0)
                ' A fixed 120px scrolling container, so a long list of states scrolls rather than
                ' stretching the page.
                strBuild.Append("<div style='height:120px; overflow: auto' id=""navcontainer""><ul id=""navlist"">")
                Do While iDataReader.Read
                    ' The image name is built from the state code, so each Code needs a matching
                    ' OL_<Code>.gif in images/workflow. For example, code "APP" gives
                    ' ../../images/workflow/OL_APP.gif.
                    strImgSrc = ("../../images/workflow/OL_" + iDataReader.GetValue(0) + ".gif")
                    ' The description goes through Utility.ConvToHTML before it is written into
                    ' both the alt attribute and the visible span.
                    strCurrCode = Utility.ConvToHTML(iDataReader.GetValue(1), True, False)
                    strBuild.Append("<li><img src=""" + strImgSrc + """ alt=""" + strCurrCode + """/>&nbsp;&nbsp;&nbsp;<span class=""legendDiv"">" + strCurrCode + "</span></li>")
                Loop
                strBuild.Append("</ul></div>")
            Catch ex As Exception
                ' The new exception carries the original message but takes the caught exception's
                ' InnerException as its inner exception.
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                ' Runs on success and on failure, closing the reader only if it is still open and
                ' then disposing it.
                If iDataReader IsNot Nothing Then
                    If Not iDataReader.IsClosed Then
                        iDataReader.Close()
                    End If
                    iDataReader.Dispose()
                    iDataReader = Nothing
                End If
                ' Releases the DBAccess object once the reader is finished with it.
                If dbObj IsNot Nothing Then
                    dbObj.ReleaseObjects()
                    dbObj = Nothing
                End If
            End Try
            ' Returns an empty string if the Try failed before anything was appended; otherwise it
            ' returns the complete div and list markup.
            Return strBuild.ToString
        End Function


#Region "Properties"
        ''' <summary>
        ''' Property Used to get the Form Control Layout XML
        ''' </summary>
        ''' <returns>Form Control Layout XML</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property GetXMLForLayoutControl() As String
            Get
                ' Runs both layout queries on every read and depends on
                ' structProcessInstance.ProcessInstanceID being set already.
                Return Me.GetXMLForLayoutControlHelper
            End Get
        End Property

#End Region

#Region "Methods"
        ''' <summary>
        ''' Helper Method used to get the Form Control Layout XML
        ''' </summary>
        ''' <returns>Form Control Layout XML</returns>
        ''' <remarks></remarks>
        Private Function GetXMLForLayoutControlHelper() As String
            ' The layout is made in two phases on one DBAccess. First, step instance rows become
            ' <shape> elements. Then transition instance rows become <connection> elements whose
            ' fromID and toID are the step instance IDs used as shape ids. sSqlString holds the
            ' SQL, and sTempSqlString accumulates the XML output.
            Dim iDataReader As IDataReader = Nothing
            Dim sSqlString As New System.Text.StringBuilder()
            Dim sTempSqlString As New System.Text.StringBuilder()

            Dim guID As Guid
            Dim PosX As Integer
            Dim PosY As Integer
            Dim Name As String
            Dim Type As String
            Dim ProcessStepInstID As Guid
            Dim TransitionInstID As Guid
            Dim ToProcessStepInstID As Guid
            Dim ImgURL As String = String.Empty
            Dim DlgURL As String = String.Empty
            Dim borderColor As String
            Dim WFParticipantCode As String = String.Empty
            Dim sOverImgURL As String
            Dim dbObj As DBAccess = Nothing
            Dim paramList As ArrayList = New ArrayList()
            Dim paramTemp As CPDBParameter
            Try
                dbObj = New DBAccess()
                'Get the State
                sSqlString.Append("select wpsi.ProcessStepInstanceID, wsl.PosX, wsl.PosY, wps.Name, wsl.ShapeCode, ws.LayoutImageURL, ws.DialogURL, wps.FirstStep, WPSI.StepStatus, WPSI.active ")
                sSqlString.Append("from  WorkflowProcessInstance WPI  WITH (NOLOCK)  ")
                sSqlString.Append("inner join WorkflowProcessStepInstance WPSI  WITH (NOLOCK) on WPSI.WFProcessId = WPI.WFProcessId ")
                sSqlString.Append("inner join WorkflowProcessStep WPS  WITH (NOLOCK) on WPSI.ProcessStepId = WPS.ProcessStepId ")
                sSqlString.Append("inner join WorkflowShapeLayout WSL  WITH (NOLOCK) on wsl.ShapeId = wps.ProcessStepId ")
                sSqlString.Append("inner join WorkflowProcessDefinition  WPD  WITH (NOLOCK) on WSL.DefinitionID = WPD.WorkflowProcessDefinitionId ")
                sSqlString.Append("inner JOIN WorkflowShapes ws  WITH (NOLOCK) ON wsl.ShapeCode=ws.Code  ")
                sSqlString.Append("and WPI.WFDefinitionProcessId = WPD.WorkflowProcessDefinitionId  ")
                ' Selects every step instance of this process along with its stored layout
                ' position, step name, shape code, shape image and dialog URLs, status (column 8)
                ' and active flag (column 9). Column 7, FirstStep, is selected but never read.
                sSqlString.Append("where WPI.WFProcessId = ?")

                'Set the param for ProcessInstanceID
                paramTemp = New CPDBParameter("@ProcessInstanceID", DbType.Guid, Utility.GetGUID(structProcessInstance.ProcessInstanceID))
                ' The parameter is positional for the "?" placeholder; only one is added.
                paramList.Add(paramTemp)

                ' The parameter list is cleared right after execution so the same list can be
                ' refilled for the connections query.
                iDataReader = dbObj.ExecuteReader(sSqlString.ToString(), paramList, CommandType.Text, CommandBehavior.CloseConnection, 0)
                'reset paramList
                paramList.Clear()

                ' The output root is <layout>; shapes are written first and connections after,
                ' each in its own container element.
                sTempSqlString.Append("<layout><shapes>")
                While iDataReader.Read()
                    ' The step instance ID becomes the shape id, which the connection elements
                    ' later reference as fromID and toID.
                    guID = iDataReader.GetValue(0)
                    PosX = iDataReader.GetValue(1)
                    PosY = iDataReader.GetValue(2)
                    Name = Utility.ConvToHTML(iDataReader.GetString(3), True, False)
                    ' The step status is converted with ConvToHTML before it is compared in the
                    ' Select Case below, so it must still match the literal codes after that
                    ' conversion.
                    WFParticipantCode = Utility.ConvToHTML(iDataReader.GetString(8), True, False)
                    borderColor = String.Empty
                    sOverImgURL = String.Empty

                    ' Shapes with code "STP" never get a status overlay image. This comparison is
                    ' case-sensitive, unlike the String.Compare check further down.
                    If iDataReader.GetString(4) <> "STP" Then

                        ' Each recognised status maps to ol_<status>.gif. Any other status,
                        ' including an empty one, leaves sOverImgURL empty, so no overImg
                        ' attribute is written.
                        Select Case WFParticipantCode
                            Case "APP"
                                sOverImgURL = "../../images/Workflow/ol_APP.gif"
                            Case "CAN"
                                sOverImgURL = "../../images/Workflow/ol_CAN.gif"
                            Case "COM"
                                sOverImgURL = "../../images/Workflow/ol_COM.gif"
                            Case "DLG"
                                sOverImgURL = "../../images/Workflow/ol_DLG.gif"
                            Case "ESC"
                                sOverImgURL = "../../images/Workflow/ol_ESC.gif"
                            Case "H"
                                sOverImgURL = "../../images/Workflow/ol_H.gif"
                            Case "P"
                                sOverImgURL = "../../images/Workflow/ol_P.gif"
                            Case "RA"
                                sOverImgURL = "../../images/Workflow/ol_RA.gif"
                            Case "REJ"
                                sOverImgURL = "../../images/Workflow/ol_REJ.gif"
                            Case "SKP"
                                sOverImgURL = "../../images/Workflow/ol_SKP.gif"
                            Case "PR"
                                sOverImgURL = "../../images/Workflow/ol_PR.gif"
                            Case "RT"
                                sOverImgURL = "../../images/Workflow/ol_RT.gif"
                        End Select


                    End If
                    'if this state the current assigned step
                    'Assign Different color for Current step
                    If (iDataReader.GetBoolean(9)) Then
                        ' Active step instances get a black border. For example, an active step
                        ' with status "APP" gets borderColor="#000000" borderWidth="2" plus
                        ' overImg="../../images/Workflow/ol_APP.gif".
                        borderColor = "#000000"
                    End If

                    If String.Compare(iDataReader.GetString(4), "STP", True) = 0 Then
                        Type = iDataReader.GetString(4)
                    Else
                        Type = iDataReader.GetString(4)
                    End If

                    ' The image and dialog URLs are written raw here, whereas the connection rows
                    ' below pass them through ConvToHTML.
                    ImgURL = iDataReader.GetString(5)
                    DlgURL = iDataReader.GetString(6)

                    ' Stays empty for inactive steps, so those shapes carry no border attributes
                    ' at all.
                    Dim assignedStepStyle As String = String.Empty
                    If (borderColor <> "") Then
                        assignedStepStyle = " borderColor=""" + borderColor + """ borderWidth=""2"""
                    End If

                    ' Attribute values come straight from the row or from ConvToHTML output and
                    ' are wrapped in double quotes.
                    sTempSqlString.Append("<shape id=""" + guID.ToString + """ name=""" + Name + """ type=""" + Type)
                    sTempSqlString.Append(""" posX=""" + PosX.ToString + """ posY=""" + PosY.ToString + """ img=""" + ImgURL + """ dialogURL=""" + DlgURL + """ " + assignedStepStyle)
                    ' The overImg attribute is added only when a status matched above.
                    If sOverImgURL.Length > 0 Then
                        sTempSqlString.Append(" overImg = """ + sOverImgURL + """ ")
                    End If


                    sTempSqlString.Append(" />")

                End While
                ' The first reader must be closed before the same dbObj runs the connections
                ' query; the Finally block later repeats this cleanup for the second reader.
                If iDataReader IsNot Nothing Then
                    If Not iDataReader.IsClosed Then
                        iDataReader.Close()
                    End If
                    iDataReader.Dispose()
                    iDataReader = Nothing
                End If
                If dbObj IsNot Nothing Then
                    dbObj.ReleaseObjects()
                End If

                sTempSqlString.Append("</shapes>")

                sTempSqlString.Append("<connections>")
                'Get the connections which emanates from current activites.
                sSqlString.Replace(sSqlString.ToString(), String.Empty)
                ' The Replace call just before this line swaps the whole previous text for an
                ' empty string, which clears the builder so the shapes query is not prefixed to
                ' this one.
                sSqlString.Append("select distinct wsti.TransitionId, wsti.FromStepId, wsti.ToStepId, wsti.Name, ws.LayoutImageURL, ws.DialogURL, ws.Code ")
                sSqlString.Append("from WorkflowProcessInstance wpi  WITH (NOLOCK) ")
                sSqlString.Append("inner join WorkflowProcessStepInstance wpsi  WITH (NOLOCK) on wpi.WFProcessID = wpsi.WFProcessID ")
                sSqlString.Append("inner join WorkflowStepTransitionInstance wsti  WITH (NOLOCK) on wsti.FromStepId = wpsi.processStepInstanceId  ")
                sSqlString.Append("inner join WorkflowShapes ws  WITH (NOLOCK) on wsti.ShapeCode = ws.Code ")
                sSqlString.Append("where wpi.WFProcessId = ? ")

                'Set the param for ProcessInstanceID
                paramTemp = New CPDBParameter("@ProcessInstanceID", DbType.Guid, Utility.GetGUID(structProcessInstance.ProcessInstanceID))
                paramList.Add(paramTemp)

                ' Runs on the same dbObj that ReleaseObjects was called on after the shapes query.
                iDataReader = dbObj.ExecuteReader(sSqlString.ToString(), paramList, CommandType.Text, CommandBehavior.CloseConnection, 0)
                'Reset paramList
                paramList.Clear()

                Dim sTransitionFormLink As String = String.Empty

                ' Every field here goes through ConvToHTML, and the shape code from WorkflowShapes
                ' becomes the connection's type.
                While iDataReader.Read()
                    ' Reset per row so a value from the previous transition cannot carry over.
                    sTransitionFormLink = String.Empty
                    TransitionInstID = iDataReader.GetValue(0)
                    ProcessStepInstID = iDataReader.GetValue(1)
                    ToProcessStepInstID = iDataReader.GetValue(2)
                    Name = Utility.ConvToHTML(iDataReader.GetString(3), True, False)
                    ImgURL = Utility.ConvToHTML(iDataReader.GetString(4), True, False)
                    DlgURL = Utility.ConvToHTML(iDataReader.GetString(5), True, False)
                    sTransitionFormLink = Utility.ConvToHTML(iDataReader.GetString(6), True, False)

                    ' The fromID and toID values are step instance GUIDs, so a connection links
                    ' two <shape> ids only when both step instances belong to this process.
                    sTempSqlString.Append("<connection ID=""" + TransitionInstID.ToString + """ fromID=""" + ProcessStepInstID.ToString)
                    sTempSqlString.Append(""" toID=""" + ToProcessStepInstID.ToString + """ type=""" + sTransitionFormLink.ToString + """ name=""" + Name.ToString + """ img=""" + ImgURL + """ dialogURL=""" + DlgURL + """/>")

                End While
                sTempSqlString.Append("</connections>")
                sTempSqlString.Append("</layout>")
            Catch ex As Exception
                ' The same message is kept, and the caught exception's InnerException becomes the
                ' inner exception.
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                ' Runs on both success and failure; after a successful run this closes and
                ' disposes the connections reader.
                If iDataReader IsNot Nothing Then
                    If Not iDataReader.IsClosed Then
                        iDataReader.Close()
                    End If
                    iDataReader.Dispose()
                    iDataReader = Nothing
                End If
                If dbObj IsNot Nothing Then
                    dbObj.ReleaseObjects()
                    dbObj = Nothing
                End If
            End Try
            ' Returns whatever was appended before any failure; on success it is a complete
            ' <layout> document.
            Return sTempSqlString.ToString
        End Function

        ''' <summary>
        ''' Property used to get the Form Controls's Dropdown Dataset
        ''' </summary>
        ''' <returns>DataSet</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property GetXMLForMultiDropDown() As DataSet
            Get
                ' Builds the DataSet from whatever the caller has put into structDropDownList
                ' since InitializeDropDownList last reset it.
                Dim objDropDownList As New CommonUIComponents
                Return objDropDownList.GetDataSet(structDropDownList)
            End Get
        End Property

        ''' <summary>
        ''' Initialize the structDropDownList Structure
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub InitializeDropDownList()
            ' Clears every query, parameter and display setting and replaces the three list fields
            ' with new empty ArrayLists, so earlier values are dropped.
            With structDropDownList
                .Query = String.Empty
                .Parameter = String.Empty
                .ParameterList = New System.Collections.ArrayList
                .ParameterValue = String.Empty
                .ParameterValueList = New System.Collections.ArrayList
                .ParameterDataType = DbType.AnsiString
                .ParameterDataTypeList = New System.Collections.ArrayList
                .FirstElement = String.Empty
                .DataTextField = String.Empty
                .DataValueField = String.Empty
                .IsParameterList = False
                .Count = 0
            End With
        End Sub

        ''' <summary>
        ''' Returns Project Label for a specific Project
        ''' </summary>
        ''' <param name="strEntityID">string</param>
        ''' <param name="strEntity">string</param>
        ''' <returns>ArrayList of WorkflowParticipantStruct</returns>
        ''' <remarks></remarks>
        Private Function WorkflowParticipantByEntity(ByVal strEntityID As String, ByVal strEntity As String) As ArrayList
            ' Two passes fill one list. Pass one covers active, incomplete step instances of
            ' incomplete processes for the entity whose participant type is not 'UDF', and gives
            ' one entry per step. Pass two takes the 'UDF' steps and gives one entry per name
            ' resolved from UDFCode, or one entry with the title caption when no name is found.
            Dim strSQL As New StringBuilder
            Dim returnList As New ArrayList
            Dim dbObj As DBAccess = Nothing
            ' A second DBAccess is needed because the per-row lookups in pass two run while the
            ' pass-two reader on dbObj is still open.
            Dim dbObj1 As DBAccess = Nothing
            Dim paramList As New ArrayList
            Dim udfStmt As String = String.Empty
            Dim newStruct As WorkflowParticipantStruct
            Dim iCount As Integer = 0
            Dim paramTemp As CPDBParameter

            Try
                dbObj = New DBAccess()

                With strSQL
                    ' Retrieve the State (wpsd.Name) and WPSI.WFProcessID (wpi.WFProcessID) and 
                    ' Segment (WSD.Entity) and Field (WSD.Field) as the Project Label
                    .Append(" SELECT WPI.WFProcessId, WPD.Name, WSD.Entity, WSD.Field, ")
                    ' Resolves the participant by type. RES reads a resource name or the name of a
                    ' contact with workflow guest access enabled. SDR reads a WorkflowParticipants
                    ' description by code. UDR reads a role name.
                    .Append(" CASE WHEN WPSI.ParticipantType = 'RES' THEN ISNULL((SELECT R.Name FROM Resources R  WITH (NOLOCK) WHERE R.ResourceId = WPSI.ParticipantId UNION select c.Name from Contact c  WITH (NOLOCK) INNER JOIN GuestAccess ga  WITH (NOLOCK) on ga.contactid = c.contactid where ga.EnableWorkflowAccess = 0x1 and c.contactID = WPSI.ParticipantId), ' ') ")
                    .Append(" WHEN WPSI.ParticipantType = 'SDR' THEN ISNULL((SELECT WP.Description FROM WorkflowParticipants WP  WITH (NOLOCK) WHERE WP.Code = WPSI.ParticipantCode), ' ') ")
                    .Append(" WHEN WPSI.ParticipantType = 'UDR' THEN ISNULL((SELECT R.Name FROM Role R  WITH (NOLOCK) WHERE R.RoleId = WPSI.ParticipantId), ' ') ")
                    ' ISNULL and the ELSE branch make Participant a single space when nothing
                    ' matches, so GetString(4) never meets a NULL.
                    .Append(" ELSE ' ' END AS Participant ")
                    .Append(" FROM	WorkflowProcessStepInstance WPSI WITH (NOLOCK) ")
                    .Append("		INNER JOIN WorkflowProcessInstance WPI WITH (NOLOCK) ON WPI.WFProcessID = WPSI.WFProcessID ")
                    ' The filters sit in the join conditions, so only incomplete process instances
                    ' of this exact entity ID and entity type take part.
                    .Append("		  AND WPI.EntityId = @EntityID ")
                    .Append("		  AND WPI.Entity = @Entity ")
                    .Append("		  AND WPI.Completed = 0x0 ")
                    .Append("		INNER JOIN WorkflowProcessDefinition WPD WITH (NOLOCK) ON WPD.WorkflowProcessDefinitionId = WPI.WFDefinitionProcessID ")
                    .Append("		INNER JOIN WorkflowStateDefinition WSD WITH (NOLOCK) ON WPD.WorkflowStateDefinitionID = WSD.WorkflowStateDefinitionID ")
                    .Append("		  AND WSD.Entity = @Entity ")
                    .Append("		  AND WPSI.Active = 0x1 ")
                    .Append("		  AND WPSI.Completed = 0x0 ")
                    ' Only active, incomplete step instances count, and 'UDF' participants are
                    ' left to pass two.
                    .Append("		  AND WPSI.ParticipantType NOT IN ('UDF') ")
                End With

                ' strEntityID is parsed with Utility.GetGUID; strEntity is bound as a plain string
                ' and used against both WPI.Entity and WSD.Entity.
                paramTemp = New CPDBParameter("@EntityID", DbType.Guid, Utility.GetGUID(strEntityID))
                paramList.Add(paramTemp)

                paramTemp = New CPDBParameter("@Entity", DbType.String, strEntity)
                paramList.Add(paramTemp)

                Dim udfCaption As Object

                ' The Using block disposes this reader before the second query runs on the same
                ' dbObj.
                Using dataReader As IDataReader = dbObj.ExecuteReader(strSQL.ToString, paramList, CommandType.Text, CommandBehavior.CloseConnection, 0)

                    paramList.Clear()

                    ' Adds one entry per matching step instance, so a process with two active
                    ' non-UDF steps contributes two entries.
                    Do While dataReader.Read()
                        newStruct = New WorkflowParticipantStruct()
                        newStruct.WFProcessInstanceID = dataReader.GetGuid(0).ToString()
                        newStruct.WFProcessProcessDefName = dataReader.GetString(1)
                        newStruct.EntityName = dataReader.GetString(2)
                        newStruct.EntityField = dataReader.GetString(3)
                        newStruct.Participant = dataReader.GetString(4)
                        returnList.Add(newStruct)
                    Loop

                End Using

                ' Clears the builder so the pass-two query does not start with pass one's SQL.
                strSQL.Remove(0, strSQL.Length)

                ' Selects each active, incomplete 'UDF' step instance along with its
                ' ParticipantCode (column 4). Only codes that exist as an Item in titledefinition
                ' are returned, because of the inner join.
                With strSQL
                    ' Retrieve the State (wpsd.Name) and WPSI.WFProcessID (wpi.WFProcessID) and 
                    ' Segment (WSD.Entity) and Field (WSD.Field) as the Project Label
                    .Append(" SELECT WPI.WFProcessId, WPD.Name, WSD.Entity, WSD.Field, WPSI.ParticipantCode, TD.Formula ")
                    .Append(" FROM	WorkflowProcessStepInstance WPSI WITH (NOLOCK) ")
                    .Append("		INNER JOIN WorkflowProcessInstance WPI WITH (NOLOCK) ON WPI.WFProcessID = WPSI.WFProcessID ")
                    .Append("		  AND WPI.EntityId = @EntityID ")
                    .Append("		  AND WPI.Entity = @Entity ")
                    .Append("		  AND WPI.Completed = 0x0 ")
                    .Append("		INNER JOIN WorkflowProcessDefinition WPD WITH (NOLOCK) ON WPD.WorkflowProcessDefinitionId = WPI.WFDefinitionProcessID ")
                    .Append("		INNER JOIN WorkflowStateDefinition WSD WITH (NOLOCK) ON WPD.WorkflowStateDefinitionID = WSD.WorkflowStateDefinitionID ")
                    .Append("		INNER JOIN titledefinition td WITH (NOLOCK) ON WPSI.ParticipantCode = td.Item ")
                    .Append("		  AND WSD.Entity = @Entity ")
                    .Append("		  AND WPSI.ParticipantType IN ('UDF') ")
                    .Append("		  AND WPSI.Active = 0x1 ")
                    .Append("		  AND WPSI.Completed = 0x0 ")
                End With

                paramTemp = New CPDBParameter("@EntityID", DbType.Guid, Utility.GetGUID(strEntityID))
                paramList.Add(paramTemp)

                paramTemp = New CPDBParameter("@Entity", DbType.String, strEntity)
                paramList.Add(paramTemp)

                ' This reader stays open for the whole loop, which is why the per-row lookups use
                ' dbObj1.
                Using dataReader As IDataReader = dbObj.ExecuteReader(strSQL.ToString, paramList, CommandType.Text, CommandBehavior.CloseConnection, 0)

                    paramList.Clear()

                    dbObj1 = New DBAccess()

                    ' The builder now holds the name lookup reused for every UDF row. Only the
                    ' parameters change per row.
                    strSQL.Remove(0, strSQL.Length)

                    With strSQL
                        ' Each UNION branch turns the UDFCode values stored for this item and
                        ' entity into names. It covers resources with a non-historical workgroup
                        ' membership, roles, and contacts with workflow guest access whose
                        ' customer links to the entity through a project, request, opportunity or
                        ' projected resources request. UNION drops duplicate names across
                        ' branches.
                        .Append(" Select r.Name from UDFCode u  WITH (NOLOCK) INNER JOIN Resources r  WITH (NOLOCK) on u.UDFCode=r.ResourceId INNER JOIN ")
                        .Append(" WorkgroupMember m  WITH (NOLOCK) on m.ResourceId = r.ResourceId and m.Historical = 0x0 ")
                        .Append(" WHERE u.ItemName = @UDFCode and u.EntityId = @EntityID ")
                        .Append(" UNION ")
                        .Append(" Select r.Name from UDFCode u  WITH (NOLOCK) INNER JOIN Role r  WITH (NOLOCK) on u.UDFCode = r.RoleId where u.ItemName = @UDFCode and u.EntityId = @EntityID ")
                        .Append(" UNION ")
                        .Append(" select distinct c.Name from UDFCode u  WITH (NOLOCK) ")
                        .Append(" INNER JOIN Contact c  WITH (NOLOCK) on u.UDFCode = c.ContactID and c.Deleted = 0x0 ")
                        .Append(" INNER JOIN GuestAccess ga  WITH (NOLOCK) on ga.ContactID = c.ContactID and ga.EnableWorkflowAccess = 0x1 ")
                        .Append(" INNER JOIN Project p  WITH (NOLOCK) on c.CustomerID = p.CustomerID and u.EntityId=p.ProjectId and p.deleted = 0x0 ")
                        .Append(" WHERE u.ItemName = @UDFCode and u.EntityId = @EntityID ")
                        .Append(" UNION ")
                        .Append(" select distinct c.Name from UDFCode u  WITH (NOLOCK) ")
                        .Append(" INNER JOIN Contact c  WITH (NOLOCK) on u.UDFCode = c.ContactID and c.deleted = 0x0 ")
                        .Append(" INNER JOIN GuestAccess ga  WITH (NOLOCK) on ga.ContactID = c.ContactID and ga.EnableWorkflowAccess = 0x1 ")
                        .Append(" INNER JOIN Request r  WITH (NOLOCK) on c.CustomerID = r.CustomerID and r.RequestId=u.EntityId ")
                        .Append(" WHERE u.ItemName = @UDFCode and u.EntityId = @EntityID ")
                        .Append(" UNION ")
                        .Append(" select distinct c.Name from UDFCode u  WITH (NOLOCK) ")
                        .Append(" INNER JOIN Contact c  WITH (NOLOCK) on u.UDFCode = c.ContactID and c.Deleted = 0x0 ")
                        .Append(" INNER JOIN GuestAccess ga  WITH (NOLOCK) on ga.ContactID = c.ContactID and ga.EnableWorkflowAccess = 0x1 ")
                        .Append(" INNER JOIN Opportunity o  WITH (NOLOCK) on c.CustomerID = o.CustomerID and o.OpportunityId=u.EntityId and o.deleted = 0x0 ")
                        .Append(" WHERE u.ItemName = @UDFCode and u.EntityId = @EntityID ")
                        .Append(" UNION ")
                        .Append(" select distinct c.Name from UDFCode u  WITH (NOLOCK) ")
                        .Append(" INNER JOIN Contact c  WITH (NOLOCK) on u.UDFCode = c.ContactID and c.Deleted = 0x0 ")
                        .Append(" INNER JOIN GuestAccess ga  WITH (NOLOCK) on ga.ContactID = c.ContactID and ga.EnableWorkflowAccess = 0x1 ")
                        ' The InitiateLevel values 'ENG', 'PRJ' and 'TSK' select different link
                        ' tables: ProjectedResources, ProjectTeam joined to Project, and
                        ' TaskAssignment respectively.
                        .Append(" INNER JOIN ProjectedResourcesRequest pr  WITH (NOLOCK) on pr.RequestId=u.EntityId and pr.InitiateLevel='ENG' ")
                        .Append(" INNER JOIN ProjectedResources p  WITH (NOLOCK) ON pr.RequestId = p.RequestID  and p.CustomerId=c.CustomerId ")
                        .Append(" WHERE u.ItemName = @UDFCode and u.EntityId = @EntityID ")
                        .Append(" UNION ")
                        .Append(" select distinct c.Name from UDFCode u  WITH (NOLOCK) ")
                        .Append(" INNER JOIN Contact c  WITH (NOLOCK) on u.UDFCode = c.ContactID and c.Deleted = 0x0 ")
                        .Append(" INNER JOIN GuestAccess ga  WITH (NOLOCK) on ga.ContactID = c.ContactID and ga.EnableWorkflowAccess = 0x1 ")
                        .Append(" INNER JOIN ProjectedResourcesRequest pr  WITH (NOLOCK) on pr.RequestId=u.EntityId and pr.InitiateLevel='PRJ' ")
                        .Append(" INNER JOIN ProjectTeam pt  WITH (NOLOCK) ON pr.RequestId = pt.RequestID and pt.deleted = 0x0 ")
                        .Append(" INNER JOIN Project p  WITH (NOLOCK) ON pt.ProjectID = p.ProjectID and p.CustomerId=c.CustomerId and p.deleted = 0x0 ")
                        .Append(" WHERE u.ItemName = @UDFCode and u.EntityId = @EntityID ")
                        .Append(" UNION ")
                        .Append(" select distinct c.Name from UDFCode u  WITH (NOLOCK) ")
                        .Append(" INNER JOIN Contact c  WITH (NOLOCK) on u.UDFCode = c.ContactID and c.Deleted = 0x0 ")
                        .Append(" INNER JOIN GuestAccess ga  WITH (NOLOCK) on ga.ContactID = c.ContactID and ga.EnableWorkflowAccess = 0x1 ")
                        .Append(" INNER JOIN ProjectedResourcesRequest pr  WITH (NOLOCK) on pr.RequestId=u.EntityId and pr.InitiateLevel='TSK' ")
                        .Append(" INNER JOIN TaskAssignment ta  WITH (NOLOCK) ON ta.RequestId = pr.RequestID and c.Customerid=ta.CustomerId and ta.deleted = 0x0 ")
                        .Append(" WHERE u.ItemName = @UDFCode and u.EntityId = @EntityID ")
                    End With


                    Do While dataReader.Read()

                        ' The UDF item name comes from the current step row. The parameters are
                        ' rebuilt for each row because the list is cleared after each execution.
                        paramTemp = New CPDBParameter("@UDFCode", DbType.String, dataReader.GetString(4))
                        paramList.Add(paramTemp)

                        paramTemp = New CPDBParameter("@EntityID", DbType.Guid, Utility.GetGUID(strEntityID))
                        paramList.Add(paramTemp)

                        ' A DataSet is used so the whole name list is loaded at once, while the
                        ' outer reader on the other connection stays open.
                        Using dsUDFUser As DataSet = dbObj1.ExecuteDataSet(strSQL.ToString(), paramList, CommandType.Text, MissingSchemaAction.Add, 0)
                            paramList.Clear()
                            ' Adds one entry per resolved name. For example, three names for one
                            ' step give three entries that share the process, definition, entity
                            ' and field values.
                            For iCount = 0 To dsUDFUser.Tables(0).Rows.Count - 1
                                newStruct = New WorkflowParticipantStruct()
                                newStruct.WFProcessInstanceID = dataReader.GetGuid(0).ToString()
                                newStruct.WFProcessProcessDefName = dataReader.GetString(1)
                                newStruct.EntityName = dataReader.GetString(2)
                                newStruct.EntityField = dataReader.GetString(3)
                                newStruct.Participant = dsUDFUser.Tables(0).Rows(iCount).Item(0).ToString()
                                returnList.Add(newStruct)
                            Next
                        End Using
                        ' A For loop over 0 To -1 never runs and leaves iCount at 0, while N rows
                        ' leave it at N. So the caption fallback runs only when no name was
                        ' resolved.
                        If iCount = 0 Then
                            ' Reads the display caption for the UDF item as a single scalar,
                            ' through dbObj1 because the outer reader is still open.
                            udfStmt = "select Caption from titledefinitiondescription WITH (NOLOCK) where item = ?"
                            paramTemp = New CPDBParameter("@Item", DbType.String, dataReader.GetString(4))
                            paramList.Add(paramTemp)
                            udfCaption = dbObj1.ExecuteScalar(udfStmt, paramList, CommandType.Text, 0)
                            paramList.Clear()
                            newStruct = New WorkflowParticipantStruct()
                            newStruct.WFProcessInstanceID = dataReader.GetGuid(0).ToString()
                            newStruct.WFProcessProcessDefName = dataReader.GetString(1)
                            newStruct.EntityName = dataReader.GetString(2)
                            newStruct.EntityField = dataReader.GetString(3)
                            ' The step is then listed under its caption instead of a person or
                            ' role name.
                            newStruct.Participant = udfCaption.ToString()
                            returnList.Add(newStruct)
                        End If
                    Loop

                End Using


            Catch ex As Exception
                ' Wraps any failure in a new exception with the same message and the original as
                ' its inner exception.
                Throw New Exception(ex.Message, ex)
            Finally
                ' Both access objects are released on success and on failure. The readers were
                ' already disposed by their Using blocks.
                If dbObj IsNot Nothing Then
                    dbObj.ReleaseObjects()
                    dbObj = Nothing
                End If

                If dbObj1 IsNot Nothing Then
                    dbObj1.ReleaseObjects()
                    dbObj1 = Nothing
                End If
            End Try

            ' Returns an empty list when no incomplete process instance matches the entity;
            ' otherwise it returns pass-one entries followed by pass-two entries.
            Return returnList
        End Function
#End Region
    End Class
End Namespace
