' Splits one Tbl into separately rendered pieces: a fixed header table, a fixed-column table, a
' corner table and the main body, plus per-cell formatting and column-group markup. The split
' methods move live rows and cells out of this table into the pieces (Me.Header, _tblFixedCol,
' _tblCorner), so each one sees only what the earlier ones left behind. Header rows are taken from
' the front of Me.Rows, and the fixed-column split then walks whatever rows remain. Header heights
' add up in _intHeaderHeight. Column widths add up through BuildColGroup's ByRef total.
Option Strict On
Option Explicit On

Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Albezo.CommonServices
Imports Albezo.Controls.Search

#Region " Task Table"

Partial Public Class Tbl
    Inherits System.Web.UI.WebControls.Table

#Region "Constants"
#End Region

#Region "Table Formating Methods"
    'Call for every cell, format text and indenting of each cell
    Private Sub FormatCellByCell(ByRef oCell As TblCell, oCol As TblCell)
        ' Any failure is written to the event log and rethrown wrapped, with "FormatCell>" before
        ' the original message, so the caller still sees it.
        Try
            'Control the width of table and wrap table text according to table mode
            Select Case Me.TableUIMode
                ' Read-only and check-in/check-out modes keep cell text on one line, while the
                ' default mode lets it wrap.
                Case TableUIStyle.READ_MODE_ONLY
                    oCell.bolNobr = True
                Case TableUIStyle.CHECK_IN_CHECK_OUT
                    oCell.bolNobr = True
                Case TableUIStyle.DEFAULT_NORMAL
                    'don't need to set its nobr
            End Select
            With oCell
                Select Case .DataType
                    Case ColumnDataType.colBoolean
                        ' Starts at 0, so a value that matches none of the true/false tests below
                        ' is shown as false.
                        Dim blnCellValue As Integer = 0
                        Dim strImg As String = String.Empty
                        'Check the cell value to set blnCellValue 
                        If CType(.CellValue, String).ToLower = "true" OrElse CType(.CellValue, String) = "1" Then
                            blnCellValue = 1
                        ' CellValue is tested before Text, so a CellValue of "false" wins over a
                        ' Text of "true" only when CellValue is not itself "true" or "1".
                        ElseIf .Text.ToLower = "true" OrElse .Text = "1" Then
                            blnCellValue = 1
                        ElseIf CType(.CellValue, String).ToLower = "false" OrElse CType(.CellValue, String) = "0" Then
                            blnCellValue = 0
                        ElseIf .Text.ToLower = "false" OrElse .Text = "0" Then
                            blnCellValue = 0
                        End If
                        'Calendar mode (1)
                        If m_intType = Tbl.TableType.Calendar Then
                            ' Calendar tables always show booleans as check boxes, overriding the
                            ' cell's own display mode.
                            .DisplayMode = TblCell.DisplayStyle.CheckBox
                        End If
                        Select Case .DisplayMode
                            Case TblCell.DisplayStyle.CheckBox, TblCell.DisplayStyle.CheckOrCross
                                Dim strImgYes As String
                                Dim strImgNo As String
                                Dim strImgYesRO As String
                                Dim strImgNoRO As String
                                .Text = String.Empty
                                ' CheckOrCross uses the yes/no image set and CheckBox uses the
                                ' checkbox set; within each set the read-only image is picked when
                                ' the cell's CssClass is exactly "r".
                                If .DisplayMode = TblCell.DisplayStyle.CheckOrCross Then
                                    strImgYesRO = Tbl.constYesReadOnly
                                    strImgYes = Tbl.constYes
                                    strImgNoRO = Tbl.constNOReadOnly
                                    strImgNo = Tbl.constNo
                                Else
                                    strImgYesRO = Tbl.constChkOnBW
                                    strImgYes = Tbl.constChkOnRBG
                                    strImgNoRO = Tbl.constChkOffBW
                                    strImgNo = Tbl.constChkOffRBG
                                End If
                                If blnCellValue = 1 Then
                                    ' CellValue is normalised to "1" or "0" so later readers need
                                    ' not repeat the true/false parsing.
                                    .CellValue = "1"
                                    strImg = CStr(IIf(.CssClass = "r", strImgYesRO, strImgYes))
                                ElseIf blnCellValue = 0 Then
                                    .CellValue = "0"
                                    strImg = CStr(IIf(.CssClass = "r", strImgNoRO, strImgNo))
                                End If
                                .Text = "<img src='" & strImg & "'>"
                            Case TblCell.DisplayStyle.YesOrNo
                                If blnCellValue = 1 Then
                                    .CellValue = "1"
                                    ' Yes and No captions come from the localised string table by
                                    ' key rather than being hard-coded.
                                    .Text = CStr(_hColStrings("70490"))
                                ElseIf blnCellValue = 0 Then
                                    .CellValue = "0"
                                    .Text = CStr(_hColStrings("75075"))
                                End If
                            Case Else
                                .Text = ""
                                If blnCellValue = 1 Then
                                    .CellValue = "1"
                                    ' Other display modes show an image only for true; false
                                    ' renders the spacer image, so the cell looks empty but keeps
                                    ' its layout.
                                    strImg = CStr(IIf(.CssClass = "r", constYesReadOnly, constYes))
                                ElseIf blnCellValue = 0 Then
                                    .CellValue = "0"
                                    strImg = Tbl.constSpacer
                                End If
                                .Text = "<img src='" & strImg & "'>"
                        End Select
                    Case ColumnDataType.colInteger
                        Dim decIntCellValue As Decimal
                        ' Despite its name, bolErr is True when a number was parsed, and
                        ' formatting runs only then.
                        Dim bolErr As Boolean = False
                        ' Cells that hold child controls are left untouched, since setting Text
                        ' would not describe their content.
                        If .Controls.Count = 0 Then
                            If IsNumeric(.CellValue) Then
                                decIntCellValue = CDec(.CellValue)
                                bolErr = True
                            ElseIf IsNumeric(.Text) Then
                                decIntCellValue = CDec(.Text)
                                bolErr = True
                            End If
                        End If
                        If bolErr Then
                            If m_bolUsedRowColumns = True Then
                                ' In row-columns layout the text changes only for month columns
                                ' holding 1 to 12, so 3 becomes that month's name; any other
                                ' integer keeps its original text.
                                If oCol.DisplayMode = TblCell.DisplayStyle.MonthForInteger AndAlso decIntCellValue >= 1 AndAlso decIntCellValue <= 12 Then
                                    'When rowscolumn = true for integer period. if value between 1 and 12, display it as month by month name 
                                    .Text = CPTableUtility.GetMonthString(Convert.ToInt32(decIntCellValue))
                                End If
                            Else
                                ' FormatNumber with 0 places rounds and applies regional grouping,
                                ' so 1234.6 shows as a rounded whole number such as "1,235".
                                .Text = FormatNumber(decIntCellValue, 0)
                            End If
                            ' CellValue gets the formatted string in both branches, even when the
                            ' displayed text was replaced by a month name.
                            .CellValue = FormatNumber(decIntCellValue, 0)
                        End If
                    Case ColumnDataType.colNumber
                        Dim decNumCellValue As Decimal
                        Dim bolErr As Boolean = False
                        If .Controls.Count = 0 Then
                            If IsNumeric(.CellValue) Then
                                decNumCellValue = CDec(.CellValue)
                                bolErr = True
                            ElseIf IsNumeric(.Text) Then
                                decNumCellValue = CDec(.Text)
                                bolErr = True
                            End If
                        End If
                        If bolErr Then
                            ' Text uses the cell's DecimalPlace, but the formatted CellValue below
                            ' uses the column's DecimalPlace, so the two can differ in precision.
                            .Text = FormatNumber(decNumCellValue, CInt(.DecimalPlace))
                            If (.bUseOriginalValueAsCellValue) Then
                                ' With bUseOriginalValueAsCellValue the unrounded Decimal is kept,
                                ' so a value of 12.345 stays 12.345 in CellValue while Text is
                                ' rounded.
                                .CellValue = decNumCellValue
                            Else
                                .CellValue = FormatNumber(decNumCellValue, CInt(oCol.DecimalPlace))
                            End If

                        End If
                    Case ColumnDataType.colDate
                        Dim dtCellValue As Date
                        Dim bolErr As Boolean = False
                        If .Controls.Count = 0 Then
                            If IsDate(.CellValue) Then
                                dtCellValue = CDate(.CellValue)
                                bolErr = True
                            ElseIf IsDate(.Text) Then
                                dtCellValue = CDate(.Text)
                                bolErr = True
                            End If
                        End If
                        If bolErr Then
                            ' Both Text and CellValue become the short date form, so time-of-day
                            ' parts are dropped from each.
                            .Text = FormatDateTime(dtCellValue, DateFormat.ShortDate)
                            .CellValue = FormatDateTime(dtCellValue, DateFormat.ShortDate)
                        End If
                End Select
            End With
        Catch ex As Exception
            Utility.RaiseErrorToEventLog(Utility.CPEventSource.Tbl, EventLogEntryType.Error, ex)
            Throw New Exception("FormatCell>" & ex.Message, ex)
        End Try
    End Sub

