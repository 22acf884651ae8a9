' Reads and writes project-team data through DBAccess: team assignments, qualifications,
' resources, billing offices, billing roles, functions and tasks. Every read method opens its own
' DBAccess, runs either a parameterised query with positional ? markers or a stored procedure,
' releases the access object in Finally, and returns a DataSet, Hashtable or flag. A connection
' string longer than one character selects the configured database; otherwise the parameterless
' DBAccess is used. SaveProjectTeam is different: it runs on a DBAccess the caller supplies and
' uses the two XML properties, so those properties must be set before it is called.
Imports System.Data
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports System.Text
Imports Albezo.CommonServices.BO.CPBOUtilities


Namespace Project
    Public Class ProjectTeam

#Region " Class Level Fields "

        Public Const NULLID As String = "{00000000-0000-0000-0000-000000000000}"

        ''' <summary>
        ''' Several methods declare a local variable with this same name, which hides this field
        ''' inside those methods.
        ''' </summary>
        Public oUtility As Utility

        Const msOBJECT_NAME As String = "Albezo.ProjectTeam"

        ''' <summary>
        ''' Holds the project-team XML payload. SaveProjectTeam checks it: when it is empty,
        ''' SaveProjectTeam does nothing.
        ''' </summary>
        Private PT_ProjectTeamXml As String = String.Empty
        ''' <summary>
        ''' Holds the qualification XML payload. UpdateQualification sends it, and only when both
        ''' this and the team XML are non-empty.
        ''' </summary>
        Private PT_ProjectTeamQualificationXml As String = String.Empty

        ''' <summary>
        ''' Its length decides which DBAccess constructor each method uses. A value of length 0 or 1
        ''' falls back to the parameterless DBAccess.
        ''' </summary>
        Private msConnectionString As String = String.Empty
        Private msProvider As String = String.Empty
        ''' <summary>
        ''' Passed as the command timeout to every database call. It stays 0 unless it is set
        ''' through the property or the three-argument constructor.
        ''' </summary>
        Private miCommandTimeout As Integer = 0

#End Region

