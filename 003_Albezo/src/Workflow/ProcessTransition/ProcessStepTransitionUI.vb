' Manages workflow process step transitions in the database for a UI: creating, loading, updating,
' soft-deleting and checking for duplicates. A transition links a from step to a to step. Callers
' fill the public structProcessTransition field, including ResourceId, and then call a public
' method. That method checks the WFA feature for the resource and hands off to a private WF*
' method, which runs parameterized SQL through DBAccess. Loaded values are written back into the
' same structure, so it is both input and output between calls, and an update first soft-deletes
' split and join decisions tied to the old endpoints before rewriting the row on one shared
' transaction.
Imports System.Data
Imports System.Text
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices
Imports CommonUIComponents
Imports System.Collections


Namespace Workflow.ProcessTransition
    ''' <summary>
    ''' An instance keeps one transition in structProcessTransition between calls, so methods called
    ''' in sequence see what earlier calls loaded or set.
    ''' </summary>
    Public Class ProcessStepTransitionUI
        ''' <summary>
        ''' Describes a query-backed list; GetList hands it to GetComboBoxList, so its query and
        ''' field names must be filled in before GetList is read.
        ''' </summary>
        Public structDropDownList As CommonUIComponents.DropDownList

        ''' <summary>
        ''' Input and output for the transition operations. The reset leaves ResourceId untouched,
        ''' so the caller must set it before using any public method that reads it. The feature
        ''' check and the UpdatedBy columns both use it.
        ''' </summary>
        Public structProcessTransition As ProcessStepTransition

        '=========================================================================================
        'ProcessStepTransitionUI()
        'Desc:   		Constructor
        '=========================================================================================
        Sub New()
            ' Both resets run so the list collections are non-null and the step ids start as
            ' Guid.Empty strings rather than Nothing.
            ResetDropDownList()
            ResetProcessStepTransition()
        End Sub

        '=========================================================================================
        'properties GetList
        'Desc:   		To get the dropdown list
        '=========================================================================================
        Public ReadOnly Property [GetList]() As System.Collections.ICollection
            Get
                ' A new helper is built on each read, so the result reflects structDropDownList as
                ' it is at that moment.
                Dim ui As New CommonUIComponents
                Return ui.GetComboBoxList(structDropDownList)
            End Get
        End Property

        '=========================================================================================
        'structure ProcessStepTransition
        'Desc:   		Different members related to Process Step transition
        '=========================================================================================
        Public Structure ProcessStepTransition

            ''' <summary>
            ''' Ids are kept as strings and converted with Utility.GetGUID only when query
            ''' parameters are built.
            ''' </summary>
            Dim Transitionid As String
            Dim Name As String
            Dim Description As String
            Dim FromStepId As String
            Dim ToStepId As String
            Dim ResourceId As String
            Dim WFProcessID As String
            Dim StateDefinitionID As String
        End Structure


        '=========================================================================================
        'Function DeleteProcessTransition() As Boolean
        'Desc:   		This function will delete process step Transition.
        '=========================================================================================
        Public Function DeleteProcessTransition() As Boolean
            ' Returns True only when a still-active transition row was marked deleted; a missing
            ' or already deleted transition gives False.
            If CPFeatures.CheckFeature(structProcessTransition.ResourceId, "WFA") = False Then
                Throw New System.Exception("Albezo.Workflow.ProcessTransition.ProcessStepTransitionUI.DeleteProcessTransition() - User Does not have required feature!")
            End If
            Try
                Return WFDeleteProcessTransition()
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        '=========================================================================================
        'Sub CreateProcessTransition()
        'Desc:   		This is to create new process step Transition.
        '=========================================================================================
        Public Sub CreateProcessTransition()
            ' Transitionid must already hold the new id, because the insert stores it as given and
            ' the reset leaves the Guid.Empty string there.
            If CPFeatures.CheckFeature(structProcessTransition.ResourceId, "WFA") = False Then
                Throw New System.Exception("Albezo.Workflow.ProcessTransition.ProcessStepTransitionUI.CreateProcessTransition() - User Does not have required feature!")
            End If
            Try
                WFCreateProcessTransition()
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        '=========================================================================================
        'Sub GetStepTransition()
        'Desc:   		Get all the process step Transitions
        '=========================================================================================
        Public Sub GetStepTransition()
            ' Only Transitionid needs to be set; results are written into structProcessTransition,
            ' and the other fields are cleared even when no row is found.
            If CPFeatures.CheckFeature(structProcessTransition.ResourceId, "WFA") = False Then
                Throw New System.Exception("Albezo.Workflow.ProcessTransition.ProcessStepTransitionUI.GetStepTransition() - User Does not have required feature!")
            End If
            Try
                WFGetStepTransition()
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        '=========================================================================================
        'Sub UpdateStepTransition()
        'Desc:   		Modify transition details
        '=========================================================================================
        Public Sub UpdateStepTransition()
            ' Declared outside Try so the Finally block can release it.
            Dim oDbAccess As DBAccess = Nothing
            If CPFeatures.CheckFeature(structProcessTransition.ResourceId, "WFA") = False Then
                Throw New System.Exception("Albezo.Workflow.ProcessTransition.ProcessStepTransitionUI.UpdateStepTransition() - User Does not have required feature!")
            End If
            Try
                ' One DBAccess is passed to both steps so their ExecuteWithTran calls share a
                ' transaction, committed once both have run or rolled back if either throws.
                oDbAccess = New DBAccess

                ' Must run before WFUpdateStepTransition because it needs the stored from and to
                ' steps as they were before the update, to compare with the new values in the
                ' structure.
                RemoveSplitJoinDecision(structProcessTransition.Transitionid, oDbAccess)
                WFUpdateStepTransition(oDbAccess)
                oDbAccess.CommitTran()
            Catch ex As Exception
                oDbAccess.RollbackTran()
                Throw ex
            Finally
                If oDbAccess IsNot Nothing Then
                    oDbAccess.ReleaseObjects()
                    oDbAccess = Nothing
                End If
            End Try
        End Sub

        '=========================================================================================
        'Function ExistTransition() As Boolean
        'Desc:   		This will return wheter the transition is already exist or not
        '=========================================================================================
        Public Function ExistTransition(ByVal sTransitionId As String, ByVal sFromStepId As String, ByVal sToStepId As String) As Boolean
            ' The three arguments overwrite the matching fields of structProcessTransition, so the
            ' instance keeps them after the call.
            If CPFeatures.CheckFeature(structProcessTransition.ResourceId, "WFA") = False Then
                Throw New System.Exception("Albezo.Workflow.ProcessTransition.ProcessStepTransitionUI.UpdateStepTransition() - User Does not have required feature!")
            End If
            Try
                With structProcessTransition
                    .Transitionid = sTransitionId
                    .FromStepId = sFromStepId
                    .ToStepId = sToStepId
                    ' Returns True when another active transition with a different id already
                    ' links the same from and to steps; excluding the own id means an edit that
                    ' keeps its endpoints is not reported as a duplicate.
                    Return WFExistTransition()
                End With

            Catch ex As Exception
                Throw ex
            End Try
        End Function


        ''' <summary>
        ''' Checks the feature against the token's ResourceId rather than the structure's, so it
        ''' works without filling structProcessTransition; a Nothing token raises ArgumentException
        ''' before any database access.
        ''' </summary>
        Public Function GetProcessName(ByVal oToken As Core.SecurityToken, ByVal sProcessStepId As String) As String
            If oToken Is Nothing Then
                Throw New ArgumentException
            End If
            If CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
                Throw New System.Exception("Albezo.Workflow.ProcessTransition.ProcessStepTransitionUI.UpdateStepTransition() - User Does not have required feature!")
            End If
            Try
                ' Returns the Name of the WorkflowProcessStep row with this id, or an empty string
                ' when no row exists.
                Return WFGetProcessName(sProcessStepId)

            Catch ex As Exception
                Throw ex
            End Try
        End Function


        '=========================================================================================
        'Sub ResetDropDownList()
        'Desc:   		Sets the value to all the members in DropDownList structure
        '=========================================================================================
        Private Sub ResetDropDownList()
            ' Fresh ArrayLists are created so the three list members are never Nothing when a
            ' caller adds to them.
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
                .ParameterList = New ArrayList
                .ParameterDataTypeList = New ArrayList
                .ParameterValueList = New ArrayList
            End With
        End Sub

        '=========================================================================================
        'Sub ResetProcessStepTransition()
        'Desc:   		Sets the value to all the members in ProcessStepTransition structure
        '=========================================================================================
        Private Sub ResetProcessStepTransition()
            ' Ids start as the Guid.Empty string rather than Nothing; ResourceId is not reset here
            ' and keeps whatever the caller set.
            With structProcessTransition
                .Transitionid = Guid.Empty.ToString
                .Name = String.Empty
                .Description = String.Empty
                .FromStepId = Guid.Empty.ToString
                .ToStepId = Guid.Empty.ToString
                .WFProcessID = Guid.Empty.ToString
                .StateDefinitionID = Guid.Empty.ToString
            End With
        End Sub


        '=========================================================================================
        'Sub WFCreateProcessTransition()
        'Desc:   	Execute DAL to create new process step Transition
        '=========================================================================================
        Private Sub WFCreateProcessTransition()
            Dim sQuery As String = String.Empty
            Dim oDbAccess As DBAccess = Nothing
            Dim oParams As New ArrayList
            Try
                oDbAccess = New DBAccess()
                ' ShapeCode is fixed to 'TRP' and Deleted to 0, so each row inserted here starts
                ' active; the ? markers are filled in the order the parameters are added below, so
                ' that order must follow the column list.
                sQuery = "INSERT INTO WorkflowProcessStepTransition (TransitionId, FromStepId,ToStepId,Name,Description, ShapeCode, Deleted) " & _
                             "VALUES (?,?,?,?,?,'TRP',0)"
                With structProcessTransition
                    oParams.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(.Transitionid)))
                    oParams.Add(New CPDBParameter("@FromStepId", DbType.Guid, Utility.GetGUID(.FromStepId)))
                    oParams.Add(New CPDBParameter("@ToStepId", DbType.Guid, Utility.GetGUID(.ToStepId)))
                    oParams.Add(New CPDBParameter("@Name", DbType.String, .Name))
                    oParams.Add(New CPDBParameter("@Description", DbType.String, .Description))
                    oDbAccess.ExecuteNonQuery(sQuery, oParams, CommandType.Text, 0)
                    oParams.Clear()
                End With
            Catch ex As Exception
                ' The caught exception is kept as the inner exception and its message is copied to
                ' the new one.
                Throw New System.Exception(ex.Message, ex)
            Finally
                If oDbAccess IsNot Nothing Then
                    oDbAccess.ReleaseObjects()
                    oDbAccess = Nothing
                End If
            End Try
        End Sub

        '=========================================================================================
        'Sub WFGetStepTransition()
        'Desc:   	Execute DAL to get all the process step Transitions
        '=========================================================================================
        Private Sub WFGetStepTransition()
            Dim sQuery As New StringBuilder(500)
            Dim oParams As New ArrayList

            ' Everything except Transitionid and ResourceId is cleared first, so a lookup that
            ' finds no row leaves defaults instead of values from an earlier transition.
            With structProcessTransition
                .Name = String.Empty
                .Description = String.Empty
                .FromStepId = Guid.Empty.ToString
                .ToStepId = Guid.Empty.ToString
                .WFProcessID = Guid.Empty.ToString
                .StateDefinitionID = Guid.Empty.ToString
            End With
            ' After a reset Transitionid holds the 36-character Guid.Empty string, so this exit is
            ' taken only when a caller has set it to an empty string.
            If structProcessTransition.Transitionid.Length = 0 Then
                Exit Sub
            End If
            Try
                sQuery.Append(" SELECT	wpst.Name ")
                sQuery.Append(" 		, wpst.[Description] ")
                sQuery.Append(" 		, wpst.FromStepId ")
                sQuery.Append(" 		, wpst.ToStepId ")
                sQuery.Append(" 		, wpd.WorkflowProcessDefinitionId ")
                sQuery.Append(" 		, wpd.WorkflowStateDefinitionId ")
                sQuery.Append(" From	WorkflowProcessStepTransition wpst WITH (NOLOCK) ")
                ' The process and state definitions are reached through the from step: transition
                ' to its FromStepId step, then that step's WFProcessId to the definition row.
                sQuery.Append(" 		INNER JOIN WorkflowProcessStep wps WITH (NOLOCK) ON wps.ProcessStepId = wpst.FromStepId ")
                sQuery.Append(" 		INNER JOIN WorkflowProcessDefinition wpd WITH (NOLOCK) ON wpd.WorkflowProcessDefinitionId = wps.WFProcessId ")
                ' Soft-deleted transitions count as absent; NOLOCK reads do not wait on other
                ' sessions and may see their uncommitted rows.
                sQuery.Append(" WHERE	wpst.Deleted = 0x0 ")
                sQuery.Append(" 		AND wpst.Transitionid = @Transitionid ")
                Using oDbAccess As New DBAccess
                    oParams.Add(New CPDBParameter("@Transitionid", DbType.Guid, Utility.GetGUID(structProcessTransition.Transitionid)))
                    ' CloseConnection ties the connection to the reader, and the Using blocks
                    ' close the reader and DBAccess even when an error is thrown.
                    Using oDataReader As IDataReader = oDbAccess.ExecuteReader(sQuery.ToString(), oParams, CommandType.Text, CommandBehavior.CloseConnection, 0)
                        oParams.Clear()
                        ' Only the first row is used; the ordinals below follow the SELECT list,
                        ' from 0 for Name to 5 for WorkflowStateDefinitionId.
                        If oDataReader.Read Then
                            structProcessTransition.Name = oDataReader.GetString(0)
                            structProcessTransition.Description = oDataReader.GetString(1)
                            structProcessTransition.FromStepId = oDataReader.GetGuid(2).ToString()
                            structProcessTransition.ToStepId = oDataReader.GetGuid(3).ToString()
                            structProcessTransition.WFProcessID = oDataReader.GetGuid(4).ToString()
                            structProcessTransition.StateDefinitionID = oDataReader.GetGuid(5).ToString()
                        End If
                    End Using
                End Using
            Catch ex As Exception
                Throw New System.Exception(ex.Message, ex.InnerException)
            End Try
        End Sub
        ''' <summary>
        ''' Returns the stored FromStepId and ToStepId joined by a pipe, as in "A|B", or an empty
        ''' string when no row has this id; the query has no Deleted filter, so deleted rows also
        ''' match.
        ''' </summary>
        Private Function GetFromToStepIds(ByVal sTransitionId As String) As String
            Dim sbSQL As New StringBuilder
            Dim oDataReader As IDataReader = Nothing
            Dim oAccess As DBAccess = Nothing
            Dim oParams As New ArrayList
            Dim sFromToStepIds As String = String.Empty
            Try
                oAccess = New DBAccess
                sbSQL.Append("SELECT FromStepId, ToStepId FROM WorkflowProcessStepTransition WHERE TransitionId=? ")
                oParams.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(sTransitionId)))
                ' Runs on its own DBAccess, apart from any transaction the caller holds, and the
                ' Finally block closes the reader and releases that DBAccess.
                oDataReader = oAccess.ExecuteReader(sbSQL.ToString(), oParams, CommandType.Text, CommandBehavior.CloseConnection, 0)
                oParams.Clear()
                If oDataReader.Read Then
                    sFromToStepIds = String.Concat(oDataReader.GetValue(0).ToString, "|", oDataReader.GetValue(1).ToString)
                End If

            Catch ex As Exception
                Throw New System.Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDataReader Is Nothing Then
                    If Not oDataReader.IsClosed Then
                        oDataReader.Close()
                    End If
                    oDataReader.Dispose()
                    oDataReader = Nothing
                End If
                If Not oAccess Is Nothing Then
                    oAccess.ReleaseObjects()
                    oAccess = Nothing
                End If
            End Try
            Return sFromToStepIds
        End Function
        ''' <summary>
        ''' Soft-deletes split and join decisions that depend on the transition's stored endpoints
        ''' when the structure holds different ones, using the caller's DBAccess so the changes join
        ''' its transaction.
        ''' </summary>
        Private Sub RemoveSplitJoinDecision(ByVal sTransitionId As String, ByVal oDbAccess As DBAccess)
            Dim sbSQL As New StringBuilder
            Dim sFromStepId As String = String.Empty
            Dim sFromStepIDNoFlow As String = String.Empty
            Dim sToStepId As String = String.Empty
            Dim sToStepIdNoFlow As String = String.Empty
            Dim oParams As New ArrayList
            Try
                ' Element 0 is the stored from step and element 1 the stored to step.
                Dim sFromToStepIds As String() = GetFromToStepIds(sTransitionId).Split("|"c)
                sFromStepId = sFromToStepIds(0)
                sToStepId = sFromToStepIds(1)
                ' String.Compare with True ignores case, so the same Guid written in upper or
                ' lower case counts as unchanged.
                If String.Compare(sFromStepId, structProcessTransition.FromStepId, True) <> 0 Then
                    sbSQL.Append("Declare @NUM_OF_Records AS INTEGER ")
                    sbSQL.Append("Declare @ProcessStepId As UNIQUEIDENTIFIER ")
                    sbSQL.Append("Declare @NextStepId As UNIQUEIDENTIFIER ")
                    sbSQL.Append("Declare @Found As INTEGER ")
                    sbSQL.Append("SET @ProcessStepId=? ")
                    sbSQL.Append("SET @NextStepId=? ")
                    ' With 2 active split decisions on the old from step, one of them pointing at
                    ' the old to step, all of that step's split decisions are marked deleted. With
                    ' 3 or more, only the one whose NextStepId is the old to step is. The ELSE
                    ' pairs with this outer IF.
                    sbSQL.Append("SELECT @NUM_OF_Records=Count(1) FROM WorkflowProcessSplitDecision WHERE ProcessStepId=@ProcessStepId AND Deleted=0 ")
                    sbSQL.Append("IF @NUM_OF_Records<=2 ")
                    sbSQL.Append("BEGIN ")
                    ' @Found counts matching rows whether or not they are already marked deleted.
                    sbSQL.Append("SELECT @Found=Count(1) FROM WorkflowProcessSplitDecision WHERE ProcessStepId=@ProcessStepId and NextStepId=@NextStepId ")
                    sbSQL.Append("IF @Found!=0 ")
                    sbSQL.Append("BEGIN ")
                    sbSQL.Append("UPDATE WorkflowProcessSplitDecision SET Deleted=1 WHERE ProcessStepId=@ProcessStepId ")
                    sbSQL.Append("END ")
                    sbSQL.Append("END ")
                    sbSQL.Append("ELSE ")
                    sbSQL.Append("UPDATE WorkflowProcessSplitDecision SET Deleted=1 WHERE ProcessStepId=@ProcessStepId and NextStepId=@NextStepId ")
                    ' These values reach the batch only through the two ? markers, in the order
                    ' added: the old from step, then the old to step.
                    oParams.Add(New CPDBParameter("@ProcessStepId1", DbType.Guid, Utility.GetGUID(sFromStepId)))
                    oParams.Add(New CPDBParameter("@NextStepId1", DbType.Guid, Utility.GetGUID(sToStepId)))
                    oDbAccess.ExecuteWithTran(sbSQL.ToString(), oParams, CommandType.Text, 0)
                    oParams.Clear()
                    ' Empties the builder so the to-step batch below does not repeat these DECLARE
                    ' statements, which would fail as duplicate declarations within one batch.
                    sbSQL.Replace(sbSQL.ToString, String.Empty)

                End If
                ' Checked separately from the from-step branch, so both batches run when both
                ' endpoints change.
                If String.Compare(sToStepId, structProcessTransition.ToStepId, True) <> 0 Then
                    sbSQL.Append("Declare @NUM_OF_Records AS INTEGER ")
                    sbSQL.Append("Declare @ProcessStepId AS UniqueIdentifier ")
                    sbSQL.Append("SET @ProcessStepId=? ")
                    ' The count is taken before WFUpdateStepTransition moves this transition, so
                    ' it includes it. With 2 active transitions into the old to step, all of that
                    ' step's join decisions are marked deleted. With 3 or more, nothing changes.
                    sbSQL.Append("SELECT @NUM_OF_Records=Count(1) FROM WorkflowProcessStepTransition WHERE ToStepId=@ProcessStepId AND Deleted=0 ")
                    sbSQL.Append("IF @NUM_OF_Records <=2 ")
                    sbSQL.Append("BEGIN ")
                    sbSQL.Append("UPDATE WorkflowProcessJoinDecision SET Deleted=1 WHERE ProcessStepId=@ProcessStepId ")
                    sbSQL.Append("END ")
                    oParams.Add(New CPDBParameter("@ProcessStepId1", DbType.Guid, Utility.GetGUID(sToStepId)))
                    oDbAccess.ExecuteWithTran(sbSQL.ToString(), oParams, CommandType.Text, 0)
                    oParams.Clear()
                End If

            Catch ex As Exception
                Throw New System.Exception(ex.Message, ex.InnerException)
            End Try
        End Sub

        '=========================================================================================
        'Sub WFUpdateStepTransition()
        'Desc:   	Execute DAL to modify process step Transition details
        '=========================================================================================
        Private Sub WFUpdateStepTransition(ByVal oDbAccess As DBAccess)
            Dim sQuery As String = String.Empty
            Dim oParams As New ArrayList
            Try
                ' UpdatedOn comes from the database clock. Parameters must follow the ? markers:
                ' Name, Description, FromStepId, ToStepId and UpdatedBy, then TransitionId for the
                ' WHERE clause.
                sQuery = "update WorkflowProcessStepTransition  " & _
                            "set Name=?,Description=?, FromStepId=?,ToStepId=?, UpdatedBy=?, UpdatedOn=GetDate()  " & _
                            "where TransitionId = ? "
                With structProcessTransition
                    oParams.Add(New CPDBParameter("@Name", DbType.String, .Name))
                    oParams.Add(New CPDBParameter("@Description", DbType.String, .Description))
                    oParams.Add(New CPDBParameter("@FromStepId", DbType.Guid, Utility.GetGUID(.FromStepId)))
                    oParams.Add(New CPDBParameter("@ToStepId", DbType.Guid, Utility.GetGUID(.ToStepId)))
                    oParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structProcessTransition.ResourceId)))
                    oParams.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(.Transitionid)))
                    ' ExecuteWithTran leaves the commit or rollback to UpdateStepTransition.
                    oDbAccess.ExecuteWithTran(sQuery, oParams, CommandType.Text, 0)
                    oParams.Clear()
                End With
            Catch ex As Exception
                Throw New System.Exception(ex.Message, ex.InnerException)
            End Try
        End Sub

        '=========================================================================================
        'Function WFGetProcessName() As String
        'Desc:   	Execute DAL to get the process definition Name
        '=========================================================================================
        Private Function WFGetProcessName(ByVal sProcessStepId As String) As String
            Dim sbSql As New StringBuilder
            Dim oObject As Object
            Dim oDbAccess As DBAccess = Nothing
            Dim oParams As New ArrayList
            Dim sProcessName As String = String.Empty
            Try
                oDbAccess = New DBAccess()
                ' Reads the step's own Name column by step id, with NOLOCK so the read does not
                ' wait on writers.
                sbSql.Append("SELECT Name FROM WorkflowProcessStep  WITH (NOLOCK) WHERE ProcessStepId=?")

                oParams.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, Utility.GetGUID(sProcessStepId)))
                oObject = oDbAccess.ExecuteScalar(sbSql.ToString, oParams, CommandType.Text, 0)
                oParams.Clear()
                ' ExecuteScalar gives Nothing when no row matches, which leaves the empty string
                ' as the result.
                If Not oObject Is Nothing Then
                    sProcessName = oObject.ToString
                End If
            Catch ex As Exception
                Throw New System.Exception(ex.Message, ex.InnerException)
            Finally
                If oDbAccess IsNot Nothing Then
                    oDbAccess.ReleaseObjects()
                    oDbAccess = Nothing
                End If
            End Try
            Return sProcessName
        End Function

        '=========================================================================================
        'Function WFExistTransition() As Boolean
        'Desc:   	Execute DAL to return whether a process step Transitions exists
        '=========================================================================================
        Private Function WFExistTransition() As Boolean
            Dim sbSql As New StringBuilder
            Dim oObject As Object
            Dim oDbAccess As DBAccess = Nothing
            Dim oParams As New ArrayList
            Dim boolExistStep As Boolean = False
            Try
                oDbAccess = New DBAccess()
                ' SELECT 1 makes the scalar non-Nothing whenever at least one row matches, so the
                ' result says only whether a duplicate exists, not how many.
                sbSql.Append("SELECT 1 FROM WorkflowProcessStepTransition  WITH (NOLOCK) WHERE TransitionId!=? ")
                sbSql.Append("AND FromStepId=? ")
                sbSql.Append("AND ToStepId=? AND Deleted=0")
                With structProcessTransition
                    oParams.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(.Transitionid)))
                    oParams.Add(New CPDBParameter("@FromStepId", DbType.Guid, Utility.GetGUID(.FromStepId)))
                    oParams.Add(New CPDBParameter("@ToStepId", DbType.Guid, Utility.GetGUID(.ToStepId)))
                    oObject = oDbAccess.ExecuteScalar(sbSql.ToString, oParams, CommandType.Text, 0)
                    oParams.Clear()
                    If Not oObject Is Nothing Then
                        boolExistStep = True
                    End If
                End With

            Catch ex As Exception
                Throw New System.Exception(ex.Message, ex.InnerException)
            Finally
                If oDbAccess IsNot Nothing Then
                    oDbAccess.ReleaseObjects()
                    oDbAccess = Nothing
                End If
            End Try
            Return boolExistStep
        End Function

        '=========================================================================================
        'Function WFDeleteProcessTransition() As boolean
        'Desc:   	  	 Execute DAL to delete process step transition
        '=========================================================================================
        Private Function WFDeleteProcessTransition() As Boolean
            Dim sbSQL As New StringBuilder
            Dim boolTransitionDeleted As Boolean
            Dim oDBAccess As DBAccess = Nothing
            Dim oParams As New ArrayList
            Try
                oDBAccess = New DBAccess
                ' Soft delete: the row stays with Deleted=1 and a new update stamp; the Deleted=0
                ' condition makes a repeated call affect 0 rows and return False.
                sbSQL.Append("UPDATE WorkflowProcessStepTransition SET Deleted=1, UpdatedBy=?, UpdatedOn=GetDate() WHERE TransitionId=? and Deleted=0")
                oParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structProcessTransition.ResourceId)))
                ' The parameter name plays no part in binding; this value fills the second ?, the
                ' TransitionId.
                oParams.Add(New CPDBParameter("@WorkflowProcessDefinitionId", DbType.Guid, Utility.GetGUID(structProcessTransition.Transitionid)))
                Dim iRowsAffected As Integer = oDBAccess.ExecuteNonQuery(sbSQL.ToString, oParams, CommandType.Text, 0)
                oParams.Clear()
                If iRowsAffected > 0 Then
                    boolTransitionDeleted = True
                Else
                    boolTransitionDeleted = False
                End If

                'remove the split decision step if exists
                sbSQL = New StringBuilder
                ' Runs after the transition was marked deleted. The subquery does not filter on
                ' the transition's Deleted flag, so it still finds the row and its endpoints.
                ' Split decisions whose ProcessStepId and NextStepId equal the transition's from
                ' and to steps are then marked deleted.
                sbSQL.Append("update WorkflowProcessSplitDecision SET Deleted=1 ")
                sbSQL.Append("where DecisionId in ")
                sbSQL.Append("(select distinct wpsd2.DecisionId ")
                sbSQL.Append("from WorkflowProcessStepTransition wpst ")
                sbSQL.Append("inner join WorkflowProcessSplitDecision wpsd2 on wpst.FromStepId = wpsd2.ProcessStepId and wpst.ToStepId = wpsd2.NextStepId ")
                sbSQL.Append("where wpst.transitionId = ? ")
                sbSQL.Append("and wpsd2.deleted = 0) ")
                oParams.Add(New CPDBParameter("@Transitionid", DbType.Guid, Utility.GetGUID(structProcessTransition.Transitionid)))
                oDBAccess.ExecuteNonQuery(sbSQL.ToString(), oParams, CommandType.Text, 0)
                oParams.Clear()


            Catch ex As Exception
                Throw New System.Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
            ' The result reflects only the transition update; how many split decisions changed has
            ' no effect on it.
            Return boolTransitionDeleted
        End Function

    End Class

End Namespace
