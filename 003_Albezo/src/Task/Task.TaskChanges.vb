' Data-access routines for the partial Task class, used when a task and its related rows are read,
' checked and saved. Private helpers that write take the caller's DBAccess and run through
' ExecuteWithTran, so their changes join whatever transaction the caller holds. Helpers that only
' read, and the public entry points, open their own DBAccess from msConnectionString and
' msProvider, or the default constructor when no string is set. The public methods validate
' changes through CPPrepareData, save dependencies and publish demand changes, check billing roles
' and toggle flags on task assignments. Failures are rethrown as a new Exception whose message
' starts with msOBJECT_NAME and the method name, keeping only the inner message.
Imports System.Text
Imports System.Xml
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.CPUtilities
Imports Albezo.CommonServices.Framework
Imports Albezo.CommonServices.DataAccess
Imports Albezo.BusinessServices.Publishers
Imports Albezo.BusinessServices.ResourceScheduling

Namespace Task
    Partial Public Class Task

#Region "Factory - Private Methods"

#Region " CheckExistWorkDefault "
        ''' <summary>
        ''' Reports whether a TaskWorkDefaults row exists for the task. It reads through its own
        ''' connection rather than oDbAccess, so it does not see rows written but not yet committed
        ''' on the caller's transaction. The NOLOCK hint may still let it see other sessions'
        ''' uncommitted rows. An id that fails ValidateGuidList returns False without any query.
        ''' </summary>
        Private Function CheckExistWorkDefault(ByVal sTaskId As String, ByRef oDbAccess As DBAccess) As Boolean
            Dim sSql As String = String.Empty
            Dim oReader As IDataReader = Nothing
            Dim bValue As Boolean = False
            Dim oCPDatabaseAccess As DBAccess = Nothing
            Dim oParams As New ArrayList

            If Not ValidateGuidList(sTaskId) Then Return bValue

            Try

                ' A connection string longer than one character selects the explicit connection
                ' and provider; otherwise DBAccess falls back to its own default. The same choice
                ' is repeated in every method here that opens a connection.
                If msConnectionString.Length > 1 Then
                    oCPDatabaseAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oCPDatabaseAccess = New DBAccess()
                End If

                sSql = "SELECT TaskId " & _
                        "from TaskWorkDefaults  WITH (NOLOCK) " & _
                        "where TaskId=?"


                oParams.Add(New CPDBParameter("@TaskId", System.Data.DbType.Guid, New Guid(sTaskId.ToUpper())))

                oReader = oCPDatabaseAccess.ExecuteReader(sSql, oParams, CommandType.Text)
                ' Only the presence of a first row matters; the selected TaskId value is never
                ' read.
                If oReader.Read Then
                    bValue = True
                End If

            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1} -> {2}", msOBJECT_NAME, "CheckExistWorkDefault", ex.Message))
            Finally
                ' Reader, parameter list and connection are released on success and on failure
                ' alike, so the pooled connection is returned even when the query throws.
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                    oReader = Nothing
                End If
                If Not oParams Is Nothing Then
                    oParams.Clear()
                    oParams = Nothing
                End If
                If Not oCPDatabaseAccess Is Nothing Then
                    oCPDatabaseAccess.ReleaseObjects()
                    oCPDatabaseAccess = Nothing
                End If
            End Try
            Return bValue
        End Function
#End Region
#Region " GetDateDiff "

