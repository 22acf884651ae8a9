' Reads request and opportunity details for workflow history, and approves a batch of workflow
' step instances. RequestApproved stores the caller's token in _oToken and then calls Approved.
' Approved walks each row of the first table: it reassigns the request or stamps the opportunity,
' logs any assignment change, completes the step with its shape's default status and hands it to
' the shape's process. The three read helpers use sConnString and sProviderString when a
' connection string is set. Approved and GetDefaultStatus always use the default DBAccess
' constructor, and every helper releases its DBAccess in Finally.
Imports Albezo.Core
Imports System.Data
Imports System.Text
Imports Albezo.CommonServices.DataAccess
Imports Albezo.Workflow

Namespace Workflow.Entity
    ''' <summary>
    ''' Approved reads the token from _oToken rather than from a parameter, so approval must go
    ''' through RequestApproved, which sets it first.
    ''' </summary>
    Public Class Request
        'Declaring class variables
        Private oTrans As IDbTransaction
        Private oAdapter As IDataAdapter
        Private oReader As IDataReader

        ''' <summary>
        ''' Set only by RequestApproved and passed to every provider, shape, step and log call made
        ''' during approval.
        ''' </summary>
        Private _oToken As Core.SecurityToken

        'Property variables defined for strong typing.
        Public sConnString As String = String.Empty
        Public sProviderString As String = "SqlClient"
        ''' <summary>
        ''' Passed to ExecuteReader by the read helpers only; the update in Approved and the lookup
        ''' in GetDefaultStatus pass 0 instead.
        ''' </summary>
        Public iCommandTimeOut As Integer = 30

        ''' <summary>
        ''' Filled by getRequestHistory, where resourceID comes from the CreatedBy column; if no row
        ''' matches, every field stays Nothing.
        ''' </summary>
        Public Structure RequestHistory
            Public requestID As String
            Public customerID As String
            Public engagementID As String
            Public resourceID As String


        End Structure

        ''' <summary>
        ''' Filled by getOpportunityHistory: resourceID is CreatedBy, name is the updater's name
        ''' from Resources or Contact, and UpdatebyID is the raw Updatedby value.
        ''' </summary>
        Public Structure OpportunityHistory
            Public opportunityID As String
            Public customerID As String
            Public resourceID As String
            Public CustomerHistoryTracking As Boolean
            Public name As String
            Public UpdatebyID As String


        End Structure

        ''' <summary>
        ''' Get the Project and engagement ID for the request
        ''' </summary>
        ''' <param name="oToken"></param>
        ''' <param name="strRequestID"></param>
        ''' <returns>new class instance of the Request </returns>
        ''' <remarks></remarks>
        Public Function GetRequestHistoryInfo(ByVal oToken As Core.SecurityToken, _
        ByVal strRequestID As String) As RequestHistory

            Try

                ' oToken is not used; the lookup depends only on the request ID and the connection
                ' fields.
                Return getRequestHistory(strRequestID)

            Catch ex As Exception
                ' The wrapper keeps the original message and chains the caught exception as the
                ' inner exception.
                Throw New Exception(ex.Message, ex) ' Preserve the inner exceptions
            End Try

        End Function

        ''' <summary>
        ''' Get the Project and engagement ID for the request
        ''' </summary>
        ''' <param name="oToken"></param>
        ''' <param name="strOpportunityID"></param>
        ''' <returns>new class instance of the Opportunity </returns>
        ''' <remarks></remarks>
        Public Function GetOpportunityHistoryInfo(ByVal oToken As Core.SecurityToken, _
        ByVal strOpportunityID As String) As OpportunityHistory

            Try

                Return getOpportunityHistory(strOpportunityID)

            Catch ex As Exception
                Throw New Exception(ex.Message, ex) ' Preserve the inner exceptions
            End Try

        End Function

        ''' <summary>
        ''' Approves the workflow steps of the request
        ''' </summary>
        ''' <param name="oToken"></param>
        ''' <param name="oDataSet"></param>
        ''' <returns>True if a step was already locked by another process</returns>
        ''' <remarks></remarks>
        Public Function RequestApproved(ByVal oToken As Core.SecurityToken, _
        ByVal oDataSet As DataSet) As Boolean

            Try
                _oToken = oToken
                ' The token is stored before Approved runs because Approved reads _oToken;
                ' ResourceId becomes the updatedBy value and the source of the updater's name in
                ' trace text.
                Return Approved(oDataSet, oToken.ResourceId)

            Catch ex As Exception
                Throw New Exception(ex.Message, ex) ' Preserve the inner exceptions
            End Try

        End Function

        ''' <summary>
        ''' get the Customer id and engagement id for the RequestID
        ''' </summary>
        ''' <param name="strRequestID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function getRequestHistory(ByVal strRequestID As String) As RequestHistory
            Dim strSQL As New StringBuilder
            Dim oReader As IDataReader = Nothing
            Dim oRequest As New RequestHistory
            Dim DBParamList As ArrayList
            Dim oDBAccess As DBAccess = Nothing
            DBParamList = New ArrayList

            Try

                'Performs the initilization of the data objects
                If String.Compare(sConnString, String.Empty) = 0 Then
                    ' An empty connection string means the DBAccess defaults are used, and
                    ' sProviderString is ignored.
                    oDBAccess = New DBAccess()
                Else
                    oDBAccess = New DBAccess(sConnString, sProviderString)
                End If

                ' The ? placeholders are positional, so the parameter list must follow their
                ' order; the parameter name is only a label.
                strSQL.Append("select RequestID, CustomerID, EngagementID, CreatedBy from Request where RequestID = ?")


                ' New Guid throws on a string that is not a GUID, and the Catch below rewraps that
                ' failure.
                DBParamList.Add(New CPDBParameter("@RequestID", DbType.Guid, New Guid(strRequestID)))


                ' CloseConnection ties the connection's lifetime to the reader, so closing the
                ' reader in Finally also closes the connection.
                oReader = oDBAccess.ExecuteReader(strSQL.ToString(),
                    DBParamList, Data.CommandType.Text, CommandBehavior.CloseConnection, _
                    iCommandTimeOut)

                ' The list is cleared only after execution, because ExecuteReader still needs the
                ' parameters until then.
                DBParamList.Clear()

                'Reads the first row of the data reader
                If oReader.Read Then

                    'Populates the property variables
                    oRequest.customerID = oReader.GetValue(1).ToString()
                    ' Ordinals follow the select list: 1 is CustomerID, 2 EngagementID and 3
                    ' CreatedBy, while column 0 is read past.
                    oRequest.engagementID = oReader.GetValue(2).ToString()
                    oRequest.resourceID = oReader.GetValue(3).ToString()
                    ' requestID is copied from the argument instead of column 0, so it is set only
                    ' when a row was found.
                    oRequest.requestID = strRequestID

                End If

            Catch ex As Exception
                ' Unlike the public wrappers, this passes ex.InnerException, so the new exception
                ' carries the message of ex but chains to whatever ex itself wrapped.
                Throw New Exception(ex.Message, ex.InnerException)
            Finally

                ' The reader is closed before DBAccess is released, on both the success and the
                ' error path.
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

            ' If Read returned False, the caller gets a default structure whose string fields are
            ' Nothing.
            Return oRequest
        End Function 'GetRequestHistoryInfo

        ''' <summary>
        ''' get the Customer id and opeation id for the opearation id
        ''' </summary>
        ''' <param name="strOpportunityID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function getOpportunityHistory(ByVal strOpportunityID As String) As OpportunityHistory
            Dim strSQL As New StringBuilder
            Dim oReader As IDataReader = Nothing
            Dim OOpportunity As New OpportunityHistory
            Dim DBParamList As ArrayList
            Dim oDBAccess As DBAccess = Nothing
            DBParamList = New ArrayList

            Try

                'Performs the initilization of the data objects
                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess()
                Else
                    oDBAccess = New DBAccess(sConnString, sProviderString)
                End If
                With strSQL
                    .Append(" select o.OpportunityID, o.CustomerID, o.CreatedBy, s.CustomerHistoryTracking, ")
                    ' The subquery looks for the updater among non-deleted resources and then
                    ' among contacts, and UNION drops a duplicate name.
                    .Append(" (select r.name from resources r where r.deleted = 0x0 and r.resourceid = o.Updatedby union select c.name from contact c where contactid = o.updatedby ) as Name, ")
                    ' The cross join attaches ServerSettings.CustomerHistoryTracking to the
                    ' opportunity row; only the first row read is used below.
                    .Append(" o.Updatedby from Opportunity o  WITH (NOLOCK) cross join ServerSettings s  WITH (NOLOCK) ")
                    .Append(" where o.OpportunityID = ? ")

                End With

                DBParamList.Add(New CPDBParameter("@OpportunityID", DbType.Guid, New Guid(strOpportunityID)))


                oReader = oDBAccess.ExecuteReader(strSQL.ToString(),
                    DBParamList, Data.CommandType.Text, CommandBehavior.CloseConnection, _
                    iCommandTimeOut)

                DBParamList.Clear()

                'Reads the first row of the data reader
                If oReader.Read Then
                    'Populates the property variables
                    OOpportunity.customerID = oReader.GetValue(1).ToString()
                    OOpportunity.resourceID = oReader.GetValue(2).ToString()
                    ' CBool throws on a DBNull setting, and the Catch rewraps that failure.
                    OOpportunity.CustomerHistoryTracking = CBool(oReader.GetValue(3))
                    OOpportunity.name = oReader.GetValue(4).ToString()
                    OOpportunity.UpdatebyID = oReader.GetValue(5).ToString()
                    OOpportunity.opportunityID = strOpportunityID

                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally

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

            Return OOpportunity
        End Function 'GetOpportunityHistoryInfo

        ''' <summary>
        ''' Builds the localized trace text for an assignment change, which needs a live HttpContext
        ''' because the locale comes from the Accept-Language header.
        ''' </summary>
        Private Function GetTraceForAssignment(sAssignmentName As String, sUpdatedByName As String) As String
            Dim sTraceMessage As String = String.Empty
            Dim sBaseStrForAssignment As String = String.Empty
            Dim oGlobalization As CommonServices.Globalization = New CommonServices.Globalization
            Dim oHttpRequest = System.Web.HttpContext.Current.Request
            oGlobalization.CP_SetLocale(oHttpRequest.ServerVariables("HTTP_ACCEPT_LANGUAGE"))
            Dim sLangCode As String = oGlobalization.LangId
            Dim sCodePage As String = oGlobalization.CodeId
            ' Three resource string IDs are fetched in one call and looked up by key below.
            Dim htStrings As Hashtable = oGlobalization.GetStrings(sLangCode, sCodePage, {"64473", "64474", "64475"})
            ' By default the assignment part uses string 64473 in place of a name. Each label and
            ' value pair is joined with the literal markers |2|| and |1||.
            sBaseStrForAssignment = htStrings("64474") & "|2||" & htStrings("64473") & "|1||"
            If sAssignmentName <> "" Then
                ' With an assignment name of X, the assignment part becomes text 64474, then
                ' |2||X|1||.
                sBaseStrForAssignment = htStrings("64474") & "|2||" & sAssignmentName & "|1||"
            End If
            ' An empty updater name gives an empty trace. A call such as ("Q", "U") returns text
            ' 64475, then |2||U|1||, then text 64474, then |2||Q|1||.
            If sUpdatedByName.Length > 0 Then
                sTraceMessage = htStrings("64475") & "|2||" & sUpdatedByName & "|1||" & sBaseStrForAssignment
            End If
            Return sTraceMessage
        End Function

        ''' <summary>
        ''' Looks up a display name for an ID that may belong to either a resource or a contact, and
        ''' returns an empty string when neither matches or the name is NULL.
        ''' </summary>
        Private Function GetNameOfUpdatedBy(strResourceID As String) As String
            Dim strSQL As New StringBuilder
            Dim oReader As IDataReader = Nothing
            Dim sName As String = String.Empty
            Dim DBParamList As ArrayList
            Dim oDBAccess As DBAccess = Nothing
            DBParamList = New ArrayList
            Try

                'Performs the initilization of the data objects
                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBAccess = New DBAccess()
                Else
                    oDBAccess = New DBAccess(sConnString, sProviderString)
                End If
                strSQL.Append("Select Name FROM Resources  WITH (NOLOCK) where ResourceId = ? ")
                strSQL.Append("Union ")
                strSQL.Append("Select Name FROM Contact  WITH (NOLOCK) where ContactId = ?")

                ' The same GUID is bound twice because each ? is filled positionally, one for the
                ' Resources branch and one for the Contact branch.
                DBParamList.Add(New CPDBParameter("@ResourceID", DbType.Guid, New Guid(strResourceID)))
                DBParamList.Add(New CPDBParameter("@ContactID", DbType.Guid, New Guid(strResourceID)))
                oReader = oDBAccess.ExecuteReader(strSQL.ToString(),
                    DBParamList, Data.CommandType.Text, CommandBehavior.CloseConnection, _
                    iCommandTimeOut)
                DBParamList.Clear()

                ' Only the first row of the UNION is read; a NULL name leaves sName empty.
                If oReader.Read AndAlso Not oReader.IsDBNull(0) Then
                    'Populates the property variables
                    sName = oReader.GetValue(0).ToString()
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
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

            Return sName
        End Function

        ''' <summary>
        ''' Returns True when any row's step was locked; every other row is still processed.
        ''' </summary>
        Private Function Approved(ByVal oDataSet As DataSet, ByVal strResourceID As String) As Boolean
            Dim oDataTable As New DataTable
            Dim oRow As DataRow
            Dim oProcessStepInstance As New Albezo.Workflow.ProcessInstance.ProcessStepInstance
            Dim sSql As String = String.Empty
            Dim oProcessLog As New Albezo.Workflow.ProcessInstance.ProcessLog
            Dim sStatus As String = String.Empty
            Dim oProvider As Shapes.Provider
            Dim sSqlRequest As String = String.Empty
            Dim sSqlQueue As String = String.Empty
            Dim sSqlNoResource As String = String.Empty
            Dim sSqlOpportunity As String = String.Empty
            Dim PrevAssignid As String = String.Empty
            Dim sOpportunity As String
            Dim strDefaultStatus As String
            Dim sTrace As String = String.Empty
            Dim sSql1 As String = String.Empty
            Dim oFiltersDialogs As Filters.Dialogs = New Filters.Dialogs
            Dim strNameOfUpdatedBy As String = String.Empty
            Dim atUserId As String = String.Empty
            Dim oDBAccess As DBAccess = Nothing
            Dim oDBParams As New ArrayList
            Dim sSqlString As String = String.Empty
            Dim counterror As Boolean = False
            Try

                oDBAccess = New DBAccess


                ' Placeholder orders differ by statement. Resource takes id, updatedBy, request,
                ' and queue takes id, updatedBy, request. No-resource takes updatedBy, request,
                ' and opportunity takes updatedBy, opportunity.
                sSqlRequest = " update Request set resourceid =?, queueid = null, updatedon=getdate(), updatedBy=?  where requestid = ? "
                sSqlQueue = " update Request set queueid = ? , resourceid = null, updatedon=getdate() , updatedBy=?  where requestid = ? "
                sSqlNoResource = " update Request set queueid = null , resourceid = null, updatedon=getdate() , updatedBy=?  where requestid = ? "
                sOpportunity = " update Opportunity set updatedon=getdate() , updatedBy=?  where Opportunityid = ? "

                ' The updater's name is looked up once and reused for every row's trace.
                strNameOfUpdatedBy = GetNameOfUpdatedBy(strResourceID)

                ' Only the first table is read; its rows must supply processstepinstanceid,
                ' assignementid, entityid, prevassignementid, assignementname,
                ' prevassignementname, steptype and resourceid.
                oDataTable = oDataSet.Tables(0)
                For Each oRow In oDataTable.Rows
                    ' Resetting PrevAssignid means an inactive or locked row leaves it empty, so
                    ' it never triggers the notification at the end of the loop.
                    PrevAssignid = String.Empty
                    sTrace = String.Empty
                    ' A row is processed only when its step is active and unlocked. A locked step
                    ' is logged as an error, and an inactive, unlocked step is skipped silently.
                    oProvider = New Shapes.Provider(_oToken, CType(oRow("processstepinstanceid"), String), "", "SqlClient")
                    'Check if the StepInstanceActive and not locked
                    If oProvider.oShape.IsStepActive(_oToken, oRow("processstepinstanceid")) = True AndAlso oProvider.oShape.CheckLock(_oToken, oRow("processstepinstanceid")) = False Then

                        ' A non-empty assignementid holds a 38-character braced GUID and then one
                        ' more character, and the type code sits at index 39. For example, a
                        ' 40-character value gives the ID from Substring(0, 38) and the code from
                        ' Substring(39, 1); a shorter value throws.
                        If oRow("assignementid").ToString.Length = 0 Then
                            PrevAssignid = "0"
                            atUserId = String.Empty
                        Else
                            PrevAssignid = (oRow("assignementid").ToString.Substring(39, 1))
                            atUserId = oRow("assignementid").ToString.Substring(0, 38)
                        End If
                        ' The codes are 0 for no assignee, 1 for a resource, 2 for a queue and 3
                        ' for an opportunity. A code outside 0 to 3 matches no case, and
                        ' sSqlString keeps whatever it held before.
                        Select Case PrevAssignid
                            Case "0" ' No assignment type
                                sSqlString = sSqlNoResource
                            Case "1"
                                sSqlString = sSqlRequest
                            Case "2"
                                sSqlString = sSqlQueue
                            Case "3"
                                sSqlString = sOpportunity
                        End Select

                        ' Parameters are added in placeholder order. For an opportunity that is
                        ' updatedBy, then the opportunity ID taken from entityid.
                        If String.Compare(PrevAssignid, "3") = 0 Then
                            oDBParams.Add(New CPDBParameter("@UpdateBy", DbType.Guid, CommonServices.Utility.GetGUID(strResourceID)))
                            oDBParams.Add(New CPDBParameter("@OpportunityID", DbType.Guid, CommonServices.Utility.GetGUID(oRow("entityid").ToString())))
                        Else
                            ' The no-assignee statement has no assignee placeholder, so @ID is
                            ' skipped. For code 1, @ID fills resourceid; for code 2, it fills
                            ' queueid.
                            If String.Compare(PrevAssignid, "0") <> 0 Then
                                oDBParams.Add(New CPDBParameter("@ID", DbType.Guid, CommonServices.Utility.GetGUID(atUserId)))
                            End If
                            oDBParams.Add(New CPDBParameter("@UpdateBy", DbType.Guid, CommonServices.Utility.GetGUID(strResourceID)))
                            oDBParams.Add(New CPDBParameter("@RequestID", DbType.Guid, CommonServices.Utility.GetGUID(oRow("entityid").ToString())))
                        End If
                        oDBAccess.ExecuteNonQuery(sSqlString, oDBParams, CommandType.Text, 0)
                        ' Clearing the list after each update keeps one row's parameters out of
                        ' the next row's statement.
                        oDBParams.Clear()

                        Dim oEntry As Log.Entry = New Log.Entry
                        Dim entryInfo As Log.Entry.EntryInfo = Nothing
                        ' The log entry supplies both the history-log context and the step start
                        ' time used further down.
                        entryInfo = oEntry.GetLogDetailInfo(oRow("processstepinstanceid"))

                        ' Assignment-change traces are written only for requests, never for
                        ' opportunity rows.
                        If PrevAssignid <> "3" Then

                            Dim traceAssignmentChange As Boolean = False
                            ' When there is no assignment, prevassignementid needs at least 37
                            ' characters here. Characters 1 to 36 are the bare GUID, which is
                            ' compared with the empty GUID.
                            If PrevAssignid = "0" AndAlso String.Compare(oRow("prevassignementid").ToString().Substring(1, 36), Guid.Empty.ToString()) <> 0 Then
                                ' With no new assignee, a change is traced when the previous ID is
                                ' not the empty GUID, meaning someone was assigned before.
                                traceAssignmentChange = True
                            ElseIf PrevAssignid <> "0" AndAlso (oRow("prevassignementid").ToString().Length < 38 OrElse String.Compare(oRow("prevassignementid").ToString().Substring(0, 38), atUserId) <> 0) Then
                                ' With a resource or queue assignee, a change is traced when the
                                ' previous ID is shorter than 38 characters or its first 38
                                ' characters differ from atUserId.
                                traceAssignmentChange = True
                            End If
                            If traceAssignmentChange Then
                                Dim sCurrStatus As String = String.Empty
                                ' The request's current status is recorded in the history log next
                                ' to the trace text.
                                sCurrStatus = oFiltersDialogs.GetCurrentStatus(_oToken, "Request", oRow("entityid").ToString())
                                sTrace = GetTraceForAssignment(oRow("assignementname").ToString(), strNameOfUpdatedBy)
                                oProcessLog.WFCreateRequestHistoryLog(_oToken, entryInfo, sCurrStatus, sTrace)
                            End If

                        End If
                        'Update the step instance as completed
                        If Not oProcessStepInstance.IsStepCompleted(_oToken, CType(oRow("processstepinstanceid"), String)) Then

                            ' The completion guard above keeps an already completed step from
                            ' being updated, logged or processed again.
                            oProcessStepInstance.structProcessStepInstanceView.ProcessStepInstanceID = oRow("processstepinstanceid")

                            ' The status is read before the update so the approval log can record
                            ' both the old and the new status.
                            sStatus = oProcessStepInstance.GetProcessStepInstanceByInstID(oRow("processstepinstanceid")).StatusCode

                            With oProcessStepInstance.structProcessStepInstance
                                .ProcessStepInstanceID = oRow("processstepinstanceid")
                                ' The new status is the shape's default state for this step type,
                                ' or an empty string if none is defined.
                                strDefaultStatus = GetDefaultStatus(oRow("steptype").ToString())

                                .StepStatus = strDefaultStatus

                                .Completed = True
                                .ResourceId = CType(oRow("resourceid"), String)
                            End With
                            ' The step is saved as completed before logging and processing, so the
                            ' shape's process sees it completed.
                            oProcessStepInstance.UpdateProcessStepInstance(_oToken)
                            oProcessLog.StartTime = entryInfo.StepStartTime
                            ' sTrace is empty unless an assignment change was traced above, so
                            ' opportunity rows always log without trace text.
                            oProcessLog.WFCreateApprovalStepLog(_oToken, oRow("processstepinstanceid"), sStatus, oRow("prevassignementname"), oProcessStepInstance.structProcessStepInstance.StepStatus, sTrace, atUserId)
                            ' The step is handed to the shape's process only after the update and
                            ' the log entry succeed.
                            oProvider.oShape.process(_oToken, oRow("processstepinstanceid"))
                        End If

                    ElseIf oProvider.oShape.CheckLock(_oToken, oRow("processstepinstanceid")) = True Then
                        'Already locked by another process - log error
                        counterror = True
                        ' Each locked row gets its own error log entry and sets the return flag,
                        ' while the loop continues.
                        Dim oProcessLogObj = New Albezo.Workflow.ProcessInstance.ProcessLog()
                        oProcessLogObj.CreatedOn = Now
                        oProcessLogObj.WFCreateErrorLog(_oToken, oRow("processstepinstanceid"), _
                                                    "|3||99820|3||")
                    End If

                    ' Only resource assignments notify the new owner; Guid.Parse accepts the
                    ' braced ID taken from assignementid.
                    If String.Compare(PrevAssignid, "1") = 0 Then
                        'Logging the ownership changed event
                        CreatePushNotification(Guid.Parse(atUserId), Guid.Parse(oRow("entityid")))
                    End If

                Next

            Catch ex As Exception
                ' Any failure stops the loop, so rows already updated stay updated and later rows
                ' are not processed.
                Throw New Exception(ex.Message, ex)
            Finally
                oDataTable = Nothing
                oRow = Nothing
                oProcessStepInstance = Nothing
                oProcessLog = Nothing
                oProvider = Nothing
                ' Only DBAccess needs releasing; the other locals are simply dropped.
                If (oDBAccess IsNot Nothing) Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
            ' True means at least one row was skipped because its step was locked.
            Return counterror
        End Function

		''' <summary>
		''' Any exception here is swallowed so that a failed notification never stops the approval
		''' loop.
		''' </summary>
		Private Shared Sub CreatePushNotification(ByVal resourceId As Guid, ByVal requestId As Guid)
			Try
				Dim eventInfo = New Albezo.CommonServices.Notifications.RequestAssignedEventInfo() With {
					.ResourceId = resourceId,
					.RequestId = requestId
				}

				'logging request assigned push notification
				Dim pushNotification = New Albezo.CommonServices.Notifications.RequestAssignedPushNotification()
				pushNotification.Create(eventInfo)
			Catch
				'Swallow the exception as it would be unlikely anyone would want to be notified on this failure.
			End Try
		End Sub

		''' <summary>
		''' Returns the Code of the default state for a shape, or an empty string when no row
		''' matches.
		''' </summary>
		Public Function GetDefaultStatus(ByVal sStepCode As String) As String
			'Declaring the variables
			Dim oDBAccess As DBAccess = New DBAccess
			Dim DBParamList As New ArrayList
			Dim sSql As String = String.Empty
			Try
				' ExecuteScalar returns the first column of the first row, so if several states
				' are flagged as default, only one is returned.
				sSql = "SELECT Code FROM WorkflowProcessStepState WITH (NOLOCK) WHERE ShapeCode=? and DefaultStatus=1"
				DBParamList.Add(New CPDBParameter("@ShapeCode", DbType.String, sStepCode))
				Dim oResult = oDBAccess.ExecuteScalar(sSql, DBParamList, CommandType.Text, 0)

				' A NULL Code comes back as DBNull, and its ToString is also an empty string.
				If oResult IsNot Nothing Then
					Return oResult.ToString()
				Else
					Return String.Empty
				End If

			Catch ex As Exception
				Throw New Exception(ex.Message, ex)
			Finally
				' DBAccess is released on both the return path and the throw path.
				oDBAccess.ReleaseObjects()
				oDBAccess = Nothing
			End Try
		End Function

	End Class
End Namespace