#End Region

#Region "Render Table"

    ''' <summary>
    ''' Renders any table, not only this one, to an HTML string through a StringWriter pre-sized to
    ''' 32767 characters; ToString still returns the text after Close.
    ''' </summary>
    Private Function RenderTable(ByRef tblTmp As Table) As String
        Dim tw1 As New System.IO.StringWriter(New System.Text.StringBuilder(32767))
        Dim writer As New HtmlTextWriter(tw1)
        tblTmp.RenderControl(writer)
        tw1.Close()
        Return tw1.ToString()
    End Function

#End Region

#Region "Split Header"

    ''' <summary>
    ''' Builds Me.Header and adds each header row's height to _intHeaderHeight, which is added to
    ''' and not reset here.
    ''' </summary>
    Private Sub SplitFixedHeaderTable()
        Dim intR, intC As Integer

        ' Rows.Add on another table takes the row away from its current parent, which is why the
        ' loops below keep reading Me.Rows(0).
        With Me.Header
            .ID = Me.ID & "_tblHeader"
            'set cell spacing to 0
            .Attributes("cellspacing") = "0"

            'Header row repeating Flat
            If m_bolUsedRowColumns = True Then
                'Rowcolumn = true
                Me.FixedHeaderRowCount = Me.Header.Rows.Count + 1
                ' FixedHeaderRowCount counts the existing header rows plus the RowColumns row that
                ' is appended at the end of this branch.
                If Me.Header.Rows.Count > 0 Then
                    'repeating header, all first (main) row cell should display bottom border
                    Dim oCell As New TblCell
                    For intC = 0 To Me.Header.Rows(0).Cells.Count - 1
                        oCell = CType(Me.Header.Rows(0).Cells(intC), TblCell)
                        If Not oCell.BorderBottom Then
                            oCell.CssClass = "nobot"
                        End If
                    Next

                End If
                'Check the height
                For intR = 0 To Me.Header.Rows.Count - 1
                    ' A row's height is read from its first cell when that cell sets one;
                    ' otherwise the row's own height is used, and the same rule applies at every
                    ' height check below.
                    If Me.Header.Rows(intR).Cells(0).Height.IsEmpty = True Then
                        _intHeaderHeight = CInt(_intHeaderHeight + Me.Header.Rows(intR).Height.Value)
                    Else
                        _intHeaderHeight = CInt(_intHeaderHeight + Me.Header.Rows(intR).Cells(0).Height.Value)
                    End If

                Next

                If Me.RowColumns.Cells(0).Height.IsEmpty = True Then
                    _intHeaderHeight = CInt(_intHeaderHeight + Me.RowColumns.Height.Value)
                Else
                    _intHeaderHeight = CInt(_intHeaderHeight + Me.RowColumns.Cells(0).Height.Value)
                End If

                'set bottom border
                Me.RowColumns.CssClass = "bot"
                ' The tbl_cr="1" attribute tags this row in the markup as the row-columns row.
                Me.RowColumns.Attributes.Add("tbl_cr", "1")
                ' write: this is row column selecting row
                Select Case Me.TableUIMode
                    Case TableUIStyle.READ_MODE_ONLY, TableUIStyle.CHECK_IN_CHECK_OUT
                        For intC = 0 To Me.RowColumns.Cells.Count - 1
                            CType(Me.RowColumns.Cells(intC), TblCell).bolNobr = True
                        Next
                End Select
                ' Flat: RowColumn
                .Rows.Add(CType(Me.RowColumns, System.Web.UI.WebControls.TableRow))
            ElseIf Me.FixedHeaderRowCount > 0 Then
                'rowcolumn = false
                For intR = 0 To Me.FixedHeaderRowCount - 1

                    ' Each pass moves the current first body row into the header, so after N
                    ' passes the first N rows of Me.Rows have moved.
                    Select Case Me.TableUIMode
                        Case TableUIStyle.READ_MODE_ONLY, TableUIStyle.CHECK_IN_CHECK_OUT
                            For intC = 0 To Me.Rows(0).Cells.Count - 1
                                CType(Me.Rows(0).Cells(intC), TblCell).bolNobr = True
                            Next
                    End Select
                    'Flat
                    'add Header to table
                    .Rows.Add(Me.Rows(0))
                    'Check the Height
                    If Me.Header.Rows(intR).Cells(0).Height.IsEmpty = True Then
                        ' Me.Header.Rows(intR) is the row just moved, provided the header started
                        ' empty in this branch.
                        _intHeaderHeight = CInt(_intHeaderHeight + Me.Header.Rows(intR).Height.Value)
                    Else
                        _intHeaderHeight = CInt(_intHeaderHeight + Me.Header.Rows(intR).Cells(0).Height.Value)
                    End If
                Next
                'set bottom border for last row
                Me.Header.Rows(intR - 1).CssClass = "bot"
            End If


            'Add top border when table level = 1 and there is a row in the table.
            If .Rows.Count > 0 AndAlso Me.SubtableLevelNum = 1 Then
                ' " top" is appended rather than assigned so an existing class such as "bot" is
                ' kept.
                .Rows(0).CssClass &= " top"
            End If

            'Add main header
            If Me.MainHeading = True Then

                ' The main heading row also counts as a fixed header row, and it is again taken
                ' from the front of Me.Rows.
                Me.FixedHeaderRowCount += 1
                Me.Rows(0).CssClass = "mh"

                For intC = 0 To Me.Rows(0).Cells.Count - 1
                    If Me.Rows(0).Cells(intC).Text = String.Empty Then
                        ' Empty heading cells fall back to their CellValue so the heading is never
                        ' blank when a value exists.
                        Me.Rows(0).Cells(intC).Text = CStr(CType(Me.Rows(0).Cells(intC), TblCell).CellValue)
                    End If
                    'Wrap Text 

                    Select Case Me.TableUIMode
                        Case TableUIStyle.READ_MODE_ONLY, TableUIStyle.CHECK_IN_CHECK_OUT
                            CType(Me.Rows(0).Cells(intC), TblCell).bolNobr = True
                    End Select
                Next
                'Add main header table row
                'Flat
                .Rows.Add(Me.Rows(0))

                'Set small row height for dynamic loading at first time
                If Me.DisplayMode = DisplayStyle.Paging_Stack OrElse Me.DisplayMode = DisplayStyle.Paging_Redraw Then
                    ' In paging modes the heading row starts at FixedRowHeight so the first
                    ' dynamic load lays out at a small, known height.
                    .Rows(.Rows.Count - 1).Height = New Unit(Me.FixedRowHeight)
                End If

                'Check the Height
                If .Rows(.Rows.Count - 1).Cells(0).Height.IsEmpty = True Then
                    _intHeaderHeight = CInt(_intHeaderHeight + .Rows(.Rows.Count - 1).Height.Value)
                Else
                    _intHeaderHeight = CInt(_intHeaderHeight + .Rows(.Rows.Count - 1).Cells(0).Height.Value)
                End If
            End If

        End With

    End Sub

