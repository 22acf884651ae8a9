Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.IO
Imports Albezo.CommonServices
Imports System.Text

Partial Public Class Tbl
  Inherits Table

  '_htRowColumns
  '----------------
  '<strColName, TblCellCombo>
  '----------------
  '### Fields for internal use

  'Subtable Fields
  '----------------

  ' ****************************************************************
  ' FUNCTION:         SortTbl
  '
  ' INPUTS:          strSortCK 
  '
  ' OUTPUTS:          none
  '
  ' RETURNS:          
  '
  ' MODIFICATIONS:
  ' Date        Reason
  ' 09/09/2010  Sorting existed rows in Table.
  ' ****************************************************************
  Private Sub SortTbl(ByVal strSortCK As String)

    Dim dr As DataRow
    Dim dt As New DataTable("tmp")
    Dim arr() As String
    Dim i, j As Integer
    Dim tmpTbl As New Table
    Dim strColKey As String = String.Empty
    Dim strColVal As String
    Dim strTempSortCK As String = ""

    arr = Trim(strSortCK).Split(","c)
    'Construct DataTable object to temporary store the Key and Value of the datatable
    For i = 0 To arr.Length - 1
      If arr(i).EndsWith("+") OrElse arr(i).EndsWith("-") Then
        strColKey = arr(i).Substring(0, arr(i).Length - 1)
      Else
        strColKey = arr(i)
      End If

      ' Keys that are not in _htRowColumns are dropped, so an unknown column in the saved sort
      ' setting is ignored.
      If _htRowColumns.ContainsKey(strColKey) = True Then
        strTempSortCK = strTempSortCK & "," & arr(i)
      End If
    Next i

    ' No usable sort key means the row order is left unchanged.
    If strTempSortCK.Length = 0 Then Exit Sub

    strSortCK = strTempSortCK.Substring(1)
    arr = strSortCK.Split(","c)
    For i = 0 To arr.Length - 1
      If arr(i).EndsWith("+") OrElse arr(i).EndsWith("-") Then
        strColKey = arr(i).Substring(0, arr(i).Length - 1)
      Else
        strColKey = arr(i)
      End If

      dt.Columns.Add(New DataColumn(strColKey))
      ' From here on arr holds the column index of each sort key instead of its text.
      arr(i) = _htRowColumns(strColKey).intIdx
    Next i
    dt.Columns.Add(New DataColumn("rowIdx"))

    Dim rowIdx = 0
    ' The main heading row is kept at the top and left out of sorting.
    If (MainHeading = True) Then
      rowIdx += 1
    End If

    'Determine the DataType for each object
    Dim colDateType As ColumnDataType
    For j = 0 To arr.Length - 1
      colDateType = CType(RowColumns.Cells(CType(arr(j), Integer)), TblCell).DataType
      Select Case colDateType
        Case ColumnDataType.colBoolean
          dt.Columns(j).DataType = Type.GetType("System.Boolean")
        Case ColumnDataType.colDate
          dt.Columns(j).DataType = Type.GetType("System.DateTime")
        Case ColumnDataType.colInteger
          dt.Columns(j).DataType = Type.GetType("System.Decimal")
        Case ColumnDataType.colNumber
          dt.Columns(j).DataType = Type.GetType("System.Decimal")
        Case Else
          dt.Columns(j).DataType = Type.GetType("System.String")
      End Select
    Next j

    'Store all the userd-defined Key and Value of all rows into DataTable object dt
    For i = Rows.Count - 1 To rowIdx Step -1
      dr = dt.NewRow
      ' Rows are read bottom-up and inserted at position 0 of tmpTbl, so row i ends up at position
      ' i - rowIdx, the same value stored in the "rowIdx" column.
      dt.Rows.Add(dr)
      For j = 0 To arr.Length - 1
        strColVal = Rows(i).Cells(CType(arr(j), Integer)).Text
        If strColKey.Length > 0 Then

          Select Case CType(RowColumns.Cells(CType(arr(j), Integer)), TblCell).DataType
            Case ColumnDataType.colBoolean
              dr(j) = CBool(strColVal)
            Case ColumnDataType.colDate
              dr(j) = CDate(strColVal)
            Case ColumnDataType.colInteger
              If String.Compare(strColVal, String.Empty) = 0 Then
              Else
                dr(j) = CDec(strColVal)
              End If
            Case ColumnDataType.colNumber
              ' An empty number cell is left as DBNull instead of being converted.
              If String.Compare(strColVal, String.Empty) = 0 Then
              Else
                dr(j) = CDec(strColVal)
              End If
            Case Else
              dr(j) = strColVal
          End Select
        End If
      Next j
      '"rowIdx" 
      dr(j) = i - rowIdx
      'copy Row to temporary TableRow (tmpTbl)
      tmpTbl.Rows.AddAt(0, Rows(i))
    Next i

    strSortCK = strSortCK.Replace("+", String.Empty)
    ' Turns the suffixes into a DataTable sort expression, e.g. "Name+,Qty-" becomes "Name,Qty
    ' DESC".
    strSortCK = strSortCK.Replace("-", " DESC")
    Dim TblRows() As DataRow = dt.Select("", strSortCK)

    'Iterate through all rows in the datatable and assign ID to each row
    'based on the sorting sequence
    For Each dr In TblRows
      Dim tcRow As TableRow = New TableRow
      ' The last DataTable column is "rowIdx", so dr(arr.Length) gives the row's position in
      ' tmpTbl.
      i = CType(dr(arr.Length), Integer)
      Rows.Add(tmpTbl.Rows.Item(i))
      ' The stored rowIdx values are positions in tmpTbl, so an empty placeholder is put back at i
      ' to keep the positions of the other rows from shifting.
      tmpTbl.Rows.AddAt(i, tcRow)
    Next

    'Cleanup
    tmpTbl = Nothing
    arr = Nothing
    dr = Nothing
    dt = Nothing

  End Sub

  Private Sub ReorderColumn(ByVal strReorderCK As String)
    Dim i As Integer
    Dim arrTmp() As String = strReorderCK.Split(CType(",", Char))
    Dim oTblRow As Object

    If m_bolUsedRowColumns Then
      oTblRow = RowColumns
      ReorderRow(arrTmp, oTblRow)
    End If

    For i = 0 To Rows.Count - 1
      'Rows(i) is a Table Row in header
      oTblRow = Rows(i)
      ReorderRow(arrTmp, oTblRow)
    Next i

    'Cleanup
    oTblRow = Nothing
    arrTmp = Nothing
  End Sub

  Private Sub ReorderRow(ByVal arrTmp() As String, ByVal oTblRow As Object)

    Dim i, intHeaderColIdx As Integer
    Dim tcRow As Object
    Dim tcRowTmp As TableCell
    Dim strColKey As String = String.Empty

    tcRow = New TableRow

    'remove empty cell (first cell " ")
    For i = (oTblRow.Cells.Count - 1) To 0 Step -1
      tcRow.Cells.AddAt(0, oTblRow.Cells(i))
    Next i

    'reorder cell so it will be in the correct order of the spreadsheet
    For j As Integer = 0 To arrTmp.Length - 1
      '_htRowColumns 
      strColKey = arrTmp(j)

      If _htRowColumns.ContainsKey(strColKey) Then
        intHeaderColIdx = _htRowColumns(strColKey).intIdx

        ' The cell is taken out before it is added at the end: Mono's Add leaves a cell that
        ' is already in the row where it is.
        tcRowTmp = tcRow.Cells(intHeaderColIdx)
        tcRow.Cells.Remove(tcRowTmp)
        tcRow.Cells.Add(tcRowTmp)
        tcRowTmp = New TableCell
        tcRowTmp.Attributes.Add("tmpcell", "tmpcell")
        tcRow.Cells.AddAt(intHeaderColIdx, tcRowTmp)
      End If
    Next j

    'move empty cell (first cell " ") back
    For i = 0 To tcRow.Cells.Count - 1
      ' Cells marked "tmpcell" are placeholders and are discarded. The loop count is fixed before
      ' the loop starts, so each pass takes the current first cell.
      If tcRow.Cells(0).Attributes.Item("tmpcell") Is Nothing Then
        oTblRow.Cells.Add(tcRow.Cells(0))
      Else
        tcRow.Cells.Remove(tcRow.Cells(0))
      End If
    Next i

    'Cleanup
    tcRowTmp = Nothing
    tcRow = Nothing
  End Sub

  Private Sub RenderSubTable()
    Dim sbTmp As New StringBuilder(32767)
    Dim swTmp As New StringWriter(sbTmp)
    Dim htmlTmp As New HtmlTextWriter(swTmp)
    Dim strColGroupMn As String = String.Empty
    Dim strColGroupFc As String = String.Empty
    Dim intIdx As Integer
    Dim strResultArrMn As String = String.Empty

    m_sbEmptyCol = New StringBuilder(32767)
    m_bolUsedRowColumns = True
    ' This takes the header row count before the splits, and it is later used to find the column
    ' row in Header and _tblCorner.
    m_intColRowIdx = Me.Header.Rows.Count

    _tblFixedCol = New Table

    _tblCorner = New Table

    If SubtableSingleHeader = False Then
      Me.Attributes("tbl_sn") = Me.ID
      ' The client ID gets a GUID suffix so that several instances stay distinct. The plain ID is
      ' kept in "tbl_sn", and m_strId is the base for the colgroup IDs.
      Me.ID = Me.ID & "_" & Guid.NewGuid.ToString()
      m_strId = Me.ID
    End If
    ' While this AssignNameToColumn is here, the AssignNameToColumn
    ' itself can also be called if the table requires and is easier
    ' to call so that UC will not need to call this method.
    ' But if you are uncertain and make call on multiple spot, there 
    ' would be a chance to call this repetitively.
    '
    AssignNameToColumn()

    ' Saved size, visibility, sort and order settings must be applied before the table is split,
    ' because the splits copy the current cell layout.
    RestoreTblAppearance(ResizeCK, HideCK, SortCK, ReorderCK)

    'Split into 2 - Fixed Header and Content Table
    SplitFixedHeaderTable()

    'Split into 2 - Fixed Column and Content Table
    SplitFixedColTable()

    'Split into 2 - Corner and Content Table
    SplitCornerTable()

    'Remove Fixed Column and Content of Column and Header from Current Table
    SplitMainTable()

    'Format the table appearence
    FormatTable(_tblFixedCol)
    FormatTable(Me)

    'Extract HomeTable, FixedTable and FixedHeaderTable
    strColGroupMn = BuildColGroup(Me.Header.Rows(m_intColRowIdx), _intHeaderWidth)
    If FixedColCount > 0 Then
      strColGroupFc = BuildColGroup(_tblCorner.Rows(m_intColRowIdx), _intFixedColWidth)
    End If

    'Render the HTML 
    _strHeaderHTML = RenderTable(Me.Header)
    If Not IsNothing(Footer) Then
      _strFooterHTML = RenderTable(Me.Footer)
    End If

    If SubtableSingleHeader Then
      _tblFixedCol.ID = String.Empty
      Me.ID = String.Empty
    End If
    _tblFixedCol.Width = New Unit(100, UnitType.Percentage)
    Me.Width = New Unit(100, UnitType.Percentage)

    subTblBuildRowHashTable()
    If FixedColCount > 0 Then
      ' The fixed column table receives the indent and icons, and its rows are then cleared so
      ' RenderTable outputs only its shell.
      strResultArrMn = subTblRenderRows(m_htRowTree, _tblFixedCol, strColGroupFc.Replace("[ID]", String.Empty), True, True, InitalLevel)
      _tblFixedCol.Rows.Clear()
    End If
    _strFixedColHTML = RenderTable(_tblFixedCol)
    intIdx = _strFixedColHTML.IndexOf(">")
    ' Puts the colgroup and the rendered rows right after the opening table tag.
    If intIdx > -1 Then _strFixedColHTML = _strFixedColHTML.Insert(intIdx + 1, strColGroupFc.Replace("[ID]", m_strId & "_cgFc") + strResultArrMn)

    ' Only the first visible table gets the indent: the main table gets it only when there is no
    ' fixed column.
    If FixedColCount = 0 Then
      strResultArrMn = subTblRenderRows(m_htRowTree, Me, strColGroupMn.Replace("[ID]", String.Empty), False, True, InitalLevel)
    Else
      strResultArrMn = subTblRenderRows(m_htRowTree, Me, strColGroupMn.Replace("[ID]", String.Empty), False, False, InitalLevel)
    End If

    ' Rows are cleared so MyBase.Render outputs only the table shell. The rows are already in
    ' strResultArrMn.
    Rows.Clear()
    MyBase.Render(htmlTmp)
    _strMainHTML = sbTmp.ToString()
    sbTmp = Nothing
    swTmp.Dispose()
    htmlTmp.Dispose()

    ' remove ContentId = m_strID from Main table
    ' Both excel and non-excel mode have content Id
    RemoveContentIdFromMainTable()
    intIdx = _strMainHTML.IndexOf(">")
    If intIdx > -1 Then _strMainHTML = _strMainHTML.Insert(intIdx + 1, strColGroupMn.Replace("[ID]", m_strId & "_cgMn") + strResultArrMn)

    Select Case TableUIMode
      Case TableUIStyle.Table
        'nothing, we use sb to keep building for all time.
      Case TableUIStyle.Grid
        'currently same as table 
      Case TableUIStyle.Excel
        ' In Excel mode the side column rows collected in m_sbEmptyCol are wrapped into their own
        ' table.
        _strEmptyColHTML = String.Format("<table CellSpacing='0' border='0' style='width:100%'>{0}</table>", m_sbEmptyCol.ToString())
    End Select

  End Sub

  Public Function subTblRenderRows(ByVal htTmp As Hashtable, ByRef oTblTmp As Table, ByVal strColgroup As String, _
                                   ByVal bolIsFixedColTable As Boolean, ByVal bolAddIndent As Boolean, _
                                   ByVal intLevelIncrement As Int16) As String
    ' intLevelIncrement has to be Int16 (short) since we use it later as the value for the "tbl_lev" attribute of the row, and
    ' the jquery expects the data passed to the sub-tables to be a dictionary of strings.  See SubTblServices.SearchForAdditionalSubTableRows

    ' Called subTblRenderRows later again.
    ' Table have to be reset the row counted. Otherwise it will count twice when do Rows.Add again.
    If oTblTmp.Rows.Count = 0 Then
      Return String.Empty
    End If

    Dim strBuf As New StringBuilder(32767)
    Dim swTmp As New StringWriter(strBuf)
    Dim oHtmlWriter As New HtmlTextWriter(swTmp)
    Dim strTbodyBuf As New StringBuilder(32767)

    Dim intColCnt As Integer
    Dim myImage, myImagePlus, myImageMinus As Image
    Dim strDisplay As String = "none"

    ' The first row's cell count becomes the colspan of the row that holds the children.
    intColCnt = oTblTmp.Rows(0).Cells.Count

    ' Create Spacer
    myImage = New Image
    myImage.ImageUrl = constSpacer
    myImage.Height = New Unit(1, UnitType.Pixel)

    ' Create Plus and Minus Icon
    myImagePlus = New Image
    myImagePlus.ImageUrl = constImgPlus
    myImageMinus = New Image
    myImageMinus.ImageUrl = constImgMinus

    Dim oSubTblRowVar As subTblRow
    Dim oTblRow As TblRow

    ' Get all rows and sort according to Row Index
    Dim arrRows(htTmp.Count - 1) As subTblRow
    ' Hashtable order is arbitrary, so the rows are sorted by row index before rendering.
    htTmp.Values.CopyTo(arrRows, 0)

    ' **********************************************************************************************************************************************************
    ' NOTE:  Calling the Sort method in "subTblSortRowByRowIdx" class
    Dim mc As New subTblSortRowByRowIdx
    Array.Sort(arrRows, mc)
    ' **********************************************************************************************************************************************************

    Dim index As Long
    For index = 0 To arrRows.Length - 1
      oSubTblRowVar = arrRows(index)
      If bolIsFixedColTable Then
        oTblRow = CType(oSubTblRowVar.oTblFixedColRow, TblRow)
      Else
        oTblRow = CType(oSubTblRowVar.oTblMainRow, TblRow)
      End If

      ' Child rows of a collapsed node are sent hidden with display:none.
      strDisplay = CStr(IIf(oSubTblRowVar.expandNode, String.Empty, "none"))
      If bolAddIndent Then
        ' Add indent cell
        Dim strTmpLabelText As String = oTblRow.Cells(0).Text.ToString
        Dim oCurrentCellHTML As New HtmlTableCell
        ' The cell's child controls are moved out so the label text can be placed first as a
        ' LiteralControl, and then the controls are put back after it.
        While oTblRow.Cells(0).Controls.Count > 0
          oCurrentCellHTML.Controls.Add(oTblRow.Cells(0).Controls(0))
        End While
        oTblRow.Cells(0).Text = String.Empty
        ' With AllowHTML the text is used as it is. Otherwise it is HTML-encoded first. In both
        ' cases line breaks become <br>.
        oTblRow.Cells(0).Controls.Add(New LiteralControl(Utility.ConvCRtoBR(CType(IIf(CType(oTblRow.Cells(0), TblCell).AllowHTML, strTmpLabelText, Utility.ConvToHTML(strTmpLabelText, True, False)), String))))
        While oCurrentCellHTML.Controls.Count > 0
          oTblRow.Cells(0).Controls.Add(oCurrentCellHTML.Controls(0))
        End While
        oCurrentCellHTML = Nothing
        ' An existing CT value is kept, but CV is always overwritten with the label text.
        If oTblRow.Cells(0).Attributes("CT") Is Nothing OrElse String.Compare(oTblRow.Cells(0).Attributes("CT"), String.Empty) = 0 Then
          oTblRow.Cells(0).Attributes("CT") = strTmpLabelText
        End If
        oTblRow.Cells(0).Attributes("CV") = strTmpLabelText

        ' Add Plus and Minus Icon
        If oSubTblRowVar.expand Then
          ' The indent is 10 px per level beyond the first plus 1, e.g. level 3 gives 21 px.
          myImage.Width = New Unit(((intLevelIncrement - 1) * 10) + 1, UnitType.Pixel)
          myImagePlus.Attributes.Add("hspace", "3")
          myImageMinus.Attributes.Add("hspace", "3")
          myImagePlus.CssClass = "imgStExp"
          myImageMinus.CssClass = "imgStExp"
          If oSubTblRowVar.expandNode Then
            oTblRow.Cells(0).Controls.AddAt(0, myImageMinus)
          Else
            oTblRow.Cells(0).Controls.AddAt(0, myImagePlus)
          End If
          ' add indent for single spreadsheet header
          If SubtableSingleHeader Then
            ' The spacer is inserted at position 0 after the icon, so it comes before the icon.
            oTblRow.Cells(0).Controls.AddAt(0, myImage)
          End If
        Else
          ' add indent for single spreadsheet header
          If SubtableSingleHeader Then
            ' Rows without an icon get 15 px more, e.g. level 1 gives 16 px.
            myImage.Width = New Unit(((intLevelIncrement - 1) * 10) + 1 + 15, UnitType.Pixel)
            oTblRow.Cells(0).Controls.AddAt(0, myImage)
          End If
        End If
        oTblRow.Cells(0).HorizontalAlign = HorizontalAlign.NotSet
      End If

      ' Cannot set Session in fixed column table
      If bolIsFixedColTable = False Then
        ' Only main table rows get tbl_ppid and tbl_lev.
        oTblRow.Attributes.Add("tbl_ppid", oSubTblRowVar.ppid)
        oTblRow.Attributes.Add("tbl_lev", intLevelIncrement.ToString)
        If TableUIMode = TableUIStyle.Excel Then
          ' In Excel mode each main row is mirrored in the side column with id "e" plus the row id
          ' and the same height, and the nesting follows the same tbody, tr and td structure so
          ' the rows line up.
          m_sbEmptyCol.AppendFormat("<tbody><tr id=""e{0}"" PID=""{1}"" style=""height:{2}""><td>&nbsp;</td></tr>", oSubTblRowVar.oTblMainRow.id, oSubTblRowVar.pid, oTblRow.Height.ToString)
          m_sbEmptyCol.AppendFormat("<tr style=""display:{0}""><td style=""border:0px; padding:0px;"">", strDisplay)
        End If
      End If

      oTblRow.RenderControl(oHtmlWriter)
      ' Added Tbody
      strTbodyBuf.Append("<tbody>")
      ' strBuf holds only this row's HTML because it is emptied at the end of each pass.
      strTbodyBuf.Append(strBuf.ToString)

      ' Add Row to contain the child rows
      strTbodyBuf.AppendFormat("<tr style=""display:{0}""><td colspan=""{1}"" style=""border:0px; padding:0px;"">", strDisplay, intColCnt.ToString)

      ' Add Child Sub-table
      If oSubTblRowVar.htChild.Count > 0 Then
        ' Add the row for the next xml data file
        If bolIsFixedColTable = False AndAlso TableUIMode = TableUIStyle.Excel Then
          m_sbEmptyCol.Append("<table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""0"" >")
        End If
        strTbodyBuf.Append("<table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""0"" >")

        strTbodyBuf.Append(strColgroup)
        ' The recursion passes the same oTblTmp, so the empty-table check at the top does not stop
        ' nested levels, and the level goes up by one.
        strTbodyBuf.Append(subTblRenderRows(oSubTblRowVar.htChild, oTblTmp, strColgroup, bolIsFixedColTable, bolAddIndent, CType((intLevelIncrement + 1), Int16)))
        If bolIsFixedColTable = False AndAlso TableUIMode = TableUIStyle.Excel Then
          m_sbEmptyCol.Append("</table>")
        End If
        strTbodyBuf.Append("</table>")
      End If
      If bolIsFixedColTable = False AndAlso TableUIMode = TableUIStyle.Excel Then
        m_sbEmptyCol.Append("</td></tr></tbody>")
      End If
      strTbodyBuf.Append("</td></tr>")
      strTbodyBuf.Append("</tbody>")
      'clear the string buffer
      strBuf.Remove(0, strBuf.Length)
    Next

    Return strTbodyBuf.ToString()

  End Function

End Class