#Region "Property Pocket "

        Public Property ProjectTeamXml() As String
            Get
                Return PT_ProjectTeamXml
            End Get
            Set(ByVal value As String)
                PT_ProjectTeamXml = value
            End Set
        End Property

        Public Property QualificationXml() As String
            Get
                Return PT_ProjectTeamQualificationXml
            End Get
            Set(ByVal value As String)
                PT_ProjectTeamQualificationXml = value
            End Set
        End Property

        Public Property DbProvider() As String
            Get
                Return msProvider
            End Get
            Set(ByVal value As String)
                msProvider = value
            End Set
        End Property

        Public Property DbConnectionString() As String
            Get
                Return msConnectionString
            End Get
            Set(ByVal value As String)
                msConnectionString = value
            End Set
        End Property

        ''' <summary>
        ''' Exposed as a string but stored as an Integer. The setter converts with CType, so "30"
        ''' stores 30, and a non-numeric value such as "abc" throws InvalidCastException before
        ''' anything is stored.
        ''' </summary>
        Public Property DbCommandTimeout() As String
            Get
                Return CType(miCommandTimeout, String)
            End Get
            Set(ByVal value As String)
                miCommandTimeout = CType(value, Integer)
            End Set
        End Property

#End Region

#Region " Public Methods "
        '-------------------------------------------------------------------------------
        ' FUNCTION: AssignTask
        '-------------------------------------------------------------------------------

        Public Function AssignTask(ByVal sResourceId As String,
                                    ByVal sAssignTaskXML As String,
                                    ByVal sManagerID As String,
                                    ByVal sLevRequestId As String) As Long

            ' Runs the AssignProjectTeam stored procedure on a DBAccess it creates itself, then
            ' calls CommitTran on that same object. It returns 0 when a guard rejects the input, 1
            ' on success, and throws on any database or parse failure.
            Dim oAccess As DBAccess = Nothing
            Dim oParams As New ArrayList()

            ' Or does not short-circuit, so both lengths are evaluated. Len returns 0 for Nothing,
            ' so a null resource id or null XML also returns 0 here rather than throwing.
            If Len(sResourceId) = 0 Or Len(sAssignTaskXML) = 0 Then
                Return 0
            End If

            ' A resource id that ValidateGuidList rejects also returns 0 before any connection is
            ' opened.
            If Not Albezo.CommonServices.CPUtilities.ValidateGuidList(sResourceId) Then
                Return 0
            End If

            Try

                If msConnectionString.Length > 1 Then
                    oAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oAccess = New DBAccess()
                End If

                ' The manager and request ids are not validated beforehand. An empty or malformed
                ' value makes New Guid throw inside the Try, and the Catch below rethrows it with
                ' the method prefix.
                oParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))
                oParams.Add(New CPDBParameter("@ManagerId", DbType.Guid, New Guid(sManagerID)))
                oParams.Add(New CPDBParameter("@LevRequestId", DbType.Guid, New Guid(sLevRequestId)))
                oParams.Add(New CPDBParameter("@STRXML", DbType.String, sAssignTaskXML.ToString))
                ' CommitTran is only reached if ExecuteWithTran returns normally. If the procedure
                ' throws, control goes straight to the Catch.
                oAccess.ExecuteWithTran("AssignProjectTeam", oParams, CommandType.StoredProcedure, miCommandTimeout)
                oAccess.CommitTran()

            Catch ex As Exception
                ' The new exception carries only the message text, prefixed with the method name.
                ' For example, a bad GUID surfaces as "Albezo.ProjectTeam.AssignTask -> " followed
                ' by the parse message.
                Throw New Exception("Albezo.ProjectTeam.AssignTask -> " & ex.Message)
            Finally
                ' Runs on both success and failure, so the access object is always released once
                ' it has been created.
                If Not oAccess Is Nothing Then
                    oAccess.ReleaseObjects()
                    oAccess = Nothing
                End If
                oParams = Nothing
            End Try

            Return 1

        End Function

        ''' <summary>
        ''' Saves the qualification XML and then the team XML on the caller's DBAccess, so both
        ''' calls share whatever transaction the caller controls. This method neither commits nor
        ''' releases that object. It returns 0 whenever it completes, including when the team XML is
        ''' empty and nothing is executed.
        ''' </summary>
        Public Function SaveProjectTeam(ByVal sProjectId As Guid,
                                        ByVal sResourceId As Guid, ByRef oDbAccess As DBAccess, ByVal sSessionRequestId As String) As Short

            Dim oParams As New ArrayList()

            Try
                ' The team XML is the gate. Qualification XML on its own is never saved by this
                ' method.
                If PT_ProjectTeamXml <> "" Then
                    If PT_ProjectTeamQualificationXml <> "" Then
                        ' Update the Qualification in a Transaction.
                        SaveProjectTeam = CShort(UpdateQualification(sResourceId, oDbAccess))
                    End If
                    oParams.Add(New CPDBParameter("@ProjectId", DbType.Guid, sProjectId))
                    oParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, sResourceId))
                    oParams.Add(New CPDBParameter("@STRXML", DbType.String, PT_ProjectTeamXml))
                    ' The session request id arrives as a string and is parsed here. A malformed
                    ' value throws before the SaveProjectTeam procedure runs, although by then
                    ' qualifications may already have been executed.
                    oParams.Add(New CPDBParameter("@SessionRequestId", DbType.Guid, New Guid(sSessionRequestId)))
                    oDbAccess.ExecuteWithTran("SaveProjectTeam", oParams,
                                              CommandType.StoredProcedure, miCommandTimeout)

                    ' The value assigned from UpdateQualification above is replaced by this
                    ' explicit 0.
                    Return 0
                End If

            Catch ex As Exception
                Throw New Exception("Albezo.ProjectTeam.SaveProjectTeam -> " & ex.Message)
            Finally
                oParams = Nothing
            End Try

            Return 0

        End Function

        ' Function to get Resource Info
        Public Function GetResources(ByVal sResourceId As String, ByRef strError As String) As DataSet
            ' On any failure the caller gets this empty DataSet, unless ExecuteDataSet had already
            ' returned one.
            Dim ds As DataSet = New DataSet
            Dim oAccess As DBAccess = Nothing
            Dim oParams As New ArrayList()

            ' An id rejected by ValidateGuidList returns the empty DataSet and leaves strError
            ' untouched, so callers cannot tell a rejected id from a query that found no rows.
            If Not Albezo.CommonServices.CPUtilities.ValidateGuidList(sResourceId) Then
                Return ds
            End If

            Try

                If msConnectionString.Length > 1 Then
                    oAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oAccess = New DBAccess()
                End If

                oParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))
                ' The three licence flags and the feature code are fixed here, so every call asks
                ' the procedure for the same filter.
                oParams.Add(New CPDBParameter("@EnterpriseLicense", DbType.Boolean, True))
                oParams.Add(New CPDBParameter("@NonLicense", DbType.Boolean, True))
                oParams.Add(New CPDBParameter("@MyAlbezo", DbType.Boolean, True))
                oParams.Add(New CPDBParameter("@FeatureCode", DbType.String, "TTP"))
                ds = oAccess.ExecuteDataSet("PreferredResourceByResId", oParams, CommandType.StoredProcedure,
                    MissingSchemaAction.Add, miCommandTimeout)
            Catch ex As Exception
                ' Errors are reported through strError instead of being thrown.
                strError = "GetResources --> " & ex.Message.ToString()
            Finally
                If Not oAccess Is Nothing Then
                    oAccess.ReleaseObjects()
                    oAccess = Nothing
                End If
                oParams = Nothing
            End Try
            Return ds

        End Function

        ' Function to get Project Team Information.
        Public Function GetProjectTeams(ByVal sProjectId As String, ByRef strError As String) As DataSet
            ' Builds one text query that returns each non-deleted team member of a project
            ' together with looked-up names, request data and an IsAssigned flag.
            Dim sSql As System.Text.StringBuilder = Nothing
            Dim ds As DataSet = New DataSet
            Dim oParams As New ArrayList()

            Try
                Dim id As Guid
                ' An empty project id becomes Guid.Empty, which the query simply matches against.
                ' A malformed id throws inside the Try and is reported through strError.
                If (sProjectId.Length = 0) Then
                    id = System.Guid.Empty
                Else
                    id = New Guid(sProjectId)
                End If

                ' 1300 is only the starting capacity. The builder grows if the appended text is
                ' longer.
                sSql = New System.Text.StringBuilder(1300)
                ' The third column is the result of F_GetResRqStatus and has no alias, so callers
                ' must read it by position.
                sSql.Append(" SELECT	PT.ProjectTeamID, PT.RequestID, [dbo].[F_GetResRqStatus](RQ.requestid), ")
                ' A team row without a request gets the literal 's' as its RequestNumber instead
                ' of NULL.
                sSql.Append("IsNull(RQ.RequestNumber,'s') as RequestNumber, RQ.Initiatorid, PT.FunctionId, F.Name AS FunctionDescription, ")
                sSql.Append("PT.StartDate, PT.FinishDate, PT.ResourceId, R.Name AS Resources, ")
                sSql.Append("PT.BillingRoleId, BR.Description AS BillingRole, PT.EstimatedHours, PT.SoftBooked, PT.Comments, ")
                ' IsAssigned is 1 when a task assignment in the same project has this row's
                ' resource and a non-empty resource id, and 0 otherwise. This ? is the first
                ' placeholder in the text.
                sSql.Append(" CASE WHEN  exists (select top 1 * from taskassignment ta WITH (NOLOCK) where ta.projectid = ? ")
                sSql.Append(" and ta.resourceid !='00000000-0000-0000-0000-000000000000' and pt.resourceid = ta.resourceid ) then 1 ")
                sSql.Append(" ELSE 0 END IsAssigned, ")
                sSql.Append("PT.BillingOfficeId, BO.Description AS BOName, PT.UpdateAvailability, RQ.CurrentStatus, ")
                ' A NULL projected resource is returned as the all-zero GUID string, so callers
                ' always receive a value.
                sSql.Append("isNull(pt.ProjectedResourceId,'00000000-0000-0000-0000-000000000000')  ProjectedResourceId ")
                ' Every join is LEFT OUTER, so a team row is still returned when its resource,
                ' request, function, billing role or billing office is missing. The looked-up
                ' columns are then NULL.
                sSql.Append("FROM ProjectTeam PT WITH (NOLOCK) LEFT OUTER JOIN Resources R  WITH (NOLOCK) ON  ")
                sSql.Append("R.ResourceId = PT.ResourceId LEFT OUTER JOIN ProjectedResourcesRequest RQ  WITH (NOLOCK) ON  ")
                sSql.Append("PT.RequestId = RQ.RequestId LEFT OUTER JOIN FunctionDescription F  WITH (NOLOCK) ON  ")
                sSql.Append("F.FunctionId = PT.FunctionId LEFT OUTER JOIN BillingRole BR  WITH (NOLOCK) ON  ")
                sSql.Append("PT.BillingRoleId = BR.BillingRoleId LEFT OUTER JOIN BillingOffice BO  WITH (NOLOCK) ON  ")
                sSql.Append("PT.BillingOfficeId = BO.BillingOfficeId  ")
                ' This ? is the second placeholder. Deleted is compared with the binary literal
                ' 0x0.
                sSql.Append("WHERE PT.ProjectId = ? AND PT.Deleted = 0x0")

                'Build Criteria
                oParams.Add(New CPDBParameter("@ProjectId1", DbType.Guid, id))
                ' The ? markers bind by position, so the order of these two Add calls must match
                ' the order of the placeholders. Both carry the same id, so only the count matters
                ' while they stay equal.
                oParams.Add(New CPDBParameter("@ProjectId", DbType.Guid, id))

                If msConnectionString.Length > 1 Then
                    ' Using disposes the access object at the end of the block. This method
                    ' therefore has no ReleaseObjects call in Finally.
                    Using oAccess As DBAccess = New DBAccess(msConnectionString, msProvider)
                        ds = oAccess.ExecuteDataSet(sSql.ToString, oParams, CommandType.Text,
                                            MissingSchemaAction.Add, miCommandTimeout)
                    End Using
                Else
                    Using oAccess As DBAccess = New DBAccess()
                        ds = oAccess.ExecuteDataSet(sSql.ToString, oParams, CommandType.Text,
                            MissingSchemaAction.Add, miCommandTimeout)
                    End Using
                End If

            Catch ex As Exception
                strError = ex.Message.ToString()
            Finally
                oParams = Nothing
            End Try
            Return ds

        End Function

        'Function returns a dataset with billing offices.
        Public Function GetBillingOffices(ByVal sSearch As String) As DataSet

            Dim ds As DataSet = New DataSet
            Dim oAccess As DBAccess = Nothing
            Dim oParams As New ArrayList()
            Dim sSql As String

            'get billing offices
            Try
                If msConnectionString.Length > 1 Then
                    oAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oAccess = New DBAccess()
                End If

                ' Returns active, non-deleted offices whose description starts with the search
                ' text, aliased as Id and Name, sorted by name.
                sSql = "SELECT BillingOfficeId AS Id, Description AS Name " & _
                       "FROM BillingOffice  WITH (NOLOCK)  " & _
                       "WHERE Deleted = 0 " & _
                       "And Active = 1 " & _
                       "And Description LIKE ?  " & _
                       "ORDER BY Description"
                ' The search becomes a prefix pattern. "Lon" binds as "Lon%", and an empty search
                ' binds as "%", which lists every active office. Any % or _ inside sSearch also
                ' acts as a LIKE wildcard.
                oParams.Add(New CPDBParameter("@Description", DbType.String, sSearch & "%"))
                ds = oAccess.ExecuteDataSet(sSql, oParams, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)

            Catch
            Finally
                If Not oAccess Is Nothing Then
                    oAccess.ReleaseObjects()
                    oAccess = Nothing
                End If
                oParams = Nothing
            End Try

            Return ds

        End Function

        'Function returns a dataset with billing offices.
        Public Function GetBillingOfficesWithAccess(ByVal sSearch As String, ByVal sUserId As String) As DataSet

            Dim ds As DataSet = New DataSet
            Dim oAccess As DBAccess = Nothing
            Dim oParams As New ArrayList()
            Dim sSql As String

            'get billing offices
            Try
                If msConnectionString.Length > 1 Then
                    oAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oAccess = New DBAccess()
                End If

                ' Same prefix search as GetBillingOffices, plus F_AccessCheckBillingOffice, which
                ' keeps only offices for which that function returns 0x1 for the given user.
                sSql = "SELECT BillingOfficeId AS Id, Description AS Name " & _
                       "FROM BillingOffice  WITH (NOLOCK)  " & _
                       "WHERE Deleted = 0 " & _
                       "And Active = 1 " & _
                       "And Description LIKE ?  " & _
                       "AND dbo.F_AccessCheckBillingOffice(?, BillingOfficeId, 0) = 0x1  " & _
                       "ORDER BY Description"
                oParams.Add(New CPDBParameter("@Description", DbType.String, sSearch & "%"))
                ' The user id is added second because its ? comes after the description pattern in
                ' the text. A malformed user id throws inside the Try, and the method then returns
                ' an empty DataSet without reporting an error.
                oParams.Add(New CPDBParameter("@UserId", DbType.Guid, New Guid(sUserId)))
                ds = oAccess.ExecuteDataSet(sSql, oParams, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)

            Catch
            Finally
                If Not oAccess Is Nothing Then
                    oAccess.ReleaseObjects()
                    oAccess = Nothing
                End If
                oParams = Nothing
            End Try

            Return ds

        End Function

        ''' <summary>
        ''' Looks up the billing office of an engagement through a subquery on Engagement and
        ''' returns the first row's columns in a Hashtable. Each key is the column name in upper
        ''' case: "BILLINGOFFICEID" and "DESCRIPTION".
        ''' </summary>
        Public Function GetEngBillingOffice(ByVal sEngagementId As String, ByVal strError As String) As Hashtable
            Dim oDbAccess As DBAccess = Nothing
            Dim oParams As New ArrayList()
            Dim sSql As String = String.Empty
            Dim htEngDetails As New Hashtable
            Dim iLoop As Integer = 0
            ' strError is a ByVal parameter, so this assignment and the one in the Catch change
            ' only the local copy.
            strError = String.Empty
            Try

                ' populate the sSql variable with the proper statement
                sSql = "SELECT BillingOfficeId, Description FROM BillingOffice  WITH (NOLOCK) " & _
                   "WHERE BillingOfficeId =(SELECT BillingOfficeId " & _
                   "FROM Engagement  WITH (NOLOCK) WHERE EngagementId = ?)"

                If msConnectionString.Length > 1 Then
                    oDbAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oDbAccess = New DBAccess()
                End If

                ' The parameter name differs from the column it filters, but binding is
                ' positional, so the single ? receives the engagement id.
                oParams.Add(New CPDBParameter("@ProjectId", DbType.Guid, New Guid(sEngagementId)))
                ' CloseConnection ties the connection's lifetime to the reader, and Using disposes
                ' the reader when the block ends, even if loading fails.
                Using oDR As IDataReader = oDbAccess.ExecuteReader(sSql, oParams, CommandType.Text,
                CommandBehavior.CloseConnection, miCommandTimeout)

                    ' Only the first row is read. If there is no row, the empty Hashtable is
                    ' returned.
                    If oDR.Read() Then
                        ' load the data into hashtable
                        Dim hWork As Hashtable = htEngDetails
                        For iLoop = 0 To oDR.FieldCount - 1
                            ' Hashtable.Add throws ArgumentException on a repeated key, so two
                            ' columns whose names are equal after upper-casing would end the load
                            ' at that point.
                            hWork.Add(oDR.GetName(iLoop).ToUpper(), oDR.GetValue(iLoop))
                        Next
                    End If
                End Using

            Catch ex As Exception
                strError = "GetEngBillingOffice --> " & ex.Message.ToString()
            Finally

                If Not oDbAccess Is Nothing Then
                    oDbAccess.ReleaseObjects()
                    oDbAccess = Nothing
                End If
                oParams = Nothing
            End Try

            Return htEngDetails

        End Function

        ' Function to get billing office id and the corresponding billing office.
        Public Function GetBillingOfficeByBOId(ByVal sBillingOfficeId As String, ByRef strError As String) As DataSet
            Dim ds As DataSet = New DataSet
            Dim oAccess As DBAccess = Nothing
            Dim oParams As New ArrayList()
            Dim sSql As String
            Dim oUtility As New Utility
            strError = String.Empty

            ' The id passes through GetCPGuid first, and an empty result maps to Guid.Empty. This
            ' parsing sits outside the Try, so a malformed id throws to the caller, while query
            ' failures further down are swallowed.
            sBillingOfficeId = DBAccess.GetCPGuid(sBillingOfficeId)
            Dim gBOId As Guid
            If (sBillingOfficeId.Length = 0) Then
                gBOId = System.Guid.Empty
            Else
                gBOId = New Guid(sBillingOfficeId)
            End If
            Try
                'get billing office id and billing office description
                If msConnectionString.Length > 1 Then
                    oAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oAccess = New DBAccess()
                End If

                ' Returns the matching office as Id and Name. The filter on BillingOfficeId has no
                ' Deleted or Active check, so inactive or deleted offices are still found.
                sSql = "SELECT BillingOfficeId AS Id, Description AS Name " & _
                       "FROM BillingOffice  WITH (NOLOCK) " & _
                       "WHERE BillingOfficeId = ?"
                oParams.Add(New CPDBParameter("@Id", DbType.Guid, gBOId))

                ds = oAccess.ExecuteDataSet(sSql, oParams, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)
            Catch
            Finally
                If Not oAccess Is Nothing Then
                    oAccess.ReleaseObjects()
                    oAccess = Nothing
                End If
                oParams = Nothing
            End Try
            Return ds

        End Function

        ' Function to get billing role id and the corresponding billing role.
        Public Function GetBillingRoleByRoleId(ByVal sBillingRoleId As String, ByRef strError As String) As DataSet
            Dim ds As DataSet = New DataSet
            Dim oAccess As DBAccess = Nothing
            Dim oParams As New ArrayList()
            Dim sSql As String
            Dim oUtility As New Utility
            strError = String.Empty

            ' As in GetBillingOfficeByBOId, the id is normalised and parsed before the Try, so a
            ' malformed value reaches the caller as an exception.
            sBillingRoleId = DBAccess.GetCPGuid(sBillingRoleId)
            Dim gBOId As Guid
            If (sBillingRoleId.Length = 0) Then
                gBOId = System.Guid.Empty
            Else
                gBOId = New Guid(sBillingRoleId)
            End If
            Try
                'get billing role id and billing role description
                If msConnectionString.Length > 1 Then
                    oAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oAccess = New DBAccess()
                End If

                ' Returns the role as Id and Name, without any Deleted filter.
                sSql = "SELECT BillingRoleId AS Id, Description  AS Name " & _
                       "FROM BillingRole  WITH (NOLOCK) " & _
                       "WHERE BillingRoleId = ?"
                oParams.Add(New CPDBParameter("@Id", DbType.Guid, gBOId))

                ds = oAccess.ExecuteDataSet(sSql, oParams, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)
            Catch
            Finally
                If Not oAccess Is Nothing Then
                    oAccess.ReleaseObjects()
                    oAccess = Nothing
                End If
                oParams = Nothing
            End Try
            Return ds

        End Function

        ' function to get billing roles.
        Public Function GetBillingRoles(ByVal sBillingOfficeId As String, ByVal sSearch As String, ByRef strError As String) As DataSet

            Dim ds As DataSet = New DataSet
            Dim oAccess As DBAccess = Nothing
            Dim oParams As New ArrayList()
            Dim sSql As String
            Dim oUtility As New Utility
            strError = String.Empty

            ' The office id is parsed outside the Try, so a bad id throws to the caller and a
            ' query failure returns an empty DataSet.
            sBillingOfficeId = DBAccess.GetCPGuid(sBillingOfficeId)

            Dim gBOId As Guid
            If (sBillingOfficeId.Length = 0) Then
                gBOId = System.Guid.Empty
            Else
                gBOId = New Guid(sBillingOfficeId)
            End If
            Try
                'get billing roles of the billing office
                If msConnectionString.Length > 1 Then
                    oAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oAccess = New DBAccess()
                End If

                ' The join with BillingOfficeRate keeps only roles that have at least one active,
                ' non-deleted rate row. DISTINCT collapses roles that have several such rows into
                ' one Id/Name pair.
                sSql = "SELECT DISTINCT BR.BillingRoleId AS Id, BR.Description  AS Name " & _
                       "FROM BillingRole BR  WITH (NOLOCK), BillingOfficeRate BO  WITH (NOLOCK) " & _
                       "WHERE  BR.BillingRoleId = BO.BillingRoleId " & _
                       "AND BR.BillingOfficeId = ? " & _
                       "And UPPER(Description) like ? ESCAPE '|' AND BR.Deleted = 0 " & _
                       "AND BO.Deleted=0 AND BO.Active=1 ORDER BY BR.Description"
                oParams.Add(New CPDBParameter("@Id", DbType.Guid, gBOId))
                oParams.Add(New CPDBParameter("@Description", DbType.String, sSearch & "%"))
                ds = oAccess.ExecuteDataSet(sSql, oParams, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)
            Catch
            Finally
                If Not oAccess Is Nothing Then
                    oAccess.ReleaseObjects()
                    oAccess = Nothing
                End If
                oParams = Nothing
            End Try
            Return ds

        End Function

        ' function to get billing roles.
        Public Function GetBillingRolesProjectTeam(ByVal sBillingOfficeId As String, ByVal sSearch As String, ByRef strError As String) As DataSet

            Dim ds As DataSet = New DataSet
            Dim oAccess As DBAccess = Nothing
            Dim oParams As New ArrayList()
            Dim sSql As String
            Dim oUtility As New Utility
            strError = String.Empty

            sBillingOfficeId = DBAccess.GetCPGuid(sBillingOfficeId)

            Dim gBOId As Guid
            If (sBillingOfficeId.Length = 0) Then
                gBOId = System.Guid.Empty
            Else
                gBOId = New Guid(sBillingOfficeId)
            End If
            Try
                'get billing roles of the billing office
                If msConnectionString.Length > 1 Then
                    oAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oAccess = New DBAccess()
                End If

                ' Unlike GetBillingRoles, this does not require a rate row, so roles without rates
                ' are included. The columns keep their own names, BillingRoleId and Description,
                ' instead of Id and Name.
                sSql = " SELECT BillingRoleId, Description FROM BillingRole  WITH (NOLOCK) " & _
                       "WHERE BillingOfficeId=? AND UPPER(Description) like ? ESCAPE '|'" & _
                       " AND Deleted=0 ORDER BY Description"

                ' Office id first, then pattern, matching the order of the two ? markers.
                oParams.Add(New CPDBParameter("@Id", DbType.Guid, gBOId))
                oParams.Add(New CPDBParameter("@Description", DbType.String, sSearch & "%"))
                ds = oAccess.ExecuteDataSet(sSql, oParams, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)

            Catch
            Finally
                If Not oAccess Is Nothing Then
                    oAccess.ReleaseObjects()
                    oAccess = Nothing
                End If
                oParams = Nothing
            End Try
            Return ds

        End Function

        ' Function to get Functions
        Public Function GetFunctions(ByRef strError As String) As DataSet

            Dim ds As DataSet = New DataSet
            Dim oAccess As DBAccess = Nothing

            Try

                ' Lists non-deleted functions by name. The query has no placeholders, so Nothing
                ' is passed as the parameter list.
                Dim sSql As String = "SELECT FunctionId, Name FROM FunctionDescription  WITH (NOLOCK) WHERE Deleted = 0 ORDER BY Name"

                If msConnectionString.Length > 1 Then
                    oAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oAccess = New DBAccess()
                End If

                ds = oAccess.ExecuteDataSet(sSql, Nothing, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)

            Catch ex As Exception
                ' Errors are reported through strError, and the DataSet stays empty unless the
                ' query returned one.
                strError = ex.Message.ToString()
            Finally
                If Not oAccess Is Nothing Then
                    oAccess.ReleaseObjects()
                    oAccess = Nothing
                End If
            End Try
            Return ds

        End Function

        ' Function to get Projected Resources of an engagement
        Public Function GetProjectedResources(ByVal sEngagementId As String, ByRef strError As String) As DataSet

            Dim ds As DataSet = New DataSet
            Dim oParams As New ArrayList()

            Try
                Dim id As Guid
                ' An empty engagement id is sent to the procedure as Guid.Empty. A malformed one
                ' throws inside the Try and is reported through strError.
                If (sEngagementId.Length = 0) Then
                    id = System.Guid.Empty
                Else
                    id = New Guid(sEngagementId)
                End If
                oParams.Add(New CPDBParameter("@EngagementId", DbType.Guid, id))
                If msConnectionString.Length > 1 Then
                    Using oAccess As DBAccess = New DBAccess(msConnectionString, msProvider)
                        ' Runs the XML_GetProjectedResources stored procedure. Its single
                        ' parameter is the engagement id.
                        ds = oAccess.ExecuteDataSet("XML_GetProjectedResources", oParams, CommandType.StoredProcedure,
                          MissingSchemaAction.Add, miCommandTimeout)
                    End Using
                Else
                    Using oAccess As DBAccess = New DBAccess()
                        ds = oAccess.ExecuteDataSet("XML_GetProjectedResources", oParams, CommandType.StoredProcedure,
                        MissingSchemaAction.Add, miCommandTimeout)
                    End Using
                End If

            Catch ex As Exception
                strError = ex.Message.ToString()
            Finally
                oParams = Nothing
            End Try
            Return ds

        End Function

        ' Function to get Tasks
        Public Function GetRelatedTasks(ByVal sProjectId As String, ByRef strError As String) As DataSet

            Dim ds As DataSet = New DataSet
            Dim oAccess As DBAccess = Nothing
            Dim oParams As New ArrayList()

            Try

                Dim id As Guid
                ' An empty project id becomes Guid.Empty, which returns the tasks, if any, stored
                ' under that id.
                If (sProjectId.Length = 0) Then
                    id = System.Guid.Empty
                Else
                    id = New Guid(sProjectId)
                End If

                If msConnectionString.Length > 1 Then
                    oAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oAccess = New DBAccess()
                End If
                ' Returns the Id and Name of each non-deleted task in the project.
                Dim sSql As String = "SELECT TaskId, Name FROM Tasks T  WITH (NOLOCK) " & _
                                     "WHERE projectid=? AND T.Deleted=0"
                oParams.Add(New CPDBParameter("@ProjectId", DbType.Guid, id))
                ds = oAccess.ExecuteDataSet(sSql, oParams, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)

            Catch ex As Exception
                strError = ex.Message.ToString()
            Finally
                If Not oAccess Is Nothing Then
                    oAccess.ReleaseObjects()
                    oAccess = Nothing
                End If
                oParams = Nothing
            End Try
            Return ds

        End Function

        ''' <summary>
        ''' Loads the first matching non-deleted task into a Hashtable keyed by upper-cased column
        ''' name. Dates are formatted as short date strings and every other value is stored as a
        ''' string.
        ''' </summary>
        Public Function GetTaskInfo(ByVal sTaskId As String, ByRef strError As String) As Hashtable

            Dim sSql As String = String.Empty
            Dim oAccess As DBAccess = Nothing
            Dim oParams As New ArrayList()
            Dim oDR As IDataReader = Nothing
            Dim gTaskId As Guid
            Dim htTasksDetails As New Hashtable
            Dim iLoop As Short

            Try

                ' A malformed task id throws inside the Try. The empty Catch below swallows it and
                ' strError is not set, so the caller receives an empty Hashtable.
                If (sTaskId.Length = 0) Then
                    gTaskId = System.Guid.Empty
                Else
                    gTaskId = New Guid(sTaskId)
                End If

                ' populate the sSql variable with the proper statement
                sSql = " SELECT	T.TaskId, T.Name AS Task, " & _
                            "T.Description AS Comments, " & _
                            "T.BillingRole AS BillingRoleId, " & _
                            "BR.Description AS BillingRole, " & _
                            "T.FunctionId, " & _
                            "F.Name AS FunctionDescription, " & _
                            "T.PlannedStart, " & _
                            "T.PlannedFinish, " & _
                            "T.PlannedHours " & _
                       "FROM 	Tasks T  WITH (NOLOCK) LEFT OUTER JOIN " & _
                            "BillingRole BR  WITH (NOLOCK) ON T.BillingRole = BR.BillingRoleId " & _
                            "LEFT OUTER JOIN FunctionDescription F  WITH (NOLOCK) ON T.FunctionId = F.FunctionId " & _
                       "WHERE	T.TaskId=? AND T.Deleted=0"

                ' setup the and execute the query
                If msConnectionString.Length > 1 Then
                    oAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oAccess = New DBAccess()
                End If
                oParams.Add(New CPDBParameter("@TaskId", DbType.Guid, gTaskId))
                oDR = oAccess.ExecuteReader(sSql, oParams, CommandType.Text,
                    CommandBehavior.CloseConnection, miCommandTimeout)

                If oDR.Read() Then
                    ' load the data into hashtable
                    Dim hWork As Hashtable = htTasksDetails
                    ' FieldCount is 10 here, so the loop also reaches ordinal 10. No Case matches
                    ' 10, so that pass adds nothing and never calls GetName.
                    For iLoop = 0 To oDR.FieldCount
                        Select Case iLoop
                            Case 0, 1, 2, 3, 4, 5, 6, 9
                                ' No processing necessary
                                hWork.Add(oDR.GetName(iLoop).ToUpper(), oDR.GetValue(iLoop).ToString())
                            ' CDate on a NULL PlannedStart or PlannedFinish throws. The Catch
                            ' swallows it, and the keys already added for ordinals 0 to 6 remain
                            ' in the returned Hashtable. ToShortDateString formats the date using
                            ' the current culture.
                            Case 7, 8
                                ' These items have to be processed and converted to short date format
                                hWork.Add(oDR.GetName(iLoop).ToUpper(), CDate(oDR.GetValue(iLoop)).ToShortDateString())
                        End Select
                    Next
                End If

            Catch ex As Exception
            Finally

                ' The reader is closed and disposed before the access object is released, whether
                ' or not the load succeeded.
                If Not oDR Is Nothing Then
                    If Not oDR.IsClosed Then
                        oDR.Close()
                    End If
                    oDR.Dispose()
                    oDR = Nothing
                End If

                If Not oAccess Is Nothing Then
                    oAccess.ReleaseObjects()
                    oAccess = Nothing
                End If

                oParams = Nothing

            End Try

            Return htTasksDetails

        End Function

        ''' <summary>
        ''' Returns the FunctionId of a billing role under the key "FUNCTIONID". The value is
        ''' returned only if that function exists in FunctionDescription and is not deleted;
        ''' otherwise the Hashtable is empty.
        ''' </summary>
        Public Function GetBillingRoleInfo(ByVal sBillingRoleId As String, ByRef strError As String) As Hashtable

            Dim sSql As String = String.Empty
            Dim oAccess As DBAccess = Nothing
            Dim oParams As New ArrayList()
            Dim oDR As IDataReader = Nothing
            Dim gBillingRoleId As Guid
            Dim htRolesDetails As New Hashtable
            Dim iLoop As Short

            Try

                ' An empty id becomes Guid.Empty. A malformed id throws, is swallowed by the empty
                ' Catch, and also yields an empty Hashtable.
                If (sBillingRoleId.Length = 0) Then
                    gBillingRoleId = System.Guid.Empty
                Else
                    gBillingRoleId = New Guid(sBillingRoleId)
                End If

                ' populate the sSql variable with the proper statement
                sSql = " SELECT	FunctionId FROM BillingRole B  WITH (NOLOCK) WHERE BillingRoleId = ? " & _
                        "AND EXISTS(SELECT TOP 1 * FROM FunctionDescription  WITH (NOLOCK) WHERE FunctionId=B.FunctionId " & _
                        "AND Deleted=0)"

                ' setup the and execute the query
                If msConnectionString.Length > 1 Then
                    oAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oAccess = New DBAccess()
                End If
                oParams.Add(New CPDBParameter("@BillingRoleId", DbType.Guid, gBillingRoleId))
                oDR = oAccess.ExecuteReader(sSql, oParams, CommandType.Text,
                    CommandBehavior.CloseConnection, miCommandTimeout)
                If oDR.Read() Then
                    ' load the data into hashtable
                    Dim hWork As Hashtable = htRolesDetails
                    For iLoop = 0 To oDR.FieldCount - 1
                        ' Values are stored through ToString, so the caller gets the GUID as text
                        ' rather than as a Guid.
                        hWork.Add(oDR.GetName(iLoop).ToUpper(), oDR.GetValue(iLoop).ToString())
                    Next
                End If

            Catch ex As Exception
            Finally

                If Not oDR Is Nothing Then
                    If Not oDR.IsClosed Then
                        oDR.Close()
                    End If
                    oDR.Dispose()
                    oDR = Nothing
                End If

                If Not oAccess Is Nothing Then
                    oAccess.ReleaseObjects()
                    oAccess = Nothing
                End If

                oParams = Nothing

            End Try

            Return htRolesDetails

        End Function

        ''' <summary>
        ''' Reads AllowTaskResourceRequest from the engagement that owns the project. It defaults to
        ''' False when the project or engagement is not found, when the query fails, or when the id
        ''' does not parse.
        ''' </summary>
        Public Function IsAllowTaskResourceRequest(ByVal sProjectId As String, ByVal strError As String) As Boolean

            Dim oDbAccess As DBAccess = Nothing
            Dim oParams As New ArrayList()
            Dim sSql As String
            Dim bGetStatus As Boolean = False
            ' strError is ByVal, so neither this reset nor the message set in the Catch reaches
            ' the caller.
            strError = String.Empty
            Try

                If msConnectionString.Length > 1 Then
                    oDbAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oDbAccess = New DBAccess()
                End If

                ' populate the sSql variable with the proper statement
                sSql = " SELECT AllowTaskResourceRequest FROM Engagement  WITH (NOLOCK) " & _
                        "WHERE EngagementId = (SELECT EngagementId FROM Project  WITH (NOLOCK) WHERE ProjectId =?)"

                oParams.Add(New CPDBParameter("@EntityID", DbType.Guid, New Guid(sProjectId)))
                Using oDataReader As IDataReader = _
                    oDbAccess.ExecuteReader(sSql, oParams, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
                    If oDataReader.Read() Then
                        ' Convert.ToBoolean on a NULL column throws InvalidCastException. The
                        ' Catch handles it, and the method returns the default False.
                        bGetStatus = Convert.ToBoolean(oDataReader.GetValue(0))
                    End If
                End Using

            Catch ex As Exception
                strError = ".IsAllowTaskResourceRequest -> " & ex.Message.ToString()
            Finally

                If Not oDbAccess Is Nothing Then
                    oDbAccess.ReleaseObjects()
                    oDbAccess = Nothing
                End If
                oParams = Nothing
            End Try

            Return bGetStatus

        End Function

#End Region

#Region " Private Methods "

        '-------------------------------------------------------------------------------
        ' FUNCTION: UpdateQualification()
        ' PURPOSE: This function saves the Qualifications
        '-------------------------------------------------------------------------------
        Private Function UpdateQualification(ByVal sResourceId As Guid,
                                            ByRef oDbAccess As DBAccess) As Long

            Dim oParams As New ArrayList()

            Try
                ' The resource id is sent as the UpdatedBy value of the Qualification_SaveAll
                ' procedure.
                oParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, sResourceId))
                oParams.Add(New CPDBParameter("@STRXML", DbType.String, PT_ProjectTeamQualificationXml))
                ' Runs on the DBAccess passed in by SaveProjectTeam, so it shares that caller's
                ' transaction and does not commit or release it.
                oDbAccess.ExecuteWithTran("Qualification_SaveAll", oParams, CommandType.StoredProcedure, miCommandTimeout)
                oParams.Clear()

            Catch ex As Exception
                Throw New Exception("Albezo.ProjectTeam.UpdateQualification -> " & ex.Message)
            Finally
                oParams = Nothing
            End Try

            ' Returns 1 whenever the procedure call completes. Failures throw, with the message
            ' prefixed by this method's name.
            Return (1)

        End Function

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Leaves the connection string empty and the timeout at 0, so every method then uses the
        ''' parameterless DBAccess.
        ''' </summary>
        Sub New()
        End Sub

        ''' <summary>
        ''' Takes the provider first and the connection string second, the reverse of the
        ''' DBAccess(connectionString, provider) calls above. The timeout string is converted with
        ''' CType, so a non-numeric value throws from the constructor.
        ''' </summary>
        Sub New(ByVal sProvider As String, ByVal sConnectionString As String, ByVal sCommandTimeout As String)
            msProvider = sProvider
            msConnectionString = sConnectionString
            miCommandTimeout = CType(sCommandTimeout, Integer)
        End Sub

#End Region

    End Class

End Namespace