#End Region

#Region "Split Fixed Column"

    ''' <summary>
    ''' Moves the first FixedColCount cells of every remaining row of Me.Rows into _tblFixedCol,
    ''' producing one fixed row per body row.
    ''' </summary>
    Private Sub SplitFixedColTable()

        Dim intR, intC As Integer
        Dim oRow As TblRow
        ' Sized Rows.Count + 1 because a VB array bound is the upper index, so every row index has
        ' a slot.
        Dim shtIndent() As Int16 = New Int16(Me.Rows.Count) {}
        ' Largest indent found, not counting row 0; it stays 0 when no later row has an Indent
        ' attribute.
        Dim shtMax As Int16 = 0

        _tblFixedCol.Attributes("cellspacing") = "0"
        _tblFixedCol.ID = Me.ID & "_tblFixedCol"

        If Me.FixedColCount <> 0 Then
            'Flat:go thru all the main body row
            For intR = 0 To Me.Rows.Count - 1
                oRow = New TblRow
                'Go thru the fixed column(s), add to fixed column table
                For intC = 0 To Me.FixedColCount - 1
                    ' Cells(0) is taken on each pass because adding the cell to oRow removes it
                    ' from the source row.
                    oRow.Cells.Add((Me.Rows(intR).Cells(0)))
                    If intC = 0 Then
                        If oRow.Cells(0).Height.IsEmpty = True Then
                            ' Height is set only when the first fixed cell has none: paging modes
                            ' use FixedRowHeight, and other modes copy the source row's height.
                            If Me.DisplayMode = DisplayStyle.Paging_Stack OrElse Me.DisplayMode = DisplayStyle.Paging_Redraw Then
                                oRow.Height = New Unit(Me.FixedRowHeight)
                            Else
                                oRow.Height = Me.Rows(intR).Height
                            End If
                        End If

                        If IndentMode <> IndentStyle.NoIndent Then
                            If oRow.Cells(0).Attributes("Indent") IsNot Nothing Then
                                ' Indent must be numeric text; a value that cannot convert to
                                ' Short raises here.
                                shtIndent(intR) = CType(oRow.Cells(0).Attributes("Indent").ToString, Short)
                                If intR > 0 AndAlso shtIndent(intR) > shtMax Then
                                    shtMax = shtIndent(intR)
                                End If
                            End If
                        End If
                    End If
                Next
                If (IsNothing(Rows(intR).ID)) Then
                    ' Rows without an ID get a GUID so the fixed row can be paired with its body
                    ' row.
                    Rows(intR).ID = System.Guid.NewGuid().ToString()
                End If
                ' The "f" prefix gives the fixed row an ID that is unique yet derived from its
                ' body row.
                oRow.ID = "f" & Rows(intR).ID

                'add pId to Fixed column
                oRow.pId = CType(Me.Rows(intR), TblRow).pId

                'Rowcolumn = true(repeat body row)
                oRow.Attributes("class") = Rows(intR).Attributes("class")
                ' The body row's class is copied so both halves of a split row carry the same
                ' styling.
                _tblFixedCol.Rows.Add(oRow)
            Next

            ' Indent is applied to column 0 of the fixed table only when some row after the first
            ' has a positive indent.
            If shtMax > 0 Then
                'Use indent
                ProcessIndent(_tblFixedCol, 0, shtIndent, shtMax)
            End If
        End If
    End Sub

