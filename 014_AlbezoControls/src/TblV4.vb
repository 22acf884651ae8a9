' Builds and post-processes the rows of the partial Tbl table control. BuildTblRow turns one data
' record into a TblRow, taking row attributes from RowParams and per-column metadata from a
' template row, then appends it to the table. CreateSummaryLineFooter produces a totals row that
' lines up with the header cells and puts it at the top of a footer table. ProcessIndent rewrites
' one column of a built table so each row's content is padded, or drawn with tree connector cells,
' according to its indent level. LoadPageContent fills _hColStrings and the date-format strings
' that other members read, so it has to run before any code that uses them.
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Enumerations
Imports System.Web.UI.HtmlControls

Partial Public Class Tbl
    Inherits System.Web.UI.WebControls.Table
#Region " Property Defines"
#End Region
#Region " Script - ProcessIndent"
    ''' <summary>
    ''' Rewrites column iCellIdx of every row of oTable. arrIndentLevel must hold one level per row,
    ''' indexed by row, where 0 means not indented. Space mode pads the cell by its level, and Line
    ''' mode wraps the content in a nested table of connector cells. In both modes the cell's child
    ''' controls and Text are gathered, Text is cleared, and everything is re-added in a new order.
    ''' </summary>
    Private Sub ProcessIndent(ByRef oTable As Table, ByVal iCellIdx As Int16, ByRef arrIndentLevel As Int16(), ByVal intMaxIndentDepth As Int16)
        Dim iRowIdx As Int16
        Dim iLoopIdx, iTmpIdx, iSecondCount As Int16
        ' Holds one slot per indent level from 0 to intMaxIndentDepth, since the VB bound is
        ' inclusive. Each slot stores the row index of the next sibling at that level, or the
        ' current row when it is the last sibling; all slots start at 0.
        Dim arrHorizontalIndentHdr As Int16() = New Int16(intMaxIndentDepth) {}
        Dim oBuff As LiteralControl
        Dim strIndentImg As String = constSpacer
        Dim strContent As String
        Dim strDisplay As String
        Dim bFirstTimeLineCellExist As Boolean
        Dim iLenCol As Int16
        Dim oIndentCell As TableCell
        Dim strType As String
        Dim iLeftOver As Integer
        Select Case IndentMode
            Case IndentStyle.Space
                For iRowIdx = 0 To oTable.Rows.Count - 1
                    ' Space mode changes only indented rows; level-0 rows keep their content as it
                    ' is.
                    If arrIndentLevel(iRowIdx) <> 0 Then
                        strContent = oTable.Rows(iRowIdx).Cells(iCellIdx).Text.ToString
                        ' strDisplay escapes the angle brackets, and unless the cell allows HTML
                        ' this escaped form is what gets emitted.
                        strDisplay = strContent.Replace("<", "&lt;").Replace(">", "&gt;")
                        If CType(oTable.Rows(iRowIdx).Cells(iCellIdx), TblCell).AllowHTML = False Then
                            strContent = strDisplay
                        End If
                        oIndentCell = New TableCell
                        ' Each pass takes Controls(0). Moving an image into oIndentCell, or
                        ' removing a literal, takes it out of the cell, so the next child slides
                        ' to index 0 and the loop walks the children in their original order.
                        For iLoopIdx = 0 To oTable.Rows(iRowIdx).Cells(iCellIdx).Controls.Count - 1
                            strType = oTable.Rows(iRowIdx).Cells(iCellIdx).Controls(0).GetType().Name.ToUpper
                            If strType = "IMAGE" Then
                                ' absMiddle centres the icon vertically against the text.
                                CType(oTable.Rows(iRowIdx).Cells(iCellIdx).Controls(0), Image).Attributes("align") = "absMiddle"
                                oIndentCell.Controls.Add(oTable.Rows(iRowIdx).Cells(iCellIdx).Controls(0))
                            ElseIf strType = "LITERALCONTROL" Then
                                'When the text is long, the paging function is not accurate.
                                'So we make a hack here by adding the stydle Height:100% to make sure it will work. 
                                oBuff = New LiteralControl("<span style=""vertical-Align:middle;height:100%"">" & CType(oTable.Rows(iRowIdx).Cells(iCellIdx).Controls(0), LiteralControl).Text & "</span>")
                                oTable.Rows(iRowIdx).Cells(iCellIdx).Controls.RemoveAt(0)
                                oIndentCell.Controls.Add(oBuff)
                            End If
                        Next iLoopIdx
                        ' Text was read earlier and is re-added at the end as a literal, so
                        ' clearing it here keeps it from appearing twice.
                        oTable.Rows(iRowIdx).Cells(iCellIdx).Text = String.Empty

                        ' Padding grows by 18px per level, minus 9: level 1 gives 9px and level 3
                        ' gives 45px.
                        oTable.Rows(iRowIdx).Cells(iCellIdx).Controls.Add(New LiteralControl("<span style=""padding-left:" & ((arrIndentLevel(iRowIdx) * 18) - 9).ToString & "px; Height:100%;"">&nbsp;</span>"))
                        ' Each Add takes oIndentCell.Controls(0) away from the holder, which puts
                        ' the gathered controls back in their original order after the padding
                        ' span.
                        For iLoopIdx = 0 To oIndentCell.Controls.Count - 1
                            oTable.Rows(iRowIdx).Cells(iCellIdx).Controls.Add(oIndentCell.Controls(0))
                        Next iLoopIdx
                        oTable.Rows(iRowIdx).Cells(iCellIdx).Controls.Add(New LiteralControl(strContent))
                    End If
                Next
            Case IndentStyle.Line
                For iRowIdx = 0 To oTable.Rows.Count - 1
                    bFirstTimeLineCellExist = False
                    If arrIndentLevel(iRowIdx) <> 0 Then
                        ' The stored sibling index for this level is stale once this row has
                        ' reached it, so it is recomputed here. Deeper descendants are skipped,
                        ' then the next row at the same level is recorded, or this row itself if
                        ' the run ends or goes shallower. With levels [1,2,2,1], row 0 stores 3
                        ' for level 1 and row 1 stores 2 for level 2.
                        If arrHorizontalIndentHdr(arrIndentLevel(iRowIdx)) <= iRowIdx Then
                            iSecondCount = iRowIdx + 1
                            While iSecondCount < arrIndentLevel.Length AndAlso arrIndentLevel(iSecondCount) > arrIndentLevel(iRowIdx)
                                iSecondCount = iSecondCount + 1
                            End While
                            If iSecondCount < arrIndentLevel.Length AndAlso arrIndentLevel(iSecondCount) = arrIndentLevel(iRowIdx) Then
                                arrHorizontalIndentHdr(arrIndentLevel(iRowIdx)) = iSecondCount
                            Else
                                arrHorizontalIndentHdr(arrIndentLevel(iRowIdx)) = iRowIdx
                            End If
                        End If
                        ' The content cell spans both rows of the nested table, so the connector
                        ' cells beside it can use a top half and a bottom half.
                        Dim oIndentCells As TableCell = New TableCell()
                        oIndentCells.RowSpan = 2
                        oIndentCells.VerticalAlign = VerticalAlign.Middle
                        ' Every child is moved into the content cell whatever its type, again
                        ' always through index 0.
                        For iLoopIdx = 0 To oTable.Rows(iRowIdx).Cells(iCellIdx).Controls.Count - 1
                            strType = oTable.Rows(iRowIdx).Cells(iCellIdx).Controls(0).GetType().Name.ToUpper

                            If strType = "IMAGE" Then
                                CType(oTable.Rows(iRowIdx).Cells(iCellIdx).Controls(0), Image).Attributes("align") = "absMiddle"
                            End If
                            oIndentCells.Controls.Add(oTable.Rows(iRowIdx).Cells(iCellIdx).Controls(0))
                        Next iLoopIdx
                        strContent = oTable.Rows(iRowIdx).Cells(iCellIdx).Text.ToString
                        strDisplay = strContent.Replace("<", "&lt;").Replace(">", "&gt;")
                        If CType(oTable.Rows(iRowIdx).Cells(iCellIdx), TblCell).AllowHTML = False Then
                            strContent = strDisplay
                        End If
                        oIndentCells.Controls.Add(New LiteralControl(strContent))
                        oTable.Rows(iRowIdx).Cells(iCellIdx).Text = ""
                        ' After the move, the content cell is the original cell's only child, and
                        ' the connector literals below are inserted in front of it.
                        oTable.Rows(iRowIdx).Cells(iCellIdx).Controls.Add(oIndentCells)

                        ' iTmpIdx is the insertion point for the next connector. iLeftOver is the
                        ' level of the last vertical line drawn, so each width covers only the
                        ' levels since that line.
                        iTmpIdx = 0
                        iLeftOver = 1
                        For iLoopIdx = 1 To arrIndentLevel(iRowIdx)
                            ' A level whose next sibling lies below this row still needs a
                            ' vertical line through this row. Continuing [1,2,2,1], row 1 draws
                            ' level 1 with width "1" and level 2 at 13px, while row 2 draws only
                            ' level 1.
                            If (arrHorizontalIndentHdr(iLoopIdx) > iRowIdx) Then
                                iLenCol = (iLoopIdx - iLeftOver) * 13
                                ' A computed width of zero is written as 1px.
                                oTable.Rows(iRowIdx).Cells(iCellIdx).Controls.AddAt(iTmpIdx, New LiteralControl("<td rowspan=2 class='FHL' style='width:" + IIf(iLenCol > 0, iLenCol.ToString(), "1") + "px;'><img src='" + strIndentImg + "' /></td>"))
                                iLeftOver = iLoopIdx
                                iTmpIdx = iTmpIdx + 1
                            End If
                        Next iLoopIdx
                        ' When this row is the last sibling at its own level, it gets a
                        ' horizontal-line cell without rowspan; row 2 of [1,2,2,1] gets one 13px
                        ' wide.
                        If (arrHorizontalIndentHdr(arrIndentLevel(iRowIdx)) = iRowIdx) Then
                            iLenCol = (arrIndentLevel(iRowIdx) - iLeftOver) * 13
                            oTable.Rows(iRowIdx).Cells(iCellIdx).Controls.AddAt(iTmpIdx, New LiteralControl("<td class='HHL' style='width:" + IIf(iLenCol > 0, iLenCol.ToString(), "1") + "px;'><img src='" + strIndentImg + "' /></td>"))
                            bFirstTimeLineCellExist = True
                            iTmpIdx = iTmpIdx + 1
                        End If
                        ' The closing vertical-line cell sits between the connectors and the
                        ' content cell.
                        oTable.Rows(iRowIdx).Cells(iCellIdx).Controls.AddAt(iTmpIdx, New LiteralControl("<td rowspan=2 class='VL'></td>"))

                        ' The wrapper table goes in front of everything else, so the connectors,
                        ' the content cell and the closing tag render inside its first row. Its
                        ' height is the row height less 2.
                        oTable.Rows(iRowIdx).Cells(iCellIdx).Controls.AddAt(0, New LiteralControl("<table class='indent' border=0 cellpadding=0 cellspacing=0 width=100% height=" & (oTable.Rows(iRowIdx).Height.Value - 2).ToString & "><tr id='trIndent' height='50%'>"))
                        oTable.Rows(iRowIdx).Cells(iCellIdx).Controls.Add(New LiteralControl("</tr>"))


                        ' Only the HHL cell lacks rowspan, so a second half-row is needed only
                        ' then, to hold the cell beneath it.
                        If bFirstTimeLineCellExist Then
                            oTable.Rows(iRowIdx).Cells(iCellIdx).Controls.Add(New LiteralControl("<tr id='trIndent' height='50%'><td><img src='" & strIndentImg & "' /></td></tr>"))
                        End If

                        oTable.Rows(iRowIdx).Cells(iCellIdx).Controls.Add(New LiteralControl("</table>"))
                    Else

                        ' Level-0 rows in Line mode get the same gather-and-reappend treatment,
                        ' but without connectors.
                        strContent = oTable.Rows(iRowIdx).Cells(iCellIdx).Text.ToString
                        strDisplay = strContent.Replace("<", "&lt;").Replace(">", "&gt;")
                        If CType(oTable.Rows(iRowIdx).Cells(iCellIdx), TblCell).AllowHTML = False Then
                            strContent = strDisplay
                        End If
                        Dim oNoneIndentCells As TableCell = New TableCell()

                        For iLoopIdx = 0 To oTable.Rows(iRowIdx).Cells(iCellIdx).Controls.Count - 1
                            strType = oTable.Rows(iRowIdx).Cells(iCellIdx).Controls(0).GetType().Name.ToUpper
                            If strType = "IMAGE" Then
                                CType(oTable.Rows(iRowIdx).Cells(iCellIdx).Controls(0), Image).Attributes("align") = "absMiddle"
                                oNoneIndentCells.Controls.Add(oTable.Rows(iRowIdx).Cells(iCellIdx).Controls(0))
                            ElseIf strType = "LITERALCONTROL" Then
                                'When the text is long, the paging function is not accurate.
                                'So we make a hack here by adding the stydle Height:100% to make sure it will work. 
                                If iRowIdx <> 0 Then
                                    oBuff = New LiteralControl("<span style=""vertical-Align:middle;height:100%"">" & CType(oTable.Rows(iRowIdx).Cells(iCellIdx).Controls(0), LiteralControl).Text & "</span>")
                                    oTable.Rows(iRowIdx).Cells(iCellIdx).Controls.RemoveAt(0)
                                    oNoneIndentCells.Controls.Add(oBuff)
                                Else
                                    ' On the first row the literal is wrapped in a clipped span
                                    ' sized from the row. A 25px row gives a line-height of
                                    ' CInt(21) = 21px, and a 200px cell gives a 192px width on
                                    ' pass 0, with 18px less for each later pass.
                                    oBuff = New LiteralControl("<span style=""LINE-HEIGHT:" & CInt(oTable.Rows(iRowIdx).Height.Value * 0.84).ToString & "px; width:" & (oTable.Rows(iRowIdx).Cells(iCellIdx).Width.Value - 8 - (iLoopIdx * 18)).ToString & "px;height:" & oTable.Rows(iRowIdx).Height.Value.ToString & "px;overflow: hidden;text-overflow:clip"">" & CType(oTable.Rows(iRowIdx).Cells(iCellIdx).Controls(0), LiteralControl).Text & "</span>")
                                    oTable.Rows(iRowIdx).Cells(iCellIdx).Controls.RemoveAt(0)
                                    oNoneIndentCells.Controls.Add(oBuff)
                                End If
                            End If
                        Next iLoopIdx
                        oTable.Rows(iRowIdx).Cells(iCellIdx).Text = String.Empty
                        ' A 1px span takes the place of the padding used for indented rows.
                        oTable.Rows(iRowIdx).Cells(iCellIdx).Controls.Add(New LiteralControl("<span style=""WIDTH:1px;Height:100%;""></span>"))

                        For iLoopIdx = 0 To oNoneIndentCells.Controls.Count - 1
                            oTable.Rows(iRowIdx).Cells(iCellIdx).Controls.Add(oNoneIndentCells.Controls(0))
                        Next iLoopIdx
                        oTable.Rows(iRowIdx).Cells(iCellIdx).Controls.Add(New LiteralControl(strContent))
                    End If
                Next iRowIdx
        End Select

    End Sub
