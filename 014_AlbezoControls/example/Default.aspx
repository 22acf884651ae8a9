<%@ Page Language="C#" AutoEventWireup="true" %>
<%@ Import Namespace="System.Data" %>
<%@ Import Namespace="System.Globalization" %>
<%-- Example page of the web controls: each control of 012 (Albezo.Controls.WebControls) and 014 (AlbezoControls)
     placed once and given its data (a DataSet for Tbl, eTbl and CPTable, items for the drop-downs, a date for the
     calendars, layout XML for LayoutPanel). Served by xsp4, see README "Programs". --%>
<script runat="server">
    // The rows the tables show.
    private static DataSet Hours()
    {
        var ds = new DataSet();
        var hours = ds.Tables.Add("hours");
        hours.Columns.Add("Resource", typeof(string));
        hours.Columns.Add("Hours", typeof(decimal));
        hours.Columns.Add("Billable", typeof(bool));
        hours.Columns.Add("Date", typeof(DateTime));
        hours.Rows.Add("Smith", 7.5m, true, new DateTime(2024, 3, 4));
        hours.Rows.Add("Jones", 3m, false, new DateTime(2024, 3, 5));
        hours.Rows.Add("Brown & Sons", 12.25m, true, new DateTime(2024, 3, 6));
        return ds;
    }

    private const string LayoutXml =
        "<layout><shapes>" +
        "<shape id='s1' name='Submitted' type='State' posX='20' posY='40' img='/Images/Workflow/state.gif' dialogURL='State.aspx?id=s1'/>" +
        "<shape id='s2' name='Approved' type='State' posX='220' posY='40' img='/Images/Workflow/state.gif' dialogURL='State.aspx?id=s2'/>" +
        "</shapes><connections>" +
        "<connection ID='c1' fromID='s1' toID='s2' type='Transition' name='Approve' img='/Images/Workflow/transition.gif' dialogURL='Transition.aspx?id=c1'/>" +
        "</connections></layout>";

    protected override void OnInit(EventArgs e)
    {
        base.OnInit(e);

        // 014 Tbl: a grid of the DataSet's rows, one column per field.
        var tbl = new Albezo.Controls.Tbl();
        tbl.ID = "tblHours";
        tbl.DataSourceBy = Albezo.Controls.Tbl.DataSourceByType.ByDataset;
        tbl.DataSource = Hours();
        tbl.AddColumn(new Albezo.Controls.TblColumn("Resource", "c0", Albezo.Controls.Tbl.ColumnDataType.colString, new Unit(150)));
        tbl.AddColumn(new Albezo.Controls.TblColumn("Hours", "c1", Albezo.Controls.Tbl.ColumnDataType.colNumber, new Unit(80)));
        tbl.AddColumn(new Albezo.Controls.TblColumn("Billable", "c2", Albezo.Controls.Tbl.ColumnDataType.colBoolean, new Unit(80)));
        tbl.AddColumn(new Albezo.Controls.TblColumn("Date", "c3", Albezo.Controls.Tbl.ColumnDataType.colDate, new Unit(100)));
        tbl.DataBind();
        phTbl.Controls.Add(tbl);

        // 014 eTbl: the same rows, editable in place.
        var etbl = new Albezo.Controls.eTbl();
        etbl.ID = "etblHours";
        etbl.DataSourceBy = Albezo.Controls.Tbl.DataSourceByType.ByDataset;
        etbl.DataSource = Hours();
        etbl.AddColumn(new Albezo.Controls.eTblColumn("Resource", "c0", Albezo.Controls.Tbl.ColumnDataType.colString, new Unit(150)));
        etbl.AddColumn(new Albezo.Controls.eTblColumn("Hours", "c1", Albezo.Controls.Tbl.ColumnDataType.colNumber, new Unit(80)));
        etbl.DataBind();
        phETbl.Controls.Add(etbl);

        // 012 MultiPurposeDropDownList: two columns, one item selected; searching posts to /Utility/SearchPostBack.aspx.
        var mpdd = new Albezo.Controls.MultiPurposeDropDownList(new[] { "Customer", "Code" });
        mpdd.ID = "mpddCustomer";
        mpdd.SearchTypeQuery = Albezo.Controls.Search.MultiPurposeDropDownListSearch.SearchType.ActiveBillingOffices;
        mpdd.AddOption(new Guid("6f1f9e3c-2c1a-4a52-9a53-3b2a9f0c1d01"), new[] { "Acme & Co", "AC" }, true);
        mpdd.AddOption(new Guid("6f1f9e3c-2c1a-4a52-9a53-3b2a9f0c1d02"), new[] { "Globex", "GX" });
        phMpdd.Controls.Add(mpdd);

        // 014 LayoutToolbar and LayoutPanel: a workflow diagram from its layout XML.
        var toolbar = new Albezo.Controls.LayoutToolbar();
        toolbar.ID = "layoutToolbar";
        toolbar.AddIcon(new Albezo.Controls.ToolbarShape("/Images/Workflow/state.gif"));
        phLayout.Controls.Add(toolbar);
        var layout = new Albezo.Controls.LayoutPanel();
        layout.ID = "layoutPanel";
        layout.PanelHeight = "200px";
        layout.SetXML(LayoutXml);
        layout.ParseXML();
        layout.RenderHTML();
        phLayout.Controls.Add(layout);

        // 014 PopupMenu.
        var menu = new Albezo.Controls.PopupMenu();
        menu.ID = "popupMenu";
        menu.AddMenuHead("menuHead", "Hours");
        menu.AddMenu("menuOpen", "Open", "alert('open')");
        menu.AddSeparater();
        menu.AddMenu("menuDelete", "Delete", "alert('delete')");
        phMenu.Controls.Add(menu);
    }

    protected void Page_Load(object sender, EventArgs e)
    {
        var oGlobal = new Albezo.CommonServices.Globalization();
        oGlobal.CP_SetLocale(Request.ServerVariables["HTTP_ACCEPT_LANGUAGE"]);

        // 014 CPTable.Table: writes its HTML through ToHTML.
        var cpt = new Albezo.Controls.CPTable.Table();
        cpt.ControlId = "cptHours";
        cpt.HttpAcceptLanguage = Request.ServerVariables["HTTP_ACCEPT_LANGUAGE"];
        cpt.LangId = oGlobal.LangId;
        cpt.CodeId = oGlobal.CodeId;
        cpt.AppPath = Request.ApplicationPath;
        cpt.CurrentFile = Request.FilePath;
        var resource = new Albezo.Controls.CPTable.Table.Column { Id = "c0", Title = "Resource", SqlIndex = 0, ColumnType = Albezo.Controls.CPTable.Table.ColumnDataType.ColumnTypeString };
        cpt.AddColumnParam(ref resource);
        var hours = new Albezo.Controls.CPTable.Table.Column { Id = "c1", Title = "Hours", SqlIndex = 1, ColumnType = Albezo.Controls.CPTable.Table.ColumnDataType.ColumnTypeDecimal };
        cpt.AddColumnParam(ref hours);
        cpt.DataSetInfor = Hours();
        cpt.PassDataInforBy = Albezo.Controls.CPTable.Table.PassDataInfor.ByDataSet;
        litCPTable.Text = cpt.ToHTML();

        // 012 FormatAddress.
        var address = new Albezo.Controls.FormatAddress
        {
            Name = "Jane Smith",
            AddressLine1 = "12 Rue de la Paix",
            AddressPostalCode = "75002",
            AddressCity = "Paris",
            AddressCountry = "France",
            FormatAddressTo = "FRA"
        };
        litAddress.Text = address.GetFormatedEngAddress();

        // 014 DataFormat helpers.
        litFormats.Text = new Albezo.Controls.DataFormat.NumericFormat("N2", "True", CultureInfo.CurrentCulture).Format(1234.5m) + " / " +
                          new Albezo.Controls.DataFormat.DatetimeFormat("d", "True", CultureInfo.CurrentCulture).Format(new DateTime(2024, 3, 5));
    }
