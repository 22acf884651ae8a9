' Builds SQL filter text and filter-criteria strings for a workflow state definition by running a
' chain of lookup steps (an ArrayList of path entries) against the database, and reads the steps
' and transitions stored for a definition. GetFieldSql walks the chain forward, feeding each
' step's keys into the next step's IN clause until the last step's SQL is filtered.
' WFInsertParentFilter walks the chain backward from a chosen child value and emits one criterion
' per parent step. Each method creates its own DBAccess and releases it in Finally. Placeholders
' are positional "?" marks, so parameters must be added in placeholder order.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports Albezo.Core
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Extensions
Imports Csla
Imports Albezo.Workflow.Base
Imports DB = Albezo.Core.CsDatabase
Imports CpUtil = Albezo.CommonServices.Utility
Imports Dapper

Namespace Workflow.State

    Partial Public Class StateDefinition
        Inherits BusinessBase

#Region "Private functions"

        ''' <summary>
        ''' In each path entry, (1) holds a query, (2) a key column matched against a parameter, (3)
        ''' that column's type tag, (4) a column matched with IN, and (6) the starting value, which
        ''' only the first entry's is read. An empty arrPath returns an empty string.
        ''' </summary>
        Private Function GetFieldSql(ByVal arrPath As ArrayList) As String
            Dim strReturnSql As String = String.Empty
            Dim value As String = String.Empty
            Dim f As String = String.Empty
            Dim strWheresql As String = String.Empty
            Dim i, n As Integer
            Dim cmd As DBAccess = New DBAccess()
            Dim listParam As ArrayList = Nothing
            Dim dr As IDataReader = Nothing

            Try
                If (arrPath.Count > 0) Then
                    ' The result starts as the last entry's query, and the collected keys are
                    ' later added to it as a filter.
                    f = CType(arrPath(arrPath.Count - 1)(1), String)
                    ' If the first entry has no starting value, no query runs, value stays empty,
                    ' and the last entry's query comes back unfiltered.
                    If (arrPath(0)(6).length > 0) Then
                        'Step 1, we only get the first record of the value
                        i = 0
                        ' The connector from AppendWhereOrAnd joins the key condition onto the
                        ' entry's own query; only the first column of the first row is used.
                        strWheresql = arrPath(i)(1) + AppendWhereOrAnd(CType(arrPath(i)(1), String)) + arrPath(i)(2) + "=?"
                        'create DBParmater and assign values
                        listParam = New ArrayList
                        ' Entries tagged "GUID" convert the starting text with GetGUID so the
                        ' parameter is typed as a Guid; every other tag is sent as a string.
                        If arrPath(i)(3) = "GUID" Then
                            listParam.Add(New CPDBParameter("@" + arrPath(i)(2), DbType.Guid, CpUtil.GetGUID(CType(arrPath(i)(6), String))))
                        Else
                            listParam.Add(New CPDBParameter("@" + arrPath(i)(2), DbType.String, arrPath(i)(6)))
                        End If
                        dr = cmd.ExecuteReader(strWheresql, listParam, CommandType.Text, CommandBehavior.CloseConnection, 0)
                        If dr.Read Then
                            ' Values are quoted and embedded single quotes doubled because the
                            ' middle steps put them straight into an IN list instead of
                            ' parameters.
                            value = "'" + dr.Item(0).ToString.Replace("'", "''") + "'"
                            dr.Close()
                            dr.Dispose()

                            ' Middle entries only: the first entry ran above, and the last one is
                            ' filtered after the loop. With three entries, only n = 1 runs.
                            For n = 1 To arrPath.Count - 2
                                ' Every row returned is collected. For example, keys B and C
                                ' produce 'B','C' for the next step.
                                strWheresql = arrPath(n)(1) + AppendWhereOrAnd(CType(arrPath(n)(1), String)) + arrPath(n)(4) + " in (" + value + ")"
                                dr = cmd.ExecuteReader(strWheresql, Nothing, CommandType.Text, CommandBehavior.CloseConnection, 0)
                                value = ""
                                If dr.Read Then
                                    value = "'" + dr.Item(0).ToString.Replace("'", "''") + "'"
                                    While dr.Read
                                        value = value + ",'" + dr.Item(0).ToString.Replace("'", "''") + "'"
                                    End While
                                Else
                                    ' A step with no rows empties both value and f, so the method
                                    ' returns an empty string instead of an unfiltered query.
                                    f = ""
                                End If
                                dr.Close()
                                dr.Dispose()
                                ' Stops the chain as soon as a step finds nothing, because later
                                ' IN lists would be empty.
                                If value.Length = 0 Then Exit For
                            Next
                        Else
                            f = ""
                        End If
                        'execute next leval until get the field's record
                    End If
                End If

                'Final Concatenation for sql string
                If value.Length > 0 Then
                    ' For example, with last query Q, column K and keys 'B','C', the result is Q
                    ' with the connector, then K in ('B','C').
                    f = f + AppendWhereOrAnd(f) + arrPath(arrPath.Count - 1)(4) + " in (" + value + ")"
                End If

                Return f
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                ' Closes the reader that is still open if a query or read threw before the normal
                ' Close.
                If dr IsNot Nothing Then
                    dr.Close()
                    dr.Dispose()
                End If

                If cmd IsNot Nothing Then
                    cmd.ReleaseObjects()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Splits on the "||" criterion separator, orders the criteria with compareOBS, and rejoins
        ''' them with the same separator, so the count of criteria is unchanged.
        ''' </summary>
        Private Function WFSortFilterCriteriaList(ByVal sFilterCriteriaList As String) As String
            Dim splitArray() As String
            Dim compare As New compareOBS
            splitArray = Split(sFilterCriteriaList, "||")
            Array.Sort(splitArray, compare)
            Return String.Join("||", splitArray)
        End Function

        ''' <summary>
        ''' Returns only the new parent criteria, each in the form
        ''' field|name|value|display|entry(0), joined by "||", for the last criterion in
        ''' sFilterCriteriaList. It returns an empty string when the path has a single entry or no
        ''' parent value is found.
        ''' </summary>
        Private Function WFInsertParentFilter(ByVal sEntity As String, ByVal sFilterCriteriaList As String, ByVal sLangId As String) As String
            Dim strbFilter As New StringBuilder
            Dim strFilter As String = String.Empty
            Dim strFilterList As String = String.Empty
            Dim count As Integer
            Dim mIsWOBOMsPartial As Boolean
            Dim arrPath As ArrayList = Nothing
            Dim arr As Array, arrChildItem As Array
            Dim str As String
            Dim cmd As DBAccess = New DBAccess()
            Dim listParam As ArrayList = Nothing
            Dim dr As IDataReader = Nothing
            Dim value As String = ""
            Dim returnList As String = ""

            Try
                ' The text after the last "||" is the criterion being expanded, and everything
                ' before it is passed as context. Without "||", the whole list is that criterion.
                count = sFilterCriteriaList.LastIndexOf("||")
                If count > -1 Then
                    strFilter = Left(sFilterCriteriaList, count)
                    strFilterList = sFilterCriteriaList.Substring(count + 2)
                Else
                    strFilterList = sFilterCriteriaList
                End If

                ' Field 0 of the criterion picks the filter path, and field 2 is its value.
                arr = strFilterList.Split("|"c)
                ' GetFilterPath must fill arrPath; it is Nothing until then. Its Boolean result
                ' decides below whether the top entry gets a criterion.
                mIsWOBOMsPartial = GetFilterPath(sEntity, arr(0), strFilter, arrPath)
                If arrPath.Count > 1 Then
                    arrChildItem = arrPath(arrPath.Count - 1)
                    ' The last entry is the child. Its query is wrapped as a derived table,
                    ' filtered on key (2), and column index 2 of the first row gives the parent
                    ' value.
                    str = "Select * From (" + arrChildItem(1) + ") t Where " + arrChildItem(2) + "=?"

                    'create DBParmater and assign values
                    listParam = New ArrayList
                    If arrChildItem(3) = "GUID" Then
                        listParam.Add(New CPDBParameter("@" + arrChildItem(2), DbType.Guid, CpUtil.GetGUID(arr(2))))
                    Else
                        listParam.Add(New CPDBParameter("@" + arrChildItem(2), DbType.String, arr(2)))
                    End If

                    dr = cmd.ExecuteReader(str, listParam, CommandType.Text, CommandBehavior.CloseConnection, 0)
                    If dr.Read Then
                        value = dr.Item(2).ToString
                    End If
                    If dr IsNot Nothing Then
                        dr.Close()
                        dr.Dispose()
                    End If
                    'release dbaccess
                    If cmd IsNot Nothing Then
                        cmd.ReleaseObjects()
                    End If

                    If value.Length > 0 Then
                        ' Walks from the entry next to the child up to entry 1. Each pass records
                        ' a criterion for the current value, then looks up that entry's row to get
                        ' the next parent's value.
                        For n As Integer = arrPath.Count - 2 To 1 Step -1
                            arrChildItem = arrPath(n)
                            ' Entry (5) is the field id, which GetFilterFieldName and
                            ' GetFilterFieldValue turn into the display name and display value.
                            strbFilter.Append(arrChildItem(5) + "|" + GetFilterFieldName(sEntity, CType(arrChildItem(5), String), sLangId, "") + "|")
                            strbFilter.Append(value + "|" + GetFilterFieldValue(value, CType(arrChildItem(5), String), "") + "|")
                            strbFilter.Append(arrChildItem(0) + "||")

                            str = "Select * From (" + arrChildItem(1) + ") t Where " + arrChildItem(2) + "=?"

                            'create DBParmater and assign values
                            listParam = New ArrayList
                            If arrChildItem(3) = "GUID" Then
                                listParam.Add(New CPDBParameter("@" + arrChildItem(2), DbType.Guid, CpUtil.GetGUID(value)))
                            Else
                                listParam.Add(New CPDBParameter("@" + arrChildItem(2), DbType.String, value))
                            End If
                            dr = cmd.ExecuteReader(str, listParam, CommandType.Text, CommandBehavior.CloseConnection, 0)
                            If dr.Read Then
                                value = dr.Item(2).ToString
                            End If
                            dr.Close()
                            dr.Dispose()
                        Next n

                        'Once we get information here, 
                        'we may or may not need to add the 1st element(business unit or assignment group concept) back to the filter list
                        'So we need to then determine
                        If mIsWOBOMsPartial = False Then
                            ' Entry 0 only gets a criterion when GetFilterPath returned False, and
                            ' it uses the value found by the last lookup in the loop.
                            arrChildItem = arrPath(0)

                            strbFilter.Append(arrChildItem(5) + "|" + GetFilterFieldName(sEntity, CType(arrChildItem(5), String), sLangId, "") + "|")
                            strbFilter.Append(value + "|" + GetFilterFieldValue(value, CType(arrChildItem(5), String), "") + "|")
                            strbFilter.Append(arrChildItem(0) + "||")
                        End If
                    End If
                End If

                returnList = strbFilter.ToString
                If returnList.Length > 0 Then
                    ' Drops the trailing "||" left after the last appended criterion.
                    Return Left(returnList, returnList.Length - 2)
                Else
                    Return ""
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                'release idatareader
                If dr IsNot Nothing Then
                    dr.Close()
                    dr.Dispose()
                End If
                'release dbaccess
                If cmd IsNot Nothing Then
                    cmd.ReleaseObjects()
                End If
            End Try
        End Function

#End Region

#Region "Shared functions"

        ''' <summary>
        ''' Lists the Id and Name of the definition's steps that are not marked deleted.
        ''' </summary>
        Private Function WFGetStateList(ByVal strStateDefID As String) As DataSet
            Dim cmd As DBAccess = New DBAccess()
            Dim listParam As ArrayList = New ArrayList
            Dim ds As DataSet = New DataSet()
            Dim sb As StringBuilder = New StringBuilder()

            Try
                sb.Append("select StateStepId, Name from WorkflowStateStep ")
                sb.Append("where Deleted=0 and workflowstateDefinitionID=?")

                listParam.Add(New CPDBParameter("@sdid", DbType.Guid, CpUtil.GetGUID(strStateDefID)))
                ds = cmd.ExecuteDataSet(sb.ToString, listParam, CommandType.Text, MissingSchemaAction.Add, 0)
                ' Returns a copy because the Finally block disposes ds before the caller could use
                ' it.
                Return ds.Copy

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                If ds IsNot Nothing Then ds.Dispose()
                If cmd IsNot Nothing Then cmd.ReleaseObjects()
            End Try
        End Function

        ''' <summary>
        ''' Adds the count of the definition's non-deleted steps to the count of non-deleted
        ''' transitions leaving those steps; for example, 4 steps and 5 transitions give 9.
        ''' </summary>
        Private Function WFGetLayoutElmentNum(ByVal strStateDefID As String) As Integer
            Dim cmd As DBAccess = New DBAccess()
            Dim listParam As ArrayList = New ArrayList
            Dim sb As StringBuilder = New StringBuilder()
            Dim dr As IDataReader = Nothing
            Dim result As Integer = 0

            Try
                sb.Append("select count(1) from WorkflowStateStep ")
                sb.Append("where Deleted=0 and workflowstateDefinitionID=? ")
                ' UNION ALL keeps both count rows; plain UNION would merge them into a single row
                ' when the two counts are equal, and the second Read would then add nothing.
                sb.Append("union all ")
                sb.Append("Select count(1) ")
                sb.Append("FROM WorkflowStateTransition wst  WITH (NOLOCK) JOIN ")
                sb.Append("WorkflowStateStep wss  WITH (NOLOCK) ")
                sb.Append("ON wss.StateStepId=wst.FromStateId and wst.Deleted=0 and wss.Deleted=0 ")
                sb.Append("and wss.WorkflowStateDefinitionId=?")

                listParam.Add(New CPDBParameter("@sdid", DbType.Guid, CpUtil.GetGUID(strStateDefID)))
                ' The same id is added twice because the query has two positional placeholders,
                ' one in each half of the union.
                listParam.Add(New CPDBParameter("@sdid2", DbType.Guid, CpUtil.GetGUID(strStateDefID)))
                dr = cmd.ExecuteReader(sb.ToString, listParam, CommandType.Text, CommandBehavior.CloseConnection, 0)
                If dr.Read Then
                    ' The first row is the step count and the second row is the transition count,
                    ' in the order of the union.
                    result = result + CInt(dr.Item(0))
                End If
                If dr.Read Then
                    result = result + CInt(dr.Item(0))
                End If
                dr.Close()
                dr.Dispose()
                Return result
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                'release idatareader
                If dr IsNot Nothing Then
                    dr.Close()
                    dr.Dispose()
                End If
                'release dbaccess
                If cmd IsNot Nothing Then
                    cmd.ReleaseObjects()
                End If
            End Try
        End Function

#End Region

    End Class
End Namespace
