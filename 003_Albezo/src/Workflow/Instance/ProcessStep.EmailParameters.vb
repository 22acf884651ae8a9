' Private helpers of the partial ProcessStep class read workflow tables to decide whether a step's
' participant is valid, whether escalation data or e-mail is set up for a step, which addresses
' should receive mail, and which entity values go into mail text. Each method builds its own
' DBAccess from the shared sConnString and sProviderString, using the parameterless constructor
' when the string is empty. Each runs SQL with positional ? placeholders bound from a
' CPDBParameter list and calls ReleaseObjects in Finally. Shared state includes iCommandTimeOut
' and fields of structProcessStepInstance, which IsValidResource also updates. The columns
' returned by GetEntityFields are the ones GetEmailParameters reads, and GetEmailParameters in
' turn returns the Name, descr and id columns that ParseText merges.
Imports System.Text
Imports Albezo.CommonServices
Imports Albezo.Core
Imports System.Collections
Imports Albezo.Workflow.Shapes
Imports System.Web.UI.WebControls
Imports Albezo.CommonServices.DataAccess
Imports System.Data
Imports System.Data.Common
Imports Albezo.Workflow.ProcessInstance
Imports Albezo.Workflow.Instance
Imports Albezo.BusinessServices.Config

Namespace Workflow.Instance

    Partial Public Class ProcessStep

#Region "GlobalVars"

#End Region

