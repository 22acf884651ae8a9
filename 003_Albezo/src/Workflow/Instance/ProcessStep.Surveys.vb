' These ProcessStep members do two jobs. They resolve system-defined-resource (SDR) participants
' on a step's escalation rows, and they do the database work behind sending surveys: recording
' each recipient, marking a survey as sent, building its response link, storing a manual trigger
' whose content is XML built from prompt tags, and queuing the email. Every method opens its own
' DBAccess from the shared sConnString/sProviderString fields and passes iCommandTimeOut (one read
' passes 0 instead). Parameters go into an ArrayList in the same order as the "?" placeholders in
' the SQL text. DBAccess objects and readers are released in Finally blocks. Failures are rethrown
' as a new Exception that carries the original message and inner exception.
Imports System
Imports System.Text
Imports System.Xml
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Cache
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.DataAccess
Imports System.Data
Imports System.Web.HttpContext
Imports System.Linq

Namespace Workflow.Instance
    Partial Public Class ProcessStep

#Region " Declararions "

#End Region

#Region "System Defined Resource Assignment"
        ''' <remarks>This function assigns ResourceId to the current Step if 
        ''' AssignSystemDefinedResource task is assigned to current step.</remarks>
        Private Sub AssignSystemDefinedResource_EscalationTable(ByVal sStepInstanceId As String)
            ' One builder holds each statement in turn; it is emptied before every new statement
            ' is appended.
            Dim sSql As New StringBuilder
            Dim sResourceSql As New StringBuilder
            ' Built once before the escalation loop and handed to GetSDRValue for each row that
            ' names a previous step, so the text stays the same across iterations.
            Dim sSdrSqlOverride As New StringBuilder
            Dim oDataReader As IDataReader = Nothing
            Dim sSdrId As String = String.Empty
            Dim sParticipantId As String = String.Empty
            Dim sParticipantType As String = String.Empty
            ' oDBObject runs the reads, and its escalation reader stays open for the whole loop;
            ' the updates run through oDBObject1, so writes never go through the object whose
            ' reader is still being iterated.
            Dim oDBObject As DBAccess = Nothing, oDBObject1 As DBAccess = Nothing
            Dim colParams As New ArrayList
            Try
                ' An empty sConnString selects the DBAccess default constructor; otherwise the
                ' explicit connection and provider strings are used. Every method in this file
                ' repeats this choice.
                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBObject = New DBAccess
                Else
                    oDBObject = New DBAccess(sConnString, sProviderString)
                End If
                ' Reterives Resource participant if current task is a system defined resource task 
                sSql.Append("SELECT ParticipantId, ParticipantType FROM WorkflowProcessStepInstance  WITH (NOLOCK) Where ProcessStepInstanceId=?")
                ' Utility.GetGUID turns the string id into the value bound to this Guid-typed
                ' positional parameter.
                colParams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sStepInstanceId)))
                oDataReader = oDBObject.ExecuteReader(sSql.ToString, colParams, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                ' The list is reused for the next command, so it must be cleared; leftover entries
                ' would shift the positional "?" bindings.
                colParams.Clear()
                ' If the step instance row is not found, nothing else runs and no escalation row
                ' is changed.
                If oDataReader.Read Then
                    ' The step's own participant is kept as the fallback assignee, used later when
                    ' an SDR lookup comes back as NULL_ID.
                    sParticipantId = oDataReader.GetValue(0).ToString
                    sParticipantType = oDataReader.GetString(1)
                    ' The step reader is closed and the DBAccess released before the same object
                    ' runs the escalation query.
                    If Not oDataReader Is Nothing Then
                        If Not oDataReader.IsClosed Then
                            oDataReader.Close()
                        End If
                        oDataReader.Dispose()
                        oDataReader = Nothing
                    End If
                    If Not oDBObject Is Nothing Then
                        oDBObject.ReleaseObjects()
                    End If
                    ' Replacing the whole current text with an empty string empties the builder,
                    ' so the next Append starts a fresh statement.
                    sSql.Replace(sSql.ToString, String.Empty)
                    sSql.Append("SELECT PreviousStepId, ParticipantCode, EscalationId FROM WorkflowEscalationInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=? ")
                    sSql.Append("and ParticipantType='SDR'")
                    colParams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sStepInstanceId)))
                    ' Column 0 is PreviousStepId, column 1 is ParticipantCode and column 2 is
                    ' EscalationId; the loop below reads them by these indexes.
                    oDataReader = oDBObject.ExecuteReader(sSql.ToString, colParams, CommandType.Text, CommandBehavior.CloseConnection, 0)
                    colParams.Clear()
                    ' This query has two placeholders and finds UpdatedBy for a step instance in
                    ' the same process as a given step instance; GetSDRValue binds the parameters.
                    sSdrSqlOverride.Append("SELECT UpdatedBy FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=? ")
                    sSdrSqlOverride.Append("AND WFProcessId=(SELECT WFProcessId FROM WorkflowProcessStepInstance  WITH (NOLOCK) WHERE ProcessStepInstanceId=?)")
                    While oDataReader.Read
                        ' If the escalation has no previous step (PreviousStepId equals NULL_ID,
                        ' ignoring case), the resource comes from the process instance's entity
                        ' through a join. Otherwise it comes from the previous step and the
                        ' participant code, using the override query.
                        If String.Compare(oDataReader.GetValue(0).ToString, NULL_ID, True) = 0 Then
                            sResourceSql.Append("SELECT wpd.EntityId, wpd.Entity, wpe.ParticipantCode FROM WorkflowEscalationInstance wpe  WITH (NOLOCK) JOIN ")
                            sResourceSql.Append("WorkflowProcessStepInstance wps  WITH (NOLOCK) ON wpe.ProcessStepInstanceId=wps.ProcessStepInstanceId JOIN ")
                            sResourceSql.Append("WorkflowProcessInstance wpd  WITH (NOLOCK) ON wps.WFProcessId=wpd.WFProcessId ")
                            sResourceSql.Append("WHERE wpe.ProcessStepInstanceId=? and wpe.ParticipantType='SDR' ")
                            ' Filtering on this row's EscalationId makes the join return only the
                            ' current escalation's participant code.
                            sResourceSql.Append("and wpe.EscalationId='" & oDataReader.GetValue(2).ToString & "'")
                            sSdrId = GetSDRValue(sStepInstanceId, sResourceSql.ToString)
                            ' Emptied so that the next row's join query is not appended onto this
                            ' one.
                            sResourceSql.Replace(sResourceSql.ToString, String.Empty)
                        Else
                            sSdrId = GetSDRValue(sStepInstanceId, oDataReader.GetValue(0).ToString, oDataReader.GetString(1), sSdrSqlOverride.ToString)
                        End If
                        ' If GetSDRValue reports MULTIPLE_RESOURCE, this escalation row is left
                        ' untouched.
                        If String.Compare(sSdrId, MULTIPLE_RESOURCE) <> 0 Then
                            If String.Compare(sConnString, String.Empty) = 0 Then
                                oDBObject1 = New DBAccess
                            Else
                                oDBObject1 = New DBAccess(sConnString, sProviderString)
                            End If
                            ' When a single resource id is resolved, the row is assigned to it as
                            ' PARTICIPANT_TYPE_RESOURCE and its ParticipantCode is cleared, so the
                            ' row no longer reads as an SDR entry.
                            If String.Compare(sSdrId, NULL_ID, True) <> 0 Then
                                sSql.Replace(sSql.ToString, String.Empty)
                                sSql.Append("UPDATE WorkflowEscalationInstance SET ParticipantId=?, ParticipantType=?, ParticipantCode=? WHERE ProcessStepInstanceId=? ")
                                sSql.Append("and EscalationId=?")
                                colParams.Add(New CPDBParameter("@ParticipantId", DbType.Guid, Utility.GetGUID(sSdrId)))
                                colParams.Add(New CPDBParameter("@ParticipantType", DbType.String, PARTICIPANT_TYPE_RESOURCE))
                                colParams.Add(New CPDBParameter("@ParticipantCode", DbType.String, String.Empty))
                                colParams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sStepInstanceId)))
                                ' EscalationId comes straight from the open reader's third column,
                                ' which ties the update to the row being processed.
                                colParams.Add(New CPDBParameter("@EscalationId", DbType.Guid, oDataReader.GetValue(2)))
                                oDBObject1.ExecuteNonQuery(sSql.ToString, colParams, CommandType.Text, iCommandTimeOut)
                                colParams.Clear()
                            ElseIf String.Compare(sParticipantId, NULL_ID, True) <> 0 And sParticipantId.Length > 0 Then
                                sSql.Replace(sSql.ToString, String.Empty)
                                sSql.Append("UPDATE WorkflowEscalationInstance SET ParticipantId=?, ParticipantType=?, ParticipantCode=? WHERE ProcessStepInstanceId=? ")
                                sSql.Append("and EscalationId=?")
                                colParams.Add(New CPDBParameter("@ParticipantId", DbType.Guid, Utility.GetGUID(sParticipantId)))
                                colParams.Add(New CPDBParameter("@ParticipantType", DbType.String, sParticipantType))
                                colParams.Add(New CPDBParameter("@ParticipantCode", DbType.String, String.Empty))
                                colParams.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sStepInstanceId)))
                                colParams.Add(New CPDBParameter("@EscalationId", DbType.Guid, oDataReader.GetValue(2)))
                                oDBObject1.ExecuteNonQuery(sSql.ToString, colParams, CommandType.Text, iCommandTimeOut)
                                colParams.Clear()
                            End If
                        End If
                    End While
                End If
            Catch ex As Exception
                ' Callers get a plain Exception with the original message; the caught exception's
                ' inner exception is passed on, not the caught exception itself.
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                ' Runs on both success and failure; the reader is closed before both DBAccess
                ' objects are released.
                If Not oDataReader Is Nothing Then
                    If Not oDataReader.IsClosed Then
                        oDataReader.Close()
                    End If
                    oDataReader.Dispose()
                    oDataReader = Nothing
                End If
                If Not oDBObject Is Nothing Then
                    oDBObject.ReleaseObjects()
                    oDBObject = Nothing
                End If
                If Not oDBObject1 Is Nothing Then
                    oDBObject1.ReleaseObjects()
                    oDBObject1 = Nothing
                End If
            End Try
        End Sub