#End Region
    ''' <summary>
    ''' Renders the control through Render into a StringWriter with a 32767-character initial
    ''' buffer. The result is set to the empty string first, and only the Catch branch replaces it,
    ''' with the marker text followed by the exception message.
    ''' </summary>
    Friend Overridable Function CallRenderTbl() As String
        Dim oStrWriter As IO.StringWriter = New IO.StringWriter(New StringBuilder(32767))
        Dim oHtmlWriter As HtmlTextWriter = New HtmlTextWriter(oStrWriter)
        CallRenderTbl = String.Empty
        Try
            Render(oHtmlWriter)
            oStrWriter.Close()
        Catch ex As Exception
            CallRenderTbl = "CallRenderTbl>" & ex.Message
        End Try
    End Function
#Region "     Script - LoadPageContent  "

    ''' <summary>
    ''' Sets the locale from AcceptLanguage and loads the localized strings for the listed IDs into
    ''' _hColStrings. It then derives m_strDateFormat and _strInvDateMsg from those strings.
    ''' </summary>
    Private Sub LoadPageContent()
        oGlobal = New Globalization()
        With oGlobal
            .CP_SetLocale(AcceptLanguage)
            _hColStrings = oGlobal.GetStrings(.LangId, .CodeId, {"94944", "94945", "94946", "94947", "94948", "94952", "97232",
                "93617", "94953", "94954", "70490", "75075", "60151", "40415", "40416", "40417", "40418", "40419", "40420",
                "40421", "40776", "40777", "40778", "40779", "40781", "40775", "41836", "97882", "97883", "40170", "40171",
                "81101", "41391", "81233", "81234", "43113", "43114", "43115", "95381", "91489", "91247", "91246", "91245",
                "62565", "50398", "51018", "51020", "52275", "56431", "56432", "56433"})
            ' The culture's short date pattern is lowercased so its d, m and y runs can be
            ' matched. For each letter, the first run found is replaced by a localized token, and
            ' so is every other occurrence of that same text.
            m_strDateFormat = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower
            m_strDateFormat = m_strDateFormat.Replace(Regex.Match(m_strDateFormat, "d+", RegexOptions.IgnoreCase).Value, _hColStrings("91247"))
            m_strDateFormat = m_strDateFormat.Replace(Regex.Match(m_strDateFormat, "m+", RegexOptions.IgnoreCase).Value, _hColStrings("91246"))
            m_strDateFormat = m_strDateFormat.Replace(Regex.Match(m_strDateFormat, "y+", RegexOptions.IgnoreCase).Value, _hColStrings("91245"))
            ' The single letters y, m and d in the derived format are swapped, in that order, for
            ' further localized strings, and the result becomes the argument of message 93464.
            _strInvDateMsg = .GetDString(.LangId, .CodeId, "93464", {m_strDateFormat.Replace("y", _hColStrings("43115")).Replace("m", _hColStrings("43114")).Replace("d", _hColStrings("43113"))})
        End With
    End Sub
#End Region
#Region "Script - Create Summary Line Footer"
    ''' <summary>
    ''' Builds one footer row with a cell for each header cell of oHeaderRow, filling numeric
    ''' columns from arrSummary, whose entry i belongs to header cell i. The row goes to the top of
    ''' _tblFixedColFt when iFixedColOrMainTable is 0, or of Footer when it is 1; any other value
    ''' inserts it nowhere.
    ''' </summary>
    Private Sub CreateSummaryLineFooter(ByRef oHeaderRow As TableRow, ByVal iFixedColOrMainTable As Integer, ByVal arrSummary As List(Of Decimal))
        If Not AllowSummaryLine Then Exit Sub
        ' The row is built inside a scratch table and moved into the target table at the end.
        Dim tblTmpHd As Table = New Table()
        Dim oFt As TblRow = New TblRow
        Dim tmpCell As TblCell
        Dim iCtr As Integer
        Dim decAvg As Decimal
        Dim oHold As TblColumn
        oFt.CssClass = "firstrow"
        tblTmpHd.Rows.Add(oFt)
        For iCtr = 0 To oHeaderRow.Cells.Count - 1

            tmpCell = New TblCell
            Select Case TableUIMode
                Case TableUIStyle.Tree_Normal, TableUIStyle.Tree_Indent
                    tmpCell.bolNobr = True
            End Select
            oFt.Cells.Add(tmpCell)
            oHold = CType(oHeaderRow.Cells(iCtr), TblColumn)
            ' In Grid mode, cells under headers whose DisplayColumn flag is set are hidden with
            ' display:none and marked hid=1.
            If oHold.DisplayColumn Then
                If TableUIMode = TableUIStyle.Grid Then
                    'ZF230951: In grid formats the cell is hidden and gets a custom attribute to manage hiding and unhiding.
                    tmpCell.Style("display") = "none"
                    tmpCell.Attributes.Add("hid", "1")
                End If
            End If
            ' The body alignment wins, and the header alignment is used only when the body
            ' alignment is NotSet.
            If oHold.BodyHorizontalAlign = HorizontalAlign.NotSet Then tmpCell.HorizontalAlign = oHold.HorizontalAlign Else tmpCell.HorizontalAlign = oHold.BodyHorizontalAlign

            Select Case oHold.DataType
                ' Date, Boolean, string and unspecified columns get an empty footer cell.
                Case ColumnDataType.colDate

                    tmpCell.Text = String.Empty
                Case ColumnDataType.colNumber, ColumnDataType.colInteger
                    tmpCell.DataType = oHold.DataType
                    Select Case oHold.SummaryType
                        Case TblColumn.SummaryTypeStyle.Sum
                            ' With no DisplayFormat the total is formatted using the column's
                            ' DecimalPlace; otherwise it goes through CPFormatNumber with that
                            ' format.
                            If oHold.DisplayFormat.Length = 0 Then
                                tmpCell.Text = FormatNumber(arrSummary.Item(iCtr), oHold.DecimalPlace,,,)
                            Else
                                tmpCell.Text = Utility.CPFormatNumber(arrSummary.Item(iCtr), oHold.DisplayFormat, oHold.DisplayFormatCulturalAware)
                            End If
                            ' The total, rounded to DecimalPlace, is also stored on the header
                            ' column as its CST attribute.
                            oHold.Attributes.Add("CST", Utility.CPFormatNumber(Math.Round(arrSummary.Item(iCtr), oHold.DecimalPlace)))
                        Case TblColumn.SummaryTypeStyle.Avg
                            decAvg = 0
                            ' The average is the column total divided by this table's row count,
                            ' and it stays 0 when there are no rows. A total of 10 over 4 rows
                            ' gives 2.5.
                            If Rows.Count > 0 Then
                                decAvg = arrSummary.Item(iCtr) / Rows.Count
                            End If
                            If oHold.DisplayFormat.Length = 0 Then
                                tmpCell.Text = FormatNumber(decAvg, oHold.DecimalPlace,,,)
                            Else
                                tmpCell.Text = Utility.CPFormatNumber(decAvg, oHold.DisplayFormat, oHold.DisplayFormatCulturalAware)
                            End If
                            ' As in the Sum case, CST receives the rounded total rather than the
                            ' average.
                            oHold.Attributes.Add("CST", Utility.CPFormatNumber(Math.Round(arrSummary.Item(iCtr), oHold.DecimalPlace)))
                        Case TblColumn.SummaryTypeStyle.None
                            tmpCell.Text = String.Empty
                    End Select
                    tmpCell.Dispose()
                Case ColumnDataType.colBoolean

                    tmpCell.Text = String.Empty
                Case ColumnDataType.colString
                    tmpCell.Text = String.Empty

                Case ColumnDataType.colNotSpecified
                    tmpCell.Text = String.Empty

            End Select
        Next
        oFt.Dispose()
        ' AddAt(0) puts the summary row above any rows already in the footer table.
        If iFixedColOrMainTable = 0 Then
            _tblFixedColFt.Rows.AddAt(0, tblTmpHd.Rows(0))
        ElseIf iFixedColOrMainTable = 1 Then
            Footer.Rows.AddAt(0, tblTmpHd.Rows(0))
        End If
    End Sub
#End Region
#Region "     Script - BuildTblRow      "
    ''' <summary>
    ''' Creates one TblRow from the record dRow and appends it to the table. RowParams supply the
    ''' row's pId and attributes, and each cell of the template oTmpRow supplies the metadata copied
    ''' onto a new TblCell. addLink then fills that cell from the record's text and value.
    ''' </summary>
    Private Sub BuildTblRow(ByVal oTmpRow As TblRow, ByVal dRow As Object, ByVal bFromDataset As Boolean, ByVal oCrossTabConditionRow As DataRow)
        Dim oTblRow As TblRow = New TblRow
        Dim oTblCell As TblCell = New TblCell
        Dim oCurColHeader As Object = New Object
        Dim iRowIdx As Integer
        Dim iColIdx As Integer

        Dim objTmp As Object = Nothing
        Dim objTextTmp As String = String.Empty
        Dim oTblRowParam As TblParam
        Dim iTextIdx As Integer
        Dim iValueIdx As Integer
        Dim sTitle As String = String.Empty
        Dim bIsNull As Boolean
        ' With BySequence, parameter i reads field i; with BySqlIndex, each parameter names its
        ' own field, and -1 skips it. An IsPrimaryId parameter sets pId instead of an attribute.
        For iRowIdx = 0 To RowParams.Count - 1
            oTblRowParam = RowParams.Item(iRowIdx)
            Select Case ColumnMapBy
                Case ColumnMapByStyle.BySequence
                    If oTblRowParam.IsPrimaryId Then
                        oTblRow.pId = GetDataValue(dRow, bFromDataset, iRowIdx).ToString()
                    Else
                        oTblRow.Attributes(oTblRowParam.Name) = GetDataValue(dRow, bFromDataset, iRowIdx).ToString()
                    End If
                Case ColumnMapByStyle.BySqlIndex
                    If oTblRowParam.SqlIndex <> -1 Then
                        If oTblRowParam.IsPrimaryId Then
                            oTblRow.pId = GetDataValue(dRow, bFromDataset, oTblRowParam.SqlIndex).ToString()
                        Else
                            oTblRow.Attributes(oTblRowParam.Name) = GetDataValue(dRow, bFromDataset, oTblRowParam.SqlIndex).ToString()
                        End If
                    End If
            End Select
        Next
        oTblRowParam = Nothing
        If SubtableExpandable Then oTblRow.SubtableExpandable = True
        ' With BySequence, iRowIdx carries on as the field cursor. The finished For loop leaves it
        ' at RowParams.Count, so the first column reads the field right after the row parameters.
        For iColIdx = 0 To oTmpRow.Cells.Count - 1
            bIsNull = False
            ' oCurColHeader is an Object, so the member accesses below are late-bound. When
            ' RowColumns has cells, the template cells are TblColumn and also supply the tooltip;
            ' otherwise they are TblCell, and sTitle keeps its earlier value.
            If Me.RowColumns.Cells.Count > 0 Then
                oCurColHeader = CType(oTmpRow.Cells(iColIdx), TblColumn)
                sTitle = oCurColHeader.FixedToolTip
            Else
                oCurColHeader = CType(oTmpRow.Cells(iColIdx), TblCell)
            End If

            oTblCell.DataType = oCurColHeader.DataType
            oTblCell.Name = oCurColHeader.Name
            oTblCell.DisplayMode = oCurColHeader.DisplayMode
            oTblCell.DisplayColumn = oCurColHeader.DisplayColumn
            oTblCell.DecimalPlace = oCurColHeader.DecimalPlace
            oTblCell.bUseOriginalValueAsCellValue = oCurColHeader.bUseOriginalValueAsCellValue
            oTblCell.AllowHTML = oCurColHeader.AllowHTML
            Select Case ColumnMapBy
                Case ColumnMapByStyle.BySequence
                    ' SameField uses one field for both text and value. PreviousField takes the
                    ' value from the current field and the text from the next one, and NextField
                    ' does the reverse. With 2 row parameters, a SameField column reads field 2,
                    ' and a following PreviousField column reads value 3 and text 4, leaving the
                    ' cursor at 5.
                    Select Case oCurColHeader.ValueFrom
                        Case TblCell.ValuePosition.SameField
                            If Not Tbl_IsDbNull(dRow, bFromDataset, iRowIdx) Then
                                objTmp = GetDataValue(dRow, bFromDataset, iRowIdx)
                                objTextTmp = objTmp.ToString
                            Else
                                objTextTmp = String.Empty
                                ' A null text field leaves the text empty and marks the cell.
                                bIsNull = True
                            End If
                            iTextIdx = iRowIdx

                        Case TblCell.ValuePosition.PreviousField
                            If Not Tbl_IsDbNull(dRow, bFromDataset, iRowIdx) Then
                                objTmp = GetDataValue(dRow, bFromDataset, iRowIdx)
                            End If
                            iRowIdx = iRowIdx + 1
                            If Tbl_IsDbNull(dRow, bFromDataset, iRowIdx) Then
                                bIsNull = True
                            End If
                            objTextTmp = GetDataValue(dRow, bFromDataset, iRowIdx).ToString
                            iTextIdx = iRowIdx

                        Case TblCell.ValuePosition.NextField
                            If Tbl_IsDbNull(dRow, bFromDataset, iRowIdx) Then
                                bIsNull = True
                            End If
                            objTextTmp = GetDataValue(dRow, bFromDataset, iRowIdx).ToString
                            iTextIdx = iRowIdx

                            iRowIdx = iRowIdx + 1
                            If Not Tbl_IsDbNull(dRow, bFromDataset, iRowIdx) Then
                                objTmp = GetDataValue(dRow, bFromDataset, iRowIdx)
                            End If
                    End Select
                    iRowIdx = iRowIdx + 1
                Case ColumnMapByStyle.BySqlIndex
                    ' A TextSqlIndex of -1 leaves the cell with empty text and no value. A
                    ' ValueSqlIndex of -1 makes the value reuse the text field.
                    If oCurColHeader.TextSqlIndex <> -1 Then
                        iTextIdx = oCurColHeader.TextSqlIndex
                        iValueIdx = oCurColHeader.ValueSqlIndex
                        If iValueIdx = -1 Then iValueIdx = iTextIdx
                        If Tbl_IsDbNull(dRow, bFromDataset, iTextIdx) Then
                            bIsNull = True
                        End If
                        objTextTmp = GetDataValue(dRow, bFromDataset, iTextIdx).ToString
                        If Not Tbl_IsDbNull(dRow, bFromDataset, iValueIdx) Then
                            objTmp = GetDataValue(dRow, bFromDataset, iValueIdx)
                        End If
                    End If
            End Select
            ' nullvalue=1 marks cells whose text field was null.
            If bIsNull Then oTblCell.Attributes.Add("nullvalue", "1")
            Call addLink(oCurColHeader, dRow, objTextTmp, objTmp, sTitle, oTblCell)
            oTblRow.Cells.Add(oTblCell)
            oTblCell.Dispose()
            ' A fresh cell, empty text and a cleared value are prepared for the next column. The
            ' value is assigned only when its field is not null, so without this reset a null
            ' field would inherit the previous column's value.
            oTblCell = New TblCell
            objTextTmp = String.Empty
            objTmp = Nothing
        Next
        ' The finished row is added to the base Table's Rows.
        MyBase.Rows.Add(oTblRow)
        oTblRow.Dispose()
        oTblRow = New TblRow
    End Sub
#End Region

End Class