#End Region

#Region "Split Corner"

    ''' <summary>
    ''' Moves the cells that cover the first FixedColCount columns of each header row into
    ''' _tblCorner.
    ''' </summary>
    Private Sub SplitCornerTable()
        Dim oRow As New TblRow
        Dim intR, intC As Integer
        Dim blnDisplay As Boolean

        With _tblCorner
            'Set the id
            .ID = Me.ID & "_tblCorner"

            .Attributes("cellspacing") = "0"


            For intR = 0 To Me.Header.Rows.Count - 1
                oRow.CssClass = Me.Header.Rows(intR).CssClass                        ' keep the css class, needed for heights
                intC = 0                                                            ' column number
                blnDisplay = True
                '******For each column
                While intC < Me.FixedColCount
                    ' A ColumnSpan of 0 counts as one column. For example, with FixedColCount 3, a
                    ' first cell spanning 2 and a next cell with span 0 reach 2 and then 3, so two
                    ' cells move.
                    If Me.Header.Rows(intR).Cells(0).ColumnSpan = 0 Then
                        intC += 1
                    Else
                        intC += Me.Header.Rows(intR).Cells(0).ColumnSpan
                    End If
                    oRow.Cells.Add(Me.Header.Rows(intR).Cells(0))
                    ' Only the first cell moved per row is checked; if it has no height, the
                    ' corner row takes the header row's height.
                    If blnDisplay Then
                        blnDisplay = False
                        If oRow.Cells(0).Height.IsEmpty = True Then
                            oRow.Height = Me.Header.Rows(intR).Height
                        End If
                    End If
                End While
                _tblCorner.Rows.Add(oRow)
                oRow.Dispose()
                ' A fresh row is needed for each header row because the previous one now belongs
                ' to the corner table.
                oRow = New TblRow
            Next

        End With

    End Sub
