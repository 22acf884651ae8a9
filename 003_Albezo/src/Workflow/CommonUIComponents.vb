' Builds the data behind drop-down lists from SQL queries, and inserts or removes items in
' existing web DropDownList controls. A caller fills the nested DropDownList structure with a
' query, optional parameters and column names. The default property GetComboBoxList turns that
' into a two-column DataView that starts with a FirstElement row. GetDataSet returns the raw query
' result instead. Both helpers create one DBAccess per call, build a CPDBParameter list from the
' structure and release the DBAccess in Finally, so no connection state outlives a call. Inside
' the class the name DropDownList means the structure, which is why the web control type is
' written out in full further down.
Option Explicit On
Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Text
Imports System.Guid
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports System.Web.UI.WebControls

Namespace Workflow
    ''' <summary>
    ''' This class is used to populate various UI components like drop down list
    ''' </summary>
    Public Class CommonUIComponents

        ''' <summary>
        ''' Creates a Dropdownlist with the given parameters.
        ''' </summary>
        ''' <param name="structDropDownList">structDropDownList.Query is the SQL query to be used to fetch the dropdown list values, 
        ''' structDropDownList.Parameter is the dynamic parameter for the SQL query (if any) e.g. @CalendarTypeId, 
        ''' structDropDownList.ParameterValue is the dynamic parameter value (if any) e.g. calendar type id value, 
        ''' structDropDownList.DataTextField is the SQL table column name which is used as Text in dropdown list when populated and
        ''' structDropDownList.FirstElement is the first element in the dropdown list mostly being a keyword like "All" or "None"</param>
        ''' <returns>Returns a DataView containing the values to be 
        ''' rendered in a Dropdownlist.</returns>
        Public Structure DropDownList
            ''' <summary>
            ''' Query always runs as CommandType.Text. Parameter is read only by
            ''' GetComboBoxListHelper: there an empty Parameter means the query takes no parameters,
            ''' and in the single-parameter branch it gets an "@" prefix.
            ''' </summary>
            Dim Query, Parameter As String
            ''' <summary>
            ''' ParameterList, ParameterValueList and ParameterDataTypeList are parallel lists
            ''' walked by the same index, so each list needs at least ParameterList.Count items.
            ''' </summary>
            Dim ParameterList As ArrayList
            Dim ParameterValue As String
            Dim ParameterValueList As ArrayList
            ''' <summary>
            ''' Decides only between Guid and String for the comma-separated ParameterValue and the
            ''' single-parameter branch; any value other than Guid is sent as String.
            ''' </summary>
            Dim ParameterDataType As System.Data.DbType
            Dim ParameterDataTypeList As ArrayList
            Dim FirstElement, DataTextField, DataValueField As String
            Dim Count As Integer
            ''' <summary>
            ''' When True, ParameterValue is treated as a comma-separated list instead of a single
            ''' value or the parallel lists.
            ''' </summary>
            Dim IsParameterList As Boolean
        End Structure

        ''' <summary>
        ''' Because this is the default property, a caller can write instance(struct) to get a
        ''' DataView, typed here as ICollection so it can be bound directly as a list source.
        ''' </summary>
        Default Public ReadOnly Property GetComboBoxList(ByVal structDropDownList As DropDownList) As ICollection
            Get
                Return (GetComboBoxListHelper(structDropDownList))
            End Get
        End Property

        Public ReadOnly Property GetDataSet(ByVal structDropDownList As DropDownList) As DataSet
            Get
                Return (GetDataSetHelper(structDropDownList))
            End Get
        End Property


        ''' <summary>
        ''' Picks one of three parameter paths: no ParameterList entries sends the query alone,
        ''' IsParameterList splits ParameterValue on commas, and otherwise the parallel lists are
        ''' read entry by entry.
        ''' </summary>
        Private Function GetDataSetHelper(ByVal structDropDownList As DropDownList) As DataSet

            Dim i As Integer
            Dim oDSPopulateList As New DataSet
            Dim oDBAccess As DBAccess = Nothing
            Dim alParameterList As New ArrayList
            Dim strSQLStatement As String = String.Empty

            Try
                oDBAccess = New DBAccess()

                If structDropDownList.Query.Length > 0 Then

                    ' ParameterList is read even for parameterless queries, so the caller must
                    ' assign it (an empty ArrayList is enough); the structure's default Nothing
                    ' would throw here.
                    If structDropDownList.ParameterList.Count = 0 Then

                        strSQLStatement = structDropDownList.Query

                    ElseIf structDropDownList.IsParameterList Then

                        strSQLStatement = structDropDownList.Query

                        If structDropDownList.ParameterDataType = DbType.Guid Then

                            ' The whole comma-separated ParameterValue goes to
                            ' CPProviderFactory.AppendParameters with ',' as separator, and that
                            ' call builds the parameter list.
                            alParameterList = CPProviderFactory.AppendParameters(structDropDownList.ParameterValue, DbType.Guid, ","c, "")

                        Else

                            alParameterList = CPProviderFactory.AppendParameters(structDropDownList.ParameterValue, DbType.String, ","c, "")

                        End If

                    Else

                        strSQLStatement = structDropDownList.Query

                        For i = 0 To structDropDownList.ParameterList.Count - 1

                            ' The list items are boxed in an ArrayList; these comparisons compile
                            ' only because Option Strict is not switched on in this file. Guid
                            ' values are parsed from text by Utility.GetGUID and String values are
                            ' converted with ToString. Boolean and Int32 values are passed as
                            ' stored, and every other type is sent as DbType.Object. Example: type
                            ' Int32 with value 5 gives CPDBParameter(name, Int32, 5).
                            If (structDropDownList.ParameterDataTypeList(i) = DbType.Guid) Then
                                alParameterList.Add(New CPDBParameter(structDropDownList.ParameterList(i).ToString, DbType.Guid, Utility.GetGUID(structDropDownList.ParameterValueList(i).ToString)))
                            ElseIf (structDropDownList.ParameterDataTypeList(i) = DbType.String) Then
                                alParameterList.Add(New CPDBParameter(structDropDownList.ParameterList(i).ToString, DbType.String, structDropDownList.ParameterValueList(i).ToString))
                            ElseIf (structDropDownList.ParameterDataTypeList(i) = DbType.Boolean) Then
                                alParameterList.Add(New CPDBParameter(structDropDownList.ParameterList(i).ToString, DbType.Boolean, structDropDownList.ParameterValueList(i)))
                            ElseIf (structDropDownList.ParameterDataTypeList(i) = DbType.Int32) Then
                                alParameterList.Add(New CPDBParameter(structDropDownList.ParameterList(i).ToString, DbType.Int32, structDropDownList.ParameterValueList(i)))
                            Else
                                alParameterList.Add(New CPDBParameter(structDropDownList.ParameterList(i).ToString, DbType.Object, structDropDownList.ParameterValueList(i)))
                            End If

                        Next

                    End If

                End If

                ' MissingSchemaAction.Add lets the returned DataSet take its columns from whatever
                ' the query selects.
                oDSPopulateList = oDBAccess.ExecuteDataSet(strSQLStatement, alParameterList, CommandType.Text, MissingSchemaAction.Add, 0)

            Catch e As Exception
                ' Any failure reaches callers as a plain Exception with the original message,
                ' whatever type the first exception had.
                Throw New Exception(e.Message, e.InnerException)
            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try

            ' The copy is returned after the DBAccess has been released in Finally.
            Return oDSPopulateList.Copy

        End Function

        ''' <summary>
        ''' The query must select the value column first and the text column second. Those go into a
        ''' table whose columns are named DataValueField then DataTextField, after a leading
        ''' FirstElement row. If Query is empty, the returned view has no columns and no rows.
        ''' </summary>
        Private Function GetComboBoxListHelper(ByVal structDropDownList As DropDownList) As ICollection

            Dim dr As IDataReader = Nothing
            Dim oDTPopulateList As New DataTable
            Dim oDRPopulateList As DataRow
            Dim i As Integer = 0
            Dim oDBAccess As DBAccess = Nothing
            Dim alParameterList As New ArrayList
            Dim strSQLStatement As String = String.Empty

            Try
                oDBAccess = New DBAccess()

                If structDropDownList.Query.Length > 0 Then

                    oDTPopulateList.Columns.Add(New DataColumn(structDropDownList.DataValueField, GetType(String)))
                    oDTPopulateList.Columns.Add(New DataColumn(structDropDownList.DataTextField, GetType(String)))

                    ' Here it is Parameter, not ParameterList, that decides the parameterless
                    ' path, so Parameter must not be Nothing.
                    If structDropDownList.Parameter.Length = 0 Then

                        strSQLStatement = structDropDownList.Query

                    ElseIf structDropDownList.IsParameterList Then
                        'Use param value
                        If structDropDownList.ParameterValue.Length > 0 Then

                            ' A non-empty ParameterValue takes priority and is split on commas. An
                            ' empty one falls through to the parallel lists below.
                            strSQLStatement = structDropDownList.Query

                            If structDropDownList.ParameterDataType = DbType.Guid Then

                                alParameterList = CPProviderFactory.AppendParameters(structDropDownList.ParameterValue, DbType.Guid, ","c, "")

                            Else

                                alParameterList = CPProviderFactory.AppendParameters(structDropDownList.ParameterValue, DbType.String, ","c, "")

                            End If

                        Else 'Use param value List
                            strSQLStatement = structDropDownList.Query

                            ' This uses the same per-type mapping as GetDataSetHelper, so a change
                            ' to one should be made in both.
                            For i = 0 To structDropDownList.ParameterList.Count - 1

                                If (structDropDownList.ParameterDataTypeList(i) = DbType.Guid) Then
                                    alParameterList.Add(New CPDBParameter(structDropDownList.ParameterList(i).ToString, DbType.Guid, Utility.GetGUID(structDropDownList.ParameterValueList(i).ToString)))
                                ElseIf (structDropDownList.ParameterDataTypeList(i) = DbType.String) Then
                                    alParameterList.Add(New CPDBParameter(structDropDownList.ParameterList(i).ToString, DbType.String, structDropDownList.ParameterValueList(i).ToString))
                                ElseIf (structDropDownList.ParameterDataTypeList(i) = DbType.Boolean) Then
                                    alParameterList.Add(New CPDBParameter(structDropDownList.ParameterList(i).ToString, DbType.Boolean, structDropDownList.ParameterValueList(i)))
                                ElseIf (structDropDownList.ParameterDataTypeList(i) = DbType.Int32) Then
                                    alParameterList.Add(New CPDBParameter(structDropDownList.ParameterList(i).ToString, DbType.Int32, structDropDownList.ParameterValueList(i)))
                                Else
                                    alParameterList.Add(New CPDBParameter(structDropDownList.ParameterList(i).ToString, DbType.Object, structDropDownList.ParameterValueList(i)))
                                End If

                            Next

                        End If
                    Else
                        ' A single named parameter gets its "@" added here, so Parameter
                        ' "CalendarTypeId" becomes "@CalendarTypeId".
                        strSQLStatement = structDropDownList.Query
                        If structDropDownList.ParameterDataType = DbType.Guid Then
                            alParameterList.Add(New CPDBParameter("@" & structDropDownList.Parameter, DbType.Guid, Utility.GetGUID(structDropDownList.ParameterValue)))
                        Else
                            alParameterList.Add(New CPDBParameter("@" & structDropDownList.Parameter, DbType.String, structDropDownList.ParameterValue))
                        End If

                    End If

                    ' CloseConnection ties the connection to the reader, so closing the reader in
                    ' Finally also closes the connection.
                    dr = oDBAccess.ExecuteReader(strSQLStatement, alParameterList, CommandType.Text, CommandBehavior.CloseConnection, 0)

                    ' The placeholder row holds an empty value and the FirstElement text, such as
                    ' "All", so it sits at index 0 ahead of the data rows.
                    oDRPopulateList = oDTPopulateList.NewRow
                    oDRPopulateList.Item(0) = String.Empty
                    oDRPopulateList.Item(1) = structDropDownList.FirstElement
                    oDTPopulateList.Rows.Add(oDRPopulateList)

                    While dr.Read

                        oDRPopulateList = oDTPopulateList.NewRow
                        ' ToString turns GUID or numeric keys into strings to match the String
                        ' column. Column 1 must be a string type, because GetString is used on it.
                        oDRPopulateList.Item(0) = dr.GetValue(0).ToString
                        If Not dr.IsDBNull(1) Then
                            oDRPopulateList.Item(1) = dr.GetString(1)
                        Else
                            oDRPopulateList.Item(1) = String.Empty
                        End If
                        oDTPopulateList.Rows.Add(oDRPopulateList)

                    End While

                End If

            Catch e As Exception
                Throw New Exception(e.Message, e.InnerException)
            Finally
                ' The reader is closed and disposed before the DBAccess is released, which keeps
                ' the cleanup order fixed even after an exception.
                If Not dr Is Nothing Then
                    If Not dr.IsClosed Then
                        dr.Close()
                    End If
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If

            End Try

            ' A view is returned in every case that does not throw, including the empty table left
            ' when Query is empty.
            Return New DataView(oDTPopulateList)

        End Function
        ''' <summary>
        ''' The function extracts fields from a given string value (ie.: Accountid||Name||... etc) and returns an arraylist of tokens.
        ''' </summary>
        ''' <param name="sList">A list of strings to be extracted</param>
        ''' <param name="sSep">The separator where the string is to be broken.  Default value is "||"</param>
        ''' <returns>An arraylist of extracted tokens</returns>
        ''' <remarks>Mostly used to tokenize a string into multiple strings</remarks>
        Public Function ExtractField(ByVal sList As String, Optional ByVal sSep As String = "||") As ArrayList


            Dim al As New ArrayList
            Dim i As Integer = 0
            ' Split on "A||B||C" gives "A","B","C". Adjacent separators give empty tokens
            ' ("A||||B" gives "A","","B"), and an empty sList gives one empty token.
            Dim usList() As String = Split(sList, sSep)
            For i = 0 To usList.Length - 1
                al.Add(usList(i))
            Next i
            Return al
        End Function

        ''' <summary>
        ''' Remove item from DropDownList.
        ''' </summary>
        ''' <param name="cbDropDown">DropDownList from which item is to be removed.</param>
        ''' <param name="sElement">Item to be removed.</param>
        Public Sub RemoveItemFromDropDownList(ByVal cbDropDown As System.Web.UI.WebControls.DropDownList, ByVal sElement As String)

            Dim iMatch As Integer
            'If the element is empty do nothing.
            If sElement.Length > 0 Then
                ' The match is made on item Value against the trimmed element, and only the first
                ' match is removed. sElement must not be Nothing, because its Length is read
                ' first.
                iMatch = cbDropDown.Items.IndexOf(cbDropDown.Items.FindByValue(sElement.Trim))
                If (iMatch > -1) Then
                    cbDropDown.Items.RemoveAt(iMatch)
                End If
            End If


        End Sub

        ''' <summary>
        ''' Add Item to the DropDownList
        ''' </summary>
        ''' <param name="cbDropDown">DropDownList to which item is to be added</param>
        ''' <param name="sElement">Item to be added</param>
        Public Sub AddItemToDropDownList(ByVal cbDropDown As System.Web.UI.WebControls.DropDownList, ByVal sElement As String)
            Dim i As Integer = 0
            Dim iLast As Integer = cbDropDown.Items.Count - 1 'We presume that the combo box is sorted i.e. finding the first return is belonging to
            'the right tasklist
            Dim sTemp As String = String.Empty
            ' The loop starts at 1, so index 0 (usually the FirstElement row) never moves.
            ' Matching by item text ignores case. Trace for "Banana" in All, Apple, Cherry: at
            ' i=1, "Banana" is not before "Apple"; at i=2 (the last item), it is before "Cherry",
            ' so it is inserted at 2.
            For i = 1 To iLast
                ' At the last index the element goes either just before that item or after it at
                ' the end. No Exit For is needed, because the loop ends here anyway.
                If i = iLast Then
                    If String.Compare(sElement, cbDropDown.Items(i).ToString, True) < 0 Then
                        cbDropDown.Items.Insert(i, sElement)
                    Else
                        cbDropDown.Items.Add(sElement)
                    End If
                ElseIf (sTemp.Length = 0 OrElse String.Compare(sElement, sTemp, True) > 0) And String.Compare(sElement, cbDropDown.Items(i).ToString, True) < 0 Then
                    cbDropDown.Items.Insert(i, sElement)
                    'Add new element at this location.
                    Exit For
                End If
                sTemp = cbDropDown.Items(i).ToString
            Next
            ' With zero or one items the loop body never runs, so the element is simply appended.
            If iLast < 1 Then
                cbDropDown.Items.Add(sElement)
            End If
        End Sub
    End Class
End Namespace
