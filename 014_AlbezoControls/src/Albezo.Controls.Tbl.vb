' Exports the table control's contents as a downloadable spreadsheet in two forms. ExportData
' writes the header table, a row of column captions and the body rows into a ClosedXML workbook.
' It types each body cell through FormatCellForExcel, using that column's data type, and streams
' the result as .xlsx. ExportData2 copies the same three parts into a plain Table with copyRow and
' sends the rendered HTML as an .xls download. Both read a cell's Text first and fall back to
' TblCell CellValue when Text is empty, and both pair cells with column definitions by position.
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.IO

Imports Albezo.CommonServices
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.MemCache
Imports Albezo.Controls.Search
Imports ClosedXML.Excel
Imports Albezo.CommonServices.Extensions

Partial Public Class Tbl
  Inherits Table

#Region "Constructor"

  ''' <summary>
  ''' tbl control constructor, set default value of some important properties
  ''' </summary>
  Public Sub New(ByVal oPageRef As Page)
    TableUIMode = TableUIStyle.Table
    RowColumns = New TblRow

    ' Reads the language header straight from the server variables; unlike the other constructor,
    ' this overload leaves RootPath unset.
    AcceptLanguage = oPageRef.Request.ServerVariables("HTTP_ACCEPT_LANGUAGE")
    oPage = oPageRef
    oReq = oPageRef.Request
    ' Case-insensitive comparison of the browser name with "IE".
    IsIE = String.Compare(oPageRef.Request.Browser.Browser, "IE", True) = 0

    ' Query-string values are captured once, at construction; a key missing from the query string
    ' gives Nothing.
    Rid = oReq.QueryString("rid")
    Sno = oReq.QueryString("sno")
    Ui = oReq.QueryString("ui")
    ResourceId = oReq.QueryString("resourceid")
    SessionId = oReq.QueryString("sessionid")
    ResetCK = oReq.QueryString("resetCK")
  End Sub

  ''' <summary>
  ''' tbl control constructor, set default value of some important properties
  ''' </summary>
  Public Sub New(ByVal strRootPath As String, ByVal strAcceptLanguage As String, ByVal oPageRef As Page, ByVal oReqRef As HttpRequest, ByVal bolIsIE As Boolean)
    TableUIMode = TableUIStyle.Table
    RowColumns = New TblRow
    ' The caller supplies the root path, language, request and browser flag instead of having them
    ' derived from the page.
    RootPath = strRootPath
    AcceptLanguage = strAcceptLanguage
    oPage = oPageRef
    oReq = oReqRef
    IsIE = bolIsIE

    Rid = oReq.QueryString("rid")
    Sno = oReq.QueryString("sno")
    Ui = oReq.QueryString("ui")
    ResourceId = oReq.QueryString("resourceid")
    SessionId = oReq.QueryString("sessionid")
    ResetCK = oReq.QueryString("resetCK")
  End Sub
