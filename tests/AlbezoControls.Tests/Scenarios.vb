Imports System.Data
Imports System.Globalization
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Albezo.Controls

''' <summary>
''' The pages the tests render: each method places controls on the scenario page as a page of the suite does,
''' with the data they are given. Runs in the site's application domain (see WebHost).
''' </summary>
Public Class Scenarios

    ''' <summary>The rows the tables get: resource, hours, billable, date.</summary>
    Public Shared Function Hours(Optional ByVal rows As Integer = 3) As DataSet
        ' Builds a new DataSet with one table named "hours" and four typed columns. It fills the
        ' table with the first `rows` entries of `data`, so `rows` must be between 0 and 3, and 0
        ' gives a table with its columns and no rows.
        Dim ds As New DataSet
        Dim dt As DataTable = ds.Tables.Add("hours")
        dt.Columns.Add("Resource", GetType(String))
        dt.Columns.Add("Hours", GetType(Decimal))
        dt.Columns.Add("Billable", GetType(Boolean))
        dt.Columns.Add("Date", GetType(DateTime))
        ' One name contains an ampersand, which the tests expect to come out encoded as `&amp;`.
        ' The hours add up to 22.75 (7.5 + 3 + 12.25), the figure the summary-line test looks for.
        Dim data As Object()() = {
            New Object() {"Smith", 7.5D, True, New DateTime(2024, 3, 4)},
            New Object() {"Jones", 3D, False, New DateTime(2024, 3, 5)},
            New Object() {"Brown & Sons", 12.25D, True, New DateTime(2024, 3, 6)}}
        For i As Integer = 0 To rows - 1
            ' `Rows.Add` fills the columns from the array by position, so each inner array must
            ' keep the column order declared above.
            dt.Rows.Add(data(i))
        Next
        Return ds
    End Function

    ''' <summary>
    ''' Builds the Tbl most scenarios share, fed from the DataSet. Its column keys c0 to c3 follow
    ''' the table's column order, and the saved sort and reorder strings and the tests' `N="cN"`
    ''' matches refer to those keys.
    ''' </summary>
    Private Shared Function HoursTbl(ByVal rows As Integer) As Tbl
        Dim oTbl As New Tbl With {.ID = "tblHours"}
        oTbl.DataSourceBy = Tbl.DataSourceByType.ByDataset
        oTbl.DataSource = Hours(rows)
        oTbl.AddColumn(New TblColumn("Resource", "c0", Tbl.ColumnDataType.colString, New Unit(150)))
        oTbl.AddColumn(New TblColumn("Hours", "c1", Tbl.ColumnDataType.colNumber, New Unit(80)))
        oTbl.AddColumn(New TblColumn("Billable", "c2", Tbl.ColumnDataType.colBoolean, New Unit(80)))
        oTbl.AddColumn(New TblColumn("Date", "c3", Tbl.ColumnDataType.colDate, New Unit(100)))
        Return oTbl
    End Function

    Public Shared Sub TblFromDataSet(ByVal page As ScenarioPage)
        ' `ScenarioPage` calls this from `OnInit`, so `DataBind` reads the DataSet before the
        ' table joins the form and long before it renders.
        Dim oTbl As Tbl = HoursTbl(3)
        oTbl.DataBind()
        page.Body.Controls.Add(oTbl)
    End Sub

    Public Shared Sub TblBySql(ByVal page As ScenarioPage)
        ' No DataSource here: the rows would come from `SQL` run against the configured
        ' connection. The test expects the exception raised inside `DataBind` to come back as the
        ' page text, so the random Guid parameter only has to get the query as far as the
        ' connection.
        Dim oTbl As New Tbl With {.ID = "tblSql", .ConnectionString = CommonServices.Utility.ConnectionString}
        oTbl.DataSourceBy = Tbl.DataSourceByType.BySQL
        oTbl.SQL = "SELECT Name, Hours FROM TimeEntry WHERE ResourceId = @ResourceId"
        oTbl.AddSqlParameter("@ResourceId", DbType.Guid, Guid.NewGuid())
        oTbl.AddColumn(New TblColumn("Resource", "c0", Tbl.ColumnDataType.colString, New Unit(150)))
        oTbl.DataBind()
        page.Body.Controls.Add(oTbl)
    End Sub

    Public Shared Sub TblEmpty(ByVal page As ScenarioPage)
        ' Zero rows: the test expects the column titles to render and the body to hold no rows.
        Dim oTbl As Tbl = HoursTbl(0)
        oTbl.DataBind()
        page.Body.Controls.Add(oTbl)
    End Sub

    Public Shared Sub TblPaging(ByVal page As ScenarioPage)
        Dim oTbl As Tbl = HoursTbl(3)
        oTbl.TableUIMode = Tbl.TableUIStyle.Grid
        oTbl.DisplayMode = Tbl.DisplayStyle.Paging_Redraw
        oTbl.FixedRowHeight = 20
        ' `TotalRow` claims 51 rows while the DataSet holds 3. With rows 20px high, the test
        ' expects the spacer at the foot of the scroll range at a top of at least 1000px (50 ×
        ' 20).
        oTbl.TotalRow = 51
        oTbl.DataBind()
        page.Body.Controls.Add(oTbl)
    End Sub

    Public Shared Sub TblRecordAmount(ByVal page As ScenarioPage)
        Dim oTbl As Tbl = HoursTbl(3)
        ' Two of the three rows, so only the first two render.
        oTbl.RecordAmount = 2
        oTbl.DataBind()
        page.Body.Controls.Add(oTbl)
    End Sub

    Public Shared Sub TblSortedByCookie(ByVal page As ScenarioPage)
        Dim oTbl As Tbl = HoursTbl(3)
        ' With cookies enabled, the four saved-appearance strings below shape the output, and all
        ' four are set so that only these values count.
        oTbl.LoadData = True
        oTbl.EnableCookies = True
        ' The saved appearance the page hands on: hours descending, nothing resized, hidden or moved.
        oTbl.SortCK = "c1-"
        oTbl.ResizeCK = String.Empty
        oTbl.HideCK = String.Empty
        oTbl.ReorderCK = String.Empty
        oTbl.DataBind()
        page.Body.Controls.Add(oTbl)
        ' The lambda captures `oTbl` and reads `MainHTML` only when `Echo` renders, after
        ' `DataBind` has filled it. The test takes the text between the `<echo>` tags.
        page.Body.Controls.Add(New Echo(Function() oTbl.MainHTML))
    End Sub

    Public Shared Sub TblReorderedByCookie(ByVal page As ScenarioPage)
        Dim oTbl As Tbl = HoursTbl(3)
        oTbl.LoadData = True
        oTbl.EnableCookies = True
        ' The saved appearance: nothing resized, hidden or sorted; the hours column moved to the end.
        oTbl.SortCK = String.Empty
        oTbl.ResizeCK = String.Empty
        oTbl.HideCK = String.Empty
        ' A single key in the reorder string gives the column order c0, c2, c3, c1 that the test
        ' checks: the listed key goes last and the rest keep their order.
        oTbl.ReorderCK = "c1"
        oTbl.DataBind()
        page.Body.Controls.Add(oTbl)
        page.Body.Controls.Add(New Echo(Function() oTbl.MainHTML))
    End Sub

    Public Shared Sub TblGridSummaryLine(ByVal page As ScenarioPage)
        Dim oTbl As Tbl = HoursTbl(3)
        oTbl.TableUIMode = Tbl.TableUIStyle.Grid
        oTbl.AllowSummaryLine = True
        ' Cell 1 of `RowColumns` is the Hours column (cell 0 is Resource). The cast reaches
        ' `SummaryType`, and the summary line should show 22.75.
        CType(oTbl.RowColumns.Cells(1), TblColumn).SummaryType = TblColumn.SummaryTypeStyle.Sum
        oTbl.DataBind()
        page.Body.Controls.Add(oTbl)
    End Sub

    Public Shared Sub TblTreeLines(ByVal page As ScenarioPage)
        ' Unlike the DataSet scenarios, this one builds the rows directly with `CreateBodyRow` and
        ' calls no `DataBind`. `FixedColCount` 1 puts the Task column in the fixed part, the
        ' `tblTree_tblFixedCol` table the tests search.
        Dim oTbl As New Tbl With {.ID = "tblTree"}
        oTbl.TableUIMode = Tbl.TableUIStyle.Grid
        oTbl.IndentMode = Tbl.IndentStyle.Line
        oTbl.FixedColCount = 1
        oTbl.AddColumn(New TblColumn("Task", "c0", Tbl.ColumnDataType.colString, New Unit(200)))
        oTbl.AddColumn(New TblColumn("Hours", "c1", Tbl.ColumnDataType.colNumber, New Unit(80)))
        ' Each node holds a name, a level and the hours as text. The level is written into the
        ' name cell's `Indent` attribute as a string: 0, 1 or 2.
        For Each node As Object() In New Object()() {New Object() {"Project", 0, "40"}, New Object() {"Design", 1, "16"}, New Object() {"Review", 2, "4"}}
            Dim oRow As TblRow = oTbl.CreateBodyRow()
            Dim oName As New TblCell With {.Text = CStr(node(0))}
            oName.Attributes("Indent") = CStr(node(1))
            oRow.Cells.Add(oName)
            oRow.Cells.Add(New TblCell With {.Text = CStr(node(2))})
        Next
        page.Body.Controls.Add(oTbl)
    End Sub

    Public Shared Sub TblTreeIndent(ByVal page As ScenarioPage)
        Dim oTbl As New Tbl With {.ID = "tblTree"}
        oTbl.TableUIMode = Tbl.TableUIStyle.Grid
        ' The only difference from `TblTreeLines`. In Space mode the test expects level 1 padded
        ' 9px, level 2 27px (18px a level, less 9), and level 0 unpadded.
        oTbl.IndentMode = Tbl.IndentStyle.Space
        oTbl.FixedColCount = 1
        oTbl.AddColumn(New TblColumn("Task", "c0", Tbl.ColumnDataType.colString, New Unit(200)))
        oTbl.AddColumn(New TblColumn("Hours", "c1", Tbl.ColumnDataType.colNumber, New Unit(80)))
        For Each node As Object() In New Object()() {New Object() {"Project", 0, "40"}, New Object() {"Design", 1, "16"}, New Object() {"Review", 2, "4"}}
            Dim oRow As TblRow = oTbl.CreateBodyRow()
            Dim oName As New TblCell With {.Text = CStr(node(0))}
            oName.Attributes("Indent") = CStr(node(1))
            oRow.Cells.Add(oName)
            oRow.Cells.Add(New TblCell With {.Text = CStr(node(2))})
        Next
        page.Body.Controls.Add(oTbl)
    End Sub

    Public Shared Sub TblExport(ByVal page As ScenarioPage)
        Dim oTbl As Tbl = HoursTbl(3)
        oTbl.DataBind()
        page.Body.Controls.Add(oTbl)
        ' `ExportData` writes the file into the response after `DataBind` has loaded the rows.
        ' `RenderNothing` then stops the page's own HTML, so the body holds only the export, which
        ' the test opens as an Excel workbook.
        oTbl.ExportData(page.Response)
        page.RenderNothing = True
    End Sub

    Public Shared Sub ETblFromDataSet(ByVal page As ScenarioPage)
        Dim oTbl As New eTbl With {.ID = "etblHours"}
        oTbl.DataSourceBy = Tbl.DataSourceByType.ByDataset
        ' Two rows and two columns, so the test expects four editable cells.
        oTbl.DataSource = Hours(2)
        oTbl.AddColumn(New eTblColumn("Resource", "c0", Tbl.ColumnDataType.colString, New Unit(150)))
        oTbl.AddColumn(New eTblColumn("Hours", "c1", Tbl.ColumnDataType.colNumber, New Unit(80)))
        oTbl.DataBind()
        page.Body.Controls.Add(oTbl)
    End Sub

    Private Shared Function HoursTable(ByVal page As ScenarioPage, ByVal rows As Integer) As CPTable.Table
        ' The language comes from the request's Accept-Language header, which `TestRequest`
        ' answers with "en-US,en;q=0.8". `CP_SetLocale` then sets the `LangId` and `CodeId` that
        ' are copied into the table.
        Dim language As String = page.Request.ServerVariables("HTTP_ACCEPT_LANGUAGE")
        Dim oGlobal As New CommonServices.Globalization
        oGlobal.CP_SetLocale(language)
        Dim oTable As New CPTable.Table With {.ControlId = "cptHours", .HttpAcceptLanguage = language, .LangId = oGlobal.LangId, .CodeId = oGlobal.CodeId,
                                              .AppPath = page.Request.ApplicationPath, .CurrentFile = page.Request.FilePath}
        ' `SqlIndex` picks the DataSet column by position: 0 is Resource and 1 is Hours, so
        ' Billable and Date are left out.
        Dim resource As New CPTable.Table.Column With {.Id = "c0", .Title = "Resource", .SqlIndex = 0, .ColumnType = CPTable.Table.ColumnDataType.ColumnTypeString}
        oTable.AddColumnParam(resource)
        Dim hoursColumn As New CPTable.Table.Column With {.Id = "c1", .Title = "Hours", .SqlIndex = 1, .ColumnType = CPTable.Table.ColumnDataType.ColumnTypeDecimal}
        oTable.AddColumnParam(hoursColumn)
        oTable.DataSetInfor = Hours(rows)
        ' `PassDataInfor.ByDataSet` makes the table read its rows from `DataSetInfor` set just
        ' above.
        oTable.PassDataInforBy = CPTable.Table.PassDataInfor.ByDataSet
        Return oTable
    End Function

    Public Shared Sub CPTableFromDataSet(ByVal page As ScenarioPage)
        ' `ToHTML` returns markup as a string rather than a control, so it is wrapped in a
        ' `LiteralControl`.
        page.Body.Controls.Add(New LiteralControl(HoursTable(page, 3).ToHTML()))
    End Sub

    Public Shared Sub CalendarWithDate(ByVal page As ScenarioPage)
        page.Body.Controls.Add(New Calendar With {.ID = "calDate", .DateValue = "2024-03-05"})
    End Sub

    Public Shared Sub CalendarDisabled(ByVal page As ScenarioPage)
        ' Text that is not a date, on a disabled calendar.
        page.Body.Controls.Add(New Calendar With {.ID = "calDate", .DateValue = "not a date", .Disabled = True})
    End Sub

    Public Shared Sub CustomerDropDown(ByVal page As ScenarioPage)
        Dim dd As New CPCustomerDropDownList With {.ID = "ddCustomer"}
        ' The ampersand in the item text exercises encoding, and the second item starts selected.
        dd.Items.Add(New ListItem("Acme & Co", "1"))
        dd.Items.Add(New ListItem("Globex", "2") With {.Selected = True})
        page.Body.Controls.Add(dd)
    End Sub

    ''' <summary>
    ''' Two shapes joined by one connection from s1 to s2 (`fromID`/`toID`). Only s2 has border
    ''' attributes and a nested `customAttribute`. Single-quoted XML attributes avoid doubling
    ''' quotes inside the VB string.
    ''' </summary>
    Public Const LayoutXml As String =
        "<layout><shapes>" &
        "<shape id='s1' name='Submitted' type='State' posX='20' posY='40' img='/img/state.gif' dialogURL='State.aspx'/>" &
        "<shape id='s2' name='Approved' type='State' posX='220' posY='40' img='/img/state.gif' dialogURL='State.aspx' borderColor='red' borderWidth='2'>" &
        "<customAttribute name='owner' value='finance'/></shape>" &
        "</shapes><connections>" &
        "<connection ID='c1' fromID='s1' toID='s2' type='Transition' name='Approve' img='/img/link.gif' dialogURL='Link.aspx'/>" &
        "</connections></layout>"

    Public Shared Sub LayoutFromXml(ByVal page As ScenarioPage)
        Dim toolbar As New LayoutToolbar With {.ID = "toolbar", .ShowPrint = False}
        toolbar.AddIcon(New ToolbarShape("/img/task.gif"))
        page.Body.Controls.Add(toolbar)
        Dim panel As New LayoutPanel With {.ID = "layout", .PanelHeight = "300px", .LegendOn = True, .OnLoadScript = "layoutLoaded();"}
        panel.SetLegendStr("Legend of states")
        ' The XML is set, then parsed, then turned into HTML by `RenderHTML`, all before the panel
        ' joins the form.
        panel.SetXML(LayoutXml)
        panel.ParseXML()
        panel.RenderHTML()
        page.Body.Controls.Add(panel)
    End Sub

    Public Shared Sub MultiColumnPercent(ByVal page As ScenarioPage)
        ' Percent width and disabled. `MultiColumnPixels` below covers a pixel width in
        ' single-column mode.
        page.Body.Controls.Add(New MultiColumnDropdown With {.ID = "mcCustomer", .ControlWidth = "50%", .SourcePath = "/Data/MultiColumnItems.aspx", .Disabled = True})
    End Sub

    Public Shared Sub MultiColumnPixels(ByVal page As ScenarioPage)
        page.Body.Controls.Add(New MultiColumnDropdown With {.ID = "mcCustomer", .ControlWidth = "250px", .IsSingleColumn = True, .Text = "Globex"})
    End Sub

    Public Shared Sub Menu(ByVal page As ScenarioPage)
        Dim menu As New PopupMenu With {.ID = "menu"}
        menu.AddMenuHead("head", "Hours")
        menu.AddMenu("open", "Open", "openRow()", "/img/open.gif")
        menu.AddSeparater()
        ' The named argument hides this item. No image is given, unlike the Open item.
        menu.AddMenu("delete", "Delete", "deleteRow()", Hide:=True)
        page.Body.Controls.Add(menu)
    End Sub

    Public Shared Sub Typeahead(ByVal page As ScenarioPage)
        Dim th As New TypeaheadDropdown With {.ID = "thCustomer", .Text = "Acme & Co", .Value = "1", .Disabled = True}
        ' A custom attribute added to the typeahead, alongside its text and value.
        th.AddAttribute("region", "west")
        page.Body.Controls.Add(th)
    End Sub

End Class
