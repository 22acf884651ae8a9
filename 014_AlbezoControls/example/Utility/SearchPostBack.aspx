<%@ Page Language="C#" %>
<%-- The search postback of MultiPurposeDropDownList (its default Src): the request's query string and form
     fields (searchQuery, criteria, rid, max, ...) go to MultiPurposeDropDownListBase.Search, which finds the
     criteria through 013, runs the query against SQL Server and writes the items as XML. --%>
<script runat="server">
    protected void Page_Load(object sender, EventArgs e)
    {
        var searchParams = new System.Collections.Generic.Dictionary<string, string>();
        foreach (string key in Request.QueryString)
        {
            if (key != null) searchParams[key] = Request.QueryString[key];
        }
        foreach (string key in Request.Form)
        {
            if (key != null) searchParams[key] = Request.Form[key];
        }
        Albezo.Controls.MultiPurposeDropDownListBase.Search(searchParams);
    }
</script>