#Region "GetDateDiff (Factory)"
        ''' <summary>
        ''' Compares the task's stored PlannedStart and PlannedFinish with the values now on the
        ''' object and writes the change in whole days to PlannedStartDiff and PlannedFinishDiff. It
        ''' must run before the new dates are saved, because it reads the old ones from Tasks.
        ''' Deleted tasks are excluded by the query.
        ''' </summary>
        Private Sub GetDateDiff(ByVal sTaskId As String, ByRef oDbAccess As DBAccess)
            Dim oParams As New ArrayList
            Dim oCPDatabaseAccess As DBAccess = Nothing
            Dim sSql As String = String.Empty
            Dim oReader As IDataReader = Nothing
            Dim PreviousPlannedStart As DateTime
            Dim PreviousPlannedFinish As DateTime

            If Not ValidateGuidList(sTaskId) Then Return

            Try


                If msConnectionString.Length > 1 Then
                    oCPDatabaseAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oCPDatabaseAccess = New DBAccess()
                End If

                sSql = "SELECT PlannedStart, PlannedFinish FROM Tasks  WITH (NOLOCK) WHERE TaskId = ? AND Deleted = 0"

                oParams.Add(New CPDBParameter("@TaskId", System.Data.DbType.Guid, New Guid(sTaskId.ToUpper())))

                oReader = oCPDatabaseAccess.ExecuteReader(sSql, oParams, CommandType.Text)
                ' When no row is found, both locals keep DateTime.MinValue, so the checks below
                ' leave both diff properties unchanged.
                If oReader.Read Then
                    PreviousPlannedStart = oReader.GetDateTime(0)
                    PreviousPlannedFinish = oReader.GetDateTime(1)
                End If

                If PreviousPlannedStart <> DateTime.MinValue And IsDate(Me.PlannedStart) Then
                    ' DateDiff counts day boundaries from the stored date to the new one. A start
                    ' moved three days later gives 3, and a start moved earlier gives a negative
                    ' number.
                    Me.PlannedStartDiff = DateDiff(DateInterval.Day, PreviousPlannedStart, Me.PlannedStart)
                End If

                If PreviousPlannedFinish <> DateTime.MinValue And IsDate(Me.PlannedFinish) Then
                    Me.PlannedFinishDiff = DateDiff(DateInterval.Day, PreviousPlannedFinish, Me.PlannedFinish)
                End If


            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1} -> {2}", msOBJECT_NAME, "GetDateDiff", ex.Message))
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                    oReader = Nothing
                End If
                If Not oParams Is Nothing Then
                    oParams.Clear()
                    oParams = Nothing
                End If
                If Not oCPDatabaseAccess Is Nothing Then
                    oCPDatabaseAccess.ReleaseObjects()
                    oCPDatabaseAccess = Nothing
                End If
            End Try
        End Sub
#End Region

