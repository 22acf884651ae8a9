' Builds the client markup for a grid that shows one table as several separately rendered, layered
' pieces: a corner, a header, a fixed-column block, the main body and an optional footer, plus
' hidden helper elements. RenderGridStyle creates new work tables and runs the split, format and
' width steps in a fixed order. It renders each piece to a string and splices colgroup, thead and
' tbody markup into it by searching for the first '>' and the closing tags after it. It then wraps
' the pieces in layered divs whose padding, widths and offsets come from the shared fields
' _intFixedColWidth, m_intEmptyTblWidth, _intHeaderWidth and _intHeaderHeight. AddExtraElements
' appends edit controls, data holders and hidden inputs to the same builder, and its unmatched
' closing tags end the containers RenderGridStyle leaves open.
#Region "Imports "

Imports System
Imports Albezo.CommonServices
Imports System.Collections
Imports System.Web.UI
Imports Albezo.Controls.Search
Imports System.Text
Imports System.Web.UI.WebControls

#End Region

Partial Public Class Tbl
    Inherits System.Web.UI.WebControls.Table

#Region "Const "

    ' Used to blank out IFRAME elements to prevent multiple concurrent requests for Blank.htm

    ' Image url

#End Region

#Region "Private Member Variables "

    ' Hash table contains levels of rows

    ' Table id

    ' StringBuilder that stores HTML Edit Control

#End Region

