<%@ Page Language="C#" %>
<%@ Import Namespace="System.Data" %>
<%-- The items of the example's MultiColumnDropdown (its SourcePath): a DataSet handed to MultiColumnDropdownData,
     which writes the columns, the rows and the output parameters as XML. --%>
<script runat="server">
    protected void Page_Load(object sender, EventArgs e)
    {
        var ds = new DataSet();
        var items = ds.Tables.Add("item");
        items.Columns.Add("id");
        items.Columns.Add("name");
        items.Columns.Add("code");
        items.Rows.Add("1", "Acme & Co", "AC");
        items.Rows.Add("2", "Globex", "GX");
        items.Rows.Add("3", "Initech", "IN");

        var data = new Albezo.Controls.MultiColumnDropdownData();
        data.AddColumn(new Albezo.Controls.MultiColumnDropdownData.Column { Name = "name", Title = "Name" });
        data.AddColumn(new Albezo.Controls.MultiColumnDropdownData.Column { Name = "code", Title = "Code" });
        data.DataSource = ds;
        data.AddOutputParam("search", data.GetInputParamValue("search"));
        data.GenerateXML();
    }
</script>
