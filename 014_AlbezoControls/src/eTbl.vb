' Turns the base table into an editable grid. It fills body rows from a dataset or a SQL reader,
' marks read-only cells, and appends one edit control per column to m_sbEditControlList for the
' client-side Tbl_* script functions. DataBind takes a template row: the column definitions in
' RowColumns, or else the last fixed header row. It passes each data record to BuildTblRow. Render
' infers editor types and may promote leading rows into headers and column definitions. It then
' sets m_bolUsedRowColumns and m_intColRowIdx, and only after that calls FormatCell and
' AddEditControl, which both read that state.
Option Explicit On
Option Compare Binary

Imports Albezo.Controls.Search
Imports System.Web
Imports System.Web.UI
Imports System.Collections.Generic

<ToolboxData("<{0}:eTbl runat=server></{0}:eTbl>")> _
Public Class eTbl
    Inherits Tbl
    'Online table edit mode
    Public Enum EditStyle
        ByCell = 0
        ByRow = 1
    End Enum

    ''' <summary>
    ''' Three-state switch. None means "not set here", so FormatCell falls through to the next
    ''' level; No and Yes are explicit answers.
    ''' </summary>
    Public Enum EditType
        None = -1
        No = 0
        Yes = 1
    End Enum

    ''' <summary>
    ''' NotSpecified lets Render infer an editor from the column data type. AddEditControl emits
    ''' markup only for Textbox, CheckBox, Calendar and, on eTblColumn cells, MultiPurposeDropDown;
    ''' every other value produces no editor.
    ''' </summary>
    Public Enum ColumnControlType
        NotSpecified = -1
        Other = 0
        Textbox = 1
        CheckBox = 2
        Calendar = 3
        Dropdown = 4
        MultiPurposeDropDown = 5
        DropdownTreeview = 6
    End Enum

    'Custom attribute
    Private _intAllowEdit As EditType = EditType.None
    ''' <summary>
    ''' Grid-level defaults are None, so Render sends AE, AD and AI to the client only when they
    ''' were set explicitly.
    ''' </summary>
    Private _intAllowDelete As EditType = EditType.None
    Private _intAllowInsert As EditType = EditType.None
    ''' <summary>
    ''' Sent to the client as the lower-case string "true" or "false" under bShowDelMsg.
    ''' </summary>
    Private _bolShowDeleteMsg As Boolean = True

    Public Property AllowEdit() As EditType
        Get
            Return _intAllowEdit
        End Get
        Set(ByVal value As EditType)
            _intAllowEdit = value
        End Set
    End Property

    Public Property AllowDelete() As EditType
        Get
            Return _intAllowDelete
        End Get
        Set(ByVal value As EditType)
            _intAllowDelete = value
        End Set
    End Property

    Public Property AllowInsert() As EditType
        Get
            Return _intAllowInsert
        End Get
        Set(ByVal value As EditType)
            _intAllowInsert = value
        End Set
    End Property

    ''' <summary>
    ''' Hides the base EditMode with an EditStyle-typed view of the same m_intEditMode field.
    ''' </summary>
    Public Overloads Property EditMode() As EditStyle
        Get
            Return m_intEditMode
        End Get
        Set(ByVal value As EditStyle)
            m_intEditMode = value
        End Set
    End Property

    Public Property ShowDeleteMsg() As Boolean
        Get
            Return _bolShowDeleteMsg
        End Get
        Set(ByVal value As Boolean)
            _bolShowDeleteMsg = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the client edit controls, one per definition cell, in column order. It reads
    ''' RowColumns when column definitions are in use, otherwise Rows(m_intColRowIdx), so Render
    ''' must set both values first. Each control id is the table ID, a type tag and the column
    ''' index. For table "grid", column 2 as a textbox gives "grid_Txt2".
    ''' </summary>
    Private Sub AddEditControl()
        Dim intCtr As Integer
        Dim objRow As eTblRow
        Dim objCell As eTblColumn
        Dim strTableId As String = String.Empty
        Dim strCalId As String = String.Empty

        strTableId = ID
        If m_bolUsedRowColumns Then
            objRow = CType(RowColumns, eTblRow)
        Else
            objRow = CType(Rows(m_intColRowIdx), eTblRow)
        End If

        For intCtr = 0 To objRow.Cells.Count - 1
            ' Compares the exact runtime type name, so a type derived from eTblColumn or eTblCell
            ' matches neither branch and gets no editor.
            If objRow.Cells(intCtr).GetType.Name.Equals("eTblColumn", StringComparison.InvariantCulture) Then
                objCell = CType(objRow.Cells(intCtr), eTblColumn)
                Select Case objCell.EditControlType
                    Case ColumnControlType.Textbox
                        ' The table id is written into the handlers without quotes, so the script
                        ' receives it as an identifier expression rather than a string literal.
                        m_sbEditControlList.AppendFormat("<input type=""text"" id=""{0}_Txt{1}"" class=""TblBox"" onkeydown=""return Tbl_BoxKeyDown({2},event);"" onblur=""Tbl_BoxKeyBlur({3});"" />", Me.ID, intCtr.ToString(), strTableId, strTableId)
                    Case ColumnControlType.CheckBox
                        m_sbEditControlList.AppendFormat("<input type=""checkbox"" id=""{0}_Chk{1}"" class=""TblBox"" onkeydown=""return Tbl_BoxKeyDown({2},event);"" onblur=""Tbl_BoxKeyBlur({3});"" />", Me.ID, intCtr.ToString(), strTableId, strTableId)
                    Case ColumnControlType.Calendar
                        ' A calendar column gets a text box, for example "grid_Cal3", carrying the
                        ' attributes from AddCalMask. It also gets an image "grid_CalImg3",
                        ' initially display:none, that opens Tbl_PopupCalendar for that box.
                        strCalId = Me.ID & "_Cal" & intCtr.ToString()
                        m_sbEditControlList.AppendFormat("<input type=""text"" id=""{0}"" class=""TblBox"" ", strCalId)
                        m_sbEditControlList.Append(AddCalMask(strCalId))
                        m_sbEditControlList.AppendFormat("/> <IMG id=""{0}_CalImg{1}"" onclick=""Tbl_PopupCalendar({2},'" & strCalId & "')""  style=""DISPLAY: none;"" hspace=1 width=14 height=14 src=""{3}"">", Me.ID, intCtr.ToString(), Me.ID, Me.CalPic)
                    Case ColumnControlType.MultiPurposeDropDown
                        ' A SearchTypeQuery equal to zero counts as undefined and aborts rendering
                        ' with an exception before any dropdown markup is written.
                        If objCell.MultiPurposeDropdownList.SearchTypeQuery = CType(0, MultiPurposeDropDownListSearch.SearchType) Then
                            Throw New Exception("MutiPurposeDropdownlist> SearchTypeQuery is undefined!")
                        End If
                        objCell.MultiPurposeDropdownList.Page = oPage
                        ' A default id is assigned only when none was set, for example "gridMPDD4"
                        ' for column 4, so explicit ids are kept.
                        If String.IsNullOrEmpty(objCell.MultiPurposeDropdownList.ID) Then

                            objCell.MultiPurposeDropdownList.ID = strTableId & "MPDD" & intCtr.ToString()
                        End If

                        ' The column records its dropdown's id in EditControlId.
                        objCell.EditControlId = objCell.MultiPurposeDropdownList.ID
                        objCell.MultiPurposeDropdownList.ReferencePosition = "tbl"
                        objCell.MultiPurposeDropdownList.Visible = False
                        ' The dropdown is rendered into a string writer and appended to the same
                        ' list as the plain input controls.
                        Dim strWriter As New IO.StringWriter()
                        Dim htmlTextWriter As New HtmlTextWriter(strWriter)
                        objCell.MultiPurposeDropdownList.RenderControl(htmlTextWriter)
                        htmlTextWriter.Close()
                        m_sbEditControlList.Append(strWriter.ToString())
                    Case Else
                        ' do nothing
                End Select
            End If
            ' Plain eTblCell definitions support the three basic editors only; a
            ' MultiPurposeDropDown setting on them produces nothing.
            If objRow.Cells(intCtr).GetType.Name.Equals("eTblCell", StringComparison.InvariantCulture) Then
                Select Case (CType(objRow.Cells(intCtr), eTblCell)).EditControlType
                    Case ColumnControlType.Textbox
                        m_sbEditControlList.AppendFormat("<input type=""text"" id=""{0}_Txt{1}"" class=""TblBox"" onkeydown=""return Tbl_BoxKeyDown({2},event);"" onblur=""Tbl_BoxKeyBlur({3});"" />", Me.ID, intCtr.ToString(), strTableId, strTableId)
                    Case ColumnControlType.CheckBox
                        m_sbEditControlList.AppendFormat("<input type=""checkbox"" id=""{0}_Chk{1}"" class=""TblBox"" onkeydown=""return Tbl_BoxKeyDown({2},event);"" onblur=""Tbl_BoxKeyBlur({3});"" />", Me.ID, intCtr.ToString(), strTableId, strTableId)
                    Case ColumnControlType.Calendar
                        strCalId = Me.ID & "_Cal" & intCtr.ToString()
                        m_sbEditControlList.AppendFormat("<input type=""text"" id=""{0}"" class=""TblBox"" ", strCalId)
                        m_sbEditControlList.Append(AddCalMask(strCalId))
                        m_sbEditControlList.AppendFormat("/> <IMG id=""{0}_CalImg{1}"" onclick=""Tbl_PopupCalendar({2},'" & strCalId & "')""  style=""DISPLAY: none;"" hspace=1 width=14 height=14 src=""{3}"">", Me.ID, intCtr.ToString(), Me.ID, Me.CalPic)
                    Case Else
                        ' do nothing
                End Select
            End If
        Next intCtr
    End Sub

    ''' <summary>
    ''' Marks cells that must not be edited by giving them the CSS class "r". For each cell, the
    ''' first level whose AllowEdit is not None wins, in this order: the cell, then its column
    ''' definition (only when RowColumns is used), then the row, then the grid. For example, a cell
    ''' with None, column No and row Yes resolves to No and gets "r". Yes and all-None leave the
    ''' class untouched. When definitions are used, every row must have no more cells than the
    ''' definition row, or GetColRow().Cells(intCtr) is out of range.
    ''' </summary>
    Private Sub FormatCell()
        Dim objCell As Object = New Object
        Dim intCtr As Integer
        Dim intEditType As EditType
        Dim objColCell As eTblColumn
        For Each objRow As eTblRow In Rows
            intCtr = 0
            For Each objCell In objRow.Cells
                intEditType = EditType.None
                ' A placeholder column lets the second Case test objColCell when there are no
                ' definitions. The non-short-circuit And is then False, because
                ' m_bolUsedRowColumns is False.
                objColCell = New eTblColumn
                If m_bolUsedRowColumns Then objColCell = CType(GetColRow.Cells(intCtr), eTblColumn)

                ' Select Case True runs only the first case whose condition is true, which gives
                ' the precedence order.
                Select Case True
                    Case (CType(objCell, eTblCell).AllowEdit <> EditType.None)
                        intEditType = CType(objCell, eTblCell).AllowEdit
                    Case (m_bolUsedRowColumns And objColCell.AllowEdit <> EditType.None)
                        intEditType = (CType(GetColRow.Cells(intCtr), eTblColumn)).AllowEdit
                    Case (objRow.AllowEdit <> EditType.None)
                        intEditType = objRow.AllowEdit
                    Case (AllowEdit <> EditType.None)
                        intEditType = AllowEdit
                End Select

                Select Case intEditType
                    Case EditType.No
                        CType(objCell, eTblCell).CssClass = "r"
                End Select
                intCtr = intCtr + 1
            Next
        Next
    End Sub

    ''' <summary>
    ''' Creates one body row from the template row and one data record. The record is a DataRow when
    ''' bFromDataset is True, otherwise the open data reader. RowParams fill the row's pId and
    ''' attributes first. Each template cell then gives its display and edit settings to a new cell,
    ''' whose text and value are read according to ColumnMapBy.
    ''' </summary>
    Private Sub BuildTblRow(ByVal oTmpRow As eTblRow, ByVal dRow As Object, ByVal bFromDataset As Boolean)
        Dim oTblRow As New eTblRow
        Dim oTblCell As New eTblCell
        Dim oCol As Object = New Object
        Dim intCtr As Integer, intCtr2 As Integer
        Dim objColValue As Object = Nothing
        Dim objColText As String = String.Empty
        Dim objParam As TblParam
        Dim intTextIndex As Integer, intValueIndex As Integer
        Dim strFixedTooltip As String = String.Empty

        'this build the row param
        For intCtr = 0 To RowParams.Count - 1
            objParam = CType(RowParams.Item(intCtr), TblParam)
            Select Case ColumnMapBy
                ' BySequence maps parameter i to field i. BySqlIndex uses each parameter's
                ' SqlIndex and skips parameters whose index is -1.
                Case ColumnMapByStyle.BySequence
                    If objParam.IsPrimaryId Then
                        oTblRow.pId = GetDataValue(dRow, bFromDataset, intCtr).ToString
                    Else
                        oTblRow.Attributes.Item(objParam.Name) = GetDataValue(dRow, bFromDataset, intCtr).ToString
                    End If
                Case ColumnMapByStyle.BySqlIndex
                    If objParam.SqlIndex <> -1 Then
                        If objParam.IsPrimaryId Then
                            oTblRow.pId = GetDataValue(dRow, bFromDataset, objParam.SqlIndex).ToString
                        Else
                            oTblRow.Attributes.Item(objParam.Name) = GetDataValue(dRow, bFromDataset, objParam.SqlIndex).ToString
                        End If
                    End If
            End Select
        Next
        objParam = Nothing

        ' Under BySequence, intCtr leaves the parameter loop equal to RowParams.Count, so cell
        ' fields continue after the parameter fields. With two parameters, fields 0 and 1 feed the
        ' row and the first cell starts at field 2.
        For intCtr2 = 0 To oTmpRow.Cells.Count - 1
            ' With column definitions the template cells are read as eTblColumn and also give a
            ' fixed tooltip. Otherwise they are eTblCell and the tooltip stays empty. The
            ' properties are late-bound through the Object variable oCol.
            If RowColumns.Cells.Count > 0 Then
                oCol = CType(oTmpRow.Cells(intCtr2), eTblColumn)
                strFixedTooltip = CStr(oCol.FixedToolTip)
            Else
                oCol = CType(oTmpRow.Cells(intCtr2), eTblCell)
            End If
            oTblCell.DataType = CType(oCol.DataType, Tbl.ColumnDataType)
            oTblCell.Name = CStr(oCol.Name)
            oTblCell.DisplayMode = CType(oCol.DisplayMode, TblCell.DisplayStyle)
            oTblCell.DisplayColumn = CType(oCol.DisplayColumn, TblCell.DisplayColumnStyle)
            oTblCell.DecimalPlace = CShort(oCol.DecimalPlace)
            oTblCell.AllowHTML = CBool(oCol.AllowHTML)
            oTblCell.AllowEdit = CType(oCol.AllowEdit, EditType)
            oTblCell.EditControlType = CType(oCol.EditControlType, ColumnControlType)
            oTblCell.EditControlId = CStr(oCol.EditControlId)
            oTblCell.OnCellClick = CStr(oCol.OnCellClick)
            oTblCell.OnCellBlur = CStr(oCol.OnCellBlur)
            oTblCell.OnCellHide = CStr(oCol.OnCellHide)

            Select Case ColumnMapBy
                Case ColumnMapByStyle.BySequence
                    ' SameField uses one field for both text and value, and a null gives empty
                    ' text. PreviousField takes the value from the current field and the text from
                    ' the next; NextField is the reverse. Both of these consume two fields. For
                    ' example, with the cursor at 2, PreviousField reads the value from 2 and the
                    ' text from 3, and the next cell starts at 4. A null value field leaves
                    ' CellValue as Nothing.
                    Select Case CType(oCol.ValueFrom, TblCell.ValuePosition)
                        Case TblCell.ValuePosition.SameField
                            If Tbl_IsDbNull(dRow, bFromDataset, intCtr) Then
                                objColText = String.Empty
                            Else
                                objColValue = GetDataValue(dRow, bFromDataset, intCtr)
                                objColText = objColValue.ToString()
                            End If
                        Case TblCell.ValuePosition.PreviousField
                            If Not Tbl_IsDbNull(dRow, bFromDataset, intCtr) Then objColValue = GetDataValue(dRow, bFromDataset, intCtr)
                            intCtr = intCtr + 1
                            objColText = GetDataValue(dRow, bFromDataset, intCtr).ToString()
                        Case TblCell.ValuePosition.NextField
                            objColText = GetDataValue(dRow, bFromDataset, intCtr).ToString()
                            intCtr = intCtr + 1
                            If Not Tbl_IsDbNull(dRow, bFromDataset, intCtr) Then objColValue = GetDataValue(dRow, bFromDataset, intCtr)
                    End Select
                    intCtr = intCtr + 1
                Case ColumnMapByStyle.BySqlIndex
                    ' A TextSqlIndex of -1 means the cell reads no data. A ValueSqlIndex of -1
                    ' falls back to the text field, so TextSqlIndex 3 with ValueSqlIndex -1 reads
                    ' both text and value from field 3.
                    If Not oCol.TextSqlIndex = -1 Then
                        intTextIndex = CInt(oCol.TextSqlIndex)
                        intValueIndex = CInt(oCol.ValueSqlIndex)
                        If intValueIndex = -1 Then intValueIndex = intTextIndex
                        objColText = GetDataValue(dRow, bFromDataset, intTextIndex).ToString()
                        If Not Tbl_IsDbNull(dRow, bFromDataset, intValueIndex) Then objColValue = GetDataValue(dRow, bFromDataset, intValueIndex)
                    End If
            End Select

            oTblCell.CellValue = objColValue
            oTblCell.Text = objColText
            oTblCell.ToolTip = strFixedTooltip
            oTblRow.Cells.Add(oTblCell)
            oTblCell.Dispose()
            oTblCell = New eTblCell
            ' Resetting text and value stops a cell that reads no field from inheriting the
            ' previous column's data.
            objColText = String.Empty
            objColValue = Nothing
        Next

        ' Rows are appended; existing body rows are not cleared.
        MyBase.Rows.Add(oTblRow)
        oTblRow.Dispose()
        oTblRow = New eTblRow
    End Sub

    ''' <summary>
    ''' Returns the row that holds column definitions: RowColumns when in use, otherwise the last
    ''' fixed header row.
    ''' </summary>
    Private Function GetColRow() As eTblRow
        Dim oRow As eTblRow
        If m_bolUsedRowColumns Then
            oRow = CType(RowColumns, eTblRow)
        Else
            oRow = CType(Rows(FixedHeaderRowCount - 1), eTblRow)
        End If

        Return oRow
    End Function

    ''' <summary>
    ''' Converts every cell of the given row into an eTblColumn definition appended to RowColumns;
    ''' Render uses this when AutoCreateColumn is on.
    ''' </summary>
    Private Sub CreateColumnRow(ByVal oRow As eTblRow)
        Dim oCell As eTblCell
        For Each oCell In oRow.Cells
            RowColumns.Cells.Add(CreateColumn(oCell))
        Next
    End Sub

    ''' <summary>
    ''' Copies each listed setting from the cell into a new column, with attribute values copied as
    ''' strings. Settings not copied here, such as the SQL indexes and FixedToolTip, keep the new
    ''' column's defaults.
    ''' </summary>
    Private Function CreateColumn(ByVal oCell As eTblCell) As eTblColumn
        Dim oColumn As New eTblColumn
        Dim strKey As String

        With oColumn
            .ID = oCell.ID
            .Text = oCell.Text
            .DataType = oCell.DataType
            .CellValue = oCell.CellValue
            .ValueFrom = oCell.ValueFrom
            .Name = oCell.Name
            .DisplayMode = oCell.DisplayMode
            .DisplayColumn = oCell.DisplayColumn
            .DecimalPlace = oCell.DecimalPlace
            .AllowHTML = oCell.AllowHTML
            .bolNobr = oCell.bolNobr
            .AllowEdit = oCell.AllowEdit
            .EditControlType = oCell.EditControlType
            .EditControlId = oCell.EditControlId
            .OnCellClick = oCell.OnCellClick
            .OnCellBlur = oCell.OnCellBlur
            .OnCellHide = oCell.OnCellHide
            For Each strKey In oCell.Attributes.Keys
                .Attributes.Item(strKey) = oCell.Attributes.Item(strKey).ToString
            Next
        End With

        Return oColumn
    End Function

    ''' <summary>
    ''' overriding for eTbl to render. iType is define to 1 for eTBL rendering
    ''' </summary>
    ''' <remarks></remarks>
    Friend Overrides Function CallRenderTbl() As String
        ' m_intType = 1 selects eTbl rendering in the base class before it builds the table.
        m_intType = 1
        Return MyBase.CallRenderTbl()
    End Function

    ''' <summary>
    ''' Overriding the OnLoad method to force SuppressCol to false
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        ' Forced off before the base OnLoad, overriding whatever was set in markup or code
        ' earlier.
        AllowSuppress = False
        AllowColReorder = False
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' overriding the render function for eTbl. iType is defined to 1 for eTbl control.
    ''' </summary>
    ''' <param name="Output"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub Render(ByVal Output As HtmlTextWriter)
        ' Render order matters. Editor types are inferred first, column definitions are then
        ' promoted, and the column-row state is set before FormatCell and AddEditControl read it.
        m_intType = 1
        m_strId = ID

        ' Without column definitions, editors are inferred from the last fixed header row. String,
        ' integer and number map to Textbox, boolean to CheckBox, and date to Calendar. Other data
        ' types stay NotSpecified and get no editor.
        If (RowColumns.Cells.Count = 0 AndAlso Rows.Count >= FixedHeaderRowCount) Then
            For Each oCell As eTblCell In Rows(FixedHeaderRowCount - 1).Cells
                If oCell.EditControlType = ColumnControlType.NotSpecified Then
                    Select Case oCell.DataType
                        Case ColumnDataType.colString, ColumnDataType.colInteger, ColumnDataType.colNumber
                            oCell.EditControlType = ColumnControlType.Textbox
                        Case ColumnDataType.colBoolean
                            oCell.EditControlType = ColumnControlType.CheckBox
                        Case ColumnDataType.colDate
                            oCell.EditControlType = ColumnControlType.Calendar
                    End Select
                End If
            Next
        End If

        ' The condition requires at least FixedHeaderRowCount body rows. With FixedHeaderRowCount
        ' 2, row 1 becomes the column definitions, Rows(0) is added to Header once by the loop,
        ' and RemoveAt(0) then drops it from Rows.
        If (AutoCreateColumn And RowColumns.Cells.Count = 0 And Rows.Count > FixedHeaderRowCount - 1) Then
            CreateColumnRow(CType(Rows(FixedHeaderRowCount - 1), eTblRow))
            Dim intCtr As Short
            For intCtr = 0 To FixedHeaderRowCount - 2
                Header.Rows.Add(Rows(0))
            Next
            Rows.RemoveAt(0)
        End If

        ' With definitions, the column row index becomes Header.Rows.Count. Otherwise it is the
        ' last fixed header row, for example 1 when FixedHeaderRowCount is 2.
        If RowColumns.Cells.Count > 0 Then
            m_bolUsedRowColumns = True
            m_intColRowIdx = Header.Rows.Count
        Else
            m_intColRowIdx = FixedHeaderRowCount - 1
        End If

        ' With no rows and no column definitions the control writes no output at all.
        If (Rows.Count = 0 And RowColumns.Cells.Count = 0) Then

        Else
            Attributes.Item("S") = String.Empty
            ' An enum's GetHashCode yields its underlying integer, so AE, AD and AI reach the
            ' client as "0" or "1".
            If AllowEdit <> EditType.None Then JsProperties.Add("AE", AllowEdit.GetHashCode().ToString)
            If AllowDelete <> EditType.None Then JsProperties.Add("AD", AllowDelete.GetHashCode().ToString)
            If AllowInsert <> EditType.None Then JsProperties.Add("AI", AllowInsert.GetHashCode().ToString)
            JsProperties.Add("bShowDelMsg", ShowDeleteMsg.ToString.ToLower)
            ' Both calls depend on m_bolUsedRowColumns and m_intColRowIdx set above, and both run
            ' before the base render.
            FormatCell()
            AddEditControl()
            MyBase.Render(Output)
        End If
    End Sub

    ''' <summary>
    ''' Defaults for every constructor: grid UI, multi-row selection, column sorting off and an
    ''' empty set of column definitions.
    ''' </summary>
    Public Sub New()
        Me.m_intType = 1
        Me.TableUIMode = TableUIStyle.Grid
        Me.RowColumns = New eTblRow
        Me.SelectionMode = SelectionStyle.MultipleRow
        Me.AllowColSort = False
    End Sub

    ''' <summary>
    ''' Takes language, request and browser details from the page, and copies the rid, sno, ui,
    ''' resourceid, sessionid and resetCK query values into the control.
    ''' </summary>
    Public Sub New(ByVal oPageRef As Page)
        Me.m_intType = 1
        Me.TableUIMode = TableUIStyle.Grid
        Me.RowColumns = New eTblRow
        Me.SelectionMode = SelectionStyle.MultipleRow
        Me.AllowColSort = False

        Me.RowColumns = New eTblRow
        Me.AcceptLanguage = oPageRef.Request.ServerVariables("HTTP_ACCEPT_LANGUAGE")
        Me.oPage = oPageRef
        Me.oReq = oPageRef.Request()

        Dim oBrowser As System.Web.HttpBrowserCapabilities
        oBrowser = oPageRef.Request.Browser
        ' Any browser name containing "IE" in upper case counts as IE.
        Me.IsIE = (oBrowser.Browser.ToUpper.IndexOf("IE") >= 0)

        Rid = oReq.QueryString("rid")
        Sno = oReq.QueryString("sno")
        Ui = oReq.QueryString("ui")
        ResourceId = oReq.QueryString("resourceid")
        SessionId = oReq.QueryString("sessionid")
        ResetCK = oReq.QueryString("resetCK")
    End Sub

    ''' <summary>
    ''' Everything is supplied by the caller; no query string values are read.
    ''' </summary>
    Public Sub New(ByVal strRootPath As String, ByVal strAcceptLanguage As String, ByVal oPageRef As Page, ByVal oReqRef As HttpRequest, ByVal bolIsIE As Boolean)
        Me.m_intType = 1
        Me.TableUIMode = TableUIStyle.Grid
        Me.RowColumns = New eTblRow
        Me.SelectionMode = SelectionStyle.MultipleRow
        Me.AllowColSort = False

        Me.RootPath = strRootPath
        Me.AcceptLanguage = strAcceptLanguage
        Me.oPage = oPageRef
        Me.oReq = oReqRef
        Me.IsIE = bolIsIE
    End Sub

    ''' <summary>
    ''' Populates the table in databind method. all the data retrieval will be performed
    ''' here depending on the datatype.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub DataBind()
        Dim oTable As DataTable
        Dim oDRow As DataRow
        Dim oRow As New eTblRow
        Dim intCtr As Int32

        If RowColumns.Cells.Count > 0 Then
            oRow = CType(RowColumns, eTblRow)
        Else
            oRow = CType(Rows(FixedHeaderRowCount - 1), eTblRow)
        End If

        Select Case DataSourceBy
            Case DataSourceByType.ByDataset
                If Not DataSource Is Nothing Then
                    If DataSource.Tables.Count > 0 Then
                        oTable = DataSource.Tables(0)
                        For intCtr = 0 To oTable.Rows.Count - 1
                            oDRow = oTable.Rows(intCtr)
                            BuildTblRow(oRow, oDRow, True)
                        Next intCtr
                    End If
                End If
            Case DataSourceByType.BySQL
                Dim arrParams As New ArrayList()
                Dim intCtr2 As Short
                Using oaccess As New Albezo.CommonServices.DataAccess.DBAccess(Me.m_strConnectionString, "SqlClient")
                    If m_htParameter.Count > 0 Then
                        ' Parameters are fetched by integer position 0 to Count-1 and rewrapped as
                        ' CPDBParameter in that order.
                        For intCtr2 = 0 To m_htParameter.Count - 1
                            Dim WorkingSqlParameter = CType(m_htParameter.Item(intCtr2), CPTSqlParameter)
                            arrParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter(WorkingSqlParameter.ParamName, _
                                                                                                      WorkingSqlParameter.ParamType, _
                                                                                                      WorkingSqlParameter.ParamValue))
                        Next intCtr2
                    End If
                    ' CommandBehavior.CloseConnection ties the connection's lifetime to the
                    ' reader, so disposing the reader in the Using block also closes the
                    ' connection.
                    Dim CtrlDrWithClose = oaccess.ExecuteReader(Me.m_strSQL, arrParams, Me.m_intSqlType, CommandBehavior.CloseConnection, 0)

                    Using (CtrlDrWithClose)
                        While (CtrlDrWithClose.Read())
                            BuildTblRow(oRow, CtrlDrWithClose, False)
                        End While
                    End Using
                End Using
                arrParams = Nothing
        End Select
    End Sub
    ''' <summary>
    ''' Add a new column into the row pass.
    ''' </summary>
    ''' <param name="oCell">designated eTblColumn object to be added into the column list.</param>
    ''' <returns>eTblColumn object</returns>
    ''' <remarks></remarks>
    Public Function AddColumn(ByVal oCell As eTblColumn) As eTblColumn
        RowColumns.Cells.Add(oCell)
        Return (oCell)
    End Function

    ''' <summary>
    ''' Create a header row and added to header array.
    ''' </summary>
    ''' <returns>eTblRow object</returns>
    ''' <remarks></remarks>
    Public Function CreateHeaderRow() As eTblRow
        Dim objRow As New eTblRow
        Header.Rows.Add(objRow)
        Return objRow
    End Function

    ''' <summary>
    ''' Create a body row and added to row array.
    ''' </summary>
    ''' <returns>eTblRow object</returns>
    ''' <remarks></remarks>
    Public Function CreateBodyRow() As eTblRow
        Dim objRow As New eTblRow
        Rows.Add(objRow)
        Return objRow
    End Function

    ''' <summary>
    ''' Create a footer row and added to footer array.
    ''' </summary>
    ''' <returns>eTblRow object</returns>
    ''' <remarks></remarks>
    Public Function CreateFooterRow() As eTblRow
        Dim objRow As New eTblRow
        Footer.Rows.Add(objRow)
        Return objRow
    End Function

End Class
