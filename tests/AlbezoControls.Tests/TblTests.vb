Imports System.IO
Imports System.Text.RegularExpressions
Imports ClosedXML.Excel
Imports Xunit

''' <summary>The grids: Tbl, eTbl and CPTable.Table render the rows of the DataSet they are given.</summary>
Public Class TblTests

    ''' <summary>The data rows of a rendered table: the text of each row's cells, joined by "|".</summary>
    Private Shared Function BodyRows(ByVal html As String, ByVal tableId As String) As String()
        Dim table As String = Regex.Match(html, "<table id=['""]" & tableId & "['""].*?</table>", RegexOptions.Singleline).Value
        Dim body As String = Regex.Match(table, "<tbody>.*?</tbody>", RegexOptions.Singleline).Value
        Return Regex.Matches(body, "<tr.*?</tr>", RegexOptions.Singleline).Cast(Of Match)().
            Select(Function(row) String.Join("|", Regex.Matches(row.Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).Cast(Of Match)().
                Select(Function(cell) Regex.Replace(cell.Groups(1).Value, "</?nobr>", "")))).ToArray()
    End Function

    <Fact>
    Public Sub TblRendersTheRowsOfItsDataSet()
        Dim html As String = Render("TblFromDataSet")

        Assert.DoesNotContain("Exception", html)
        ' Column row first (header), then one row per data row; numbers with two decimals, text encoded.
        Assert.Matches("<thead id='tblHours_TH'[^>]*>\s*<tr[^>]*tbl_cr=""1""[^>]*>\s*<td[^>]*>Resource</td><td[^>]*>Hours</td>", html)
        Dim rows As String() = BodyRows(html, "tblHours_tblMain")
        Assert.Equal(3, rows.Length)
        Assert.StartsWith("Smith|7.50|", rows(0))
        Assert.StartsWith("Brown &amp; Sons|12.25|", rows(2))
        ' Table mode (the default): the client object is the table style's, scripts registered once.
        Assert.Contains("iTableUIMode:0,", html)
        Assert.Contains("tblHeaderTb:document.getElementById(""tblHours_TH"")", html)
    End Sub

    <Fact>
    Public Sub TblBySqlReadsFromTheConfiguredSqlServer()
        ' SQLSettings names a SQL Server on this machine that does not answer: the query gets as far as the connection.
        Dim html As String = Render("TblBySql")

        Assert.StartsWith("Exception: ", html)
        Assert.Contains("Tbl:DataBind>", html)
        Assert.Contains("SqlClient", html)
    End Sub

    <Fact>
    Public Sub TblWithoutRowsRendersItsColumnsOnly()
        Dim html As String = Render("TblEmpty")

        Assert.DoesNotContain("Exception", html)
        Assert.Contains(">Resource</td>", html)
        Assert.Empty(BodyRows(html, "tblHours_tblMain"))
    End Sub

    <Fact>
    Public Sub TblRecordAmountLimitsTheRows()
        Dim rows As String() = BodyRows(Render("TblRecordAmount"), "tblHours_tblMain")

        Assert.Equal(2, rows.Length)
        Assert.StartsWith("Jones|", rows(1))
    End Sub

    <Fact>
    Public Sub TblPagingInGridModeSpansTheWholeRowCount()
        Dim html As String = Render("TblPaging")

        Assert.DoesNotContain("Exception", html)
        ' Grid style: the header stands apart from the body, and the paging client object gets the buffered mode.
        Assert.Contains("tblHeader:document.getElementById(""tblHours_tblHeader"")", html)
        Assert.Contains("iDisplayMode:1,", html)
        Assert.Contains("iTotalRow:51,", html)
        ' The scroll range is 50 more rows of 20px below the header, marked by the spacer divs.
        Dim top As Match = Regex.Match(html, "id=""tblHours_divMLR"" style=""[^""]*top:(\d+)px")
        Assert.True(top.Success, "no spacer at the foot of the scroll range")
        Assert.InRange(Integer.Parse(top.Groups(1).Value), 50 * 20, 50 * 20 + 1000)
        ' Excel export is only for the list and stacked modes.
        Assert.DoesNotContain("tblHours_div_ifrExcel", html)
    End Sub

    <Fact>
    Public Sub TblSortsRowsByTheSavedSortOrder()
        Dim html As String = Render("TblSortedByCookie")

        Assert.DoesNotContain("Exception", html)
        Dim main As String = Regex.Match(html, "<echo>(.*)</echo>", RegexOptions.Singleline).Groups(1).Value
        Dim names As String() = Regex.Matches(main, "N=""c0""[^>]*>([^<]*)</td>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
        Assert.Equal(New String() {"Brown &amp; Sons", "Smith", "Jones"}, names)
    End Sub

    <Fact>
    Public Sub TblMovesColumnsIntoTheSavedOrder()
        Dim html As String = Render("TblReorderedByCookie")

        Assert.DoesNotContain("Exception", html)
        Dim main As String = Regex.Match(html, "<echo>(.*)</echo>", RegexOptions.Singleline).Groups(1).Value
        Dim firstRow As String = Regex.Match(main, "<tr.*?</tr>", RegexOptions.Singleline).Value
        Dim keys As String() = Regex.Matches(firstRow, "N=""(c\d)""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
        Assert.Equal(New String() {"c0", "c2", "c3", "c1"}, keys)
    End Sub

    <Fact>
    Public Sub TblGridSummaryLineShowsTheDisplayedColumns()
        Dim html As String = Render("TblGridSummaryLine")

        Assert.DoesNotContain("Exception", html)
        ' The sum of the hours, in a cell that stays visible with its column.
        Dim sumCell As Match = Regex.Match(html, "<td[^>]*><nobr>22\.75</nobr></td>")
        Assert.True(sumCell.Success, "no summary cell with the sum of the hours")
        Assert.DoesNotContain("display:none", sumCell.Value)
    End Sub

    <Fact>
    Public Sub TblIndentsTreeRowsByTheirLevel()
        Dim html As String = Render("TblTreeIndent")

        Assert.DoesNotContain("Exception", html)
        ' Fixed column of the grid: level 1 is indented 9px, level 2 27px (18px a level, less 9); level 0 is not.
        Dim fixedCol As String = Regex.Match(html, "<table id=""tblTree_tblFixedCol"".*?</table>", RegexOptions.Singleline).Value
        Assert.Matches("padding-left:9px[^>]*>&nbsp;</span>Design", fixedCol)
        Assert.Matches("padding-left:27px[^>]*>&nbsp;</span>Review", fixedCol)
        Assert.Contains("<nobr>Project</nobr>", fixedCol)
    End Sub

    <Fact>
    Public Sub TblDrawsIndentLinesForNestedRowsOnly()
        Dim html As String = Render("TblTreeLines")

        Assert.DoesNotContain("Exception", html)
        ' Line mode: levels 1 and 2 get the inner table of line cells, level 0 is not indented.
        Dim fixedCol As String = Regex.Match(html, "<table id=""tblTree_tblFixedCol"".*?</colgroup>.*</table>", RegexOptions.Singleline).Value
        Dim cells As String() = Regex.Matches(fixedCol, "<td align=""left"" Indent=""\d"".*?(?:Project|Design|Review)", RegexOptions.Singleline).Cast(Of Match)().Select(Function(m) m.Value).ToArray()
        Assert.Equal(3, cells.Length)
        Assert.DoesNotContain("class='indent'", cells(0))
        Assert.Contains("class='indent'", cells(1))
        Assert.Contains("class='indent'", cells(2))
    End Sub

    <Fact>
    Public Sub TblExportsItsRowsToExcel()
        Using book As New XLWorkbook(New MemoryStream(RenderBytes("TblExport")))
            Dim sheet As IXLWorksheet = book.Worksheet("export")
            Assert.Equal("Resource", sheet.Cell(1, 1).GetString())
            Assert.Equal("Date", sheet.Cell(1, 4).GetString())
            Assert.Equal("Smith", sheet.Cell(2, 1).GetString())
            Assert.Equal(7.5, sheet.Cell(2, 2).GetDouble())
            Assert.Equal(XLDataType.Number, sheet.Cell(2, 2).DataType)
            ' Booleans go out as 1 and 0, dates as short-date text.
            Assert.Equal(1, sheet.Cell(2, 3).GetDouble())
            Assert.Equal(0, sheet.Cell(3, 3).GetDouble())
            Assert.Equal(New DateTime(2024, 3, 5), DateTime.Parse(sheet.Cell(3, 4).GetString(), Globalization.CultureInfo.InvariantCulture))
            Assert.Equal("Brown & Sons", sheet.Cell(4, 1).GetString())
        End Using
    End Sub

    <Fact>
    Public Sub ETblRendersEditableRows()
        Dim html As String = Render("ETblFromDataSet")

        Assert.DoesNotContain("Exception", html)
        Assert.Equal(New String() {"Smith|7.50", "Jones|3.00"}, BodyRows(html, "etblHours_tblMain"))
        ' Edit mode: every data cell editable (ET), and the client object knows it is an editable table (type 1).
        Dim main As String = Regex.Match(html, "<table id=""etblHours_tblMain"".*?</table>", RegexOptions.Singleline).Value
        Assert.Equal(4, Regex.Matches(main, "<td[^>]* ET=""1""").Count)
        Assert.Contains("iType:1,", html)
    End Sub

    <Fact>
    Public Sub CPTableRendersTheRowsOfItsDataSet()
        Dim html As String = Render("CPTableFromDataSet")

        Assert.DoesNotContain("Exception", html)
        Assert.Contains("head='Resource'", html)
        Dim rows As String() = Regex.Matches(html, "<tr cptype='' id=""cptHours_tr_\d+""[^>]*>(.*?)</tr>", RegexOptions.Singleline).Cast(Of Match)().
            Select(Function(row) String.Join("|", Regex.Matches(row.Groups(1).Value, "<td[^>]*>(.*?)</td>").Cast(Of Match)().Select(Function(cell) cell.Groups(1).Value))).ToArray()
        Assert.Equal(New String() {"Smith|7.50", "Jones|3.00", "Brown &amp; Sons|12.25"}, rows)
    End Sub

    <Fact>
    Public Sub CPTableCellsCarryTheirValues()
        Dim html As String = Render("CPTableFromDataSet")

        Assert.DoesNotContain("Exception", html)
        ' The values the client script reads stay in the td tag, before the cell text.
        Assert.Contains("align='Right' cpdisvalue=""Smith"">Smith</td>", html)
        Assert.Contains("align='Right' cpdisvalue=""7.50"" cpvalue='7.5'>7.50</td>", html)
        Assert.Contains("align='Right' cpdisvalue=""Brown &amp; Sons"">Brown &amp; Sons</td>", html)
    End Sub

    <Fact>
    Public Sub CPTableProgressBarKeepsItsStarAfterARowWithoutTarget()
        Dim bar As New CPTable.Table.ProgressBar With {.ProgressBarStyle = CPTable.Table.ColumnProgressBarStyle.StarForActual}

        ' A row without a target draws no star, and the next row with one draws it at its set size.
        Assert.Contains("WIDTH:0px;HEIGHT:0px", bar.ToVML("40", ""))
        Assert.Contains("LEFT:80%;WIDTH:12px;HEIGHT:12px", bar.ToVML("40", "80"))
    End Sub

End Class
