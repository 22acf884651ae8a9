' Reads and writes workflow log records through the DBAccess data layer, using SQL with positional
' ? placeholders. Public methods check their arguments and hand off to private methods. Each
' private method opens a DBAccess, runs one query, or for adding a count and then an insert, and
' releases it in a Finally block. Adding derives each row's LogOrder from the entity's existing
' row count and includes optional date columns only when they are set. The three history readers
' flatten a delimited trace column into a DataTable of label/text cells, and the three detail
' lookups copy the first row of a join into an EntryInfo.
Imports Albezo.Core
Imports Albezo.CommonServices.DataAccess
Imports System.Text.StringBuilder

Imports Albezo.CommonServices
Imports Albezo.CommonServices.Extensions

Namespace Workflow.Log
	''' <summary>
	''' Logging operations
	''' </summary>
	Public Class Entry
		''' <summary>
		''' An empty string selects the parameterless DBAccess constructor, and any other value goes
		''' with sProviderString to the two-argument constructor. Only AddLogEntry and the three
		''' detail lookups read this field and the next two. The history queries always use the
		''' parameterless constructor. Each call reads these fields when it opens its DBAccess, so
		''' set them before calling.
		''' </summary>
		Public sConnString As String = String.Empty
		''' <summary>
		''' Provider name passed to DBAccess together with sConnString; it is not used when
		''' sConnString is empty.
		''' </summary>
		Public sProviderString As String = "SqlClient"
		''' <summary>
		''' Timeout passed to the count, insert and detail-lookup commands; the history readers pass
		''' 0 instead.
		''' </summary>
		Public iCommandTimeOut As Integer = 30

		''' <summary>
		''' Add an entry to the Workflow Log
		''' </summary>
		''' <param name="strResourceId">Resource Id</param>
		''' <param name="LogItem">Item to log</param>
		''' <returns>boolean indicating if saved or not</returns>
		Public Function Add(ByVal strResourceId As String, ByVal LogItem As LogItem) As Boolean
			' This is the only overload that does no argument check. A Nothing LogItem reaches
			' AddLogEntry, fails on its first member access, and is rethrown as a general
			' Exception.
			Try
				Return AddLogEntry(strResourceId, LogItem)
			Catch ex As Exception
				Throw ex
			End Try
		End Function

		''' <summary>
		''' Add an entry to the Workflow Log
		''' </summary>
		''' <param name="oToken">Security Token</param>
		''' <param name="LogItem">Item to log</param>
		''' <returns>boolean indicating if saved or not</returns>
		Public Function Add(ByVal oToken As SecurityToken, ByVal LogItem As LogItem) As Boolean
			' Both arguments must be set; either one being Nothing raises ArgumentException before
			' any database work starts.
			If oToken Is Nothing Or LogItem Is Nothing Then Throw New ArgumentException
			Try
				Return AddLogEntry(oToken.ResourceId, LogItem)
			Catch ex As Exception
				Throw ex
			End Try
		End Function
		''' <summary>
		''' Get the history of a particular entity
		''' </summary>
		''' <param name="oToken">security token</param>
		''' <param name="strEntityID">entity ID</param>
		''' <param name="strEntityType">entity type</param>
		''' <returns>Dataset</returns>
		''' <remarks>
		''' </remarks>
		Public Function GetHistoryByEntity(ByVal oToken As SecurityToken, ByVal strEntityID As String, ByVal strEntityType As String) As DataSet
			' The token is only tested for Nothing. The entity ID must be a GUID string, because
			' the private query converts it with New Guid, and a malformed value comes back as a
			' rewrapped exception.
			If oToken Is Nothing Or strEntityID Is Nothing Or strEntityType Is Nothing Then Throw New ArgumentException
			Try
				Return GetLogHistoryByEntity(strEntityID, strEntityType)
			Catch ex As Exception
				Throw ex
			End Try
		End Function

		''' <summary>
		''' Same checks and output shape as GetHistoryByEntity. It filters log rows by StepId
		''' instead and leaves out rows flagged as deleted.
		''' </summary>
		Public Function GetLogHistoryByProcessStepInstanceId(ByVal oToken As SecurityToken, ByVal StepInstanceId As String) As DataSet
			If oToken Is Nothing Or StepInstanceId Is Nothing Then Throw New ArgumentException
			Try
				Return GetLogHistoryByStepInstanceId(StepInstanceId)
			Catch ex As Exception
				Throw ex
			End Try

		End Function

		''' <summary>
		''' Get the history of a particular step
		''' </summary>
		''' <param name="oToken">security token</param>
		''' <param name="strProcessID">Process ID</param>
		''' <param name="strStepID">Step ID</param>
		''' <returns>Dataset</returns>
		Public Function GetHistory(ByVal oToken As SecurityToken, ByVal strProcessID As String, ByVal strStepID As String) As DataSet
			' All three arguments must be non-Nothing. The two IDs are converted through
			' Utility.GetGUID, and a log row appears only when it matches both.
			If oToken Is Nothing Or strProcessID Is Nothing Or strStepID Is Nothing Then Throw New ArgumentException
			Try
				Return GetLogHistory(strProcessID, strStepID)
			Catch ex As Exception
				Throw ex
			End Try

		End Function
		''' <summary>
		''' No argument check happens here. The step instance ID is parsed with New Guid further
		''' down, so Nothing or a non-GUID string ends as a rewrapped exception, not an
		''' ArgumentException. If no row matches, the returned EntryInfo holds only default values.
		''' </summary>
		Public Function GetLogDetailInfo(ByVal strStepID As String) As EntryInfo
			Try
				Return getLogDetailFromStepID(strStepID)
			Catch ex As Exception
				Throw ex
			End Try
		End Function
		''' <summary>
		''' Fills only the state-definition ID, entity, name and field; an unknown ID gives an
		''' EntryInfo with those fields left Nothing.
		''' </summary>
		Public Function GetLogDetailInfoStateDefinition(ByVal sStateDefinitionId As String) As EntryInfo
			Try
				Return GetStateDefinitionDetailInfo(sStateDefinitionId)
			Catch ex As Exception
				Throw ex
			End Try
		End Function
		''' <summary>
		''' Fills process-level fields only, with no step data; the ID must parse as a GUID.
		''' </summary>
		Public Function GetLogDetailInfoFromProcessInstanceID(ByVal strProcessInstanceID As String) As EntryInfo
			Try
				Return getLogDetailFromProcessInstanceID(strProcessInstanceID)
			Catch ex As Exception
				Throw ex
			End Try
		End Function

		''' <summary>
		''' Contains the log item information
		''' </summary>
		''' <remarks>
		''' </remarks>
		Public Structure EntryInfo
			''' <summary>
			''' Flat result record shared by the three detail lookups. Each lookup fills only the
			''' fields its query returns; the rest keep their defaults, Nothing for strings and
			''' Date's minimum value for dates. Because it is a Structure, the caller receives its
			''' own copy.
			''' </summary>
			Public Entity As String
			Public EntityID As String
			Public Field As String
			Public StateDefinitionID As String
			Public StateDefinitionName As String
			Public ProcessDefinitionID As String
			Public ProcessDefinitionName As String
			Public ProcessInstanceID As String
			Public StepName As String
			Public ProcessStepInstanceID As String
			Public StepStateDescription As String
			Public Code As String
			Public StatusCode As String
			Public StepType As String
			Public ProcessInstanceCreatedOn As Date
			''' <summary>
			''' Dim inside a Structure declares a public field, so StepStartTime can be reached like
			''' its neighbours; getLogDetailFromStepID sets it.
			''' </summary>
			Dim StepStartTime As Date
			Public StepUpdatedOn As Date
			''' <summary>
			''' The str-prefixed fields hold SQL Server style-120 text (yyyy-mm-dd hh:mi:ss) of the
			''' matching Date fields. The query converts to char without a length, which pads the
			''' text with trailing spaces to 30 characters.
			''' </summary>
			Public strProcessInstanceCreatedOn As String
			Public strStepStartTime As String
			Public strStepUpdatedOn As String
			Public InitiatedOn As Date
			Public InitiatedBy As String
			Public InitialStatus As String
			Public Assignee As String
			Public EscalatedOn As Date
			Public EscalatedTo As String
			Public ActionPerformedBy As String
			Public Comment As String
			Public StatusChangedTo As String
			Public UpdateEntityFieldTo As String
			Public InitialAssignment As String
			Public ReAssignmentTo As String
			Public AssignedTo As String
			Public AssignedOn As Date
			Public SentEscalationEmailTo As String
		End Structure

		''' <summary>
		''' Add entry as string
		''' </summary>
		''' <param name="sResourceId">user or resource id</param>
		''' <param name="LogItem">Item to log</param>
		''' <returns>bool showing success</returns>
		''' <remarks></remarks>
		Private Function AddLogEntry(ByVal sResourceId As String, ByVal LogItem As LogItem) As Boolean
			' Runs two commands on one DBAccess. The first counts the existing WorkflowLog rows
			' for the entity, and that count becomes this row's LogOrder; the second inserts the
			' row. Any failure is rethrown wrapped, and success returns True, so the Boolean
			' result is never False.
			Dim strSQL As New System.Text.StringBuilder
			' New DateTime() is the default value (midnight on 1 January of year 1), not the
			' current time. It serves as the marker for an unset date: each optional date column
			' below is included only when the item's value differs from it.
			Dim dNow As DateTime = New DateTime()
			Dim iLogOrder As Integer = 0
			Dim dbObject As DataAccess.DBAccess = Nothing
			Dim ApList As New ArrayList
			Try

				'instantiate object
				If String.Compare(sConnString, String.Empty) = 0 Then
					dbObject = New DBAccess
				Else
					dbObject = New DBAccess(sConnString, sProviderString)
				End If

				' get log order
				strSQL.Append(" SELECT count(1) FROM WorkflowLog WHERE EntityID = ? ")
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@EntityID", DbType.String, LogItem.EntityID))
				Try
					iLogOrder = CType(dbObject.ExecuteScalar(strSQL.ToString, ApList, CommandType.Text, iCommandTimeOut), Integer)
					' Clearing lets the same list carry the insert parameters. A leftover
					' @EntityID would shift every positional placeholder by one.
					ApList.Clear()
				Catch ex As Exception
					Throw New Exception(ex.Message, ex)
				End Try


				' prepare SQL command
				strSQL.Replace(strSQL.ToString, String.Empty)
				With strSQL
					' Parameters bind to the ? placeholders by position. Each optional column here
					' must therefore be appended under exactly the same condition, and in the same
					' relative order, as its parameter below. For example, with StartTime and
					' AssignedOn set and the other optional values unset, StartTime joins the
					' column list after LogOrder and AssignedOn at the end. The parameter list
					' then adds @StartTime after @LogOrder and @AssignedOn last.
					.Append(" INSERT INTO WorkflowLog(LogId,WFProcessId,StepId, Type,Description, CreatedOn, CreatedBy, Trace, EntityID, Entity, Field, State, LogOrder ")
					If dNow.CompareTo(LogItem.StartTime) <> 0 Then .Append(" ,StartTime ")
					If dNow.CompareTo(LogItem.EndTime) <> 0 Then .Append(" ,EndTime ")
					' StepType is tested for Nothing, not against dNow, so an empty string is
					' still inserted.
					If Not IsNothing(LogItem.StepType) Then .Append(",StepType ")
					.Append(",WorkflowStateDefinitionId, StateDefName, ProcessName, StepName, InitiatedBy, InitialStatus, Assignee, EscalatedTo, ActionPerformedBy, Comment, CurrentStepStatus, StatusChangedTo, UpdateEntityFieldTo, InitialAssignment, ReAssignmentTo, AssignedTo, SentEscalationEmailTo ")
					If dNow.CompareTo(LogItem.ActionPerformedOn) <> 0 Then .Append(" ,ActionPerformedOn ")
					If dNow.CompareTo(LogItem.InitiatedOn) <> 0 Then .Append(" ,InitiatedOn ")
					If dNow.CompareTo(LogItem.EscalatedOn) <> 0 Then .Append(" ,EscalatedOn ")
					If dNow.CompareTo(LogItem.AssignedOn) <> 0 Then .Append(" ,AssignedOn ")
					.Append(" ) ")
					' The fixed placeholders cover the fixed columns of both column groups, and
					' the optional ones are appended afterwards. Only their count has to agree
					' with the column list, because the placeholders carry no position of their
					' own.
					.Append(" VALUES(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?")
					If dNow.CompareTo(LogItem.StartTime) <> 0 Then .Append(",? ")
					If dNow.CompareTo(LogItem.EndTime) <> 0 Then .Append(",? ")
					If Not IsNothing(LogItem.StepType) Then .Append(",? ")
					If dNow.CompareTo(LogItem.ActionPerformedOn) <> 0 Then .Append(",? ")
					If dNow.CompareTo(LogItem.InitiatedOn) <> 0 Then .Append(",? ")
					If dNow.CompareTo(LogItem.EscalatedOn) <> 0 Then .Append(",? ")
					If dNow.CompareTo(LogItem.AssignedOn) <> 0 Then .Append(",? ")
					.Append(" ) ")
				End With
				' prepare SQL command parameters
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@LogId", DbType.Guid, Utility.GetGUID(System.Guid.NewGuid.ToString())))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@WFProcessId", DbType.Guid, Utility.GetGUID(LogItem.WFProcessId.ToString)))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@StepId", DbType.Guid, Utility.GetGUID(LogItem.StepId.ToString)))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Type", DbType.String, LogItem.Type))
				' From here on, Nothing strings become "" for most columns. Trace, Entity, Field,
				' State, StateDefName and ProcessName are passed as they are.
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Description", DbType.String, IIf(LogItem.Description Is Nothing, "", LogItem.Description)))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@CreatedOn", DbType.DateTime, LogItem.CreatedOn))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(LogItem.CreatedBy.ToString())))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Trace", DbType.String, LogItem.Trace))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@EntityID", DbType.String, LogItem.EntityID))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Entity", DbType.String, LogItem.Entity))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Field", DbType.String, LogItem.Field))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@State", DbType.String, LogItem.State))
				' Follows the order of the column list: LogOrder, then the optional StartTime,
				' EndTime and StepType, then the second fixed group.
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@LogOrder", DbType.Int32, iLogOrder))
				If dNow.CompareTo(LogItem.StartTime) <> 0 Then
					ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@StartTime", DbType.DateTime, LogItem.StartTime))
				End If
				If dNow.CompareTo(LogItem.EndTime) <> 0 Then
					ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@EndTime", DbType.DateTime, LogItem.EndTime))
				End If
				If Not IsNothing(LogItem.StepType) Then
					ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@StepType", DbType.String, LogItem.StepType))
				End If
				' When StateDefinitionId is Nothing, an empty string is passed for this Guid-typed
				' parameter instead of a converted GUID.
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@StateDefinitionId", DbType.Guid, IIf(LogItem.StateDefinitionId Is Nothing, String.Empty, Utility.GetGUID(LogItem.StateDefinitionId.ToString()))))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@StateDefName", DbType.String, LogItem.StateDefName))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ProcessName", DbType.String, LogItem.ProcessName))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@StepName", DbType.String, IIf(LogItem.StepName Is Nothing, "", LogItem.StepName)))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@InitiatedBy", DbType.String, IIf(LogItem.InitiatedBy Is Nothing, "", LogItem.InitiatedBy)))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@InitialStatus", DbType.String, IIf(LogItem.InitialStatus Is Nothing, "", LogItem.InitialStatus)))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Assignee", DbType.String, IIf(LogItem.Assignee Is Nothing, "", LogItem.Assignee)))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@EscalatedTo", DbType.String, IIf(LogItem.EscalatedTo Is Nothing, "", LogItem.EscalatedTo)))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ActionPerformedBy", DbType.String, IIf(LogItem.ActionPerformedBy Is Nothing, "", LogItem.ActionPerformedBy)))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Comment", DbType.String, IIf(LogItem.Comment Is Nothing, "", LogItem.Comment)))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@CurrentStepStatus", DbType.String, IIf(LogItem.CurrentStepStatus Is Nothing, "", LogItem.CurrentStepStatus)))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@StatusChangedTo", DbType.String, IIf(LogItem.StatusChangedTo Is Nothing, "", LogItem.StatusChangedTo)))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@UpdateEntityFieldTo", DbType.String, IIf(LogItem.UpdateEntityFieldTo Is Nothing, "", LogItem.UpdateEntityFieldTo)))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@InitialAssignment", DbType.String, IIf(LogItem.InitialAssignment Is Nothing, "", LogItem.InitialAssignment)))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ReAssignmentTo", DbType.String, IIf(LogItem.ReAssignmentTo Is Nothing, "", LogItem.ReAssignmentTo)))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@AssignedTo", DbType.String, IIf(LogItem.AssignedTo Is Nothing, "", LogItem.AssignedTo)))
				ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@SentEscalationEmailTo", DbType.String, IIf(LogItem.SentEscalationEmailTo Is Nothing, "", LogItem.SentEscalationEmailTo)))
				' These four optional dates come after the second fixed group, matching their
				' place at the end of the column list.
				If dNow.CompareTo(LogItem.ActionPerformedOn) <> 0 Then
					ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ActionPerformedOn", DbType.DateTime, LogItem.ActionPerformedOn))
				End If
				If dNow.CompareTo(LogItem.InitiatedOn) <> 0 Then
					ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@InitiatedOn", DbType.DateTime, LogItem.InitiatedOn))
				End If
				If dNow.CompareTo(LogItem.EscalatedOn) <> 0 Then
					ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@EscalatedOn", DbType.DateTime, LogItem.EscalatedOn))
				End If

				If dNow.CompareTo(LogItem.AssignedOn) <> 0 Then
					ApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@AssignedOn", DbType.DateTime, LogItem.AssignedOn))
				End If

				Try
					dbObject.ExecuteNonQuery(strSQL.ToString(), ApList, CommandType.Text, iCommandTimeOut)
					ApList.Clear()
				Catch ex As Exception
					Throw New Exception(ex.Message, ex)
				End Try
			Catch ex As Exception
				Throw New Exception(ex.Message, ex)
			Finally
				' Runs on success and on failure, so the DBAccess is released whichever command
				' threw.
				If Not dbObject Is Nothing Then
					dbObject.ReleaseObjects()
					dbObject = Nothing
				End If
				strSQL = Nothing
			End Try
			' Reached only when no exception escaped, so callers learn of a failure through the
			' exception, not through the return value.
			Return True
		End Function

		''' <summary>
		''' Gets history of a particular Entity
		''' </summary>
		''' <param name="strEntityID">Entity ID</param>
		''' <param name="strEntityType">Entity Type</param>
		''' <returns>Dataset</returns>
		Private Function GetLogHistoryByEntity(ByVal strEntityID As String, ByVal strEntityType As String) As DataSet
			' Reads log rows for every process instance whose Entity and EntityId match and
			' flattens each row's trace text. The result is a table of 25 columns: lblCreatedOn
			' followed by twelve lblT/txtT pairs. The connection always comes from the
			' parameterless DBAccess constructor.
			Dim strSQL As New System.Text.StringBuilder
			Dim dtWFHistory As New DataTable("WFHistory")
			Dim drWFHistoryRow As DataRow
			Dim dsWFHistory As New DataSet
			Dim readerWFHistory As IDataReader = Nothing
			Dim i As Integer = 0
			Dim j As Integer = 0
			Dim k As Integer = 0
			Dim m As Integer = 0
			Dim strArr As String()
			Dim strArr2 As String()
			Dim objDBWF As DBAccess = Nothing
			Dim objApList As New ArrayList
			Try
				objDBWF = New DBAccess
				With strSQL
					' A NULL CreatedOn is replaced by the database server's current time in the
					' output.
					.Append(" select WL.trace, isNull(WL.CreatedOn, getdate() ) as 'CreatedOn', ")
					.Append(" WL.Description as 'Comments'")
					.Append(" from WorkflowLog WL ")
					.Append(" inner join WorkflowProcessInstance WPI on WL.WFProcessID = WPI.WFProcessID ")
					' Putting the entity filter in the join condition works like a WHERE clause
					' here because the join is an inner join.
					.Append(" and WPI.Entity = ? and WPI.EntityId = ? ")
					.Append(" order by CreatedOn, LogOrder")
				End With

				objApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Entity", DbType.String, strEntityType))
				' New Guid throws FormatException on a string that is not a GUID; the exception is
				' caught below and rethrown as a general Exception.
				objApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@EntityId", DbType.Guid, New Guid(strEntityID)))
				readerWFHistory = objDBWF.ExecuteReader(strSQL.ToString(), objApList, CommandType.Text, _
				 CommandBehavior.CloseConnection, 0)

				objApList.Clear()

				' Column positions matter more than names, because the loop below fills cells by
				' index. Index 0 holds the date and indexes 1 to 24 hold the label/text pairs.
				With dtWFHistory.Columns
					.Add("lblCreatedOn", Type.GetType("System.DateTime"))
					.Add("lblT1", Type.GetType("System.String"))
					.Add("txtT1", Type.GetType("System.String"))
					.Add("lblT2", Type.GetType("System.String"))
					.Add("txtT2", Type.GetType("System.String"))
					.Add("lblT3", Type.GetType("System.String"))
					.Add("txtT3", Type.GetType("System.String"))
					.Add("lblT4", Type.GetType("System.String"))
					.Add("txtT4", Type.GetType("System.String"))
					.Add("lblT5", Type.GetType("System.String"))
					.Add("txtT5", Type.GetType("System.String"))
					.Add("lblT6", Type.GetType("System.String"))
					.Add("txtT6", Type.GetType("System.String"))
					.Add("lblT7", Type.GetType("System.String"))
					.Add("txtT7", Type.GetType("System.String"))
					.Add("lblT8", Type.GetType("System.String"))
					.Add("txtT8", Type.GetType("System.String"))
					.Add("lblT9", Type.GetType("System.String"))
					.Add("txtT9", Type.GetType("System.String"))
					.Add("lblT10", Type.GetType("System.String"))
					.Add("txtT10", Type.GetType("System.String"))
					.Add("lblT11", Type.GetType("System.String"))
					.Add("txtT11", Type.GetType("System.String"))
					.Add("lblT12", Type.GetType("System.String"))
					.Add("txtT12", Type.GetType("System.String"))
				End With

				' Each trace is split first on "|1||" into segments, then each segment on "|2||"
				' into pieces. The pieces fill consecutive columns starting at index 1. For
				' example, "Type|2||Task|1||Status|2||Open" puts Type, Task, Status and Open in
				' columns 1 to 4, leaving j at 4.
				While (readerWFHistory.Read())
					drWFHistoryRow = dtWFHistory.NewRow()
					j = 0
					' CreatedOn is assigned as text, and the DateTime column converts it when the
					' value is stored.
					drWFHistoryRow.Item(j) = readerWFHistory.GetValue(1).ToString
					If readerWFHistory.GetValue(0).ToString <> "" Then
						strArr = Split(readerWFHistory.GetValue(0).ToString, "|1||")
						For i = 0 To strArr.Length - 1
							' Empty segments, such as the one left by a trailing "|1||", are
							' skipped. Empty pieces inside a segment still take up a column.
							If strArr(i).ToString <> "" Then
								strArr2 = Split(strArr(i), "|2||")
								For k = 0 To strArr2.Length - 1
									j = j + 1
									drWFHistoryRow.Item(j) = strArr2(k).ToString
								Next
							End If
						Next
					Else
						' With no trace, j jumps to 18, so the two cells written next land at
						' indexes 19 and 20 (lblT10 and txtT10). A trace that yields 18 pieces
						' puts them in the same places.
						j = 18
					End If
					j = j + 1
					' The constant "75000" goes into the column right after the last trace piece,
					' and the description into the column after that, so both move with the piece
					' count. In the example above, j is 4, so "75000" lands at index 5 and the
					' description at index 6. A trace with more than 22 pieces pushes the
					' description past index 24, and the indexer throws.
					drWFHistoryRow.Item(j) = "75000"
					j = j + 1
					drWFHistoryRow.Item(j) = readerWFHistory.GetValue(2).ToString
					' m counts the rows already added, so InsertAt with m appends and the table
					' keeps the query's order. AcceptChanges marks each row as unchanged.
					dtWFHistory.Rows.InsertAt(drWFHistoryRow, m)
					dtWFHistory.AcceptChanges()
					m = m + 1
				End While

				' With no matching rows, the DataSet still comes back holding one empty WFHistory
				' table.
				dsWFHistory.Tables.Add(dtWFHistory)
				dsWFHistory.AcceptChanges()

			Catch ex As Exception
				Throw New Exception(ex.Message, ex.InnerException)
			Finally
				' Runs whether or not reading failed. Because the reader was opened with
				' CommandBehavior.CloseConnection, closing it also closes its connection.
				If Not readerWFHistory Is Nothing Then
					If Not readerWFHistory.IsClosed Then
						readerWFHistory.Close()
					End If
					readerWFHistory.Dispose()
					readerWFHistory = Nothing
				End If
				If Not objDBWF Is Nothing Then
					objDBWF.ReleaseObjects()
					objDBWF = Nothing
				End If
			End Try

			Return dsWFHistory
		End Function
		''' <summary>
		''' Uses the same 25-column layout and trace flattening as GetLogHistoryByEntity; only the
		''' query differs, selecting one step's log rows. A change to the parsing has to be repeated
		''' in all three history methods.
		''' </summary>
		Private Function GetLogHistoryByStepInstanceId(ByVal StepInstanceId As String) As DataSet
			Dim strSQL As New System.Text.StringBuilder
			Dim dtWFHistory As New DataTable("WFHistory")
			Dim drWFHistoryRow As DataRow
			Dim dsWFHistory As New DataSet
			Dim readerWFHistory As IDataReader = Nothing
			Dim i As Integer = 0
			Dim j As Integer = 0
			Dim k As Integer = 0
			Dim m As Integer = 0
			Dim strArr As String()
			Dim strArr2 As String()
			Dim objDBWF As DBAccess = Nothing
			Dim objApList As New ArrayList
			Try
				objDBWF = New DBAccess
				With strSQL
					.Append(" select WL.trace, isNull(WL.CreatedOn, getdate() ) as 'CreatedOn', ")
					.Append(" WL.Description as 'Comments'")
					.Append(" from WorkflowLog WL ")
					' Only rows with deleted = 0 are returned. A NULL flag also excludes a row,
					' because NULL fails the equality test.
					.Append(" where WL.StepId = ?  and deleted=0 ")
					.Append(" order by CreatedOn, LogOrder")
				End With

				' New Guid rejects input that is not a GUID; the exception is caught and rewrapped
				' below.
				objApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@StepId", DbType.Guid, New Guid(StepInstanceId)))
				readerWFHistory = objDBWF.ExecuteReader(strSQL.ToString(), objApList, CommandType.Text, _
				 CommandBehavior.CloseConnection, 0)

				objApList.Clear()

				With dtWFHistory.Columns
					.Add("lblCreatedOn", Type.GetType("System.DateTime"))
					.Add("lblT1", Type.GetType("System.String"))
					.Add("txtT1", Type.GetType("System.String"))
					.Add("lblT2", Type.GetType("System.String"))
					.Add("txtT2", Type.GetType("System.String"))
					.Add("lblT3", Type.GetType("System.String"))
					.Add("txtT3", Type.GetType("System.String"))
					.Add("lblT4", Type.GetType("System.String"))
					.Add("txtT4", Type.GetType("System.String"))
					.Add("lblT5", Type.GetType("System.String"))
					.Add("txtT5", Type.GetType("System.String"))
					.Add("lblT6", Type.GetType("System.String"))
					.Add("txtT6", Type.GetType("System.String"))
					.Add("lblT7", Type.GetType("System.String"))
					.Add("txtT7", Type.GetType("System.String"))
					.Add("lblT8", Type.GetType("System.String"))
					.Add("txtT8", Type.GetType("System.String"))
					.Add("lblT9", Type.GetType("System.String"))
					.Add("txtT9", Type.GetType("System.String"))
					.Add("lblT10", Type.GetType("System.String"))
					.Add("txtT10", Type.GetType("System.String"))
					.Add("lblT11", Type.GetType("System.String"))
					.Add("txtT11", Type.GetType("System.String"))
					.Add("lblT12", Type.GetType("System.String"))
					.Add("txtT12", Type.GetType("System.String"))
				End With

				While (readerWFHistory.Read())
					drWFHistoryRow = dtWFHistory.NewRow()
					j = 0
					drWFHistoryRow.Item(j) = readerWFHistory.GetValue(1).ToString
					If readerWFHistory.GetValue(0).ToString <> "" Then
						strArr = Split(readerWFHistory.GetValue(0).ToString, "|1||")
						For i = 0 To strArr.Length - 1
							If strArr(i).ToString <> "" Then
								strArr2 = Split(strArr(i), "|2||")
								For k = 0 To strArr2.Length - 1
									j = j + 1
									drWFHistoryRow.Item(j) = strArr2(k).ToString
								Next
							End If
						Next
					Else
						' With an empty trace, the two fixed cells land at 19 and 20, which are
						' lblT10 and txtT10 in this layout.
						j = 18
					End If
					j = j + 1
					' Same placement rule as in GetLogHistoryByEntity: "75000" follows the last
					' trace piece and the description follows it, so more than 22 pieces makes the
					' indexer throw.
					drWFHistoryRow.Item(j) = "75000"
					j = j + 1
					drWFHistoryRow.Item(j) = readerWFHistory.GetValue(2).ToString
					dtWFHistory.Rows.InsertAt(drWFHistoryRow, m)
					dtWFHistory.AcceptChanges()
					m = m + 1
				End While

				dsWFHistory.Tables.Add(dtWFHistory)
				dsWFHistory.AcceptChanges()

			Catch ex As Exception
				Throw New Exception(ex.Message, ex.InnerException)
			Finally
				If Not readerWFHistory Is Nothing Then
					If Not readerWFHistory.IsClosed Then
						readerWFHistory.Close()
					End If
					readerWFHistory.Dispose()
					readerWFHistory = Nothing
				End If
				If Not objDBWF Is Nothing Then
					objDBWF.ReleaseObjects()
					objDBWF = Nothing
				End If
			End Try

			Return dsWFHistory
		End Function

		''' <summary>
		''' Looks up one WorkflowStateDefinition row and copies four of its columns into a new
		''' EntryInfo; with no row, it returns the EntryInfo unchanged.
		''' </summary>
		Private Function GetStateDefinitionDetailInfo(ByVal sStateDefinitionId As String) As EntryInfo
			'' informations we need from : WorkflowStateDefinition
			Dim oLogItem As New EntryInfo
			Dim strSQL As String = String.Empty
			Dim readerLogInfo As IDataReader = Nothing
			Dim objDB As DBAccess = Nothing
			Dim objApList As New ArrayList

			Try

				'instantiate object
				If String.Compare(sConnString, String.Empty) = 0 Then
					objDB = New DBAccess
				Else
					objDB = New DBAccess(sConnString, sProviderString)
				End If

				'' build sql
				strSQL = "SELECT WorkflowStateDefinitionId, Entity, Name, Field " & _
					" FROM WorkflowStateDefinition   WITH (NOLOCK) " & _
					"WHERE WorkflowStateDefinitionId=?"


				' The ID goes through Utility.GetGUID here, not New Guid as in the other two
				' lookups.
				objApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Id", DbType.Guid, Utility.GetGUID(sStateDefinitionId)))

				readerLogInfo = objDB.ExecuteReader(strSQL.ToString(), objApList, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
				objApList.Clear()

				If readerLogInfo.Read Then
					' Columns are read by ordinal, so the SELECT list order (ID, Entity, Name,
					' Field) cannot change without updating these indexes.
					oLogItem.StateDefinitionID = readerLogInfo.GetValue(0).ToString
					oLogItem.Entity = readerLogInfo.GetValue(1).ToString
					oLogItem.StateDefinitionName = readerLogInfo.GetValue(2).ToString
					oLogItem.Field = readerLogInfo.GetValue(3).ToString
				End If

			Catch ex As Exception
				Throw New Exception(ex.Message, ex.InnerException)
			Finally
				If Not readerLogInfo Is Nothing Then
					If Not readerLogInfo.IsClosed Then
						readerLogInfo.Close()
					End If
					readerLogInfo.Dispose()
					readerLogInfo = Nothing
				End If

				If Not objDB Is Nothing Then
					objDB.ReleaseObjects()
					objDB = Nothing
				End If

			End Try

			Return oLogItem
		End Function

		''' <summary>
		''' Joins the process instance to its process definition and to that definition's state
		''' definition. Because these are inner joins, an instance missing either link returns no
		''' row and an all-default EntryInfo.
		''' </summary>
		Private Function getLogDetailFromProcessInstanceID(ByVal strProcessInstanceID As String) As EntryInfo
			'' informations we need from : WorkflowProcessInstance and WorkflowStateDefinition
			Dim oLogItem As New EntryInfo
			Dim sbStr As New System.Text.StringBuilder
			Dim readerLogInfo As IDataReader = Nothing
			Dim objDB As DBAccess = Nothing
			Dim objApList As New ArrayList

			Try

				'instantiate object
				If String.Compare(sConnString, String.Empty) = 0 Then
					objDB = New DBAccess
				Else
					objDB = New DBAccess(sConnString, sProviderString)
				End If

				'' build sql
				With sbStr
					.Append("select wpd.WorkflowStateDefinitionId, wsd.Entity,  wpi.EntityID, wsd.Name as WorkflowStateDefinitionName, wsd.Field, ")
					' Style 120 gives yyyy-mm-dd hh:mi:ss, and converting to char without a length
					' pads the text to 30 characters.
					.Append("wpd.Name as WorkflowProcessDefinitionName, wpd.WorkflowProcessDefinitionID, wpi.WFProcessID, wpi.CreatedOn , convert(char,cast(wpi.CreatedOn as datetime),120) 'strCreatedOn' ")
					.Append("from WorkflowProcessInstance wpi ")
					.Append("inner join WorkflowProcessDefinition wpd on wpi.WFDefinitionProcessId = wpd.WorkflowProcessDefinitionId ")
					.Append("inner join WorkflowStateDefinition wsd on wsd.WorkflowStateDefinitionId = wpd.WorkflowStateDefinitionId ")
					.Append("where wpi.WFProcessId = ? ")
				End With

				' The parameter is named @StepId, but it binds by position to the single ? that
				' filters on WFProcessId.
				objApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@StepId", DbType.Guid, New Guid(strProcessInstanceID)))

				readerLogInfo = objDB.ExecuteReader(sbStr.ToString(), objApList, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
				objApList.Clear()

				If readerLogInfo.Read Then
					oLogItem.StateDefinitionID = readerLogInfo.GetValue(0).ToString
					oLogItem.Entity = readerLogInfo.GetValue(1).ToString
					oLogItem.EntityID = readerLogInfo.GetValue(2).ToString
					oLogItem.StateDefinitionName = readerLogInfo.GetValue(3).ToString
					oLogItem.Field = readerLogInfo.GetValue(4).ToString
					oLogItem.ProcessDefinitionName = readerLogInfo.GetValue(5).ToString
					oLogItem.ProcessDefinitionID = readerLogInfo.GetValue(6).ToString
					oLogItem.ProcessInstanceID = readerLogInfo.GetValue(7).ToString
					' CreatedOn is turned into text and parsed back with CType, which uses the
					' current culture. A NULL value becomes "", the conversion throws, and the
					' caller gets a rewrapped exception.
					oLogItem.ProcessInstanceCreatedOn = CType(readerLogInfo.GetValue(8).ToString, Date)
					oLogItem.strProcessInstanceCreatedOn = readerLogInfo.GetValue(9).ToString
					' AssignedTo is set to "" here instead of being left as Nothing.
					oLogItem.AssignedTo = ""

				End If

			Catch ex As Exception
				Throw New Exception(ex.Message, ex.InnerException)
			Finally
				If Not readerLogInfo Is Nothing Then
					If Not readerLogInfo.IsClosed Then
						readerLogInfo.Close()
					End If
					readerLogInfo.Dispose()
					readerLogInfo = Nothing
				End If

				If Not objDB Is Nothing Then
					objDB.ReleaseObjects()
					objDB = Nothing
				End If

			End Try

			Return oLogItem
		End Function
		''' <summary>
		''' Resolves a process step instance to its step, process definition, state definition and
		''' process instance, plus the step-state description, and derives AssignedTo from the
		''' participant columns. A missing step, definition or instance breaks one of the inner
		''' joins and yields an all-default EntryInfo. A missing step state does not, because that
		''' table is left-joined.
		''' </summary>
		Private Function getLogDetailFromStepID(ByVal strStepID As String) As EntryInfo

			'' informations we need from : WorkflowProcessInstance and WorkflowProcessStepInstance
			Dim oLogItem As New EntryInfo
			Dim sbStr As New System.Text.StringBuilder
			Dim readerLogInfo As IDataReader = Nothing
			Dim objDB As DBAccess = Nothing
			Dim objApList As New ArrayList

			Try

				'instantiate object
				If String.Compare(sConnString, String.Empty) = 0 Then
					objDB = New DBAccess
				Else
					objDB = New DBAccess(sConnString, sProviderString)
				End If

				'' build sql

				With sbStr
					' Ordinals used below: 0 state definition ID, 1 entity, 2 entity ID, 3 state
					' definition name, 4 field, 5 process definition name, 6 process definition
					' ID, 7 step name, 8 code, 10 process instance ID, 11 step state, 12 status,
					' 13 step type, 14 start time, 15 updated time, and 16 to 18 participant type,
					' code and ID.
					.Append("select wpd.WorkflowStateDefinitionID, wsd.Entity,  wpi.EntityID, wsd.Name as WorkflowStateDefinitionName, wsd.Field, wpd.Name as WorkflowProcessDefinitionName, wpd.WorkflowProcessDefinitionID, wps.name, wpsi.code, wpsi.processStepId, wpsi.WFProcessId, isnull(wpss.Description, '') as StepState, wpsi.StepStatus, wpsi.StepType, wpsi.StartTime, wpsi.UpdatedOn,")
					.Append("wpsi.ParticipantType, wpsi.ParticipantCode, wpsi.ParticipantID,convert(char,cast(wpsi.UpdatedOn as datetime),120) 'strUpdatedOn' ,convert(char,cast(wpsi.StartTime as datetime),120) 'strStartTime' ")
					.Append("from WorkflowProcessStepInstance wpsi ")
					.Append("inner join WorkflowProcessStep wps on wpsi.ProcessStepId = wps.ProcessStepId ")
					.Append("inner join WorkflowProcessDefinition wpd on wpd.WorkflowProcessDefinitionID = wps.WFProcessId ")
					.Append("inner join WorkflowStateDefinition wsd on wpd.WorkflowStateDefinitionId = wsd.WorkflowStateDefinitionId ")
					.Append("inner join WorkflowProcessInstance wpi on wpi.WFProcessID = wpsi.WFProcessID ")
					' A step state matches on both step type and status. With no match, isnull
					' turns the description into ''.
					.Append("left outer join WorkflowProcessStepState wpss on wpsi.StepType = wpss.ShapeCode and wpsi.StepStatus = wpss.Code ")
					.Append("where wpsi.processStepInstanceID = ? ")
				End With

				objApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@StepId", DbType.Guid, New Guid(strStepID)))

				readerLogInfo = objDB.ExecuteReader(sbStr.ToString(), objApList, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)
				objApList.Clear()

				If readerLogInfo.Read Then

					oLogItem.Code = readerLogInfo.GetValue(8).ToString
					oLogItem.Entity = readerLogInfo.GetValue(1).ToString
					oLogItem.EntityID = readerLogInfo.GetValue(2).ToString
					oLogItem.Field = readerLogInfo.GetValue(4).ToString
					oLogItem.ProcessDefinitionID = readerLogInfo.GetValue(6).ToString
					oLogItem.ProcessDefinitionName = readerLogInfo.GetValue(5).ToString
					oLogItem.ProcessInstanceID = readerLogInfo.GetValue(10).ToString
					' ProcessStepInstanceID is copied from the argument, not read from the row.
					oLogItem.ProcessStepInstanceID = strStepID
					oLogItem.StateDefinitionID = readerLogInfo.GetValue(0).ToString
					oLogItem.StateDefinitionName = readerLogInfo.GetValue(3).ToString
					oLogItem.StepName = readerLogInfo.GetValue(7).ToString
					oLogItem.StepStateDescription = readerLogInfo.GetValue(11).ToString

					oLogItem.StatusCode = readerLogInfo.GetValue(12).ToString
					oLogItem.StepType = readerLogInfo.GetValue(13).ToString
					' The start and update times are set only when they are not NULL. Otherwise
					' the Date fields keep their default and their string versions stay Nothing.
					If readerLogInfo.GetValue(14) IsNot DBNull.Value Then
						oLogItem.StepStartTime = CType(readerLogInfo.GetValue(14), Date)
						oLogItem.strStepStartTime = CType(readerLogInfo("strStartTime"), String)
					End If
					If (readerLogInfo.GetValue(15) IsNot DBNull.Value) Then

						oLogItem.StepUpdatedOn = CType(readerLogInfo.GetValue(15), Date)
						oLogItem.strStepUpdatedOn = CType(readerLogInfo("strUpdatedOn"), String)
					End If
					' AssignedTo depends on ParticipantType. "UDF" and "SDR" take ParticipantCode
					' (column 17), and any other type takes ParticipantID (column 18) as text. A
					' NULL type or a NULL source column leaves AssignedTo as Nothing. For example,
					' type "SDR" with a code of R1 gives AssignedTo = R1.
					If readerLogInfo.GetValue(16) IsNot DBNull.Value Then
						' These Object-to-String comparisons are late-bound, which compiles only
						' with Option Strict off.
						If readerLogInfo.GetValue(16) <> "UDF" Then
							If readerLogInfo.GetValue(16) = "SDR" Then
								If readerLogInfo.GetValue(17) IsNot DBNull.Value Then
									oLogItem.AssignedTo = CType(readerLogInfo.GetValue(17), String)
								End If
							ElseIf readerLogInfo.GetValue(18) IsNot DBNull.Value Then
								oLogItem.AssignedTo = readerLogInfo.GetValue(18).ToString
							End If
						ElseIf readerLogInfo.GetValue(17) IsNot DBNull.Value Then
							oLogItem.AssignedTo = CType(readerLogInfo.GetValue(17), String)
						End If
					End If

				End If

			Catch ex As Exception
				Throw New Exception(ex.Message, ex.InnerException)
			Finally
				If Not readerLogInfo Is Nothing Then
					If Not readerLogInfo.IsClosed Then
						readerLogInfo.Close()
					End If
					readerLogInfo.Dispose()
					readerLogInfo = Nothing
				End If

				If Not objDB Is Nothing Then
					objDB.ReleaseObjects()
					objDB = Nothing
				End If

			End Try

			Return oLogItem
		End Function

		''' <summary>
		''' Gets history of a particular step
		''' </summary>
		''' <param name="strProcessID">Wf Process ID</param>
		''' <param name="strStepID">Wf Step ID</param>
		''' <returns>Dataset</returns>
		Private Function GetLogHistory(ByVal strProcessID As String, ByVal strStepID As String) As DataSet
			' Reads one step's log rows within one process, ordered by CreatedOn alone. Traces are
			' flattened as in the other history methods, but into a 21-column table of named
			' label/text pairs that ends with lblComments and txtComments.
			Dim strSQL As New System.Text.StringBuilder
			Dim dtWFHistory As New DataTable("WFHistory")
			Dim drWFHistoryRow As DataRow
			Dim dsWFHistory As New DataSet
			Dim readerWFHistory As IDataReader = Nothing
			Dim i As Integer = 0
			Dim j As Integer = 0
			Dim k As Integer = 0
			Dim m As Integer = 0
			Dim strArr As String()
			Dim strArr2 As String()
			Dim objDBWF As DBAccess = Nothing
			Dim objApList As New ArrayList
			Try
				objDBWF = New DBAccess
				With strSQL
					.Append(" SELECT WorkflowLog.trace, isNull(WorkflowLog.CreatedOn, getdate() ) as 'CreatedOn', ")
					.Append(" WorkflowLog.Description as 'Comments'")
					.Append(" FROM WorkflowLog ")
					' This query does not filter on the deleted flag, unlike the step-instance
					' query.
					.Append(" WHERE WorkflowLog.WFProcessId = ? AND WorkflowLog.StepId = ? ")
					.Append(" Order By WorkflowLog.CreatedOn ")
				End With

				' Both IDs go through Utility.GetGUID, not New Guid.
				objApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@WFProcessId", DbType.Guid, Utility.GetGUID(strProcessID)))
				objApList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@StepId", DbType.Guid, Utility.GetGUID(strStepID)))
				readerWFHistory = objDBWF.ExecuteReader(strSQL.ToString(), objApList, CommandType.Text, _
				 CommandBehavior.CloseConnection, 0)

				objApList.Clear()

				' Index 0 is the date, followed by ten pairs at indexes 1 to 20. The loop fills
				' cells by index, so the names only label the positions.
				With dtWFHistory.Columns
					.Add("lblCreatedOn", Type.GetType("System.DateTime"))
					.Add("lblCreatedBy", Type.GetType("System.String"))
					.Add("txtCreatedBy", Type.GetType("System.String"))
					.Add("lblInitialType", Type.GetType("System.String"))
					.Add("txtInitialType", Type.GetType("System.String"))
					.Add("lblInitialStatus", Type.GetType("System.String"))
					.Add("txtInitialStatus", Type.GetType("System.String"))
					.Add("lblInitialPriority", Type.GetType("System.String"))
					.Add("txtInitialPriority", Type.GetType("System.String"))
					.Add("lblInitialAssignment", Type.GetType("System.String"))
					.Add("txtInitialAssignment", Type.GetType("System.String"))
					.Add("lblEscalatedTo", Type.GetType("System.String"))
					.Add("txtEscalatedTo", Type.GetType("System.String"))
					.Add("lblUpdatedBy", Type.GetType("System.String"))
					.Add("txtUpdatedBy", Type.GetType("System.String"))
					.Add("lblStatusChangedTo", Type.GetType("System.String"))
					.Add("txtStatusChangedTo", Type.GetType("System.String"))
					.Add("lblStep", Type.GetType("System.String"))
					.Add("txtStep", Type.GetType("System.String"))
					.Add("lblComments", Type.GetType("System.String"))
					.Add("txtComments", Type.GetType("System.String"))
				End With

				While (readerWFHistory.Read())
					drWFHistoryRow = dtWFHistory.NewRow()
					j = 0
					drWFHistoryRow.Item(j) = readerWFHistory.GetValue(1).ToString
					If readerWFHistory.GetValue(0).ToString <> "" Then
						strArr = Split(readerWFHistory.GetValue(0).ToString, "|1||")
						For i = 0 To strArr.Length - 1
							If strArr(i).ToString <> "" Then
								strArr2 = Split(strArr(i), "|2||")
								For k = 0 To strArr2.Length - 1
									j = j + 1
									drWFHistoryRow.Item(j) = strArr2(k).ToString
								Next
							End If
						Next
					Else
						' With an empty trace, "75000" lands in lblComments (index 19) and the
						' description in txtComments (index 20). A trace yielding exactly 18
						' pieces, such as nine "label|2||value" segments, also leaves j at 18 and
						' gives the same placement.
						j = 18
					End If
					j = j + 1
					' A trace with more than 18 pieces pushes the description past index 20, and
					' the assignment throws. Fewer pieces put "75000" and the description under
					' earlier labels.
					drWFHistoryRow.Item(j) = "75000"
					j = j + 1
					drWFHistoryRow.Item(j) = readerWFHistory.GetValue(2).ToString
					dtWFHistory.Rows.InsertAt(drWFHistoryRow, m)
					dtWFHistory.AcceptChanges()
					m = m + 1
				End While

				dsWFHistory.Tables.Add(dtWFHistory)
				dsWFHistory.AcceptChanges()

			Catch ex As Exception
				Throw New Exception(ex.Message, ex.InnerException)
			Finally
				If Not readerWFHistory Is Nothing Then
					If Not readerWFHistory.IsClosed Then
						readerWFHistory.Close()
					End If
					readerWFHistory.Dispose()
					readerWFHistory = Nothing
				End If
				If Not objDBWF Is Nothing Then
					objDBWF.ReleaseObjects()
					objDBWF = Nothing
				End If
			End Try

			Return dsWFHistory
		End Function
	End Class
End Namespace
