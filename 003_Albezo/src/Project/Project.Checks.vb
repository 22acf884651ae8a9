' Provides the Project class's lookups and checks against the database: preferred resources and
' co-managers, resource features, whether a project has tasks, pending time, uncommitted invoices
' or dependencies, UDF display, auto-numbering, project deletion and task statusing. Almost every
' method follows one pattern: build a DBAccess, add CPDBParameter entries in the order of the "?"
' placeholders or procedure arguments, run the command, and release the reader and DBAccess in
' Finally. Failures do not propagate from the public methods. Instead, a message prefixed with the
' method name goes into the ByRef strError, and the method returns its default value, such as an
' empty string, an empty DataSet, False, 0 or -1. DeleteProject depends on miCpAction being set to
' CPAction.DeleteProject before it is called, and it reads miReplyStatus after calling
' RemoveProject.
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports System.Configuration

Namespace Project
Partial Public Class Project
    ''' <summary>
    ''' DeleteProject writes this into strError, and returns -1, when miCpAction is not
    ''' CPAction.DeleteProject.
    ''' </summary>
    Private Const INVALID_Mode As String = "Invalid Mode"


#Region "#Region Members Variables"

    ''' <summary>
    ''' DeleteProject sets this from its sProjectId argument just before it calls RemoveProject.
    ''' </summary>
    Private msProjectId As Guid
    ''' <summary>
    ''' DeleteProject sets this from its sUpdatedBy argument just before it calls RemoveProject.
    ''' </summary>
    Private msCreatedBy As Guid
    ''' <summary>
    ''' DeleteProject checks this after RemoveProject returns. Any non-zero value makes it roll back
    ''' and return -1.
    ''' </summary>
    Private miReplyStatus As Short
    ''' <summary>
    ''' Must equal CPAction.DeleteProject when DeleteProject runs. Otherwise that method does
    ''' nothing except report INVALID_Mode.
    ''' </summary>
    Private miCpAction As CPAction