#Region "Private Function "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Render style definition of the table.
    ''' </summary>
    ''' <param name="sbTbl"></param>
    ''' -----------------------------------------------------------------------------
    Private Sub RenderGridStyle(ByRef sbTbl As StringBuilder)

        ' strClass receives the control's own inline style and is later copied unchanged into the
        ' style attribute of the _divTop container.
        Dim strClass As String = String.Empty
        Dim strColGroupHd As String = String.Empty
        Dim strColGroupCn As String = String.Empty
        Dim strFt As String = String.Empty
        Dim strTmp As String = String.Empty
        Dim strInnerRenderHtml As String = String.Empty

        ' String builder to hold rendered result of Header table
        Dim sbHThtml As New StringBuilder(32767)

        ' StringWriter to assist in rendering of the header table
        Dim stwHtml As New IO.StringWriter(sbHThtml)

        ' HTML writer used to render header table
        Dim hwtMain As New HtmlTextWriter(stwHtml)
        Dim i As Integer
        Dim intInsertAt As Integer
        Dim tmpCornerRow As TableRow
        Dim tmpHeaderRow As TableRow
        Dim rowIdx As Short

        ' Stays 0 unless the display mode is Scrolling or Continue; while it is 0 or negative, the
        ' three 1px locator divs are written without any top offset.
        Dim intDisplayMnHeight As Integer = 0

        ' With no display style, the paging counters are reset: no buffer, no total rows and a
        ' single display row, so the Scrolling/Continue height below is never computed from stale
        ' counts.
        If DisplayMode = DisplayStyle.None Then
            BufferSize = 0
            TotalRow = 0
            DisplayRow = 1
        End If

        ' The fixed-column and corner tables are created anew on every call, before the restore
        ' and split steps below run, so rows from an earlier render do not carry over.
        _tblFixedCol = New Table
        _tblCorner = New Table

        ' Comparing a String to Nothing with = in VB also treats an empty string as Nothing, so
        ' both a missing and an empty style attribute leave strClass empty.
        If Not Attributes("style") = Nothing Then strClass = Attributes("style").ToString
        ' The restore, split, format and PopulateEmptyTbl calls run in this order; the colgroup
        ' and width code below reads Header, _tblCorner and _tblFixedCol after all of them have
        ' run.
        AssignNameToColumn()

        ' Restore the table to as is
        RestoreTblAppearance()

        ' Split the header tables
        SplitFixedHeaderTable()

        SplitFixedColTable()

        SplitCornerTable()

        SplitMainTable()

        ' Format all the tables
        FormatTable(_tblFixedCol)
        ' FormatTable runs only on the fixed-column table and the main table; the corner and
        ' header tables are not passed to it.
        FormatTable(Me)

        ' Populate Empty Table width column width and view column width
        PopulateEmptyTbl()

        ' Each colgroup string carries an [ID] placeholder that every use replaces with its own
        ' suffix (_cgHd, _cgMn, _cgMnFt and so on), or with an empty string when it is passed to
        ' subTblRenderRows.
        strColGroupHd = BuildColGroup(Header.Rows(m_intColRowIdx), _intHeaderWidth)

        ' The fixed-column width has two sources: with fixed header rows it is passed to
        ' BuildColGroup for the corner; otherwise the widths of the first FixedColCount cells of
        ' row 0 are added up. Three pixels are then added, so columns of 80 and 60 give 143. With
        ' no fixed columns, strColGroupCn stays empty and nothing is added.
        If FixedColCount > 0 Then
            If FixedHeaderRowCount > 0 Then
                strColGroupCn = BuildColGroup(_tblCorner.Rows(m_intColRowIdx), _intFixedColWidth)
            Else
                ' This loop needs row 0 of _tblFixedCol to hold at least FixedColCount cells; a
                ' shorter row makes Cells(i) throw.
                For i = 0 To FixedColCount - 1
                    _intFixedColWidth += _tblFixedCol.Rows(0).Cells(i).Width.Value
                Next
            End If
            _intFixedColWidth += 3
        End If


        ' Five pixels are added to the header height, but HideHeader sets it to 0, which also
        ' removes the top padding of the fixed and main divs and gives the corner and header divs
        ' zero height.
        _intHeaderHeight += 5 ' Fixed

        If HideHeader Then
            _intHeaderHeight = 0
        End If

        ' The column width here return will always be 0, need to get it from the srcColumn
        _tblCorner.Width = New Unit(100, UnitType.Percentage)
        ' The fixed-column table follows the corner at 100 percent, while the header and the main
        ' table share the same pixel width so that their columns line up.
        _tblFixedCol.Width = _tblCorner.Width
        Header.Width = New Unit(_intHeaderWidth, UnitType.Pixel)
        Width = Header.Width

        ' Added 1 empty row to help IE determine the render column width
        tmpCornerRow = New TableRow
        ' One empty cell is added for each cell in the column row, and the row is inserted at
        ' index 0. The splice below treats this first row as the hidden thead and the remaining
        ' rows as the tbody.
        For rowIdx = 0 To _tblCorner.Rows(m_intColRowIdx).Cells.Count - 1
            tmpCornerRow.Cells.Add(New TableCell)
        Next
        _tblCorner.Rows.AddAt(0, tmpCornerRow)

        _strCornerHTML = RenderTable(_tblCorner)

        ' The first '>' is taken as the end of the <table> opening tag, so the colgroup and hidden
        ' thead go right after it. Each later insertion runs only when the tag before it was
        ' found.
        intInsertAt = _strCornerHTML.IndexOf(">")
        If intInsertAt > -1 Then
            _strCornerHTML = _strCornerHTML.Insert(intInsertAt + 1, strColGroupCn.Replace("[ID]", m_strId & "_cgCn") & "<thead style='visibility:hidden'>")

            'create corner colgroup
            intInsertAt = _strCornerHTML.IndexOf("</tr>", intInsertAt)
            If intInsertAt > -1 Then
                ' Adding 5, the length of "</tr>", places "</thead><tbody>" right after the end of
                ' the inserted empty row.
                _strCornerHTML = _strCornerHTML.Insert(intInsertAt + 5, "</thead><tbody>")

                intInsertAt = _strCornerHTML.IndexOf("</table>", intInsertAt)
                If intInsertAt > -1 Then
                    ' "</tbody>" goes in one position before the "</table>" that was found, after
                    ' every body row.
                    _strCornerHTML = _strCornerHTML.Insert(intInsertAt - 1, "</tbody>")
                End If
            End If

        End If



        ' Same splice as for the corner: an empty sizing row becomes a hidden thead that holds the
        ' header colgroup, and the real header rows move into a tbody.
        tmpHeaderRow = New TableRow
        For rowIdx = 0 To Header.Rows(m_intColRowIdx).Cells.Count - 1
            tmpHeaderRow.Cells.Add(New TableCell)
        Next
        Header.Rows.AddAt(0, tmpHeaderRow)

        _strHeaderHTML = RenderTable(Header)

        intInsertAt = _strHeaderHTML.IndexOf(">")
        If intInsertAt > -1 Then
            _strHeaderHTML = _strHeaderHTML.Insert(intInsertAt + 1, strColGroupHd.Replace("[ID]", m_strId & "_cgHd") & "<thead style='visibility:hidden'>")

            'create header colgroup
            intInsertAt = _strHeaderHTML.IndexOf("</tr>", intInsertAt)
            If intInsertAt > -1 Then
                _strHeaderHTML = _strHeaderHTML.Insert(intInsertAt + 5, "</thead><tbody>")

                intInsertAt = _strHeaderHTML.IndexOf("</table>", intInsertAt)
                If intInsertAt > -1 Then
                    _strHeaderHTML = _strHeaderHTML.Insert(intInsertAt - 1, "</tbody>")
                End If
            End If

        End If

        ' Build rows for subtable expandable in hidden mode
        If SubtableExpandable Then
            ' Runs before both subTblRenderRows calls below, which take m_htRowTree as their first
            ' argument.
            subTblBuildRowHashTable()
        End If

        If SubtableExpandable AndAlso FixedColCount > 0 Then
            ' For expandable subtables, the fixed-column rows are rendered to a string with the
            ' unlabelled colgroup, and the rows are then cleared. RenderTable below therefore
            ' emits an empty table shell, and this string is spliced into it.
            strInnerRenderHtml = subTblRenderRows(m_htRowTree, _tblFixedCol, strColGroupCn.Replace("[ID]", String.Empty), True, True, InitalLevel)
            _tblFixedCol.Rows.Clear()
        End If

        ' Render StringBuilders that represent table html to sbTable
        _strFixedColHTML = RenderTable(_tblFixedCol)

        ' create fixed column colgroup
        intInsertAt = _strFixedColHTML.IndexOf(">")
        If intInsertAt > -1 Then
            ' strInnerRenderHtml is empty unless the subtable branch above produced rows. In that
            ' case the existing rows are wrapped in a tbody instead; Replace acts on every
            ' "</table>" in the string, including tables nested inside cells.
            If strInnerRenderHtml.Length > 0 Then
                _strFixedColHTML = _strFixedColHTML.Insert(intInsertAt + 1, strColGroupCn.Replace("[ID]", m_strId & "_cgFc") & strInnerRenderHtml)
            Else
                _strFixedColHTML = _strFixedColHTML.Insert(intInsertAt + 1, strColGroupCn.Replace("[ID]", m_strId & "_cgFc") & "<tbody>")
                _strFixedColHTML = _strFixedColHTML.Replace("</table>", "</tbody></table>")
            End If
        End If

        If SubtableExpandable Then
            ' strInnerRenderHtml is reused here and now holds the main-table rows; the last flag
            ' is True only when there are no fixed columns.
            strInnerRenderHtml = subTblRenderRows(m_htRowTree, Me, strColGroupHd.Replace("[ID]", String.Empty), False, FixedColCount = 0, InitalLevel)
            Rows.Clear()
        End If

        ' The control renders itself through the base Table into sbHThtml, which yields the main
        ' body markup; the writer, the string writer and the builder are released once the string
        ' is taken.
        MyBase.Render(hwtMain)
        _strMainHTML = sbHThtml.ToString

        sbHThtml = Nothing
        stwHtml.Dispose()
        hwtMain.Dispose()

        ' Add Colgroup
        RemoveContentIdFromMainTable()

        ' The main body gets the same colgroup splice as the fixed-column block, with the _cgMn
        ' suffix and either the subtable rows or a plain tbody wrapper.
        intInsertAt = _strMainHTML.IndexOf(">")
        If intInsertAt > -1 Then
            If strInnerRenderHtml.Length > 0 Then
                _strMainHTML = _strMainHTML.Insert(intInsertAt + 1, strColGroupHd.Replace("[ID]", m_strId & "_cgMn") & strInnerRenderHtml)
            Else
                _strMainHTML = _strMainHTML.Insert(intInsertAt + 1, strColGroupHd.Replace("[ID]", m_strId & "_cgMn") & "<tbody>")
                _strMainHTML = _strMainHTML.Replace("</table>", "</tbody></table>")
            End If
        End If


        ' Construct Footer HTML
        If AllowSummaryLine Then
            ' The footer tables take the corner and header widths so that their columns line up
            ' with the blocks above. They only get a colgroup inserted after the opening tag,
            ' without any thead or tbody splice.
            _tblFixedColFt.Width = _tblCorner.Width
            Footer.Width = Header.Width

            _tblFixedColFt.ID = m_strId & "_tblFixedColFt"
            _tblFixedColFt.Attributes("cellspacing") = "0"
            strFt = RenderTable(_tblFixedColFt)
            intInsertAt = strFt.IndexOf(">")
            If intInsertAt > -1 Then
                strFt = strFt.Insert(intInsertAt + 1, strColGroupCn.Replace("[ID]", m_strId & "_cgFcFt"))
            End If


            Footer.ID = m_strId & "_tblMainFt"
            Footer.Attributes("cellspacing") = "0"

            strTmp = RenderTable(Footer)

            intInsertAt = strTmp.IndexOf(">")
            If intInsertAt > -1 Then
                strTmp = strTmp.Insert(intInsertAt + 1, strColGroupHd.Replace("[ID]", m_strId & "_cgMnFt"))
            End If

        End If

        ' Reassign  the html string do we will not need to pass ByRef sbTbl to other functions
        With sbTbl
            ' Render table title
            If DisplayTitle Then .AppendFormat("<div class=""TblTitle"">{0}</div>", Utility.ConvToHTML(TableTitle, True, False))


            ' To render the main container
            If _strViewId.Length > 0 Then
                ' The view and filter header is written only when _strViewId is set. The
                ' closing tag at the end of this block is written only when that header also
                ' opened its content div, that is when the view section is loaded.
                .Append(_strViewANdFitlerHeader.ToString)
            End If

            ' _divTop and _divRoot are opened here but not closed in this method; the closing tags
            ' come from AddExtraElements.
            .AppendFormat("<div id=""{0}_divTop"" style=""{1}"" >", m_strId, strClass)
            .AppendFormat("<div id=""{0}_divRoot"" class=""TblGrid"" ", m_strId)
            .AppendFormat(" onclick='Tbl_OnClick(""{0}"", event)' ", m_strId)
            .AppendFormat(" ondblClick='Tbl_OnDblClick(""{0}"", event)' ", m_strId)
            .AppendFormat(" onrightclick='Tbl_ShowMenu(""{0}"", ""[EVENT]"")' ", m_strId)
            .AppendFormat(" onmousemove='Tbl_OnMouseMove(""{0}"", event)' ", m_strId)
            .AppendFormat(" onmousedown='Tbl_OnMouseDown(""{0}"", event)' ", m_strId)
            .AppendFormat(" onmouseup='Tbl_OnMouseUp(""{0}"", event)' ", m_strId)
            .AppendFormat(" onmouseover='Tbl_OnMouseOver(""{0}"", event)' ", m_strId)
            .AppendFormat(" onmouseout='Tbl_OnMouseOut(""{0}"", event)' ", m_strId)
            ' This ends the opening tag of _divRoot with an empty Style attribute, after the event
            ' handlers that each pass m_strId as a quoted string.
            .Append("Style = """">")

            ' The hidden iframe spans the full grid width and the header height; with a 143px
            ' fixed width, a 0px empty column and a 600px header, it is 743px wide.
            .AppendFormat(" <iframe id=""{0}_ifrHeader"" src=""{1}"" scrolling=""no"" frameborder=""0"" style=""position:absolute; top:0px; left:0px; display:none; z-Index: 1002; overflow:hidden; width:{2}px; height:{3}px""></iframe>",
                          m_strId, constBlankHtml,
                          (_intFixedColWidth + m_intEmptyTblWidth + _intHeaderWidth).ToString,
                          _intHeaderHeight.ToString)

            ' The locator height is computed only in Scrolling or Continue mode. With 50 total
            ' rows, a 20px fixed row height and a 25px header, it is 49*20+25 = 1005px, and the
            ' 1px divFLR, divMLR and divELR are placed at that top offset.
            Select Case DisplayMode
                Case DisplayStyle.Scrolling, DisplayStyle.Continue
                    intDisplayMnHeight = (TotalRow - 1) * FixedRowHeight + _intHeaderHeight
            End Select

            ' Start of fixed col division
            .AppendFormat("<div id=""{0}_divFixedCol"" class=""TblFixedCol{1}"" onscroll=""{0}.Scroll();"" ", m_strId, IIf(AddDivClass.Length > 0, " " & AddDivClass, String.Empty))
            .AppendFormat("style=""z-Index:1001; padding-top:{0}px; width:{1}px; left:{2}px;""> ", _intHeaderHeight.ToString, _intFixedColWidth.ToString, m_intEmptyTblWidth.ToString)
            .AppendFormat("<div id=""{0}_divFLR"" style=""width:1px; height:1px; POSITION:absolute;{1} ""></div>", m_strId, IIf(intDisplayMnHeight > 0, "left:0px; top:" & intDisplayMnHeight.ToString & "px", String.Empty))
            .Append(_strFixedColHTML)
            .Append("</div>")
            ' End of fixed col division


            ' Start of main table division
            .AppendFormat("<div id=""{0}_divMain"" class=""TblMain{1}"" onscroll=""{0}.Scroll();"" style=""z-Index:1000; padding-top:{2}px;padding-left:{3}px;{4} "" >",
                          m_strId, IIf(AddDivClass.Length > 0, " " & AddDivClass, String.Empty), _intHeaderHeight.ToString, (_intFixedColWidth + m_intEmptyTblWidth).ToString, IIf(AllowScrolling, "overflow:auto;", String.Empty))
            .AppendFormat("<div id=""{0}_divMLR"" style=""width:1px; height:1px; POSITION:absolute;{1}""></div>", m_strId, IIf(intDisplayMnHeight > 0, "left:0px; top:" & intDisplayMnHeight.ToString & "px", String.Empty))
            .Append(_strMainHTML)
            .Append("</div>")
            ' End of main table  division


            ' Start of Corner division
            .AppendFormat("<div id=""{0}_divCorner"" class=""TblCorner{1}"" style=""z-Index:1003; width:{2}px; height:{3}px;left:{4}px;""> ",
                          m_strId, IIf(AddDivClass.Length > 0, " " & AddDivClass, String.Empty), _intFixedColWidth.ToString, _intHeaderHeight.ToString, m_intEmptyTblWidth.ToString)
            .Append(_strCornerHTML)
            .Append("</div>")
            ' End of Corner division

            ' Start of header division
            .AppendFormat("<div id=""{0}_divHeader"" class=""TblHeader{1}"" style=""z-Index:1002; padding-left:{2}px; width:{3}px; height:{4}px;{5}{6}"" >",
                          m_strId, IIf(AddDivClass.Length > 0, " " & AddDivClass, String.Empty), (_intFixedColWidth + m_intEmptyTblWidth).ToString, _intHeaderWidth.ToString,
                          _intHeaderHeight.ToString, IIf(HideHeader, "display:none;", String.Empty), IIf(AllowScrolling, "overflow:hidden;", String.Empty))
            .Append(_strHeaderHTML)
            .Append("</div>")
            ' End of header division

            ' Start of empty corner div
            Select Case TableUIMode

                ' Only the Excel style writes the empty corner and the empty column; the Table and
                ' Grid styles add nothing here.
                Case TableUIStyle.Excel
                    ' Build empty corner table 
                    With m_tblEmptyCorner
                        .ID = m_strId & "_tblEmptyCorner"
                        .CssClass = "emptyCorner" + IIf(AddDivClass.Length > 0, " " & AddDivClass, String.Empty)
                        .Width = New Unit(m_intEmptyTblWidth, UnitType.Pixel)
                        .Attributes("CellSpacing") = "0"
                        .Style("z-index") = "1003"
                    End With
                    .Append(RenderTable(m_tblEmptyCorner))

                    ' Build empty column table 
                    .AppendFormat("<div id=""{0}_divEmptyCol"" class=""emptyCol{1}"" style=""z-Index:1001; top:{2}px; width:{3}px; "">",
                                  m_strId, IIf(AddDivClass.Length > 0, " " & AddDivClass, String.Empty),
                                  _intHeaderHeight.ToString,
                                  m_intEmptyTblWidth.ToString)


                    .AppendFormat("<div id=""{0}_divELR"" style=""width:1px; height:1px; POSITION:absolute;{1}""></div>", m_strId, IIf(intDisplayMnHeight > 0, "left:0px; top:" & intDisplayMnHeight.ToString & "px", String.Empty))
                    ' For expandable subtables the empty column body is taken as raw rows from
                    ' m_sbEmptyCol instead of rendering m_tblEmptyCol; both branches close
                    ' _divEmptyCol.
                    If SubtableExpandable Then
                        .AppendFormat(
                            "<table id=""{0}_tblEmptyCol"" CellSpacing=""0"" border=""0"" style=""width:{1}px;"">{2}</table></div>",
                            m_strId, m_intEmptyTblWidth.ToString, m_sbEmptyCol.ToString)
                    Else
                        With m_tblEmptyCol
                            .ID = m_strId & "_tblEmptyCol"
                            .Width = New Unit(m_intEmptyTblWidth, UnitType.Pixel)
                            .Attributes("CellSpacing") = "0"
                        End With
                        .Append(RenderTable(m_tblEmptyCol))
                        .Append("</div>")
                    End If

                Case TableUIStyle.Table

                Case TableUIStyle.Grid

            End Select
            ' End of empty column

            ' Footer
            If AllowSummaryLine Then
                Select Case TableUIMode
                    ' In the Excel style, the empty footer has a single row of FixedRowHeight
                    ' pixels, so it matches the footer height used below.
                    Case TableUIStyle.Excel
                        ' Render the empty footer
                        .AppendFormat(
                            "<table id=""{0}_tblEmptyFooter"" class=""emptyFooter{1}"" cellspacing=""0"" border=""0"" style=""width:{2}px; z-index: 1003;""><tbody><tr style=""height:{3}px;""><td>&nbsp;</td></tr></tbody></table>",
                            m_strId, IIf(AddDivClass.Length > 0, " " & AddDivClass, String.Empty),
                            m_intEmptyTblWidth.ToString, FixedRowHeight.ToString)

                    Case TableUIStyle.Table

                    Case TableUIStyle.Grid

                End Select

                ' Wrap footer tables into some style, to control the height and avoid the content get out
                .AppendFormat(
                    "<div id=""{0}_divFixedColFt"" class=""TblFixedColFt{1}"" style=""z-Index:1003;width:{2}px; height:{3}px;left:{4}px;"">",
                    m_strId, IIf(AddDivClass.Length > 0, " " & AddDivClass, String.Empty),
                    _intFixedColWidth.ToString, (FixedRowHeight + 1).ToString, m_intEmptyTblWidth.ToString)
                .Append(strFt)
                .AppendFormat("<div id=""{0}_divMainFtFMR"" style=""width:1px; height:1px;left:0px;""></div>", m_strId)
                .Append("</div>")

                .AppendFormat(
                    "<div id=""{0}_divMainFt"" class=""TblMainFt{1}"" style=""z-Index:1002; padding-left:{2}px;width:{3}px; height:{4}px;{5}"">{6}</div>",
                    m_strId, IIf(AddDivClass.Length > 0, " " & AddDivClass, String.Empty),
                    (_intFixedColWidth + m_intEmptyTblWidth).ToString, _intHeaderWidth.ToString, (FixedRowHeight + 1).ToString, IIf(AllowScrolling, "overflow:hidden;", String.Empty), strTmp)
            End If
            If _strViewId.Length > 0 AndAlso loadViewSection Then
                .Append("</div>")
            End If
        End With

    End Sub

    ''' <summary>
    ''' Appends helper markup after the grid, to the same builder RenderGridStyle fills; the two
    ''' unmatched "&lt;/div&gt;" tags here close _divRoot and then _divTop, so this output must
    ''' follow that method's output.
    ''' </summary>
    Private Sub AddExtraElements(ByRef sbTbl As StringBuilder)

        ' Add floaters
        With sbTbl
            ' The floater and the three zero-size, hidden divs T1 to T3 only carry ids derived
            ' from m_strId; the wait image takes its title text from _hColStrings.
            .AppendFormat("<div id=""{0}_divFloater"" class=""Floater""></div>", m_strId)
            .AppendFormat("<div id=""{0}_divT1"" style=""width:0px; height:0px; overflow:hidden; visibility:hidden; display:none;""></div>", m_strId)
            .AppendFormat(
                "<div id=""{0}_divT2"" style=""width:0px; height:0px; overflow:hidden; visibility:hidden; display:none;""></div>",
                m_strId)
            .AppendFormat(
                "<div id=""{0}_divT3"" style=""width:0px; height:0px; overflow:hidden; visibility:hidden; display:none;""></div>",
                m_strId)
            .AppendFormat("<img id=""{0}_imgWait"" title=""{1}"" src=""{2}"" style=""position:absolute; display:none; z-Index:10000;"" />",
                          m_strId, _hColStrings.Item("60151"), constImgWait)
            ' No opening tag for this "</div>" exists in this method; it closes the _divRoot left
            ' open by RenderGridStyle.
            .Append("</div>")

            ' User Data
            .AppendFormat("<div id=""{0}_divUserData"" style=""display: none; behavior:url(#default#userdata);""></div>", m_strId)

            ' Edit controls container
            .AppendFormat("<div id=""{0}_divEditCtrl"" style=""display: none"">", m_strId)
            ' Add In-line textbox
            .AppendFormat(
                "<input type=""text"" id=""{0}_Tblbox"" class=""TblBox"" onkeydown=""return Tbl_BoxKeyDown({0},event);"" onblur=""Tbl_BoxKeyBlur({0},event);"" />",
                m_strId)
            ' Unlike the _divRoot handlers, both in-line inputs pass m_strId unquoted, so the
            ' script receives whatever object has that name rather than the id text.
            .AppendFormat(
                "<input type=""checkbox"" id=""{0}_TblChk"" class=""TblBox"" onkeydown=""return Tbl_BoxKeyDown({0},event);"" onblur=""Tbl_BoxKeyBlur({0},event);"" />",
                m_strId)

            ' Add date box
            .AppendFormat("<input id=""{0}txtDate"" name=""{0}txtDate"" type=""text"" class=""TblBox"" ", m_strId)
            ' AddCalMask returns only attribute text ending in a space, so the closing ">" of the
            ' date input is appended separately. The id has no underscore, which matches the
            ' '{0}txtDate' reference in the calendar image handler.
            .Append(AddCalMask(m_strId & "txtDate"))
            .Append(">")

            ' Add calendar
            .AppendFormat(
                "<IMG id=""{0}calImg"" onclick=""Tbl_PopupCalendar({0},'{0}txtDate')""  style=""display: none;"" hspace=""1"" width=""14"" height=""14"" src=""{1}"">",
                m_strId, CalPic)
            ' Add other edit controls
            .Append("<!-- Start - Edit Control List -->")
            ' The edit controls collected in m_sbEditControlList (none for a plain Tbl).
            .Append(m_sbEditControlList.ToString)
            .Append("<!-- End - Edit Control List -->")
            ' Closes _divEditCtrl, which holds the in-line boxes, the date box, the calendar image
            ' and the collected edit controls.
            .Append("</div>")

            ' To keep table data
            .AppendFormat("<table id=""{0}_tblDFC"" style=""display:none""><tbody></tbody></table>", m_strId)
            ' The two hidden tables start with an empty tbody; _divDISABLED takes its inline style
            ' from DISABLEDCSSSTYLE.
            .AppendFormat("<table id=""{0}_tblDMN"" style=""display:none""><tbody></tbody></table>", m_strId)
            .AppendFormat("<div id=""{0}_divDISABLED"" style=""display:none;{1}""></div>", m_strId, DISABLEDCSSSTYLE)


            ' This closes _divTop, the outermost grid container opened in RenderGridStyle.
            .Append("</div>")

        End With

        ' Calendar popup - by default only 1 calendar allow per control
        sbTbl.AppendFormat(
            "<div id=""{0}popCal"" style=""z-Index: 10000; DISPLAY: none; POSITION: absolute;""><iframe id=""{1}_ifrPopCal"" src=""{2}"" style=""width:172px;height:170px;"" frameBorder=""0"" scrolling=""no"" ></iframe></div>",
            m_strId, m_strId, constBlankHtml)

        ' Need export to excel
        If AllowExportToExcel Then
            ' The export block is written only when AllowExportToExcel is set. Of its hidden
            ' inputs, only the CSS path one has a name, so it is the only one a form post would
            ' carry.
            sbTbl.AppendFormat("<div id=""{0}_div_ifrExcel"" style=""display:none;width:100%;height:300px"">", m_strId)
            sbTbl.AppendFormat("<iframe src=""{0}"" width=""100%"" height=""100%""></iframe>", constBlankHtml)
            sbTbl.Append("</div>")

            sbTbl.AppendFormat("<input id=""{0}_Tbl_TableContentC"" type=""hidden"">", m_strId)
            sbTbl.AppendFormat("<input id=""{0}_Tbl_TableContentH"" type=""hidden"">", m_strId)
            sbTbl.AppendFormat("<input id=""{0}_Tbl_TableContentF"" type=""hidden"">", m_strId)
            sbTbl.AppendFormat("<input id=""{0}_Tbl_TableContentM"" type=""hidden"">", m_strId)
            sbTbl.AppendFormat("<input id=""{0}_Tbl_TableContentFF"" type=""hidden"">", m_strId)
            sbTbl.AppendFormat("<input id=""{0}_Tbl_TableContentMF"" type=""hidden"">", m_strId)

            sbTbl.AppendFormat("<input id=""{0}_Tbl_TableCssPath"" type=""hidden"" NAME=""_Tbl_TableCssPath"" value=""{1}"">", m_strId, CssFile)
        End If
        ' The ampersand is escaped before the quote; in the other order each &quot; would turn
        ' into &amp;quot;. _strSerializeXML stays empty unless the table serialized itself.
        sbTbl.AppendFormat("<input type=""hidden"" id=""{0}_SerializeXML"" value=""{1}"">", m_strId, _
                            _strSerializeXML.Replace("&", "&amp;").Replace("""", "&quot;"))

        sbTbl.AppendFormat("<div id=""{0}_ServerVariable"" style=""display: none"">", m_strId)
        ' Nothing is turned into an empty string first, because calling Replace on Nothing would
        ' throw.
        If oReportRuntimeFilter Is Nothing Then
            oReportRuntimeFilter = ""
        End If
        ' The value is escaped in the same ampersand-then-quote order as the serialized XML. The
        ' id has no m_strId prefix, so it is the same for every Tbl.
        sbTbl.AppendFormat("<input id=""oReportRuntimeFilter"" type=""hidden"" value=""{0}"">", oReportRuntimeFilter.Replace("&", "&amp;").Replace("""", "&quot;"))
        sbTbl.Append("</div>")
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Add calender mask
    ''' </summary>
    ''' <param name="sId">Date input Id</param>
    ''' <returns>String
    ''' </returns>
    ''' -----------------------------------------------------------------------------
    Public Function AddCalMask(ByVal sId As String) As String
        ' The regular expression finds non-word characters in m_strDateFormat, and the first two
        ' give the separator positions. For "dd/MM/yyyy" they are 2 and 5, so cal_idx1 is "2" and
        ' cal_idx2 is "5". A format with fewer than two such characters makes Matches(1) throw.
        Dim sbResult As New StringBuilder(32767)
        Dim regEx As New System.Text.RegularExpressions.Regex("\W")
        Dim Matches As System.Text.RegularExpressions.MatchCollection
        Matches = regEx.Matches(m_strDateFormat)

        ' cal_sep comes from the current culture's date separator, not from m_strDateFormat, so
        ' the two can differ when that format uses other separators.
        sbResult.AppendFormat(
            "cal_bypassvalidation=""1"" cal_sep=""{0}"" cal_idx1=""{1}"" cal_idx2=""{2}"" title=""{3}"" ", _
            System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator, Matches(0).Index.ToString, _
            Matches(1).Index.ToString, _hColStrings.Item("95381"))


        ' The mask is the current culture's short date pattern in lower case, so "M/d/yyyy"
        ' becomes "m/d/yyyy"; the day, month and year labels are looked up in _hColStrings.
        sbResult.AppendFormat(
            "cal_mask=""{0}"" cal_validmask=""1"" cal_d=""{1}"" cal_m=""{2}"" cal_y=""{3}"" ", _
            System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower, _
            _hColStrings.Item("43113"), _hColStrings.Item("43114"), _hColStrings.Item("43115"))
        sbResult.Append("onfocus='cal_Focus(event)' ")
        ' The key handler calls Tbl_BoxKeyDown only when cal_KeyDown returns true; otherwise it
        ' returns false and the key is cancelled.
        sbResult.AppendFormat(
            "onkeydown='return (cal_KeyDown(event)) ? Tbl_BoxKeyDown({0},event) : false;' ", m_strId)
        sbResult.Append("onkeypress='return (cal_KeyPress(event))' ")
        sbResult.AppendFormat(
            "onblur='Tbl_BoxKeyBlur({0},event);' ", m_strId)
        sbResult.Append("ondblclick='cal_DoubleClick(event)' ")
        Return sbResult.ToString
    End Function

#End Region

End Class