#End Region
#Region " SaveProductAssociate "
        ''' <summary>
        ''' Syncs the task's ProductAssociate rows with a pipe-separated list of product ids. The
        ''' first id in the list is marked primary, ids not yet stored are inserted, stored ids
        ''' whose primary flag changed are updated, and stored ids missing from the list are
        ''' deleted. An empty ProductIds deletes every product row for the task; an empty TaskId
        ''' does nothing. All writes go through oDbAccess inside the caller's transaction. It
        ''' returns 1 whenever it does not throw.
        ''' </summary>
        Private Function SaveProductAssociate(ByVal TaskId As String, ByVal ProductIds As String, ByRef oDbAccess As DBAccess) As Long
            Dim sSql, S As String
            S = String.Empty
            Dim oParams As New ArrayList
            Dim arrIds() As String
            Dim IDX, Idxj As Int16
            Dim IsPrimary As Boolean
            Dim oReader As IDataReader = Nothing
            Dim oCPDatabaseAccess As DBAccess = Nothing

            Try
                If msConnectionString.Length > 1 Then
                    oCPDatabaseAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oCPDatabaseAccess = New DBAccess()
                End If
                If Len(TaskId) > 0 Then
                    If Len(ProductIds) > 0 Then
                        'Query for recordset for selected task id
                        sSql = "SELECT '00000000-0000-0000-0000-000000000000' ProductId, 0x0 PrimaryItem FROM ProductAssociate PA WITH (NOLOCK) WHERE EntityId = @EntityId AND EntityCode='TSK'
                         AND NOT EXISTS(SELECT TOP 1 1   FROM ProductAssociate PA  WITH (NOLOCK) WHERE EntityId = @EntityId AND EntityCode='TSK' AND PrimaryItem =0x1)
                         UNION  
                         SELECT PA.ProductId, pa.PrimaryItem FROM ProductAssociate PA  WITH (NOLOCK) WHERE EntityId = @EntityId AND EntityCode='TSK'
                         ORDER BY PrimaryItem Desc, ProductId ASC "

                        oParams.Add(New CPDBParameter("@EntityId", System.Data.DbType.Guid, New Guid(TaskId.ToUpper())))
                        oReader = oCPDatabaseAccess.ExecuteReader(sSql, oParams, CommandType.Text)
                        ' S becomes a string such as "{ID1}|{ID2}|", upper-cased and braced. It is
                        ' scanned below with InStr, so an id in ProductIds is found only if it is
                        ' written in that same braced, upper-case form.
                        While oReader.Read
                            S = S & "{" & oReader.GetValue(0).ToString().ToUpper & "}" & "|"
                        End While
                        If Not oReader Is Nothing Then
                            oReader.Close()
                            oReader.Dispose()
                            oReader = Nothing
                        End If
                        ' The read connection is released as soon as S is built. Later writes use
                        ' oDbAccess, not this connection.
                        If Not oCPDatabaseAccess Is Nothing Then
                            oCPDatabaseAccess.ReleaseObjects()
                        End If

                        'Seperate array part into array
                        arrIds = Split(ProductIds, "|")
                        'Check and add new record for discrete products if not exist
                        For IDX = 0 To UBound(arrIds)
                            If IDX = 0 Then
                                IsPrimary = True
                            Else
                                IsPrimary = False
                            End If
                            ' Idxj is the 1-based position of the id inside S, or 0 when it is not
                            ' stored. Position 1 means the id heads S, which the query's ordering
                            ' reserves for the current primary row.
                            Idxj = InStr(S, arrIds(IDX))  '{33333333-3333-3333-3333-333333333333}|{6C004595-D7E5-402C-8AB7-5DFAA4B2EA94}|
                            Dim checkArrId As Guid = New Guid(arrIds(IDX))
                            ' Entries that parse to Guid.Empty are skipped for insert and update.
                            ' A value that is not a GUID at all makes the constructor throw, which
                            ' aborts the whole save through the Catch below.
                            If checkArrId.Equals(Guid.Empty) Then
                                Continue For
                            End If
                            If Idxj = 0 Then
                                'Add a new product record
                                sSql = "INSERT INTO ProductAssociate VALUES(NewId(),?,'TSK',?,?) "
                                oParams = New ArrayList
                                oParams.Add(New CPDBParameter("@EntityId", System.Data.DbType.Guid, New Guid(TaskId.ToUpper())))
                                oParams.Add(New CPDBParameter("@ProductId", System.Data.DbType.Guid, New Guid(arrIds(IDX))))
                                oParams.Add(New CPDBParameter("@PrimaryItem", System.Data.DbType.Boolean, IsPrimary))

                                oDbAccess.ExecuteWithTran(sSql, oParams, CommandType.Text, 0)

                            ElseIf (Idxj = 1 And Not IsPrimary) Or (Idxj > 1 And IsPrimary) Then

                                'Update the record if needed
                                sSql = "UPDATE ProductAssociate SET PrimaryItem=? WHERE EntityId=? AND EntityCode='TSK' AND ProductId=?"
                                oParams = New ArrayList
                                oParams.Add(New CPDBParameter("@PrimaryItem", System.Data.DbType.Boolean, IsPrimary))
                                oParams.Add(New CPDBParameter("@EntityId", System.Data.DbType.Guid, New Guid(TaskId.ToUpper())))
                                oParams.Add(New CPDBParameter("@ProductId", System.Data.DbType.Guid, New Guid(arrIds(IDX))))

                                oDbAccess.ExecuteWithTran(sSql, oParams, CommandType.Text, 0)

                            End If
                        Next

                        'Delete unselected products
                        sSql = "DELETE FROM ProductAssociate WHERE EntityId = ? AND EntityCode='TSK' AND ProductId NOT IN("
                        ' One "?" is added per list entry, so three ids give "NOT IN(?,?,?)". The
                        ' trailing comma is trimmed before the bracket is closed.
                        For IDX = 0 To UBound(arrIds)
                            sSql = sSql & "?,"
                        Next
                        sSql = Left(sSql, Len(sSql) - 1)
                        sSql = sSql & ")"

                        oParams = New ArrayList
                        oParams.Add(New CPDBParameter("@EntityId", System.Data.DbType.Guid, New Guid(TaskId.ToUpper())))

                        ' The parameters are added in the same order as the placeholders. The
                        ' numbered names only keep them distinct, because binding is positional.
                        For IDX = 0 To UBound(arrIds)
                            oParams.Add(New CPDBParameter("@ProductId" & IDX.ToString, System.Data.DbType.Guid, New Guid(arrIds(IDX))))
                        Next
                        oDbAccess.ExecuteWithTran(sSql, oParams, CommandType.Text, 0)

                    Else
                        'Delete unselected products
                        sSql = "DELETE FROM ProductAssociate WHERE EntityId = ? AND EntityCode='TSK'"

                        oParams = New ArrayList
                        oParams.Add(New CPDBParameter("@EntityId", System.Data.DbType.Guid, New Guid(TaskId.ToUpper())))
                        oDbAccess.ExecuteWithTran(sSql, oParams, CommandType.Text, 0)

                    End If

                End If
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1} -> {2}", msOBJECT_NAME, "SaveProductAssociate", ex.Message))
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                    oReader = Nothing
                End If
                If Not oParams Is Nothing Then
                    oParams.Clear()
                    oParams = Nothing
                End If
                If Not oCPDatabaseAccess Is Nothing Then
                    oCPDatabaseAccess.ReleaseObjects()
                    oCPDatabaseAccess = Nothing
                End If

            End Try
            Return 1
        End Function
