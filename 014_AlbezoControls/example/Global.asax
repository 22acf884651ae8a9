<%@ Application Language="C#" %>
<%-- The example site's start, as the suite's web applications start: Enterprise Library's log writer and
     exception policies (web.config) for the business objects the controls read through (004, 013). --%>
<script runat="server">
    protected void Application_Start(object sender, EventArgs e)
    {
        Albezo.CommonServices.EnterpriseLibrary.Initialize();
    }
</script>
