' Read-only lookup queries for the Project class that fetch engagements, customer contacts,
' project types and statuses, request numbers, code details, work location and work code defaults,
' and preferred resources. Every method follows the same pattern. It clears the ByRef strError,
' builds SQL text or names a stored procedure, and opens a DBAccess with the class's
' msConnectionString and msProvider or with the parameterless constructor. It runs the command
' with miCommandTimeout and releases the DBAccess in Finally. Exceptions raised inside the Try are
' not rethrown: the message, prefixed with the method name, goes into strError, and the method
' still returns its DataSet, Hashtable or string, empty when nothing was filled. Callers therefore
' have to check strError rather than rely on exceptions or on a Nothing result.
Imports System.Collections
Imports System.Data
Imports Albezo.Core
Imports Albezo.CommonServices.DataAccess

Namespace Project

    Partial Public Class Project

#Region " private variables "
        'private (not mandatory) variables

#End Region

        ''' <summary>
        ''' Returns engagement rows visible to userId. When isEngagement is True it returns the
        ''' single engagement whose id is entityId; otherwise it returns every qualifying engagement
        ''' of the customer whose id is entityId. Both queries produce the same columns in the same
        ''' order, so either result can be bound the same way. The customer branch fills the six
        ''' Restrict* columns with constant 0 instead of reading BillingOffice. Both branches return
        ''' AllExOver and AllNonProjLoc as 0, matching the engagement branch of GetTaxationLists.
        ''' </summary>
        Public Function GetEngagements(ByVal entityId As String, ByVal isEngagement As Boolean, ByVal userId As String, ByRef strError As String) As DataSet

            Dim dbAccess As DBAccess = Nothing
            Dim alParameters As New ArrayList()
            Dim ds As New DataSet
            Dim strSQL As String = String.Empty
            strError = String.Empty
            Dim cid As Guid

            ' This conversion runs before the Try, so a malformed entityId raises a
            ' FormatException to the caller instead of being reported in strError, and a Nothing
            ' entityId fails on Length the same way; an empty string is passed on as Guid.Empty.
            If entityId.Length <> 0 Then
                cid = New Guid(entityId)
            Else
                cid = Guid.Empty
            End If

            Try
                ' The same cid value is bound as @EngagementId in this branch and as @CustomerId
                ' in the other, so entityId changes meaning with the flag.
                If isEngagement Then
                    ' A row passes the visibility rule, kept identical in both query strings, if
                    ' any of these holds: the user is listed in EngagementAllowEditTo or
                    ' EngagementAvailableTo for the engagement; it is open to all and created by
                    ' the user; it is an open template and the user has feature 'CE'; or it is
                    ' available to all and the user has 'VE', 'ME', 'CPJ' or 'SP'. The EXISTS with
                    ' FT_AccessCheckResourceToEngagement also requires the engagement to be
                    ' undeleted and accessible. A change to this rule must be made in both
                    ' strings.
                    strSQL = "SELECT Distinct E.EngagementID, E.Name AS EName, " & _
                        "ISNULL(E.AlternateName, '') AS EAltName, ISNULL(C.UserDefinedCustomerId, '') AS UserDefinedCustomerId, ISNULL(E.BillingCurrency, '') AS BillingCurrency, " & _
                        "E.Billable, E.AllowProjectOveride, E.EnableProjectTimeApproval, E.AllowPrjMgrBillCont, " & _
                        "ISNULL(E.WorkPerformedFor, '') AS WorkPerformedFor, B.ForceProjectStatus, ISNULL(C.Name, '') AS CName, ISNULL(C.AlternateName, '') CAltName, ISNULL(C2.Name, '') AS CName2, " & _
                        "ISNULL(C2.AlternateName, '') AS  CAltName2, WG.Name AS WorkLocGroups, WG.WorkLocationGroupId, " & _
                        " WL.Name AS WorkLoc, WL.WorkLocationId, 0 AS AllExOver, 0 AS AllNonProjLoc, WCC.Name AS WorkCodeCat, WCC.WorkCodecategoryId, WC.Name AS WorkCode, WC.Workcodeid, C2.CustomerId, " & _
                        "case when B.restricttaskassignments = 0x1 and E.AllowPrjResourceRequest = 0x1 then 1 else 0 end , E.EngagementStatus, E.AllLocations, E.AllWorkCodes, BO.RestrictProjectPlannedDates,BO.RestrictProjectPlannedEfforts," & _
                        "BO.RestrictTaskPlannedDates, BO.RestrictTaskPlannedEfforts,BO.RestrictTaskAssignmentPlannedDates,BO.RestrictTaskAssignmentPlannedEfforts, B.restricttaskassignments " & _
                        "FROM Engagement E  WITH (NOLOCK) LEFT OUTER JOIN Customer C  WITH (NOLOCK) ON  E.WorkPerformedFor = C.CustomerId " & _
                        " INNER JOIN Customer C2  WITH (NOLOCK) ON E.CustomerId = C2.CustomerID INNER JOIN BillingOfficeInvoiceDefaults B  WITH (NOLOCK) " & _
                        "ON E.BillingOfficeID = B.BillingOfficeID INNER JOIN BillingOffice BO  WITH (NOLOCK) ON E.BillingOfficeID = BO.BillingOfficeID LEFT OUTER JOIN EngagementWorkdefaults EW  WITH (NOLOCK) ON E.EngagementId = EW.EngagementId " & _
                        "LEFT OUTER JOIN WorkLocationGroups WG  WITH (NOLOCK) ON EW.WorkLocationGroupId = WG.WorkLocationGroupId AND WG.Deleted = 0 LEFT OUTER JOIN WorkLocations WL  WITH (NOLOCK) " & _
                        "ON EW.WorkLocationid = WL.WorkLocationid AND WL.Deleted = 0 LEFT OUTER JOIN WorkCodeCategories WCC  WITH (NOLOCK) ON EW.WorkCodeCategoryid = WCC.WorkCodeCategoryid " & _
                        " AND WCC.Deleted = 0 LEFT OUTER JOIN WorkCodes WC  WITH (NOLOCK) ON EW.WorkCodeid = WC.WorkCodeid AND WC.Deleted = 0 WHERE E.EngagementID = @EngagementId " & _
                        " AND EXISTS(SELECT TOP 1 1 FROM Engagement WITH (NOLOCK) " & _
                        " CROSS APPLY FT_AccessCheckResourceToEngagement(@UserId ,@EngagementId) f  " & _
                        " WHERE EngagementId = @EngagementId " & _
                        " AND Deleted = CAST(0 AS BIT) " & _
                        " AND f.Accessible = CAST(1 AS BIT)) " & _
                        "AND (EXISTS (SELECT EA.EngagementId FROM EngagementAllowEditTo EA  WITH (NOLOCK) WHERE" & vbTab & "EA.ResourceId = @UserId and " & _
                                      " EA.EngagementId = E.EngagementId " & _
                                      " UNION " & _
                                      "SELECT" & vbTab & "EA.EngagementId FROM EngagementAvailableTo EA  WITH (NOLOCK) WHERE" & vbTab & "EA.ResourceId = @UserId and " & _
                                      " EA.EngagementId = E.EngagementId) OR " & _
                                      " (E.AllowEditToAll = 1 AND E.AvailableToAll = 1 AND E.CreatedBy = @UserId) OR " & _
                                      " (E.AllowEditToAll = 1 AND E.AvailableToAll = 1 AND E.Template = 1 AND dbo.F_FindResourceFeature(@UserId, 'CE') = 1) OR " & _
                                      " (E.AvailableToAll = 1 AND dbo.F_FindResourceFeature(@UserId, 'VE') = 1) OR " & _
                                      " (E.AvailableToAll = 1 AND dbo.F_FindResourceFeature(@UserId, 'ME') = 1) OR " & _
                                      " (E.AvailableToAll = 1 AND (dbo.F_FindResourceFeature(@UserId, 'CPJ') = 1 OR dbo.F_FindResourceFeature(@UserId, 'SP') = 1)) )  " & _
                      "ORDER BY E.Name"

                    ' The inner joins to Customer, BillingOfficeInvoiceDefaults and BillingOffice
                    ' mean an engagement lacking any of those rows returns nothing. userId is
                    ' parsed inside the Try, so a malformed value is reported in strError and the
                    ' empty DataSet is returned.
                    alParameters.Add(New CPDBParameter("@EngagementId", DbType.Guid, cid))
                    alParameters.Add(New CPDBParameter("@UserId", DbType.Guid, New Guid(userId)))
                Else
                    ' The customer branch keeps undeleted engagements of @CustomerId that pass the
                    ' per-row access check applied through CROSS APPLY and the MainEngagementID
                    ' filter, and whose EngagementStatus is neither 'F' nor 'I'. Work default
                    ' tables are LEFT JOINs with Deleted = 0 inside the ON clause, so a deleted or
                    ' missing location, group, category or code gives NULL columns instead of
                    ' dropping the engagement. The CASE column (27th, ordinal 26) has no alias and
                    ' is 1 only when restricttaskassignments and AllowPrjResourceRequest are both
                    ' set.
                    strSQL = "SELECT Distinct E.EngagementID, E.Name AS EName, " & _
                        "ISNULL(E.AlternateName, '') AS EAltName, ISNULL(C.UserDefinedCustomerId, '') AS UserDefinedCustomerId, " & _
                        "ISNULL(E.BillingCurrency, '') AS BillingCurrency,E.Billable, E.AllowProjectOveride, E.EnableProjectTimeApproval, E.AllowPrjMgrBillCont, " & _
                        "ISNULL(E.WorkPerformedFor, '') AS WorkPerformedFor, B.ForceProjectStatus, ISNULL(C.Name, '') AS CName, ISNULL(C.AlternateName, '') AS  CAltName, " & _
                        "ISNULL(C2.Name, '') AS CName2, ISNULL(C2.AlternateName, '') AS  CAltName2, WG.Name AS WorkLocGroups, WG.WorkLocationGroupId, " & _
                        " WL.Name AS WorkLoc, WL.WorkLocationId, 0 AS AllExOver, 0 AS AllNonProjLoc, WCC.Name AS WorkCodeCat, WCC.WorkCodecategoryId, WC.Name AS WorkCode, WC.Workcodeid, C2.CustomerId, " & _
                        "case when B.restricttaskassignments = 0x1 and E.AllowPrjResourceRequest = 0x1 then 1 else 0 end , E.EngagementStatus, E.AllLocations, E.AllWorkCodes, 0 AS RestrictProjectPlannedDates,0 AS RestrictProjectPlannedEfforts," & _
                        "0 AS RestrictTaskPlannedDates, 0 AS RestrictTaskPlannedEfforts,0 AS RestrictTaskAssignmentPlannedDates,0 AS RestrictTaskAssignmentPlannedEfforts, B.restricttaskassignments " & _
                        "FROM Engagement E  WITH (NOLOCK) LEFT OUTER JOIN Customer C  WITH (NOLOCK) ON  E.WorkPerformedFor = C.CustomerId " & _
                        " INNER JOIN Customer C2  WITH (NOLOCK) ON E.CustomerId = C2.CustomerID INNER JOIN BillingOfficeInvoiceDefaults B  WITH (NOLOCK) " & _
                        "ON E.BillingOfficeID = B.BillingOfficeID CROSS APPLY FT_AccessCheckResourceToEngagement(@UserId,E.EngagementId) f LEFT OUTER JOIN EngagementWorkdefaults EW  WITH (NOLOCK) ON E.EngagementId = EW.EngagementId " & _
                        "LEFT OUTER JOIN WorkLocationGroups WG  WITH (NOLOCK) ON EW.WorkLocationGroupId = WG.WorkLocationGroupId AND WG.Deleted = 0 LEFT OUTER JOIN WorkLocations WL  WITH (NOLOCK) " & _
                        "ON EW.WorkLocationid = WL.WorkLocationid AND WL.Deleted = 0 LEFT OUTER JOIN WorkCodeCategories WCC  WITH (NOLOCK) ON EW.WorkCodeCategoryid = WCC.WorkCodeCategoryid " & _
                        " AND WCC.Deleted = 0 LEFT OUTER JOIN WorkCodes WC  WITH (NOLOCK) ON EW.WorkCodeid = WC.WorkCodeid AND WC.Deleted = 0 WHERE E.Deleted = 0 AND E.CustomerId = @CustomerId AND f.Accessible = 0x1 AND E.MainEngagementID='{00000000-0000-0000-0000-000000000000}' " & _
                        "AND E.EngagementStatus <> 'F' AND E.EngagementStatus <> 'I' " & _
                        " AND (EXISTS " & _
                        "(SELECT EA.EngagementId FROM EngagementAllowEditTo EA  WITH (NOLOCK)  " & _
                        " WHERE" & vbTab & "EA.ResourceId = @UserId and " & _
                        " EA.EngagementId = E.EngagementId " & _
                        "    UNION " & _
                        " SELECT" & vbTab & "EA.EngagementId FROM EngagementAvailableTo EA  WITH (NOLOCK) " & _
                        " WHERE" & vbTab & "EA.ResourceId = @UserId and " & _
                        " EA.EngagementId = E.EngagementId)  " & _
                        " OR " & _
                        " (E.AllowEditToAll = 1 AND E.AvailableToAll = 1 AND E.CreatedBy = @UserId) " & _
                        " OR " & _
                        " (E.AllowEditToAll = 1 AND E.AvailableToAll = 1 AND E.Template = 1 AND dbo.F_FindResourceFeature(@UserId, 'CE') = 1) " & _
                        " OR " & _
                        " (E.AvailableToAll = 1 AND dbo.F_FindResourceFeature(@UserId, 'VE') = 1) " & _
                        " OR " & _
                        " (E.AvailableToAll = 1 AND dbo.F_FindResourceFeature(@UserId, 'ME') = 1) " & _
                        " OR " & _
                        " (E.AvailableToAll = 1 AND (dbo.F_FindResourceFeature(@UserId, 'CPJ') = 1 OR dbo.F_FindResourceFeature(@UserId, 'SP')=1)) " & _
                        " )  " & _
                        "ORDER BY E.Name"
                    ' Here cid is the customer id; userId feeds both the access function and the
                    ' visibility checks.
                    alParameters.Add(New CPDBParameter("@UserId", DbType.Guid, New Guid(userId)))
                    alParameters.Add(New CPDBParameter("@CustomerId", DbType.Guid, cid))
                End If

                ' A msConnectionString longer than one character selects the explicit connection
                ' and provider; an empty or one-character string falls back to the parameterless
                ' DBAccess constructor. The same test recurs in every method of this class part.
                If msConnectionString.Length > 1 Then
                    dbAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    dbAccess = New DBAccess()
                End If

                ' MissingSchemaAction.Add lets the fill create tables and columns from the result
                ' shape; ds is replaced by the DataSet this call returns.
                ds = dbAccess.ExecuteDataSet(strSQL, alParameters, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)

            Catch ex As Exception
                ' When any step above fails, ds is still the empty DataSet created at the top, so
                ' callers receive an object with no tables rather than Nothing.
                strError = "GetEngagements --> " & ex.Message.ToString()
            Finally
                ' The guard is needed because an exception, such as the userId parse failing, can
                ' occur before dbAccess is assigned.
                If Not dbAccess Is Nothing Then
                    dbAccess.ReleaseObjects()
                    dbAccess = Nothing
                End If

                alParameters = Nothing
            End Try

            Return ds

        End Function

        ''' <summary>
        ''' Returns the undeleted contacts of the customer that owns sProjectId as ContactId and
        ''' COName, sorted by name; an unknown project id yields an empty result table. The overload
        ''' below takes the customer id directly and returns the same two columns.
        ''' </summary>
        Public Function GetContactLists(ByVal sProjectId As String, ByRef strError As String) As DataSet

            ' Purpose : Returns the contacts of the customer of a given Project ID
            ' Inputs  : ProjectId
            ' Outputs : Dataset is filled with the contact values 
            '			and is returned.
            Dim dbAccess As DBAccess = Nothing
            Dim alParameters As New ArrayList()
            Dim ds As New DataSet
            Dim strSQL As String = String.Empty
            strError = String.Empty

            Try
                ' The query has one ? placeholder and exactly one parameter is added for it below.
                strSQL = " SELECT DISTINCT CO.ContactId, CO.Name AS COName " & _
                         " FROM Project P  WITH (NOLOCK) INNER JOIN Customer C  WITH (NOLOCK) ON P.CustomerId = C.CustomerId INNER JOIN Contact CO " & _
                         " WITH (NOLOCK) On C.CustomerId = CO.CustomerId AND CO.Deleted = 0 WHERE P.ProjectId = ? ORDER BY COName "

                If msConnectionString.Length > 1 Then
                    dbAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    dbAccess = New DBAccess()
                End If

                ' dbAccess already exists here, so when a malformed or empty sProjectId throws in
                ' the Guid constructor, Finally still releases it and the Catch reports the error
                ' through strError.
                alParameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, New Guid(sProjectId)))
                ds = dbAccess.ExecuteDataSet(strSQL, alParameters, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)

            Catch ex As Exception
                strError = "GetContactLists --> " & ex.Message.ToString()
            Finally
                If Not dbAccess Is Nothing Then
                    dbAccess.ReleaseObjects()
                    dbAccess = Nothing
                End If
                alParameters = Nothing
            End Try

            Return ds

        End Function

        ''' <summary>
        ''' Returns the undeleted contacts of sCustomerId sorted by name, with the same ContactID
        ''' and COName columns as the project-based overload, so callers can bind either result
        ''' identically.
        ''' </summary>
        Public Function GetContactLists(ByVal sCustomerId As String, ByVal bSubProject As Boolean, ByRef strError As String) As DataSet

            ' Purpose : Returns the contacts of a given Customer ID
            ' Inputs  : CustomerId
            ' Outputs : Dataset is filled with the contact values 
            '			and is returned.
            Dim dbAccess As DBAccess = Nothing
            Dim alParameters As New ArrayList()
            Dim ds As New DataSet
            Dim strSQL As String = String.Empty
            strError = String.Empty
            Try

                strSQL = "SELECT CO.ContactID, CO.Name AS COName  " & _
                         " FROM Contact CO  WITH (NOLOCK) WHERE CO.Deleted = 0 AND CO.CustomerId = ? ORDER BY COName"

                If msConnectionString.Length > 1 Then
                    dbAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    dbAccess = New DBAccess()
                End If

                ' sCustomerId must be a GUID string; a parse failure here skips the query and
                ' leaves the empty DataSet as the result.
                alParameters.Add(New CPDBParameter("@CustomerId", DbType.Guid, New Guid(sCustomerId)))

                ds = dbAccess.ExecuteDataSet(strSQL, alParameters, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)

            Catch ex As Exception
                strError = "GetContactLists --> " & ex.Message.ToString()
            Finally
                If Not dbAccess Is Nothing Then
                    dbAccess.ReleaseObjects()
                    dbAccess = Nothing
                End If
                alParameters = Nothing
            End Try

            Return ds

        End Function

        'GetProjectType()
        Public Function GetProjectType(ByRef strError As String) As DataSet

            'Purpose : Returns project types
            'Inputs  : None
            'Outputs : It returns Project Type Data set containing:
            ' Code, Description
            Dim dbAccess As DBAccess = Nothing
            Dim ds As New DataSet
            strError = String.Empty
            Dim strSQL As String = String.Empty

            Try
                ' Returns every undeleted ProjectType row; the query takes no parameters, so
                ' Nothing is passed as the parameter list below.
                strSQL = "SELECT Code, Description FROM ProjectType  WITH (NOLOCK) WHERE Deleted = 0"

                If msConnectionString.Length > 1 Then
                    dbAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    dbAccess = New DBAccess()
                End If

                ds = dbAccess.ExecuteDataSet(strSQL, Nothing, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)

            Catch ex As Exception
                strError = "GetProjectType --> " & ex.Message.ToString()
            Finally
                If Not dbAccess Is Nothing Then
                    dbAccess.ReleaseObjects()
                    dbAccess = Nothing
                End If
            End Try

            Return ds

        End Function

        ''' <summary>
        ''' bNew selects how sId is read. True treats it as a RequestId and returns the request with
        ''' its customer and engagement names. False treats it as an EntityId and looks up
        ''' RequestNum through RequestEntity. The parameter added further down follows the same
        ''' flag, so the flag, the query and the parameter must stay paired.
        ''' </summary>
        Public Function GetRequestNumber(ByVal sId As String, ByVal bNew As Boolean, ByRef strError As String) As DataSet

            ' Purpose : Returns Request number corresponding to the passed request id
            ' Inputs  : RequestId (new) or EntityId
            ' Outputs : Dataset is returned containing the Request Number
            Dim dbAccess As DBAccess = Nothing
            Dim alParameters As New ArrayList()
            Dim ds As New DataSet
            strError = String.Empty
            Dim strSQL As String = String.Empty

            Try
                If bNew Then
                    ' The comma-separated tables act as inner joins, so a request whose customer
                    ' or engagement row is missing returns no row. Unlike the other queries in
                    ' this class part, this one carries no NOLOCK hints.
                    strSQL = _
                        "SELECT R.Description, R.Details, R.RequestNum, R.RequestId, R.CustomerId, R.EngagementId, C.Name CName, C.Alternatename AltCName, E.Name EName, E.Alternatename AltEName " & _
                        "FROM Request R, Customer C, Engagement E " & _
                        "WHERE R.RequestId = ? " & _
                        "AND C.CustomerId = R.CustomerId " & _
                        "AND E.EngagementId = R.EngagementId "
                Else
                    ' The proper request associated with the project should be brought into the picture; the request
                    ' should not be refreshed automatically when the project is edited, but there can not be multiple requests associated
                    strSQL = "SELECT R.RequestNum FROM Request R  WITH (NOLOCK), RequestEntity RE  WITH (NOLOCK) " & _
                             "WHERE RE.RequestId = R.RequestId " & _
                             "AND UPPER(RE.Action) = 'C' AND UPPER(RE.Action) = 'c' and RE.EntityId=? "
                End If

                'PRS 30043997: Request is no longer the key decision point for task records. It's Entity
                If msConnectionString.Length > 1 Then
                    dbAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    dbAccess = New DBAccess()
                End If
                ' The parameter name follows the branch chosen above; either way sId must parse as
                ' a GUID or the error lands in strError.
                If bNew Then
                    alParameters.Add(New CPDBParameter("@RequestId", DbType.Guid, New Guid(sId)))
                Else
                    alParameters.Add(New CPDBParameter("@EntityId", DbType.Guid, New Guid(sId)))
                End If
                ds = dbAccess.ExecuteDataSet(strSQL, alParameters, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)

            Catch ex As Exception
                strError = "GetRequestNumber --> " & ex.Message.ToString()
            Finally
                If Not dbAccess Is Nothing Then
                    dbAccess.ReleaseObjects()
                    dbAccess = Nothing
                End If
                alParameters = Nothing
            End Try

            Return ds
        End Function

        ' GetStatus()

        Public Function GetStatus(ByVal bDraft As Boolean, ByRef strError As String) As DataSet

            ' Purpose : Returns project status 
            ' Inputs  : bDraft, when not set the 'R' status is left out
            ' Outputs : DataSet containing Project status data
            Dim dbAccess As DBAccess = Nothing
            Dim ds As New DataSet
            Dim strSQL As String = String.Empty
            strError = String.Empty

            Try
                ' With bDraft False, status code 'R' is excluded; DISTINCT collapses repeated Code
                ' and Description pairs.
                If bDraft Then
                    strSQL = "SELECT distinct Code, Description FROM ProjectStatus  WITH (NOLOCK) WHERE Deleted = 0"
                Else
                    strSQL = "SELECT distinct Code, Description FROM ProjectStatus  WITH (NOLOCK) WHERE Deleted = 0 AND Code <> 'R'"
                End If

                If msConnectionString.Length > 1 Then
                    dbAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    dbAccess = New DBAccess()
                End If

                ds = dbAccess.ExecuteDataSet(strSQL, Nothing, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)

            Catch ex As Exception
                strError = "GetStatus --> " & ex.Message.ToString()
            Finally
                If Not dbAccess Is Nothing Then
                    dbAccess.ReleaseObjects()
                    dbAccess = Nothing
                End If
            End Try

            Return ds
        End Function

        ' GetCPProjectType()
        Public Function GetCPProjectType(ByVal sCPProjectType As String, ByRef strError As String) As DataSet

            ' Purpose : Returns project type
            ' Inputs  : Code detail Id of the project type
            ' Outputs : Dataset containing Project Type value will be returned
            Dim dbAccess As DBAccess = Nothing
            Dim alParameters As New ArrayList()
            Dim ds As New DataSet
            Dim strSQL As String = String.Empty
            strError = String.Empty

            Try
                ' Looks up a single CodeDetail row by its GUID; an sCPProjectType that is not a
                ' GUID string is reported as a FormatException through strError.
                strSQL = "SELECT CodeDetail, Description FROM CodeDetail WHERE CodeDetail = ?"

                If msConnectionString.Length > 1 Then
                    dbAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    dbAccess = New DBAccess()
                End If

                alParameters.Add(New CPDBParameter("@CodeDetail", DbType.Guid, New Guid(sCPProjectType)))
                ds = dbAccess.ExecuteDataSet(strSQL, alParameters, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)

            Catch ex As Exception
                strError = "GetCPProjectType --> " & ex.Message.ToString()
            Finally
                If Not dbAccess Is Nothing Then
                    dbAccess.ReleaseObjects()
                    dbAccess = Nothing
                End If
                alParameters = Nothing
            End Try

            Return ds

        End Function


        'GetCPProjectType()
        Public Function GetCPProjectType(ByVal sTable As String, ByVal sGlobalWorkGroupId As String, ByVal sWorkGroupId As String, ByRef strError As String) As DataSet

            'Purpose : Returns the lookup codes of a table
            'Inputs  : Table name, global workgroup Id, workgroup Id
            'Outputs : ds filled in with the projct Types
            Dim ds As New DataSet
            Dim dbAccess As DBAccess = Nothing
            Dim alParameters As New ArrayList()
            strError = String.Empty

            Try

                If msConnectionString.Length > 1 Then
                    dbAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    dbAccess = New DBAccess()
                End If

                ' FindLookupCode receives the table name as text plus two GUIDs. Both workgroup
                ' ids must be valid GUID strings, because a parse failure stops before the
                ' procedure runs and is only visible through strError.
                alParameters.Add(New CPDBParameter("@TableName", DbType.String, sTable))
                alParameters.Add(New CPDBParameter("@GlobalWorkgroupId", DbType.Guid, New Guid(sGlobalWorkGroupId)))
                alParameters.Add(New CPDBParameter("@WorkgroupId", DbType.Guid, New Guid(sWorkGroupId)))
                ds = dbAccess.ExecuteDataSet("FindLookupCode", alParameters, CommandType.StoredProcedure, MissingSchemaAction.Add, miCommandTimeout)

            Catch ex As Exception
                strError = "GetCPProjectType --> " & ex.Message.ToString()
            Finally
                If Not dbAccess Is Nothing Then
                    dbAccess.ReleaseObjects()
                    dbAccess = Nothing
                End If
                alParameters = Nothing
            End Try

            Return ds

        End Function


        ' GetTaxationLists()

        Public Function GetTaxationLists(ByVal sEngagementId As String, ByVal sProjectId As String, ByRef strError As String) As Hashtable

            ' Purpose : Returns the work location and work code defaults for a given Engagement or Project ID
            ' Inputs  : EngagementId, and ProjectId when the project defaults are wanted
            ' Outputs : hashInfo is filled with the default values 
            '			and is returned.
            Dim strSQL As String = String.Empty
            Dim dbAccess As DBAccess = Nothing
            Dim alParameters As New ArrayList()
            Dim dr As IDataReader = Nothing
            Dim Id As Guid
            Dim Id1 As String = String.Empty
            Dim hashInfo As New Hashtable
            strError = String.Empty

            Try

                ' Nothing is queried when sEngagementId is empty, even if sProjectId is set, and
                ' the empty Hashtable comes back with strError still empty. When both ids are
                ' present, only the project defaults are read and the engagement id serves just as
                ' this gate.
                If sEngagementId.Length <> 0 Then
                    If sProjectId.Length <> 0 Then

                        ' The project branch reads the stored AllowExpenseLocOverride and
                        ' AllowNonProjectLocations flags, while the engagement branch substitutes
                        ' constant 0. Both shapes therefore have the same ten columns in the same
                        ' order, which the ordinal switch below depends on.
                        strSQL = "SELECT WG.Name AS WorkLocGroups, WG.WorkLocationGroupId, " & _
                                    "WL.Name AS WorkLoc, WL.WorkLocationId, PW.AllowExpenseLocOverride AS AllExOver, PW.AllowNonProjectLocations AS AllNonProjLoc, " & _
                                    "WCC.Name AS WorkCodeCat, WCC.WorkCodecategoryId, WC.Name AS WorkCode, WC.Workcodeid FROM  ProjectWorkdefaults PW " & _
                                    " WITH (NOLOCK)  LEFT OUTER JOIN WorkLocationGroups WG " & _
                                    " WITH (NOLOCK) ON PW.WorkLocationGroupId = WG.WorkLocationGroupId AND WG.Deleted = 0 LEFT OUTER JOIN WorkLocations WL  WITH (NOLOCK) ON PW.WorkLocationid = WL.WorkLocationid" & _
                                    " AND WL.Deleted = 0 LEFT OUTER JOIN WorkCodeCategories WCC " & _
                                    " WITH (NOLOCK) ON pw.WorkCodeCategoryid=WCC.WorkCodeCategoryid AND WCC.Deleted = 0 LEFT OUTER JOIN WorkCodes WC " & _
                                    " WITH (NOLOCK) ON PW.WorkCodeid = WC.WorkCodeid AND WC.Deleted = 0 WHERE  " & _
                                    "PW.Projectid = ? "

                        Id = New Guid(sProjectId)
                        ' Id and Id1 carry the chosen value and parameter name so that one Add
                        ' call below serves both branches.
                        Id1 = "@ProjectId"

                    Else
                        strSQL = "SELECT WG.Name AS WorkLocGroups, WG.WorkLocationGroupId, " & _
                                    " WL.Name AS WorkLoc, WL.WorkLocationId, 0 AS AllExOver, 0 AS AllNonProjLoc, " & _
                                    "WCC.Name AS WorkCodeCat, WCC.WorkCodecategoryId, WC.Name AS WorkCode, WC.Workcodeid FROM  EngagementWorkdefaults EW " & _
                                    " WITH (NOLOCK)LEFT OUTER JOIN WorkLocationGroups WG " & _
                                    " WITH (NOLOCK) ON EW.WorkLocationGroupId = WG.WorkLocationGroupId AND WG.Deleted = 0 LEFT OUTER JOIN WorkLocations WL  WITH (NOLOCK) " & _
                                    "ON EW.WorkLocationid = WL.WorkLocationid AND WL.Deleted = 0 LEFT OUTER JOIN WorkCodeCategories WCC  WITH (NOLOCK) ON EW.WorkCodeCategoryid = WCC.WorkCodeCategoryid " & _
                                    " AND WCC.Deleted = 0 LEFT OUTER JOIN WorkCodes WC  WITH (NOLOCK) " & _
                                    "ON EW.WorkCodeid = WC.WorkCodeid AND WC.Deleted = 0 WHERE EW.Engagementid = ?"
                        Id = New Guid(sEngagementId)
                        Id1 = "@Engagementid"
                    End If
                    'Creates the database object and opens the connection to the database
                    If msConnectionString.Length > 1 Then
                        dbAccess = New DBAccess(msConnectionString, msProvider)
                    Else
                        dbAccess = New DBAccess()
                    End If

                    alParameters.Add(New CPDBParameter(Id1, DbType.Guid, Id))
                    ' With CommandBehavior.CloseConnection, closing dr in Finally also closes the
                    ' underlying connection.
                    dr = dbAccess.ExecuteReader(strSQL, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

                    ' Only the first row is used; any further rows for the same project or
                    ' engagement are ignored.
                    If dr.Read() Then

                        With hashInfo
                            ' Keys are the upper-cased column aliases, for example WORKLOCGROUPS,
                            ' WORKLOCATIONGROUPID or ALLEXOVER. Names and ids become strings, and
                            ' ordinals 4 and 5 become Boolean, so the engagement branch's literal
                            ' 0 becomes False. The typed getters need non-NULL data, so a NULL
                            ' from an outer join throws. The Catch then fills strError, and the
                            ' table keeps only the keys added before that column.
                            For i As Int16 = 0 To dr.FieldCount
                                Select Case i
                                    Case 0, 2, 6, 8
                                        .Add(dr.GetName(i).ToUpper(), dr.GetString(i).ToString())
                                    Case 1, 3, 7, 9
                                        .Add(dr.GetName(i).ToUpper(), dr.GetGuid(i).ToString())
                                    Case 4
                                        .Add(dr.GetName(i).ToUpper(), CType(dr.GetValue(i), Boolean))
                                    Case 5
                                        .Add(dr.GetName(i).ToUpper(), CType(dr.GetValue(i), Boolean))
                                End Select
                            Next
                        End With
                    End If
                End If

            Catch ex As Exception
                strError = "GetTaxationLists --> " & ex.Message.ToString()
            Finally
                ' The reader is closed only if still open, then disposed, before the DBAccess is
                ' released.
                If Not dr Is Nothing Then
                    If (Not dr.IsClosed) Then
                        dr.Close()
                    End If
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not dbAccess Is Nothing Then
                    dbAccess.ReleaseObjects()
                    dbAccess = Nothing
                End If
                alParameters = Nothing
            End Try

            Return hashInfo

        End Function

        Public Function GetPreferredResources(ByVal sResourceId As String, ByRef strError As String, Optional ByVal sFeatureCode As String = "") As String

            Dim dbAccess As DBAccess = Nothing
            Dim alParameters As New ArrayList()
            Dim dr As IDataReader = Nothing
            Dim strResult As String = String.Empty
            strError = String.Empty

            Try
                If msConnectionString.Length > 1 Then
                    dbAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    dbAccess = New DBAccess()
                End If

                alParameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))
                alParameters.Add(New CPDBParameter("@EnterpriseLicense", DbType.Boolean, True))
                alParameters.Add(New CPDBParameter("@NonLicense", DbType.Boolean, True))
                alParameters.Add(New CPDBParameter("@MyAlbezo", DbType.Boolean, True))

                If sFeatureCode.Length <> 0 Then alParameters.Add(New CPDBParameter("@FeatureCode", DbType.String, sFeatureCode))

                dr = dbAccess.ExecuteReader("PreferredResourceByResId", alParameters, CommandType.StoredProcedure, CommandBehavior.CloseConnection, miCommandTimeout)

                While dr.Read()
                    ' Each GUID from the first column is wrapped in braces and followed by '|';
                    ' the trailing separator is removed once the loop ends.
                    strResult = strResult & "{" & dr.GetGuid(0).ToString.ToUpper() & "}|"
                End While

                ' The trim happens only after the loop completes. If reading fails part way, the
                ' partial string is returned with its trailing '|' still in place, alongside the
                ' message in strError.
                If Not strResult.Length = 0 Then strResult = strResult.Substring(0, strResult.Length - 1)

            Catch ex As Exception
                strError = "GetPreferredResources --> " & ex.Message.ToString()
            Finally
                If Not dr Is Nothing Then
                    ' Because the reader was opened with CloseConnection, this Close also closes
                    ' the connection before ReleaseObjects runs.
                    dr.Close()
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not dbAccess Is Nothing Then
                    dbAccess.ReleaseObjects()
                    dbAccess = Nothing
                End If
                alParameters = Nothing
            End Try

            Return strResult
        End Function

    End Class
End Namespace