#End Region
#End Region

#Region " AddRequestEntity "

        ''' <summary>
        ''' Links the task to the request held in the RequestId property by calling the
        ''' AddRequestEntity procedure, with type "T" and action "C", on the caller's transaction.
        ''' It returns 1 even when sTaskId fails validation and nothing is written. RequestId must
        ''' parse as a GUID, or the call throws.
        ''' </summary>
        Private Function AddRequestEntity(ByVal sTaskId As String, ByRef oDbAccess As DBAccess) As Long

            Dim oParams As New ArrayList

            If Not ValidateGuidList(sTaskId) Then Return 1

            Try
                oParams.Add(New CPDBParameter("@RequestId", System.Data.DbType.Guid, New Guid(RequestId.ToUpper())))
                oParams.Add(New CPDBParameter("@type", System.Data.DbType.String, "T"))
                oParams.Add(New CPDBParameter("@EntityId", System.Data.DbType.Guid, New Guid(sTaskId.ToUpper())))
                oParams.Add(New CPDBParameter("@action", System.Data.DbType.String, "C"))

                oDbAccess.ExecuteWithTran("AddRequestEntity", oParams, CommandType.StoredProcedure, 0)


            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1} -> {2}", msOBJECT_NAME, "AddRequestEntity", ex.Message))
            Finally

                If Not oParams Is Nothing Then
                    oParams.Clear()
                    oParams = Nothing
                End If

            End Try
            Return 1

        End Function

#End Region
#Region " DeleteRequestEntity "

        ''' <summary>
        ''' Removes the task's link to oldRequestId through the DeleteRequestEntity procedure on the
        ''' caller's transaction. If either id fails validation, it returns 1 without any call. It
        ''' mirrors AddRequestEntity, so moving a task between requests pairs this call with that
        ''' one.
        ''' </summary>
        Private Function DeleteRequestEntity(ByVal sTaskId As String, ByVal oldRequestId As String, ByRef oDbAccess As DBAccess) As Long
            Dim oParams As New ArrayList

            If Not ValidateGuidList(sTaskId) Then Return 1
            If Not ValidateGuidList(oldRequestId) Then Return 1

            Try

                oParams.Add(New CPDBParameter("@RequestId", System.Data.DbType.Guid, New Guid(oldRequestId.ToUpper())))
                oParams.Add(New CPDBParameter("@type", System.Data.DbType.String, "T"))
                oParams.Add(New CPDBParameter("@EntityId", System.Data.DbType.Guid, New Guid(sTaskId.ToUpper())))
                oDbAccess.ExecuteWithTran("DeleteRequestEntity", oParams, CommandType.StoredProcedure, 0)

            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1} -> {2}", msOBJECT_NAME, "DeleteRequestEntity", ex.Message))
            Finally
                If Not oParams Is Nothing Then
                    oParams.Clear()
                    oParams = Nothing
                End If
            End Try

            Return 1

        End Function