#End Region

#Region "Surveys"

        ''' <summary>
        ''' Inserts one recipient row for a survey. Answered starts at 0, SentDate is the database's
        ''' current time and ResponseDate is null. The row's id is sSurveyEmailId, the same id
        ''' GetSurveyLink later uses to find the link parameter.
        ''' </summary>
        Private Sub AddSurveyList(ByVal sEmailAddress As String, ByVal oDataRow As DataRow, ByVal sProcessStepInstanceId As String, ByVal sContactId As String, ByVal sTriggerId As String, ByVal sSurveyEmailId As String)
            Dim sSql As String = String.Empty
            Dim oDBObject As DBAccess = Nothing
            Dim colParams As New ArrayList
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBObject = New DBAccess
                Else
                    oDBObject = New DBAccess(sConnString, sProviderString)
                End If
                sSql = "Insert Into SurveyEmailList(SurveyEmailListId, SurveyId, EmailAddress, Answered, RespondentId, SentDate, ResponseDate,SANTriggerId, SourceDataId, SourceDataName, SourceDataType, WFProcessStepInstanceId) " & _
                       "Values (?, ?, ?, 0, ?, GetDate(), null, ?, ?, ?, ?, ?)"
                ' The positional order here must match the nine "?" placeholders in the VALUES
                ' list; Answered, SentDate and ResponseDate are written as literals and take no
                ' parameters.
                colParams.Add(New CPDBParameter("@SurveyEmailListId", DbType.Guid, Utility.GetGUID(sSurveyEmailId)))
                colParams.Add(New CPDBParameter("@SurveyId", DbType.Guid, oDataRow("SurveyId")))
                colParams.Add(New CPDBParameter("@EmailAddress", DbType.String, sEmailAddress))
                colParams.Add(New CPDBParameter("@RespondentId", DbType.Guid, Utility.GetGUID(sContactId)))
                colParams.Add(New CPDBParameter("@SANTriggerId", DbType.Guid, Utility.GetGUID(sTriggerId)))
                ' The source-data columns are filled only when ManualTags is True; otherwise they
                ' get Guid.Empty and empty strings. IIf evaluates both branches, so EntityId,
                ' EntityName and EntityAbbr must exist in the row even when ManualTags is False.
                colParams.Add(New CPDBParameter("@SourceDataId", DbType.Guid, IIf(oDataRow("ManualTags") = True, Utility.GetGUID(oDataRow("EntityId").ToString), Guid.Empty)))
                colParams.Add(New CPDBParameter("@SourceDataName", DbType.String, IIf(oDataRow("ManualTags") = True, oDataRow("EntityName"), String.Empty)))
                colParams.Add(New CPDBParameter("@SourceDataType", DbType.String, IIf(oDataRow("ManualTags") = True, oDataRow("EntityAbbr"), String.Empty)))
                colParams.Add(New CPDBParameter("@WFProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sProcessStepInstanceId)))
                ' ExecuteScalar only runs the insert here; its return value is not used.
                oDBObject.ExecuteScalar(sSql, colParams, CommandType.Text, iCommandTimeOut)
                colParams.Clear()
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDBObject Is Nothing Then
                    oDBObject.ReleaseObjects()
                    oDBObject = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Sets the survey's status code to 'S'; the number of affected rows is not checked, so an
        ''' unknown id changes nothing and raises no error.
        ''' </summary>
        Private Sub UpdateSurveyStatus(ByVal sSurveyId As String)
            Dim sSql As String = String.Empty
            Dim oDBObject As DBAccess = Nothing
            Dim colParams As New ArrayList
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBObject = New DBAccess
                Else
                    oDBObject = New DBAccess(sConnString, sProviderString)
                End If
                sSql = "Update Survey set surveyStatus='S' where SurveyId=?"
                colParams.Add(New CPDBParameter("@SurveyId", DbType.Guid, Utility.GetGUID(sSurveyId)))
                oDBObject.ExecuteScalar(sSql, colParams, CommandType.Text, iCommandTimeOut)
                colParams.Clear()
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDBObject Is Nothing Then
                    oDBObject.ReleaseObjects()
                    oDBObject = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Builds the response link for one recipient. First a stored procedure registers a
        ''' parameter string for the email id. Then the base URL is read from ServerSettings and the
        ''' parameter row's id is appended. The result starts with two line breaks, or is Nothing
        ''' when no parameter row is found.
        ''' </summary>
        Private Function GetSurveyLink(ByVal sSurveyId As String, ByVal sSurveyEmailId As String, ByVal sTriggerId As String) As String
            Dim sSql As String = String.Empty
            Dim oDataReader As IDataReader = Nothing
            Dim sSurveyResponseLink As String = String.Empty
            Dim returnValue As String = Nothing
            Dim oDBObject As DBAccess = Nothing
            Dim colParams As New ArrayList
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBObject = New DBAccess
                Else
                    oDBObject = New DBAccess(sConnString, sProviderString)
                End If
                sSql = "SV_InsertEmailParameter"
                colParams.Add(New CPDBParameter("@EmailId", DbType.Guid, Utility.GetGUID(sSurveyEmailId)))
                ' Ids are trimmed and upper-cased before they are joined. For example, sSurveyId "
                ' ab12 " becomes "sid=AB12", followed by "&mid=" with the email id and "&aid="
                ' with the trigger id.
                colParams.Add(New CPDBParameter("@Param", DbType.String, "sid=" & sSurveyId.Trim.ToUpper & "&mid=" & sSurveyEmailId.Trim.ToUpper & "&aid=" & sTriggerId.Trim.ToUpper))
                oDBObject.ExecuteScalar(sSql, colParams, CommandType.StoredProcedure, iCommandTimeOut)
                colParams.Clear()
                ' Only the first ServerSettings row is read; if there is none, the link base stays
                ' empty.
                sSql = "Select SurveyResponseURL from ServerSettings"
                oDataReader = oDBObject.ExecuteReader(sSql, Nothing, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                If oDataReader.Read Then
                    sSurveyResponseLink = oDataReader.GetValue(0).ToString
                    If sSurveyResponseLink.ToLower.IndexOf("http") = -1 Then
                        sSurveyResponseLink = "http://" & Trim(sSurveyResponseLink)
                    End If
                End If
                If Not oDataReader Is Nothing Then
                    If Not oDataReader.IsClosed Then
                        oDataReader.Close()
                    End If
                    oDataReader.Dispose()
                    oDataReader = Nothing
                End If
                If Not oDBObject Is Nothing Then
                    oDBObject.ReleaseObjects()
                End If
                ' This lookup finds the row that SV_InsertEmailParameter is expected to have
                ' created for this email id, so the procedure call above must run first; only the
                ' first paramid is used.
                sSql = "Select paramid From surveyEmailParam Where surveyEmailListid =?"
                colParams.Add(New CPDBParameter("@SurveyEmailListid", DbType.Guid, Utility.GetGUID(sSurveyEmailId)))
                oDataReader = oDBObject.ExecuteReader(sSql, colParams, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                colParams.Clear()
                If oDataReader.Read Then
                    ' The link ends in "/sredir.asp?uid=" plus the parameter id. If the
                    ' ServerSettings value was empty, the link is just that relative path.
                    sSurveyResponseLink = Trim(sSurveyResponseLink) & "/sredir.asp?uid=" & oDataReader.GetValue(0).ToString
                    returnValue = vbCrLf & vbCrLf & sSurveyResponseLink
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDataReader Is Nothing Then
                    If Not oDataReader.IsClosed Then
                        oDataReader.Close()
                    End If
                    oDataReader.Dispose()
                    oDataReader = Nothing
                End If
                If Not oDBObject Is Nothing Then
                    oDBObject.ReleaseObjects()
                    oDBObject = Nothing
                End If
            End Try
            Return returnValue
        End Function

        ''' <summary>
        ''' Scans the survey's prompt questions in questionorder and resolves each well-formed
        ''' prompt token to a value of the given entity. The results are collected in an XML
        ''' document, which is saved with a new SurveySANTrigger row as its Content.
        ''' </summary>
        Private Sub AddPromptSurvey(ByVal sSurveyId As String, ByVal sEntityId As String, ByVal sTriggerId As String, ByVal sAbbr As String, ByVal sEntityName As String)
            Dim sSql As String = String.Empty
            Dim oDataReader As IDataReader = Nothing
            Dim oDataReader1 As IDataReader = Nothing
            Dim sTemp As String = String.Empty
            Dim sTemp1 As String = String.Empty
            Dim iIndex As Integer = 0
            Dim iIndex2 As Integer = 0
            Dim sPromptText As String = String.Empty
            Dim sPromptDesc As String = String.Empty
            Dim sTypeDesc As String = String.Empty
            Dim sFieldDesc As String = String.Empty
            Dim sTableName As String = String.Empty
            Dim sFieldName As String = String.Empty
            Dim sRefrence As String = String.Empty
            Dim sType As String = String.Empty

            Dim document As XmlDocument
            Dim node, custominfo As XmlNode
            Dim oDBObject As DBAccess = Nothing, oDBObject1 As DBAccess = Nothing
            Dim colParams As New ArrayList
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBObject = New DBAccess
                Else
                    oDBObject = New DBAccess(sConnString, sProviderString)
                End If
                ' The LIKE filter only narrows the rows; the real token search below looks for
                ' "[prompt" in each question text.
                sSql = "Select questionid,question,questionorder from surveyquestion where surveyid=? and question like '%prompt@%' order by questionorder"
                colParams.Add(New CPDBParameter("@SurveyId", DbType.Guid, Utility.GetGUID(sSurveyId)))
                oDataReader = oDBObject.ExecuteReader(sSql, colParams, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                colParams.Clear()

                ' The document root is <reference>, holding reftype, refid and refname taken from
                ' the arguments, then a <custominfo> element that receives one child per resolved
                ' prompt.
                document = New Xml.XmlDocument
                node = document.CreateNode(XmlNodeType.Element, "reference", "")
                document.AppendChild(node)
                node = document.CreateNode(XmlNodeType.Element, "reftype", "")
                node.InnerText = sAbbr
                document.FirstChild.AppendChild(node)
                node = document.CreateNode(XmlNodeType.Element, "refid", "")
                node.InnerText = sEntityId
                document.FirstChild.AppendChild(node)
                node = document.CreateNode(XmlNodeType.Element, "refname", "")
                node.InnerText = sEntityName
                document.FirstChild.AppendChild(node)
                custominfo = document.CreateNode(XmlNodeType.Element, "custominfo", "")
                document.FirstChild.AppendChild(custominfo)
                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBObject1 = New DBAccess
                Else
                    oDBObject1 = New DBAccess(sConnString, sProviderString)
                End If


                ' A question may hold several tokens; the inner loop handles each one, then cuts
                ' the text after the token's closing bracket.
                While (oDataReader.Read)
                    sTemp = oDataReader.GetString(1).Trim
                    iIndex = sTemp.IndexOf("[prompt")
                    While iIndex > -1
                        ' Without a closing bracket after "[prompt", the Exit While below stops
                        ' scanning this question only; the outer loop moves on to the next
                        ' question.
                        iIndex2 = sTemp.IndexOf("]", iIndex)
                        If iIndex2 > iIndex Then
                            sPromptText = sTemp.Substring(iIndex, iIndex2 - iIndex)
                            ' The token must split on "@" into exactly three parts, and the third
                            ' part must split on "." into exactly two. In the example this gives
                            ' the description "Your name", the type "Contact" and the field
                            ' "Name"; a token of any other shape is skipped, but scanning goes on.
                            If sPromptText.Split(CChar("@")).Length = 3 AndAlso sPromptText.Split(CChar("@"))(2).Split(CChar(".")).Length = 2 Then
                                sPromptDesc = sPromptText.Split(CChar("@"))(1).Trim
                                sTypeDesc = sPromptText.Split(CChar("@"))(2).Split(CChar("."))(0)
                                sFieldDesc = sPromptText.Split(CChar("@"))(2).Split(CChar("."))(1)

                                ' SurveyManualTags maps the type and field descriptions to a table
                                ' (Type), a column (Field), a key column (PromptReference) and a
                                ' code; only the first matching row is used.
                                sSql = "Select distinct Type,Field,PromptReference,code from SurveyManualTags where typedescription=? and fielddescription=?"
                                colParams.Add(New CPDBParameter("@typedescription", DbType.String, sTypeDesc))
                                colParams.Add(New CPDBParameter("@fielddescription", DbType.String, sFieldDesc))
                                oDataReader1 = oDBObject1.ExecuteReader(sSql, colParams, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                                colParams.Clear()
                                If oDataReader1.Read Then
                                    ' The lookup query is built from the tag row: it selects Field
                                    ' from Type where PromptReference equals the entity id. An
                                    ' empty sSql marks that no mapping was found.
                                    sSql = "select " & oDataReader1.GetString(1) & " from " & oDataReader1.GetString(0) & " where " & oDataReader1.GetString(2) & " = ?"
                                    sType = oDataReader1.GetString(3)
                                Else
                                    sSql = ""
                                End If
                                If Not oDataReader1 Is Nothing Then
                                    If Not oDataReader1.IsClosed Then
                                        oDataReader1.Close()
                                    End If
                                    oDataReader1.Dispose()
                                    oDataReader1 = Nothing
                                End If
                                If Not oDBObject1 Is Nothing Then
                                    oDBObject1.ReleaseObjects()
                                End If
                                ' A token with no mapping adds no element, but later tokens and
                                ' questions are still processed.
                                If sSql.Length > 0 Then
                                    colParams.Add(New CPDBParameter("@P1", DbType.Guid, Utility.GetGUID(sEntityId)))
                                    oDataReader1 = oDBObject1.ExecuteReader(sSql, colParams, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
                                    colParams.Clear()
                                    ' The element name is the type description. It carries the
                                    ' prompt text in a desc attribute, plus id, type (the tag
                                    ' code), field and name children.
                                    node = document.CreateNode(XmlNodeType.Element, sTypeDesc, "")
                                    node.Attributes.Append(document.CreateNode(XmlNodeType.Attribute, "desc", ""))
                                    node.Attributes("desc").Value = sPromptDesc
                                    node.AppendChild(document.CreateNode(XmlNodeType.Element, "id", ""))
                                    ' The entity id is written upper-cased and wrapped in braces.
                                    node.SelectSingleNode("id").InnerText = "{" & sEntityId.ToUpper & "}"
                                    node.AppendChild(document.CreateNode(XmlNodeType.Element, "type", ""))
                                    node.SelectSingleNode("type").InnerText = sType
                                    node.AppendChild(document.CreateNode(XmlNodeType.Element, "field", ""))
                                    node.SelectSingleNode("field").InnerText = sFieldDesc
                                    node.AppendChild(document.CreateNode(XmlNodeType.Element, "name", ""))
                                    ' The name is the first column of the first row, read as a
                                    ' string; if the entity row is missing, an empty name is
                                    ' stored.
                                    If oDataReader1.Read Then
                                        node.SelectSingleNode("name").InnerText = oDataReader1.GetString(0)
                                    Else
                                        node.SelectSingleNode("name").InnerText = ""
                                    End If
                                    custominfo.AppendChild(node)
                                End If
                                If Not oDataReader1 Is Nothing Then
                                    If Not oDataReader1.IsClosed Then
                                        oDataReader1.Close()
                                    End If
                                    oDataReader1.Dispose()
                                    oDataReader1 = Nothing
                                End If
                                If Not oDBObject1 Is Nothing Then
                                    oDBObject1.ReleaseObjects()
                                End If
                            End If
                            ' Scanning continues from the character after "]", so the next IndexOf
                            ' finds the following token.
                            sTemp = sTemp.Substring(iIndex2 + 1)
                            iIndex = sTemp.IndexOf("[prompt")
                        Else
                            Exit While
                        End If
                    End While
                End While
                ' The question reader is closed before oDBObject runs the trigger insert.
                If Not oDataReader Is Nothing Then
                    If Not oDataReader.IsClosed Then
                        oDataReader.Close()
                    End If
                    oDataReader.Dispose()
                    oDataReader = Nothing
                End If
                If Not oDBObject Is Nothing Then
                    oDBObject.ReleaseObjects()
                End If
                ' The trigger is stored with type 'man' and status 'S', a null RequestsGroupId,
                ' and the built XML as Content; UpdatedBy is the current step instance's
                ' ResourceId.
                sSql = "Insert into SurveySANTrigger(SANTriggerId, SurveyId, ContactId, TriggerType, TriggerStatus, SourceDataId, RequestsGroupId, Content, UploadedDate, UpdatedBy, UpdatedOn, SourceDataName, SourceDataType) " & _
                       "values(?, ?, '{00000000-0000-0000-0000-000000000000}', 'man','S',?, null, ?,getdate(), ?, getdate(), ?,?)"
                colParams.Add(New CPDBParameter("@SANTriggerId", DbType.Guid, Utility.GetGUID(sTriggerId)))
                colParams.Add(New CPDBParameter("@SurveyId", DbType.Guid, Utility.GetGUID(sSurveyId)))
                colParams.Add(New CPDBParameter("@SourceDataId", DbType.Guid, Utility.GetGUID(sEntityId)))
                colParams.Add(New CPDBParameter("@Content", DbType.String, document.InnerXml))
                colParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(structProcessStepInstance.ResourceId)))
                colParams.Add(New CPDBParameter("@SourceDataName", DbType.String, sEntityName))
                colParams.Add(New CPDBParameter("@SourceDataType", DbType.String, sAbbr))
                oDBObject.ExecuteScalar(sSql, colParams, CommandType.Text, iCommandTimeOut)
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not oDataReader Is Nothing Then
                    If Not oDataReader.IsClosed Then
                        oDataReader.Close()
                    End If
                    oDataReader.Dispose()
                    oDataReader = Nothing
                End If
                If Not oDataReader1 Is Nothing Then
                    If Not oDataReader1.IsClosed Then
                        oDataReader1.Close()
                    End If
                    oDataReader1.Dispose()
                    oDataReader1 = Nothing
                End If
                If Not oDBObject Is Nothing Then
                    oDBObject.ReleaseObjects()
                    oDBObject = Nothing
                End If
                If Not oDBObject1 Is Nothing Then
                    oDBObject1.ReleaseObjects()
                    oDBObject1 = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Queues one email built from the template row. Subject and Body are expanded by ParseText
        ''' against the entity details of the row's process; sBodyExt, such as a survey link, is
        ''' appended to the body when it is non-empty.
        ''' </summary>
        Private Sub AddEmailQueue(ByVal sEmailAddress As String, ByVal oDataRow As DataRow, Optional ByVal sBodyExt As String = "")
            Dim sSql As String = String.Empty
            Dim sSubjectParameters As String = String.Empty
            Dim sBodyParameters As String = String.Empty
            Dim oEntityDetails As New DataTable
            Dim oDataTable As New DataTable
            Dim oDBObject As DBAccess = Nothing
            Dim colParams As New ArrayList
            Try
                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDBObject = New DBAccess
                Else
                    oDBObject = New DBAccess(sConnString, sProviderString)
                End If
                'To get the source data details
                oDataTable = GetEntityFields(oDataRow.Item("WFProcessId"))
                ' Rows(0) requires GetEntityFields to return at least one row for this
                ' WFProcessId; an empty table makes this index throw.
                oEntityDetails = GetEmailParameters(oDataTable.Rows(0))
                sSubjectParameters = ParseText(oDataRow("Subject"), oEntityDetails)
                sBodyParameters = ParseText(oDataRow("Body"), oEntityDetails)
                If Not sBodyExt Is Nothing AndAlso sBodyExt.Length > 0 Then sBodyParameters &= sBodyExt

                sSql = "Insert into EmailQueue(EmailId,ToEmail,FromEmail,SubjectParameters,BodyParameters,EmailQueueId) " & _
                     "values (?,?,?,?,?,?)"
                ' EmailId is the template id. Each call gets a new EmailQueueId, so calling twice
                ' queues two separate emails.
                colParams.Add(New CPDBParameter("@EmailId", DbType.Guid, oDataRow.Item("TemplateId")))
                colParams.Add(New CPDBParameter("@ToEmail", DbType.String, sEmailAddress))
                colParams.Add(New CPDBParameter("@FromEmail", DbType.String, oDataRow.Item("FromAddress")))
                colParams.Add(New CPDBParameter("@SubjectParameters", DbType.String, sSubjectParameters))
                colParams.Add(New CPDBParameter("@BodyParameters", DbType.String, sBodyParameters))
                colParams.Add(New CPDBParameter("@EmailQueueId", DbType.Guid, Guid.NewGuid))
                oDBObject.ExecuteScalar(sSql, colParams, CommandType.Text, iCommandTimeOut)
                colParams.Clear()

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                ' Both DataTables built during the call are disposed here, whether or not the
                ' insert succeeded.
                If Not oDataTable Is Nothing Then
                    oDataTable.Dispose()
                    oDataTable = Nothing
                End If
                If Not oEntityDetails Is Nothing Then
                    oEntityDetails.Dispose()
                    oEntityDetails = Nothing
                End If
                If Not oDBObject Is Nothing Then
                    oDBObject.ReleaseObjects()
                    oDBObject = Nothing
                End If
            End Try
        End Sub
#End Region

    End Class
End Namespace