#End Region

    ''' <summary>
    ''' Returns the preferred resources of sResourceId as braced, upper-case GUIDs joined by "|".
    ''' The database is queried only when the resource passes the feature check for sFeatureType. In
    ''' every other case the result is an empty string.
    ''' </summary>
    Public Function GetPreferredResourceWithoutFeature(ByVal sResourceId As String, ByRef strError As String, ByVal sFeatureType As String) As String
        Dim dataAccess As DBAccess = Nothing
        Dim arParameters As New ArrayList
        Dim oReader As IDataReader = Nothing
        Dim strPreferredResources As String = String.Empty
        Dim strSQL As String = String.Empty
        Dim bCheckFeature As Boolean = False

        strError = String.Empty
        Try
            ' "VP" accepts either EPJ or VPJ, "EP" needs EPJ, and "E" needs TEX. Any other
            ' sFeatureType leaves bCheckFeature False, so no query runs and an empty string is
            ' returned.
            If sFeatureType = "VP" Then
                If CPFeatures.CheckFeature(sResourceId, "EPJ") Or CPFeatures.CheckFeature(sResourceId, "VPJ") Then
                    bCheckFeature = True
                End If
            ElseIf sFeatureType = "EP" Then
                If CPFeatures.CheckFeature(sResourceId, "EPJ") Then
                    bCheckFeature = True
                End If
            ElseIf sFeatureType = "E" Then
                If CPFeatures.CheckFeature(sResourceId, "TEX") Then
                    bCheckFeature = True
                End If
            End If


            If bCheckFeature = True Then

                ' A connection string longer than one character selects an explicit connection and
                ' provider. Otherwise the parameterless DBAccess constructor is used. Every method
                ' here repeats this choice.
                If Me.msConnectionString.Length > 1 Then
                    dataAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    dataAccess = New DBAccess
                End If

                ' Returns the preferred resource ids (pr.PResourceId) for the given owner, but
                ' only where the owner has a non-historical workgroup membership. The join emits
                ' one row per such membership, so the same id can appear more than once.
                strSQL = "SELECT r.ResourceId FROM Resources r  WITH (NOLOCK), PreferredResource pr  WITH (NOLOCK), " _
                     & " WorkGroupMember wm  WITH (NOLOCK)" _
                     & " WHERE(r.ResourceId = pr.PResourceId And wm.ResourceId = pr.ResourceId) AND pr.ResourceId=? AND wm.Historical=0 "

                ' New Guid throws on text that is not a GUID, including an empty string. That
                ' lands in the Catch and yields an empty result with strError set.
                arParameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))

                ' CommandBehavior.CloseConnection ties the connection's lifetime to the reader,
                ' which is closed in Finally.
                oReader = dataAccess.ExecuteReader(strSQL, arParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

                Do While oReader.Read = True
                    ' Each id is wrapped in braces, upper-cased and followed by "|". For example,
                    ' ids a1 and b2 build "{A1}|{B2}|".
                    strPreferredResources = strPreferredResources & "{" & oReader.GetGuid(0).ToString.ToUpper & "}|"
                Loop

                ' Trims the trailing separator, so "{A1}|{B2}|" becomes "{A1}|{B2}". An empty
                ' string is left untouched, which avoids Substring with a negative length.
                If strPreferredResources.Length <> 0 Then
                    strPreferredResources = strPreferredResources.Substring(0, strPreferredResources.Length - 1)
                End If

            End If

        Catch ex As Exception
            strError = "GetPreferredResourceWithoutFeature --> " & ex.Message.ToString
        Finally
            If Not oReader Is Nothing Then
                oReader.Close()
                oReader.Dispose()
                oReader = Nothing
            End If

            If Not dataAccess Is Nothing Then
                dataAccess.ReleaseObjects()
                dataAccess = Nothing
            End If

            arParameters = Nothing
        End Try

        Return strPreferredResources
    End Function

    ''' <summary>
    ''' Runs the stored procedure GetProjectPreferredResources and returns its DataSet. If anything
    ''' fails, it returns the empty DataSet created here and sets strError.
    ''' </summary>
    Public Function GetProjectPreferredResources(ByVal sResourceId As String, ByVal sEntityId As String, _
                ByVal Separator As String, ByVal iType As Short, ByRef strError As String, _
                ByVal bNewProject As Boolean, ByVal bSubproject As Boolean, Optional ByVal sTaskId As String = "") As DataSet

        Dim dsSet As New DataSet
        Dim dataAccess As DBAccess = Nothing
        Dim arParameters As New ArrayList

        strError = String.Empty
        Try

            If Me.msConnectionString.Length > 1 Then
                dataAccess = New DBAccess(msConnectionString, msProvider)
            Else
                dataAccess = New DBAccess
            End If

            arParameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))
            ' An empty sEntityId is sent as Guid.Empty instead of being parsed, because New
            ' Guid("") would throw.
            If sEntityId.Length <> 0 Then
                arParameters.Add(New CPDBParameter("@EntityId", DbType.Guid, New Guid(sEntityId)))
            Else
                arParameters.Add(New CPDBParameter("@EntityId", DbType.Guid, Guid.Empty))
            End If
            arParameters.Add(New CPDBParameter("@Type", DbType.Int16, iType))
            arParameters.Add(New CPDBParameter("@New", DbType.Boolean, bNewProject))
            arParameters.Add(New CPDBParameter("@Separator", DbType.String, Separator))
            arParameters.Add(New CPDBParameter("@SubProject", DbType.Boolean, bSubproject))
            ' @TaskId is added only when iType is 2, bSubproject is True and a task id is
            ' supplied. Otherwise the parameter is not sent at all.
            If iType = 2 Then
                If bSubproject AndAlso sTaskId.Length <> 0 Then
                    arParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId)))
                End If
            End If

            ' @UseProjectTeam is added only for an existing project (bNewProject False) with iType
            ' 0. HasProjectTeam receives the same ByRef strError as this method.
            If bNewProject = False AndAlso iType = 0 Then
                arParameters.Add(New CPDBParameter("@UseProjectTeam", DbType.Boolean, HasProjectTeam(sEntityId, strError)))
            End If


            ' MissingSchemaAction.Add lets the returned result sets create their own tables and
            ' columns in the empty DataSet.
            dsSet = dataAccess.ExecuteDataSet("GetProjectPreferredResources", arParameters, CommandType.StoredProcedure, MissingSchemaAction.Add, miCommandTimeout)

        Catch ex As Exception
            strError = "GetProjectPreferredResources --> " & ex.Message.ToString
        Finally
            If Not dataAccess Is Nothing Then
                dataAccess.ReleaseObjects()
                dataAccess = Nothing
            End If
            arParameters = Nothing
        End Try

        Return dsSet
    End Function


    ''' <summary>
    ''' Lists the resources that can act as default co-managers for an engagement. The query unions
    ''' two sources that both hang off the engagement's billing office: resources named directly in
    ''' BoComanageres, and members of workgroups named in BOComanageWkgrp. Both sources are filtered
    ''' to non-historical memberships, non-deleted resources, and resources returned by
    ''' FT_GetResourcesByFeatures for the chosen feature code.
    ''' </summary>
    Public Function GetEngagmentDefaultCoManagers(ByVal sEngagementId As String,
                ByVal Separator As String, ByRef strError As String, ByVal iType As Integer) As DataSet

        Dim strSqlQuery As String = String.Empty
        Dim dsSet As New DataSet
        Dim engId As Guid
        Dim dataAccess As DBAccess = Nothing
        Dim arParameters As New ArrayList
        Dim strfeature As String = String.Empty
        Dim sSafeSeparator As String

        strError = String.Empty
        Try
            ' An empty engagement id is bound as Guid.Empty rather than parsed.
            If sEngagementId.Length = 0 Then
                engId = Guid.Empty
            Else
                engId = New Guid(sEngagementId)
            End If

            If Me.msConnectionString.Length > 1 Then
                dataAccess = New DBAccess(msConnectionString, msProvider)
            Else
                dataAccess = New DBAccess
            End If

            ' iType 1 selects feature code VPJ. Every other value selects MTK.
            If iType = 1 Then
                strfeature = "VPJ"
            Else
                strfeature = "MTK"
            End If

            ' The separator is concatenated into the SQL text instead of bound, so single quotes
            ' are doubled to keep the string literal closed. For example, the separator "a'b"
            ' becomes "a''b".
            sSafeSeparator = Replace(Separator, "'", "''")

            ' RFullName is Name alone when AlternateName is null or blank. Otherwise it is Name,
            ' the separator and AlternateName joined by spaces. For example, "Smith", "-", "JS"
            ' gives "Smith - JS". UNION removes rows repeated across the two branches, and the
            ' final ORDER BY Name sorts the combined set.
            strSqlQuery = "SELECT DISTINCT R.ResourceId, R.Name Name, ISNULL(R.AlternateName, '') AS AlternateName, " _
                            & " (CASE WHEN R.AlternateName IS NULL OR LEN(LTRIM(R.AlternateName)) = 0 THEN R.Name " _
                            & " ELSE R.Name + ' " & sSafeSeparator & " ' + R.AlternateName END) RFullName " _
                            & " FROM Engagement E  WITH (NOLOCK) " _
                            & " INNER JOIN BoComanageres BO  WITH (NOLOCK) ON BO.BillingOfficeId = E.BillingOfficeId AND E.EngagementId = ? " _
                            & " INNER JOIN WorkGroupMember WM  WITH (NOLOCK) ON WM.resourceid = BO.Resourceid AND WM.Historical = 0x0 " _
                            & " INNER JOIN Resources R  WITH (NOLOCK) ON R.ResourceId = WM.ResourceId AND R.Deleted = 0 " _
                            & " INNER JOIN dbo.FT_GetResourcesByFeatures(?) FT ON FT.ResourceId = R.ResourceId " _
                            & " UNION " _
                            & " SELECT  DISTINCT R.ResourceId, R.Name Name, ISNULL(R.AlternateName, '') AS AlternateName, " _
                            & " (CASE WHEN R.AlternateName IS NULL OR LEN(LTRIM(R.AlternateName)) = 0 THEN R.Name " _
                            & " ELSE R.Name + ' " & sSafeSeparator & " ' + R.AlternateName END) RFullName " _
                            & " FROM Engagement E  WITH (NOLOCK) " _
                            & " INNER JOIN BOComanageWkgrp BOW  WITH (NOLOCK) ON BOW.BillingOfficeId = E.BillingOfficeId AND E.EngagementId = ? " _
                            & " INNER JOIN WorkGroupMember WM  WITH (NOLOCK) ON WM.WorkGroupId = BOW.WorkGroupId AND WM.historical = CAST(0 " _
                            & " AS BIT) " _
                            & " INNER JOIN Resources R  WITH (NOLOCK) ON R.ResourceId = WM.ResourceId AND R.Deleted = 0 " _
                            & " INNER JOIN dbo.FT_GetResourcesByFeatures(?) FT ON FT.ResourceId = R.ResourceId " _
                            & " ORDER BY Name"


            ' The four parameters are added in the order the four "?" placeholders appear:
            ' engagement, feature, engagement, feature. The first two feed the first SELECT and
            ' the last two feed the second.
            arParameters.Add(New CPDBParameter("@P1", DbType.Guid, engId))
            arParameters.Add(New CPDBParameter("@P2", DbType.String, strfeature))
            arParameters.Add(New CPDBParameter("@P3", DbType.Guid, engId))
            arParameters.Add(New CPDBParameter("@P4", DbType.String, strfeature))

            dsSet = dataAccess.ExecuteDataSet(strSqlQuery, arParameters, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)

        Catch ex As Exception
            strError = "GetEngagmentDefaultCoManagers --> " & ex.Message.ToString
        Finally
            If Not dataAccess Is Nothing Then
                dataAccess.ReleaseObjects()
                dataAccess = Nothing
            End If
            arParameters = Nothing
        End Try

        Return dsSet
    End Function

    ''' <summary>
    ''' Calls the stored procedure FindLookupCode with a table name and two workgroup ids. Both ids
    ''' must parse as GUIDs. An empty or malformed id throws, which sets strError and returns an
    ''' empty DataSet.
    ''' </summary>
    Public Function GetProProposedPhase(ByVal sTable As String, ByVal sGlobalWorkGroupId As String, ByVal sWorkGroupId As String, ByRef strError As String) As DataSet

        Dim dsSet As New DataSet
        Dim dataAccess As DBAccess = Nothing
        Dim arParameters As New ArrayList

        strError = String.Empty
        Try

            If Me.msConnectionString.Length > 1 Then
                dataAccess = New DBAccess(msConnectionString, msProvider)
            Else
                dataAccess = New DBAccess
            End If

            arParameters.Add(New CPDBParameter("@TableName", DbType.String, sTable))
            arParameters.Add(New CPDBParameter("@GlobalWorkgroupId", DbType.Guid, New Guid(sGlobalWorkGroupId)))
            arParameters.Add(New CPDBParameter("@WorkgroupId", DbType.Guid, New Guid(sWorkGroupId)))

            dsSet = dataAccess.ExecuteDataSet("FindLookupCode", arParameters, CommandType.StoredProcedure, MissingSchemaAction.Add, miCommandTimeout)

        Catch ex As Exception
            strError = "GetProProposedPhase --> " & ex.Message.ToString
        Finally
            If Not dataAccess Is Nothing Then
                dataAccess.ReleaseObjects()
                dataAccess = Nothing
            End If
            arParameters = Nothing
        End Try

        Return dsSet

    End Function

    ''' <summary>
    ''' Returns the Hashtable that CPFeatures.GetResourceFeatures produces for the resource, with
    ''' False as its second argument. On failure it returns an empty Hashtable and sets strError.
    ''' </summary>
    Public Function GetFeaturesByResourceId(ByVal sResourceId As String, ByRef strError As String) As Hashtable

        Dim htAllowedFeatures As New Hashtable

        strError = String.Empty
        Try
            htAllowedFeatures = Albezo.CommonServices.CPFeatures.GetResourceFeatures(sResourceId, False)
        Catch ex As Exception
            strError = "GetFeaturesByResourceId --> " & ex.Message.ToString
        End Try

        Return htAllowedFeatures
    End Function

    ''' <summary>
    ''' Returns only those codes from the comma-separated sFeatures that the resource has, stored
    ''' with each code as both key and value. Split runs before the Try, so a Nothing sFeatures
    ''' throws to the caller instead of setting strError.
    ''' </summary>
    Public Function GetFeaturesByResourceId(ByVal sResourceId As String, ByVal sFeatures As String, ByRef strError As String) As Hashtable

        Dim arrFeatureIds As String() = sFeatures.Split(CChar(","))
        Dim sFeatureId As String = String.Empty
        Dim htAllowedFeatures As New Hashtable

        strError = String.Empty
        Try

            ' Split does not trim, so "EPJ, VPJ" checks " VPJ" with its leading space. A repeated
            ' code makes Hashtable.Add throw on the duplicate key, which ends the loop through the
            ' Catch. Codes added before that point stay in the result.
            For Each sFeatureId In arrFeatureIds
                If Albezo.CommonServices.CPFeatures.CheckFeature(sResourceId, sFeatureId) = True Then
                    htAllowedFeatures.Add(sFeatureId, sFeatureId)
                End If
            Next


        Catch ex As Exception
            strError = "GetFeaturesByResourceId --> " & ex.Message.ToString
        End Try

        Return htAllowedFeatures
    End Function

    ''' <summary>
    ''' Returns True when the project has at least one task with Deleted = 0. TOP 1 limits the read
    ''' to a single row. On error the result is False and strError is set.
    ''' </summary>
    Public Function ProjectHasTasks(ByVal sProjectId As String, ByRef strError As String) As Boolean

        Dim dataAccess As DBAccess = Nothing
        Dim arParameters As New ArrayList
        Dim oReader As IDataReader = Nothing
        Dim strSQLString As String = String.Empty
        Dim bHasTasks As Boolean = False

        strError = String.Empty
        Try
            strSQLString = "SELECT Top 1 TaskId FROM Tasks  WITH (NOLOCK) WHERE ProjectId = ? AND Deleted = 0"

            If Me.msConnectionString.Length > 1 Then
                dataAccess = New DBAccess(msConnectionString, msProvider)
            Else
                dataAccess = New DBAccess
            End If

            arParameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, New Guid(sProjectId)))

            oReader = dataAccess.ExecuteReader(strSQLString, arParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

            If oReader.Read = True Then
                bHasTasks = True
            Else
                bHasTasks = False
            End If
        Catch ex As Exception
            strError = "ProjectHasTasks --> " & ex.Message.ToString
        Finally
            If Not oReader Is Nothing Then
                If oReader.IsClosed = False Then oReader.Close()
                oReader.Dispose()
                oReader = Nothing
            End If

            If Not dataAccess Is Nothing Then
                dataAccess.ReleaseObjects()
                dataAccess = Nothing
            End If
            arParameters = Nothing
        End Try

        Return bHasTasks
    End Function

    ''' <summary>
    ''' Asks the scalar function F_EngHasNonCommitedInvoice about the project and sType, and returns
    ''' its Boolean result. A NULL result makes GetBoolean throw, which is caught and turned into
    ''' False.
    ''' </summary>
    Public Function HasNonCommittedInvoice(ByVal sProjectId As String, ByVal sType As String, ByRef strError As String) As Boolean

        Dim dataAccess As DBAccess = Nothing
        Dim arParameters As New ArrayList
        Dim oReader As IDataReader = Nothing
        Dim strSQLString As String = String.Empty
        Dim bHasNonCommited As Boolean = False

        strError = String.Empty
        Try

            strSQLString = "SELECT dbo.F_EngHasNonCommitedInvoice(?,?)"

            If Me.msConnectionString.Length > 1 Then
                dataAccess = New DBAccess(msConnectionString, msProvider)
            Else
                dataAccess = New DBAccess
            End If
            ' The parameters are added in the order of the function's two "?" arguments: project
            ' id first, then type.
            arParameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, New Guid(sProjectId)))
            arParameters.Add(New CPDBParameter("@Type", DbType.String, sType))

            oReader = dataAccess.ExecuteReader(strSQLString, arParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

            If oReader.Read = True Then
                bHasNonCommited = oReader.GetBoolean(0)
            Else
                bHasNonCommited = False
            End If

        Catch ex As Exception
            strError = "HasNonCommittedInvoice --> " & ex.Message.ToString
            bHasNonCommited = False
        Finally
            If Not oReader Is Nothing Then
                If oReader.IsClosed = False Then oReader.Close()
                oReader.Dispose()
                oReader = Nothing
            End If

            If Not dataAccess Is Nothing Then
                dataAccess.ReleaseObjects()
                dataAccess = Nothing
            End If

            arParameters = Nothing
        End Try

        Return bHasNonCommited
    End Function

    ''' <summary>
    ''' Returns "P" when any Time row for the project has ApprovalStatus P in either case, since
    ''' UPPER makes the comparison case-insensitive. Otherwise it returns an empty string. An empty
    ''' sProjectId skips the database entirely.
    ''' </summary>
    Public Function GetTimeStatus(ByVal sProjectId As String, ByRef strError As String) As String

        Dim dataAccess As DBAccess = Nothing
        Dim arParameters As New ArrayList
        Dim oReader As IDataReader = Nothing
        Dim strSQLString As String = String.Empty
        Dim strApprovalStatus As String = String.Empty

        strError = String.Empty
        Try

            If sProjectId.Length <> 0 Then

                strSQLString = "SELECT ApprovalStatus FROM Time  WITH (NOLOCK) WHERE ProjectId = ? AND UPPER(ApprovalStatus) = 'P'"

                If Me.msConnectionString.Length > 1 Then
                    dataAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    dataAccess = New DBAccess
                End If
                arParameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, New Guid(sProjectId)))

                oReader = dataAccess.ExecuteReader(strSQLString, arParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

                If oReader.Read = True Then
                    strApprovalStatus = "P"
                End If
            End If
        Catch ex As Exception
            strError = "GetTimeStatus --> " & ex.Message.ToString
        Finally
            If Not oReader Is Nothing Then
                If oReader.IsClosed = False Then oReader.Close()
                oReader.Dispose()
                oReader = Nothing
            End If

            If Not dataAccess Is Nothing Then
                dataAccess.ReleaseObjects()
                dataAccess = Nothing
            End If
            arParameters = Nothing
        End Try

        Return strApprovalStatus
    End Function

    ''' <summary>
    ''' Returns True when the stored procedure CheckUDFDisplay returns a non-zero value for the
    ''' resource and entity type. An empty sResourceId returns False at once, without touching the
    ''' database or strError.
    ''' </summary>
    Public Function DisplayUDF(ByVal sResourceId As String, ByVal sType As String, ByRef strError As String) As Boolean
        Dim dataAccess As DBAccess = Nothing
        Dim arParameters As New ArrayList
        Dim nDisplay As Short
        Dim bDisplay As Boolean = False

        If sResourceId.Length <= 0 Then
            Return bDisplay
        End If

        Try
            If Me.msConnectionString.Length > 1 Then
                dataAccess = New DBAccess(msConnectionString, msProvider)
            Else
                dataAccess = New DBAccess
            End If

            arParameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))
            arParameters.Add(New CPDBParameter("@Entity", DbType.String, sType))
            ' The ReturnValue-direction parameter receives the procedure's return code. It is then
            ' read back by name from the collection that ExecuteSPWithOutputValue returns.
            arParameters.Add(New CPDBParameter("@ReturnVal", DbType.Int16, 0, ParameterDirection.ReturnValue))

            nDisplay = Convert.ToInt16(dataAccess.ExecuteSPWithOutputValue("CheckUDFDisplay", arParameters, CommandType.StoredProcedure, miCommandTimeout)("@ReturnVal"))
        Catch ex As Exception
            strError = "DisplayUDF --> " & ex.Message.ToString
            ' A failure counts as 0, so the method reports False alongside the message in
            ' strError.
            nDisplay = 0
        Finally

            If Not dataAccess Is Nothing Then
                dataAccess.ReleaseObjects()
                dataAccess = Nothing
            End If
            arParameters = Nothing
        End Try

        If nDisplay = 0 Then
            bDisplay = False
        Else
            bDisplay = True
        End If

        Return bDisplay

    End Function

    ''' <summary>
    ''' Reads AutoNumberingOption for entity code PRJ. The result is 0 when no row exists or the
    ''' read fails, because iANOption keeps its default. Nothing is passed for the parameters
    ''' because the query has no placeholders.
    ''' </summary>
    Public Function GetANOption(ByRef strError As String) As Integer

        Dim dataAccess As DBAccess = Nothing
        Dim oReader As IDataReader = Nothing
        Dim strSQL As String = String.Empty
        Dim iANOption As Short

        Try

            If Me.msConnectionString.Length > 1 Then
                dataAccess = New DBAccess(msConnectionString, msProvider)
            Else
                dataAccess = New DBAccess
            End If
            strSQL = "Select AutoNumberingOption from AutoNumberingSetup  WITH (NOLOCK) where EntityCode ='PRJ'"

            oReader = dataAccess.ExecuteReader(strSQL, Nothing, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

            If oReader.Read Then
                ' CShort throws OverflowException when the stored value falls outside the Short
                ' range. The Catch turns this into strError, and 0 is returned.
                iANOption = CShort(oReader.GetValue(0))
            End If

        Catch ex As Exception
            strError = "GetANOption --> " & ex.Message.ToString
        Finally
            If Not oReader Is Nothing Then
                If oReader.IsClosed = False Then oReader.Close()
                oReader.Dispose()
                oReader = Nothing
            End If

            If Not dataAccess Is Nothing Then
                dataAccess.ReleaseObjects()
                dataAccess = Nothing
            End If
        End Try

        Return iANOption
    End Function

    ''' <summary>
    ''' Gets the next user-defined id for entity code PRJ from the stored procedure
    ''' GetNextUserDefinedID, through an output parameter of size 255. On failure it returns an
    ''' empty string and sets strError.
    ''' </summary>
    Public Function GetNextUserID(ByRef strError As String) As String

        Dim dataAccess As DBAccess = Nothing
        Dim arParameters As New ArrayList
        Dim strReturnUserID As String = String.Empty


        Try
            If Me.msConnectionString.Length > 1 Then
                dataAccess = New DBAccess(msConnectionString, msProvider)
            Else
                dataAccess = New DBAccess
            End If

            arParameters.Add(New CPDBParameter("@EntityCode", DbType.String, "PRJ"))
            arParameters.Add(New CPDBParameter("@UserDefinedID", DbType.String, ParameterDirection.Output, 255))

            ' The output value is read back by name from the returned collection. A DBNull value
            ' converts to an empty string through ToString.
            strReturnUserID = dataAccess.ExecuteSPWithOutputValue("GetNextUserDefinedID", arParameters, CommandType.StoredProcedure, miCommandTimeout)("@UserDefinedID").ToString()


        Catch ex As Exception
            strError = "GetNextUserID --> " & ex.Message.ToString
            strReturnUserID = ""
        Finally
            If Not dataAccess Is Nothing Then
                dataAccess.ReleaseObjects()
                dataAccess = Nothing
            End If
            arParameters = Nothing
        End Try

        Return strReturnUserID
    End Function

    ''' <summary>
    ''' Returns the Boolean that F_CheckProjectIsDependent gives for the project. An empty
    ''' sProjectId returns False without a query.
    ''' </summary>
    Public Function IsProjectDependent(ByVal sProjectId As String, ByRef strError As String) As Boolean
        Dim dataAccess As DBAccess = Nothing
        Dim arParameters As New ArrayList
        Dim sSQLStr As String = String.Empty
        Dim oReader As IDataReader = Nothing
        Dim bIsProjectDependent As Boolean = False

        If sProjectId.Length <= 0 Then
            Return bIsProjectDependent
        End If

        Try
            If Me.msConnectionString.Length > 1 Then
                dataAccess = New DBAccess(msConnectionString, msProvider)
            Else
                dataAccess = New DBAccess
            End If

            ' Chooses the SQL from the "Provider" application setting. SqlClient uses a plain
            ' SELECT of the function, while OleDB adds FROM DUAL. Any other value leaves sSQLStr
            ' empty.
            If ConfigurationManager.AppSettings("Provider") = "SqlClient" Then
                sSQLStr = "SELECT [dbo].[F_CheckProjectIsDependent](?)"
            Else
                If ConfigurationManager.AppSettings("Provider") = "OleDB" Then
                    sSQLStr = "SELECT [dbo].[F_CheckProjectIsDependent](?) FROM DUAL"
                End If
            End If

            arParameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, New Guid(sProjectId)))

            oReader = dataAccess.ExecuteReader(sSQLStr, arParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

            If oReader.Read = True Then
                ' Convert.ToBoolean maps any non-zero numeric result to True. A DBNull value
                ' throws, which the Catch turns into False with strError set.
                bIsProjectDependent = Convert.ToBoolean(oReader.GetValue(0))
            End If
        Catch ex As Exception
            strError = "IsProjectDependent --> " & ex.Message.ToString
        Finally
            If Not oReader Is Nothing Then
                oReader.Close()
                oReader.Dispose()
                oReader = Nothing
            End If

            If Not dataAccess Is Nothing Then
                dataAccess.ReleaseObjects()
                dataAccess = Nothing
            End If

            arParameters = Nothing
        End Try
        Return bIsProjectDependent
    End Function

    ''' <summary>
    ''' Deletes a project through RemoveProject on one DBAccess and commits only if both miCpAction
    ''' and miReplyStatus allow it. Every failure path rolls back and returns -1. On success the
    ''' result is whatever RemoveProject returned.
    ''' </summary>
    Public Function DeleteProject(ByVal sProjectId As Guid, ByVal sUpdatedBy As Guid, ByRef strError As String) As Integer
        Dim Result As Integer = 0
        Dim dataAccess As DBAccess = Nothing
        Dim arParameters As New ArrayList

        Try
            If Me.msConnectionString.Length > 1 Then
                dataAccess = New DBAccess(msConnectionString, msProvider)
            Else
                dataAccess = New DBAccess
            End If

            ' The ids are copied into the class fields before RemoveProject runs. That call
            ' receives the same dataAccess that is later committed or rolled back.
            If miCpAction = CPAction.DeleteProject Then
                Me.msProjectId = sProjectId
                Me.msCreatedBy = sUpdatedBy
                Result = RemoveProject(strError, dataAccess)
                If Me.miReplyStatus <> 0 Then
                    ' The empty exception only redirects control to the Catch for rollback.
                    ' strError keeps whatever RemoveProject wrote.
                    Throw New Exception()
                End If
            Else
                strError = INVALID_Mode
                Result = -1
                Throw New Exception()
            End If

            ' This commit is reached only when no exception was raised above.
            dataAccess.CommitTran()
        Catch ex As Exception
            ' The inner Try ignores any failure from RollbackTran, so Result is still set to -1
            ' and Finally still releases the connection.
            Try
                dataAccess.RollbackTran()
            Catch exe As Exception
            End Try
            Result = -1
        Finally
            If Not dataAccess Is Nothing Then
                dataAccess.ReleaseObjects()
                dataAccess = Nothing
            End If
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Method to recalculate Task and Task Assignment statusing during project update
    ''' </summary>
    Private Sub ProcessTaskAssignmentStatusing(ByVal oDbAccess As Albezo.CommonServices.DataAccess.DBAccess, _
        ByVal projectId As System.Guid, ByVal changeAllChildren As Boolean)

        ' The current type is read through this separate DBAccess. The updates go through the
        ' caller's oDbAccess via ExecuteWithTran, and only this local DBAccess is released here.
        Dim dataAccess As DBAccess = Nothing
        Dim iReader As IDataReader = Nothing
        Dim arParameters As New ArrayList
        Dim strSQLString As String = String.Empty
        ' Defaults to "SR" when no project row exists. For example, a missing row combined with
        ' Me.ProjectType "SN" takes the SR-to-SN branch.
        Dim sCurrentProjectType As String = "SR"

        Try
            If Me.msConnectionString.Length > 1 Then
                dataAccess = New DBAccess(msConnectionString, msProvider)
            Else
                dataAccess = New DBAccess
            End If


            ' ISNULL turns a null type into '', so GetString never sees DBNull. An empty type
            ' matches neither branch, so nothing is updated.
            strSQLString = "select ISNULL(projecttype, '') from project WITH (NOLOCK) where projectid = ?"
            arParameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, projectId))

            iReader = dataAccess.ExecuteReader(strSQLString, arParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

            If iReader.Read Then
                sCurrentProjectType = iReader.GetString(0)
            End If

            ' The list is cleared so the read's parameter is not passed to the update batch.
            arParameters.Clear()

            ' The stored type is compared with Me.ProjectType. SR to SN sets statusnotrequired to
            ' 1. SN to SR sets it back to 0, but only when changeAllChildren is True. Every other
            ' pair leaves the rows unchanged.
            If sCurrentProjectType = "SR" AndAlso Me.ProjectType = "SN" Then


                ' Two UPDATE statements run in one batch, each with its own placeholder. That is
                ' why the same project id is added twice. Both statements filter only on this
                ' projectid.
                strSQLString = "update tasks set statusnotrequired=1 where projectid = ? " & _
                               "update taskassignment set statusnotrequired=1 where projectid = ?"

                arParameters.Add(New CPDBParameter("@ProjectId1", DbType.Guid, projectId))
                arParameters.Add(New CPDBParameter("@ProjectId2", DbType.Guid, projectId))

                oDbAccess.ExecuteWithTran(strSQLString, arParameters, CommandType.Text, miCommandTimeout)

            ElseIf sCurrentProjectType = "SN" AndAlso Me.ProjectType = "SR" Then

                'If change is only to current project, we will not update sub-project tasks
                'if change is to all children projects, we will update all child record Task Assignments As well

                If changeAllChildren Then

                    strSQLString = "update tasks set statusnotrequired=0 where projectid = ? " & _
                                    "update taskassignment set statusnotrequired=0 where projectid = ?"

                    arParameters.Add(New CPDBParameter("@ProjectId1", DbType.Guid, projectId))
                    arParameters.Add(New CPDBParameter("@ProjectId2", DbType.Guid, projectId))

                    oDbAccess.ExecuteWithTran(strSQLString, arParameters, CommandType.Text, miCommandTimeout)

                End If

            End If
        Catch ex As Exception
            ' The failure is rethrown with the method name prepended, so the caller decides about
            ' its transaction.
            Throw New Exception("Project.ProcessTaskAssignmentStatusing -> " & ex.Message)
        Finally
            arParameters = Nothing
            If Not (iReader Is Nothing) Then
                If iReader.IsClosed = False Then iReader.Close()
                iReader.Dispose()
                iReader = Nothing
            End If
            If Not dataAccess Is Nothing Then
                dataAccess.ReleaseObjects()
                ' Unlike the public methods, this one also disposes the local DBAccess after
                ' releasing it.
                dataAccess.Dispose()
                dataAccess = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Forwards to the five-argument UpdateProject, passing False as the final argument.
    ''' </summary>
    Public Function UpdateProject(ByVal sProjectId As Guid, ByVal sUpdatedBy As Guid, ByVal sSessionRequestId As String, ByRef strError As String) As Boolean
        Return UpdateProject(sProjectId, sUpdatedBy, sSessionRequestId, strError, False)
    End Function

End Class

End Namespace
