Imports System.Text
Imports System.Xml
Imports System.Web.UI.WebControls
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Shared
Imports Albezo.CommonServices.DataAccess
Imports Albezo.Controls.Search

Partial Public Class Tbl
    Inherits Table


    ''' <summary>
    ''' Record for one row of a grouped or subtable tree. It holds the row's Level, its pid/ppid
    ''' values, its expand flags, the fixed-column and main-table row objects, a Hashtable of
    ''' children and a row index that the comparers below sort on.
    ''' </summary>
    Private Class subTblRow

        ''' <summary>
        ''' Each new instance gets its own empty child Hashtable and its own ptToTree object.
        ''' Callers can therefore add children or read the pointer without first checking for
        ''' Nothing.
        ''' </summary>
        Public Sub New()
            htChild = New Hashtable
            ptToTree = New Object
        End Sub

        Public Level As Int16
        Public levelType As String
        Public pid As String
        Public ppid As String
        Public expand As Boolean
        Public expandNode As Boolean
        ''' <summary>
        ''' Both row references are typed Object, although the trailing notes name TblRow, so
        ''' readers must cast them before using TblRow members.
        ''' </summary>
        Public oTblFixedColRow As Object 'TblRow
        Public oTblMainRow As Object 'TblRow
        Public htChild As Hashtable
        Public ptToTree As Object
        ''' <summary>
        ''' This is the only field subTblSortRowByRowIdx compares, so it sets the order in which
        ''' rows come back after sorting by position.
        ''' </summary>
        Public intRowIdx As Int64
    End Class


    ''' <summary>
    ''' Comparer for Array.Sort or ArrayList.Sort that puts subTblRow items in ascending Level
    ''' order. Ties return 0, and .NET's sort is not stable, so rows on the same level may change
    ''' their relative order. Passing any object that is not a subTblRow makes CType throw
    ''' InvalidCastException.
    ''' </summary>
    Private Class subTblSortRowByLevel
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim oRowX As subTblRow = CType(x, subTblRow)
            Dim oRowY As subTblRow = CType(y, subTblRow)

            ' For example, Level 1 against Level 2 returns -1, and Level 3 against Level 2 returns
            ' 1, so shallower rows sort first.
            If oRowX.Level < oRowY.Level Then
                Compare = -1
            ElseIf oRowX.Level > oRowY.Level Then
                Compare = 1
            Else
                Compare = 0
            End If

        End Function


    End Class

    ''' <summary>
    ''' Comparer that orders subTblRow items by ascending intRowIdx, which puts rows back in their
    ''' original sequence, for example after a sort by level.
    ''' </summary>
    Private Class subTblSortRowByRowIdx
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim oRowX As subTblRow = CType(x, subTblRow)
            Dim oRowY As subTblRow = CType(y, subTblRow)

            ' The Int64 indexes are compared rather than subtracted, since their difference would
            ' not always fit in the Integer that Compare returns.
            If oRowX.intRowIdx < oRowY.intRowIdx Then
                Compare = -1
            ElseIf oRowX.intRowIdx > oRowY.intRowIdx Then
                Compare = 1
            Else
                Compare = 0
            End If

        End Function


    End Class

    ''' <summary>
    ''' Sends caller-built HTML as a spreadsheet download. The header and main builders are inserted
    ''' unencoded, so they must already contain well-formed, escaped markup. The response is ended
    ''' at the end, so code after this call in the request does not run.
    ''' </summary>
    Public Sub ExportData(ByRef oRes As System.Web.HttpResponse, ByVal sbHeader As System.Text.StringBuilder, ByVal sbMain As System.Text.StringBuilder)
        ' The capacity of 32767 characters only presizes the buffer; larger exports still grow it.
        Dim sbOutput As New StringBuilder(32767)

        ' Clear drops whatever the page has already buffered, so the download holds only the
        ' export markup.
        oRes.Clear()
        oRes.Buffer = True
        ' The attachment disposition with a fixed file name makes the browser save the file, and
        ' the content type lets a spreadsheet application open the HTML tables.
        oRes.AddHeader("Content-Disposition", _
                        "attachment;charset=utf-8;filename=AlbezoCPGridTable.xls")
        oRes.ContentType = "application/vnd.ms-excel"

        With sbOutput
            .Append("<HTML xmlns:v=""urn:schemas-microsoft-com:vml"">")
            .Append("<HEAD>")
            ' The utf-8 meta tag matches the charset in the disposition header, so non-ASCII cell
            ' text keeps its characters when the spreadsheet reads the HTML.
            .Append("<meta http-equiv=Content-Type content=""text/html; charset=utf-8"">")
            .Append("</HEAD>")
            .Append("<BODY>")

            .Append(sbHeader.ToString())

            .Append(sbMain.ToString())

            .Append("</BODY>")
            .Append("</HTML>")
        End With

        oRes.Write(sbOutput.ToString)

        ' End flushes the buffered output and stops the request's processing at this point.
        oRes.End()
    End Sub

    ''' <summary>
    ''' DataTable overload: writes the header table, then the main table. Each cell is converted
    ''' with ToString and HtmlEncoded, so DBNull gives an empty cell and "B&amp;C" becomes
    ''' "B&amp;amp;C". A Nothing table still produces an empty table element.
    ''' </summary>
    Public Sub ExportData(ByRef oRes As System.Web.HttpResponse, ByVal oHeader As DataTable, ByVal oMain As DataTable)
        Dim sbOutput As New StringBuilder(32767)

        oRes.Clear()
        oRes.Buffer = True
        oRes.AddHeader("Content-Disposition", _
                        "attachment;charset=utf-8;filename=AlbezoCPGridTable.xls")
        oRes.ContentType = "application/vnd.ms-excel"

        Dim iRow, iCol As Integer
        With sbOutput
            .Append("<table>")

            If Not oHeader Is Nothing Then
                For iRow = 0 To oHeader.Rows.Count - 1
                    .Append("<tr>")
                    For iCol = 0 To oHeader.Columns.Count - 1
                        ' Header cells carry the Tbltheadtd class, so they can be styled apart
                        ' from the plain body cells written below.
                        .AppendFormat("<td class='Tbltheadtd'>{0}</td>", System.Web.HttpUtility.HtmlEncode(oHeader.Rows(iRow).Item(iCol).ToString))
                    Next
                    .Append("</tr>")
                Next
            End If
            .Append("</table>")

            .Append("<table>")

            If Not oMain Is Nothing Then
                For iRow = 0 To oMain.Rows.Count - 1
                    .Append("<tr>")
                    For iCol = 0 To oMain.Columns.Count - 1
                        .AppendFormat("<td>{0}</td>", System.Web.HttpUtility.HtmlEncode(oMain.Rows(iRow).Item(iCol).ToString))
                    Next
                    .Append("</tr>")
                Next
            End If
            .Append("</table>")
        End With

        oRes.Write(sbOutput.ToString)

        oRes.End()
    End Sub


    ''' <summary>
    ''' Hashtable.Add throws ArgumentException when a name is added twice, so each input parameter
    ''' name can be registered only once.
    ''' </summary>
    Public Sub AddInputParam(ByVal strName As String, ByVal strValue As String)

        _htInputParam.Add(strName, strValue)

    End Sub

    ''' <summary>
    ''' Appends the column definition to RowColumns. DataBind uses that row as its template whenever
    ''' it has any cells. The same object is returned so the caller can go on setting its
    ''' properties, as GenerateXML does.
    ''' </summary>
    Public Function AddColumn(ByVal oCell As TblColumn) As TblColumn

        RowColumns.Cells.Add(oCell)

        Return oCell

    End Function

    ''' <summary>
    ''' The new header row goes after any existing header rows and is returned empty for the caller
    ''' to fill.
    ''' </summary>
    Public Function CreateHeaderRow() As TblRow
        Dim oRow = New TblRow

        Header.Rows.Add(oRow)

        Return oRow

    End Function

    ''' <summary>
    ''' Column groups always land in the first header row, which is created here if no header row
    ''' exists yet. Groups added later appear to the right of earlier ones.
    ''' </summary>
    Public Sub AddColumnGroup(ByRef cg As ColumnGroup)

        If Header.Rows.Count = 0 Then
            Header.Rows.Add(New TblRow)
        End If

        Header.Rows.Item(0).Cells.Add(cg.ConvertToTblCell)

    End Sub

    Public Function CreateFooterRow() As TblRow
        Dim oRow = New TblRow

        Footer.Rows.Add(oRow)

        Return oRow

    End Function

    ''' <summary>
    ''' The row is appended to the body rows. DataBind can use a body row as its template when
    ''' RowColumns has no cells.
    ''' </summary>
    Public Function CreateBodyRow() As TblRow
        Dim oRow = New TblRow

        Rows.Add(oRow)

        Return oRow

    End Function

    ''' <summary>
    ''' Every AddRowParam overload stores a TblParam under the running counter and then increments
    ''' it, so the keys are 0, 1, 2 in call order. For example, three calls give keys 0, 1 and 2,
    ''' and keys do not repeat as long as only these methods add entries.
    ''' </summary>
    Public Sub AddRowParam(ByVal strName As String)
        Dim oParam As New TblParam

        oParam.Name = strName

        RowParams.Add(_intRowParamCount, oParam)

        _intRowParamCount += 1

    End Sub

    ''' <summary>
    ''' Same numbering as the other overloads, with the parameter's SqlIndex also recorded.
    ''' </summary>
    Public Sub AddRowParam(ByVal strName As String, ByVal intSqlIndex As Integer)
        Dim oParam As New TblParam

        oParam.Name = strName
        oParam.SqlIndex = intSqlIndex
        RowParams.Add(_intRowParamCount, oParam)

        _intRowParamCount += 1

    End Sub

    Public Sub AddRowParam(ByVal strName As String, ByVal bolPrimaryId As Boolean)
        Dim oParam As New TblParam

        oParam.Name = strName
        oParam.IsPrimaryId = bolPrimaryId
        RowParams.Add(_intRowParamCount, oParam)

        _intRowParamCount += 1

    End Sub

    Public Sub AddRowParam(ByVal strName As String, ByVal bolPrimaryId As Boolean, ByVal intSqlIndex As Integer)
        Dim oParam As New TblParam

        oParam.Name = strName
        oParam.SqlIndex = intSqlIndex
        oParam.IsPrimaryId = bolPrimaryId
        RowParams.Add(_intRowParamCount, oParam)

        _intRowParamCount += 1

    End Sub

    ''' <summary>
    ''' The parameter's fields come from the XML element through DeSerialize and take the next
    ''' sequential key like the other overloads.
    ''' </summary>
    Public Sub AddRowParam(ByRef oNode As XmlElement)
        Dim oParam = New TblParam

        oParam.DeSerialize(oNode)

        RowParams.Add(_intRowParamCount, oParam)

        _intRowParamCount += 1

    End Sub

    ''' <summary>
    ''' Fills the table one BuildTblRow call per data row. It first picks the template row, then
    ''' sets the table type and then reads the rows from a data reader or from DataSource. When
    ''' m_iRecordAmount is above zero it caps the number of rows. Any failure is logged and rethrown
    ''' with a "Tbl:DataBind&gt;" prefix and the original exception as inner.
    ''' </summary>
    Public Overrides Sub DataBind()
        ' This initial row is always replaced by one of the two branches below.
        Dim oRow = New TblRow
        Dim oDr As DataRow
        Dim oDt, oSubDt As DataTable
        Dim intRow As Integer
        Dim oSubDr As DataRow
        Dim iRowCount As Int32
        Dim r As Int16

        oSubDt = Nothing
        oSubDr = Nothing

        iRowCount = 0

        Try
            ' RowColumns wins when it has cells. Otherwise the body row at FixedHeaderRowCount - 1
            ' is used: a count of 1 selects Rows(0), while a count of 0 gives index -1 and throws
            ' into the Catch.
            If RowColumns.Cells.Count > 0 Then
                oRow = RowColumns
            Else
                oRow = CType(Rows(FixedHeaderRowCount - 1), TblRow)
            End If

            'User added subtable
            If SubtableExpandable Then
                ' The crosstab check runs after this one, so a table with both flags set ends up
                ' as Crosstab.
                _intTableType = TableType.Group
            End If

            'Cross tab table handling
            If CrossTabTable Then
                ' After conversion, DataSourceBy is forced to ByDataset, so a crosstab table
                ' always reads its rows from DataSource, whatever source was configured.
                _intTableType = TableType.Crosstab
                _oCrossTabTableheader.TableObj = Me
                Call ConvertCrossTabTableToCPTable()
                DataSourceBy = Tbl.DataSourceByType.ByDataset

                If Not SubtableLoadData Then
                    ' Crosstab columns are mapped by SqlIndex unless SubtableLoadData is set, in
                    ' which case the existing ColumnMapBy is kept.
                    ColumnMapBy = ColumnMapByStyle.BySqlIndex
                End If

            End If

            ' BySQL streams rows from a data reader. The other source types build or use the
            ' DataSet in DataSource.
            If DataSourceBy = DataSourceByType.BySQL Then
                Dim arrCmdPara As New ArrayList
                Dim oPara As CPTSqlParameter
                Dim oDBAccess As DBAccess
                oDBAccess = New DBAccess(m_strConnectionString, "SqlClient")

                Try
                    If m_htParameter.Count > 0 Then
                        ' Parameters are read back by the keys 0 through Count-1 that
                        ' AddSqlParameter assigns, so they keep the order in which they were
                        ' added.
                        For r = 0 To CShort(m_htParameter.Count - 1)
                            oPara = CType(m_htParameter.Item(r), CPTSqlParameter)
                            arrCmdPara.Add(New CPDBParameter(oPara.ParamName, oPara.ParamType, oPara.ParamValue))
                        Next
                    End If
                    ' The two timestamps bracket the ExecuteReader call: one is taken just before
                    ' the query runs and the other once the reader is available.
                    m_EQ_TimeStamp = Now()
                    ' CloseConnection makes disposing the reader at End Using also close its
                    ' connection.
                    Using oReader As IDataReader = oDBAccess.ExecuteReader(SQL, _
                                        arrCmdPara, _
                                        SqlType, _
                                        CommandBehavior.CloseConnection, _
                                        0)
                        m_GH_TimeStamp = Now()
                        Do While oReader.Read
                            ' Reader rows pass False and no sub row, unlike the DataSet path,
                            ' which passes True and a paired sub row.
                            BuildTblRow(oRow, _
                                        oReader, _
                                        False, _
                                        Nothing)

                            ' For example, with m_iRecordAmount = 50, the loop exits right after
                            ' the 50th row is built. A value of zero or less means no cap.
                            If Not m_iRecordAmount <= 0 Then
                                iRowCount += 1
                                If iRowCount >= m_iRecordAmount Then
                                    Exit Do
                                End If
                            End If
                        Loop
                    End Using

                Finally
                    ' The Finally block disposes DBAccess even when the read or BuildTblRow
                    ' throws.
                    If Not oDBAccess Is Nothing Then
                        oDBAccess.Dispose()
                    End If

                End Try
                arrCmdPara = Nothing
            Else
                If DataSourceBy = DataSourceByType.ByCSLASql _
                    OrElse DataSourceBy = DataSourceByType.ByCSLASp Then
                    ' With no parameters the bound is -1, which VB treats as a zero-length array,
                    ' so the command gets an empty parameter list.
                    Dim arrCmdPara(m_htParameter.Count - 1) As SqlClient.SqlParameter
                    Dim spName As CPTSqlParameter

                    If m_htParameter.Count > 0 Then
                        For r = 0 To CShort(m_htParameter.Count - 1)
                            spName = CType(m_htParameter.Item(r), CPTSqlParameter)
                            arrCmdPara(r) = New SqlClient.SqlParameter(spName.ParamName, spName.ParamType)
                            arrCmdPara(r).Value = spName.ParamValue
                        Next
                    End If

                    ' The first argument is True for ByCSLASql and False for ByCSLASp. The
                    ' returned command's DataSet becomes DataSource, which the shared code below
                    ' then reads.
                    Dim oTblCmd As Albezo.CommonServices.Shared.CommandObjects.TblCommand = _
                        Albezo.CommonServices.Shared.CommandObjects.TblCommand.ExecuteCmd( _
                            (DataSourceBy = DataSourceByType.ByCSLASql), _
                            SQL, _
                            arrCmdPara)

                    DataSource = oTblCmd.Ds
                End If

                ' A missing DataSource or one with no tables returns quietly and builds no rows.
                If DataSource Is Nothing Then
                    Exit Sub
                Else
                    If DataSource.Tables.Count = 0 Then
                        Exit Sub
                    Else
                        oDt = DataSource.Tables(0)
                        ' Only when there are exactly two tables is the second one treated as a
                        ' sub table. Its rows pair with the main rows by position, so it needs at
                        ' least as many rows as table 0, or Rows(intRow) throws. With three or
                        ' more tables, no sub rows are used.
                        If DataSource.Tables.Count = 2 Then
                            oSubDt = DataSource.Tables(1)
                        End If
                        For intRow = 0 To oDt.Rows.Count - 1
                            If Not oSubDt Is Nothing Then
                                oSubDr = oSubDt.Rows(intRow)
                            End If
                            oDr = oDt.Rows(intRow)
                            BuildTblRow(oRow, oDr, True, oSubDr)

                            If Not m_iRecordAmount <= 0 Then
                                iRowCount += 1
                                If iRowCount >= m_iRecordAmount Then
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            ' The error is written to the event log before the wrapped exception goes to the
            ' caller.
            Utility.RaiseErrorToEventLog(Utility.CPEventSource.Controls, _
                                            EventLogEntryType.Error, _
                                            ex)
            Throw New Exception("Tbl:DataBind>" & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' SQL parameters get sequential keys from _intSqlParamCnt, which DataBind relies on when it
    ''' reads them back in order.
    ''' </summary>
    Public Sub AddSqlParameter(ByVal sp As CPTSqlParameter)
        m_htParameter.Add(_intSqlParamCnt, sp)
        _intSqlParamCnt += 1S
    End Sub

    Public Sub AddSqlParameter(ByVal pName As String, ByVal pType As DbType, ByVal pValue As Object)
        Dim sp As New CPTSqlParameter(pName, pType, pValue)
        m_htParameter.Add(_intSqlParamCnt, sp)
        _intSqlParamCnt += 1S
    End Sub

    ''' <summary>
    ''' Registers a child table under its ID. Comparing a string with Nothing in VB is true for an
    ''' empty ID as well, so a blank ID also receives a new GUID. The child is forced into List
    ''' display with column reordering and the row menu turned off. It is linked to this table's
    ''' current ID, and this table is marked SubtableExpandable, so DataBind treats it as a Group
    ''' table.
    ''' </summary>
    Public Sub AddSubTable(ByVal oTbl As Tbl)

        If oTbl.ID = Nothing Then
            oTbl.ID = Guid.NewGuid.ToString
        End If

        ' A duplicate ID is logged and then thrown, and the first table registered under that ID
        ' stays in place.
        If _htSubTable.ContainsKey(oTbl.ID) Then
            Utility.RaiseMessageToEventLog(Utility.CPEventSource.Controls, _
                                        EventLogEntryType.Error, _
                                        "SubTable>Tbl.id already exist")
            Throw New Exception("SubTable>Tbl.id already exist")
        End If
        oTbl.AllowColReorder = False
        oTbl.ShowSelectRowMenu = False
        oTbl.DisplayMode = DisplayStyle.List
        oTbl.ParentId = Me.ID
        SubtableExpandable = True

        _htSubTable.Add(oTbl.ID, oTbl)

    End Sub

    ''' <summary>
    ''' Plain holder that pairs a key and an index with a cell object.
    ''' </summary>
    Public Class CellRefer
        Public strKey As String
        Public intIdx As Integer
        Public objCell As Object
    End Class

    Public Enum BufferLimitType
        HalfBuffer = 0
        OneThirdBuffer = 1
        QuarterBuffer = 2
    End Enum

    Public Enum ColumnDataType
        colNotSpecified = -1
        colString = 0
        colBoolean = 1
        colInteger = 2
        colNumber = 3
        colDate = 4
        ' TblCell's name for colString: the cells made colString (FormatTable) are the ones it sanitizes.
        colText = 0
    End Enum

    ''' <summary>
    ''' DataBind switches crosstab tables to BySqlIndex unless SubtableLoadData is set.
    ''' </summary>
    Public Enum ColumnMapByStyle
        BySequence = 0
        BySqlIndex = 1
    End Enum

    ''' <summary>
    ''' ByDataset reads DataSource as given, BySQL streams through DBAccess, and both ByCSLA values
    ''' fill DataSource through TblCommand before it is read.
    ''' </summary>
    Public Enum DataSourceByType
        ByDataset = 0
        BySQL = 1
        ByCSLASql = 2
        ByCSLASp = 3
    End Enum

    Public Enum DisplayStyle
        List = 0
        Paging_Redraw = 1
        Paging_Stack = 2
        ' The grid render's names: None buffers nothing (List); Scrolling and Continue are the
        ' buffered modes whose scroll height spans TotalRow.
        None = 0
        Scrolling = 1
        [Continue] = 2
    End Enum

    ''' <summary>
    ''' NoIndent shares the value 0 with None, so the two cannot be told apart at run time.
    ''' </summary>
    Public Enum IndentStyle
        None = 0
        Line = 1
        Space = 2
        NoIndent = 0
    End Enum

    Public Enum LinkType
        None = 0
        LinkToProfile = 1
        LinkToReport = 2
    End Enum

    Public Enum MainTableStyle
        Fixed = 0
        Proportional = 1
    End Enum

    Public Enum PropertiesSetting
        normal = 0
        profile = 1
        Prototype = 2
    End Enum

    ''' <summary>
    ''' NoSelection has the same value as None.
    ''' </summary>
    Public Enum SelectionStyle
        None = 0
        SingleRow = 1
        MultipleRow = 2
        NoSelection = 0
    End Enum

    Public Enum SummaryLineType
        None = 0
        FixedString = 1
        Sum = 2
        Avg = 3
    End Enum

    Public Enum TableType
        Normal = 0
        Crosstab = 1
        Group = 2
        ' FormatCellByCell compares m_intType with it: "Calendar mode (1)".
        Calendar = 1
    End Enum

    Public Enum TableUIStyle
        Table = 0
        Grid = 1
        Excel = 2
        ' The names the render files use. The constructor sets Table, the default mode (plain
        ' table, hidden columns by style, _TH/_TF/_cgMn ids); the other two render the grid
        ' (_tblHeader/_cgHd ids, nobr cells).
        TableStyle = 0
        DefaultTableUIstyle = 0
        TableUIStyleDefault = 0
        DEFAULT_NORMAL = 0
        GridStyle = 1
        GridStyle2 = 2
        Albezo3TableUIstyle = 1
        ColumnBandTableUIstyle = 2
        TableUIStyleClassic = 1
        TableUIStyleNew = 2
        READ_MODE_ONLY = 1
        CHECK_IN_CHECK_OUT = 2
        Tree_Normal = 1
        Tree_Indent = 2
        Tree = 2
    End Enum

