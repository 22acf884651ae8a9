Imports System.Collections
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Xml
Imports Albezo.CommonServices.Utility
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Enumerations
Imports Albezo.Controls.Search
Imports System.Text
Imports System.Web
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Extensions


Namespace CPTable
Partial Public Class Table
    Inherits Web.UI.WebControls.WebControl
    Implements IWebControl





    ''' <summary>
    ''' Builds a table control's settings from an XML definition and renders its data rows as HTML.
    ''' DeSerialize reads flags, URLs, SQL text and child lists (SQL parameters, row params,
    ''' columns, column groups and an optional cross-tab header) from the root element. Any SQL
    ''' parameter whose value is DBNull is dropped, and its "?" placeholder is rewritten to IS NULL.
    ''' ControlToHTML joins a head from CPTableUtility, a body read from either a data reader or a
    ''' dataset according to _iPassDataInforBy, an optional sum footer and a closing table tag. Both
    ''' body builders write the same row markup and stop after m_iRecordAmount rows when that value
    ''' is positive. getCPTableDataTypeBySqlType maps a SQL type name, ignoring case, to a column
    ''' data type and falls back to the string type for any name it does not list.
    ''' </summary>
    Shared Function getCPTableDataTypeBySqlType(ByVal SqlType As String) As Table.ColumnDataType
        Select Case SqlType.ToLower
            Case "uniqueidentifier"
                Return Table.ColumnDataType.ColumnTypeGuid
            Case "datetime", "smalldatetime"
                Return Table.ColumnDataType.ColumnTypeDateTime
            Case "boolean", "bit"
                Return Table.ColumnDataType.ColumnTypeBoolean
            Case "int"
                Return Table.ColumnDataType.ColumnTypeInt32
            Case "smallint", "tinyint"
                Return Table.ColumnDataType.ColumnTypeInt16
            Case "money", "numeric", "decimal", "smallmoney"
                Return Table.ColumnDataType.ColumnTypeDecimal
            Case "float", "double", "real"
                Return Table.ColumnDataType.ColumnTypeDouble
            Case "bigint"
                Return Table.ColumnDataType.ColumnTypeInt64
            Case Else
                Return Table.ColumnDataType.ColumnTypeString
        End Select
    End Function



#Region " public DeSerialize - Load xml file to create table object "
    ''' <summary>
    ''' Elements read with SelectSingleNode(...).InnerText or passed straight to
    ''' GetXmlNodeBooleanValue are required, because a missing node makes InnerText throw
    ''' NullReferenceException. Only AllowColumnHeaderGroup, sqlParameters, rowParams, columns,
    ''' ColumnGroups and CrossTabTable are checked for Nothing first. Child items are added in
    ''' document order, so their positions follow the XML.
    ''' </summary>
    Public Sub DeSerialize(ByRef oXml As XmlDocument)
        Dim oEle As XmlElement
        Dim oCols, oRowParams As XmlNodeList
        Dim oCpSqlParam As CPTSqlParameter
        Dim oSqlParam As CrossTabTableHeader.SqlParameter

        Dim oColumn As Column
        Dim oColumnGroup As ColumnGroup
        Dim oRowParam As RowParam
        Dim iCurIndex As Int16

        Dim bInvalidParameter As Boolean = False
        Dim sInvalidParamIndex As String = ","
        Dim arrSplittedKeyWord As String()
        Dim sFinalSql As String = String.Empty

        oEle = oXml.DocumentElement

        m_bSkipConvertPath = True

        _bLoadingSubTable = True
        _bHighlightRow = GetXmlNodeBooleanValue(CType(oEle.SelectSingleNode("HighlightRow"), XmlElement))

        _iHeadType = CType(GetXmlNodeEnumValue(_iHeadType, CType(oEle.SelectSingleNode("HeadType"), XmlElement)), TableHeadType)

        _bAllowChart = GetXmlNodeBooleanValue(CType(oEle.SelectSingleNode("AllowChart"), XmlElement))

        Me.m_bAllowExportToExcel = GetXmlNodeBooleanValue(CType(oEle.SelectSingleNode("AllowExportToExcel"), XmlElement))

        _sChartURL = oEle.SelectSingleNode("ChartURL").InnerText
        _sPlusIconURL = oEle.SelectSingleNode("PlusIconURL").InnerText
        _sMinusIconURL = oEle.SelectSingleNode("MinusIconURL").InnerText

        _bAllowSumLine = GetXmlNodeBooleanValue(CType(oEle.SelectSingleNode("AllowSumLine"), XmlElement))

        _iColumnWidthUnit = CType(GetXmlNodeEnumValue(_iColumnWidthUnit, CType(oEle.SelectSingleNode("ColumnWidthUnit"), XmlElement)), ColumnWidthUnitType)

        _bDisplayTitle = GetXmlNodeBooleanValue(CType(oEle.SelectSingleNode("DisplayTitle"), XmlElement))

        _bColumnSortable = GetXmlNodeBooleanValue(CType(oEle.SelectSingleNode("ColumnSortable"), XmlElement))
        _bColumnResizable = GetXmlNodeBooleanValue(CType(oEle.SelectSingleNode("ColumnResizable"), XmlElement))
        _bColumnReorderable = GetXmlNodeBooleanValue(CType(oEle.SelectSingleNode("ColumnReorderable"), XmlElement))

        m_sTableTitle = oEle.SelectSingleNode("TableTitle").InnerText

        m_sTableAction = oEle.SelectSingleNode("TableAction").InnerText

        ' The element text is converted to Boolean implicitly, so "True" or "False" is accepted
        ' and any other text throws InvalidCastException.
        m_bDisplayRightMenu = oEle.SelectSingleNode("DisplayRightMenu").InnerText

        m_sControlId = oEle.SelectSingleNode("ControlId").InnerText

        m_sMouseOverStyle = CType(GetXmlNodeEnumValue(m_sMouseOverStyle, CType(oEle.SelectSingleNode("MouseOverStyle"), XmlElement)), CPTableMouseOverStyle)

        _sParentId = oEle.SelectSingleNode("ParentId").InnerText
        _bEnableSubTable = GetXmlNodeBooleanValue(CType(oEle.SelectSingleNode("EnableSubTable"), XmlElement))
        _bDisplayHeader = GetXmlNodeBooleanValue(CType(oEle.SelectSingleNode("DisplayHeader"), XmlElement))
        _bDifferentSubTableForEachRow = GetXmlNodeBooleanValue(CType(oEle.SelectSingleNode("DifferentSubTableForEachRow"), XmlElement))
        ' The spacing is normalized so the later "=IS NULL" to " IS NULL" replacement can match.
        ' For example "a = ?" becomes "a =?". Only the single-space form is collapsed.
        _sSQL = oEle.SelectSingleNode("SQL").InnerText.Replace("= ?", "=?")

        If Not oEle.SelectSingleNode("AllowColumnHeaderGroup") Is Nothing Then
            _bAllowColumnHeaderGroup = GetXmlNodeBooleanValue(CType(oEle.SelectSingleNode("AllowColumnHeaderGroup"), XmlElement))
        End If

        If Not oEle.SelectSingleNode("sqlParameters") Is Nothing Then
            oRowParams = oEle.SelectSingleNode("sqlParameters").SelectNodes("SqlParameter")

            ' Each DBNull parameter index is stored in a comma-wrapped list such as ",1,3,".
            ' Searching for ",1," therefore cannot match inside ",11,". Parameters that have a
            ' value are added in node order.
            For iCurIndex = 0 To oRowParams.Count - 1
                oCpSqlParam = CPTSqlParameter.DeSerialize(CType(oRowParams(iCurIndex), XmlElement))
                If oCpSqlParam.ParamValue.Equals(DBNull.Value) Then
                    bInvalidParameter = True
                    sInvalidParamIndex = sInvalidParamIndex & iCurIndex.ToString & ","
                Else
                    AddSqlParameter(oCpSqlParam)
                End If
            Next
        End If

        'build the sql if there exists invalid parameter
        If bInvalidParameter Then
            ' Splitting on "?" gives one piece more than there are placeholders, and placeholder i
            ' sits between piece i and piece i+1. Example: "WHERE a=? AND b=?" with parameter 0
            ' null splits to ["WHERE a=", " AND b=", ""]. It is rebuilt as "WHERE a=IS NULL AND
            ' b=?" and then becomes "WHERE a IS NULL AND b=?". This relies on the SQL holding no
            ' literal "?" and on placeholder order matching the order of the parameter nodes.
            arrSplittedKeyWord = _sSQL.Split("?"c)

            _sSQL = arrSplittedKeyWord(0)

            For iCurIndex = 0 To arrSplittedKeyWord.Length - 2
                If sInvalidParamIndex.IndexOf("," & iCurIndex.ToString & ",") > -1 Then
                    _sSQL &= "IS NULL" & arrSplittedKeyWord(iCurIndex + 1)
                Else
                    _sSQL &= "?" & arrSplittedKeyWord(iCurIndex + 1)
                End If
            Next
            _sSQL = _sSQL.Replace("=IS NULL", " IS NULL")
        End If

        ' Row params, columns and column groups each go through their own Add method, so ordering
        ' and keying follow those methods.
        If Not oEle.SelectSingleNode("rowParams") Is Nothing Then
            oRowParams = oEle.SelectSingleNode("rowParams").SelectNodes("RowParam")

            For iCurIndex = 0 To oRowParams.Count - 1
                oRowParam = RowParam.DeSerialize(CType(oRowParams(iCurIndex), XmlElement))

                AddRowParam(oRowParam)
            Next
        End If

        If Not oEle.SelectSingleNode("columns") Is Nothing Then
            oCols = oEle.SelectSingleNode("columns").SelectNodes("column")

            For iCurIndex = 0 To oCols.Count - 1
                oColumn = Column.DeSerialize(CType(oCols(iCurIndex), XmlElement))

                AddColumnParam(oColumn)
            Next
        End If

        If Not oEle.SelectSingleNode("ColumnGroups") Is Nothing Then
            oCols = oEle.SelectSingleNode("ColumnGroups").SelectNodes("ColumnGroup")

            For iCurIndex = 0 To oCols.Count - 1
                oColumnGroup = ColumnGroup.DeSerialize(CType(oCols(iCurIndex), XmlElement))
                AddColumnGroup(oColumnGroup)
            Next
        End If

        If Not oEle.SelectSingleNode("CrossTabTable") Is Nothing Then
            CrossTabTable = GetXmlNodeBooleanValue(CType(oEle.SelectSingleNode("CrossTabTable"), XmlElement))
        End If

        If _bCrossTabTable Then
            ' With cross-tab on, the CrossTabTableHeader and CrossTabTableParentHeader elements
            ' must exist. The header is built from them before its data parameters are loaded.
            CrossTabTableheader = CPTable.CrossTabTableHeader.DeSerialize(CType(oEle.SelectSingleNode("CrossTabTableHeader"), XmlElement), New Column)
            _oCrossTabTableheader.SetCrossTabParentHeaderXML(CType(oEle.SelectSingleNode("CrossTabTableParentHeader"), XmlElement), New Column, New ColumnGroup)
            _oCrossTabTableheader.LoadingSubTable = True

            If Not oEle.SelectSingleNode("sqlParameters") Is Nothing Then
                ' XPath names are case-sensitive, so this selects only elements named exactly
                ' SQLParameter, not the SqlParameter elements read earlier.
                oCols = oEle.SelectSingleNode("sqlParameters").SelectNodes("SQLParameter")
                bInvalidParameter = False
                sInvalidParamIndex = ","
                ' Null indexes are shifted by the header's existing data-parameter count because
                ' the first placeholders in DataSQL belong to those parameters. Example: with 2
                ' existing parameters and node 1 null, index 3 is recorded, so the fourth "?"
                ' becomes IS NULL.
                Dim iParamAmountInTab1 As Integer = _oCrossTabTableheader.DataSqlParameterAmount
                For iCurIndex = 0 To oCols.Count - 1
                    oSqlParam = CPTable.CrossTabTableHeader.SqlParameter.DeSerialize(CType(oCols(iCurIndex), XmlElement))
                    If oSqlParam.Value.Equals(DBNull.Value) Then
                        bInvalidParameter = True
                        sInvalidParamIndex &= (iCurIndex + iParamAmountInTab1).ToString & ","
                    Else
                        _oCrossTabTableheader.AddDataSqlParameter(oSqlParam.Name, oSqlParam.Type, oSqlParam.Value)
                    End If
                Next

                'build the sql if there exists invalid parameter
                If bInvalidParameter Then
                    ' This applies the same placeholder rewrite as above, but to the header's
                    ' DataSQL, and writes the result back to the header.
                    sFinalSql = _oCrossTabTableheader.DataSQL
                    arrSplittedKeyWord = sFinalSql.Split("?"c)

                    sFinalSql = arrSplittedKeyWord(0)

                    For iCurIndex = 0 To arrSplittedKeyWord.Length - 2
                        If sInvalidParamIndex.IndexOf("," & iCurIndex.ToString & ",") > -1 Then
                            sFinalSql &= "IS NULL" & arrSplittedKeyWord(iCurIndex + 1)
                        Else
                            sFinalSql &= "?" & arrSplittedKeyWord(iCurIndex + 1)
                        End If
                    Next
                    _oCrossTabTableheader.DataSQL = sFinalSql.Replace("=IS NULL", " IS NULL")
                End If
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Order and the dictionary key both take the count before the add, so groups are numbered 0,
    ''' 1, 2 in the order they are added.
    ''' </summary>
    Public Sub AddColumnGroup(ByRef cg As ColumnGroup)
        cg.Order = CShort(ColumnGroups.Count)
        ColumnGroups.Add(CShort(ColumnGroups.Count), cg)
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