#End Region

#Region "ValidateTaskChanges"

        ''' <summary>
        ''' Asks the CPPrepareData procedure to check the changes described by strXML, and returns
        ''' True only when the reply's /reply/status node holds "0". The raw reply is handed back
        ''' through sReturnVal so the caller can show messages from it. Invalid resource or process
        ''' ids return False without any call.
        ''' </summary>
        Public Function ValidateTaskChanges(ByVal sResourceId As String, ByVal strXML As String, ByVal sType As String, ByVal sProcessId As String, ByVal bExternal As Boolean, ByRef sReturnVal As String) As Boolean
            Dim oCPDatabaseAccess As DBAccess = Nothing
            Dim oParams As New ArrayList
            Dim oReader As IDataReader = Nothing
            Dim bValue As Boolean = False
            Dim msXMLDoc As New XmlDocument
            Dim statusValue As String = String.Empty
            Dim sbReturnVal As New StringBuilder


            If Not CPUtilities.ValidateGuidList(sResourceId) Or Not CPUtilities.ValidateGuidList(sProcessId) Then Return bValue


            Try

                If msConnectionString.Length > 1 Then
                    oCPDatabaseAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oCPDatabaseAccess = New DBAccess()
                End If

                oParams.Add(New CPDBParameter("@RequestId", System.Data.DbType.Guid, New Guid(sProcessId.ToUpper())))
                oParams.Add(New CPDBParameter("@TYPE", System.Data.DbType.String, sType))
                oParams.Add(New CPDBParameter("@ResourceId", System.Data.DbType.Guid, New Guid(sResourceId.ToUpper())))
                oParams.Add(New CPDBParameter("@STRXML", System.Data.DbType.String, strXML))
                ' The view and scenario ids are always sent as NULL from here.
                oParams.Add(New CPDBParameter("@RMVViewId", System.Data.DbType.Guid, System.DBNull.Value))
                oParams.Add(New CPDBParameter("@RMVScenarioId", System.Data.DbType.Guid, System.DBNull.Value))
                oParams.Add(New CPDBParameter("@bExternal", System.Data.DbType.Boolean, bExternal))

                ' The procedure streams its XML reply as one or more rows of text.
                ' SequentialAccess and a 600-second timeout suit a long reply, and each row's
                ' first column is appended in order to rebuild the document.
                oReader = oCPDatabaseAccess.ExecuteReader("CPPrepareData", oParams, System.Data.CommandType.StoredProcedure, CommandBehavior.SequentialAccess, 600)
                If oReader.Read Then
                    sbReturnVal.Append(oReader.GetString(0))
                    While oReader.Read
                        sbReturnVal.Append(oReader.GetString(0))
                    End While
                End If
                ' sReturnVal is set before parsing, so the caller still receives the raw reply if
                ' LoadXml or the status lookup below throws.
                sReturnVal = sbReturnVal.ToString()

                msXMLDoc.LoadXml(sbReturnVal.ToString())
                If (msXMLDoc.ChildNodes.Count > 0) Then
                    ' A reply without a /reply/status node makes SelectSingleNode return Nothing.
                    ' The InnerText access then throws, and the error is rewrapped below.
                    statusValue = msXMLDoc.SelectSingleNode("/reply/status").InnerText
                End If

                If statusValue = "0" Then
                    bValue = True
                Else
                    bValue = False
                End If

            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1} -> {2}", msOBJECT_NAME, "ValidateTaskChanges", ex.Message))
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                    oReader = Nothing
                End If
                If Not oCPDatabaseAccess Is Nothing Then
                    oCPDatabaseAccess.ReleaseObjects()
                    oCPDatabaseAccess = Nothing
                End If
            End Try
            Return bValue
        End Function


