' Resolves the SDR participant of a workflow step instance to a concrete resource id and assigns
' it to the step. When nothing resolves, it instead revives the step for automatic approval. It
' also runs a step's decision stored procedure and lists a process's open steps.
' AssignSystemDefinedResource drives resolution: it reads the step's previous step and participant
' code, then calls one of the two GetSDRValue overloads, which read participant definitions and
' run lookup SQL stored in the database; their results come back as id strings compared against
' NULL_ID and MULTIPLE_RESOURCE. Each method that queries directly builds its own DBAccess from
' the shared sConnString and sProviderString and uses iCommandTimeOut. Outcomes are exchanged with
' callers through structProcessStepInstance, whose bAutoApprove, RemainingStepIds and
' StoredProcedureReturnValue fields are read or written here.
Imports Albezo.CommonServices.Extensions
Imports System.Text
Imports Albezo.CommonServices.DataAccess
Imports System.Xml.XPath
Imports System.Web.Hosting
Imports System.Web.Script.Serialization
Namespace Workflow.Instance
Partial Public Class ProcessStep

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Finds Email Addresses for the SDR and the delegate of the SDR.
    ''' </summary>
    ''' 
    ''' <returns>Dataset .</returns>
    ''' 
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function FindSTDDelegates(ByVal oDataRow As DataRow) As DataSet

        ' Builds a one-table DataSet of distinct email addresses, adding one address per code
        ' returned by GetSDRCodes for the definition row's ParticipantId and Entity.
        Dim objDataSet As New DataSet
        Dim objSDR As New DataTable
        Dim objEmail As New DataTable
        Dim objDelegates As New DataTable
        Dim objDataRow As DataRow
        Dim objColArray(0) As DataColumn
        Dim objDataColumn As New DataColumn
        Dim objDataSet1 As New DataSet

        Try
            objDataColumn.DataType = System.Type.GetType("System.String")
            objDataColumn.ColumnName = "EmailAddress"

            objEmail.Columns.Add(objDataColumn)
            objColArray(0) = objEmail.Columns("EmailAddress")
            ' Making EmailAddress the primary key is what lets Rows.Contains below reject an
            ' address already collected, so two codes resolving to the same address produce a
            ' single row.
            objEmail.PrimaryKey = objColArray
            objEmail.TableName = "Table"
            ' The table is later reached as Tables(0), so it must be the first and only table
            ' added to objDataSet.
            objDataSet.Tables.Add(objEmail)
            'to get the STD of the SDR for each row of the STD's definition.

            objSDR = GetSDRCodes(oDataRow("ParticipantId"), oDataRow("Entity"))
            'C.20118.Start -For the STD of each of the SDR get the email address and the email address of its delegate
            For Each objDataRow In objSDR.Rows
                ' Each code row's first column is resolved together with the definition row; only
                ' the first value of the first returned table is used, and an empty first table
                ' adds nothing for that code.
                objDataSet1 = GetSDRValue(oDataRow, objDataRow.Item(0).ToString)
                ' Contains searches the key column, and with the DataTable default of
                ' CaseSensitive False, addresses differing only in letter case count as
                ' duplicates.
                If objDataSet1.Tables(0).Rows.Count > 0 AndAlso Not objEmail.Rows.Contains(objDataSet1.Tables(0).Rows(0).Item(0)) Then
                    Dim objDataRow1 As DataRow = objDataSet.Tables(0).NewRow
                    objDataRow1("EmailAddress") = objDataSet1.Tables(0).Rows(0).Item(0)
                    objDataSet.Tables(0).Rows.Add(objDataRow1)
                End If
            Next
            'C.20118.End
            Return objDataSet
        Catch ex As Exception

            ' Failures are rewrapped as a plain Exception carrying the original message and inner
            ' exception, so callers see Exception rather than the original type.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If objDataSet IsNot Nothing Then
                objDataSet.Dispose()
                objDataSet = Nothing
            End If

        End Try
    End Function

    ''' <summary>
    ''' Resolves the step's SDR and assigns the resulting resource, returning True when a resource
    ''' id or MULTIPLE_RESOURCE came back. Otherwise it revives the step, skips and completes the
    ''' remaining steps, sets the default status and returns False.
    ''' </summary>
    Private Function AssignSystemDefinedResource(ByVal oToken As Core.SecurityToken, ByVal sStepInstanceId As String) As Boolean

        Dim sbSQL As New System.Text.StringBuilder
        Dim oReturnVal As Object
        Dim oReader As IDataReader = Nothing
        Dim sResourceId As String = String.Empty
        Dim Log As ProcessInstance.ProcessLog = Nothing
        Dim alSkipSteps As ArrayList = New ArrayList
        Dim isLoop As Boolean = False
        Dim oDBAccess As DBAccess = Nothing
        Dim colParams As ArrayList = New ArrayList
        Dim bResponse As Boolean = False
        Dim iAffectedRows As Integer

        Try
            ' An empty connection string selects the parameterless DBAccess and ProcessLog
            ' constructors; otherwise both use this instance's connection and provider strings.
            If String.Compare(sConnString, String.Empty) = 0 Then
                oDBAccess = New DBAccess()
            Else
                oDBAccess = New DBAccess(sConnString, sProviderString)
            End If

            If sConnString = String.Empty Then
                Log = New ProcessInstance.ProcessLog()
            Else
                Log = New ProcessInstance.ProcessLog(sConnString, sProviderString)
            End If

            'Get the Previous step Id for the queried step
            sbSQL.Append("SELECT PreviousStepId, ParticipantCode FROM WorkflowProcessStepInstance WHERE ProcessStepInstanceId=?")
            ' Parameters are added in the order their ? markers appear, and colParams is cleared
            ' after every call so the same list serves the next statement.
            colParams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, CommonServices.Utility.GetGUID(sStepInstanceId)))

            ' CloseConnection ties the connection's lifetime to the reader, which is closed below
            ' before oDBAccess runs any further statement.
            oReader = oDBAccess.ExecuteReader(sbSQL.ToString, colParams, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
            colParams.Clear()

            ' A missing row takes the same path as a previous step equal to NULL_ID: the one-id
            ' GetSDRValue resolves from the process's entity rather than from whoever acted on a
            ' previous step.
            If oReader.Read Then

                'Ensure Previous Step ID is not 0's

                If String.Compare(oReader.GetValue(0).ToString, NULL_ID, True) = 0 Then
                    '#Issue 22402 (Start)
                    ' Do not call GetResource function with the parameters PreviousStepId = 0 , PArticipantCode = blank.
                    'We would look for first step in the routing then, which may not always be the step we are looking for.
                    sResourceId = GetSDRValue(sStepInstanceId, "")
                    '#Issue 22402 (End)

                Else
                    ' With a real previous step, the user who updated that step in this process is
                    ' fed into the participant's lookup statement to find the resource.
                    sResourceId = GetSDRValue(sStepInstanceId, oReader.GetValue(0).ToString(), oReader.GetString(1))
                End If
            Else
                '#Issue 22402 (Start)
                ' Do not call GetResource function with the parameters PreviousStepId = 0 , PArticipantCode = blank.
                'We would look for first step in the routing then, which may not always be the step we are looking for.
                sResourceId = GetSDRValue(sStepInstanceId, "")
                '#Issue 22402 (End)
            End If

            ' Closing the reader and releasing oDBAccess here lets the same DBAccess run the
            ' UPDATE statements below; the Finally block handles only what is still open.
            If oReader IsNot Nothing Then
                If Not oReader.IsClosed Then
                    oReader.Close()
                End If
                oReader.Dispose()
                oReader = Nothing
            End If
            If oDBAccess IsNot Nothing Then oDBAccess.ReleaseObjects()

            ' Any result other than NULL_ID, compared case-insensitively, counts as resolved, and
            ' this includes MULTIPLE_RESOURCE.
            If String.Compare(sResourceId, NULL_ID, True) <> 0 Then

                'Issue # 14878 (Start)
                If String.Compare(sResourceId, MULTIPLE_RESOURCE) = 0 Then
                    ' With multiple resources no UPDATE runs, so the step keeps its current
                    ' participant and only auto-approval is turned off.
                    structProcessStepInstance.bAutoApprove = False

                Else

                    ' Replacing the builder's whole text with an empty string clears it, so the
                    ' next Append starts a fresh statement.
                    sbSQL.Replace(sbSQL.ToString, String.Empty)

                    ' The step is reassigned to the resolved id with type
                    ' PARTICIPANT_TYPE_RESOURCE and its participant code blanked, so it no longer
                    ' carries the SDR participant code.
                    sbSQL.Append("UPDATE WorkflowProcessStepInstance SET ParticipantId=?, ParticipantType=?, ParticipantCode=? WHERE ProcessStepInstanceId=?")
                    colParams.Add(New CPDBParameter("@ParticipantId", DbType.Guid, CommonServices.Utility.GetGUID(sResourceId)))
                    colParams.Add(New CPDBParameter("@ParticipantType", DbType.String, PARTICIPANT_TYPE_RESOURCE))
                    colParams.Add(New CPDBParameter("@ParticipantCode", DbType.String, String.Empty))
                    colParams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, CommonServices.Utility.GetGUID(sStepInstanceId)))

                    oDBAccess.ExecuteNonQuery(sbSQL.ToString, colParams, CommandType.Text, iCommandTimeOut)
                    colParams.Clear()
                    structProcessStepInstance.bAutoApprove = False

                End If
                'Issue # 14878 (End)

                bResponse = True

            Else

                'Two scenarios
                'Looped Back, so need to revive
                'Path after the rejection.

                'Looped Back Check
                isLoop = IsLoopBack(sStepInstanceId)

                ' IsLoopBack has already been evaluated before this UPDATE rewrites the row. The
                ' step is made active and not completed, with blank status and stored-procedure
                ' result and StartTime reset to the server's current time.
                sbSQL.Replace(sbSQL.ToString, String.Empty)
                sbSQL.Append("UPDATE WorkflowProcessStepInstance SET Active=0x1, Completed=0x0, StepStatus='', StartTime=GetDate(),StoredProcedureResult='' WHERE ProcessStepInstanceId=?")
                colParams.Add(New CPDBParameter("@ProcessStepInstanceID", DbType.Guid, CommonServices.Utility.GetGUID(sStepInstanceId)))

                iAffectedRows = oDBAccess.ExecuteNonQuery(sbSQL.ToString, colParams, CommandType.Text, iCommandTimeOut)
                colParams.Clear()
                ' The follow-up work runs only when the step row was updated; zero affected rows
                ' leaves bAutoApprove untouched and the method still returns False.
                If iAffectedRows > 0 Then
                    'Do the steps
                    Log.WFCreateSetActiveLog(oToken, sStepInstanceId)

                    'Mark all the Remaining steps as Skipped
                    alSkipSteps = getSkipStep(structProcessStepInstance.RemainingStepIds)

                    ' The ids that getSkipStep returns from RemainingStepIds are marked skipped,
                    ' and the same list is logged right after.
                    MarkStepsAsSkipped(alSkipSteps)

                    Log.WFCreateSetSkipLog(oToken, alSkipSteps)

                    '#Issue #22413 - Added this function call.
                    '27.26.01 - To Mark Remaining steps Completed
                    MarkStepsAsCompleted(structProcessStepInstance.RemainingStepIds)

                    ' Only a loop-back revival resets this step's descendants to not complete.
                    If isLoop Then
                        MarkDescendantsNotComplete(sStepInstanceId)
                    End If

                    'Also find out the default status
                    sbSQL.Replace(sbSQL.ToString, String.Empty)
                    ' Looks up the state code flagged DefaultStatus whose SHAPECODE equals this
                    ' step's StepType, read through a subquery on the same step instance.
                    sbSQL.Append("Select CODE FROM WorkflowProcessStepState  WITH (NOLOCK) WHERE DefaultStatus=0x1 and SHAPECODE=")
                    sbSQL.Append("(SELECT StepType FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceID=?)")

                    colParams.Add(New CPDBParameter("@ProcessStepInstanceID", DbType.Guid, CommonServices.Utility.GetGUID(sStepInstanceId)))

                    oReturnVal = oDBAccess.ExecuteScalar(sbSQL.ToString, colParams, CommandType.Text, iCommandTimeOut)
                    colParams.Clear()

                    ' A Nothing scalar means no default state was found, so neither the status nor
                    ' bAutoApprove changes.
                    If Not oReturnVal Is Nothing Then

                        sbSQL.Replace(sbSQL.ToString, String.Empty)
                        sbSQL.Append("UPDATE WorkflowProcessStepInstance SET StepStatus=?, UpdatedOn=GetDate() WHERE ProcessStepInstanceId=?")

                        colParams.Add(New CPDBParameter("@StepStatus", DbType.String, oReturnVal.ToString))
                        colParams.Add(New CPDBParameter("@ProcessStepInstanceID", DbType.Guid, CommonServices.Utility.GetGUID(sStepInstanceId)))

                        iAffectedRows = oDBAccess.ExecuteNonQuery(sbSQL.ToString, colParams, CommandType.Text, iCommandTimeOut)
                        colParams.Clear()

                        If iAffectedRows > 0 Then
                            ' The status-change log entry is written only when the update touched
                            ' a row.
                            Log.WFCreateChangeStepStatusLog(oToken, oReturnVal.ToString, sStepInstanceId)
                        End If
                        ' bAutoApprove becomes True whenever a default status was found, even when
                        ' the status update itself affected no rows.
                        structProcessStepInstance.bAutoApprove = True
                    End If
                End If
                ' Every path through this Else branch returns False, telling the caller no
                ' resource was assigned.
                bResponse = False 'Auto approve happens
            End If

            Return bResponse

        Catch ex As Exception

            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            ' Cleanup repeats here so an exception raised before the early close still closes the
            ' reader and releases DBAccess.
            If oReader IsNot Nothing Then
                If Not oReader.IsClosed Then
                    oReader.Close()
                End If
                oReader.Dispose()
                oReader = Nothing
            End If
            If oDBAccess IsNot Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If

        End Try
    End Function

    ''' <summary>
    ''' Checks whether the Step is a System Defined Resource Step or not.
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Private Function IsSystemDefinedResource(ByVal sStepInstanceId As String) As Boolean

        Dim sbSQL As New System.Text.StringBuilder
        Dim oReturnVal As Object = Nothing
        Dim oDBAccess As DBAccess = Nothing
        Dim colParams As ArrayList = New ArrayList
        Dim bIsSDR As Boolean = False

        Try
            If String.Compare(sConnString, String.Empty) = 0 Then
                oDBAccess = New DBAccess()
            Else
                oDBAccess = New DBAccess(sConnString, sProviderString)
            End If

            'See if the step is SDR Step
            sbSQL.Append("SELECT 1 FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=? ")
            sbSQL.Append(" and ParticipantType=?")

            colParams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, CommonServices.Utility.GetGUID(sStepInstanceId)))
            colParams.Add(New CPDBParameter("@ParticipantType", DbType.String, "SDR"))

            ' Any non-Nothing scalar counts as an SDR step; the selected constant 1 only marks
            ' that a matching row with ParticipantType "SDR" exists.
            oReturnVal = oDBAccess.ExecuteScalar(sbSQL.ToString, colParams, CommandType.Text, iCommandTimeOut)
            colParams.Clear()

            If Not oReturnVal Is Nothing Then
                bIsSDR = True
            Else
                bIsSDR = False
            End If

            Return bIsSDR

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If oDBAccess IsNot Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' This functions fetches the LookUpstatment for the SDR from the Participant table.
    ''' </summary>
    ''' <param name="sEntity"></param>
    ''' <param name="EntityId"></param>
    ''' <param name="sCode"></param>
    ''' <returns>DataRow</returns>
    ''' <remarks></remarks>
    Private Function GetSDRDefinition(ByVal sEntity As String, ByVal EntityId As Guid, ByVal sCode As String) As DataRow

        Dim sSQL As String = String.Empty
        Dim ds As New DataSet
        Dim oDBAccess As DBAccess = Nothing
        Dim colParams As ArrayList = New ArrayList

        Try

            If String.Compare(sConnString, String.Empty) = 0 Then
                oDBAccess = New DBAccess()
            Else
                oDBAccess = New DBAccess(sConnString, sProviderString)
            End If

            ' Joins the participant definition (table and field names), the participant's lookup
            ' statement and the entity's search column for one entity and code, excluding deleted
            ' definitions.
            sSQL = "select d.TableName,d.FieldName,d.FieldName2,p.LookUpStatement,e.SearchId from WorkflowParticipantsDefinition d  WITH (NOLOCK) " & _
                       "join WorkflowParticipants p  WITH (NOLOCK) on p.Code=d.ParticipantCode join WorkflowEntity e  WITH (NOLOCK) on e.Entity=d.Entity where d.Entity=? and d.deleted=0x0 " & _
                       "and p.Code=?"

            colParams.Add(New CPDBParameter("@Entity", DbType.String, sEntity))
            colParams.Add(New CPDBParameter("@Code", DbType.String, sCode))

            ds = oDBAccess.ExecuteDataSet(sSQL, colParams, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
            colParams.Clear()

        Catch ex As Exception

            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If oDBAccess IsNot Nothing Then
                oDBAccess.ReleaseObjects()

                oDBAccess = Nothing

            End If
        End Try

        ' Rows(0) sits outside the Try, so a query returning no definition raises
        ' IndexOutOfRangeException directly instead of the rewrapped Exception.
        Return ds.Tables(0).Rows(0)
    End Function

    ''' <summary>
    ''' This Function fetches the Lookupstatement for the SDR , along with its Delegates.
    ''' </summary>
    ''' <param name="sEntity">
    ''' EntityName
    ''' </param>
    ''' <param name="sCode">
    ''' Participant Code
    ''' </param>
    ''' <returns>
    ''' Datarow with SDR participant definition, along with its Delegates.
    ''' </returns>
    ''' <remarks></remarks>
    Private Function GetSDRDefinition(ByVal sEntity As String, ByVal sCode As String) As DataRow

        Dim sbSQL As New StringBuilder
        Dim ds As New DataSet
        Dim oDBAccess As DBAccess = Nothing
        Dim colParams As ArrayList = New ArrayList

        Try

            If String.Compare(sConnString, String.Empty) = 0 Then
                oDBAccess = New DBAccess()
            Else
                oDBAccess = New DBAccess(sConnString, sProviderString)
            End If

            ' Same join as the three-argument overload plus p.SingleResolve, which the one-id
            ' GetSDRValue reads to choose between a single resource and MULTIPLE_RESOURCE.
            sbSQL.Append("select d.TableName,d.FieldName,d.FieldName2,p.LookUpStatement,e.SearchId, p.SingleResolve ")
            sbSQL.Append("from WorkflowParticipantsDefinition d  WITH (NOLOCK) ")
            sbSQL.Append("INNER JOIN WorkflowParticipants p  WITH (NOLOCK) on p.Code=d.ParticipantCode ")
            sbSQL.Append("inner join WorkflowEntity e  WITH (NOLOCK) on e.Entity=d.Entity ")
            sbSQL.Append("where d.Entity=? and d.deleted=0x0 and p.Code=?")

            colParams.Add(New CPDBParameter("@Entity", DbType.String, sEntity))
            colParams.Add(New CPDBParameter("@Code", DbType.String, sCode))

            ds = oDBAccess.ExecuteDataSet(sbSQL.ToString, colParams, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
            colParams.Clear()

        Catch ex As Exception

            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If oDBAccess IsNot Nothing Then
                oDBAccess.ReleaseObjects()

                oDBAccess = Nothing

            End If
        End Try

        ' With several matching definitions only the first row returned is used; with none,
        ' Rows(0) throws outside the Try.
        Return ds.Tables(0).Rows(0)

    End Function
    ''' <summary>
    ''' Retrieves the SDR ID based on the participant code and the PreviousStepId
    ''' </summary>
    ''' <param name="sStepInstanceId">Current Step Instance for which the lookup has to be done</param>
    ''' <param name="sPreviousStepId">This is the Previous PreviousStepId for the current step instance</param>
    ''' <param name="sParticipantCode">This is the Partcicipant Code as specified in the WorkflowParticipant tbl</param>
    ''' <returns>String - ResourceID</returns>
    ''' <remarks></remarks>
    Private Function GetSDRValue(ByVal sStepInstanceId As String, ByVal sPreviousStepId As String, ByVal sParticipantCode As String, Optional ByVal sQry As String = "") As String

        ' Resolves in three scalar steps: the user who updated the previous step in this process,
        ' the participant's stored lookup statement, then that statement run with the user as
        ' @ResourceId. A Nothing result at any step yields NULL_ID.
        Dim sbSQL As New System.Text.StringBuilder
        Dim oReturnVal As Object
        Dim sResourceId As String = String.Empty
        Dim oDBAccess As DBAccess = Nothing
        Dim colParams As ArrayList = New ArrayList
        Dim sSdrResourceId As String = String.Empty

        Try
            If String.Compare(sConnString, String.Empty) = 0 Then
                oDBAccess = New DBAccess()
            Else
                oDBAccess = New DBAccess(sConnString, sProviderString)
            End If

            ' A caller-supplied sQry replaces the default SQL but still receives the same two
            ' parameters, previous step id first and step instance id second.
            If sQry.Length = 0 Then
                sbSQL.Append("SELECT UpdatedBy FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepId=? ")
                sbSQL.Append("AND WFProcessId=(SELECT WFProcessId FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?)")
            Else
                sbSQL.Append(sQry.ToString())
            End If

            colParams.Add(New CPDBParameter("@ProcessStepId", DbType.Guid, CommonServices.Utility.GetGUID(sPreviousStepId)))
            colParams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, CommonServices.Utility.GetGUID(sStepInstanceId)))

            oReturnVal = oDBAccess.ExecuteScalar(sbSQL.ToString, colParams, CommandType.Text, iCommandTimeOut)
            colParams.Clear()

            If oReturnVal IsNot Nothing Then
                sResourceId = oReturnVal.ToString

                sbSQL.Replace(sbSQL.ToString, String.Empty)
                sbSQL.Append("SELECT LookupStatement FROM WorkflowParticipants  WITH (NOLOCK) WHERE Code=?")

                colParams.Add(New CPDBParameter("@Code", DbType.String, sParticipantCode))

                oReturnVal = oDBAccess.ExecuteScalar(sbSQL.ToString, colParams, CommandType.Text, iCommandTimeOut)
                colParams.Clear()

                If oReturnVal IsNot Nothing Then
                    sbSQL.Replace(sbSQL.ToString, String.Empty)
                    ' The lookup statement read from WorkflowParticipants is executed as stored,
                    ' with the single parameter @ResourceId set to the resolved user id.
                    sbSQL.Append(oReturnVal.ToString)

                    colParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, CommonServices.Utility.GetGUID(sResourceId)))
                    oReturnVal = oDBAccess.ExecuteScalar(sbSQL.ToString, colParams, CommandType.Text, iCommandTimeOut)
                    colParams.Clear()

                    If oReturnVal IsNot Nothing Then
                        ' Example: previous step updated by user U and the lookup returns V for U,
                        ' so V's string is returned; if the lookup yields Nothing, NULL_ID is
                        ' returned.
                        sSdrResourceId = oReturnVal.ToString
                    Else
                        sSdrResourceId = NULL_ID
                    End If
                Else
                    sSdrResourceId = NULL_ID
                End If
            Else
                sSdrResourceId = NULL_ID
            End If

            Return sSdrResourceId
        Catch ex As Exception

            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If oDBAccess IsNot Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Resolves the SDR resource id of the step instance from its participant definition.
    ''' </summary>
    ''' <param name="sStepInstanceId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetSDRValue(ByVal sStepInstanceId As String, Optional ByVal sQry As String = "") As String

        ' Resolves from the process entity: it reads the entity and participant code, fetches the
        ' participant definition, reads the entity's row from the definition's table, and feeds
        ' the id found there to the lookup statement.
        Dim sbSQL As New System.Text.StringBuilder
        Dim oReaderTable As IDataReader = Nothing
        Dim sParamData As String = String.Empty
        Dim dsLookupResult As New DataSet
        Dim dsData As New DataSet
        Dim bResourceLookUp As Boolean = False
        Dim oDataRow As DataRow
        Dim oDBAccess As DBAccess = Nothing
        Dim colParams As ArrayList = New ArrayList
        Dim strEntityId, strEntityName, strPartcipantCode As String
        Dim strForSearchColumn As String = String.Empty
        Dim gReturnValue As Guid = Guid.Empty

        Try

            If String.Compare(sConnString, String.Empty) = 0 Then
                oDBAccess = New DBAccess()
            Else
                oDBAccess = New DBAccess(sConnString, sProviderString)
            End If


            ' A custom sQry takes the step instance id as its only parameter and must return
            ' entity id, entity name and participant code in columns 0, 1 and 2; GetString needs
            ' non-null text in columns 1 and 2.
            If sQry.Length = 0 Then
                sbSQL.Append("SELECT wpd.EntityId, wpd.Entity, wps.ParticipantCode FROM WorkflowProcessStepInstance wps  WITH (NOLOCK) JOIN ")
                sbSQL.Append("WorkflowProcessInstance wpd  WITH (NOLOCK) ON wps.WFProcessId=wpd.WFProcessId ")
                sbSQL.Append("WHERE wps.ProcessStepInstanceId=?")
            Else
                sbSQL.Append(sQry.ToString)
            End If

            colParams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, CommonServices.Utility.GetGUID(sStepInstanceId)))
            oReaderTable = oDBAccess.ExecuteReader(sbSQL.ToString, colParams, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
            colParams.Clear()

            If oReaderTable.Read Then

                strEntityName = oReaderTable.GetString(1)
                strEntityId = oReaderTable.GetValue(0).ToString
                strPartcipantCode = oReaderTable.GetString(2)
                ' The reader is closed and DBAccess released before GetSDRDefinition opens its own
                ' connection and before oDBAccess is reused for the lookups below.
                If oReaderTable IsNot Nothing Then
                    If Not oReaderTable.IsClosed Then
                        oReaderTable.Close()
                    End If
                    oReaderTable.Dispose()
                    oReaderTable = Nothing
                End If

                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                End If

                sbSQL.Replace(sbSQL.ToString, String.Empty)
                oDataRow = GetSDRDefinition(strEntityName, strPartcipantCode)

                ' Issue# 22576 - Entity ID is resolved to SDR, not the table ID
                'When the participant does not resolve to a single record, treat it as multiple resources.
                If oDataRow("SingleResolve") = False Then
                    ' Returning here skips every lookup; AssignSystemDefinedResource then leaves
                    ' the step's participant as it is and turns auto-approval off.
                    Return MULTIPLE_RESOURCE
                End If

                ' The lookup statement is run later with @Id set to a value taken from the
                ' entity's row.
                sParamData = oDataRow("LookUpStatement")

                ' Example: FieldName F1, FieldName2 F2, TableName T and SearchId S build "select
                ' F1,F2 from T where S=?" with the process EntityId as parameter; a null
                ' FieldName2 gives "select F1 from T where S=?" and no retry.
                sbSQL.Append("select " & oDataRow("FieldName"))

                ' bResourceLookUp records that a second column was selected, which enables the
                ' retry below.
                If oDataRow("FieldName2").GetType IsNot GetType(DBNull) Then

                    sbSQL.Append("," & oDataRow("FieldName2"))
                    bResourceLookUp = True

                End If

                sbSQL.Append(" from " & oDataRow("TableName") & " where " & oDataRow("SearchId") & "=?")
                colParams.Add(New CPDBParameter("@EntityId", DbType.Guid, CommonServices.Utility.GetGUID(strEntityId)))

                dsLookupResult = oDBAccess.ExecuteDataSet(sbSQL.ToString, colParams, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
                colParams.Clear()

                ' No row for the entity in the definition's table resolves to NULL_ID.
                If dsLookupResult.Tables(0).Rows.Count > 0 Then

                    ' Only the first matching entity row is used, and its first column becomes
                    ' @Id.
                    colParams.Add(New CPDBParameter("@Id", DbType.Guid, dsLookupResult.Tables(0).Rows(0).Item(0)))

                    dsData = oDBAccess.ExecuteDataSet(sParamData, colParams, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
                    colParams.Clear()
                    'TFS Bug # 20493 - If nothing resolves from the first lookup value, retry with the second value.
                    If dsData.Tables(0).Rows.Count = 0 And bResourceLookUp = True Then

                        ' A new DataSet replaces the empty result so the retry's rows are again
                        ' read from Tables(0).
                        dsData.Clear()
                        dsData.Dispose()

                        dsData = New DataSet

                        ' The retry passes the second selected column, FieldName2, of the same
                        ' entity row.
                        colParams.Add(New CPDBParameter("@Id", DbType.Guid, dsLookupResult.Tables(0).Rows(0).Item(1)))

                        dsData = oDBAccess.ExecuteDataSet(sParamData, colParams, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
                        colParams.Clear()
                    End If
                    '#End

                    If dsData.Tables(0).Rows.Count > 0 Then

                        ' A null first column maps to NULL_ID; any other value must be a Guid, or
                        ' the cast throws and is rewrapped below.
                        If dsData.Tables(0).Rows(0).Item(0) Is DBNull.Value Then
                            Return NULL_ID
                        End If

                        gReturnValue = CType(dsData.Tables(0).Rows(0).Item(0), Guid)
                    End If

                    ' When the lookup returned no rows at all, gReturnValue still holds Guid.Empty
                    ' and its string form is returned.
                    Return gReturnValue.ToString
                Else
                    Return NULL_ID
                End If
            Else
                Return NULL_ID
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            ' The early close above set the reader to Nothing, so this cleanup only acts when an
            ' exception or an early path left it open.
            If oReaderTable IsNot Nothing Then
                If Not oReaderTable.IsClosed Then
                    oReaderTable.Close()
                End If
                oReaderTable.Dispose()
                oReaderTable = Nothing
            End If

            If dsLookupResult IsNot Nothing Then
                dsLookupResult.Dispose()
                dsLookupResult = Nothing
            End If

            If dsData IsNot Nothing Then
                dsData.Dispose()
                dsData = Nothing
            End If


            If oDBAccess IsNot Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If

        End Try

    End Function

    '	Need to have the same signature as the CP-Workflow Engine.

    Private Function ExecuteStoredProcedure(ByVal sStepInstanceId As String) As Boolean

        ' Runs the stored procedure named by the step's split DecisionType, passing the process
        ' entity and the step id, and stores its output in StoredProcedureReturnValue. It returns
        ' False when the entity or decision type is missing and True after a run.
        Dim sbSQL As New System.Text.StringBuilder
        Dim oReaderTable As IDataReader = Nothing
        Dim strEntityName, strEntityId, strResult As String
        Dim strDecisionType As String = String.Empty
        Dim strForSearchColumn As String = String.Empty

        Dim oReturnVal As Object
        Dim oDBAccess As DBAccess = Nothing
        Dim colParams As ArrayList = New ArrayList
        Dim hash As Hashtable

        Try

            If String.Compare(sConnString, String.Empty) = 0 Then
                oDBAccess = New DBAccess()
            Else
                oDBAccess = New DBAccess(sConnString, sProviderString)
            End If

            'Issue # 17486 - Initialize property to BLANK before SP call
            structProcessStepInstance.StoredProcedureReturnValue = String.Empty

            sbSQL.Append("SELECT EntityId, Entity FROM WorkflowProcessInstance  WITH (NOLOCK) WHERE WFProcessId = (")
            sbSQL.Append("SELECT WFProcessId FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?)")

            colParams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, CommonServices.Utility.GetGUID(sStepInstanceId)))

            oReaderTable = oDBAccess.ExecuteReader(sbSQL.ToString, colParams, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
            colParams.Clear()

            ' No process row for the step means no procedure runs, and the return value blanked
            ' above stays empty.
            If oReaderTable.Read Then
                strEntityId = oReaderTable.GetValue(0).ToString
                strEntityName = oReaderTable.GetString(1)
            Else
                Return False
            End If

            If oReaderTable IsNot Nothing Then

                If Not oReaderTable.IsClosed Then
                    oReaderTable.Close()
                End If

                oReaderTable.Dispose()
                oReaderTable = Nothing

            End If

            If oDBAccess IsNot Nothing Then oDBAccess.ReleaseObjects()

            '18.09.01
            sbSQL.Replace(sbSQL.ToString, String.Empty)
            ' DecisionType supplies the stored procedure name used below; a step without a
            ' split-instance row returns False.
            sbSQL.Append("SELECT DecisionType FROM WorkflowProcessSplitInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?")
            colParams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, CommonServices.Utility.GetGUID(sStepInstanceId)))

            oReturnVal = oDBAccess.ExecuteScalar(sbSQL.ToString, colParams, CommandType.Text, iCommandTimeOut)
            colParams.Clear()
            If oReturnVal IsNot Nothing Then
                strDecisionType = oReturnVal.ToString()
            Else
                Return False
            End If


            colParams.Add(New CPDBParameter("@EntityId", DbType.Guid, CommonServices.Utility.GetGUID(strEntityId)))
            colParams.Add(New CPDBParameter("@Entity", DbType.String, strEntityName))
            colParams.Add(New CPDBParameter("@StepId", DbType.Guid, CommonServices.Utility.GetGUID(sStepInstanceId)))
            ' @strOutput is an output parameter of up to 255 characters, read back from the
            ' Hashtable by the same name.
            colParams.Add(New CPDBParameter("@strOutput", DbType.String, ParameterDirection.Output, 255))
            hash = oDBAccess.ExecuteSPWithOutputValue(strDecisionType, colParams, CommandType.StoredProcedure, iCommandTimeOut)

            ' TrimEnd drops trailing spaces, so an output of "Yes   " is stored as "Yes".
            structProcessStepInstance.StoredProcedureReturnValue = hash("@strOutput").ToString.TrimEnd()

        Catch ex As Exception

            Throw New Exception(ex.Message, ex.InnerException)
        Finally


            If oDBAccess IsNot Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If

        End Try

        ' True is reached only after the procedure has run; failures throw instead of returning.
        Return True
    End Function

    Private Function GetInCompleteSteps(ByVal sProcessInstanceId As String) As ArrayList

        Dim alInCompleteSteps As New ArrayList
        Dim sSQL As String = String.Empty
        Dim oReader As IDataReader = Nothing
        Dim oDBAccess As DBAccess = Nothing
        Dim colParams As ArrayList = New ArrayList

        Try

            If String.Compare(sConnString, String.Empty) = 0 Then
                oDBAccess = New DBAccess()
            Else
                oDBAccess = New DBAccess(sConnString, sProviderString)
            End If

            'Issue# 33318 (Start)
            'Need the incomplete steps, and the completed steps with Active=1,
            'which are the ones that have been revived.
            sSQL = "SELECT ProcessStepInstanceId FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE WFProcessId=? and (Completed=0x0 or (Completed=0x1 and Active=0x1 ))"

            ' The process instance id is the only parameter, so every step of that process is
            ' considered.
            colParams.Add(New CPDBParameter("@WFProcessId", DbType.Guid, CommonServices.Utility.GetGUID(sProcessInstanceId)))

            oReader = oDBAccess.ExecuteReader(sSQL, colParams, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
            colParams.Clear()

            ' Ids are collected as strings in the order the reader yields them; there is no ORDER
            ' BY, and a process with no matching steps gives an empty list.
            While oReader.Read
                alInCompleteSteps.Add(oReader.GetValue(0).ToString)
            End While

        Catch ex As Exception

            Throw New Exception(ex.Message, ex.InnerException)
        Finally

            sSQL = Nothing

            If oReader IsNot Nothing Then
                If Not oReader.IsClosed Then
                    oReader.Close()
                End If
                oReader.Dispose()
                oReader = Nothing
            End If

            If oDBAccess IsNot Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try
        ' The list is returned after cleanup; on failure the rewrapped exception propagates
        ' instead.
        Return alInCompleteSteps
    End Function

End Class
End Namespace