#Region " private ControlToHTML "
    ''' <summary>
    ''' The head string comes first, then the body, then the optional footer, then "&lt;/table&gt;".
    ''' If _iPassDataInforBy matches neither data mode, no body is written between head and footer.
    ''' </summary>
    Private Function ControlToHTML() As String
        Dim strHTML As New StringBuilder

        strHTML.Append(CPTableUtility.CreateTableHead(m_sHttpAcceptLanguage, Me.m_sJsSortBehavior, m_sControlId, Me._iColumnWidthUnit, _bEnableSubTable, _bDifferentSubTableForEachRow, _bAllowColumnHeaderGroup, _bAllowChart, Me.m_bAllowExportToExcel, m_sExportAppPath, Me.m_sCPTableCssPath, Me.m_sBlankPage, _bColumnSortable, _bColumnResizable, _bColumnReorderable, _bAllowSumLine, _sChartURL, _sPlusIconURL, _sMinusIconURL, m_bShowSubtableHeader, Me._iHeadType, Me._ocheckedIds, ColumnGroups, Me.Columns, m_sTotalWidth))

        If _iPassDataInforBy = PassDataInfor.ByDataReader Then
            strHTML.Append(CreateTableBody)
        ElseIf _iPassDataInforBy = PassDataInfor.ByDataSet Then
            strHTML.Append(CreateTableBodyByDataset)
        End If

        If _bAllowSumLine Then
            strHTML.Append(CPTableUtility.CreateTableFoot(Me._bEnableSubTable, Me.Columns))
        End If
        strHTML.Append("</table>")

        Return strHTML.ToString
    End Function