#End Region

#Region "Splite Main Body"
    ''' <summary>
    ''' Appends "_tblMain" to the ID, so the other split methods, which build their IDs from Me.ID,
    ''' must run before this to avoid names like "X_tblMain_tblHeader"; a second call would append
    ''' the suffix again.
    ''' </summary>
    Private Sub SplitMainTable()
        'ID
        Me.ID = Me.ID & "_tblMain"
        'APPNEPO-382 adding extra attribute
        Me.Attributes("cellspacing") = "0"
        'set the style width and heigth to be empty string
        Me.Width = Nothing
        ' Clearing width, height and the style attribute leaves the main body with no inline size
        ' of its own.
        Me.Height = Nothing
        Me.Attributes("style") = Nothing
    End Sub
#End Region


#Region "Build Col Group"
    ''' <summary>
    ''' Emits a colgroup with one col per cell of the given row, leaving the literal "[ID]" in the
    ''' id attribute, and adds each column's displayed width to intTotalWidth, which is not reset.
    ''' </summary>
    Private Function BuildColGroup(ByVal tblTmp As System.Web.UI.WebControls.TableRow, ByRef intTotalWidth As Integer) As String

        Dim sb As New StringBuilder(32767)
        Dim intTbCellWidth As Integer
        Dim strCellWidth As String
        Dim intCellWidth As Integer
        Dim intDisplayWidth As Integer
        Dim oCell As TblCell
        Dim strStyle As String = String.Empty
        Dim strND As String = String.Empty
        sb.Append("<colgroup id='[ID]'>")
        For intTbCellWidth = 0 To tblTmp.Cells.Count - 1
            strStyle = String.Empty
            strND = String.Empty
            oCell = CType(tblTmp.Cells(intTbCellWidth), TblCell)
            ' The Unit value is truncated to an integer whatever its unit type.
            intCellWidth = CInt(oCell.Width.Value)

            'APPNEPO-2883 Table: If column widths not set on child tables, the tables displays fine.
            If intCellWidth = 0 Then
                ' A column with no width is treated as 100 so it still gets a visible width.
                intCellWidth = 100
            End If
            intDisplayWidth = intCellWidth

            With oCell
                ' Any unit other than pixels is written as a percentage, and the total adds pixel
                ' and percent numbers together alike.
                If .Width.Type = UnitType.Pixel Then
                    strCellWidth = "px"
                Else
                    strCellWidth = "%"
                End If
                Select Case .DisplayColumn
                    Case TblCell.DisplayColumnStyle.NeverDisplay
                        ' Hidden and never-displayed columns count as 0 toward the total;
                        ' display:none is written only in default mode, and NeverDisplay is also
                        ' tagged ND="1".
                        If Me.TableUIMode = TableUIStyle.DEFAULT_NORMAL Then strStyle = "display:none;"
                        intDisplayWidth = 0
                        strND = "ND=""1"""
                    Case TblCell.DisplayColumnStyle.Hidden
                        If Me.TableUIMode = TableUIStyle.DEFAULT_NORMAL Then strStyle = "display:none;"
                        intDisplayWidth = 0
                    Case TblCell.DisplayColumnStyle.Display
                End Select
                ' OrgWidth keeps the original width for later restoring. For example, a hidden
                ' 80px cell gives OrgWidth="80", WIDTH:0px and U="px", and a span of 0 is written
                ' as 1.
                sb.AppendFormat("<col OrgWidth=""{0}"" span=""{2}"" style=""WIDTH:{1};{3}"" {4} U=""{5}"" >", intCellWidth.ToString, intDisplayWidth.ToString + strCellWidth, IIf(.ColumnSpan = 0, 1, .ColumnSpan.ToString), strStyle, strND, strCellWidth)
                intTotalWidth += intDisplayWidth
            End With
        Next
        sb.Append("</colgroup>")

        Return sb.ToString
    End Function

#End Region

End Class

#End Region
