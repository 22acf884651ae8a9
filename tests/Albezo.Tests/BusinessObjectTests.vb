Imports System.Configuration
Imports Albezo.Project
Imports Xunit

''' <summary>
''' Tasks and assignments, projects and their teams, opportunities and their worksheets, funding,
''' knowledge management, team folders and addresses.
''' </summary>
Public Class BusinessObjectTests

    Private Shared ReadOnly ProjectId As String = "{30000003-0000-0000-0000-0000000000d1}"
    Private Shared ReadOnly TaskId As String = "{30000003-0000-0000-0000-0000000000d2}"
    Private Shared ReadOnly RecordId As New Guid("30000003-0000-0000-0000-0000000000d3")

    Private Shared Function Connection() As String
        Return ConfigurationManager.AppSettings("SQLSettings")
    End Function

    <Fact>
    Public Sub TaskIsAddedWithItsValuesAndWorkDefaults()
        Dim task As New Task.Task("SqlClient", Connection(), 30)
        task.ProjectId = ProjectId
        task.Milestone = True
        task.Capital = False
        Assert.True(task.Milestone)
        Assert.True(ReachesServer(Sub() task.AddTask(TaskId, "")))
    End Sub

    <Fact>
    Public Sub TaskChangesAreValidatedSavedAndCompleted()
        Dim task As New Task.Task("SqlClient", Connection(), 30)
        Dim reply As String = Nothing
        ' Ids that are not GUIDs, or none, stop before the database.
        Assert.False(task.ValidateTaskChanges("res 7", "<tasks />", "PRJ", ProjectId, False, reply))
        Assert.Equal(0, task.SaveTaskChanges(Guid.Empty, RecordId, RecordId, "PRJ"))

        Assert.True(ReachesServer(Sub() task.ValidateTaskChanges(ResourceId, "<tasks />", "PRJ", ProjectId, False, reply)))
        Assert.True(ReachesServer(Sub() task.SaveTaskChanges(New Guid(ResourceId), New Guid(SessionId), RecordId, "PRJ")))
        Assert.True(ReachesServer(Sub() task.CompleteTask(ProjectId, TaskId, ResourceId, ResourceId, 1)))
        Assert.True(ReachesServer(Sub() task.DeleteTask(ProjectId, TaskId, ResourceId, "1.1", New Guid(SessionId))))
    End Sub

    <Fact>
    Public Sub AssignmentsAndWorkLocationsAreSavedAndRead()
        Dim assignment As New Task.Assignment("SqlClient", Connection(), 30)
        ' Resources that are not GUIDs are not assigned.
        Assert.Equal(0L, assignment.SaveAssignment(TaskId, "nobody", False, False, "", New Guid(SessionId)))
        Assert.True(ReachesServer(Sub() assignment.SaveAssignment(TaskId, ResourceId, False, False, "", New Guid(SessionId))))
        ' No task id returns before the database.
        Assert.Equal(1L, New Task.Task("SqlClient", Connection(), 30).GetAssignmentsCount("", 0, 0, 0, ResourceId))

        Dim locations As New Task.Worklocations("SqlClient", Connection(), 30)
        Assert.True(ReachesServer(Sub() locations.PopulateLocWorkDefault(TaskId, "T")))
    End Sub

    <Fact>
    Public Sub ProjectIsReadOnlyInItsViewModeAndTeamsAreRead()
        Dim strError As String = Nothing
        ' Another mode refuses the read.
        Assert.False(New Project.Project(Project.Project.CPAction.CreateProject).GetProject(RecordId, Nothing, strError))
        Assert.Equal("Invalid Mode", strError)

        Assert.False(New Project.Project(Project.Project.CPAction.GetProjectValues).GetProject(RecordId, {"ProjectId", "Name"}, strError))
        Assert.Contains(ServerMessage, strError)

        Dim team As New ProjectTeam
        team.GetProjectTeams(ProjectId, strError)
        Assert.Contains(ServerMessage, strError)
    End Sub

    <Fact>
    Public Sub OpportunityAndItsWorksheetsAreRead()
        Dim errorMsg As String = Nothing
        Dim opportunity As New Opportunity.Opportunity(Albezo.Opportunity.OpportunityAction.Edit)
        Assert.False(opportunity.GetOpportunity(RecordId, errorMsg))
        Assert.Contains(ServerMessage, errorMsg)

        Dim services As New Opportunity.OpportunityServices("SqlClient", Connection(), 30)
        Assert.True(ReachesServer(Sub() services.GetServicesInfoForGrid(RecordId.ToString(), "", ResourceId, 0, 50, True, False)))

        ' A value set again replaces the first one.
        Dim product As New Opportunity.OpportunityProduct()
        product.Comments = "first"
        product.Comments = "second"
        Assert.Equal("second", product.Comments)

        ' A bare parameter is kept without a name. HttpUtility starts System.Web's runtime on Mono.
        StartWebRuntime()
        Assert.Equal("a=1&flag", New Opportunity.QueryStringBuilder(System.Web.HttpUtility.ParseQueryString("a=1&flag")).ToQueryString())
    End Sub

    <Fact>
    Public Sub FundingSourcesAreReadFromTheDatabase()
        Dim strError As String = Nothing
        ' The page's language and profile, as the web application keeps them for the request.
        Csla.ApplicationContext.GlobalContext("Language") = "E"
        Csla.ApplicationContext.GlobalContext("CompanyProfile") = "PSO"
        Dim source As New InvestmentPlanning.FundingSource("SqlClient", Connection(), "30")
        Assert.True(ReachesServer(Sub() source.GetFundingSourceByFundingSourceId(RecordId.ToString(), strError)))
        Assert.StartsWith("GetFundingSourceByFundingSourceId --> ", strError)

        Assert.True(ReachesServer(Sub() Call New InvestmentPlanning.FundingSourceAssociation().GetItemAssociation(RecordId.ToString(), "B", "PRJ")))
    End Sub

    <Fact>
    Public Sub KnowledgeArticlesAndTeamFoldersAreRead()
        Dim km As New BusinessServices.KnowledgeManagement.KnowledgeManagement With {.ResourceId = ResourceId}
        Assert.True(ReachesServer(Sub() km.LoadKMArticle(RecordId.ToString())))
        Assert.True(ReachesServer(Sub() Call New BusinessServices.TeamFolder.TeamFolderAssociateEntity().getEntityCaption("PRJ", ProjectId)))
    End Sub

    <Fact>
    Public Sub AddressIsReadAndPrinted()
        Dim sErrorMsg As String = Nothing
        Dim address As New Address.Address(Albezo.Address.AddressAction.Load)
        ' A failed read (the database here) answers False.
        Assert.False(address.GetAddress(RecordId, "Resource", Albezo.Address.AddressType.Address1, sErrorMsg))

        ' Without a country the general layout is printed: name, company, street lines, then city
        ' and postal code; in HTML the text is encoded.
        Assert.Equal("Dr&nbsp;Jane Roe<br />Smith &amp; Co<br />1 Main St<br />Unit  4<br />Springfield&nbsp;&nbsp;12345",
                     Albezo.Address.Address.PrintAddress("1 Main St", "Unit" & vbCrLf & "4", "", "Springfield", "", "", "12345", "Smith & Co", "Dr", "Jane Roe", True))
        Assert.Equal("Jane Roe" & Environment.NewLine & "Springfield  12345",
                     Albezo.Address.Address.PrintAddress("", "", "", "Springfield", "", "", "12345", "", "", "Jane Roe", False))
        Assert.Equal("", Albezo.Address.Address.PrintAddress("", "", "", "", "", "", "", "", "Dr", "Jane Roe", True))
        ' A country is looked up for its name.
        Assert.True(ReachesServer(Sub() Albezo.Address.Address.PrintAddress("1 Main St", "", "", "Lisboa", "", "PRT", "1000", "", "Dr", "Jane Roe", False)))
    End Sub

End Class
