' Applies per-column and per-cell formatting to a grid table after its cells exist. FormatTable
' first picks the column row that governs the passed table: the corner table's row at
' m_intColRowIdx for the fixed-column table, or the header's row for the main table. It normalises
' that row's alignment, wrap, metadata state and visibility, then walks every body cell, copying
' type, wrap, edit locks and alignment from the header cell at the same index. Each body cell is
' rendered by FormatCellByCell or by FormatCellByColumn, which turn boolean, integer, number and
' date values into display text and a normalised CellValue. Column totals and checked-row ids
' gathered during the walk are written afterwards to a summary footer and a CAID header attribute.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web

Imports Albezo.CommonServices
Imports Albezo.Controls.Search

Partial Public Class Tbl
    Inherits System.Web.UI.WebControls.Table


#Region " Class Level Variables "

#End Region

#Region "Tbl-Methods"


    ''' --- Routine -------------------------------------------------pppp
    ''' <summary>Formats the passed table that is based on the passed Column 
    ''' and Cell information.</summary>
    ''' <param name="oTbl">[in,out] The table to format</param>
    ''' <remarks>Called after all cells of table have been created</remarks>
    '''-------------------------------------------------------------------------
    Private Sub FormatTable(ByRef oTbl As Table)

        ' These values tell the code which table is being formatted, and the same values are
        ' passed to CreateSummaryLineFooter so it knows which footer row to build.
        Const FIXED_COL_CORNER_TABLE As Integer = 0
        Const MAIN_TABLE As Integer = 1

        Dim iColIdx As Integer, intRow As Integer, intColumns As Integer, intTbl As Integer
        ' This is the absolute number of the first row. In paging modes it is added to each row
        ' index for the RN attribute, so StartRow 20 and row index 3 give RN "23".
        Dim iRowIdx As Integer = Me.StartRow   'set the beginning row count

        ' Holds one running decimal total per column position. It is filled only when
        ' AllowSummaryLine is set, and its index matches the body cell index.
        Dim alSummaryLine As List(Of Decimal) = New List(Of Decimal)

        Dim oTblCell As TblCell
        Dim WorkCol As TableRow = Nothing, WorkTbl As Table = Nothing
        ' Holds one string per column that collects "pId|" entries for the rows whose checkbox
        ' cell holds "1". These strings become the CAID attribute after the row loop.
        Dim alChk As New ArrayList


        ' Any failure below is written to the event log and rethrown with a "FormatTable>" prefix,
        ' with the original exception kept as the inner exception.
        Try

            'Based on passed Table - format accordingly
            Select Case True
                ' The table kind is recognised from a substring of its ID. If the ID matches
                ' neither pattern, WorkCol stays Nothing, so its first use below raises an
                ' exception that the Catch block logs and rethrows.
                Case oTbl.ID.IndexOf("_tblFixedCol") > -1
                    intTbl = FIXED_COL_CORNER_TABLE
                    ' For the fixed-column table, the governing column row lives in the corner
                    ' table, and the column count comes from FixedColCount instead of from a row.
                    WorkTbl = Me._tblCorner
                    WorkCol = Me._tblCorner.Rows(Me.m_intColRowIdx)
                    intColumns = Me.FixedColCount
                Case oTbl.ID.IndexOf("_tblMain") > -1
                    intTbl = MAIN_TABLE
                    ' For the main table, the column row is in the Header table, and the column
                    ' count is that row's actual cell count.
                    WorkTbl = Me.Header
                    WorkCol = Me.Header.Rows(Me.m_intColRowIdx)
                    intColumns = Me.Header.Rows(Me.m_intColRowIdx).Cells.Count
            End Select

            ' Add an array list element for each column
            For iColIdx = 0 To intColumns - 1
                ' Pre-sizing the list with one empty string per column lets the row loop append to
                ' alChk(iColIdx) by index without growing the list.
                alChk.Add(String.Empty)
            Next

            'Determine if should keep a running total while looping through cell array
            If Me.AllowSummaryLine Then
                'Populate "RowSummary" arraylist with 0 values
                For iColIdx = 0 To intColumns - 1
                    ' Seeding zeros gives every column index a starting total, so the row loop can
                    ' add to it directly.
                    alSummaryLine.Add(0)
                Next
            End If


            'Adding header formatting prior to full table formatting to ensure header cell style data is maintained
            For iColIdx = 0 To WorkCol.Cells.Count - 1      ' column loop

                ' The DirectCast requires every cell of the column row to be a TblCell; any other
                ' cell type throws here.
                Dim oCell As TblCell = DirectCast(WorkCol.Cells(iColIdx), TblCell)

                ' Default alignment depends on type: boolean and date are centred, integer and
                ' number are right-aligned, everything else is left-aligned. An alignment that was
                ' already set is kept. The same default is also stored in the BHA attribute so the
                ' body loop can read it back later.
                Select Case oCell.DataType
                    '*****************************
                    'Default justification for Boolean, Date, Integer and Number are different from other datatypes
                    ' borrowed and modified from cell version of the table to ensure default justification; cpc-3364.
                    Case ColumnDataType.colBoolean
                        If oCell.HorizontalAlign = HorizontalAlign.NotSet Then
                            oCell.HorizontalAlign = HorizontalAlign.Center
                        End If
                        'BHA is what base horizontal alignement is refered as when reading the value from the cell attribute collection
                        If oCell.Attributes("BHA") = Nothing OrElse oCell.Attributes("BHA") = "0" Then
                            ' CStr of an enum gives its numeric text, and the parse-and-convert
                            ' round trip yields that number again as a string, "2" for Center.
                            ' That is why "0" (NotSet) is treated the same as a missing BHA value.
                            oCell.Attributes("BHA") = Convert.ToInt32([Enum].Parse(GetType(System.Web.UI.WebControls.HorizontalAlign), CStr(HorizontalAlign.Center))).ToString
                        End If
                        ' Boolean columns with no display mode default to CheckOrNot. When
                        ' FormatCellByColumn renders the cell, that mode falls into its final
                        ' branch: a yes image when checked and the spacer image when unchecked.
                        If oCell.DisplayMode = TblCell.DisplayStyle.NotSet Then
                            oCell.DisplayMode = TblCell.DisplayStyle.CheckOrNot
                        End If
                    Case ColumnDataType.colDate
                        If oCell.HorizontalAlign = HorizontalAlign.NotSet Then
                            oCell.HorizontalAlign = HorizontalAlign.Center
                        End If
                        If oCell.Attributes("BHA") = Nothing OrElse oCell.Attributes("BHA") = "0" Then
                            oCell.Attributes("BHA") = Convert.ToInt32([Enum].Parse(GetType(System.Web.UI.WebControls.HorizontalAlign), CStr(HorizontalAlign.Center))).ToString
                        End If
                    Case ColumnDataType.colInteger, ColumnDataType.colNumber
                        If oCell.HorizontalAlign = HorizontalAlign.NotSet Then
                            oCell.HorizontalAlign = HorizontalAlign.Right
                        End If
                        If oCell.Attributes("BHA") = Nothing OrElse oCell.Attributes("BHA") = "0" Then
                            oCell.Attributes("BHA") = Convert.ToInt32([Enum].Parse(GetType(System.Web.UI.WebControls.HorizontalAlign), CStr(HorizontalAlign.Right))).ToString
                        End If
                    Case Else
                        If oCell.HorizontalAlign = HorizontalAlign.NotSet Then
                            oCell.HorizontalAlign = HorizontalAlign.Left
                        End If
                        If oCell.Attributes("BHA") = Nothing Or oCell.Attributes("BHA") = "0" Then
                            oCell.Attributes("BHA") = Convert.ToInt32([Enum].Parse(GetType(System.Web.UI.WebControls.HorizontalAlign), CStr(HorizontalAlign.Left))).ToString
                        End If
                End Select

                ' When m_bolUsedRowColumns is set, the column row holds TblColumn objects carrying
                ' wrap, metadata and display settings. Without it, this whole block is skipped and
                ' cells keep only the type-based defaults.
                If Me.m_bolUsedRowColumns Then
                    Dim oColm As TblColumn = DirectCast(WorkCol.Cells(iColIdx), TblColumn)
                    ' TitleWrap affects the header cell only. Body cells are governed later by the
                    ' separate ColumnWrap setting.
                    Select Case oColm.TitleWrap
                        Case TblColumn.ColumnWrapType.NoWrap
                            oCell.Wrap = False
                        Case TblColumn.ColumnWrapType.WordBreak
                            oCell.Style("word-break") = "break-all"
                        Case TblColumn.ColumnWrapType.Default
                            '8/16/13: [CPC-39042]
                            If oGlobal.LangId.Equals("J") OrElse oGlobal.LangId.Equals("K") Then
                                ' With Default title wrap, header text is kept on one line when
                                ' the language id is "J" or "K".
                                oCell.Wrap = False
                            End If
                    End Select

                    'Nov 2011 - cellvalidation
                    '*****************************
                    'Bug-[CPC-18446] - Disable table cells based on metadata (Only if referencing system level fields)
                    If Me.Entity <> AlbezoEntity.IntegrationEndpointMapping AndAlso Not IsNothing(Me.MetadataList) Then
                        ' The column's own Metadata object takes precedence. Otherwise the field
                        ' is looked up in MetadataList with the key "<Entity>|<MetadataField>",
                        ' for example "Employee|Name" for entity Employee and field Name.
                        If oColm.MetadataField.Length > 0 OrElse Not IsNothing(oColm.Metadata) Then
                            Dim mdef As MetaDataV2.MetaDataEntity = oColm.Metadata
                            If IsNothing(mdef) Then mdef = Me.MetadataList(Me.Entity.ToString & "|" & oColm.MetadataField)
                            ' Check metadata status
                            If Not IsNothing(mdef) Then
                                'Indicate field is mandatory for edit mode;  add " * " header
                                If Me.m_intType = 1 And mdef.IsFieldMandatory() Then
                                    ' When m_intType is 1 and the field is mandatory, a required
                                    ' marker span is inserted as the column's first child control,
                                    ' so it renders ahead of the title.
                                    oColm.Controls.AddAt(0, New LiteralControl("<span class='requiredTable'>* </span>"))
                                End If
                                If mdef.IsHidden Then
                                    ' Hidden metadata forces NeverDisplay, which the display check
                                    ' a few lines below then turns into the hid attribute and, in
                                    ' default UI mode, display:none.
                                    oColm.DisplayColumn = TblCell.DisplayColumnStyle.NeverDisplay
                                End If
                                If Me.m_intType = 1 AndAlso mdef.IsDisabled(0) Then
                                    ' The MetaDataDisabled flag is read again in the body loop to
                                    ' lock every cell in this column. The AllowEdit cast requires
                                    ' the column cell to be an eTblColumn.
                                    oColm.MetaDataDisabled = True
                                    DirectCast(WorkCol.Cells(iColIdx), eTblColumn).AllowEdit = eTbl.EditType.No
                                End If
                            End If
                        End If
                    End If

                    ' Any setting other than AlwaysDisplay marks the header cell with hid="1" for
                    ' client script. In default UI mode the cell is also hidden, and when
                    ' MainHeading is set, the cell at the same index in the last row of WorkTbl is
                    ' hidden too.
                    Select Case oColm.DisplayColumn
                        Case TblCell.DisplayColumnStyle.AlwaysDisplay
                            'do nothing; keep the column display.
                        Case Else
                            oColm.Attributes.Add("hid", "1") ' JS read attribute to set sort status and hide/show column
                            If Me.TableUIMode = TableUIStyle.TableUIStyleDefault Then
                                oColm.Style.Item("display") = "none"
                                If Me.MainHeading = True Then
                                    WorkTbl.Rows(WorkTbl.Rows.Count - 1).Cells(iColIdx).Style.Item("display") = "none"
                                End If
                            End If
                    End Select
                End If

            Next iColIdx

            ' When LoadData is False, every other header row takes its alignment from the column
            ' row. iLdx tracks the column-row position and advances by each cell's span. For cells
            ' with spans [0, 2, 0]: the first copies column 0, the second is centred if NotSet and
            ' moves iLdx to 3, and the third copies column 3.
            If Me.LoadData = False AndAlso Me.m_bolUsedRowColumns Then
                'Adjust column alignment (assigned on display of data)
                For intRow = 0 To WorkTbl.Rows.Count - 1
                    ' The column row itself is skipped because it is the alignment source.
                    If intRow <> Me.m_intColRowIdx Then
                        Dim iLdx As Integer = 0
                        For iColIdx = 0 To WorkTbl.Rows(intRow).Cells.Count - 1
                            If WorkTbl.Rows(intRow).Cells(iColIdx).ColumnSpan = 0 Then
                                WorkTbl.Rows(intRow).Cells(iColIdx).HorizontalAlign = WorkCol.Cells(iLdx).HorizontalAlign
                                iLdx = iLdx + 1
                            Else
                                If WorkTbl.Rows(intRow).Cells(iColIdx).HorizontalAlign = HorizontalAlign.NotSet Then
                                    WorkTbl.Rows(intRow).Cells(iColIdx).HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Center
                                End If
                                iLdx = iLdx + WorkTbl.Rows(intRow).Cells(iColIdx).ColumnSpan
                            End If
                        Next
                    End If
                Next

            End If

            'Format rows/cells
            For intRow = 0 To oTbl.Rows.Count - 1       'Row loop

                'Add Page data in the row level
                If intTbl = MAIN_TABLE Then
                    ' In the two paging modes, each main-table row gets the fixed row height and
                    ' an RN attribute holding its absolute row number.
                    Select Case Me.DisplayMode
                        Case DisplayStyle.Paging_Stack, DisplayStyle.Paging_Redraw
                            oTbl.Rows(intRow).Height = New Unit(Me.FixedRowHeight)
                            oTbl.Rows(intRow).Attributes.Add("RN", CStr(iRowIdx + intRow))
                    End Select
                End If

                '12/22/11 [Cpc-36740]: Set the pRowData properly for passing the entity objext for the Table-row - RowPreRender function
                If intTbl = MAIN_TABLE Then
                    ' The fixed-column row at the same index is passed to handlers alongside the
                    ' main row, so both halves of a visual row are available. Rows are matched by
                    ' index, so both tables are expected to have the same row count.
                    Dim intRowsData As Object = Nothing

                    If Me._tblFixedCol IsNot Nothing AndAlso Me._tblFixedCol.Rows.Count > 0 Then
                        intRowsData = DirectCast(Me._tblFixedCol.Rows(intRow), Object)
                    End If

                    ' The event is raised before this row's cells are formatted, so handlers see
                    ' the raw values and can still change them.
                    RaiseEvent TblRowPreRender(Me, New TblEventArgs(intRowsData, DirectCast(oTbl.Rows(intRow), Object)))
                End If

                For iColIdx = 0 To oTbl.Rows(intRow).Cells.Count - 1          'column loop

                    oTblCell = DirectCast(oTbl.Rows(intRow).Cells(iColIdx), TblCell)

                    ' MinimizeCellAttr is only switched on from the table; a cell that already has
                    ' it set keeps it.
                    If Me.MinimizeCellAttr Then
                        oTblCell.MinimizeCellAttr = True
                    End If


                    'Make sure we have the Cell data type set
                    If oTblCell.DataType = ColumnDataType.colNotSpecified Then
                        'Copy from header if not set in cell
                        If DirectCast(WorkCol.Cells(iColIdx), TblCell).DataType = ColumnDataType.colNotSpecified Then
                            ' When neither the cell nor the header has a type, both become
                            ' colString. Later rows then inherit colString from the header without
                            ' reaching this branch.
                            DirectCast(WorkCol.Cells(iColIdx), TblCell).DataType = ColumnDataType.colString
                            oTblCell.DataType = ColumnDataType.colString
                        Else
                            oTblCell.DataType = DirectCast(WorkCol.Cells(iColIdx), TblCell).DataType
                        End If
                    End If


                    ' A boolean cell with no display mode inherits the header's mode, which the
                    ' header loop already defaulted to CheckOrNot if it was unset.
                    If oTblCell.DataType = ColumnDataType.colBoolean AndAlso oTblCell.DisplayMode = TblCell.DisplayStyle.NotSet Then
                        ' Inherit display mode from header
                        oTblCell.DisplayMode = DirectCast(WorkCol.Cells(iColIdx), TblCell).DisplayMode
                    End If


                    If Me.m_bolUsedRowColumns Then
                        Dim oColm As TblColumn = DirectCast(WorkCol.Cells(iColIdx), TblColumn)
                        ' ColumnWrap applies NoWrap or break-all to the body cell. Any other value
                        ' leaves the cell's wrapping unchanged.
                        Select Case oColm.ColumnWrap
                            Case TblColumn.ColumnWrapType.NoWrap
                                oTbl.Rows(intRow).Cells(iColIdx).Wrap = False
                            Case TblColumn.ColumnWrapType.WordBreak
                                oTbl.Rows(intRow).Cells(iColIdx).Style("word-break") = "break-all"
                        End Select

                        'Nov 2011 - cellvalidation
                        '*****************************
                        'Bug-[CPC-18446] - Disable table cells based on metadata
                        'opted not to move to javascript routine for calling Get_MetadataInfo() for each Tobject in form for ExtensionData
                        '  for each row in table
                        If Me.Entity <> AlbezoEntity.IntegrationEndpointMapping AndAlso Not IsNothing(Me.MetadataList) Then
                            Dim mdef As MetaDataV2.MetaDataEntity = oColm.Metadata
                            ' Unlike the header step, a missing Metadata object is looked up only
                            ' when MetadataField is non-empty; otherwise mdef stays Nothing and no
                            ' lock is applied.
                            If IsNothing(mdef) AndAlso oColm.MetadataField.Length > 0 Then mdef = Me.MetadataList(Me.Entity.ToString & "|" & oColm.MetadataField)

                            If Not IsNothing(mdef) AndAlso Me.m_intType = 1 Then
                                ' In m_intType 1, a mandatory boolean field is forced to True,
                                ' given the "r" class and made non-editable. FormatCellByColumn
                                ' later checks the "r" class to choose read-only images, so this
                                ' must run before the cell is formatted.
                                If ((oColm.DataType = ColumnDataType.colBoolean) And mdef.IsFieldMandatory) Then
                                    DirectCast(oTbl.Rows(intRow).Cells(iColIdx), eTblCell).CellValue = True
                                    oTbl.Rows(intRow).Cells(iColIdx).CssClass = "r"
                                    DirectCast(oTbl.Rows(intRow).Cells(iColIdx), eTblCell).AllowEdit = eTbl.EditType.No
                                End If

                                ' A column disabled by metadata locks every cell. Otherwise, for
                                ' an existing entity whose field reports IsDisabled(1), only cells
                                ' that already hold a value are locked, so empty cells stay
                                ' editable.
                                If oColm.MetaDataDisabled Then
                                    DirectCast(oTbl.Rows(intRow).Cells(iColIdx), eTblCell).AllowEdit = eTbl.EditType.No
                                    oTbl.Rows(intRow).Cells(iColIdx).CssClass = "r"
                                ElseIf Me.IsNewEntity = False AndAlso mdef.IsDisabled(1) Then
                                    If DirectCast(WorkCol.Cells(iColIdx), eTblColumn).DataType = ColumnDataType.colBoolean Then
                                        If DirectCast(oTbl.Rows(intRow).Cells(iColIdx), eTblCell).CellValue = True Then
                                            DirectCast(oTbl.Rows(intRow).Cells(iColIdx), eTblCell).AllowEdit = eTbl.EditType.No
                                            oTbl.Rows(intRow).Cells(iColIdx).CssClass = "r"
                                        End If
                                    Else
                                        If DirectCast(oTbl.Rows(intRow).Cells(iColIdx), eTblCell).CellValue.ToString.Length > 0 Then
                                            DirectCast(oTbl.Rows(intRow).Cells(iColIdx), eTblCell).AllowEdit = eTbl.EditType.No
                                            oTbl.Rows(intRow).Cells(iColIdx).CssClass = "r"
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        Select Case oColm.DisplayColumn
                            Case TblCell.DisplayColumnStyle.AlwaysDisplay
                                'do nothing; keep the column display.
                            Case Else
                                ' Body cells get the same hid marker as their header, so client
                                ' script can show or hide the whole column together.
                                oTblCell.Attributes.Add("hid", "1") ' JS read attribute to hide/show column
                                If Me.TableUIMode = TableUIStyle.TableUIStyleDefault Then
                                    oTblCell.Style.Item("display") = "none"
                                End If
                        End Select
                    End If

                    ' Cells with ByPassFormat keep their content and text exactly as supplied.
                    If Not oTblCell.ByPassFormat Then

                        ' The check compares exact type names, so a column-row cell of any other
                        ' type name, including a subclass, goes to FormatCellByColumn.
                        If WorkCol.Cells(iColIdx).GetType.Name.Equals("TblCell") OrElse WorkCol.Cells(iColIdx).GetType.Name.Equals("eTblCell") Then

                            'NB when cell (or row) containing cell is added tableCell.DataType is "colNotSpecified;" FormatCellByCell isn't used for ByPassFormat true last check: 3/21/2012
                            FormatCellByCell(oTblCell, DirectCast(WorkCol.Cells(iColIdx), TblCell))

                        Else

                            ' The column object is passed so the cell can use the column's
                            ' DisplayFormat, DecimalPlace and display mode.
                            FormatCellByColumn(oTblCell, DirectCast(WorkCol.Cells(iColIdx), TblColumn))

                        End If
                    End If


                    '3364 Work around that ensures that base attributes are carried forward.
                    ' an objecct comaparion of cell, eTblCell, and eTbl objects that the column look type looking at inOrganizerSearchGrid.aspx accross drive if string or number do not have standard formatting consitent with portal
                    '3346
                    If oTblCell.HorizontalAlign = HorizontalAlign.NotSet Then
                        ' When formatting still left the cell without alignment, this fallback
                        ' fills it in. Left is the initial value but is always replaced by one of
                        ' the two branches below.
                        Dim eCellAlignment As HorizontalAlign = HorizontalAlign.Left
                        ' When BHA is missing, the header cell's own HorizontalAlign property is
                        ' copied instead.
                        If WorkCol.Cells(iColIdx).Attributes("BHA") = Nothing OrElse WorkCol.Attributes("BHA") = "0" Then
                            'If no header info it will use header from attribute, why am I only checking for integer and boolean?
                            eCellAlignment = WorkCol.Cells(iColIdx).HorizontalAlign
                        Else
                            ' BHA holds numeric text, so converting it back gives the enum value,
                            ' for example "3" becomes Right.
                            eCellAlignment = CType(WorkCol.Cells(iColIdx).Attributes("BHA"), HorizontalAlign)
                        End If
                        oTblCell.HorizontalAlign = eCellAlignment
                    End If

                    ' Totals are taken after formatting, from CellValue. For example, values 5 and
                    ' 7.5 in two rows of a number column give a total of 12.5.
                    If Me.AllowSummaryLine And (oTblCell.DataType = ColumnDataType.colInteger OrElse oTblCell.DataType = ColumnDataType.colNumber) Then
                        If IsNumeric(oTblCell.CellValue) Then
                            ' Values that IsNumeric rejects contribute nothing to the total.
                            alSummaryLine(iColIdx) = alSummaryLine(iColIdx) + CDec(oTblCell.CellValue)
                        Else
                            alSummaryLine(iColIdx) = alSummaryLine(iColIdx) + 0
                        End If
                    End If

                    ' This runs after FormatCellByColumn, which has already normalised "true" and
                    ' "1" to "1", so either input form counts as checked.
                    If DirectCast(WorkCol.Cells(iColIdx), TblCell).DataType = ColumnDataType.colBoolean AndAlso Me.m_bolUsedRowColumns AndAlso DirectCast(WorkCol.Cells(iColIdx), TblColumn).StoreChkboxId Then
                        If oTblCell.CellValue = "1" Then
                            ' The row must be a TblRow for its pId to be read. Each checked row
                            ' appends "pId|", giving "7|9|" for checked rows 7 and 9.
                            alChk(iColIdx) = CStr(alChk(iColIdx)) & CType(oTbl.Rows(intRow), TblRow).pId & "|"
                        End If
                    End If
                Next      'Column
            Next     'Row


            ' After all rows are processed, each StoreChkboxId boolean column publishes its
            ' checked row ids on the header cell.
            For iColIdx = 0 To WorkCol.Cells.Count - 1
                If DirectCast(WorkCol.Cells(iColIdx), TblCell).DataType = ColumnDataType.colBoolean AndAlso Me.m_bolUsedRowColumns AndAlso DirectCast(WorkCol.Cells(iColIdx), TblColumn).StoreChkboxId Then
                    If alChk(iColIdx).length > 0 Then
                        ' The trailing separator is dropped, so "7|9|" becomes "7|9". A column
                        ' with no checked rows gets an empty CAID attribute.
                        WorkCol.Cells(iColIdx).Attributes.Add("CAID", CType(alChk(iColIdx), String).substring(0, CType(alChk(iColIdx), String).length - 1))
                    Else
                        WorkCol.Cells(iColIdx).Attributes.Add("CAID", String.Empty)
                    End If
                End If
            Next

            ' The totals are passed with the column row and the table kind, so each table builds
            ' its own footer.
            If Me.AllowSummaryLine Then
                Select Case intTbl
                    Case FIXED_COL_CORNER_TABLE        'Fixed Column Table Row
                        Me.CreateSummaryLineFooter(Me._tblCorner.Rows(Me.m_intColRowIdx), FIXED_COL_CORNER_TABLE, alSummaryLine)
                    Case MAIN_TABLE        'Main Header Row
                        Me.CreateSummaryLineFooter(Me.Header.Rows(Me.m_intColRowIdx), MAIN_TABLE, alSummaryLine)
                End Select
            End If
        Catch ex As Exception
            ' The error is logged before the wrapped exception is thrown, so the log entry holds
            ' the original stack trace.
            Utility.RaiseErrorToEventLog(Utility.CPEventSource.CommonServices, EventLogEntryType.Error, ex)
            Throw New Exception("FormatTable>" & ex.Message, ex)
        End Try

        'Clean up
        alChk = Nothing
        alSummaryLine = Nothing

    End Sub


    ''' --- Routine -------------------------------------------------pppp
    ''' <summary>Formats the passed CommonServices.eStyle.eTblCell using the 
    ''' header column for attributes</summary>
    ''' <param name="oCell">[in,out] The cell to format</param>
    ''' <param name="oCol">[in] The column data</param>
    ''' <remarks>Called in FormatTable Routine 3/14/11 TFS Fix CPC-16307</remarks>
    '''-------------------------------------------------------------------------
    Private Sub FormatCellByColumn(ByRef oCell As TblCell, oCol As TblColumn)
        '[CPC-16307] need to  add Collection, Datagrid and Menu properties to TblColumn. TblColumn does not have these properites

        Try

            'TblCell.DisplayStyle values DataGridButton, HyperLink, Menu  do not appear to be implemented.  Select statement will handle values as if DisplayStyle.None

            Select Case Me.TableUIMode
                ' Classic and New UI modes set bolNobr on the cell; default mode leaves it as it
                ' is.
                Case TableUIStyle.TableUIStyleDefault
                    'DO NOTHING
                Case TableUIStyle.TableUIStyleClassic, TableUIStyle.TableUIStyleNew
                    oCell.bolNobr = True
            End Select

            ' Columns with a ReportColumnId show a pointer cursor over their cells.
            If m_bolUsedRowColumns AndAlso oCol.ReportColumnId <> String.Empty Then
                oCell.Style.Add("cursor", "pointer")
            End If

            With oCell

                ' Only boolean, integer, number and date cells are rewritten; other types pass
                ' through unchanged.
                Select Case .DataType
                    Case ColumnDataType.colBoolean

                        ' iChk starts at 0, so a value matching none of the recognised forms is
                        ' treated as unchecked.
                        Dim iChk As Integer = 0
                        Dim sWork As String = String.Empty
                        Dim sWorkText As String = String.Empty
                        Dim sChk As String = String.Empty
                        Dim sNo As String = String.Empty

                        'Logic only checks if == "true" "1", "false" "0" or option equal to "" or ""

                        If CStr(.CellValue).ToLower = "true" OrElse CStr(.CellValue) = "1" Then
                            ' CellValue is tested before Text, and the comparisons ignore case.
                            ' For example, an empty CellValue with Text "True" still counts as
                            ' checked.
                            iChk = 1
                        ElseIf .Text.ToLower = "true" OrElse .Text = "1" Then
                            iChk = 1
                        ElseIf CStr(.CellValue).ToLower = "false" OrElse CStr(.CellValue) = "0" Then
                            iChk = 0
                        ElseIf .Text.ToLower = "false" OrElse .Text = "0" Then
                            iChk = 0
                        End If

                        ' When m_intType is 1, checkbox display is forced regardless of the
                        ' column's or cell's own mode.
                        If Me.m_intType = 1 Then .DisplayMode = TblCell.DisplayStyle.CheckBox

                        ' For these two modes, CheckOrCross uses the yes/no images and CheckBox
                        ' uses the checkbox images. In both cases the "r" class picks the
                        ' read-only variant.
                        Select Case .DisplayMode
                            Case TblCell.DisplayStyle.CheckOrCross, TblCell.DisplayStyle.CheckBox
                                .Text = String.Empty
                                If .DisplayMode = TblCell.DisplayStyle.CheckOrCross Then
                                    sChk = constYesReadOnly
                                    sWork = constYes
                                    sNo = constNOReadOnly
                                    sWorkText = constNo
                                Else
                                    sChk = constChkOnBW
                                    sWork = constChkOnRBG
                                    sNo = constChkOffBW
                                    sWorkText = constChkOffRBG
                                End If

                                ' CellValue is normalised to "1" or "0", and Text becomes an img
                                ' tag. Because iChk is either 0 or 1, one of these two branches
                                ' always runs.
                                If iChk = 1 Then
                                    .CellValue = "1"
                                    sWork = CStr(IIf(.CssClass = "r", sChk, sWork))
                                ElseIf iChk = 0 Then
                                    .CellValue = "0"
                                    sWork = CStr(IIf(.CssClass = "r", sNo, sWorkText))
                                End If
                                .Text = "<img src='" & sWork & "'>"
                            Case TblCell.DisplayStyle.YesOrNo
                                If iChk = 1 Then
                                    .CellValue = "1"
                                    ' The display text comes from _hColStrings, with one key for
                                    ' checked and another for unchecked.
                                    .Text = CStr(_hColStrings.Item("70490"))
                                ElseIf iChk = 0 Then
                                    .CellValue = "0"
                                    .Text = CStr(_hColStrings.Item("75075"))
                                End If
                            ' All remaining modes, including CheckOrNot, show a yes image when
                            ' checked and the spacer image when unchecked.
                            Case Else
                                .Text = ""
                                If iChk = 1 Then
                                    .CellValue = "1"
                                    sWork = CStr(IIf(.CssClass = "r", constYesReadOnly, constYes))
                                ElseIf iChk = 0 Then
                                    .CellValue = "0"
                                    sWork = constSpacer
                                End If
                                .Text = "<img src='" & sWork & "'>"
                        End Select

                    Case ColumnDataType.colInteger

                        Dim lDecValue As Decimal
                        Dim bolWork As Boolean = False

                        ' Cells that contain child controls are not reformatted. For other cells
                        ' CellValue is preferred over Text, and a value that is not numeric leaves
                        ' the cell untouched.
                        If .Controls.Count = 0 Then
                            If IsNumeric(.CellValue) Then
                                lDecValue = CType(.CellValue, Decimal)
                                bolWork = True
                            ElseIf IsNumeric(.Text) Then
                                lDecValue = CType(.Text, Decimal)
                                bolWork = True
                            End If
                        End If

                        If bolWork Then
                            If m_bolUsedRowColumns Then

                                ' With MonthForInteger, values 1 to 12 are shown as month text
                                ' from CPTableUtility. Any other value falls through to ordinary
                                ' number formatting.
                                If oCol.DisplayMode = TblCell.DisplayStyle.MonthForInteger AndAlso lDecValue >= 1 AndAlso lDecValue <= 12 Then
                                    .Text = CPTableUtility.GetMonthString(CType(lDecValue, Integer))
                                Else
                                    ' 4/14/2011 [CPC-17070]
                                    'passing the column's decimal point value to format CW.
                                    If oCol.DisplayFormat.Length = 0 Then
                                        ' Without a DisplayFormat the value is shown with no
                                        ' decimal places, so 1234 becomes "1,234" where the
                                        ' culture groups digits with commas.
                                        .Text = FormatNumber(lDecValue, 0)
                                    Else
                                        .Text = Utility.CPFormatNumber(lDecValue, oCol.DisplayFormat, oCol.DisplayFormatCulturalAware)
                                    End If
                                End If

                            Else
                                .Text = FormatNumber(lDecValue, 0)
                            End If
                            ' CellValue is always the zero-decimal number text, even when Text
                            ' shows a month name or a custom format, so the two can differ.
                            .CellValue = FormatNumber(lDecValue, 0)
                        End If


                    Case ColumnDataType.colNumber

                        Dim lDecValue As Decimal
                        Dim bolWork As Boolean = False

                        ' The same rules apply as for integers: no child controls, CellValue
                        ' preferred over Text, and values that are not numeric are left untouched.
                        If .Controls.Count = 0 Then
                            If IsNumeric(.CellValue) Then
                                lDecValue = CType(.CellValue, Decimal)
                                bolWork = True
                            ElseIf IsNumeric(.Text) Then
                                lDecValue = CType(.Text, Decimal)
                                bolWork = True
                            End If
                        End If

                        '2/5/2010 Was struggling on pay rates ready to webdev to discover that decimal place and decimal places are different things

                        If bolWork Then
                            If m_bolUsedRowColumns Then
                                If oCol.DisplayFormat.Length = 0 Then
                                    ' The column's DecimalPlace sets the number of digits, so
                                    ' 1234.5 with DecimalPlace 2 becomes "1,234.50".
                                    .Text = FormatNumber(lDecValue, CInt(oCol.DecimalPlace))
                                Else
                                    .Text = Utility.CPFormatNumber(lDecValue, oCol.DisplayFormat, oCol.DisplayFormatCulturalAware)
                                End If
                            Else
                                ' Without row columns, the cell's own DecimalPlace is used instead
                                ' of the column's.
                                .Text = FormatNumber(lDecValue, .DecimalPlace)
                            End If

                            ' bUseOriginalValueAsCellValue keeps the raw decimal as CellValue.
                            ' Otherwise CellValue is formatted text using the column's
                            ' DecimalPlace, whichever value drove Text.
                            If .bUseOriginalValueAsCellValue Then
                                .CellValue = lDecValue
                            Else
                                .CellValue = FormatNumber(lDecValue, CInt(oCol.DecimalPlace))
                            End If
                        End If

                    Case ColumnDataType.colDate

                        Dim datWork As Date
                        Dim bolWork As Boolean = False

                        ' Dates are parsed with IsDate and CDate from CellValue first and then
                        ' from Text. Cells with child controls, or with no parsable date, are left
                        ' unchanged.
                        If .Controls.Count = 0 Then
                            If IsDate(.CellValue) Then
                                datWork = CDate(.CellValue)
                                bolWork = True
                            ElseIf IsDate(.Text) Then
                                datWork = CDate(.Text)
                                bolWork = True
                            End If
                        End If

                        If bolWork Then
                            If m_bolUsedRowColumns Then
                                ' Without a DisplayFormat, both Text and CellValue become the
                                ' short-date text for the current culture.
                                If oCol.DisplayFormat.Length = 0 Then
                                    .Text = FormatDateTime(datWork, DateFormat.ShortDate)
                                    .CellValue = FormatDateTime(datWork, DateFormat.ShortDate)
                                Else
                                    .Text = Utility.CPFormatDatetime(datWork, oCol.DisplayFormat, oCol.DisplayFormatCulturalAware)
                                    ' With a custom format, CellValue holds the date's Ticks, a
                                    ' number that increases with time, while Text shows the
                                    ' formatted date.
                                    .CellValue = datWork.Ticks
                                End If

                            Else
                                .Text = FormatDateTime(datWork, DateFormat.ShortDate)
                                .CellValue = FormatDateTime(datWork, DateFormat.ShortDate)
                            End If
                        End If

                    Case Else
                        'NOTHING
                End Select

            End With

        Catch ex As Exception
            ' The error is logged, then rethrown with a "FormatCell>" prefix and the original
            ' exception kept as the inner exception.
            Utility.RaiseErrorToEventLog(Utility.CPEventSource.CommonServices, EventLogEntryType.Error, ex)
            Throw New Exception("FormatCell>" & ex.Message, ex)
        End Try

    End Sub

#End Region

End Class
