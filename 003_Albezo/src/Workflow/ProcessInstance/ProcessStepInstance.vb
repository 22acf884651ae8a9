' Reads, updates and describes one row of WorkflowProcessStepInstance, and resolves the names and
' texts shown with it. Callers fill the public structProcessStepInstance fields, then call a
' public method that rejects a null SecurityToken and, for the write and load methods, checks the
' WFA feature before handing off to a private worker that reads or writes that same struct.
' Parameterised read-only properties wrap private lookups for resource, participant, instruction
' and status text, and GetProcessStepInstanceByInstID fills structProcessStepInstanceView from the
' step, its state, its shape and the log detail. A status update on a RESOURCEREQUEST entity also
' finds the request's demand row and publishes a demand-change event. Each database helper opens
' its own DBAccess and releases it when done; some honour sConnString and sProviderString, and
' others use the default constructor.
Imports System.Text
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Framework
Imports System.Data
Imports System.Configuration
Imports System.Collections
Imports Albezo.Core
Imports System.Web
Imports CommonUIComponents
Imports Albezo.CommonServices.DataAccess
Imports Albezo.Workflow.ProcessInstance.ProcessStepInstance
Imports Albezo.Workflow.Log
Imports Albezo.Workflow.ProcessDefinition.Entity
Imports Albezo.Workflow.ProcessDefinition.State
Imports Albezo.Workflow.Shapes
Imports Dapper