End Class

''' <summary>
''' Carries the paging request for a table. The constructor reads the posted XML into a DataSet:
''' table 0 holds row and layout values, table 1 column definitions, table 2 state strings, and an
''' optional table 3 name/value inputs. GenerateXML then applies these to a Tbl and writes its
''' rendered parts as XML. It is disposable because it owns that DataSet.
''' </summary>
Public Class TblBuffer
    Implements IDisposable

    ''' <summary>
    ''' This flag makes repeated Dispose calls do nothing.
    ''' </summary>
    Protected disposed As Boolean


    Private m_htInputParam As New Hashtable
    Private m_intDisplayRow As Integer
    Private m_intEnd As Integer
    Private m_intFixedColNum As Integer
    Private m_intStart As Integer
    ''' <summary>
    ''' Grid stays the mode only if the request body yields no tables, because otherwise table 0
    ''' overwrites it.
    ''' </summary>
    Private m_iTableUIMode As Tbl.TableUIStyle = Tbl.TableUIStyle.Grid
    Private m_oDataSet As New DataSet

    Public Sub New()

        Try
            ' InferSchema builds the tables from the element structure of the request body. When
            ' that gives no tables, every value keeps its default and no input parameters are
            ' read.
            m_oDataSet.ReadXml(Web.HttpContext.Current.Request.InputStream, XmlReadMode.InferSchema)
            If m_oDataSet.Tables.Count = 0 Then Exit Sub

            Using oDt As DataTable = m_oDataSet.Tables(0)
                ' Only the first row is read, by column position. For example, the values 20, 0,
                ' 19, 2 and 1 set DisplayRow 20, StartRow 0, EndRow 19, FixedColNum 2 and the mode
                ' with value 1, which is Grid.
                Me.DisplayRow = CInt(oDt.Rows(0).Item(0))
                Me.StartRow = CInt(oDt.Rows(0).Item(1))
                Me.EndRow = CInt(oDt.Rows(0).Item(2))
                Me.FixedColNum = CInt(oDt.Rows(0).Item(3))
                Me.TableUIMode = CType(CInt(oDt.Rows(0).Item(4)), Tbl.TableUIStyle)
            End Using

            ' Table 3 is optional and is read only when the body contains at least four tables. A
            ' repeated name throws from Hashtable.Add and is wrapped by the Catch.
            If m_oDataSet.Tables.Count > 3 Then
                Using oDt As DataTable = m_oDataSet.Tables(3)
                    For Each dr As DataRow In oDt.Rows
                        m_htInputParam.Add(dr.Item(0), dr.Item(1))
                    Next
                End Using
            End If
        Catch ex As Exception
            Utility.RaiseErrorToEventLog(Utility.CPEventSource.Controls, _
                                        EventLogEntryType.Error, _
                                        ex)
            Throw New Exception("TblBuffer:New>" & ex.Message, ex)
        End Try

    End Sub

    Public Property DisplayRow() As Integer
        Get
            Return m_intDisplayRow
        End Get
        Set(ByVal value As Integer)
            m_intDisplayRow = value
        End Set
    End Property

    Public Property EndRow() As Integer
        Get
            Return m_intEnd
        End Get
        Set(ByVal value As Integer)
            m_intEnd = value
        End Set
    End Property

    Public Property FixedColNum() As Integer
        Get
            Return m_intFixedColNum
        End Get
        Set(ByVal value As Integer)
            m_intFixedColNum = value
        End Set
    End Property

    Public Property StartRow() As Integer
        Get
            Return m_intStart
        End Get
        Set(ByVal value As Integer)
            m_intStart = value
        End Set
    End Property

    Public Property TableUIMode() As Tbl.TableUIStyle
        Get
            Return m_iTableUIMode
        End Get
        Set(ByVal value As Tbl.TableUIStyle)
            m_iTableUIMode = value
        End Set
    End Property

    ''' <summary>
    ''' Copies the request's mode and fixed column count onto the table and turns on LoadData.
    ''' Unless bByPassCreateColumn is set, it rebuilds the columns from table 1; then it applies the
    ''' table 2 strings and renders. CallRenderTbl returns an empty string on success, and any other
    ''' text is sent back through ReturnError.
    ''' </summary>
    Public Sub GenerateXML(ByRef oRes As System.Web.HttpResponse, _
                                    ByVal oTbl As Tbl, _
                                    Optional ByVal bByPassCreateColumn As Boolean = False, _
                                    Optional ByVal bByHorizontalPaging As Boolean = False)
        Dim sbOutput As New StringBuilder(32767)
        Dim strError As String = String.Empty

        oTbl.TableUIMode = Me.TableUIMode
        oTbl.LoadData = True
        oTbl.FixedColCount = FixedColNum


        ' Retrieve Lang, if QueryString is null then use WebServer
        oTbl.AcceptLanguage = If(String.IsNullOrEmpty(Web.HttpContext.Current.Request.QueryString("lang")), _
                                 Web.HttpContext.Current.Request.ServerVariables("HTTP_ACCEPT_LANGUAGE"), _
                                 Web.HttpContext.Current.Request.QueryString("lang"))

        If Not bByPassCreateColumn Then

            'create main table columns
            oTbl.Header.Rows.Clear()
            Using oDt As DataTable = m_oDataSet.Tables(1)
                For Each dr As DataRow In oDt.Rows

                    ' Item 0 supplies both of the first two constructor arguments, item 1 is a
                    ' type code mapped by MapColumnDataType, and item 5 is the width in pixels.
                    ' Items 2, 3 and 4 are cast to the header alignment, the body alignment and
                    ' the cell display mode.
                    Dim oCol As TblColumn = oTbl.AddColumn(New TblColumn(dr.Item(0).ToString, _
                                                        dr.Item(0).ToString, _
                                                        MapColumnDataType(CStr(dr.Item(1))), _
                                                        New System.Web.UI.WebControls.Unit(CInt(dr.Item(5)), UnitType.Pixel)))
                    oCol.HorizontalAlign = CType(CInt(dr.Item(2)), HorizontalAlign)
                    oCol.BodyHorizontalAlign = CType(CInt(dr.Item(3)), HorizontalAlign)
                    oCol.DisplayMode = CType(CInt(dr.Item(4)), TblCell.DisplayStyle)

                Next
            End Using
        End If


        ' Only the first row of table 2 is read, so this table must have at least one row or the
        ' indexer throws.
        Using oDt As DataTable = m_oDataSet.Tables(2)
            oTbl.ResizeCK = CStr(oDt.Rows(0).Item(0))
            oTbl.HideCK = CStr(oDt.Rows(0).Item(1))
            oTbl.SortCK = CStr(oDt.Rows(0).Item(2))
            oTbl.ReorderCK = CStr(oDt.Rows(0).Item(3))
        End Using

        If bByHorizontalPaging Then
            ' This runs after FixedColCount was copied from the request, so horizontal paging
            ' always renders with no fixed columns.
            oTbl.FixedColCount = 0
        End If

        strError = oTbl.CallRenderTbl()

        If strError = String.Empty Then
            oRes.ContentType = "text/xml"
            oRes.Clear()

            With sbOutput
                .Append("<root>")
                .Append("<error><errNum>0</errNum><errDesc></errDesc></error>")
                ' Each rendered part goes inside CDATA, so its HTML is sent without entity
                ' escaping.
                .AppendFormat("<fixedCol><![CDATA[{0}]]></fixedCol>", oTbl.FixedColHTML)
                .AppendFormat("<main><![CDATA[{0}]]></main>", oTbl.MainHTML)
                .AppendFormat("<emptyCol><![CDATA[{0}]]></emptyCol>", oTbl.EmptyColHTML)
                .AppendFormat("<corner><![CDATA[{0}]]></corner>", oTbl.CornerHTML)
                .AppendFormat("<header><![CDATA[{0}]]></header>", oTbl.HeaderHTML)
                ' NumOfFP is written only when the table's JsProperties holds a value for it.
                If Not IsNothing(oTbl.JsProperties("NumOfFP")) Then
                    .AppendFormat("<NumOfFP>{0}</NumOfFP>", oTbl.JsProperties("NumOfFP").ToString)
                End If
                .Append("</root>")

            End With

            ' Unlike ReturnError, the success path does not end the response.
            oRes.Write(sbOutput.ToString)
        Else
            ReturnError(oRes, strError)
        End If

    End Sub


    ''' <summary>
    ''' A missing key makes the Hashtable return Nothing, so the result is Nothing rather than an
    ''' error.
    ''' </summary>
    Public Function GetInputParamValue(ByVal strKey As String) As String
        Return CType(m_htInputParam.Item(strKey), String)
    End Function


    ''' <summary>
    ''' Writes an error document with errNum -1. SecurityElement.Escape turns markup characters into
    ''' entities, so "a&lt;b" is sent as "a&amp;lt;b", and the response is ended afterwards.
    ''' </summary>
    Public Sub ReturnError(ByRef oRes As System.Web.HttpResponse, _
                                ByVal strErrMsg As String)
        Dim sbOutput As New StringBuilder(32767)

        oRes.ContentType = "text/xml"
        oRes.Clear()

        With sbOutput
            .Append("<root>")
            .AppendFormat("<error><errNum>-1</errNum><errDesc>{0}</errDesc></error>", System.Security.SecurityElement.Escape(strErrMsg))
            .Append("</root>")
        End With

        oRes.Write(sbOutput.ToString)
        oRes.End()

    End Sub


    ''' <summary>
    ''' Releases the DataSet and tells the garbage collector that finalization is not needed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        System.GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Resources are freed only when disposing is True. The flag keeps a second call from disposing
    ''' the DataSet again.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                If Not m_oDataSet Is Nothing Then
                    m_oDataSet.Dispose()
                    m_oDataSet = Nothing
                End If
            End If

            ' Indicate that the instance has been disposed.
            Me.disposed = True
        End If
    End Sub

    ''' <summary>
    ''' The string codes "0" to "4" map to the matching column types. For example, "3" gives
    ''' colNumber, while any other text, such as "5" or an empty string, falls back to colString.
    ''' colNotSpecified is never returned.
    ''' </summary>
    Private Function MapColumnDataType(ByVal strType As String) As Tbl.ColumnDataType
        Select Case strType
            Case "0"
                Return Tbl.ColumnDataType.colString
            Case "1"
                Return Tbl.ColumnDataType.colBoolean
            Case "2"
                Return Tbl.ColumnDataType.colInteger
            Case "3"
                Return Tbl.ColumnDataType.colNumber
            Case "4"
                Return Tbl.ColumnDataType.colDate
            Case Else
                Return Tbl.ColumnDataType.colString
        End Select

    End Function
End Class