#End Region
#Region "SaveTaskChanges"
        ''' <summary>
        ''' Runs SaveProjTaskDependencies for the resource, request and type, then publishes the
        ''' affected demands as task-assignment changes. The procedure's first result set lists
        ''' updated ids and its optional second set lists deleted ids. It returns 0 without touching
        ''' the database when resourceId or processId is Guid.Empty, and 1 after publishing.
        ''' sessionId is passed only to the publisher.
        ''' </summary>
        Public Function SaveTaskChanges(resourceId As Guid, sessionId As Guid, processId As Guid, type As String) As Integer
            If resourceId = Guid.Empty OrElse processId = Guid.Empty Then
                Return 0
            End If

            Dim updates = New List(Of DemandChange)
            Dim deletions = New List(Of DemandChange)

            Try
                Using oDatabaseAccess As DBAccess = If(msConnectionString.Length > 1, New DBAccess(msConnectionString, msProvider), New DBAccess())
                    Dim getResults As IDataReader = oDatabaseAccess.ExecuteReader("SaveProjTaskDependencies",
                                                                                  New ArrayList() From {
                                                                             New CPDBParameter("@ResourceId", DbType.Guid, resourceId),
                                                                             New CPDBParameter("@RequestId", DbType.Guid, processId),
                                                                             New CPDBParameter("@Type", DbType.String, type)
                                                                         }, CommandType.StoredProcedure, CommandBehavior.Default, miCommandTimeout)
                    ' The reader is disposed in its own Finally, inside the Using, so it is closed
                    ' before the connection is released even if reading a row fails.
                    Try
                        While getResults.Read()
                            updates.Add(New DemandChange(ChangeType.Update, getResults.GetGuid(0)))
                        End While
                        ' A missing second result set leaves deletions empty, and only updates are
                        ' published.
                        If getResults.NextResult() Then
                            While getResults.Read()
                                deletions.Add(New DemandChange(ChangeType.Delete, getResults.GetGuid(0)))
                            End While
                        End If
                    Finally
                        If getResults IsNot Nothing Then
                            getResults.Dispose()
                        End If
                    End Try
                End Using
                ' Publishing happens after the Using block, so the connection is already released.
                ' Deletions are sent before updates. Outside a web request HttpContext.Current is
                ' Nothing, and the null-conditional passes Nothing as the URL instead of throwing.
                DemandChangePublisher.PublishDemandChanges(resourceId, sessionId, (Web.HttpContext.Current?.Request.Url), deletions, DemandType.TaskAssignment)
                DemandChangePublisher.PublishDemandChanges(resourceId, sessionId, (Web.HttpContext.Current?.Request.Url), updates, DemandType.TaskAssignment)

            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1} -> {2}", msOBJECT_NAME, "SaveTaskChanges", ex.Message))
            End Try

            Return 1
        End Function

#End Region
#Region "SaveTaskDependency"
        ''' <summary>
        ''' Calls UpdateTaskDependencies on the caller's transaction for a whole request, resource
        ''' and type. The parent task, task and project ids are sent as NULL, so the procedure is
        ''' not limited to a single task. Either id string must parse as a GUID, or the call throws.
        ''' The wrapped error message uses the label "UpdateTaskDependency".
        ''' </summary>
        Private Function SaveTaskDependency(ByVal sRequestId As String, ByVal sResourceId As String, ByVal sType As String, ByRef oDbAccess As DBAccess) As Long


            Dim oParams As New ArrayList


            Try
                oParams.Add(New CPDBParameter("@RequestId", System.Data.DbType.Guid, New Guid(sRequestId.ToUpper())))
                oParams.Add(New CPDBParameter("@Type", System.Data.DbType.String, sType))
                oParams.Add(New CPDBParameter("@ResourceId", System.Data.DbType.Guid, New Guid(sResourceId.ToUpper())))
                oParams.Add(New CPDBParameter("@ParentTaskId", System.Data.DbType.Guid, System.DBNull.Value))
                oParams.Add(New CPDBParameter("@TaskId", System.Data.DbType.Guid, System.DBNull.Value))
                oParams.Add(New CPDBParameter("@ProjectId", System.Data.DbType.Guid, System.DBNull.Value))
                oDbAccess.ExecuteWithTran("UpdateTaskDependencies", oParams, CommandType.StoredProcedure, 0)

            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1} -> {2}", msOBJECT_NAME, "UpdateTaskDependency", ex.Message))
            Finally
                If Not oParams Is Nothing Then
                    oParams.Clear()
                    oParams = Nothing
                End If
            End Try
            Return 1

        End Function

#End Region
#Region "ValidateBillingRole"
        ''' <summary>
        ''' Checks the billing roles described in strXML against the engagement through the
        ''' ValidateBillingRole procedure, which reports its verdict in an Int16 output parameter.
        ''' Any non-zero output returns True. Zero, or a null output table, returns False. An
        ''' engagement id that fails validation returns False without a call.
        ''' </summary>
        Public Function ValidateBillingRole(ByVal sEngagementId As String, ByVal strXML As String) As Boolean
            Dim oDbAccess As DBAccess = Nothing
            Dim oParams As New ArrayList
            Dim iValidBillingRole As Int16 = 0
            Dim oOutputParam As Hashtable = Nothing

            If Not CPUtilities.ValidateGuidList(sEngagementId) Then Return False


            Try
                If msConnectionString.Length > 1 Then
                    oDbAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oDbAccess = New DBAccess()
                End If

                oParams.Add(New CPDBParameter("@EngagementId", System.Data.DbType.Guid, New Guid(sEngagementId.ToUpper())))
                oParams.Add(New CPDBParameter("@STRXML", System.Data.DbType.String, strXML))
                oParams.Add(New CPDBParameter("@ValidBillingRole", System.Data.DbType.Int16, 0, ParameterDirection.Output))

                oOutputParam = oDbAccess.ExecuteSPWithOutputValue("ValidateBillingRole", oParams, CommandType.StoredProcedure, miCommandTimeout)
                If Not oOutputParam Is Nothing Then
                    ' The output value is read back by the same parameter name it was declared
                    ' with above, so renaming either one breaks the lookup.
                    iValidBillingRole = oOutputParam("@ValidBillingRole")
                End If

            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1} -> {2}", msOBJECT_NAME, "ValidateBillingRole", ex.Message))
            Finally
                If Not oDbAccess Is Nothing Then
                    oDbAccess.ReleaseObjects()
                    oDbAccess = Nothing
                End If
            End Try

            If iValidBillingRole = 0 Then
                Return False
            Else
                Return True
            End If
        End Function
#End Region

        ''' <summary>
        ''' Sets StatusNotRequired on every non-deleted assignment of the task and stamps UpdatedOn
        ''' and UpdatedBy. Only "1" and "0" build a statement; any other value writes nothing. It
        ''' uses its own connection, not a caller's transaction, and returns 1 in every case that
        ''' does not throw. The UpdatedBy property must parse as a GUID.
        ''' </summary>
        Public Function SaveTAStatusNotRequired(ByVal sTaskId As String, ByVal sStatusNotRequired As String) As Long
            Dim oCPDatabaseAccess As DBAccess = Nothing
            Dim oParams As New ArrayList
            Dim sSql As String = String.Empty

            If Not ValidateGuidList(sTaskId) Then Return 1

            Try

                If msConnectionString.Length > 1 Then
                    oCPDatabaseAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oCPDatabaseAccess = New DBAccess()
                End If
                If sStatusNotRequired = "1" Then
                    sSql = "Update TaskAssignment " & _
                          "SET StatusNotRequired=1,UpdatedOn=GetDate(),UpdatedBy=?  " & _
                          "FROM TaskAssignment " & _
                          "WHERE Deleted=0 AND TaskId= ? "
                ElseIf sStatusNotRequired = "0" Then
                    sSql = "Update TaskAssignment " & _
                          "SET StatusNotRequired=0,UpdatedOn=GetDate(),UpdatedBy=?  " & _
                          "FROM TaskAssignment " & _
                          "WHERE Deleted=0 AND TaskId= ? "
                End If
                ' Parameters are bound by position, so UpdatedBy must be added before TaskId to
                ' match the order of the placeholders.
                If sSql <> String.Empty Then
                    oParams.Add(New CPDBParameter("@UpdatedBy", System.Data.DbType.Guid, New Guid(UpdatedBy.ToUpper())))
                    oParams.Add(New CPDBParameter("@TaskId", System.Data.DbType.Guid, New Guid(sTaskId.ToUpper())))

                    oCPDatabaseAccess.ExecuteNonQuery(sSql, oParams, CommandType.Text, miCommandTimeout)
                End If
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1} -> {2}", msOBJECT_NAME, "SaveTAStatusNotRequired", ex.Message))
            Finally
                If Not oCPDatabaseAccess Is Nothing Then
                    oCPDatabaseAccess.ReleaseObjects()
                    oCPDatabaseAccess = Nothing
                End If
            End Try
            Return 1
        End Function
        ''' <summary>
        ''' Same pattern as SaveTAStatusNotRequired, applied to the IncludeInRD flag. Values other
        ''' than "1" and "0" leave the rows untouched, and 1 is returned whether or not anything was
        ''' written.
        ''' </summary>
        Public Function SaveTAIncludeInRD(ByVal sTaskId As String, ByVal sIncludeInRD As String) As Long
            Dim oCPDatabaseAccess As DBAccess = Nothing
            Dim oParams As New ArrayList
            Dim sSql As String = String.Empty

            If Not ValidateGuidList(sTaskId) Then Return 1

            Try

                If msConnectionString.Length > 1 Then
                    oCPDatabaseAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oCPDatabaseAccess = New DBAccess()
                End If
                If sIncludeInRD = "1" Then
                    sSql = "Update TaskAssignment " & _
                          "SET IncludeInRD=1,UpdatedOn=GetDate(),UpdatedBy=?  " & _
                          "FROM TaskAssignment " & _
                          "WHERE Deleted=0 AND TaskId= ? "
                ElseIf sIncludeInRD = "0" Then
                    sSql = "Update TaskAssignment " & _
                          "SET IncludeInRD=0,UpdatedOn=GetDate(),UpdatedBy=?  " & _
                          "FROM TaskAssignment " & _
                          "WHERE Deleted=0 AND TaskId= ? "
                End If
                If sSql <> String.Empty Then
                    oParams.Add(New CPDBParameter("@UpdatedBy", System.Data.DbType.Guid, New Guid(UpdatedBy.ToUpper())))
                    oParams.Add(New CPDBParameter("@TaskId", System.Data.DbType.Guid, New Guid(sTaskId.ToUpper())))

                    oCPDatabaseAccess.ExecuteNonQuery(sSql, oParams, CommandType.Text, miCommandTimeout)
                End If
            Catch ex As Exception
                Throw New Exception(String.Format("{0}.{1} -> {2}", msOBJECT_NAME, "SaveTAIncludeInRD", ex.Message))
            Finally
                If Not oCPDatabaseAccess Is Nothing Then
                    oCPDatabaseAccess.ReleaseObjects()
                    oCPDatabaseAccess = Nothing
                End If
            End Try
            Return 1

        End Function

        ''' <summary>
        ''' Adds a column, type and value entry to the hashtable under ColumnName. When the key
        ''' already exists, the call is ignored, so the first value set for a column wins and later
        ''' calls cannot overwrite it.
        ''' </summary>
        Public Sub SetTaskProperty(ByRef oHashTable As Hashtable, ByVal ColumnName As String, ByVal DataType As DbType, ByVal Value As Object)
            Dim oParam As New Task.CPStructure

            If oHashTable.ContainsKey(ColumnName) Then Exit Sub

            oParam.CPColumnName = ColumnName
            oParam.CPDataType = DataType
            oParam.CPValue = Value

            oHashTable.Add(ColumnName, oParam)


        End Sub

        ''' <summary>
        ''' Returns the column's ordinal, or -1 when the column is absent or holds DBNull in the
        ''' current row. The reader must already be positioned on a row, because the value is read
        ''' to test for DBNull. Any exception from either lookup is swallowed and also gives -1.
        ''' </summary>
        Public Function GetColumnPosition(ByRef oReader As IDataReader, ByVal sColumnName As String) As Int16
            Dim iIdx As Int16

            Try
                iIdx = oReader.GetOrdinal(sColumnName)
                If IsDBNull(oReader.Item(iIdx)) Then iIdx = -1
            Catch ex As Exception
                iIdx = -1
            End Try

            Return iIdx


        End Function

    End Class
End Namespace