</script>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Albezo web controls</title>
</head>
<body>
    <form id="form1" runat="server">
        <h2>012 DPCalendar</h2>
        <cpw:DPCalendar ID="dpDate" runat="server" />
        <h2>012 MultiPurposeDropDownList</h2>
        <asp:PlaceHolder ID="phMpdd" runat="server" />
        <h2>012 MultiSearchDropDown</h2>
        <cpw:MultiSearchDropDown ID="msddSkills" runat="server" ControlLabel="Skills" />
        <h2>012 FormatAddress</h2>
        <asp:Literal ID="litAddress" runat="server" />
        <h2>014 Calendar</h2>
        <cp:Calendar ID="calDate" runat="server" DateValue="2024-03-05" />
        <h2>014 CPCustomerDropDownList</h2>
        <cp:CPCustomerDropDownList ID="ddCustomer" runat="server">
            <asp:ListItem Value="1" Text="Acme &amp; Co" />
            <asp:ListItem Value="2" Text="Globex" Selected="True" />
        </cp:CPCustomerDropDownList>
        <h2>014 MultiColumnDropdown</h2>
        <cp:MultiColumnDropdown ID="mcddCustomer" runat="server" ControlWidth="250px" SourcePath="/Data/MultiColumnItems.aspx" />
        <h2>014 TypeaheadDropdown</h2>
        <cp:TypeaheadDropdown ID="thCustomer" runat="server" Text="Globex" Value="2" />
        <h2>014 PopupMenu</h2>
        <asp:PlaceHolder ID="phMenu" runat="server" />
        <h2>014 Tbl</h2>
        <asp:PlaceHolder ID="phTbl" runat="server" />
        <h2>014 eTbl</h2>
        <asp:PlaceHolder ID="phETbl" runat="server" />
        <h2>014 CPTable</h2>
        <asp:Literal ID="litCPTable" runat="server" />
        <h2>014 LayoutToolbar and LayoutPanel</h2>
        <asp:PlaceHolder ID="phLayout" runat="server" />
        <h2>014 DataFormat</h2>
        <asp:Literal ID="litFormats" runat="server" />
    </form>
</body>
</html>