#End Region

  ''' <summary>
  ''' Appends a copy of each row of tmpCopyTbl to tmpTbl, keeping only each cell's text and column
  ''' span and dropping any other styling. A non-empty strBgColor gives every copied cell a
  ''' light-gray background.
  ''' </summary>
  Private Sub copyRow(ByRef tmpTbl As Table, ByVal tmpCopyTbl As Table, ByVal strBgColor As String)

    Dim kRow As Int16
    Dim kCell As Int16
    Dim newRow As TableRow
    Dim newCell As TableCell

    For kRow = 0 To tmpCopyTbl.Rows.Count - 1

      newRow = New TableRow
      For kCell = 0 To tmpCopyTbl.Rows(kRow).Cells.Count - 1
        newCell = New TableCell
        If Not String.IsNullOrEmpty(strBgColor) Then
          newCell.Style.Add("background-color", "rgb(238, 238, 238)")
        End If

        ' A cell with empty Text is read through TblCell.CellValue, so such cells must be TblCell
        ' instances or the cast throws.
        If String.IsNullOrEmpty(tmpCopyTbl.Rows(kRow).Cells(kCell).Text) Then
          newCell.Text = CType(tmpCopyTbl.Rows(kRow).Cells(kCell), TblCell).CellValue
        Else
          newCell.Text = tmpCopyTbl.Rows(kRow).Cells(kCell).Text
        End If

        newCell.ColumnSpan = tmpCopyTbl.Rows(kRow).Cells(kCell).ColumnSpan
        newRow.Cells.Add(newCell)

      Next kCell

      tmpTbl.Rows.Add(newRow)

    Next kRow

  End Sub

  ''' <summary>
  ''' Format the TblCell for excel export.
  ''' </summary>
  Private Sub FormatCellForExcel(ByRef oCell As TblCell, ByVal oCol As TblColumn, ByVal oIXLCell As IXLCell)
    ' Writes one body cell into the worksheet cell, typed by the column's DataType and trying
    ' CellValue before Text.
    Try
      Dim oTblCell As TblCell = oCell
      Dim colDataType As ColumnDataType = oCol.DataType
      Dim iBooleanVal As Integer
      Select Case colDataType
        Case ColumnDataType.colBoolean
          ' Starts at 0 (false) and changes only on "true"/"1"; for example, CellValue "True"
          ' gives 1, while Text "yes" matches nothing and stays 0.
          iBooleanVal = 0
          If CType(oTblCell.CellValue, String).ToLower = "true" OrElse (CType(oTblCell.CellValue, String) = "1") Then
            iBooleanVal = 1
          ElseIf oTblCell.Text.ToLower = "true" OrElse (oTblCell.Text = "1") Then
            iBooleanVal = 1
          ElseIf CType(oTblCell.CellValue, String).ToLower = "false" OrElse (CType(oTblCell.CellValue, String) = "0") Then
            iBooleanVal = 0
          ElseIf oTblCell.Text.ToLower = "false" OrElse (oTblCell.Text = "0") Then
            iBooleanVal = 0
          End If
          oIXLCell.DataType = XLDataType.Boolean
          oIXLCell.SetValue(iBooleanVal)
        Case ColumnDataType.colInteger
          Dim decimalVal As Decimal
          Dim hasValue As Boolean = False
          ' If neither CellValue nor Text is numeric, the cell is still typed Number but left
          ' blank.
          If IsNumeric(oTblCell.CellValue) Then
            decimalVal = CType(oTblCell.CellValue, Decimal)
            hasValue = True
          ElseIf IsNumeric(oTblCell.Text) Then
            decimalVal = CType(oTblCell.Text, Decimal)
            hasValue = True
          End If
          oIXLCell.DataType = XLDataType.Number
          If hasValue Then oIXLCell.SetValue(decimalVal)
        Case ColumnDataType.colNumber
          Dim decimalVal As Decimal
          Dim hasValue As Boolean = False
          If IsNumeric(oTblCell.CellValue) Then
            decimalVal = oTblCell.CellValue
            hasValue = True
          ElseIf IsNumeric(oTblCell.Text) Then
            decimalVal = CType(oTblCell.Text, Decimal)
            hasValue = True
          End If
          oIXLCell.DataType = XLDataType.Number
          If hasValue Then oIXLCell.SetValue(decimalVal)
        Case ColumnDataType.colDate
          Dim dateTimeValue As Date
          Dim hasValue As Boolean = False
          If IsDate(oTblCell.CellValue) Then
            dateTimeValue = CType(oTblCell.CellValue, Date)
            hasValue = True
          ElseIf IsDate(oTblCell.Text) Then
            dateTimeValue = CType(oTblCell.Text, Date)
            hasValue = True
          End If
          oIXLCell.DataType = XLDataType.DateTime
          ' The date goes in as a short-date string produced by FormatDateTime, not as a Date
          ' value.
          If hasValue Then oIXLCell.SetValue(FormatDateTime(dateTimeValue, Microsoft.VisualBasic.DateFormat.ShortDate))
        Case Else
          ' Every other data type exports the cell's displayed Text unchanged.
          Dim textValue As String = oCell.Text
          oIXLCell.SetValue(textValue)
      End Select
      oTblCell = Nothing
    Catch ex As Exception
      ' Failures are logged to the event log, then rethrown with the method name as a prefix,
      ' which stops the whole export.
      Utility.RaiseErrorToEventLog(Utility.CPEventSource.CPGrid, EventLogEntryType.Error, ex)
      Throw New Exception("FormatCellForExcel>" & ex.Message, ex)
    End Try
  End Sub

  Public Sub ExportData(ByRef oRes As HttpResponse)
    Dim wb As XLWorkbook = New XLWorkbook
    Dim XLWorkSheet As IXLWorksheet = wb.Worksheets.Add("export")
    ' ClosedXML rows and columns are 1-based. rowIndex is Integer, so header, caption and data rows
    ' together may pass 32767.
    Dim rowIndex As Integer = 1
    Dim colIndex As Short = 1
    Dim strTmp As String
    Dim oTblCell As TblCell
    ' Header rows: each cell starts at colIndex. For example, a cell with ColumnSpan 3 that starts
    ' at column 2 is merged across columns 2–4 and centered, and the next cell starts at column 5.
    For kRow As Int16 = 0 To _tblHeader.Rows.Count - 1
      colIndex = 1
      XLWorkSheet.Row(rowIndex).Style.Fill.SetBackgroundColor(XLColor.LightGray)
      For kCell As Int16 = 0 To _tblHeader.Rows(kRow).Cells.Count - 1


        If String.IsNullOrEmpty(_tblHeader.Rows(kRow).Cells(kCell).Text) Then
          strTmp = CType(_tblHeader.Rows(kRow).Cells(kCell), TblCell).CellValue
        Else
          strTmp = _tblHeader.Rows(kRow).Cells(kCell).Text
        End If

        If _tblHeader.Rows(kRow).Cells(kCell).ColumnSpan > 1 Then
          XLWorkSheet.Range(rowIndex, colIndex, rowIndex, colIndex + _tblHeader.Rows(kRow).Cells(kCell).ColumnSpan - 1).Merge().SetValue(strTmp)
          XLWorkSheet.Range(rowIndex, colIndex, rowIndex, colIndex + _tblHeader.Rows(kRow).Cells(kCell).ColumnSpan - 1).Merge().Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Center
        Else
          XLWorkSheet.Cell(rowIndex, colIndex).SetValue(strTmp)
          XLWorkSheet.Cell(rowIndex, colIndex).Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Center
        End If
        colIndex += _tblHeader.Rows(kRow).Cells(kCell).ColumnSpan
      Next kCell
      rowIndex += 1
    Next kRow
    ' A single gray row of column captions, taken from each _rowColumns cell's CellValue and
    ' written to 1-based columns.
    XLWorkSheet.Row(rowIndex).Style.Fill.SetBackgroundColor(XLColor.LightGray)
    For kCell As Int16 = 0 To _rowColumns.Cells.Count - 1
      XLWorkSheet.Cell(rowIndex, kCell + 1).SetValue(CType(_rowColumns.Cells(kCell), TblCell).CellValue)
    Next
    rowIndex += 1
    For kRow As Integer = 0 To Me.Rows.Count - 1
      For kCell As Int16 = 0 To Me.Rows(kRow).Cells.Count - 1
        oTblCell = CType(Me.Rows(kRow).Cells(kCell), TblCell)
        ' When m_intType is 1, the cell's text and value are refreshed through eTblCell before
        ' formatting; oTblCell refers to the same object, so the refreshed values are the ones
        ' exported.
        If m_intType = 1 Then
          CType(Me.Rows(kRow).Cells(kCell), eTblCell).SetTextAndValueForMPDD()
        End If
        ' Body cell kCell is formatted with column definition kCell, so a row must not have more
        ' cells than _rowColumns.
        FormatCellForExcel(oTblCell, CType(_rowColumns.Cells(kCell), TblColumn), XLWorkSheet.Cell(rowIndex, kCell + 1))
      Next
      rowIndex += 1
    Next


    Dim r As HttpResponse = oRes
    r.Clear()
    r.ContentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
    ' The download file name is the control's ID.
    r.AddHeader("content-disposition", "attachment;filename=""" & Me.ID & ".xlsx""")

    Using ms As MemoryStream = New MemoryStream()

      ' The workbook is saved to memory first and then copied to the response output stream.
      wb.SaveAs(ms)
      ms.WriteTo(r.OutputStream)
      ms.Close()
    End Using
    wb.Dispose()
  End Sub
  ''' <summary>
  ''' Sends the table as an HTML document labelled as an Excel .xls file with a fixed file name,
  ''' buffered and then ended.
  ''' </summary>
  Public Sub ExportData2(ByRef oRes As HttpResponse)
    Dim strBuffer As StringBuilder = New StringBuilder(32767)

    oRes.Clear()
    oRes.Buffer = True
    oRes.AddHeader("Content-Disposition", "attachment;charset=utf-8;filename=AlbezoCPGridTable.xls")
    oRes.ContentType = "application/vnd.ms-excel"

    With strBuffer
      .Append("<HTML xmlns:v=""urn:schemas-microsoft-com:vml"">")
      .Append("<HEAD>")
      .Append("<meta http-equiv=Content-Type content=""text/html; charset=utf-8"">")
      .Append("</HEAD>")
      .Append("<BODY>")

      Dim tmpTbl As New Table
      ' Order of the copy: gray header rows, then a gray row of column captions, then the body
      ' rows with no background.
      copyRow(tmpTbl, _tblHeader, "rgb(238, 238, 238)")

      Dim kCell As Int16
      Dim newRow As New TableRow
      Dim newCell As TableCell
      For kCell = 0 To _rowColumns.Cells.Count - 1
        newCell = New TableCell
        newCell.Style.Add("background-color", "rgb(238, 238, 238)")
        newCell.Text = CType(_rowColumns.Cells(kCell), TblCell).CellValue
        newRow.Cells.Add(newCell)
      Next kCell

      tmpTbl.Rows.Add(newRow)

      copyRow(tmpTbl, Me, "")

      .Append(RenderTable(tmpTbl))
      .Append("</BODY>")
      .Append("</HTML>")

    End With
    oRes.Write(strBuffer.ToString)
    ' Ending the response stops any further page output from being appended to the downloaded
    ' file.
    oRes.End()
  End Sub



End Class