#Region "Methods(Private)"

        ''' <summary>
        ''' Returns False when the step instance row is missing. Returns True when the participant
        ''' is not a resource, or when it matches a live resource with a non-historical workgroup
        ''' membership or a live contact. When a resource participant matches neither, the step is
        ''' reset, remaining steps are skipped and completed, and the default status is applied
        ''' before False is returned.
        ''' </summary>
        Private Function IsValidResource(ByVal oToken As SecurityToken, _
                                        ByVal sProcessStepInstanceId As String) As Boolean

            '*****************************************************************************************************************
            'Sub name   :   IsValidResource()
            'Purpose    :   checks for a valid participant for the current processstepinstance
            '*****************************************************************************************************************

            Dim strSQL As New StringBuilder
            Dim oResultDataReader As IDataReader = Nothing
            Dim sWFStepStatus As String = String.Empty
            Dim sParticipantType As String
            Dim sParticipantId As String = String.Empty
            Dim oStepCount As Object
            Dim oProcessLog As ProcessInstance.ProcessLog = Nothing
            Dim oSkipStep As New ArrayList
            Dim bLoopBack As Boolean = False
            Dim oDBAccess As DBAccess = Nothing
            Dim aFullArrayList As New ArrayList
            Dim bIsValidParticipant As Boolean = False

            Try
                ' The two emptiness tests are equivalent. Only the non-empty branch copies the
                ' string into sConnectionString and passes the provider to the log object.
                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess
                Else
                    oDBAccess = New DBAccess(sConnString, sProviderString)
                End If
                If sConnString = String.Empty Then
                    oProcessLog = New ProcessInstance.ProcessLog
                Else
                    Me.sConnectionString = sConnString
                    oProcessLog = New ProcessInstance.ProcessLog(sConnString, sProviderString)
                End If

                strSQL.Append("SELECT ParticipantType, ParticipantId FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?")
                aFullArrayList.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sProcessStepInstanceId)))

                ' CloseConnection ties the connection's lifetime to the reader, so closing the
                ' reader below also closes the connection.
                oResultDataReader = oDBAccess.ExecuteReader(strSQL.ToString, aFullArrayList, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                aFullArrayList.Clear()

                ' No row for the id means no participant is known, which leads to False at the
                ' outer Else.
                If oResultDataReader.Read Then
                    sParticipantType = oResultDataReader.GetString(0)
                    ' The participant id is read through GetValue().ToString so that a Guid column
                    ' arrives as text for Utility.GetGUID later.
                    sParticipantId = oResultDataReader.GetValue(1).ToString
                    ' The reader is closed here, before oDBAccess is reused for the next commands.
                    ' It is set to Nothing so that Finally skips it.
                    If oResultDataReader IsNot Nothing Then
                        If Not oResultDataReader.IsClosed Then
                            oResultDataReader.Close()
                        End If
                        oResultDataReader.Dispose()
                        oResultDataReader = Nothing
                    End If

                    If Not oDBAccess Is Nothing Then
                        oDBAccess.ReleaseObjects()
                    End If

                    'check what type of participant we have
                    If String.Compare(sParticipantType, PARTICIPANT_TYPE_RESOURCE, True) = 0 Then
                        'it is a RESOURCE, so get all resources
                        strSQL.Replace(strSQL.ToString, String.Empty)

                        Dim AppendStrSQl As StringBuilder = strSQL
                        ' The UNION has two ? placeholders, bound in order by the two parameters
                        ' below, and both carry the same participant id. The query yields 1 if the
                        ' id is either an undeleted resource in a non-historical workgroup
                        ' membership or an undeleted contact.
                        AppendStrSQl.Append(" SELECT 1 FROM Resources  WITH (NOLOCK) WHERE Deleted = 0x0 and ResourceId in ")
                        AppendStrSQl.Append(" (SELECT DISTINCT Resourceid FROM WorkGroupMember  WITH (NOLOCK) WHERE Historical = 0x0 and ResourceId=? ) ")

                        'fix done - ctt fb 113565
                        AppendStrSQl.Append(" UNION ")

                        'modified to return resource ids from contact if incase participant is a workgroup
                        'instead of a resource

                        AppendStrSQl.Append(" select 1 from contact  WITH (NOLOCK) where deleted = 0x0 and contactid =? ")

                        aFullArrayList.Add(New CPDBParameter("@ResourceId", DbType.Guid, Utility.GetGUID(sParticipantId)))
                        aFullArrayList.Add(New CPDBParameter("@ContactID", DbType.Guid, Utility.GetGUID(sParticipantId)))

                        ' The code treats a Nothing result as no match and an actual value as a
                        ' valid participant.
                        oStepCount = oDBAccess.ExecuteScalar(strSQL.ToString, aFullArrayList, CommandType.Text, iCommandTimeOut)

                        aFullArrayList.Clear()
                        If Not oStepCount Is Nothing Then
                            bIsValidParticipant = True
                        Else
                            ' The loop-back test is taken before the UPDATE below resets the row,
                            ' so it sees the step as it was before the reset.
                            bLoopBack = IsLoopBack(sProcessStepInstanceId)
                            ' Replacing the builder's whole text with an empty string clears it.
                            ' This relies on the builder holding text at this point, since Replace
                            ' rejects an empty old value.
                            strSQL.Replace(strSQL.ToString, String.Empty)
                            ' Reactivates the step: Active set, Completed cleared, status and
                            ' stored-procedure result emptied, and StartTime restarted at the
                            ' database time.
                            strSQL.Append("UPDATE WorkflowProcessStepInstance SET Active=0x1, Completed=0x0, StepStatus='', StartTime=GetDate(),StoredProcedureResult='' WHERE ProcessStepInstanceId=?")
                            aFullArrayList.Add(New CPDBParameter("@ProcessStepInstanceID", DbType.Guid, Utility.GetGUID(sProcessStepInstanceId)))
                            'Changed for GS023169
                            Dim iCnt As Integer = oDBAccess.ExecuteNonQuery(strSQL.ToString, aFullArrayList, CommandType.Text, iCommandTimeOut)
                            aFullArrayList.Clear()
                            ' The follow-up work runs only when the reset touched a row. If no row
                            ' was updated, the method just returns False.
                            If iCnt > 0 Then
                                'put in createlog
                                oProcessLog.WFCreateSetActiveLog(oToken, sProcessStepInstanceId)
                                ' Skip candidates are taken from RemainingStepIds, marked as
                                ' skipped and logged, in that order. Afterwards every remaining
                                ' step id is marked completed.
                                oSkipStep = getSkipStep(structProcessStepInstance.RemainingStepIds)
                                MarkStepsAsSkipped(oSkipStep)
                                oProcessLog.WFCreateSetSkipLog(oToken, oSkipStep)
                                'Mark the ncsteps as complete
                                MarkStepsAsCompleted(structProcessStepInstance.RemainingStepIds)
                                '' back up all retarded steps
                                If bLoopBack = True Then
                                    ' This runs only for a loop-back, so steps after this one are
                                    ' reopened and can run again.
                                    MarkDescendantsNotComplete(sProcessStepInstanceId)
                                End If

                                strSQL.Replace(strSQL.ToString, String.Empty)
                                ' Looks up the state flagged DefaultStatus whose SHAPECODE equals
                                ' this instance's StepType, which gives the default status code
                                ' for the step's shape.
                                strSQL.Append("Select CODE FROM WorkflowProcessStepState  WITH (NOLOCK) WHERE DefaultStatus=0x1 and SHAPECODE=")
                                strSQL.Append("(SELECT StepType FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceID=?)")
                                aFullArrayList.Add(New CPDBParameter("@ProcessStepInstanceID", DbType.Guid, Utility.GetGUID(sProcessStepInstanceId)))
                                Dim oDefaultStatus As Object = oDBAccess.ExecuteScalar(strSQL.ToString, aFullArrayList, CommandType.Text, iCommandTimeOut)
                                aFullArrayList.Clear()
                                If Not oDefaultStatus Is Nothing Then
                                    strSQL.Replace(strSQL.ToString, String.Empty)
                                    strSQL.Append("UPDATE WorkflowProcessStepInstance SET StepStatus=?,  UpdatedOn=GetDate() WHERE ProcessStepInstanceId=?")
                                    aFullArrayList.Add(New CPDBParameter("@StepStatus", DbType.String, oDefaultStatus.ToString))
                                    aFullArrayList.Add(New CPDBParameter("@ProcessStepInstanceID", DbType.Guid, Utility.GetGUID(sProcessStepInstanceId)))
                                    ' The default status is written together with UpdatedOn, and
                                    ' the status-change log entry is created only if a row was
                                    ' updated.
                                    Dim iCount As Integer = oDBAccess.ExecuteNonQuery(strSQL.ToString, aFullArrayList, CommandType.Text, iCommandTimeOut)
                                    aFullArrayList.Clear()
                                    If iCount > 0 Then
                                        'GS012624
                                        oProcessLog.WFCreateChangeStepStatusLog(oToken, oDefaultStatus.ToString, sProcessStepInstanceId)
                                    End If
                                    ' bAutoApprove is set whenever a default status exists, even
                                    ' if the status update above touched no rows.
                                    structProcessStepInstance.bAutoApprove = True
                                End If
                            End If
                            ' The method still reports an invalid participant after the step has
                            ' been reset and handled here.
                            bIsValidParticipant = False
                        End If
                    Else
                        'the other one is a group.  it CAN'T be a RESOURCEGROUP or APPROVERPOOL.  The
                        'BO needs to handle those "special group types."  we just have to assume that
                        'it's a valid "special group type" so that it'll be put in the PI.
                        bIsValidParticipant = True
                    End If
                Else
                    bIsValidParticipant = False
                End If
            Catch ex As Exception
                ' The rethrow keeps the message and the inner exception, but the caught exception
                ' itself and its stack trace are not carried along.
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                ' Closes the reader if it is still open, which happens when no row was read or
                ' when an exception was raised before the early close.
                If Not oResultDataReader Is Nothing Then
                    If Not oResultDataReader.IsClosed Then
                        oResultDataReader.Close()
                    End If
                    oResultDataReader.Dispose()
                    oResultDataReader = Nothing
                End If

                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
            Return bIsValidParticipant
        End Function

        ''' <summary>
        ''' True when at least one WorkflowEscalationInstance row exists for the step instance,
        ''' relying on ExecuteScalar returning Nothing when there are no rows.
        ''' </summary>
        Private Function IsEscalationData(ByVal sProcessStepInstanceId As String) As Boolean
            Dim strSQL As New StringBuilder
            Dim oDBAccess As DBAccess = Nothing
            Dim aFullArray As New ArrayList
            Dim bIsEscalationData As Boolean = False
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess
                Else
                    oDBAccess = New DBAccess(sConnString, sProviderString)
                End If
                strSQL.Append("SELECT 1 FROM WorkflowEscalationInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?")
                aFullArray.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sProcessStepInstanceId)))

                Dim oReturnValue As Object = oDBAccess.ExecuteScalar(strSQL.ToString, aFullArray, CommandType.Text, iCommandTimeOut)
                aFullArray.Clear()
                If Not oReturnValue Is Nothing Then
                    bIsEscalationData = True
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
            Return bIsEscalationData
        End Function

        ''' <summary>
        ''' Among PreviousStepIds whose status is not 'SKP', returns the id of the first row read
        ''' that has a non-empty status. Rows (A,''), (B,'APR'), (C,'REJ') give B. If every status
        ''' is empty, the id of the last row read is returned, for example B from (A,''), (B,'').
        ''' With no rows the result is an empty string. There is no ORDER BY, so "first" means the
        ''' order the database returns.
        ''' </summary>
        Private Function GetStepThatHasStatus() As String
            Dim strSQL As New StringBuilder
            Dim oResultDataReader As IDataReader = Nothing
            Dim sProcessStepInstanceId As String = String.Empty
            Dim oDBAccess As DBAccess = Nothing
            Dim oFullArrayList As New ArrayList
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess
                Else
                    oDBAccess = New DBAccess(sConnString, sProviderString)
                End If
                strSQL.Append("SELECT ProcessStepInstanceId, StepStatus FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId in (")
                ' The IN list gets placeholders built from PreviousStepIds, followed by one more
                ' placeholder for the status. AppendParameters creates the matching parameters in
                ' the same order, so the 'SKP' parameter added last binds to the final ?.
                strSQL.Append(CPProviderFactory.BuildParameters(structProcessStepInstance.PreviousStepIds) + ") AND StepStatus!=?")

                oFullArrayList = CPProviderFactory.AppendParameters(structProcessStepInstance.PreviousStepIds, DbType.Guid, String.Empty)
                oFullArrayList.Add(New CPDBParameter("@StepStatus", DbType.String, "SKP"))

                oResultDataReader = oDBAccess.ExecuteReader(strSQL.ToString, oFullArrayList, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                oFullArrayList.Clear()
                While oResultDataReader.Read
                    sProcessStepInstanceId = oResultDataReader.GetValue(0).ToString
                    If oResultDataReader.GetString(1).Length > 0 Then
                        Exit While
                    End If
                End While
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oResultDataReader Is Nothing Then
                    If Not oResultDataReader.IsClosed Then
                        oResultDataReader.Close()
                    End If
                    oResultDataReader.Dispose()
                    oResultDataReader = Nothing
                End If

                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
            GetStepThatHasStatus = sProcessStepInstanceId
        End Function

        ''' <summary>
        ''' Joins every non-null address for the resource linked to the e-mail id, each followed by
        ''' '|'. Two addresses a and b give "a|b|", keeping the trailing separator. No match gives
        ''' an empty string.
        ''' </summary>
        Private Function GetEmailbyUserPreference(ByVal EmailId As String) As String
            Dim strSQL As String = String.Empty
            Dim oResultDataReader As IDataReader = Nothing
            Dim oDBAccess As DBAccess = Nothing
            Dim oFullArrayList As New ArrayList
            Dim sEmailAddress As String = String.Empty
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess
                Else
                    oDBAccess = New DBAccess(sConnString, sProviderString)
                End If

                strSQL = "select ra.emailaddress from ResourceAddress ra  WITH (NOLOCK) inner join resourceemail re  WITH (NOLOCK) on ra.resourceid=re.resourceid where re.emailid=? "

                oFullArrayList.Add(New CPDBParameter("@emailid", DbType.Guid, Utility.GetGUID(EmailId)))

                oResultDataReader = oDBAccess.ExecuteReader(strSQL, oFullArrayList, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                oFullArrayList.Clear()
                While oResultDataReader.Read
                    If Not oResultDataReader.IsDBNull(0) Then
                        sEmailAddress = sEmailAddress & oResultDataReader.GetValue(0).ToString & "|"
                    End If
                End While
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oResultDataReader Is Nothing Then
                    If Not oResultDataReader.IsClosed Then
                        oResultDataReader.Close()
                    End If
                    oResultDataReader.Dispose()
                    oResultDataReader = Nothing
                End If

                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
            GetEmailbyUserPreference = sEmailAddress
        End Function

        ''' <summary>
        ''' Notification shapes return False without a query. Other shapes read the Email flag of
        ''' the step definition behind the instance. False is also returned when no definition row
        ''' is found.
        ''' </summary>
        Private Function IsEMailEnabled(ByVal oToken As SecurityToken, _
                                        ByVal sProcessStepInstanceId As String) As Boolean
            Dim strSQL As New StringBuilder
            Dim oEmail As Object
            Dim oDBAccess As DBAccess = Nothing
            Dim oFullArrayList As New ArrayList
            Dim bIsEmailEnabled As Boolean = False
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess
                Else
                    oDBAccess = New DBAccess(sConnString, sProviderString)
                End If

                ' A Provider is built from the token and step instance only to read its shape, and
                ' the comparison uses the shape's ShapeDescription.
                If New Provider(oToken, sProcessStepInstanceId, sConnString, sProviderString).oShape.ShapeDescription <> ShapeBase.Shape.Notification Then
                    strSQL.Append("SELECT Email FROM WorkflowProcessStep  WITH (NOLOCK) WHERE ProcessStepId=( ")
                    strSQL.Append("SELECT ProcessStepId FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?)")

                    oFullArrayList.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sProcessStepInstanceId)))

                    oEmail = oDBAccess.ExecuteScalar(strSQL.ToString, oFullArrayList, CommandType.Text, iCommandTimeOut)
                    oFullArrayList.Clear()
                    If Not oEmail Is Nothing Then
                        bIsEmailEnabled = CType(oEmail, Boolean)
                    End If
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
            Return bIsEmailEnabled
        End Function

        ''' <summary>
        ''' Scans sText for merge fields enclosed between two "ÿ" marks, or between « and » once no
        ''' further "ÿ" is found from the current position. Fields named NAME or REQUEST NUMBER,
        ''' DESCRIPTION and ID (case-insensitive) append a value from the table's first row followed
        ''' by '|'. Unknown names add nothing. The result holds only the merged values and drops the
        ''' surrounding text. For example, "Request «Name» for «ID»" with name R1 and id 42 yields
        ''' "R1|42|". When no field is recognized, the original text is returned unchanged.
        ''' </summary>
        Private Function ParseText(ByVal sText As String, ByVal oDataTable As DataTable) As String
            Dim iIndex As Integer = 0
            Dim iStartIndex As Integer = 1
            Dim iEndIndex As Integer = 0
            Dim sTempText As String
            Dim sMergeText As String = String.Empty

            Try
                While iStartIndex < sText.Length
                    'find the start of the field
                    iIndex = InStr(iStartIndex, sText, "ÿ")
                    ' The closing "ÿ" is searched from just after the opener. When no opener is
                    ' found, InStr(1, …) searches from the start, but the result is replaced in
                    ' the « » branch below.
                    iEndIndex = InStr(iIndex + 1, sText, "ÿ")
                    If iIndex = 0 Then
                        iIndex = InStr(iStartIndex, sText, "«")
                        iEndIndex = InStr(iIndex + 1, sText, "»")
                    End If
                    'stop when no further field is found or the field has no closing bracket
                    If iIndex = 0 OrElse iIndex >= iEndIndex Then
                        Exit While
                    End If
                    If iIndex > 0 And iEndIndex > 0 Then
                        ' Mid is 1-based. The field text runs from just after the opener up to
                        ' just before the closer; for «Name» at positions 9 to 14 it takes the 4
                        ' characters "Name".
                        sTempText = Mid(sText, iIndex + 1, iEndIndex - (iIndex + 1))
                        Select Case sTempText.ToUpper
                            Case "NAME", "REQUEST NUMBER"
                                ' The table must have at least one row. Column lookup ignores
                                ' case, so "name" finds the Name column produced by
                                ' GetEmailParameters.
                                sMergeText = sMergeText & oDataTable.Rows(0).Item("name") & "|"
                            Case "DESCRIPTION"
                                'Fixed 109540
                                sMergeText = sMergeText & oDataTable.Rows(0).Item("descr") & "|"
                            Case "ID"
                                sMergeText = sMergeText & oDataTable.Rows(0).Item("id") & "|"
                        End Select
                    End If
                    ' Scanning resumes just past the closer. In the example it moves from 14 to
                    ' 15, which finds «ID» at 20; after that the index moves to 24, which is past
                    ' the 23-character text.
                    iStartIndex = iEndIndex + 1
                End While
                If sMergeText.Length > 0 Then
                    Return sMergeText
                End If
                Return sText
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
            End Try
        End Function

        ''' <summary>
        ''' Builds a one-table query from entity metadata held in the row. The row's name and des
        ''' columns become column expressions aliased Name and descr, and the entity id is written
        ''' in as a literal id column. tableName and SearchId name the source table and the filter
        ''' column, and the filter is bound to the entity id. For name X, des Y, tableName T,
        ''' SearchId S and id G the query is "Select X as Name,Y as descr,'G' as id from T where S =
        ''' ?".
        ''' </summary>
        Private Function GetEmailParameters(ByVal oRow As DataRow) As DataTable
            Dim strSQL As String
            Dim oDataSet As New DataSet
            Dim oDBAccess As DBAccess = Nothing
            Dim oFullArrayList As New ArrayList
            Dim oDataTable As New DataTable

            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess
                Else
                    oDBAccess = New DBAccess(sConnString, sProviderString)
                End If
                'Fix done - ctt EngagementTFS 
                strSQL = "Select " & oRow.Item("name") & " as Name," & oRow.Item("des") & " as descr,'" & oRow.Item("id").ToString() & "' as id " & "from " & oRow.Item("tableName") & " where " & oRow.Item("SearchId") & " = ?"

                ' The filter value is the row's id item as stored, which is the EntityId column
                ' returned by GetEntityFields.
                oFullArrayList.Add(New CPDBParameter("@Id", DbType.Guid, oRow.Item("id")))
                oDataSet = oDBAccess.ExecuteDataSet(strSQL, oFullArrayList, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
                oFullArrayList.Clear()

                oDataTable = oDataSet.Tables(0)

                ' Finally disposes the DataSet after this return. DataSet.Dispose does not clear
                ' its tables, so the returned table keeps its rows.
                Return oDataTable

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDataSet Is Nothing Then
                    oDataSet.Dispose()
                    oDataSet = Nothing
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Returns one row per process instance of the given process whose entity has an enabled,
        ''' undeleted WorkflowEntity definition and a TableAbbrev mapping. Columns are aliased id,
        ''' name and des and include TableName and SearchId, which is the shape GetEmailParameters
        ''' expects in its row.
        ''' </summary>
        Private Function GetEntityFields(ByVal ProcessId As Guid) As DataTable
            Dim strSQL As String
            Dim oDataSet As New DataSet
            Dim oDBAccess As DBAccess = Nothing
            Dim oFullArrayList As New ArrayList
            Dim oDataTable As New DataTable

            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess
                Else
                    oDBAccess = New DBAccess(sConnString, sProviderString)
                End If

                strSQL = "Select i.EntityId as id, i.Entity, a.TableName,e.SearchId,e.SearchName as name,e.SearchDescription as des from WorkflowProcessInstance i  WITH (NOLOCK) inner join WorkflowEntity e  WITH (NOLOCK) on i.Entity=e.Entity and deleted=0x0 and enabled=0x1 join TableAbbrev a on a.Abbreviation=e.Abbreviation where i.WFProcessId=? "

                oFullArrayList.Add(New CPDBParameter("@WFProcessId", DbType.Guid, ProcessId))
                oDataSet = oDBAccess.ExecuteDataSet(strSQL, oFullArrayList, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
                oFullArrayList.Clear()

                oDataTable = oDataSet.Tables(0)

                Return oDataTable

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDataSet Is Nothing Then
                    oDataSet.Dispose()
                    oDataSet = Nothing
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Resolves a resource for an SDR code and returns a DataSet of that resource's distinct
        ''' e-mail addresses. GetSDRDefinition supplies the entity table, up to two field names and
        ''' a lookup statement. The first field's value from the entity row is passed to the lookup.
        ''' If that finds nothing and a second field exists, the lookup is retried with the second
        ''' field's value. The first column of the lookup's first row, if not null, is taken as the
        ''' resource id.
        ''' </summary>
        Private Function GetSDRValue(ByVal oDataRow As DataRow, ByVal sCode As String) As DataSet
            Dim strSQL As String = String.Empty
            Dim strSQL2 As String = String.Empty
            Dim oDataSet As New DataSet
            Dim oFinalDataSet As New DataSet
            Dim bTwoFields As Boolean = False
            Dim oSDR As DataRow
            Dim iResourceId As Guid = Guid.Empty
            Dim oDBAccess As DBAccess = Nothing
            Dim oFullArrayList As New ArrayList
            Dim sEmailSQL As String = String.Empty

            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess
                Else
                    oDBAccess = New DBAccess(sConnString, sProviderString)
                End If
                iResourceId = Guid.Empty

                oSDR = GetSDRDefinition(CType(oDataRow.Item("Entity"), String), CType(oDataRow.Item("EntityId"), Guid), sCode)

                ' The lookup statement from the definition is run as written. It is expected to
                ' hold one placeholder, which is bound to @Id.
                strSQL2 = oSDR.Item("LookUpStatement")

                strSQL = "select " & oSDR.Item("FieldName")
                ' A second field counts as present only when FieldName2 is not DBNull. Its value
                ' then becomes column 1 of the entity query and is used for the fallback lookup.
                If oSDR.Item("FieldName2").GetType IsNot GetType(System.DBNull) Then
                    strSQL = strSQL & "," & oSDR.Item("FieldName2")
                    bTwoFields = True
                End If

                strSQL = strSQL & " from " & oSDR.Item("TableName") & " where " & oSDR.Item("SearchId") & "=?"
                oFullArrayList.Add(New CPDBParameter("@EntityId", DbType.Guid, oDataRow.Item("EntityId")))
                oDataSet = oDBAccess.ExecuteDataSet(strSQL, oFullArrayList, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
                oFullArrayList.Clear()
                ' When the entity row is not found, both lookups are skipped and the resource id
                ' stays Guid.Empty.
                If oDataSet.Tables(0).Rows.Count > 0 Then
                    oFullArrayList.Add(New CPDBParameter("@Id", DbType.Guid, oDataSet.Tables(0).Rows(0).Item(0)))
                    oFinalDataSet = oDBAccess.ExecuteDataSet(strSQL2, oFullArrayList, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
                    oFullArrayList.Clear()

                    ' For example, if the first field's value returns no lookup rows and
                    ' FieldName2 is defined, the second field's value is tried against the same
                    ' lookup.
                    If oFinalDataSet.Tables(0).Rows.Count = 0 And bTwoFields Then
                        oFinalDataSet.Clear()
                        oFinalDataSet.Dispose()
                        oFinalDataSet = New DataSet
                        oFullArrayList.Add(New CPDBParameter("@Id", DbType.Guid, oDataSet.Tables(0).Rows(0).Item(1)))
                        oFinalDataSet = oDBAccess.ExecuteDataSet(strSQL2, oFullArrayList, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
                        oFullArrayList.Clear()
                    End If
                    If oFinalDataSet.Tables(0).Rows.Count > 0 Then
                        If oFinalDataSet.Tables(0).Rows(0).Item(0) IsNot DBNull.Value Then
                            ' The lookup's first column must hold a Guid, because CType converts
                            ' it directly.
                            iResourceId = CType(oFinalDataSet.Tables(0).Rows(0).Item(0), Guid)
                        End If
                    End If
                End If
                oDataSet.Clear()
                oDataSet.Dispose()
                oDataSet = New DataSet

                ' This query always runs. When nothing was resolved it is bound to Guid.Empty, so
                ' the result holds whatever addresses match that id.
                sEmailSQL = "select distinct EmailAddress from ResourceAddress  WITH (NOLOCK) where ResourceId=?"

                oFullArrayList.Add(New CPDBParameter("@Id", DbType.Guid, iResourceId))
                oDataSet = oDBAccess.ExecuteDataSet(sEmailSQL, oFullArrayList, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
                oFullArrayList.Clear()
                ' The returned DataSet belongs to the caller; Finally disposes only the
                ' intermediate lookup DataSet.
                Return oDataSet

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oFinalDataSet Is Nothing Then
                    oFinalDataSet.Dispose()
                    oFinalDataSet = Nothing
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Returns the ParticipantCode of every enabled 'SDR' delegation for the entity that is
        ''' held either by the participant as a resource or by any resource whose role id equals the
        ''' participant id. The same Guid is tested both as a resource and as a role, and UNION
        ''' removes duplicate codes.
        ''' </summary>
        Private Function GetSDRCodes(ByVal ParticipantId As Guid, ByVal sEntity As String) As DataTable
            Dim strSQL As New StringBuilder
            Dim oDataSet As New DataSet
            Dim oDBAccess As DBAccess = Nothing
            Dim oFullArrayList As New ArrayList
            Dim oDataTable As New DataTable

            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess
                Else
                    oDBAccess = New DBAccess(sConnString, sProviderString)
                End If

                'get the matching SDR Codes
                With strSQL
                    .Append("select ParticipantCode from WorkflowProcessDelegation  WITH (NOLOCK) where ResourceId =? and Entity=? and Enabled=0x1 and ParticipantType='SDR' ")
                    .Append(" union ")
                    .Append(" select ParticipantCode from WorkflowProcessDelegation  WITH (NOLOCK) where Entity=? and enabled=0x1 and ParticipantType='SDR' ")
                    .Append(" and resourceid in (select ResourceId from ResourceRole (NOLOCK ) where RoleId =?) ")
                End With
                ' The four parameters are added in the order of the four placeholders: resource,
                ' entity, entity, role. Binding follows that position, not the parameter names.
                oFullArrayList.Add(New CPDBParameter("@ResourceId", DbType.Guid, ParticipantId))
                oFullArrayList.Add(New CPDBParameter("@Entity", DbType.String, sEntity))
                oFullArrayList.Add(New CPDBParameter("@Entity2", DbType.String, sEntity))
                oFullArrayList.Add(New CPDBParameter("@RolaId", DbType.Guid, ParticipantId))
                oDataSet = oDBAccess.ExecuteDataSet(strSQL.ToString, oFullArrayList, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
                oFullArrayList.Clear()

                oDataTable = oDataSet.Tables(0)

                Return oDataTable

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDataSet Is Nothing Then
                    oDataSet.Dispose()
                    oDataSet = Nothing
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
                strSQL = Nothing
            End Try
        End Function


#End Region

    End Class

End Namespace