Namespace Workflow.ProcessInstance

    ''' <summary>
    ''' State lives on the instance. The two public structs are filled by callers and by the private
    ''' workers, and later calls see what earlier calls left there, so reusing an object for another
    ''' step carries over any field the next call does not overwrite.
    ''' </summary>
    Public Class ProcessStepInstance

        ''' <summary>
        ''' Query settings read by GetList. Both constructors clear them through ResetDropDownList,
        ''' so a caller must set the query, parameter and text/value fields before reading GetList.
        ''' </summary>
        Public structDropDownList As CommonUIComponents.DropDownList = New CommonUIComponents.DropDownList
        ''' <summary>
        ''' Input and output record for the update, reassign, complete and load workers. Callers put
        ''' the step id, the acting resource and the new values here, and WFGetProcessStepInstance
        ''' writes Comment, StepStatus and RequiredTime back into it.
        ''' </summary>
        Public Structure StDefinition
            Public ProcessStepInstanceID As String
            ''' <summary>
            ''' Shape code of the step. WFGetProcessStepInstance filters on it together with the id,
            ''' so a wrong type finds no row and leaves the struct unchanged.
            ''' </summary>
            Public StepType As String
            Public Comment As String
            ''' <summary>
            ''' No method here writes this field to the database; reassignment stores the literal
            ''' RES instead.
            ''' </summary>
            Public ParticipantType As String
            ''' <summary>
            ''' Target of a reassignment. It is converted with Utility.GetGUID before being written
            ''' as the new ParticipantId.
            ''' </summary>
            Public ParticipantId As String
            ''' <summary>
            ''' Status code written by UpdateProcessStepInstance. After WFGetProcessStepInstance it
            ''' can instead hold the code followed by two pipe-separated flags, for example P|1|0,
            ''' so a loaded value is not a plain code.
            ''' </summary>
            Public StepStatus As String
            ''' <summary>
            ''' Written to the Completed column by ProcessCurrentStepInstance, which writes Active
            ''' as False whether this is True or False.
            ''' </summary>
            Public Completed As Boolean
            ''' <summary>
            ''' Id of the acting user; each of the three write workers stores it in UpdatedBy.
            ''' </summary>
            Public ResourceId As String
            ''' <summary>
            ''' Loaded from the RequiredTime column; no method here writes it back.
            ''' </summary>
            Public RequiredTime As Double
        End Structure
        ''' <summary>
        ''' Shared working copy read by all four WF* workers. It is cleared only by the
        ''' constructors.
        ''' </summary>
        Public structProcessStepInstance As StDefinition

        ''' <summary>
        ''' Display record filled by GetProcessStepInstanceByID. Several fields are copies of one
        ''' source: Status and InitialStatus come from the state description, UpdatedOn and
        ''' EscalatedOn from the UpdatedOn column, and Participant feeds Assignee, EscalatedTo and
        ''' InitialAssignment.
        ''' </summary>
        Public Structure ProcessStepInstanceView
            Public ProcessStepInstanceID As String
            Public StepName As String
            Public StepType As String
            Public RequiredTime As Double
            Public StepDescription As String
            ''' <summary>
            ''' Readable state description from WorkflowProcessStepState; the raw code is kept in
            ''' StatusCode.
            ''' </summary>
            Public Status As String
            ''' <summary>
            ''' Text produced by DateTime.ToString, so its format follows the current culture;
            ''' EscalatedOn holds the same instant as a Date.
            ''' </summary>
            Public UpdatedOn As String
            ''' <summary>
            ''' Name of the resource, or failing that the contact, whose id is stored in UpdatedBy.
            ''' </summary>
            Public UpdatedByName As String
            ''' <summary>
            ''' Resolved participant name; in the SQL path a failed lookup yields a single space
            ''' rather than an empty string.
            ''' </summary>
            Public Participant As String
            ''' <summary>
            ''' StartTime converted to text with the current culture's format.
            ''' </summary>
            Public StartTime As String
            Public Comment As String
            ''' <summary>
            ''' Raw StepStatus code. The value ESC makes StatusChangedTo copy Status.
            ''' </summary>
            Public StatusCode As String
            ''' <summary>
            ''' StateDefName, ProcessName and InitiatedOn are copied from Entry.GetLogDetailInfo,
            ''' not from the step query.
            ''' </summary>
            Public StateDefName As String
            Public ProcessName As String
            Public InitiatedOn As Date
            Public InitialStatus As String
            Public Assignee As String
            Public EscalatedOn As Date
            Public EscalatedTo As String
            Public CurrentStepStatus As String
            ''' <summary>
            ''' Equals Status when StatusCode is ESC, and is empty otherwise.
            ''' </summary>
            Public StatusChangedTo As String
            Public InitialAssignment As String
            ''' <summary>
            ''' Copied from the log detail's Field value.
            ''' </summary>
            Public Field As String
            ''' <summary>
            ''' For SDR participants this holds the participant code, for UDF steps with a formula
            ''' the ParticipantCode, and otherwise the ParticipantId as text.
            ''' </summary>
            Public AssignedTo As String
            ''' <summary>
            ''' Copied from the log detail's StepStartTime.
            ''' </summary>
            Public AssignedOn As Date
        End Structure
        ''' <summary>
        ''' Not cleared between calls, so a column read as NULL on a later lookup leaves the value
        ''' from the previous lookup in place.
        ''' </summary>
        Public structProcessStepInstanceView As ProcessStepInstanceView

        ''' <summary>
        ''' Empty selects the default DBAccess. A non-empty value, together with sProviderString, is
        ''' used by the update worker and by the resource-name, status, view and attachment lookups;
        ''' the other helpers ignore it.
        ''' </summary>
        Public sConnString As String = String.Empty
        ''' <summary>
        ''' Provider name paired with sConnString. The two-argument constructor replaces it and
        ''' falls back to SqlClient when the argument is blank.
        ''' </summary>
        Public sProviderString As String = "SqlClient"
        ''' <summary>
        ''' Command timeout passed by exactly the helpers that read sConnString; the other helpers
        ''' pass 0.
        ''' </summary>
        Public iCommandTimeOut As Integer = 30
        ''' <summary>
        ''' Filled by both constructors, from the ConnString argument or else from the SQLSettings
        ''' app setting.
        ''' </summary>
        Private sConnectionString As String

        ''' <summary>
        ''' Takes the connection string from the SQLSettings app setting and starts with both
        ''' structs cleared. sConnString stays empty, so the lookups use the default DBAccess.
        ''' </summary>
        Public Sub New()
            sConnectionString = ConfigurationManager.AppSettings("SQLSettings")
            ResetDropDownList()
            ResetProcessStepInstance()
        End Sub

        ''' <summary>
        ''' A Nothing or empty argument falls back to the same defaults as the parameterless
        ''' constructor. In Visual Basic, Nothing = String.Empty is True, so the equality test alone
        ''' already catches Nothing.
        ''' </summary>
        Public Sub New(ByVal ConnString As String, ByVal sProvider As String)
            If ConnString Is Nothing Or ConnString = String.Empty Then
                sConnectionString = ConfigurationManager.AppSettings("SQLSettings")
            Else
                sConnectionString = ConnString
            End If

            ' A blank provider falls back to SqlClient, matching the field's initial value.
            If sProvider Is Nothing Or sProvider = String.Empty Then
                sProviderString = "SqlClient"

            Else
                sProviderString = sProvider
            End If
            ResetDropDownList()
            ResetProcessStepInstance()
        End Sub

        ''' <summary>
        ''' Builds a new collection on every read from the current structDropDownList settings, so
        ''' changing those settings changes the next result.
        ''' </summary>
        Public ReadOnly Property GetList() As ICollection
            Get
                Return New CommonUIComponents().GetComboBoxList(structDropDownList)
            End Get
        End Property

        ''' <summary>
        ''' Passes the optional name filter to GetResourceList; an empty filter returns every
        ''' qualifying resource.
        ''' </summary>
        Public ReadOnly Property GetReassignResource(Optional ByVal str As String = "") As DataSet
            Get
                Return GetResourceList(str)
            End Get
        End Property

        ''' <summary>
        ''' Each read runs the queries again and refills structProcessStepInstanceView before
        ''' returning a copy of it.
        ''' </summary>
        Public ReadOnly Property GetProcessStepInstanceByInstID(ByVal processStepInstanceID As String) As ProcessStepInstanceView
            Get
                Return GetProcessStepInstanceByID(processStepInstanceID)
            End Get
        End Property
        ''' <summary>
        ''' Looks the id up as a resource and as a contact. It returns the name, or an empty string
        ''' when neither matches.
        ''' </summary>
        Public ReadOnly Property GetResourceName(ByVal id As String) As String
            Get
                Return GetResourceNamebyId(id)
            End Get
        End Property
        ''' <summary>
        ''' Takes a step instance id, not a participant id, and resolves the participant from that
        ''' step's stored type.
        ''' </summary>
        Public ReadOnly Property GetParticipantName(ByVal id As String) As String
            Get
                Return GetParticipantNameById(id)
            End Get

        End Property
        ''' <summary>
        ''' Takes a process step definition id and returns that step's description, or an empty
        ''' string.
        ''' </summary>
        Public ReadOnly Property GetInstruction(ByVal id As String) As String
            Get
                Return GetInstructionById(id)
            End Get
        End Property
        ''' <summary>
        ''' Needs both the state code and the shape code because the state description is looked up
        ''' by the pair.
        ''' </summary>
        Public ReadOnly Property GetProcessStatus(ByVal code As String, ByVal shapecode As String) As String
            Get
                Return GetProcessStatusbycode(code, shapecode)
            End Get
        End Property


        ''' <summary>
        ''' Set by callers before UpdateProcessStepInstance. Publishing happens only when this
        ''' equals RESOURCEREQUEST exactly, case included.
        ''' </summary>
        Private _entity As String
        Public Property Entity As String
            Get
                Return _entity
            End Get
            Set(value As String)
                _entity = value
            End Set
        End Property

        ''' <summary>
        ''' Request id used to find the demand row after a status update; Guid.Empty skips
        ''' publishing.
        ''' </summary>
        Private _entityId As Guid
        Public Property EntityId As Guid
            Get
                Return _entityId
            End Get
            Set(value As Guid)
                _entityId = value
            End Set
        End Property

        ''' <summary>
        ''' Blanks every setting, uses AnsiString as the parameter type and turns off parameter
        ''' lists, so GetList sees no query until a caller supplies one.
        ''' </summary>
        Private Sub ResetDropDownList()
            With structDropDownList
                .Query = String.Empty
                .Parameter = String.Empty
                .ParameterValue = String.Empty
                .ParameterDataType = DbType.AnsiString
                .FirstElement = String.Empty
                .DataTextField = String.Empty
                .DataValueField = String.Empty
                .IsParameterList = False
                .Count = 0
            End With

        End Sub

        ''' <summary>
        ''' Sets the strings to empty rather than Nothing, so the workers' length and emptiness
        ''' checks work on a fresh object. RequiredTime starts at 0 and Completed at False.
        ''' </summary>
        Private Sub ResetProcessStepInstance()
            With structProcessStepInstance
                .ProcessStepInstanceID = String.Empty
                .StepType = String.Empty
                .Comment = String.Empty
                .ParticipantType = String.Empty
                .ParticipantId = String.Empty
                .StepStatus = String.Empty
                .Completed = False
                .ResourceId = String.Empty
                .RequiredTime = 0
            End With
        End Sub

        ''' <summary>
        ''' Saves StepStatus, Comment and UpdatedBy for the step. For statuses other than P and H it
        ''' then tells the demand side that the linked resource request changed. The save comes
        ''' first and is not undone if the lookup or the publish later throws.
        ''' </summary>
        Public Sub UpdateProcessStepInstance(ByVal token As SecurityToken)
            If token Is Nothing Then Throw New ArgumentException()
            ' The exception needs both CheckFeature returning Nothing for WFA and a token of type
            ' S; other token types pass without the feature.
            If CPFeatures.CheckFeature(token.ResourceId, "WFA") = Nothing And token.Type = "S" Then
                Throw New Exception("Albezo.Workflow.ProcessInstance.ProcessStepInstance.UpdateProcessStepInstance() - User Does not have required feature!")
            End If
            Try
                ' Runs before any publishing test, so the database write happens even when nothing
                ' is published.
                Me.WFUpdateProcessStepInstance()
                Dim stepStatus As String = structProcessStepInstance.StepStatus

                ' Empty, P and H statuses, in any letter case, end the call after the save with no
                ' event; for example, a status of h returns here.
                If String.IsNullOrEmpty(stepStatus) OrElse stepStatus.Equals("P", StringComparison.InvariantCultureIgnoreCase) OrElse stepStatus.Equals("H", StringComparison.InvariantCultureIgnoreCase) Then Return

                Dim tokId As Guid
                Dim resId As Guid

                ' Publishing needs parsable, non-empty GUIDs in the token's ResourceId and
                ' TokenId, a non-empty EntityId, and Entity exactly RESOURCEREQUEST (an ordinal
                ' comparison, so case matters). Failing any test returns silently after the save.
                If Not System.Guid.TryParse(token.ResourceId, resId) OrElse resId = System.Guid.Empty OrElse Not System.Guid.TryParse(token.TokenId, tokId) OrElse tokId = System.Guid.Empty _
                    OrElse Me.EntityId = System.Guid.Empty OrElse String.IsNullOrEmpty(Me.Entity) OrElse Not Me.Entity.Equals("RESOURCEREQUEST", StringComparison.Ordinal) Then
                    Return
                End If

                ' Late-bound, so demand.Id and demand.DemandType are resolved at run time from the
                ' column aliases in the query; renaming those aliases breaks the publish call.
                Dim demand As Object
                ' Takes its connection from ConnectionProvider, not from sConnString, and disposes
                ' it before publishing.
                Using db As IDbConnection = New Albezo.CommonServices.Framework.ConnectionProvider().GetConnection()
                    ' Looks for the request in three demand tables and tags each hit with a fixed
                    ' kind number (4 for ProjectTeam, 1 for ProjectedResources, 3 for
                    ' TaskAssignment), which is later cast to DemandType. UNION drops identical
                    ' rows. SingleOrDefault returns Nothing for no rows and throws for more than
                    ' one, so a request found in two tables raises an error.
                    demand = db.Query("SELECT ProjectTeamId Id, 4 DemandType FROM ProjectTeam WITH (NOLOCK) WHERE RequestId = @RequestId
                                    UNION
                                    SELECT ProjectedResourceId Id, 1 DemandType FROM ProjectedResources WITH (NOLOCK) WHERE RequestId = @RequestId
                                    UNION
                                    SELECT TaskAssignmentId Id, 3 DemandType FROM TaskAssignment WITH (NOLOCK) WHERE RequestId = @RequestId;", New With {.RequestId = Me.EntityId}).SingleOrDefault()
                End Using

                ' No demand row for the request means there is nothing to publish.
                If demand Is Nothing Then Return

                ' HttpContext.Current is Nothing outside a web request; the ?. operator then
                ' yields Nothing for the whole chain, and the publisher receives no URL.
                Dim urlHostName As Uri = System.Web.HttpContext.Current?.Request.Url

                ' Sends one Updated change for the demand id, with its kind cast from the query's
                ' DemandType number. resId and tokId come from the token values parsed above.
                Albezo.BusinessServices.Publishers.DemandChangePublisher.PublishDemandChanges(resId, tokId, urlHostName, New List(Of Albezo.BusinessServices.Publishers.DemandChange)() From {New Albezo.BusinessServices.Publishers.DemandChange(Albezo.CommonServices.Framework.ChangeType.Updated, demand.Id)}, CType(demand.DemandType, Albezo.BusinessServices.ResourceScheduling.DemandType))

            Catch excp As Exception
                Throw excp
            End Try
        End Sub

        ''' <summary>
        ''' Moves the step to a new resource participant taken from structProcessStepInstance. Only
        ''' tokens of type S are held to the WFA feature here.
        ''' </summary>
        Public Sub ProcessCurrentStepInstanceReassignment(ByVal oToken As SecurityToken)

            If oToken Is Nothing Then Throw New ArgumentException()

            If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = Nothing And oToken.Type = "S" Then
                Throw New Exception("Albezo.Workflow.ProcessInstance.ProcessStepInstance.ProcessCurrentStepInstanceReassignment() - User Does not have required feature!")
            End If

            Try
                Me.WFProcessCurrentStepInstanceReassignment()
            Catch excep As Exception
                Throw excep
            End Try
        End Sub

        ''' <summary>
        ''' Marks the step finished and inactive. Unlike the other write methods, the WFA check here
        ''' applies to every token type.
        ''' </summary>
        Public Sub ProcessCurrentStepInstance(ByVal oToken As SecurityToken)

            If oToken Is Nothing Then Throw New ArgumentException()

            If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = Nothing Then
                Throw New Exception("Albezo.Workflow.ProcessInstance.ProcessStepInstance.ProcessCurrentStepInstance() - User Does not have required feature!")
            End If

            Try
                Me.WFProcessCurrentStepInstance()
            Catch excep As Exception
                Throw excep
            End Try
        End Sub

        ''' <summary>
        ''' Loads Comment, StepStatus and RequiredTime into structProcessStepInstance.
        ''' ProcessStepInstanceID and StepType must be set first, since the query filters on both.
        ''' </summary>
        Public Sub GetProcessStepInstance(ByVal oToken As SecurityToken)

            If oToken Is Nothing Then Throw New ArgumentException()

            If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = Nothing And oToken.Type = "S" Then
                Throw New Exception("Albezo.Workflow.ProcessInstance.ProcessStepInstance.GetProcessStepInstance() - User Does not have required feature!")
            End If

            Try
                Me.WFGetProcessStepInstance()
            Catch excep As Exception
                Throw excep
            End Try
        End Sub

        ''' <summary>
        ''' Checks only that the token is present, with no feature check. Returns False when the
        ''' step id matches no row.
        ''' </summary>
        Public Function IsStepCompleted(ByVal oToken As SecurityToken, ByVal strProcessStepInstanceID As String) As Boolean

            If oToken Is Nothing Then Throw New ArgumentException()

            Try
                Return CheckIfStepCompleted(strProcessStepInstanceID)
            Catch excep As Exception
                Throw excep
            End Try
        End Function

        ''' <summary>
        ''' Calls the private one-argument overload of the same name; the token is only checked for
        ''' Nothing.
        ''' </summary>
        Public Function ShowEntityAttachment(ByVal oToken As SecurityToken, ByVal sShapeCode As String) As Boolean
            If oToken Is Nothing Then Throw New ArgumentException()

            Try
                Return ShowEntityAttachment(sShapeCode)
            Catch excep As Exception
                Throw excep
            End Try
        End Function

        ''' <summary>
        ''' Returns the project id stored in the entity's named UDF, or an empty string; only the
        ''' token's presence is checked.
        ''' </summary>
        Public Function ResolveEntityProjectUDF(ByVal oToken As SecurityToken, ByVal sEntityId As String, ByVal sProjectUDF As String) As String

            If oToken Is Nothing Then Throw New ArgumentException()

            Try
                Return EntityProjectUDFValue(sEntityId, sProjectUDF)
            Catch excep As Exception
                Throw excep
            End Try

        End Function

        ''' <summary>
        ''' Returns the step's StoredProcedureResult text, or an empty string; only the token's
        ''' presence is checked.
        ''' </summary>
        Public Function GetStoredProcedureResult(ByVal oToken As SecurityToken, ByVal strProcessStepInstanceID As String) As String
            If oToken Is Nothing Then Throw New ArgumentException()

            Try
                Return WFGetStoredProcedureResult(strProcessStepInstanceID)
            Catch excep As Exception

                Throw excep
            End Try

        End Function

        ''' <summary>
        ''' Writes the status fields inside a Using block, so the DBAccess is disposed even on
        ''' failure, and uses sConnString when it is set.
        ''' </summary>
        Private Sub WFUpdateProcessStepInstance()

            Try
                Using objDBAccess As DBAccess = If(String.IsNullOrEmpty(sConnString), New DBAccess(), New DBAccess(sConnString, sProviderString))
                    Dim arParam As New ArrayList
                    arParam.Add(New CPDBParameter("@StepStatus", DbType.String, structProcessStepInstance.StepStatus))
                    arParam.Add(New CPDBParameter("@Comment", DbType.String, structProcessStepInstance.Comment))
                    ' ResourceId is the acting user recorded in UpdatedBy; UpdatedOn is taken from
                    ' the database clock through getdate().
                    arParam.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structProcessStepInstance.ResourceId)))
                    arParam.Add(New CPDBParameter("@ProcessStepInstanceID", DbType.Guid, Utility.GetGUID(structProcessStepInstance.ProcessStepInstanceID)))
                    ' The statement names no parameters, only ? marks, so the order of arParam is
                    ' what pairs values with columns. The Add calls above follow the SET columns
                    ' and then the WHERE key; moving one line swaps values between columns.
                    objDBAccess.ExecuteNonQuery("update workflowprocessstepinstance set StepStatus=?,Comment=?, UPdatedBy=?, UpdatedOn=getdate() where ProcessStepInstanceID  = ? ", arParam, CommandType.Text, iCommandTimeOut)
                End Using
            Catch excp As Exception
                Throw New Exception(excp.Message, excp.InnerException)
            End Try
        End Sub

        ''' <summary>
        ''' Writes ParticipantType, ParticipantId and UpdatedBy. Unlike the update worker, it uses
        ''' the default DBAccess regardless of sConnString.
        ''' </summary>
        Private Sub WFProcessCurrentStepInstanceReassignment()

            Dim strQuery As String = String.Empty
            Dim objDBAccess As DBAccess = Nothing
            Dim arParam As New ArrayList
            Try
                objDBAccess = New DBAccess()
                strQuery = "update workflowprocessstepinstance set ParticipantType=?, ParticipantId=?, UPdatedBy=?, UpdatedOn=getdate() where ProcessStepInstanceID  = ? "
                With structProcessStepInstance
                    ' The type is fixed to RES, so any earlier SDR, UDR or UDF assignment becomes
                    ' a direct resource assignment.
                    arParam.Add(New CPDBParameter("@ParticipantType", DbType.String, "RES"))
                    arParam.Add(New CPDBParameter("@ParticipantId", DbType.Guid, Utility.GetGUID(.ParticipantId)))
                    arParam.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(.ResourceId)))
                    arParam.Add(New CPDBParameter("@ProcessStepInstanceID", DbType.Guid, Utility.GetGUID(.ProcessStepInstanceID)))
                End With
                objDBAccess.ExecuteNonQuery(strQuery, arParam, CommandType.Text, 0)
                arParam.Clear()
            Catch excp As Exception
                Throw New Exception(excp.Message, excp.InnerException)
            Finally
                ' Releases the DBAccess whether the update succeeded or threw.
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
        End Sub


        ''' <summary>
        ''' Sets Completed from the struct and Active to False in a single statement for the step.
        ''' </summary>
        Private Sub WFProcessCurrentStepInstance()

            Dim strQuery As String = String.Empty
            Dim objDBAccess As DBAccess = Nothing
            Dim arParam As New ArrayList
            Try
                objDBAccess = New DBAccess()
                strQuery = "update workflowprocessstepinstance set Completed=?,Active=?, UPdatedBy=?, UpdatedOn=getdate() where ProcessStepInstanceID  = ? "
                With structProcessStepInstance
                    arParam.Add(New CPDBParameter("@Completed", DbType.Boolean, .Completed))
                    ' Active is written as False regardless of Completed, so passing Completed
                    ' False still clears Active.
                    arParam.Add(New CPDBParameter("@Active", DbType.Boolean, False))
                    arParam.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(.ResourceId)))
                    arParam.Add(New CPDBParameter("@ProcessStepInstanceID", DbType.Guid, Utility.GetGUID(.ProcessStepInstanceID)))
                End With
                objDBAccess.ExecuteNonQuery(strQuery, arParam, CommandType.Text, 0)
                arParam.Clear()
            Catch excp As Exception
                Throw New Exception(excp.Message, excp.InnerException)
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Reads the comment, the decorated status and the required time for the step matching both
        ''' id and StepType, and writes them back into structProcessStepInstance.
        ''' </summary>
        Private Sub WFGetProcessStepInstance()

            Dim strQuery As String = String.Empty
            Dim objReader As IDataReader = Nothing
            Dim objDBAccess As DBAccess = Nothing
            Dim arParam As New ArrayList
            Try
                objDBAccess = New DBAccess()
                ' An empty id skips the query and leaves the struct as it was.
                If structProcessStepInstance.ProcessStepInstanceID.Length > 0 Then
                    ' The second column appends '|' plus AllowComplete and '|' plus AllowReassign
                    ' from the matching non-deleted state row, so a status P whose flags are 1 and
                    ' 0 comes back as P|1|0. If no state row matches, the subquery is NULL, and
                    ' under SQL Server's default null concatenation so is the whole column, which
                    ' leaves StepStatus unchanged.
                    strQuery = " select a.comment, a.stepstatus + (select '|' + Cast(b.Allowcomplete as char(1))+'|'+ Cast(b.AllowReassign as char(1)) from WorkflowProcessStepState b  WITH (NOLOCK) where a.steptype = b.shapecode and a.stepstatus = b.code and b.deleted=0), a.RequiredTime  from workflowprocessstepinstance  a  WITH (NOLOCK) where a.steptype=? and a.ProcessStepInstanceID =? "
                    arParam.Add(New CPDBParameter("@steptype", DbType.String, structProcessStepInstance.StepType))
                    arParam.Add(New CPDBParameter("@ProcessStepInstanceID", DbType.Guid, Utility.GetGUID(structProcessStepInstance.ProcessStepInstanceID)))
                    objReader = objDBAccess.ExecuteReader(strQuery, arParam, CommandType.Text, CommandBehavior.CloseConnection, 0)
                    arParam.Clear()
                    ' Only the first row is used; a missing row leaves every field as it was.
                    If objReader.Read Then
                        With structProcessStepInstance
                            ' Each column is copied only when non-NULL, so a NULL keeps the value
                            ' the caller put in.
                            If Not objReader.IsDBNull(0) Then .Comment = objReader.GetString(0)
                            If Not objReader.IsDBNull(1) Then .StepStatus = objReader.GetString(1)
                            ' Read by name and converted late-bound to Double.
                            If Not objReader.IsDBNull(2) Then .RequiredTime = objReader("RequiredTime")
                        End With
                    End If
                End If
            Catch excp As Exception
                Throw New Exception(excp.Message, excp.InnerException)
            Finally
                If Not objReader Is Nothing Then
                    If Not objReader.IsClosed Then
                        objReader.Close()
                    End If
                    objReader.Dispose()
                    objReader = Nothing
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
        End Sub


        ''' <summary>
        ''' Looks the id up in resources and in contacts with one UNION query that binds the same
        ''' GUID twice, and returns the first name read or an empty string. When both tables hold a
        ''' non-deleted row for the id with different names, the query does not fix which one comes
        ''' first.
        ''' </summary>
        Private Function GetResourceNamebyId(ByVal resourceid As String) As String
            Dim sbQuery As New Text.StringBuilder
            Dim objReader As IDataReader = Nothing
            Dim strResourceName As String = String.Empty
            Dim objDBAccess As DBAccess = Nothing
            Dim arParam As New ArrayList
            Try
                ' An empty sConnString selects the default DBAccess; otherwise the instance's
                ' connection and provider strings are used.
                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
                End If
                With sbQuery
                    .Append(" select name as name from resources  WITH (NOLOCK) where resourceid =? and deleted = 0x0 ")
                    .Append(" UNION ")
                    .Append(" select name as name from contact  WITH (NOLOCK) where contactid =? and deleted = 0x0 ")
                End With
                ' Both ? marks take the same id, once for resources and once for contacts.
                arParam.Add(New CPDBParameter("@ResourceID", DbType.Guid, Utility.GetGUID(resourceid)))
                arParam.Add(New CPDBParameter("@ContactID", DbType.Guid, Utility.GetGUID(resourceid)))
                objReader = objDBAccess.ExecuteReader(sbQuery.ToString(), arParam, CommandType.Text, CommandBehavior.CloseConnection, Me.iCommandTimeOut)
                arParam.Clear()
                If objReader.Read Then
                    If Not objReader.IsDBNull(0) Then strResourceName = objReader.GetString(0).ToString()
                End If
            Catch excp As Exception
                Throw New Exception(excp.Message, excp.InnerException)
            Finally
                If Not objReader Is Nothing Then
                    If Not objReader.IsClosed Then
                        objReader.Close()
                    End If
                    objReader.Dispose()
                    objReader = Nothing
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return strResourceName
        End Function

        ''' <summary>
        ''' Resolves a display name for the step's participant in two passes. It first reads
        ''' ParticipantType, then either maps RES, SDR and UDR types to a name in SQL or, for UDF,
        ''' runs the title definition's stored query and matches it against the entity's UDF values.
        ''' The first DBAccess is released after the first read and then reused for the second
        ''' query.
        ''' </summary>
        Private Function GetParticipantNameById(ByVal id As String) As String
            Dim sbQuery As String = String.Empty
            Dim objReader As IDataReader = Nothing
            Dim strParticipantName As String = String.Empty
            Dim strParticipantType As String = String.Empty
            Dim objDBAccess As DBAccess = Nothing
            Dim objDBAccess1 As DBAccess = Nothing
            Dim arParam As New ArrayList
            Dim ds As New DataSet
            Dim ds1 As New DataSet
            Try
                objDBAccess = New DBAccess()
                sbQuery = "select WPSI.ParticipantType from WorkflowProcessStepInstance WPSI  WITH (NOLOCK) where WPSI.ProcessStepInstanceID = ? "
                arParam.Add(New CPDBParameter("@processStepInstanceID", DbType.Guid, Utility.GetGUID(id)))
                objReader = objDBAccess.ExecuteReader(sbQuery.ToString(), arParam, CommandType.Text, CommandBehavior.CloseConnection, 0)
                arParam.Clear()
                ' No row leaves the type empty, which sends the lookup down the non-UDF branch.
                If objReader.Read Then strParticipantType = objReader.GetString(0)

                ' The first reader is closed here because the same DBAccess runs the next query.
                If Not objReader Is Nothing Then
                    If Not objReader.IsClosed Then
                        objReader.Close()
                    End If
                    objReader.Dispose()
                    objReader = Nothing
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                End If
                ' Any type other than UDF, including empty, takes the SQL CASE path.
                If strParticipantType <> "UDF" Then
                    ' RES looks in resources and then in guest contacts with workflow access
                    ' enabled, SDR takes the WorkflowParticipants description for ParticipantCode,
                    ' and UDR takes the role name. A lookup that finds nothing gives a single
                    ' space, not an empty string. An unlisted type gives NULL, which leaves the
                    ' result empty.
                    sbQuery = "select CASE WHEN W.ParticipantType = 'RES' THEN ISNULL((SELECT R.Name FROM Resources R  WITH (NOLOCK) WHERE R.ResourceId = W.ParticipantId UNION select c.Name from Contact c  WITH (NOLOCK) inner join GuestAccess ga  WITH (NOLOCK) on ga.contactid = c.contactid where ga.EnableWorkflowAccess = 0x1 and c.contactID = W.ParticipantId), ' ') " & _
                        " WHEN W.ParticipantType = 'SDR' THEN ISNULL((SELECT WP.Description FROM WorkflowParticipants WP  WITH (NOLOCK) WHERE WP.Code = W.ParticipantCode), ' ') " & _
                        " WHEN W.ParticipantType = 'UDR' THEN ISNULL((SELECT R.Name FROM Role R  WITH (NOLOCK) WHERE R.RoleId = W.ParticipantId), ' ') END AS Participant " & _
                         " from workflowprocessstepinstance  w  WITH (NOLOCK) where w.ProcessStepInstanceID = ? "
                    arParam.Add(New CPDBParameter("@ProcessStepInstanceID", DbType.Guid, Utility.GetGUID(id)))
                    objReader = objDBAccess.ExecuteReader(sbQuery, arParam, CommandType.Text, CommandBehavior.CloseConnection, 0)
                    arParam.Clear()
                    If objReader.Read Then
                        If Not objReader.IsDBNull(0) Then strParticipantName = objReader.GetString(0).ToString()
                    End If
                Else
                    ' Inner joins mean a step without a matching TitleDefinition or process
                    ' instance returns no row, and the name stays empty.
                    sbQuery = "select td.Formula as Formula, WPSI.ParticipantCode, WPI.EntityID, WPI.Entity from WorkflowProcessStepInstance WPSI  WITH (NOLOCK) inner join TitleDefinition td  WITH (NOLOCK) on WPSI.ParticipantCode = td.Item inner join WorkflowProcessInstance WPI  WITH (NOLOCK) on WPSI.WFProcessID = WPI.WFProcessID where WPSI.ProcessStepInstanceID = ? "
                    arParam.Add(New CPDBParameter("@processStepInstanceID", DbType.Guid, Utility.GetGUID(id)))
                    objReader = objDBAccess.ExecuteReader(sbQuery, arParam, CommandType.Text, CommandBehavior.CloseConnection, 0)
                    arParam.Clear()

                    If objReader.Read Then
                        If Not objReader.IsDBNull(0) Then
                            ' Formula holds query text that is run as given, with no parameters.
                            ' Its first column is matched against UDF codes, and its second column
                            ' supplies the names.
                            Dim strUDFSql As String = objReader("Formula").ToString()
                            Dim strEntityID As String = objReader("EntityID").ToString()
                            Dim strEntity As String = objReader("Entity").ToString()
                            objDBAccess1 = New DBAccess
                            Dim sbTemp As New StringBuilder

                            ' Runs the formula on a separate DBAccess because the reader on
                            ' objDBAccess is still open.
                            ds = objDBAccess1.ExecuteDataSet(strUDFSql, Nothing, CommandType.Text, MissingSchemaAction.Add, 0)
                            arParam.Add(New CPDBParameter("@Entity", DbType.String, strEntity))
                            arParam.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(strEntityID)))
                            ' Fetches all UDF values for the process's entity through the
                            ' GetUDFValues stored procedure.
                            ds1 = objDBAccess1.ExecuteDataSet("GetUDFValues", arParam, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)
                            Dim dvUDF As DataView = ds1.Tables(0).DefaultView
                            ' Keeps only the UDF rows whose ItemName equals the step's
                            ' ParticipantCode.
                            dvUDF.RowFilter = "ItemName = '" & objReader.GetString(1) & "'"

                            Dim i As Integer = 0
                            Dim sbTempArray As New StringBuilder
                            ' Builds a DataView IN list from column 1 of each kept UDF row. With
                            ' two codes g1 and g2 the text becomes (Convert('g1', 'System.Guid'),
                            ' Convert('g2', 'System.Guid')); the Convert calls let the filter
                            ' compare against a Guid column.
                            sbTempArray.Append("(")
                            For i = 0 To dvUDF.Count - 1
                                sbTempArray.Append("Convert('" & dvUDF(i).Row.Item(1).ToString() & "', 'System.Guid'), ")
                            Next
                            ' With only the opening parenthesis the length is 1, so the trailing
                            ' comma and space are removed only when at least one code was
                            ' appended.
                            If sbTempArray.Length > 1 Then
                                sbTempArray.Remove(sbTempArray.Length - 2, 2)
                            End If
                            sbTempArray.Append(")")

                            ' A list of just () has length 2 and means no codes, so the formula
                            ' rows are not read and the name stays empty.
                            If sbTempArray.Length > 2 Then
                                dvUDF = ds.Tables(0).DefaultView
                                ' Keeps the formula rows whose first column is in the code list.
                                dvUDF.RowFilter = ds.Tables(0).Columns(0).ColumnName & " in " & sbTempArray.ToString()

                                For i = 0 To dvUDF.Count - 1
                                    ' Collects column 1 of each matching formula row, each
                                    ' followed by a comma and a space.
                                    sbTemp.Append(dvUDF(i).Row.Item(1).ToString() & ", ")
                                Next
                            End If
                            ' Drops the final separator, so names N1 and N2 collected as "N1, N2,
                            ' " become "N1, N2". An empty builder gives an empty string.
                            If sbTemp.Length > 0 Then
                                strParticipantName = sbTemp.ToString().Substring(0, (sbTemp.Length - 2))
                            Else
                                strParticipantName = sbTemp.ToString()
                            End If
                        End If
                    End If
                End If
            Catch excp As Exception
                Throw New Exception(excp.Message, excp.InnerException)
            Finally
                ' Releases the reader, both DBAccess objects and both DataSets whether or not a
                ' step was found.
                If Not objReader Is Nothing Then
                    If Not objReader.IsClosed Then
                        objReader.Close()
                    End If
                    objReader.Dispose()
                    objReader = Nothing
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
                If Not objDBAccess1 Is Nothing Then
                    objDBAccess1.ReleaseObjects()
                    objDBAccess1 = Nothing
                End If
                If Not ds Is Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
                If Not ds1 Is Nothing Then
                    ds1.Dispose()
                    ds1 = Nothing
                End If
            End Try
            Return strParticipantName
        End Function


        ''' <summary>
        ''' Returns the description of the non-deleted state with this code and shape code, or an
        ''' empty string when none matches.
        ''' </summary>
        Private Function GetProcessStatusbycode(ByVal code As String, ByVal shapecode As String) As String
            Dim sbQuery As String = String.Empty
            Dim objReader As IDataReader = Nothing
            Dim strStatusDescription As String = String.Empty
            Dim objDBAccess As DBAccess = Nothing
            Dim arParam As New ArrayList
            Try
                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
                End If

                ' States are looked up by code and shape together; the code alone is not used as a
                ' key here.
                sbQuery = " select description from workflowprocessstepstate  WITH (NOLOCK) where code=? and shapecode=? and deleted = 0x0 "
                arParam.Add(New CPDBParameter("@code", DbType.String, code))
                arParam.Add(New CPDBParameter("@shapecode", DbType.String, shapecode))
                objReader = objDBAccess.ExecuteReader(sbQuery, arParam, CommandType.Text, CommandBehavior.CloseConnection, Me.iCommandTimeOut)
                arParam.Clear()

                If objReader.Read Then
                    If Not objReader.IsDBNull(0) Then strStatusDescription = objReader.GetString(0).ToString()
                End If

            Catch excp As Exception
                Throw New Exception(excp.Message, excp.InnerException)
            Finally
                If Not objReader Is Nothing Then
                    If Not objReader.IsClosed Then
                        objReader.Close()
                    End If
                    objReader.Dispose()
                    objReader = Nothing
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return strStatusDescription
        End Function


        ''' <summary>
        ''' Returns the description of the non-deleted step definition, not of a step instance, or
        ''' an empty string.
        ''' </summary>
        Private Function GetInstructionById(ByVal ProcessStepId As String) As String
            Dim sbQuery As String = String.Empty
            Dim objReader As IDataReader = Nothing
            Dim strInstruction As String = String.Empty
            Dim objDBAccess As DBAccess = Nothing
            Dim arParam As New ArrayList
            Try

                objDBAccess = New DBAccess()
                sbQuery = " select description from workflowprocessstep  WITH (NOLOCK) where processstepid=?  and deleted = 0x0 "
                arParam.Add(New CPDBParameter("@processstepid", DbType.Guid, Utility.GetGUID(ProcessStepId)))
                objReader = objDBAccess.ExecuteReader(sbQuery, arParam, CommandType.Text, CommandBehavior.CloseConnection, 0)
                arParam.Clear()
                If objReader.Read Then
                    If Not objReader.IsDBNull(0) Then strInstruction = objReader.GetString(0).ToString()
                End If
            Catch excp As Exception
                Throw New Exception(excp.Message, excp.InnerException)
            Finally
                If Not objReader Is Nothing Then
                    If Not objReader.IsClosed Then
                        objReader.Close()
                    End If
                    objReader.Dispose()
                    objReader = Nothing
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return strInstruction
        End Function

        ''' <summary>
        ''' Returns the distinct resources with a current, non-historical membership in a
        ''' non-deleted workgroup whose global workgroup is also not deleted, ordered by name and
        ''' optionally narrowed by a name filter.
        ''' </summary>
        Private Function GetResourceList(Optional ByVal criteria As String = "") As DataSet
            Dim sbQuery As New Text.StringBuilder
            Dim ds As New DataSet
            Dim objDBAccess As DBAccess = Nothing
            Dim arParam As New ArrayList
            Try
                objDBAccess = New DBAccess()
                '--- stringbuilder - use appending rather than concatenating
                With sbQuery
                    .Append("select distinct r.resourceid, r.name as name from globalworkgroup g  WITH (NOLOCK) ")
                    .Append("join workgroupmember wm  WITH (NOLOCK) on g.globalworkgroupid = wm.globalworkgroupid and wm.historical = 0x0  ")
                    .Append("join workgroup w  WITH (NOLOCK) on w.workgroupid = wm.workgroupid and w.deleted = 0x0  ")
                    .Append("join resources r  WITH (NOLOCK) on r.resourceid = wm.resourceid and r.deleted = 0x0 where g.deleted = 0x0 ")
                    ' Blank or whitespace-only criteria add no filter. Otherwise the trimmed text
                    ' is wrapped in % for a substring LIKE, so " dev " becomes %dev% and matches
                    ' any name containing dev. Characters such as % and _ in the criteria keep
                    ' their LIKE meaning.
                    If criteria.Trim.Length > 0 Then
                        .Append(" and r.name like ?")
                        arParam.Add(New CPDBParameter("@Criteria", DbType.String, "%" & criteria.Trim & "%"))
                    End If
                    ' Appended after the optional filter so that ORDER BY stays last.
                    .Append(" order by name")

                    ' With no criteria, arParam is empty and the query has no ? marks.
                    ds = objDBAccess.ExecuteDataSet(sbQuery.ToString(), arParam, CommandType.Text, MissingSchemaAction.Add, 0)
                    arParam.Clear()
                End With
            Catch excp As Exception
                Throw New Exception(excp.Message, excp.InnerException)
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return ds
        End Function

        'Changes to resolve Workflow History page translation issue.
        'Change Start Here

        Private Function GetProcessStepInstanceByID(ByVal processStepInstanceID As String) As ProcessStepInstanceView
            ' Builds the display record for one step instance. It reads ParticipantType and
            ' fetches the log detail, then runs one of two queries: a single SELECT that resolves
            ' RES, SDR and UDR names in SQL, or a UDF SELECT followed by a UNION query that
            ' collects the resource, role and guest-contact names stored in the entity's UDF.
            ' Results go into structProcessStepInstanceView, which is returned by value.
            Dim sbQuery As New Text.StringBuilder
            Dim objReader As IDataReader = Nothing
            Dim objLogEntry As New Entry
            Dim objLogentrystruct As New Entry.EntryInfo

            Dim strParticipantType As String = String.Empty

            Dim objDBAccess As DBAccess = Nothing
            Dim objDBAccess1 As DBAccess = Nothing
            Dim arParam As New ArrayList
            Try
                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
                End If

                sbQuery.Append("select WPSI.ParticipantType from WorkflowProcessStepInstance WPSI  WITH (NOLOCK) where WPSI.ProcessStepInstanceID = ? ")
                arParam.Add(New CPDBParameter("@processStepInstanceID", DbType.Guid, Utility.GetGUID(processStepInstanceID)))
                ' Opens the reader with CloseConnection, so closing the reader below also closes
                ' that connection before the next query.
                objReader = objDBAccess.ExecuteReader(sbQuery.ToString(), arParam, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                arParam.Clear()
                If objReader.Read Then
                    ' No row leaves the type empty, so the non-UDF query runs and, finding
                    ' nothing, leaves the view unchanged.
                    strParticipantType = objReader.GetString(0)
                End If

                'To close the reader
                If Not objReader Is Nothing Then
                    If Not objReader.IsClosed Then
                        objReader.Close()
                    End If
                    objReader.Dispose()
                    objReader = Nothing
                End If

                ' Releases the DBAccess after the first read; the same object then runs the main
                ' query.
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                End If
                ' Gives the log lookup the same connection settings when this instance has its
                ' own.
                If Not sConnString = "" Then '----pass connstring, provstring to logentry
                    objLogEntry.sConnString = sConnString
                    objLogEntry.sProviderString = sProviderString
                End If
                ' Fetched before branching because both branches copy the same log-derived fields:
                ' state and process names, creation and start dates, field and current step
                ' status.
                objLogentrystruct = objLogEntry.GetLogDetailInfo(processStepInstanceID)

                ' Column ordinals differ between the branches. The non-UDF SELECT has Participant
                ' at ordinal 6 and AssignedTo at 11, while the UDF SELECT has no Participant
                ' column.
                If strParticipantType <> "UDF" Then

                    With sbQuery
                        ' Empties the builder so it can hold the main query.
                        .Remove(0, .Length)
                        .Append(" select WPS.Name as StepName, WS.Name as StepType, WPS.Description as StepDescription, WPSS.Description as Status, ")
                        .Append(" WPSI.UpdatedOn, isNull(R.Name, c.Name) as UpdatedByName, ")
                        ' Participant: RES names a resource or a guest contact with workflow
                        ' access, SDR the WorkflowParticipants description, and UDR the role name.
                        ' The inner ISNULL and the outer isnull turn every miss into a single
                        ' space, so this column is never NULL.
                        .Append(" isnull(CASE WHEN WPSI.ParticipantType = 'RES' THEN ISNULL((SELECT R.Name FROM Resources R  WITH (NOLOCK) WHERE R.ResourceId = WPSI.ParticipantId UNION select c.Name from Contact c  WITH (NOLOCK) inner join GuestAccess ga  WITH (NOLOCK) on ga.contactid = c.contactid where ga.EnableWorkflowAccess = 0x1 and c.contactID = WPSI.ParticipantId), ' ')  ")
                        .Append("  WHEN WPSI.ParticipantType = 'SDR' THEN ISNULL((SELECT WP.Description FROM WorkflowParticipants WP  WITH (NOLOCK) WHERE WP.Code = WPSI.ParticipantCode), ' ')  ")
                        .Append("  WHEN WPSI.ParticipantType = 'UDR' THEN ISNULL((SELECT R.Name FROM Role R  WITH (NOLOCK) WHERE R.RoleId = WPSI.ParticipantId), ' ')  ")
                        .Append(" END,' ') AS Participant, ")
                        .Append(" WPSI.StartTime, WPSI.Comment, WPSI.RequiredTime, WPSI.StepStatus, ")
                        ' SDR steps report their participant code and all others their participant
                        ' id as text, up to 38 characters.
                        .Append(" CASE WHEN WPSI.ParticipantType = 'SDR' THEN ISNULL(WPSI.ParticipantCode, '') ELSE  CAST(ISNULL(WPSI.ParticipantID, '') as varchar(38)) END as AssignedTo ")
                        .Append(" from WorkflowProcessStepInstance WPSI  WITH (NOLOCK) ")
                        .Append(" inner join WorkflowProcessStep WPS  WITH (NOLOCK) on WPSI.ProcessStepId = WPS.ProcessStepID  ")
                        .Append(" inner join WorkflowShapes WS  WITH (NOLOCK) on WS.Code = WPSI.StepType  ")
                        ' Left joins let a step whose UpdatedBy or state has no match still return
                        ' a row, with a NULL name or status.
                        .Append(" left outer join Resources R  WITH (NOLOCK) on WPSI.UpdatedBy = R.ResourceID ")
                        .Append(" left outer join Contact c  WITH (NOLOCK) on WPSI.UpdatedBy = c.ContactID ")
                        .Append(" left outer join WorkflowProcessStepState WPSS  WITH (NOLOCK) on WPSS.Code = WPSI.StepStatus and WPSS.ShapeCode = WPSI.StepType ")
                        .Append(" where WPSI.ProcessStepInstanceID = ? ")
                    End With

                    arParam.Add(New CPDBParameter("@processStepInstanceID", DbType.Guid, Utility.GetGUID(processStepInstanceID)))
                    objReader = objDBAccess.ExecuteReader(sbQuery.ToString(), arParam, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                    arParam.Clear()
                    ' Fields are read by ordinal, so a change to the order of the SELECT list must
                    ' be matched here. NULL columns leave the previous struct values.
                    If objReader.Read Then
                        With structProcessStepInstanceView
                            If Not objReader.IsDBNull(0) Then .StepName = objReader.GetString(0)
                            If Not objReader.IsDBNull(1) Then .StepType = objReader.GetString(1)
                            If Not objReader.IsDBNull(2) Then
                                .StepDescription = objReader.GetString(2)
                            End If
                            If Not objReader.IsDBNull(3) Then
                                .Status = objReader.GetString(3)
                                .InitialStatus = objReader.GetString(3)
                            End If
                            If Not objReader.IsDBNull(4) Then
                                ' The same UpdatedOn column goes to UpdatedOn as culture-formatted
                                ' text and to EscalatedOn as a Date.
                                .UpdatedOn = objReader.GetDateTime(4).ToString()
                                .EscalatedOn = objReader.GetDateTime(4)
                            End If
                            If Not objReader.IsDBNull(5) Then .UpdatedByName = objReader.GetString(5)
                            If Not objReader.IsDBNull(6) Then
                                ' Participant, Assignee and EscalatedTo all receive the resolved
                                ' participant name.
                                .Participant = objReader.GetString(6)
                                .Assignee = objReader.GetString(6)
                                .EscalatedTo = objReader.GetString(6)
                            End If
                            If Not objReader.IsDBNull(7) Then .StartTime = objReader.GetDateTime(7).ToString()
                            If Not objReader.IsDBNull(8) Then .Comment = objReader.GetString(8)
                            If Not objReader.IsDBNull(9) Then .RequiredTime = objReader("RequiredTime")
                            If Not objReader.IsDBNull(10) Then .StatusCode = objReader("StepStatus")
                            If Not objReader.IsDBNull(11) Then .AssignedTo = objReader("AssignedTo").ToString()
                            ' Only the ESC code copies the description into StatusChangedTo; any
                            ' other code clears it.
                            If .StatusCode = "ESC" Then
                                .StatusChangedTo = .Status 'ESC
                            Else
                                .StatusChangedTo = ""
                            End If

                            ' These values come from the log entry, not from the query.
                            .StateDefName = objLogentrystruct.StateDefinitionName
                            .ProcessName = objLogentrystruct.ProcessDefinitionName
                            .InitiatedOn = objLogentrystruct.ProcessInstanceCreatedOn
                            ' In this branch the initial assignment is the same name as
                            ' Participant.
                            .InitialAssignment = .Participant
                            .CurrentStepStatus = objLogentrystruct.StepStateDescription
                            .Field = objLogentrystruct.Field
                            .AssignedOn = objLogentrystruct.StepStartTime
                        End With
                    End If
                Else

                    ' UDF steps select the same step, shape, updater and state columns, plus the
                    ' title Formula, the process's entity and the ParticipantCode; the names are
                    ' resolved afterwards.
                    With sbQuery

                        .Remove(0, .Length)

                        .Append(" select WPS.Name as StepName, WS.Name as StepType, WPS.Description as StepDescription, WPSS.Description as Status, ")
                        .Append(" WPSI.UpdatedOn, isNull(R.Name, c.name) as UpdatedByName, ")
                        .Append(" WPSI.StartTime, WPSI.Comment, WPSI.RequiredTime, WPSI.StepStatus, td.Formula as Formula, WPI.EntityID, WPI.Entity, WPSI.ParticipantCode ")
                        .Append(" from WorkflowProcessStepInstance WPSI  WITH (NOLOCK) ")
                        .Append(" inner join WorkflowProcessStep WPS  WITH (NOLOCK) on WPSI.ProcessStepId = WPS.ProcessStepID  ")
                        .Append(" inner join WorkflowShapes WS  WITH (NOLOCK) on WS.Code = WPSI.StepType  ")
                        .Append(" left outer join Resources R  WITH (NOLOCK) on WPSI.UpdatedBy = R.ResourceID  ")
                        .Append(" left outer join Contact C  WITH (NOLOCK) on WPSI.UpdatedBy = c.contactid ")
                        .Append(" left outer join WorkflowProcessStepState WPSS  WITH (NOLOCK) on WPSS.Code = WPSI.StepStatus and WPSS.ShapeCode = WPSI.StepType ")
                        ' Inner joins to the process instance and TitleDefinition mean a UDF step
                        ' lacking either returns no row and leaves the view unchanged.
                        .Append(" inner join WorkflowProcessInstance WPI  WITH (NOLOCK) on WPSI.WFProcessID = WPI.WFProcessID ")
                        .Append(" inner join TitleDefinition td  WITH (NOLOCK) on WPSI.ParticipantCode = td.Item ")
                        .Append(" where WPSI.ProcessStepInstanceID = ? ")
                    End With

                    arParam.Add(New CPDBParameter("@processStepInstanceID", DbType.Guid, Utility.GetGUID(processStepInstanceID)))
                    objReader = objDBAccess.ExecuteReader(sbQuery.ToString(), arParam, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                    arParam.Clear()
                    If objReader.Read Then
                        With structProcessStepInstanceView
                            If Not objReader.IsDBNull(0) Then .StepName = objReader.GetString(0)
                            If Not objReader.IsDBNull(1) Then .StepType = objReader.GetString(1)
                            If Not objReader.IsDBNull(2) Then
                                .StepDescription = objReader.GetString(2)
                            End If
                            If Not objReader.IsDBNull(3) Then
                                .Status = objReader.GetString(3)
                                .InitialStatus = objReader.GetString(3)
                            End If
                            If Not objReader.IsDBNull(4) Then
                                .UpdatedOn = objReader.GetDateTime(4).ToString()
                                .EscalatedOn = objReader.GetDateTime(4)
                            End If
                            If Not objReader.IsDBNull(5) Then .UpdatedByName = objReader.GetString(5)
                            ' Ordinals are one lower than in the other branch because Participant
                            ' is absent, so StartTime is 6 here, not 7.
                            If Not objReader.IsDBNull(6) Then .StartTime = objReader.GetDateTime(6).ToString()
                            If Not objReader.IsDBNull(7) Then .Comment = objReader.GetString(7)
                            If Not objReader.IsDBNull(8) Then .RequiredTime = objReader("RequiredTime")
                            If Not objReader.IsDBNull(9) Then .StatusCode = objReader("StepStatus")
                            If .StatusCode = "ESC" Then
                                .StatusChangedTo = .Status 'ESC
                            Else
                                .StatusChangedTo = ""
                            End If

                            .StateDefName = objLogentrystruct.StateDefinitionName
                            .ProcessName = objLogentrystruct.ProcessDefinitionName
                            .InitiatedOn = objLogentrystruct.ProcessInstanceCreatedOn
                            ' Participant is only filled further down in this branch, so
                            ' InitialAssignment is set again once the UDF names are resolved.
                            .InitialAssignment = .Participant
                            .CurrentStepStatus = objLogentrystruct.StepStateDescription
                            .Field = objLogentrystruct.Field
                            .AssignedOn = objLogentrystruct.StepStartTime

                            ' With no Formula, Participant and AssignedTo are not set from this
                            ' step and keep their earlier values.
                            If Not objReader.IsDBNull(10) Then
                                Dim sbTemp As New StringBuilder
                                Dim ds As New DataSet
                                ' A second DBAccess is opened because objReader on the first one
                                ' is still open.
                                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                                    objDBAccess1 = New DBAccess()
                                Else
                                    objDBAccess1 = New DBAccess(Me.sConnString, Me.sProviderString)
                                End If

                                Dim strParticipantCode As String = objReader("ParticipantCode").ToString()
                                Dim strEntityID As String = objReader("EntityID").ToString()
                                Dim strEntity As String = objReader("Entity").ToString()

                                ' UDF steps report the ParticipantCode as AssignedTo.
                                .AssignedTo = strParticipantCode

                                '---Same query executed above but it brings the UDR, UDR and UDFDIR results in one result set---

                                With sbQuery
                                    ' Replacing the whole text with nothing clears the builder.
                                    .Replace(.ToString(), String.Empty)

                                    ' Eight UNIONed SELECTs each filter on ItemName equal to
                                    ' ParticipantCode and EntityId equal to the process entity.
                                    ' They cover resources that are current workgroup members,
                                    ' roles, and guest contacts with workflow access whose
                                    ' customer matches the entity as a project, a request, an
                                    ' opportunity, or a resource request initiated at ENG, PRJ or
                                    ' TSK level. UNION removes duplicate names across the parts.
                                    .Append("Select r.Name from UDFCode u  WITH (NOLOCK) ")
                                    .Append("inner join Resources r  WITH (NOLOCK) on u.UDFCode=r.ResourceId ")
                                    .Append("inner join WorkgroupMember m  WITH (NOLOCK) on m.ResourceId=r.ResourceId and m.Historical = 0x0 ")
                                    .Append("where u.ItemName=? and u.EntityId=? ")

                                    .Append("union ")
                                    .Append("Select r.Name from UDFCode u  WITH (NOLOCK) ")
                                    .Append("inner join Role r  WITH (NOLOCK) on u.UDFCode=r.RoleId ")
                                    .Append("where u.ItemName=? and u.EntityId=? ")
                                    .Append(" union ")
                                    .Append(" select distinct c.Name from UDFCode u  WITH (NOLOCK) ")
                                    .Append(" inner join Contact c  WITH (NOLOCK) on u.UDFCode = c.ContactID and c.Deleted = 0x0 ")
                                    .Append(" inner join GuestAccess ga  WITH (NOLOCK) on ga.ContactID = c.ContactID and ga.EnableWorkflowAccess = 0x1 ")
                                    .Append(" inner join Project p  WITH (NOLOCK) on c.CustomerID = p.CustomerID and u.EntityId=p.ProjectId and p.deleted = 0x0 ")
                                    .Append(" where u.ItemName = ? and u.EntityID = ? ")
                                    .Append(" union ")
                                    .Append(" select distinct c.Name from UDFCode u  WITH (NOLOCK) ")
                                    .Append(" inner join Contact c  WITH (NOLOCK) on u.UDFCode = c.ContactID and c.deleted = 0x0 ")
                                    .Append(" inner join GuestAccess ga  WITH (NOLOCK) on ga.ContactID = c.ContactID and ga.EnableWorkflowAccess = 0x1 ")
                                    .Append(" inner join Request r  WITH (NOLOCK) on c.CustomerID = r.CustomerID and r.RequestId=u.EntityId ")
                                    .Append(" where u.ItemName = ? and u.EntityID = ? ")
                                    .Append(" union ")
                                    .Append(" select distinct c.Name from UDFCode u  WITH (NOLOCK) ")
                                    .Append(" inner join Contact c  WITH (NOLOCK) on u.UDFCode = c.ContactID and c.Deleted = 0x0 ")
                                    .Append(" inner join GuestAccess ga  WITH (NOLOCK) on ga.ContactID = c.ContactID and ga.EnableWorkflowAccess = 0x1 ")
                                    .Append(" inner join Opportunity o  WITH (NOLOCK) on c.CustomerID = o.CustomerID and o.OpportunityId=u.EntityId and o.deleted = 0x0 ")
                                    .Append(" where u.ItemName = ? and u.EntityID = ? ")
                                    .Append(" union ")
                                    .Append(" select distinct c.Name from UDFCode u  WITH (NOLOCK) ")
                                    .Append(" inner join Contact c  WITH (NOLOCK) on u.UDFCode = c.ContactID and c.Deleted = 0x0 ")
                                    .Append(" inner join GuestAccess ga  WITH (NOLOCK) on ga.ContactID = c.ContactID and ga.EnableWorkflowAccess = 0x1 ")
                                    .Append(" inner join ProjectedResourcesRequest pr  WITH (NOLOCK) on pr.RequestId=u.EntityId and pr.InitiateLevel='ENG' ")
                                    .Append(" inner join ProjectedResources p  WITH (NOLOCK) ON pr.RequestId = p.RequestID and p.CustomerId=c.CustomerId ")
                                    .Append(" where u.ItemName = ? and u.EntityID = ? ")
                                    .Append(" union ")
                                    .Append(" select distinct c.Name from UDFCode u  WITH (NOLOCK) ")
                                    .Append(" inner join Contact c  WITH (NOLOCK) on u.UDFCode = c.ContactID and c.Deleted = 0x0 ")
                                    .Append(" inner join GuestAccess ga  WITH (NOLOCK) on ga.ContactID = c.ContactID and ga.EnableWorkflowAccess = 0x1 ")
                                    .Append(" inner join ProjectedResourcesRequest pr  WITH (NOLOCK) on pr.RequestId=u.EntityId and pr.InitiateLevel='PRJ' ")
                                    .Append(" inner join ProjectTeam pt  WITH (NOLOCK) ON pr.RequestId = pt.RequestID and pt.deleted = 0x0 ")
                                    .Append(" inner join Project p  WITH (NOLOCK) ON pt.ProjectID = p.ProjectID and p.CustomerId=c.CustomerId and p.deleted = 0x0 ")
                                    .Append(" where u.ItemName = ? and u.EntityID = ? ")
                                    .Append(" union ")
                                    .Append(" select distinct c.Name from UDFCode u  WITH (NOLOCK) ")
                                    .Append(" inner join Contact c  WITH (NOLOCK) on u.UDFCode = c.ContactID and c.Deleted = 0x0 ")
                                    .Append(" inner join GuestAccess ga  WITH (NOLOCK) on ga.ContactID = c.ContactID and ga.EnableWorkflowAccess = 0x1 ")
                                    .Append(" inner join ProjectedResourcesRequest pr  WITH (NOLOCK) on pr.RequestId=u.EntityId and pr.InitiateLevel='TSK' ")
                                    .Append(" inner join TaskAssignment ta  WITH (NOLOCK) ON ta.RequestId = pr.RequestID and c.Customerid=ta.CustomerId and ta.deleted = 0x0 ")
                                    .Append(" where u.ItemName = ? and u.EntityID = ? ")

                                End With

                                ' Sixteen parameters in eight code/entity pairs, one pair per
                                ' SELECT, in the same order as the ? marks. Adding or removing a
                                ' SELECT means adding or removing the matching pair.
                                arParam.Add(New CPDBParameter("@UDFCode", DbType.String, strParticipantCode))
                                arParam.Add(New CPDBParameter("@EntityID", DbType.Guid, Utility.GetGUID(strEntityID)))
                                arParam.Add(New CPDBParameter("@UDFCode2", DbType.String, strParticipantCode))
                                arParam.Add(New CPDBParameter("@EntityID2", DbType.Guid, Utility.GetGUID(strEntityID)))
                                arParam.Add(New CPDBParameter("@UDFCode3", DbType.String, strParticipantCode))
                                arParam.Add(New CPDBParameter("@EntityID3", DbType.Guid, Utility.GetGUID(strEntityID)))
                                arParam.Add(New CPDBParameter("@UDFCode4", DbType.String, strParticipantCode))
                                arParam.Add(New CPDBParameter("@EntityID4", DbType.Guid, Utility.GetGUID(strEntityID)))
                                arParam.Add(New CPDBParameter("@UDFCode5", DbType.String, strParticipantCode))
                                arParam.Add(New CPDBParameter("@EntityID5", DbType.Guid, Utility.GetGUID(strEntityID)))
                                arParam.Add(New CPDBParameter("@UDFCode6", DbType.String, strParticipantCode))
                                arParam.Add(New CPDBParameter("@EntityID6", DbType.Guid, Utility.GetGUID(strEntityID)))
                                arParam.Add(New CPDBParameter("@UDFCode7", DbType.String, strParticipantCode))
                                arParam.Add(New CPDBParameter("@EntityID7", DbType.Guid, Utility.GetGUID(strEntityID)))
                                arParam.Add(New CPDBParameter("@UDFCode8", DbType.String, strParticipantCode))
                                arParam.Add(New CPDBParameter("@EntityID8", DbType.Guid, Utility.GetGUID(strEntityID)))

                                ds = objDBAccess1.ExecuteDataSet(sbQuery.ToString(), arParam, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)

                                arParam.Clear()

                                Dim i As Integer = 0
                                ' Joins every returned name with a comma and a space.
                                For i = 0 To ds.Tables(0).Rows.Count - 1
                                    sbTemp.Append(ds.Tables(0).Rows(i)(0).ToString() & ", ")
                                Next

                                ' Names N1 and N2 produce "N1, N2, ", which is trimmed to "N1,
                                ' N2".
                                If sbTemp.Length > 0 Then
                                    .Participant = sbTemp.ToString().Substring(0, sbTemp.Length - 2)
                                Else
                                    Dim sResult As Object
                                    ' When no names resolve, falls back to the caption of the
                                    ' title definition item.
                                    sbQuery.Replace(sbQuery.ToString(), String.Empty)

                                    sbQuery.Append(" select Caption from titledefinitiondescription where item = ? ")

                                    arParam.Add(New CPDBParameter("@Item", DbType.String, strParticipantCode))

                                    ' Convert.ToString turns a missing or NULL caption into an
                                    ' empty string.
                                    sResult = objDBAccess1.ExecuteScalar(sbQuery.ToString(), arParam, CommandType.Text, iCommandTimeOut)
                                    arParam.Clear()

                                    .Participant = Convert.ToString(sResult)
                                End If

                                ' In this branch, Assignee and EscalatedTo are filled only here,
                                ' from the resolved names or the caption.
                                .Assignee = .Participant
                                .EscalatedTo = .Participant
                                .InitialAssignment = .Participant
                                sbTemp = Nothing
                            End If
                        End With
                    End If
                End If

            Catch excp As Exception
                Throw New Exception(excp.Message, excp.InnerException)
            Finally
                ' Closes the reader and releases both DBAccess objects whether the lookups
                ' finished or threw.
                If Not objReader Is Nothing Then
                    If Not objReader.IsClosed Then
                        objReader.Close()
                    End If
                    objReader.Dispose()
                    objReader = Nothing
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If

                If Not objDBAccess1 Is Nothing Then
                    objDBAccess1.ReleaseObjects()
                    objDBAccess1 = Nothing
                End If

            End Try
            ' Returns a copy of the struct; the field keeps the same values for later reads of
            ' structProcessStepInstanceView.
            Return structProcessStepInstanceView
        End Function

        'Change Ends Here

        Private Function CheckIfStepCompleted(ByVal strProcessStepInstanceID As String) As Boolean
            ' Reads the step's Completed flag. The loop keeps the last row read, and no row leaves
            ' False.
            Dim sbQuery As New Text.StringBuilder
            Dim objReader As IDataReader = Nothing
            Dim blnCompleted As Boolean = False
            Dim objDBAccess As DBAccess = Nothing
            Dim arParam As New ArrayList
            Try
                objDBAccess = New DBAccess()
                ' WITH (NOLOCK) lets this read see changes that other transactions have not yet
                ' committed.
                sbQuery.Append(" select completed from WorkflowProcessStepInstance  WITH (NOLOCK) where ProcessStepInstanceID = ? ")
                arParam.Add(New CPDBParameter("@ProcessStepInstanceID", DbType.Guid, Utility.GetGUID(strProcessStepInstanceID)))
                objReader = objDBAccess.ExecuteReader(sbQuery.ToString(), arParam, CommandType.Text, CommandBehavior.CloseConnection, 0)
                arParam.Clear()
                While objReader.Read
                    blnCompleted = objReader.GetBoolean(0)

                End While
            Catch excp As Exception
                Throw New Exception(excp.Message, excp.InnerException)
            Finally
                If Not objReader Is Nothing Then
                    If Not objReader.IsClosed Then
                        objReader.Close()
                    End If
                    objReader.Dispose()
                    objReader = Nothing
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
                sbQuery = Nothing
            End Try
            Return blnCompleted
        End Function

        ''' <summary>
        ''' Tells whether the shape is flagged to show entity attachments. The code is upper-cased
        ''' before the lookup, and an unknown shape gives False.
        ''' </summary>
        Private Function ShowEntityAttachment(ByVal sShapeCode As String) As Boolean
            Dim objReader As IDataReader = Nothing
            Dim sbQuery As New StringBuilder
            Dim objDBAccess As DBAccess = Nothing
            Dim arParam As New ArrayList
            Dim bReturn As Boolean = False
            Try
                If String.Compare(Me.sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
                End If

                sbQuery.Append("Select ShowEntityAttachment from WorkflowShapes  WITH (NOLOCK) where Code=?")

                ' Upper-casing lets a lower-case code such as abc find a shape stored as ABC.
                arParam.Add(New CPDBParameter("@Code", DbType.String, sShapeCode.ToUpper()))

                objReader = objDBAccess.ExecuteReader(sbQuery.ToString(), arParam, CommandType.Text, CommandBehavior.CloseConnection, Me.iCommandTimeOut)
                arParam.Clear()

                If objReader.Read Then
                    bReturn = objReader.GetBoolean(0)
                End If

            Catch excp As Exception
                Throw New Exception(excp.Message, excp.InnerException)
            Finally
                If Not objReader Is Nothing Then
                    If Not objReader.IsClosed Then
                        objReader.Close()
                    End If
                    objReader.Dispose()
                    objReader = Nothing
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return bReturn
        End Function

        ''' <summary>
        ''' Returns the UDF value stored under the given item name for the entity, but only when
        ''' that value is the id of a non-deleted project; otherwise it returns an empty string.
        ''' </summary>
        Private Function EntityProjectUDFValue(ByVal sEntityId As String, ByVal sProjectUDF As String) As String
            Dim objReader As IDataReader = Nothing
            Dim sbQuery As New StringBuilder
            Dim strRetValue As String = String.Empty
            Dim objDBAccess As DBAccess = Nothing
            Dim arParam As New ArrayList

            Try
                objDBAccess = New DBAccess()
                ' Joining Project on ProjectId = UDFCode keeps only UDF values that name a project
                ' with Deleted 0.
                sbQuery.Append("select u.UDFCode from UDFCode u  WITH (NOLOCK) inner join Project p  WITH (NOLOCK) on p.ProjectId=u.UDFCode and p.Deleted=0 where u.EntityId=? and u.ItemName =?")
                arParam.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
                arParam.Add(New CPDBParameter("@ItemName", DbType.String, sProjectUDF))
                objReader = objDBAccess.ExecuteReader(sbQuery.ToString(), arParam, CommandType.Text, CommandBehavior.CloseConnection, 0)
                arParam.Clear()
                ' With several matching rows, the last row read wins.
                While objReader.Read
                    strRetValue = objReader(0).ToString()
                End While

            Catch excp As Exception
                Throw New Exception(excp.Message, excp.InnerException)
            Finally
                If Not objReader Is Nothing Then
                    If Not objReader.IsClosed Then
                        objReader.Close()
                    End If
                    objReader.Dispose()
                    objReader = Nothing
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
                sbQuery = Nothing
            End Try
            Return strRetValue
        End Function

        ''' <summary>
        ''' Returns the StoredProcedureResult text stored on the step. A NULL column becomes an
        ''' empty string through DBNull's ToString, and no row also gives an empty string.
        ''' </summary>
        Private Function WFGetStoredProcedureResult(ByVal strProcessStepInstanceID As String) As String
            Dim sbQuery As String = String.Empty
            Dim objReader As IDataReader = Nothing
            Dim strSprocResult As String = String.Empty
            Dim strRetValue As String = String.Empty
            Dim objDBAccess As DBAccess = Nothing
            Dim arParam As New ArrayList
            Try
                objDBAccess = New DBAccess()
                sbQuery = "select StoredProcedureResult from WorkflowProcessStepInstance  WITH (NOLOCK) where ProcessStepInstanceID = ? "
                arParam.Add(New CPDBParameter("@ProcessStepInstanceID", DbType.Guid, Utility.GetGUID(strProcessStepInstanceID)))
                objReader = objDBAccess.ExecuteReader(sbQuery, arParam, CommandType.Text, CommandBehavior.CloseConnection, 0)
                arParam.Clear()
                ' With several rows, the value from the last row read is returned.
                While objReader.Read
                    strRetValue = objReader(0).ToString()
                End While

            Catch excp As Exception
                Throw New Exception(excp.Message, excp.InnerException)
            Finally
                If Not objReader Is Nothing Then
                    If Not objReader.IsClosed Then
                        objReader.Close()
                    End If
                    objReader.Dispose()
                    objReader = Nothing
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return strRetValue
        End Function

    End Class
End Namespace
