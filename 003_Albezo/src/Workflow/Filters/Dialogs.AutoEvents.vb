' Database helpers for automatic workflow events. They find the entity behind a state definition,
' resolve which table, column and key hold an entity's workflow state, and read or write that
' state. They also build a one-row dataset that describes a transition, and read filter fields,
' reset flags, initial states, trigger flags, the latest logged definition and record locks.
' GetEntityStatus fills the shared structEntityInfo fields, and SetState builds its UPDATE from
' them, so GetEntityStatus must succeed for the same entity before SetState is called. Most
' methods open their own DBAccess, chosen by whether sConnString is empty, and rethrow failures as
' a new Exception that carries the caught message and inner exception.
Option Strict Off
Imports Microsoft.VisualBasic
Imports System
Imports System.Diagnostics
Imports System.Data
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Text
Imports Albezo.CommonServices.Utility
Imports Albezo.CommonServices.Globalization
Imports Albezo.CommonServices.Configuration
Imports Albezo.CommonServices.DataAccess
Imports Albezo.Core.Web.DataStructures

Namespace Workflow.Filters
    Partial Public Class Dialogs

#Region "Constants"

#End Region

#Region "AutoEventManager"

        ''' <summary>
        ''' Returns the Entity name stored for a state definition. If no row matches, ExecuteScalar
        ''' gives Nothing and the method returns an empty string.
        ''' </summary>
        Private Function GetEntity(ByVal sWorkflowStateDefinitionId As String) As String
            Dim objDBAccess As DBAccess = Nothing
            Dim strCommand As StringBuilder = New StringBuilder()
            Dim exec As Object
            Dim arrParameter As ArrayList = New ArrayList()

            Dim sEntity As String = String.Empty
            Try
                ' An empty sConnString selects the default DBAccess constructor. Otherwise the
                ' explicit connection and provider strings are used. Every method that opens a
                ' connection repeats this choice.
                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If
                strCommand.Append("SELECT Entity FROM WorkflowStateDefinition  WITH (NOLOCK) WHERE WorkflowStateDefinitionId=?")
                ' Placeholders are positional "?" marks, so parameters must be added in the same
                ' order the marks appear in the SQL text. The state definition id is converted
                ' with GetGUID because the column is bound as DbType.Guid.
                arrParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))
                exec = objDBAccess.ExecuteScalar(strCommand.ToString(), arrParameter, CommandType.Text, iCommandTimeOut)
                arrParameter.Clear()
                If Not exec Is Nothing Then
                    sEntity = exec.ToString()
                End If
                Return sEntity
            Catch ex As Exception
                ' The new exception keeps the caught message and its InnerException, but the
                ' caught exception itself is not attached.
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                ' Runs on every path, including the Return above, so the DBAccess is always
                ' released once.
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Chains four queries and returns the current workflow value of one record, or an empty
        ''' string. The first query reads the entity's key column from WorkflowEntity, the second
        ''' reads the state definition's field, the third maps that entity and field to a table and
        ''' column in CPMetadata, and the last reads the value itself. Each lookup stores its result
        ''' in structEntityInfo, so an early empty return leaves earlier fields from this call
        ''' alongside later fields from a previous call.
        ''' </summary>
        Private Function GetEntityStatus(ByVal sEntity As String, ByVal sEntityId As String, ByVal sWorkflowStateDefinitionId As String) As String
            Dim strCommand As StringBuilder = New StringBuilder()
            Dim rsEntity As IDataReader = Nothing
            Dim returnedValue As Object
            Dim objDBAccess As DBAccess = Nothing
            Dim arrParameter As ArrayList = New ArrayList()

            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If
                'Get primary key from WorkflowEntity table
                strCommand.Append("Select SearchId FROM WorkflowEntity WHERE Entity=?")
                arrParameter.Add(New CPDBParameter("@Entity", DbType.String, sEntity))
                returnedValue = objDBAccess.ExecuteScalar(strCommand.ToString(), arrParameter, CommandType.Text, iCommandTimeOut)
                arrParameter.Clear()
                If Not returnedValue Is Nothing Then
                    ' Trimmed because TableKey is pasted into SQL text as a column name further
                    ' down.
                    structEntityInfo.TableKey = returnedValue.ToString().Trim()
                Else
                    Return String.Empty
                End If
                ' Replacing the whole current text with an empty string empties the builder, so
                ' the next Append starts a fresh statement instead of extending the previous one.
                strCommand.Replace(strCommand.ToString(), String.Empty)
                'Get wf Field from WorkflowStateDefinition table
                strCommand.Append("Select Field FROM WorkflowStateDefinition  WITH (NOLOCK) WHERE WorkflowStateDefinitionId=?")
                arrParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))
                returnedValue = objDBAccess.ExecuteScalar(strCommand.ToString(), arrParameter, CommandType.Text, iCommandTimeOut)
                arrParameter.Clear()
                If Not returnedValue Is Nothing Then
                    structEntityInfo.WFField = returnedValue.ToString()
                Else
                    Return String.Empty
                End If
                strCommand.Replace(strCommand.ToString(), String.Empty)
                'Get table Name and column name 
                strCommand.Append("Select TableName, ColumnName From CPMetadata  WITH (NOLOCK) WHERE Entity=? and Field=?")
                arrParameter.Add(New CPDBParameter("@Entity", DbType.String, sEntity))
                arrParameter.Add(New CPDBParameter("@Field", DbType.String, structEntityInfo.WFField))
                ' With CommandBehavior.CloseConnection, closing this reader also closes its
                ' connection. The reader is closed before the next command runs on the same
                ' DBAccess.
                rsEntity = objDBAccess.ExecuteReader(strCommand.ToString(), arrParameter, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                arrParameter.Clear()

                ' Only the first metadata row is used. If there is none, the method returns empty
                ' and the Finally block closes and disposes the still-open reader.
                If rsEntity.Read() Then
                    structEntityInfo.TableName = rsEntity.GetString(0)
                    structEntityInfo.ColumnName = rsEntity.GetString(1)
                    rsEntity.Close()
                Else
                    Return String.Empty
                End If
                strCommand.Replace(strCommand.ToString(), String.Empty)
                'get state;
                strCommand.Append("SELECT " + structEntityInfo.ColumnName + " FROM " + structEntityInfo.TableName + "  WITH (NOLOCK) WHERE " + structEntityInfo.TableKey + "=?")
                arrParameter.Add(New CPDBParameter("@key", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sEntityId)))
                returnedValue = objDBAccess.ExecuteScalar(strCommand.ToString(), arrParameter, CommandType.Text, iCommandTimeOut)
                arrParameter.Clear()
                ' Releases the connection before converting the result and sets the variable to
                ' Nothing, so the Finally block does not release it a second time.
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
                If Not returnedValue Is Nothing Then
                    Return returnedValue.ToString()
                Else
                    Return String.Empty
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not rsEntity Is Nothing Then
                    If Not rsEntity.IsClosed Then
                        rsEntity.Close()
                    End If
                    rsEntity.Dispose()
                    rsEntity = Nothing
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

        End Function
        ''' <summary>
        ''' Writes sCode into the column that structEntityInfo points at, for the record whose key
        ''' equals sEntityId. It returns True only when at least one row was updated, and zero
        ''' affected rows gives False rather than an exception.
        ''' </summary>
        Private Function SetState(ByVal sCode As String, ByVal sEntityId As String) As Boolean
            Dim strCommand As StringBuilder = New StringBuilder()
            Dim returnedValue As Integer
            Dim objDBAccess As DBAccess = Nothing
            Dim arrParameter As ArrayList = New ArrayList()
            Dim bResult As Boolean = False
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If

                ' With the same T, C and K as above, this produces "UPDATE T SET C=? WHERE K=?".
                ' The two parameters follow in placeholder order: the code first, then the key.
                strCommand.Append("UPDATE " + structEntityInfo.TableName + " SET " + structEntityInfo.ColumnName + "=? WHERE " + structEntityInfo.TableKey + "=?")
                arrParameter.Add(New CPDBParameter("@WFfield", DbType.String, sCode))
                arrParameter.Add(New CPDBParameter("@SearchKey", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sEntityId)))
                'no exception should raise even if no rows affected.
                'user could accidently delete record after create (in transition)
                returnedValue = objDBAccess.ExecuteNonQuery(strCommand.ToString(), arrParameter, CommandType.Text, iCommandTimeOut)
                arrParameter.Clear()
                If returnedValue > 0 Then
                    bResult = True
                End If
                Return bResult

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Builds a one-row DataSet describing a transition for saving. The row's value is the
        ''' transition's end state and orgvalue is its from state, both looked up by GetEndState and
        ''' GetFromState. orgstate repeats the state definition id, reset is False, and the row
        ''' assumes MakeDataTableForSave supplies every column named here.
        ''' </summary>
        Private Function DataSetForCreateWFInstance(ByVal sEntity As String, ByVal sEntityId As String, ByVal sStateDefinitionId As String _
                                                  , ByVal sWFField As String, ByVal sTransitionId As String) As DataSet
            Dim ds As DataSet = New DataSet()
            Dim dt As DataTable = New DataTable()
            Dim dom As XmlDocument = New XmlDocument()
            Try
                ' Replaces the empty table created above with the save schema. Assigning a column
                ' name that the schema lacks would throw and surface as the rewrapped exception.
                dt = MakeDataTableForSave()

                Dim rw As DataRow = dt.NewRow()
                rw("entity") = sEntity
                rw("entityid") = sEntityId
                rw("statedefid") = sStateDefinitionId
                rw("field") = sWFField
                rw("value") = GetEndState(sTransitionId)
                rw("orgvalue") = GetFromState(sTransitionId)
                rw("orgstate") = sStateDefinitionId
                rw("reset") = False
                rw("transitionid") = sTransitionId

                dt.Rows.Add(rw)
                ' The DataSet receives a copy of the table, so later changes to dt do not reach
                ' the returned set.
                ds.Tables.Add(dt.Copy())
                Return ds

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            End Try

        End Function

        ''' <summary>
        ''' Returns the FilterField values of the non-deleted filter rows for a state definition, in
        ''' lower case. When there are no rows, it returns an empty list.
        ''' </summary>
        Private Function GetFilterFields(ByVal sWorkflowStateDefinitionId As String) As ArrayList
            Dim strCommand As StringBuilder = New StringBuilder()
            Dim rsEntity As IDataReader = Nothing
            Dim returnedValues As ArrayList = New ArrayList()

            Dim objDBAccess As DBAccess = Nothing
            Dim arrParameter As ArrayList = New ArrayList()

            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If
                strCommand.Append("SELECT FilterField FROM WorkflowStateEntityFilter  WITH (NOLOCK) WHERE WorkflowStateDefinitionId=? and Deleted=0")
                arrParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))

                rsEntity = objDBAccess.ExecuteReader(strCommand.ToString(), arrParameter, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                arrParameter.Clear()

                While (rsEntity.Read())
                    ' Values are lowercased here, so any lookup against this list has to use
                    ' lowercased field names to match.
                    returnedValues.Add(rsEntity.GetString(0).ToLower())
                End While
                Return returnedValues

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not rsEntity Is Nothing Then
                    If Not rsEntity.IsClosed Then
                        rsEntity.Close()
                    End If
                    rsEntity.Dispose()
                    rsEntity = Nothing
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Reads the ResetWF flag from CPMetadata for an entity and field. A missing row yields
        ''' False.
        ''' </summary>
        Private Function ResetWF(ByVal sFieldName As String, ByVal sEntity As String) As Boolean
            Dim strCommand As String = String.Empty
            Dim returnedValue As Object
            Dim objDBAccess As DBAccess = Nothing
            Dim arrParameter As ArrayList = New ArrayList()
            Dim bResetWF As Boolean = False
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If
                strCommand = "SELECT ResetWF FROM CPMetadata  WITH (NOLOCK) WHERE Entity=? AND Field=?"
                arrParameter.Add(New CPDBParameter("@Entity", DbType.String, sEntity))
                arrParameter.Add(New CPDBParameter("@Field", DbType.String, sFieldName))
                returnedValue = objDBAccess.ExecuteScalar(strCommand.ToString(), arrParameter, CommandType.Text, iCommandTimeOut)
                arrParameter.Clear()
                If Not returnedValue Is Nothing Then
                    ' The implicit Object-to-Boolean conversion relies on Option Strict Off. A bit
                    ' value of 1 becomes True, while a DBNull value cannot be converted and
                    ' throws, which arrives at the caller as the rewrapped exception.
                    bResetWF = returnedValue
                End If
                Return bResetWF

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Returns the initial step of a state definition as "StateStepId|Code", or an empty string
        ''' when it has no non-deleted initial step. For example, a step id g with code NEW gives
        ''' "g|NEW", so callers split on the bar. The query has no ORDER BY, so when several steps
        ''' are flagged initial, the one used is whichever row the database returns first.
        ''' </summary>
        Private Function InitialState(ByVal sStateDefinitionId As String) As String
            Dim strCommand As String = String.Empty
            Dim drInitialstate As IDataReader = Nothing
            Dim objDBAccess As DBAccess = Nothing
            Dim arrParameter As ArrayList = New ArrayList()
            Dim sResult As String = String.Empty
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If
                strCommand = "SELECT StateStepId, Code FROM WorkflowStateStep  WITH (NOLOCK) WHERE WorkflowStateDefinitionId=? AND Deleted=0 and InitialState=1"
                arrParameter.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sStateDefinitionId)))
                drInitialstate = objDBAccess.ExecuteReader(strCommand.ToString(), arrParameter, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                arrParameter.Clear()
                'Get first initial state if it has more then one
                If drInitialstate.Read() Then
                    ' GetValue(0).ToString() turns the step id into text whatever its column type,
                    ' while the code column must be readable as a string.
                    sResult = drInitialstate.GetValue(0).ToString() + "|" + drInitialstate.GetString(1)
                End If
                Return sResult
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not drInitialstate Is Nothing Then
                    If Not drInitialstate.IsClosed Then
                        drInitialstate.Close()
                    End If
                    drInitialstate.Dispose()
                    drInitialstate = Nothing
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
        End Function
        ''' <summary>
        ''' Sets Processing=1 on one WorkflowTrigger row. The affected-row count is not checked, so
        ''' an id that matches nothing completes silently.
        ''' </summary>
        Private Sub MarkWFTriggerRecordAsProcessing(ByVal sWorkflowTriggerId As String)
            Dim strCommand As String = String.Empty
            Dim objDBAccess As DBAccess = Nothing
            Dim arrParameters As ArrayList = New ArrayList()
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If
                strCommand = "UPDATE WorkflowTrigger SET Processing=1 WHERE WorkflowTriggerId=?"
                arrParameters.Add(New CPDBParameter("@WorkflowTriggerId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sWorkflowTriggerId)))
                objDBAccess.ExecuteNonQuery(strCommand, arrParameters, CommandType.Text, iCommandTimeOut)
                arrParameters.Clear()
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

        End Sub
        ''' <summary>
        ''' Compares sOriginalStateDefinitionId with the definition recorded on the entity's newest
        ''' WorkflowLog row. ExecuteScalar takes the first column of the first row, and the
        ''' descending LogOrder sort makes that the highest LogOrder. The result is True only when
        ''' the ids differ and UsesSameFilter reports that the two definitions do not share a
        ''' filter. An entity with no log rows gives False. The timeout argument is 0 here, not
        ''' iCommandTimeOut.
        ''' </summary>
        Public Function matchedNewDefinition(ByVal sOriginalStateDefinitionId As String, _
                                             ByVal sEntityId As String) As Boolean
            Dim strCommand As String = String.Empty
            Dim returnedValue As Object
            Dim objDBAccess As DBAccess = Nothing
            Dim arrParameters As ArrayList = New ArrayList()

            Try
                strCommand = "SELECT  WorkflowStateDefinitionId FROM WorkflowLog (NOLOCK) WHERE EntityId=? order by LogOrder desc"
                arrParameters.Add(New CPDBParameter("@EntityId", DbType.Guid, GetGUID(sEntityId)))

                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If

                returnedValue = objDBAccess.ExecuteScalar(strCommand, arrParameters, CommandType.Text, 0)
                If Not returnedValue Is Nothing Then
                    'case the previous state stay the same.
                    If String.Compare(sOriginalStateDefinitionId, returnedValue.ToString()) = 0 Then
                        Return False
                    End If
                    If UsesSameFilter(sOriginalStateDefinitionId, returnedValue.ToString) Then
                        Return False
                    End If
                    'case the previous state changed.
                    Return True
                End If
                Return False
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
        End Function
        ''' <summary>
        ''' Reports True when any recordlock row exists for sId. Only the record id is tested, so a
        ''' lock created by any user or for any entity counts.
        ''' </summary>
        Private Function isEntityLocked(ByVal sId As String, ByVal sEntity As String, ByVal sRid As String) As Boolean
            Dim strCommand As String = String.Empty
            Dim objDBAccess As DBAccess = Nothing
            Dim arrParameters As ArrayList = New ArrayList()
            Dim ReturnValue As Object
            Dim returnedValue As Boolean = False
            Try
                strCommand = "select 1 from recordlock where recordid =?"
                arrParameters.Add(New CPDBParameter("@recordid", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sId)))
                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If

                ReturnValue = objDBAccess.ExecuteScalar(strCommand, arrParameters, CommandType.Text, 0)
                If Not ReturnValue Is Nothing Then
                    ' Matches the literal 1 the query selects. Any returned row therefore means
                    ' locked, and no row leaves the result False.
                    If String.Compare("1", ReturnValue.ToString) = 0 Then
                        returnedValue = True
                    End If
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            ' The result is returned after the Try block, so the Finally cleanup has already run.
            Return returnedValue

        End Function
        ''' <summary>
        ''' Inserts a recordlock row for an entity. lockedFrom is fixed to WFJ and createdon comes
        ''' from the server's getdate(). The description holds the entity name and createdby holds
        ''' sRid, which is the value unLockEntityProcessed later matches on.
        ''' </summary>
        Private Sub lockEntityProcessed(ByVal sEntityId As String, ByVal sRid As String, ByVal sEntity As String)
            Dim strCommand As String = String.Empty
            Dim arrParameters As ArrayList = New ArrayList()
            Dim objDBAccess As DBAccess = Nothing
            Dim sRecordType As String = String.Empty

            strCommand = " insert into recordlock(recordId,recordType,createdby,description,lockedFrom,createdon) values(?,?,?,?,?,getdate())"
            ' Maps four entity names to short record-type codes by exact, case-sensitive match.
            ' For example, PROJECT gives PRJ, while Project or any unlisted name leaves the record
            ' type as an empty string.
            Select Case sEntity
                Case "REQUEST" : sRecordType = "REQ"
                Case "OPPORTUNITY" : sRecordType = "OPP"
                Case "PROJECT" : sRecordType = "PRJ"
                Case "RESOURCEREQUEST" : sRecordType = "RSR"
            End Select
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If
                arrParameters.Add(New CPDBParameter("@RecordId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sEntityId)))
                arrParameters.Add(New CPDBParameter("@Recordtype", DbType.String, sRecordType))
                arrParameters.Add(New CPDBParameter("@createdby", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sRid)))
                arrParameters.Add(New CPDBParameter("@description", DbType.String, sEntity))
                arrParameters.Add(New CPDBParameter("@lockedFrom", DbType.String, "WFJ"))
                objDBAccess.ExecuteNonQuery(strCommand, arrParameters, CommandType.Text, 0)

            Catch ex As Exception
                ' Failures are written to the event log and rethrown, so callers know the lock
                ' row was not inserted.
                RaiseErrorToEventLog(COL_TOTEXTVALUE, EventLogEntryType.Error, ex)
                Throw New Exception(ex.Message, ex.InnerException)
            End Try

        End Sub

        ''' <summary>
        ''' Deletes recordlock rows that match both the record id and the creator. Only locks
        ''' inserted by lockEntityProcessed with the same sEntityId and sRid are removed, and
        ''' another user's lock on the same record stays. A delete that matches no rows is silent.
        ''' </summary>
        Private Sub unLockEntityProcessed(ByVal sEntityId As String, ByVal sRid As String)
            Dim strCommand As String = String.Empty
            Dim arrParameters As ArrayList = New ArrayList()
            Dim objDBAccess As DBAccess = Nothing
            Dim sRecordType As String = String.Empty

            strCommand = " delete from  recordlock where recordid=? and createdby=?"
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    objDBAccess = New DBAccess()
                Else
                    objDBAccess = New DBAccess(sConnString, sProviderString)
                End If
                arrParameters.Add(New CPDBParameter("@RecordId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sEntityId)))
                arrParameters.Add(New CPDBParameter("@createdby", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sRid)))
                ' No rows affected is not checked, so this call succeeds whether or not a lock
                ' existed.
                objDBAccess.ExecuteNonQuery(strCommand, arrParameters, CommandType.Text, 0)

            Catch ex As Exception
                ' Failures are logged and swallowed; deleting a lock that does not exist is also
                ' silent.
                RaiseErrorToEventLog(COL_TOTEXTVALUE, EventLogEntryType.Error, ex)
            End Try

        End Sub
#End Region
    End Class

End Namespace