#End Region


#Region " private CreateTableBody - Pass data to Table Object by DataReader "
    ''' <summary>
    ''' The SqlClient provider runs _sSQL with a copy of _oSqlParameter in list order.
    ''' CommandBehavior.CloseConnection means closing the reader in Finally also closes the
    ''' connection. The two timestamps bracket only query execution, not HTML building.
    ''' </summary>
    Private Function CreateTableBody() As String
        Dim oDBAccess As DBAccess = Nothing
        Dim aDBParameters As New ArrayList
        Dim drTableInfor As IDataReader = Nothing
        Dim iMainIndex As Integer
        Dim iSubIndex As Int16
        Dim strTbody As New System.Text.StringBuilder
        Dim strAppendixCSSClass As String = String.Empty
        Dim oCPSqlParam As CPTSqlParameter
        Dim recordCounter As Integer = 0
        Try
            oDBAccess = New DBAccess(Me._sConnectionString, "SqlClient")

            ' Parameter order must match the order of the "?" placeholders left in _sSQL after
            ' DeSerialize.
            If _oSqlParameter.Count > 0 Then
                For iSubIndex = 0 To _oSqlParameter.Count - 1 'set parameter
                    oCPSqlParam = CType(_oSqlParameter(iSubIndex), CPTSqlParameter)
                    aDBParameters.Add(New CPDBParameter(oCPSqlParam.ParamName, oCPSqlParam.ParamType, oCPSqlParam.ParamValue))
                Next
            End If
            m_EQ_TimeStamp = Now()
            drTableInfor = oDBAccess.ExecuteReader(Me._sSQL, aDBParameters, m_iSqlType, CommandBehavior.CloseConnection, 0)
            m_GH_TimeStamp = Now()
            'get table haeder infor
            strTbody.Append("<tbody id='")
            strTbody.Append(m_sControlId)
            strTbody.Append("_CPTableBody' ")
            strTbody.Append(" ondblclick='_CPTable_OnDoubleclick(""")
            strTbody.Append(m_sControlId)
            strTbody.Append(""")'")
            strTbody.Append(">")
            iMainIndex = 0
            Do While (drTableInfor.Read())
                ' Row ids are zero-based, for example "grid1_tr_0" then "grid1_tr_1". The counter
                ' goes up before the row is finished, so each id is unique within one render.
                strTbody.Append("<tr cptype=''")
                strTbody.Append(" id=""")
                strTbody.Append(m_sControlId)
                strTbody.Append("_tr_")
                strTbody.Append(iMainIndex.ToString)
                strTbody.Append("""")
                iMainIndex = iMainIndex + 1

                If _bHighlightRow Then
                    strTbody.Append(" onmouseover='this.style.color=""#f90""' onmouseout='this.style.color=""#000000""' ")
                End If

                ' The sub-query result is appended before the closing ">", so it becomes part of
                ' the row's start tag. False marks the source as a data reader.
                If Me._bHasSubQuery Then
                    strTbody.Append(CPTableUtility.GetSubQueryResult(Me._sConnectionString, Me._sSubSQL, Me._sSubQueryParamName, Me._iSubQueryPidPos, Me._sSubQueryRowParamDelimiter, Me._sSubQueryRowParamName, drTableInfor, False))
                End If

                ' Each row param is written into the start tag from the current reader record.
                For iSubIndex = 0 To RowParams.Count - 1
                    strTbody.Append(CPTableUtility.ConvertParamDataToAttibute(iSubIndex, drTableInfor, strAppendixCSSClass, False, RowParams))
                Next

                strTbody.Append(">")
                ' The expander cell gets width 1% only while the header is hidden and
                ' _bSetWidthDone is false. That flag is set after the first row, so only the first
                ' row of this reader pass carries the width, and because it is a field it stays
                ' set afterwards.
                If _bEnableSubTable Then
                    strTbody.Append("<td class='rUL'")
                    If Not _bDisplayHeader And Not _bSetWidthDone Then
                        strTbody.Append(" width='1%' ")
                    End If
                    strTbody.Append("><image board='0' width='9' height='9' cptype='subtable' style='cursor:hand' src='")
                    strTbody.Append(_sPlusIconURL)
                    strTbody.Append("'></td>")
                End If
                ' One cell is written per column. The row-param count goes along with the column
                ' index.
                For iSubIndex = 0 To Columns.Count - 1
                    strTbody.Append(ConvertColumnDataToString(CType(RowParams.Count, Short), iSubIndex, drTableInfor, strAppendixCSSClass, False, Nothing))
                Next

                strTbody.Append("</tr>")
                If Not _bDisplayHeader And Not _bSetWidthDone Then
                    _bSetWidthDone = True
                End If
                ' A zero or negative m_iRecordAmount means no limit. With 10, the loop exits right
                ' after the tenth row, and the remaining reader rows are discarded when the reader
                ' closes.
                If m_iRecordAmount > 0 Then
                    recordCounter += 1
                    If recordCounter >= m_iRecordAmount Then
                        Exit Do
                    End If
                End If
            Loop

            strTbody.Append("</tbody>")

        Catch e As Exception
            ' The rethrow keeps the message and the original inner exception, but not the original
            ' exception's type or stack trace.
            Throw New Exception(e.Message, e.InnerException)
        Finally
            ' The reader and the database access object are released on both the success and the
            ' failure paths.
            If Not drTableInfor Is Nothing Then
                drTableInfor.Close()
                drTableInfor.Dispose()
                drTableInfor = Nothing
            End If

            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
            aDBParameters = Nothing
        End Try
        Return strTbody.ToString()
    End Function
#End Region


#Region " private CreateTableBodyByDataset - Pass data to Table Obect by DataSet "
    ''' <summary>
    ''' This version uses no query of its own. Rows come from _oDatasetInfor.Tables(0), and a second
    ''' table is used only when the dataset holds exactly two tables. In that case control row i is
    ''' paired with main row i, so the control table needs at least as many rows as the main table
    ''' or Rows(iRow) throws. Unlike the reader version, _bSetWidthDone is not set here.
    ''' </summary>
    Private Function CreateTableBodyByDataset() As String
        Dim iMainIndex As Integer
        Dim iSubIndex As Int16
        Dim iRow As Integer
        Dim strTbody As New System.Text.StringBuilder
        Dim strAppendixCSSClass As String = String.Empty
        Dim dataTableMain As DataTable
        Dim dataTableCtrl As DataTable = Nothing
        Dim drMain As DataRow = Nothing
        Dim drCtrl As DataRow = Nothing
        Dim recordCounter As Integer = 0

        ' The dataset must contain at least one table, or this indexer throws.
        dataTableMain = _oDatasetInfor.Tables(0)
        If _oDatasetInfor.Tables.Count = 2 Then
            dataTableCtrl = _oDatasetInfor.Tables(1)
        End If

        'get table haeder infor
        strTbody.Append("<tbody id='")
        strTbody.Append(m_sControlId)
        strTbody.Append("_CPTableBody' ")
        strTbody.Append(" ondblclick='_CPTable_OnDoubleclick(""")
        strTbody.Append(m_sControlId)
        strTbody.Append(""")'")
        strTbody.Append(">")
        iMainIndex = 0


        ' iMainIndex stays equal to iRow, so row ids match the reader version: controlId_tr_0,
        ' controlId_tr_1 and so on.
        For iRow = 0 To dataTableMain.Rows.Count - 1
            drMain = dataTableMain.Rows(iRow)
            If Not dataTableCtrl Is Nothing Then
                drCtrl = dataTableCtrl.Rows(iRow)
            End If
            strTbody.Append("<tr cptype=''")
            strTbody.Append(" id=""")
            strTbody.Append(m_sControlId)
            strTbody.Append("_tr_")
            strTbody.Append(iMainIndex.ToString)
            strTbody.Append("""")
            iMainIndex = iMainIndex + 1

            If _bHighlightRow Then
                strTbody.Append(" onmouseover='this.style.color=""#f90""' onmouseout='this.style.color=""#000000""' ")
            End If

            ' The same sub-query helper is used as in the reader version, but it is given the
            ' DataRow, and True marks the source as a dataset.
            If Me._bHasSubQuery Then
                strTbody.Append(CPTableUtility.GetSubQueryResult(Me._sConnectionString, Me._sSubSQL, Me._sSubQueryParamName, Me._iSubQueryPidPos, Me._sSubQueryRowParamDelimiter, Me._sSubQueryRowParamName, drMain, True))
            End If

            For iSubIndex = 0 To RowParams.Count - 1
                strTbody.Append(CPTableUtility.ConvertParamDataToAttibute(iSubIndex, drMain, strAppendixCSSClass, True, RowParams))
            Next

            strTbody.Append(">")
            If _bEnableSubTable Then
                strTbody.Append("<td class='rUL'")
                If Not _bDisplayHeader And Not _bSetWidthDone Then
                    strTbody.Append(" width='1%' ")
                End If
                strTbody.Append("><image board='0' width='9' height='9' cptype='subtable' style='cursor:hand' src='")
                strTbody.Append(_sPlusIconURL)
                strTbody.Append("'></td>")
            End If
            For iSubIndex = 0 To Columns.Count - 1
                ' drCtrl is Nothing when the dataset has a single table. Otherwise it is the
                ' control row with the same index as the main row.
                strTbody.Append(ConvertColumnDataToString(CType(RowParams.Count, Short), iSubIndex, drMain, strAppendixCSSClass, True, drCtrl))
            Next

            strTbody.Append("</tr>")
            ' The row cap works as in the reader version: a positive m_iRecordAmount ends the loop
            ' after that many rows.
            If m_iRecordAmount > 0 Then
                recordCounter += 1
                If recordCounter >= m_iRecordAmount Then
                    Exit For
                End If
            End If
        Next

        strTbody.Append("</tbody>")

        Return strTbody.ToString()
    End Function
#End Region
End Class

End Namespace
