' Provides the data access behind opportunity editing: lookup and picker lists, access-filtered
' opportunity lists, record locks and fiscal-period distribution of opportunity items. Most
' methods follow one pattern: create a DBAccess, build an ArrayList of CPDBParameter values in the
' order the SQL text uses them, run one command, then call ReleaseObjects in Finally. The shared
' list and lookup methods turn any failure into Nothing, False, Guid.Empty or an empty string,
' while the fiscal-period methods rethrow wrapped exceptions. Many shared methods come in pairs:
' one uses the default DBAccess and one takes an explicit provider and connection string. Instance
' state is the connection settings read by GetDataAccess plus four dates filled by
' GetBillingOfficeDates and GetCurrentFiscalDates.
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess

Namespace Opportunity
    Public Class OpportunityHelper
        ''' <summary>
        ''' Earliest fiscal period start and latest end for a billing office, filled by
        ''' GetBillingOfficeDates. Both stay at DateTime.MinValue until that method succeeds on this
        ''' instance, so call it before reading the BillingOffice properties.
        ''' </summary>
        Private sBOStartDate As DateTime
        Private sBOEndDate As DateTime
        ''' <summary>
        ''' Start and end of the fiscal period that contains today, filled by GetCurrentFiscalDates.
        ''' When no period covers today, both are set to Now instead.
        ''' </summary>
        Private sCurrentStartDate As DateTime
        Private sCurrentEndDate As DateTime

        ''' <summary>
        ''' Connection settings read only by GetDataAccess. With the parameterless constructor the
        ''' connection string stays empty, so GetDataAccess falls back to the default DBAccess.
        ''' </summary>
        Private msProvider As String
        Private msConnectionString As String = String.Empty
        ''' <summary>
        ''' Held as Int16, so the constructor's conversion limits it to -32768 through 32767.
        ''' </summary>
        Private miCommandTimeout As Int16

        ''' <summary>
        ''' Leaves msConnectionString empty, which makes every instance method that goes through
        ''' GetDataAccess use the default DBAccess connection.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Stores an explicit provider and connection string for the three instance methods that
        ''' call GetDataAccess: GetBillingOfficeDates, GetCurrentFiscalDates and
        ''' UpdateOpportunityTmpFiscalPeriods. The other instance methods create a default DBAccess
        ''' directly and do not read these values.
        ''' </summary>
        Public Sub New(ByVal sProvider As String, ByVal sConnectionString As String, ByVal iCommandTimeout As Integer)
            msProvider = sProvider
            msConnectionString = sConnectionString
            ' CType to Short is overflow-checked, so a timeout of, for example, 40000 throws
            ' OverflowException here and the object is never built.
            miCommandTimeout = CType(iCommandTimeout, Short)
        End Sub
        ''' <summary>
        ''' Read back after GetBillingOfficeDates. A value set here directly is overwritten by the
        ''' next successful load.
        ''' </summary>
        Public Property BillingOfficeStartDate() As DateTime
            Get
                Return sBOStartDate
            End Get
            Set(ByVal Value As DateTime)
                sBOStartDate = Value
            End Set
        End Property
        Public Property BillingOfficeEndDate() As DateTime
            Get
                Return sBOEndDate
            End Get
            Set(ByVal Value As DateTime)
                sBOEndDate = Value
            End Set
        End Property

        ''' <summary>
        ''' Filled by GetCurrentFiscalDates, or set to Now when no fiscal period contains the
        ''' current date.
        ''' </summary>
        Public Property CurrentStartDate() As DateTime
            Get
                Return sCurrentStartDate
            End Get
            Set(ByVal Value As DateTime)
                sCurrentStartDate = Value
            End Set
        End Property
        Public Property CurrentEndDate() As DateTime
            Get
                Return sCurrentEndDate
            End Get
            Set(ByVal Value As DateTime)
                sCurrentEndDate = Value
            End Set
        End Property

        ''' <summary>
        ''' Runs MTS_GetAvailableToResources for one data id and type on the default connection and
        ''' returns its result set. It returns Nothing when the inputs are empty or the call fails;
        ''' the overload below differs only in taking an explicit provider and connection string.
        ''' </summary>
        Public Shared Function GetAvailableToResources(ByVal parDataId As Guid, ByVal parType As String) As DataSet

            Dim objDbResults As DataSet = Nothing
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing

            ' This check sits outside the Try, so a Nothing parType throws NullReferenceException
            ' to the caller instead of returning Nothing. An empty string or Guid.Empty returns
            ' Nothing without touching the database.
            If parDataId = Guid.Empty OrElse parType.Length = 0 Then
                Return objDbResults
            End If

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess
                Dim alParamList As New ArrayList

                With alParamList
                    ' Parameter names match the names in the EXEC text below. Keep the two in step
                    ' if the procedure's signature changes.
                    .Add(New CommonServices.DataAccess.CPDBParameter("@DataId", DbType.Guid, parDataId))
                    .Add(New CommonServices.DataAccess.CPDBParameter("@Type", DbType.String, parType))
                End With

                ' The EXEC is sent as CommandType.Text, so the argument order written in this
                ' string decides which value lands in which procedure parameter.
                ' MissingSchemaAction.Add asks for tables and columns to be created from the
                ' result.
                objDbResults = objDBAccess.ExecuteDataSet("EXEC MTS_GetAvailableToResources @DataId, @Type", _
                                                          alParamList, CommandType.Text, MissingSchemaAction.Add)

            Catch ex As Exception
                ' Any exception, including connection or procedure errors, is discarded here.
                ' Callers therefore get Nothing both for a failure and for empty input.
                objDbResults = Nothing
            Finally
                ' ReleaseObjects runs whether or not the query succeeded. The null test covers a
                ' failure inside the DBAccess constructor, where objDBAccess was never assigned.
                If objDBAccess IsNot Nothing Then
                    objDBAccess.ReleaseObjects()
                End If
                objDBAccess = Nothing
            End Try

            Return objDbResults

        End Function

        ''' <summary>
        ''' Same as the default-connection overload except that DBAccess is built from the given
        ''' strings. Note that the DBAccess constructor takes the connection string first and the
        ''' provider second.
        ''' </summary>
        Public Shared Function GetAvailableToResources(ByVal parDataId As Guid, ByVal parType As String, _
                                                ByVal parProvider As String, ByVal parConnectionString As String) As DataSet

            Dim objDbResults As DataSet = Nothing
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing

            ' As in the other overload, a Nothing parType throws before the Try is entered.
            If parDataId = Guid.Empty OrElse parType.Length = 0 Then
                Return objDbResults
            End If

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(parConnectionString, parProvider)
                Dim alParamList As New ArrayList

                With alParamList
                    .Add(New CommonServices.DataAccess.CPDBParameter("@DataId", DbType.Guid, parDataId))
                    .Add(New CommonServices.DataAccess.CPDBParameter("@Type", DbType.String, parType))
                End With

                objDbResults = objDBAccess.ExecuteDataSet("EXEC MTS_GetAvailableToResources @DataId, @Type", _
                                                          alParamList, CommandType.Text, MissingSchemaAction.Add)

            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If objDBAccess IsNot Nothing Then
                    objDBAccess.ReleaseObjects()
                End If
                objDBAccess = Nothing
            End Try

            Return objDbResults

        End Function
        ''' <summary>
        ''' Populate Customer List
        ''' </summary>
        ''' <param name="parResourceId">ResourceId</param>
        ''' <param name="parCustomerType">Customer Type</param>
        ''' <param name="parCustomerName">Customer Name</param>
        ''' <param name="parAllCustomers">All Customers</param>
        ''' <returns>Dataset</returns>
        Public Shared Function GetCustomerList(ByVal parResourceId As Guid, ByVal parCustomerType As String, ByVal parAllCustomers As Boolean, Optional ByVal parCustomerName As String = "") As DataSet

            ' Returns the MTS_PopulateCustomers result for a resource and customer type. A Nothing
            ' parCustomerType throws here, outside the Try, while Guid.Empty or an empty type
            ' returns Nothing.
            If parResourceId = Guid.Empty OrElse parCustomerType.Length = 0 Then
                Return Nothing
            End If

            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing
            Dim objDbResults As DataSet = Nothing
            Dim alParamList As ArrayList
            Dim strSQL As String

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess          'Instantiate the class
                alParamList = New ArrayList                                               'Instantiate the paramList as Array

                With alParamList
                    .Add(New CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, parResourceId))
                    .Add(New CommonServices.DataAccess.CPDBParameter("@CustomerType", DbType.String, parCustomerType))
                    .Add(New CommonServices.DataAccess.CPDBParameter("@AllCustomers", DbType.Boolean, parAllCustomers))

                    ' The name is added only for a filtered search, so this list and the EXEC text
                    ' must grow together. For example, parAllCustomers True sends three values;
                    ' False sends four, the last being parCustomerName, which is an empty string
                    ' when omitted.
                    If Not parAllCustomers Then
                        .Add(New CommonServices.DataAccess.CPDBParameter("@CustomerName", DbType.String, parCustomerName))
                    End If
                End With

                strSQL = "EXEC MTS_PopulateCustomers @ResourceId, @CustomerType, @AllCustomers"
                ' Mirrors the conditional parameter above. Adding one without the other would
                ' shift an argument or leave one unbound.
                If Not parAllCustomers Then strSQL &= ", @CustomerName"


                objDbResults = objDBAccess.ExecuteDataSet(strSQL, _
                                            alParamList, CommandType.Text, MissingSchemaAction.Add)
            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return objDbResults
        End Function
        ''' <summary>
        ''' Populate Lookup Codes
        ''' </summary>
        ''' <param name="parTable">Table Name</param>
        ''' <param name="parGlobalWorkgroupId">Global WorkgroupId</param>
        ''' <param name="parWorkgroupId">WorkgroupId</param>
        ''' <returns>Dataset</returns>
        Public Shared Function PopulateLookupCode(ByVal parTable As String, ByVal parGlobalWorkgroupId As Guid, ByVal parWorkgroupId As Guid) As DataSet

            ' The name test is case-insensitive. For any spelling of OpportunityStatus, both
            ' workgroup ids may be Guid.Empty and FindLookupCode still runs. For any other table,
            ' an empty name or either empty id returns Nothing; for example ("OpportunityType",
            ' Guid.Empty, someId) returns Nothing without a query. A Nothing parTable throws
            ' NullReferenceException here, outside the Try.
            If Not parTable.ToUpper() = "OPPORTUNITYSTATUS" Then

                If parTable.Length = 0 OrElse parGlobalWorkgroupId = Guid.Empty OrElse parWorkgroupId = Guid.Empty Then
                    Return Nothing
                End If

            End If

            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing
            Dim objDbResults As DataSet = Nothing
            Dim alParamList As ArrayList
            Dim strSQL As String

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess          'Instantiate the class
                alParamList = New ArrayList                                               'Instantiate the paramList as Array

                With alParamList
                    .Add(New CommonServices.DataAccess.CPDBParameter("@TableName", DbType.String, parTable))
                    .Add(New CommonServices.DataAccess.CPDBParameter("@GlobalWorkgroupId", DbType.Guid, parGlobalWorkgroupId))
                    .Add(New CommonServices.DataAccess.CPDBParameter("@WorkgroupId", DbType.Guid, parWorkgroupId))
                End With

                ' The table name reaches FindLookupCode as a parameter value, not as text
                ' concatenated into the SQL.
                strSQL = "EXEC FindLookupCode @TableName, @GlobalWorkgroupId, @WorkgroupId"
                objDbResults = objDBAccess.ExecuteDataSet(strSQL, _
                                            alParamList, CommandType.Text, MissingSchemaAction.Add)
            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return objDbResults
        End Function
        ''' <summary>
        ''' Explicit-connection twin of the lookup method above, with the same OpportunityStatus
        ''' exemption from the empty-id check.
        ''' </summary>
        Public Shared Function PopulateLookupCode(ByVal parTable As String, ByVal parGlobalWorkgroupId As Guid, ByVal parWorkgroupId As Guid, _
                                                  ByVal parProvider As String, ByVal parConnectionString As String) As DataSet

            If Not parTable.ToUpper() = "OPPORTUNITYSTATUS" Then

                If parTable.Length = 0 OrElse parGlobalWorkgroupId = Guid.Empty OrElse parWorkgroupId = Guid.Empty Then
                    Return Nothing
                End If

            End If

            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing
            Dim objDbResults As DataSet = Nothing
            Dim alParamList As ArrayList
            Dim strSQL As String

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(parConnectionString, parProvider)          'Instantiate the class
                alParamList = New ArrayList                                               'Instantiate the paramList as Array

                With alParamList
                    .Add(New CommonServices.DataAccess.CPDBParameter("@TableName", DbType.String, parTable))
                    .Add(New CommonServices.DataAccess.CPDBParameter("@GlobalWorkgroupId", DbType.Guid, parGlobalWorkgroupId))
                    .Add(New CommonServices.DataAccess.CPDBParameter("@WorkgroupId", DbType.Guid, parWorkgroupId))
                End With

                strSQL = "EXEC FindLookupCode @TableName, @GlobalWorkgroupId, @WorkgroupId"
                objDbResults = objDBAccess.ExecuteDataSet(strSQL, _
                                            alParamList, CommandType.Text, MissingSchemaAction.Add)
            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return objDbResults
        End Function
        ''' <summary>
        ''' Populate Currencies
        ''' </summary>
        Public Shared Function PopulateCurrency() As DataSet
            ' Returns code and description for each non-deleted currency, sorted by description.
            ' Any error gives Nothing.
            Dim objDbResults As DataSet = Nothing
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess

                'get currency descriptions
                Dim strSQL As String = "SELECT cd.Code, cd.Description " _
                        & "FROM Version v WITH (NOLOCK), Currency c WITH (NOLOCK) " _
                        & "INNER JOIN CurrencyDescription cd WITH (NOLOCK) ON c.Code = cd.Code " _
                        & "WHERE c.Deleted = 0 AND cd.Language = v.dbLanguage " _
                        & "ORDER BY cd.Description"

                ' Version appears in FROM without a join key; its dbLanguage column acts as a
                ' filter that picks which CurrencyDescription rows are returned. No parameters are
                ' passed.
                objDbResults = objDBAccess.ExecuteDataSet(strSQL, Nothing, CommandType.Text, MissingSchemaAction.Add)
            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return objDbResults
        End Function
        ''' <summary>
        ''' Explicit-connection version of PopulateCurrency with identical SQL;
        ''' GetOpportunityCurrencyList delegates to it.
        ''' </summary>
        Public Shared Function PopulateCurrency(ByVal parProvider As String, ByVal parConnectionString As String) As DataSet
            Dim objDbResults As DataSet = Nothing
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(parConnectionString, parProvider)

                'get currency descriptions
                Dim strSQL As String = "SELECT cd.Code, cd.Description " _
                        & "FROM Version v WITH (NOLOCK), Currency c WITH (NOLOCK) " _
                        & "INNER JOIN CurrencyDescription cd WITH (NOLOCK) ON c.Code = cd.Code " _
                        & "WHERE c.Deleted = 0 AND cd.Language = v.dbLanguage " _
                        & "ORDER BY cd.Description"

                objDbResults = objDBAccess.ExecuteDataSet(strSQL, Nothing, CommandType.Text, MissingSchemaAction.Add)
            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return objDbResults
        End Function

        ''' <summary>
        ''' Checks the two workgroup ids itself and then delegates to PopulateLookupCode with the
        ''' fixed table name OpportunityType. The empty-id rule there would reject the same inputs
        ''' anyway.
        ''' </summary>
        Public Shared Function GetOpportunityTypeList(ByVal parGlobalWorkgroupId As Guid, ByVal parWorkgroupId As Guid) As DataSet

            If parGlobalWorkgroupId = Guid.Empty OrElse parWorkgroupId = Guid.Empty Then
                Return Nothing
            End If

            Return PopulateLookupCode("OpportunityType", parGlobalWorkgroupId, parWorkgroupId)

        End Function

        ''' <summary>
        ''' Explicit-connection version; delegates to the five-argument PopulateLookupCode.
        ''' </summary>
        Public Shared Function GetOpportunityTypeList(ByVal parGlobalWorkgroupId As Guid, ByVal parWorkgroupId As Guid, _
                                                      ByVal parProvider As String, ByVal parConnectionString As String) As DataSet

            If parGlobalWorkgroupId = Guid.Empty OrElse parWorkgroupId = Guid.Empty Then
                Return Nothing
            End If

            Return PopulateLookupCode("OpportunityType", parGlobalWorkgroupId, parWorkgroupId, parProvider, parConnectionString)

        End Function

        ''' <summary>
        ''' Reads OpportunityStatus directly rather than through FindLookupCode. Returns code,
        ''' description and probability of non-deleted statuses, ordered by description and then by
        ''' probability.
        ''' </summary>
        Public Shared Function GetOpportunityStatusList() As DataSet
            Dim objDbResults As DataSet = Nothing
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess

                Dim strSQL As String = "SELECT Code, Description, Probability FROM OpportunityStatus WHERE Deleted = 0 Order by Description, Probability"
                objDbResults = objDBAccess.ExecuteDataSet(strSQL, Nothing, CommandType.Text, MissingSchemaAction.Add)
            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return objDbResults

        End Function

        ''' <summary>
        ''' Explicit-connection version of the status list with the same SQL.
        ''' </summary>
        Public Shared Function GetOpportunityStatusList(ByVal parProvider As String, ByVal parConnectionString As String) As DataSet
            Dim objDbResults As DataSet = Nothing
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(parConnectionString, parProvider)

                Dim strSQL As String = "SELECT Code, Description, Probability FROM OpportunityStatus WHERE Deleted = 0 Order by Description, Probability"
                objDbResults = objDBAccess.ExecuteDataSet(strSQL, Nothing, CommandType.Text, MissingSchemaAction.Add)
            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return objDbResults

        End Function

        ''' <summary>
        ''' Alias for PopulateCurrency; each overload returns exactly what the matching
        ''' PopulateCurrency overload returns.
        ''' </summary>
        Public Shared Function GetOpportunityCurrencyList() As DataSet
            Return PopulateCurrency()
        End Function

        Public Shared Function GetOpportunityCurrencyList(ByVal parProvider As String, ByVal parConnectionString As String) As DataSet
            Return PopulateCurrency(parProvider, parConnectionString)
        End Function

        ''' <summary>
        ''' Lists the opportunities needing action by parResourceId. It resolves the resource's MAO,
        ''' MDO, COP and VO features into 0/1 flags, builds a visibility subquery, joins it twice to
        ''' status reminder rules and unions the two branches. parCountOnly = 0 returns detail rows;
        ''' any other value wraps the same union in a distinct count returned in NumOpp. Guid.Empty
        ''' returns Nothing, and so does any failure, including one in the feature lookup.
        ''' </summary>
        Public Shared Function GetOpportunityRequireAction(ByVal parResourceId As Guid, ByVal parCountOnly As Int16) As DataSet

            If parResourceId = Guid.Empty Then
                Return Nothing
            End If

            Dim objDbResults As DataSet = Nothing
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing

            Dim alParamList As ArrayList
            Dim strSQL As String = String.Empty
            Dim sSQL1 As String = String.Empty
            Dim sSQL2 As String = String.Empty
            Dim sCountSQL As String = String.Empty


            ' Int16 flags rather than Boolean because they are written into the SQL as literal
            ' digits, producing tests such as 1 = 1 or 0 = 1.
            Dim bHasMAOFeature As Int16 = 0
            Dim bHasMDOFeature As Int16 = 0
            Dim bHasCOPFeature As Int16 = 0
            Dim bHasVOFeature As Int16 = 0


            Try

                ' Only the four codes requested here are tested below. Codes are compared
                ' upper-cased, so a returned value in any case sets its flag, and any other code
                ' is ignored.
                Dim alFeatures As List(Of String) = SQLDependency.FeatureCache.GetResourceFeatures(parResourceId.ToString(), "MAO,MDO,COP,VO", False)


                For Each sFeatureCode As String In alFeatures
                    Select Case sFeatureCode.ToUpper
                        Case "MAO"
                            bHasMAOFeature = 1
                        Case "MDO"
                            bHasMDOFeature = 1
                        Case "COP"
                            bHasCOPFeature = 1
                        Case "VO"
                            bHasVOFeature = 1
                    End Select
                Next

                ' The detail and count forms differ only in their outer SELECT; the same
                ' visibility text is appended to both.
                If parCountOnly = 0 Then
                    strSQL = "SELECT opp.OpportunityID, opp.Name AS Name, opp.AlternateName AS AlternateName, os.Description, opp.SalesRepId, r1.Name SalesRepName, opp.UpdatedOn, opp.UpdatedBy, r2.Name UpDatedByName FROM "
                Else
                    ' Opened here and closed by the ") Opps" suffix added at the end of the count
                    ' branch. COUNT(DISTINCT ...) counts each opportunity id once after the union.
                    sCountSQL = "SELECT COUNT(DISTINCT CAST(Opps.OpportunityId AS VARCHAR(36))) AS NumOpp FROM ( "
                    strSQL = "SELECT opp.OpportunityID FROM "
                End If

                ' Visibility rules for non-deleted opportunities, joined by OR. With MAO set, 1 =
                ' 1 opens every opportunity. MDO opens those created by current members of
                ' workgroups the resource can reach directly, through a role, or through any
                ' workgroup whose obs starts with a reachable one's obs, plus workgroups the
                ' resource belongs to. For example, a reachable obs of '01' also reaches '0105'
                ' and '010503'. Every ? is later bound to parResourceId.
                strSQL &= "( SELECT DISTINCT o.OpportunityId , o.Status, o.Name, o.AlternateName, o.SalesRepId, o.UpdatedOn, o.UpdatedBy, o.CreatedBy " _
                & "FROM Opportunity o WITH (NOLOCK) " _
                & "WHERE o.Deleted = 0 AND ( " _
                & bHasMAOFeature.ToString & " = 1 OR ( " _
                & bHasMDOFeature.ToString & " = 1 AND ( o.Createdby IN ( " _
                & "SELECT ResourceId FROM WorkgroupMember WITH (NOLOCK) WHERE WorkgroupId IN " _
                & "(SELECT WorkgroupId FROM ( " _
                & "SELECT wg.WorkgroupId, wg.Name, wg.obs, wg.SalesDashboard FROM Workgroup wg WITH (NOLOCK) " _
                & "INNER JOIN ( SELECT wg.WorkgroupId, wg.Name, wg.obs, wg.SalesDashboard " _
                & "FROM Workgroup wg  WITH (NOLOCK), WorkgroupAccessResources wa WITH (NOLOCK) " _
                & "WHERE wg.WorkgroupId = wa.WorkgroupId AND wg.Deleted = 0 AND wa.WorkgroupAccessResourceId = ? " _
                & "UNION SELECT wg.WorkgroupId, wg.Name, wg.obs, wg.SalesDashboard " _
                & "FROM Workgroup wg WITH (NOLOCK), WorkgroupAccessRoles wa WITH (NOLOCK), ResourceRole rr WITH (NOLOCK) " _
                & "WHERE wg.WorkgroupId = wa.WorkgroupId AND wa.WorkgroupAccessRoleId = rr.RoleId AND wg.Deleted = 0 AND rr.ResourceId = ?) " _
                & "pw ON wg.Deleted = 0 AND wg.obs LIKE pw.obs+'%' ) AccessibleWG " _
                & "UNION "

                ' Second part of the MDO rule. The same workgroup expansion is repeated for
                ' SalesRepId, so an opportunity whose sales rep is such a member is visible too.
                ' Only non-historical memberships count in either test.
                strSQL &= "SELECT WorkgroupId FROM WorkgroupMember WITH (NOLOCK) " _
                & "WHERE Historical = 0 AND ResourceId = ? ) AND Historical = 0 ) OR o.SalesRepId IN ( " _
                & "SELECT ResourceId FROM WorkgroupMember WITH (NOLOCK) WHERE WorkgroupId IN " _
                & "(SELECT WorkgroupId FROM (SELECT wg.WorkgroupId, wg.Name, wg.obs, wg.SalesDashboard FROM Workgroup wg WITH (NOLOCK) " _
                & "INNER JOIN (SELECT wg.WorkgroupId, wg.Name, wg.obs, wg.SalesDashboard FROM Workgroup wg WITH (NOLOCK), WorkgroupAccessResources wa WITH (NOLOCK) " _
                & "WHERE wg.WorkgroupId = wa.WorkgroupId AND wg.Deleted = 0 AND wa.WorkgroupAccessResourceId = ? UNION " _
                & "SELECT wg.WorkgroupId, wg.Name, wg.obs, wg.SalesDashboard FROM Workgroup wg WITH (NOLOCK), WorkgroupAccessRoles wa WITH (NOLOCK), ResourceRole rr WITH (NOLOCK) " _
                & "WHERE wg.WorkgroupId = wa.WorkgroupId AND wa.WorkgroupAccessRoleId = rr.RoleId AND wg.Deleted = 0 AND rr.ResourceId = ?) " _
                & "pw ON wg.Deleted = 0 AND wg.obs LIKE pw.obs+'%' ) AccessibleWG " _
                & " UNION SELECT WorkgroupId FROM WorkgroupMember WITH (NOLOCK) WHERE Historical = 0 AND ResourceId = ?  ) AND Historical = 0 ) " _
                & ") ) "

                ' SQL evaluates AND before OR, so the VO flag gates only the AvailableToAll test.
                ' Membership in OpportunityMembers, being the creator and being the sales rep
                ' match inside this group whatever the flag. The COP group matches creator or
                ' sales rep only when its flag is 1.
                strSQL &= " OR ( " & bHasVOFeature.ToString & " = 1 AND o.AvailableToAll = 1 OR " _
                & "EXISTS(SELECT om.OpportunityId FROM OpportunityMembers om WITH (NOLOCK) WHERE om.ResourceId = ? AND om.OpportunityId = o.OpportunityId) OR " _
                & "o.CreatedBy = ? OR o.SalesRepId = ? ) OR ( " & bHasCOPFeature.ToString & " = 1 AND ( o.CreatedBy = ? OR o.SalesRepId = ?) ) ) ) "


                ' First reminder branch: keeps opportunities whose status has a ReceiveReminder =
                ' 1 rule tied to a role that the resource holds in ResourceRole. The LEFT joins
                ' combined with the NOT NULL tests drop statuses without a matching rule. This
                ' text holds 12 placeholders: 11 from the visibility text plus the ResourceRole
                ' match.
                sSQL1 = strSQL & " opp LEFT OUTER JOIN OpportunityStatusRoles osr WITH (NOLOCK) " _
                & "ON osr.Status = opp.Status AND osr.ReceiveReminder = 1 " _
                & "LEFT OUTER JOIN ResourceRole rr WITH (NOLOCK) ON rr.RoleId = osr.RoleID AND rr.ResourceID = ? " _
                & "INNER JOIN Opportunity o1 WITH (NOLOCK) ON o1.OpportunityID = OPP.OpportunityID " _
                & "INNER JOIN OpportunityStatus os WITH (NOLOCK) ON os.Code = opp.Status " _
                & "INNER JOIN Resources r1 WITH (NOLOCK) ON r1.ResourceId = o1.SalesRepId " _
                & "INNER JOIN Resources r2 WITH (NOLOCK) ON r2.ResourceId = o1.UpdatedBy " _
                & "WHERE NOT (osr.Status IS NULL) AND NOT (rr.ResourceId IS NULL) AND osr.ReceiveReminder = 1 "

                ' Second reminder branch: ReceiveReminder = 2 rules point at
                ' OpportunitySystemRoles. Each of the three fixed role ids is paired with its own
                ' test on the resource: creator, sales rep, or a row in OpportunitySalesTeam. This
                ' text holds 14 placeholders: 11 from the visibility text plus these three.
                sSQL2 = strSQL & " opp LEFT OUTER JOIN OpportunityStatusRoles osr WITH (NOLOCK) ON osr.Status = OPP.Status " _
                & "AND osr.ReceiveReminder = 2 LEFT OUTER JOIN OpportunitySystemRoles rr WITH (NOLOCK) ON rr.RoleId=osr.RoleID " _
                & "INNER JOIN Opportunity o1 WITH (NOLOCK) ON o1.OpportunityID = OPP.OpportunityID " _
                & "INNER JOIN OpportunityStatus os WITH (NOLOCK) ON os.Code = OPP.Status " _
                & "INNER JOIN Resources r1 WITH (NOLOCK) ON r1.ResourceId = o1.SalesRepId " _
                & "INNER JOIN Resources r2 WITH (NOLOCK) ON r2.ResourceId = o1.UpdatedBy " _
                & "WHERE NOT (osr.Status IS NULL) AND NOT (rr.RoleId IS NULL) " _
                & "AND osr.ReceiveReminder = 2 AND ( " _
                & "( rr.RoleId = '{E9105776-5329-453B-BD0D-007E93F9CBA1}' AND Opp.CreatedBy = ? ) OR " _
                & "( rr.RoleId = '{82C782B4-9C65-4518-8D70-CBF1B6C10371}' AND Opp.SalesRepId = ? ) OR " _
                & "( rr.RoleId = '{15AC7FBF-BA5B-43BC-8D5E-FB1FD71983B7}' AND EXISTS " _
                & "(SELECT ost.OpportunityId FROM OpportunitySalesTeam ost WITH (NOLOCK) " _
                & "WHERE ost.ResourceId = ? AND ost.OpportunityId = Opp.OpportunityId) ) ) "

                ' UNION removes duplicates between the branches. The GROUP BY written after the
                ' second branch belongs to that branch, and ORDER BY sorts the combined result by
                ' Name and AlternateName.
                If parCountOnly = 0 Then
                    strSQL = sSQL1 & " UNION " & sSQL2
                    strSQL &= "GROUP BY opp.OpportunityID, OPP.Status, opp.Name, opp.AlternateName, os.Description, " _
                    & "opp.SalesRepId, r1.Name, opp.UpdatedOn, opp.UpdatedBy, r2.Name ORDER BY Name, AlternateName"
                Else
                    ' The count form places both branches inside the derived table Opps opened by
                    ' sCountSQL, so NumOpp counts distinct ids across both reminder branches.
                    strSQL = sCountSQL & sSQL1 & " UNION " & sSQL2
                    strSQL &= "GROUP BY opp.OpportunityID, opp.Status, opp.Name, opp.AlternateName, os.Description, " _
                    & "opp.SalesRepId, r1.Name, opp.UpdatedOn, opp.UpdatedBy, r2.Name ) Opps"
                End If


                ' The final text holds exactly 26 positional placeholders: 12 in the first branch
                ' and 14 in the second, with none in the count prefix. Every one takes the same
                ' parResourceId, so their order does not matter, but adding or removing a ?
                ' anywhere above requires changing this count. The names P0 to P25 do not appear
                ' in the SQL.
                alParamList = New ArrayList(26)
                With alParamList
                    Dim i As Int16
                    For i = 0 To 25
                        .Add(New CommonServices.DataAccess.CPDBParameter("P" & i.ToString, DbType.Guid, parResourceId))
                    Next
                End With

                ' DBAccess is created only after the feature lookup and string building have
                ' succeeded.
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess

                objDbResults = objDBAccess.ExecuteDataSet(strSQL, _
                                            alParamList, CommandType.Text, MissingSchemaAction.Add)

            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return objDbResults
        End Function

        ''' <summary>
        ''' Returns the WorkgroupId of a current (Historical = 0) membership of the resource. An
        ''' empty id or any error gives Guid.Empty.
        ''' </summary>
        Public Shared Function GetWorkgroupId(ByVal parResourceId As Guid) As Guid
            If parResourceId = Guid.Empty Then
                Return Guid.Empty
            End If

            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing
            Dim objDbResult As Guid = Guid.Empty

            Try
                objDBAccess = New albezo.commonservices.dataaccess.DBAccess

                Dim strSQL As String
                Dim alParams As New ArrayList
                alParams.Add(New CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, parResourceId))
                strSQL = "SELECT WorkgroupId FROM WorkGroupMember WITH (NOLOCK) WHERE ResourceID = @ResourceId AND Historical = 0"

                Dim objResult As Object
                ' The query has no ORDER BY, so when a resource has several current memberships,
                ' this code does not fix which workgroup comes back.
                objResult = objDBAccess.ExecuteScalar(strSQL, alParams, CommandType.Text)

                ' A Nothing result makes ToString throw, and text that is not a Guid makes the
                ' constructor throw. In both cases the catch returns Guid.Empty.
                objDbResult = New Guid(objResult.ToString)

            Catch ex As Exception
                objDbResult = Guid.Empty
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return objDbResult
        End Function

        ''' <summary>
        ''' Reads the customer's AllowEngagement flag. There is no Guid.Empty guard, so an empty id
        ''' still runs the query.
        ''' </summary>
        Public Shared Function CheckCustomerAllowEngagement(ByVal parCustomerId As Guid) As Boolean
            Dim bRetVal As Boolean = False
            Dim objDBAccess As DBAccess = Nothing

            Try
                objDBAccess = New DBAccess

                Dim strSQL As String
                Dim alParams As New ArrayList
                alParams.Add(New CommonServices.DataAccess.CPDBParameter("@CustomerId", DbType.Guid, parCustomerId))
                strSQL = "SELECT AllowEngagement FROM Customer WITH (NOLOCK) WHERE CustomerId = @CustomerId"

                Dim objResult As Object
                objResult = objDBAccess.ExecuteScalar(strSQL, alParams, CommandType.Text)

                ' Convert.ToBoolean maps Nothing to False and throws on DBNull, which the catch
                ' also turns into False. A missing customer, a null flag and a database error
                ' therefore all read as not allowed.
                bRetVal = Convert.ToBoolean(objResult)

            Catch ex As Exception
                bRetVal = False
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return bRetVal
        End Function

        ''' <summary>
        ''' Calls GetResourceInformation and copies the first row into a Hashtable keyed by column
        ''' name. An empty id returns an empty table, never Nothing.
        ''' </summary>
        Public Shared Function GetResourceInformation(ByVal parResourceId As Guid) As Hashtable
            Dim hsTable As New Hashtable

            If parResourceId = Guid.Empty Then
                Return hsTable
            End If

            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing
            Dim alParamList As ArrayList
            Dim rdDataReader As IDataReader = Nothing

            Try
                objDBAccess = New albezo.commonservices.dataaccess.DBAccess

                alParamList = New ArrayList
                alParamList.Add(New CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, parResourceId))

                Dim strSQL As String
                strSQL = "EXEC GetResourceInformation @ResourceId"
                ' CloseConnection ties the connection's lifetime to the reader, which is disposed
                ' in Finally.
                rdDataReader = objDBAccess.ExecuteReader(strSQL, alParamList, CommandType.Text, CommandBehavior.CloseConnection)

                ' Only the first row is read; any later rows are ignored. With no rows, the table
                ' stays empty.
                If rdDataReader.Read Then
                    Dim i As Integer
                    For i = 0 To rdDataReader.FieldCount - 1
                        ' Hashtable.Add throws on a repeated key, so a result with two columns of
                        ' the same name sends control to the catch, and the method returns an
                        ' empty table.
                        hsTable.Add(rdDataReader.GetName(i), rdDataReader.GetValue(i))
                    Next
                End If
            Catch ex As Exception
                ' Clearing rather than returning Nothing keeps the rule that callers always get a
                ' Hashtable. Any values copied before the failure are discarded.
                hsTable.Clear()
            Finally
                ' The reader is disposed before ReleaseObjects runs.
                If Not rdDataReader Is Nothing Then
                    rdDataReader.Dispose()
                    rdDataReader = Nothing
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return hsTable
        End Function

        ''' <summary>
        ''' Retrieving the list of contacts for an opportunity.
        ''' </summary>
        ''' <param name="parOpportunityId">Opportunity Id</param>
        ''' <returns>Dataset</returns>
        Public Shared Function GetContactsList(ByVal parOpportunityId As Guid) As DataSet
            Dim objDbResults As DataSet = Nothing
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess

                Dim alOppId As New ArrayList
                alOppId.Add(New CommonServices.DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, parOpportunityId))
                ' Contacts of the customer attached to the opportunity. The opportunity is joined
                ' to its customer and then to that customer's non-deleted contacts. DISTINCT
                ' removes repeated contact rows, and the results are sorted by contact name.
                Dim strSQL As String = " SELECT DISTINCT CO.ContactId, CO.Name AS COName  " _
                    & "FROM Opportunity O  WITH (NOLOCK) INNER JOIN Customer C  WITH (NOLOCK) ON O.CustomerId = C.CustomerId " _
                    & "INNER JOIN Contact CO  WITH (NOLOCK) On C.CustomerId = CO.CustomerId AND CO.Deleted = 0 WHERE O.OpportunityId = @OpportunityId ORDER BY COName "

                objDbResults = objDBAccess.ExecuteDataSet(strSQL, alOppId, CommandType.Text, MissingSchemaAction.Add)
            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return objDbResults
        End Function

        ''' <summary>
        ''' Retrieving the list of contacts.
        ''' </summary>
        ''' <param name="parResourceId">ResourceId</param>
        ''' <param name="parCustomerId">Customer Id</param>
        ''' <returns>Dataset</returns>
        Public Shared Function GetContactsList(ByVal parResourceId As Guid, ByVal parCustomerId As Guid) As DataSet
            Dim objDbResults As DataSet = Nothing
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess

                Dim alCustId As New ArrayList
                With alCustId
                    .Add(New CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, parResourceId))
                    .Add(New CommonServices.DataAccess.CPDBParameter("@CustomerId", DbType.Guid, parCustomerId))
                End With

                Dim strSQL As String
                ' Contacts for a customer as seen by a resource, through MTS_PopulateContacts.
                ' Unlike some methods here, there is no guard on empty ids before the call.
                strSQL = "EXEC MTS_PopulateContacts @ResourceId, @CustomerId"

                objDbResults = objDBAccess.ExecuteDataSet(strSQL, alCustId, CommandType.Text, MissingSchemaAction.Add)
            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return objDbResults
        End Function
        ''' <summary>
        ''' Retrieving the list of contacts.
        ''' </summary>
        ''' <param name="parResourceId">ResourceId</param>
        ''' <param name="parCustomerId">Customer Id</param>
        ''' <returns>Dataset</returns>
        Public Shared Function GetContactsList(ByVal parResourceId As Guid, ByVal parCustomerId As Guid, _
                                               ByVal parProvider As String, ByVal parConnectionString As String) As DataSet
            Dim objDbResults As DataSet = Nothing
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing

            Try
                ' Same call as the overload above, over an explicit connection.
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(parConnectionString, parProvider)

                Dim alCustId As New ArrayList
                With alCustId
                    .Add(New CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, parResourceId))
                    .Add(New CommonServices.DataAccess.CPDBParameter("@CustomerId", DbType.Guid, parCustomerId))
                End With

                Dim strSQL As String
                strSQL = "EXEC MTS_PopulateContacts @ResourceId, @CustomerId"

                objDbResults = objDBAccess.ExecuteDataSet(strSQL, alCustId, CommandType.Text, MissingSchemaAction.Add)
            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return objDbResults
        End Function

        ''' <summary>
        ''' Retrieving the list of opportunity sources.
        ''' </summary>
        ''' <param name="parCampaignId">Campaign Id</param>
        ''' <returns>Dataset</returns>
        Public Shared Function GetSourcesList(ByVal parCampaignId As Guid, ByRef strError As String) As DataSet
            Dim objDbResults As DataSet = Nothing
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess

                Dim alCampaignId As New ArrayList
                alCampaignId.Add(New CommonServices.DataAccess.CPDBParameter("@CampaignId", DbType.Guid, parCampaignId))
                ' Returns every non-deleted campaign plus the campaign given by parCampaignId even
                ' if it is deleted, so an already chosen campaign stays listed. UNION drops the
                ' duplicate when that campaign is also non-deleted. Both halves require a matching
                ' CampaignCategory row, and the single ? takes the only parameter.
                Dim strSQL As String = "SELECT C.CampaignId, C.Name as Name " _
                                        & "FROM Campaign C  WITH (NOLOCK), " _
                                        & " CampaignCategory CC  WITH (NOLOCK) " _
                                        & "WHERE C.CampaignCategoryid = CC.CampaignCategoryid " _
                                        & " And C.Deleted = 0 " _
                                        & "UNION " _
                                        & "SELECT C.CampaignId, C.Name as Name FROM Campaign C  WITH (NOLOCK), " _
                                        & " CampaignCategory CC  WITH (NOLOCK) " _
                                        & "WHERE C.CampaignCategoryid = CC.CampaignCategoryid " _
                                        & "AND C.CampaignId=? ORDER BY  Name"

                objDbResults = objDBAccess.ExecuteDataSet(strSQL, alCampaignId, CommandType.Text, MissingSchemaAction.Add)
            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return objDbResults
        End Function

        ''' <summary>
        ''' Explicit-connection version of the sources list with identical SQL.
        ''' </summary>
        Public Shared Function GetSourcesList(ByVal parCampaignId As Guid, ByRef strError As String, _
                                                         ByVal parProvider As String, ByVal parConnectionString As String) As DataSet
            Dim objDbResults As DataSet = Nothing
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(parConnectionString, parProvider)

                Dim alCampaignId As New ArrayList
                alCampaignId.Add(New CommonServices.DataAccess.CPDBParameter("@CampaignId", DbType.Guid, parCampaignId))
                Dim strSQL As String = "SELECT C.CampaignId, C.Name as Name " _
                                        & "FROM Campaign C  WITH (NOLOCK), " _
                                        & " CampaignCategory CC  WITH (NOLOCK) " _
                                        & "WHERE C.CampaignCategoryid = CC.CampaignCategoryid " _
                                        & " And C.Deleted = 0 " _
                                        & "UNION " _
                                        & "SELECT C.CampaignId, C.Name as Name FROM Campaign C  WITH (NOLOCK), " _
                                        & " CampaignCategory CC  WITH (NOLOCK) " _
                                        & "WHERE C.CampaignCategoryid = CC.CampaignCategoryid " _
                                        & "AND C.CampaignId=? ORDER BY  Name"

                objDbResults = objDBAccess.ExecuteDataSet(strSQL, alCampaignId, CommandType.Text, MissingSchemaAction.Add)
            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return objDbResults
        End Function
        ''' <summary>
        ''' Retrieving the list of requests.
        ''' </summary>
        ''' <param name="sCriteria">Request Number</param>
        ''' <returns>Dataset</returns>
        Public Shared Function GetRequestsList(ByRef strError As String, ByVal sCriteria As String) As DataSet
            Dim objDbResults As DataSet = Nothing
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing



            Dim sCriteriaTxt As String

            sCriteriaTxt = String.Empty

            Dim alRequestList As ArrayList

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess

                ' Nothing and an empty string are treated alike. Both leave sCriteriaTxt empty,
                ' which drops the LIKE filter and sends no parameter.
                If Not sCriteria Is Nothing AndAlso sCriteria.Length > 0 Then
                    sCriteriaTxt = sCriteria
                End If

                alRequestList = New ArrayList

                If sCriteriaTxt.Length > 0 Then
                    alRequestList.Add(New CommonServices.DataAccess.CPDBParameter("@Criteria", DbType.String, sCriteriaTxt))
                End If


                Dim strSQL As String
                ' UNION ALL joins requests initiated by a resource with requests initiated by a
                ' contact; both halves exclude status 'pen'. With criteria, each half adds a
                ' prefix match on RequestNum. For example, criteria R10 matches R100 and R1099 but
                ' not XR10.
                strSQL = "SELECT r.requestid,r.requestNum FROM Request r WITH (NOLOCK),resources re WITH (NOLOCK)  " & _
                               "where re.resourceid = r.initiator and r.RequestStatus <> 'pen'" & IIf(sCriteriaTxt.Length > 0, " AND r.RequestNum LIKE @Criteria + '%'", String.Empty) & _
                               " Union all" & _
                               " select r.requestid, r.requestNum FROM Request r WITH (NOLOCK),contact c WITH (NOLOCK) " & _
                               " where c.contactid = r.initiator and r.RequestStatus <> 'pen'" & IIf(sCriteriaTxt.Length > 0, " AND r.RequestNum LIKE @Criteria + '%'", String.Empty) & _
                               " order by requestNum"

                ' The parameter list is passed only when the SQL text references @Criteria.
                If sCriteriaTxt.Length > 0 Then
                    objDbResults = objDBAccess.ExecuteDataSet(strSQL, alRequestList, CommandType.Text, MissingSchemaAction.Add)
                Else
                    objDbResults = objDBAccess.ExecuteDataSet(strSQL, Nothing, CommandType.Text, MissingSchemaAction.Add)
                End If

            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return objDbResults
        End Function
        ''' <summary>
        ''' Explicit-connection version of GetRequestsList with the same criteria handling and SQL.
        ''' </summary>
        Public Shared Function GetRequestsList(ByRef strError As String, ByVal sCriteria As String, ByVal parProvider As String, ByVal parConnectionString As String) As DataSet
            Dim objDbResults As DataSet = Nothing
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing
            Dim sCriteriaTxt As String
            sCriteriaTxt = String.Empty

            Dim alRequestList As ArrayList

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(parConnectionString, parProvider)

                If Not sCriteria Is Nothing AndAlso sCriteria.Length > 0 Then
                    sCriteriaTxt = sCriteria
                End If

                alRequestList = New ArrayList

                If sCriteriaTxt.Length > 0 Then
                    alRequestList.Add(New CommonServices.DataAccess.CPDBParameter("@Criteria", DbType.String, sCriteriaTxt))
                End If
                Dim strSQL As String
                strSQL = "SELECT r.requestid,r.requestNum FROM Request r WITH (NOLOCK),resources re WITH (NOLOCK)  " & _
                               "where re.resourceid = r.initiator and r.RequestStatus <> 'pen'" & IIf(sCriteriaTxt.Length > 0, " AND r.RequestNum LIKE @Criteria + '%'", String.Empty) & _
                               " Union all" & _
                               " select r.requestid, r.requestNum FROM Request r WITH (NOLOCK),contact c WITH (NOLOCK) " & _
                               " where c.contactid = r.initiator and r.RequestStatus <> 'pen'" & IIf(sCriteriaTxt.Length > 0, " AND r.RequestNum LIKE @Criteria + '%'", String.Empty) & _
                               " order by requestNum"

                If sCriteriaTxt.Length > 0 Then
                    objDbResults = objDBAccess.ExecuteDataSet(strSQL, alRequestList, CommandType.Text, MissingSchemaAction.Add)
                Else
                    objDbResults = objDBAccess.ExecuteDataSet(strSQL, Nothing, CommandType.Text, MissingSchemaAction.Add)
                End If
            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return objDbResults
        End Function


        ''' <summary>
        ''' Retrieving the list of billing offices.
        ''' </summary>
        ''' <param name="parResourceId">ResourceId</param>
        ''' <param name="parSalesRepId">Sales Rep</param>
        ''' <param name="parCurrencyId">Currency</param>
        ''' <param name="sSearch">Search criteria</param>
        ''' <returns>Dataset</returns>
        Public Shared Function GetBillingOfficeList(ByVal parResourceId As Guid, _
                                                    ByVal parSalesRepId As String, ByVal parCurrencyId As String, _
                                                    ByVal sSearch As String) As DataSet

            ' Returns active, non-deleted billing offices with at least one non-deleted rate row,
            ' whose description starts with sSearch and that F_AccessCheckBillingOffice allows for
            ' parResourceId. Optional currency and sales rep filters narrow the list further.
            ' Guid.Empty returns Nothing before any query runs.
            If parResourceId = Guid.Empty Then
                Return Nothing
            End If

            Dim objDbResults As DataSet = Nothing
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess
                Dim alParamList As New ArrayList

                ' The ? marks are positional, so parameters must be added in the order their marks
                ' appear. That is why each optional filter appends its SQL and its parameter
                ' together.
                Dim strSQL As String = "SELECT DISTINCT bo.BillingOfficeId, bo.Description, bo.CostRateToUse " _
                        & " FROM BillingOffice bo WITH (NOLOCK), BillingOfficeRate br WITH (NOLOCK) " _
                        & " WHERE bo.BillingOfficeId = br.BillingOfficeId " _
                        & " AND Description LIKE ? " _
                        & " AND bo.Deleted = 0x0 AND br.Deleted = 0x0 AND bo.Active = 0x1 " _
                        & " AND dbo.F_AccessCheckBillingOffice(?, bo.BillingOfficeId, 0) = 0x1 "

                ' VB's & treats Nothing as an empty string, so a Nothing or empty sSearch becomes
                ' "%" and matches every description, while "Ab" becomes "Ab%".
                alParamList.Add(New CommonServices.DataAccess.CPDBParameter("@Description", _
                                    DbType.String, sSearch & "%"))
                alParamList.Add(New CommonServices.DataAccess.CPDBParameter("@UserId", DbType.Guid, parResourceId))

                ' A Nothing parCurrencyId or parSalesRepId throws here inside the Try, so the
                ' method returns Nothing instead of skipping the filter. Pass an empty string to
                ' skip it.
                If parCurrencyId.Length > 0 Then
                    strSQL &= " AND br.BillingCurrency = ? "
                    alParamList.Add(New CommonServices.DataAccess.CPDBParameter("@Currency", _
                                                         DbType.String, parCurrencyId))
                End If

                ' Runs the same access function again for the sales rep, so an office must be
                ' allowed for both the caller and the rep. parSalesRepId must be Guid text;
                ' anything else throws, and the method returns Nothing.
                If parSalesRepId.Length > 0 Then
                    strSQL &= " AND dbo.F_AccessCheckBillingOffice(?, bo.BillingOfficeId, 0) = 0x1 "
                    alParamList.Add(New CommonServices.DataAccess.CPDBParameter("@ResourceId", _
                                        DbType.Guid, New Guid(parSalesRepId)))
                End If

                strSQL &= " ORDER BY Description"

                objDbResults = objDBAccess.ExecuteDataSet(strSQL, alParamList, _
                                                          CommandType.Text, MissingSchemaAction.Add)
            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return objDbResults
        End Function
        ''' <summary>
        ''' Retrieving the list of billing offices.
        ''' </summary>
        ''' <param name="parResourceId">ResourceId</param>
        ''' <param name="parSalesRepId">Sales Rep</param>
        ''' <param name="parCurrencyId">Currency</param>
        ''' <param name="sSearch">Search criteria</param>
        ''' <returns>Dataset</returns>
        Public Shared Function GetBillingOfficeList(ByVal parResourceId As Guid, _
                                                    ByVal parSalesRepId As String, ByVal parCurrencyId As String, _
                                                    ByVal sSearch As String, ByVal parProvider As String, ByVal parConnectionString As String) As DataSet

            ' Explicit-connection version with the same rule that ? marks and parameters stay in
            ' the same order.
            If parResourceId = Guid.Empty Then
                Return Nothing
            End If

            Dim objDbResults As DataSet = Nothing
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(parConnectionString, parProvider)

                Dim alParamList As New ArrayList

                Dim strSQL As String = "SELECT DISTINCT bo.BillingOfficeId, bo.Description, bo.CostRateToUse " _
                        & " FROM BillingOffice bo WITH (NOLOCK), BillingOfficeRate br WITH (NOLOCK) " _
                        & " WHERE bo.BillingOfficeId = br.BillingOfficeId " _
                        & " AND Description LIKE ? " _
                        & " AND bo.Deleted = 0x0 AND br.Deleted = 0x0 AND bo.Active = 0x1 " _
                        & " AND dbo.F_AccessCheckBillingOffice(?, bo.BillingOfficeId, 0) = 0x1 "

                alParamList.Add(New CommonServices.DataAccess.CPDBParameter("@Description", _
                                    DbType.String, sSearch & "%"))
                alParamList.Add(New CommonServices.DataAccess.CPDBParameter("@UserId", DbType.Guid, parResourceId))

                If parCurrencyId.Length > 0 Then
                    strSQL &= " AND br.BillingCurrency = ? "
                    alParamList.Add(New CommonServices.DataAccess.CPDBParameter("@Currency", _
                                                         DbType.String, parCurrencyId))
                End If

                If parSalesRepId.Length > 0 Then
                    strSQL &= " AND dbo.F_AccessCheckBillingOffice(?, bo.BillingOfficeId, 0) = 0x1 "
                    alParamList.Add(New CommonServices.DataAccess.CPDBParameter("@ResourceId", _
                                        DbType.Guid, New Guid(parSalesRepId)))
                End If

                strSQL &= " ORDER BY Description"

                objDbResults = objDBAccess.ExecuteDataSet(strSQL, alParamList, _
                                                          CommandType.Text, MissingSchemaAction.Add)
            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return objDbResults
        End Function

        ''' <summary>
        ''' Non-deleted request priorities sorted by description; any error gives Nothing.
        ''' </summary>
        Public Shared Function GetOppReqPriorityList() As DataSet
            Dim objDbResults As DataSet = Nothing
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess          'Instantiate the class

                Dim strSQL As String = "SELECT Code, Description FROM RequestPriority WHERE Deleted=0 ORDER BY Description"

                objDbResults = objDBAccess.ExecuteDataSet(strSQL, Nothing, CommandType.Text, MissingSchemaAction.Add)

            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return objDbResults
        End Function


        ''' <summary>
        ''' Explicit-connection version of the priority list.
        ''' </summary>
        Public Shared Function GetOppReqPriorityList(ByVal parProvider As String, ByVal parConnectionString As String) As DataSet
            Dim objDbResults As DataSet = Nothing
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(parConnectionString, parProvider)          'Instantiate the class

                Dim strSQL As String = "SELECT Code, Description FROM RequestPriority WHERE Deleted=0 ORDER BY Description"

                objDbResults = objDBAccess.ExecuteDataSet(strSQL, Nothing, CommandType.Text, MissingSchemaAction.Add)

            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return objDbResults
        End Function

        ''' <summary>
        ''' Populate Billing Type Only if Employees or Non Labor Resources are set up for Day Based T &amp; M Rate Tables
        ''' </summary>
        ''' <param name="parBillingOfficeId">Billing Office</param>
        ''' <returns>Dataset</returns>
        Public Shared Function GetBillingTypeList(ByVal parBillingOfficeId As Guid) As DataSet
            ' Chooses which billing types to offer. With a billing office id, it first counts
            ' DailyRateSetup rows for that office. A count of zero removes the day-based codes D
            ' and MD and leaves H, MH and F. With Guid.Empty no count runs and all five codes are
            ' listed. For example, an office with 3 setup rows gets five codes and one with 0 rows
            ' gets three.
            Dim objRes As DataSet = Nothing
            Dim objResChk As DataSet = Nothing
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing
            Dim params As ArrayList
            Dim strSQL As String = String.Empty
            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess

                'to check if employees are set up for day based rate table for selected billing office, 
                'get the count from DailyRateSetup
                params = New ArrayList
                ' strSQL starts as String.Empty, so appending yields only the COUNT query. It is
                ' overwritten before the second query.
                If parBillingOfficeId <> Guid.Empty Then
                    strSQL &= " SELECT COUNT(*) FROM DailyRateSetup WHERE BillingOfficeId=@BO"
                    params.Add(New CommonServices.DataAccess.CPDBParameter("@BO", DbType.Guid, parBillingOfficeId))
                    objResChk = objDBAccess.ExecuteDataSet(strSQL, params, CommandType.Text, MissingSchemaAction.Add)
                End If

                strSQL = "SELECT Code, Description FROM BillingType"
                Dim strWhere As String = " WHERE UPPER(Code) IN ('D', 'H', 'MD', 'MH', 'F') AND Deleted=0x0 "

                ' Rows(0)(0) = 0 is compared late-bound against the boxed count. If the count
                ' query fails, the catch makes the whole method return Nothing rather than falling
                ' back to all five codes.
                If Not objResChk Is Nothing AndAlso objResChk.Tables(0).Rows.Count > 0 AndAlso objResChk.Tables(0).Rows(0)(0) = 0 Then
                    strWhere = " WHERE UPPER(Code) IN ('H', 'MH', 'F') AND Deleted=0x0 "
                End If
                strSQL &= strWhere

                objRes = objDBAccess.ExecuteDataSet(strSQL, Nothing, CommandType.Text, MissingSchemaAction.Add)
            Catch ex As Exception
                objRes = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return objRes
        End Function
        ''' <summary>
        ''' Populate Billing Type Only if Employees or Non Labor Resources are set up for Day Based T &amp; M Rate Tables
        ''' </summary>
        ''' <param name="parBillingOfficeId">Billing Office</param>
        ''' <returns>Dataset</returns>
        Public Shared Function GetBillingTypeList(ByVal parBillingOfficeId As Guid, ByVal parProvider As String, ByVal parConnectionString As String) As DataSet
            ' Explicit-connection version. Here too, an office with zero DailyRateSetup rows loses
            ' the D and MD codes.
            Dim objRes As DataSet = Nothing
            Dim objResChk As DataSet = Nothing
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing
            Dim params As ArrayList
            Dim strSQL As String

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(parConnectionString, parProvider)

                'to check if employees are set up for day based rate table for selected billing office, 
                'get the count from DailyRateSetup
                params = New ArrayList
                If parBillingOfficeId <> Guid.Empty Then
                    strSQL = "SELECT COUNT(*) FROM DailyRateSetup WHERE BillingOfficeId=@BO"
                    params.Add(New CommonServices.DataAccess.CPDBParameter("@BO", DbType.Guid, parBillingOfficeId))
                    objResChk = objDBAccess.ExecuteDataSet(strSQL, params, CommandType.Text, MissingSchemaAction.Add)
                End If

                strSQL = "SELECT Code, Description FROM BillingType"
                Dim strWhere As String = " WHERE UPPER(Code) IN ('D', 'H', 'MD', 'MH', 'F') AND Deleted=0x0 "

                If Not objResChk Is Nothing AndAlso objResChk.Tables(0).Rows.Count > 0 AndAlso objResChk.Tables(0).Rows(0)(0) = 0 Then
                    strWhere = " WHERE UPPER(Code) IN ('H', 'MH', 'F') AND Deleted=0x0"
                End If
                strSQL &= strWhere

                objRes = objDBAccess.ExecuteDataSet(strSQL, Nothing, CommandType.Text, MissingSchemaAction.Add)
            Catch ex As Exception
                objRes = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return objRes
        End Function

        ''' <summary>
        ''' Retrieving the list of fiscal period billing offices.
        ''' </summary>
        ''' <param name="sSearch">Search criteria</param>
        ''' <returns>Dataset</returns>
        Public Shared Function GetFPBillingOfficeList(ByVal sSearch As String) As DataSet
            Dim objDbResults As DataSet = Nothing
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess
                Dim strSQL As String
                Dim alParamList As New ArrayList

                ' Offers only billing offices whose non-deleted fiscal years form one unbroken
                ' span. Each year counts as round(hours from StartDate to EndDate plus 23h59m,
                ' divided by 24) days; a 365-day year gives 8759 hours, which rounds to 365.
                ' HasGap is 0 when the sum of these equals the same count taken from the earliest
                ' start to the latest end. Two back-to-back 365-day years sum to 730 and span 730,
                ' so the office is kept. A 10-day break makes the span 740 and excludes it.
                strSQL = "Select BO.BillingOfficeId, BO.Description From " _
                & " BillingOffice BO  WITH (NOLOCK) INNER JOIN FiscalYear FY  WITH (NOLOCK) " _
                & " ON BO.BillingOfficeID = FY.BillingOfficeID AND  FY.Deleted = 0 AND BO.Deleted = 0 " _
                & "INNER JOIN FiscalPeriod FP  WITH (NOLOCK) " _
                & " ON FY.FiscalYearID = FP.FiscalYearID AND FP.Deleted = 0 " _
                & "INNER JOIN (select billingofficeid, case when sum(round(cast(datediff(hh, StartDate, dateadd(mi,59, dateadd(hh, 23,EndDate))) as float)/24,0)) = round(cast(datediff(hh, min(StartDate), dateadd(mi,59, dateadd(hh, 23,max(EndDate)))) as float)/24,0) then 0 else 1 end as HasGap from fiscalyear where deleted=0 group by billingofficeid) t on BO.BillingOfficeId=t.BillingOfficeId and t.HasGap=0 " _
                & " WHERE " _
                & " BO.Description LIKE ? " _
       & " GROUP BY BO.BillingOfficeId, BO.Description Order By " _
       & "BO.Description"
                ' The inner join to FiscalPeriod also requires at least one non-deleted period.
                ' GROUP BY collapses the row-per-period join into one row per office, and sSearch
                ' works as a description prefix.
                alParamList.Add(New CommonServices.DataAccess.CPDBParameter("@Description", _
                                DbType.String, sSearch & "%"))

                objDbResults = objDBAccess.ExecuteDataSet(strSQL, alParamList, _
                                                          CommandType.Text, MissingSchemaAction.Add)
            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return objDbResults
        End Function

        ''' <summary>
        ''' Retrieving the list of fiscal period billing offices.
        ''' </summary>
        ''' <param name="sSearch">Search criteria</param>
        ''' <returns>Dataset</returns>
        Public Shared Function GetFPBillingOfficeList(ByVal sSearch As String, ByVal parProvider As String, ByVal parConnectionString As String) As DataSet
            Dim objDbResults As DataSet = Nothing
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(parConnectionString, parProvider)
                Dim strSQL As String
                Dim alParamList As New ArrayList

                ' Explicit-connection version with the same gap test and prefix search.
                strSQL = "Select BO.BillingOfficeId, BO.Description From " _
                & " BillingOffice BO  WITH (NOLOCK) INNER JOIN FiscalYear FY  WITH (NOLOCK) " _
                & " ON BO.BillingOfficeID = FY.BillingOfficeID AND  FY.Deleted = 0 AND BO.Deleted = 0 " _
                & "INNER JOIN FiscalPeriod FP  WITH (NOLOCK) " _
                & " ON FY.FiscalYearID = FP.FiscalYearID AND FP.Deleted = 0 " _
                & "INNER JOIN (select billingofficeid, case when sum(round(cast(datediff(hh, StartDate, dateadd(mi,59, dateadd(hh, 23,EndDate))) as float)/24,0)) = round(cast(datediff(hh, min(StartDate), dateadd(mi,59, dateadd(hh, 23,max(EndDate)))) as float)/24,0) then 0 else 1 end as HasGap from fiscalyear where deleted=0 group by billingofficeid) t on BO.BillingOfficeId=t.BillingOfficeId and t.HasGap=0 " _
                & " WHERE " _
                & " BO.Description LIKE ? " _
       & " GROUP BY BO.BillingOfficeId, BO.Description Order By " _
       & "BO.Description"
                alParamList.Add(New CommonServices.DataAccess.CPDBParameter("@Description", _
                                DbType.String, sSearch & "%"))

                objDbResults = objDBAccess.ExecuteDataSet(strSQL, alParamList, _
                                                          CommandType.Text, MissingSchemaAction.Add)
            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return objDbResults
        End Function

        ''' <summary>
        ''' Returns a product's name through a scalar query. The inner join means a product without
        ''' a matching ProductCategory row yields no name, and any error gives String.Empty.
        ''' </summary>
        Public Shared Function GetProductName(ByVal parProductId As Guid) As String
            Dim strResult As String = String.Empty
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess

                Dim alParamList As New ArrayList
                Dim Sql As String

                Sql = " SELECT p.ProductName FROM Product p INNER JOIN ProductCategory pc ON (p.ProductCategoryId = pc.ProductCategoryId) WHERE ProductId = @prod"
                alParamList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@prod", DbType.Guid, parProductId))

                'Execute the ExecuteScalar method to return a single value from the database.
                strResult = CType(objDBAccess.ExecuteScalar(Sql, alParamList, CommandType.Text), String)

            Catch ex As Exception
                strResult = String.Empty
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
            Return strResult
        End Function
        ''' <summary>
        ''' Maps an empty string to DBNull.Value for use as a database parameter and returns any
        ''' other string unchanged. There is no Try, so a Nothing argument throws
        ''' NullReferenceException to the caller.
        ''' </summary>
        Public Shared Function EmptyStrToNull(ByVal parString As String) As Object
            If parString.Length = 0 Then
                Return System.DBNull.Value
            Else
                Return parString
            End If
        End Function


        ''' <summary>
        ''' True when any service of the opportunity has a row in RecordLock, whoever holds it; the
        ''' query does not compare CreatedBy. Guid.Empty and any error both give False, the same as
        ''' no lock.
        ''' </summary>
        Public Shared Function CheckOppServicesLockFromOther(ByVal OpportunityId As Guid) As Boolean
            Dim bRetVal As Boolean = False
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing

            If OpportunityId = Guid.Empty Then
                Return bRetVal
            End If
            Try

                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess
                Dim Sql As String
                Dim alParamList As New ArrayList

                ' IF EXISTS ... SELECT 1 ELSE SELECT 0 always produces one scalar, so
                ' Convert.ToBoolean receives 1 or 0.
                Sql = "IF EXISTS(SELECT top 1 RecordId FROM RecordLock with(nolock) WHERE RecordId IN (SELECT ServicesId FROM OpportunityServices with(nolock) WHERE OpportunityId=@OpportunityId)) SELECT 1 ELSE SELECT 0 "
                alParamList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, OpportunityId))

                bRetVal = Convert.ToBoolean(objDBAccess.ExecuteScalar(Sql, alParamList, CommandType.Text))

            Catch ex As Exception
                bRetVal = False
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return bRetVal
        End Function

        ''' <summary>
        ''' Calls LockRecord and returns its result set for the caller to inspect; this method does
        ''' not decide whether the lock was granted. An empty or Nothing type (VB compares Nothing
        ''' equal to String.Empty), an empty record id or an empty creator returns Nothing without a
        ''' call. Any error also returns Nothing, and parDescription is not checked. Release the
        ''' lock with ReleaseLock using the same type, id and creator.
        ''' </summary>
        Public Shared Function AquireLock(ByVal parRecordType As String, ByVal parRecordId As Guid, ByVal parDescription As String, ByVal parCreatedBy As Guid) As DataSet
            Dim dsRes As DataSet = Nothing

            If parRecordType = String.Empty OrElse parRecordId = Guid.Empty OrElse parCreatedBy = Guid.Empty Then
                Return dsRes
            End If

            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing
            Try

                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess
                Dim Sql As String
                Dim alParamList As New ArrayList

                ' Sent as text, so the argument order in this EXEC string must match LockRecord's
                ' parameter order.
                Sql = "EXEC LockRecord @RecordType, @RecordId, @Desc, @CreatedBy"
                With alParamList
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@RecordType", DbType.String, parRecordType))
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@RecordId", DbType.Guid, parRecordId))
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Desc", DbType.String, parDescription))
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@CreatedBy", DbType.Guid, parCreatedBy))
                End With
                dsRes = objDBAccess.ExecuteDataSet(Sql, alParamList, CommandType.Text, MissingSchemaAction.Add)

            Catch ex As Exception
                dsRes = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If

            End Try

            Return dsRes
        End Function

        ''' <summary>
        ''' Same as AquireLock but calls LockRecordWithLockedFrom with an extra lockedFrom text that
        ''' defaults to an empty string. The four-argument ReleaseLock filters on LockedFrom when
        ''' removing such locks.
        ''' </summary>
        Public Shared Function AquireLockWithLockedFrom(ByVal parRecordType As String, ByVal parRecordId As Guid, ByVal parDescription As String, ByVal parCreatedBy As Guid, Optional ByVal lockedFrom As String = "") As DataSet
            Dim dsRes As DataSet = Nothing

            If parRecordType = String.Empty OrElse parRecordId = Guid.Empty OrElse parCreatedBy = Guid.Empty Then
                Return dsRes
            End If

            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing
            Try

                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess
                Dim Sql As String
                Dim alParamList As New ArrayList

                ' The five arguments are positional in this EXEC text; @lockedFrom goes last.
                Sql = "EXEC LockRecordWithLockedFrom @RecordType, @RecordId, @Desc, @CreatedBy, @lockedFrom"
                With alParamList
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@RecordType", DbType.String, parRecordType))
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@RecordId", DbType.Guid, parRecordId))
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Desc", DbType.String, parDescription))
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@CreatedBy", DbType.Guid, parCreatedBy))
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@lockedFrom", DbType.String, lockedFrom))
                End With

                dsRes = objDBAccess.ExecuteDataSet(Sql, alParamList, CommandType.Text, MissingSchemaAction.Add)

            Catch ex As Exception
                dsRes = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If

            End Try
            Return dsRes
        End Function

        ''' <summary>
        ''' Deletes the lock rows for this record, type and creator; locks held by other creators
        ''' remain. Invalid input exits silently and any error is swallowed, so callers get no
        ''' signal either way.
        ''' </summary>
        Public Shared Sub ReleaseLock(ByVal parRecordType As String, ByVal parRecordId As Guid, ByVal parCreatedBy As Guid)

            If parRecordType = String.Empty OrElse parRecordId = Guid.Empty OrElse parCreatedBy = Guid.Empty Then
                Exit Sub
            End If

            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing
            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess
                Dim Sql As String
                Dim alParamList As New ArrayList

                ' The column is upper-cased but the parameter is sent as given. Pass parRecordType
                ' in upper case so that the match also holds under a case-sensitive collation.
                Sql = "DELETE FROM RecordLock WHERE RecordId = @RecordId AND UPPER(RecordType) = @RecordType AND RecordType IS NOT NULL AND CreatedBy = @CreatedBy"
                With alParamList
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@RecordType", DbType.String, parRecordType))
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@RecordId", DbType.Guid, parRecordId))
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@CreatedBy", DbType.Guid, parCreatedBy))
                End With
                objDBAccess.ExecuteNonQuery(Sql, alParamList, CommandType.Text)

            Catch ex As Exception
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

        End Sub
        ''' <summary>
        ''' Variant that also filters on LockedFrom. An empty sLockedFrom deletes only rows whose
        ''' LockedFrom is null; any other value deletes only rows with exactly that value. In VB,
        ''' Nothing = "" is True, so Nothing behaves like an empty string here.
        ''' </summary>
        Public Shared Sub ReleaseLock(ByVal parRecordType As String, ByVal parRecordId As Guid, ByVal parCreatedBy As Guid, ByVal sLockedFrom As String)

            If parRecordType = String.Empty OrElse parRecordId = Guid.Empty OrElse parCreatedBy = Guid.Empty Then
                Exit Sub
            End If

            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing
            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess
                Dim Sql As String
                Dim alParamList As New ArrayList

                If sLockedFrom = "" Then
                    Sql = "DELETE FROM RecordLock WHERE RecordId = @RecordId AND UPPER(RecordType) = @RecordType AND RecordType IS NOT NULL AND CreatedBy = @CreatedBy And LockedFrom is null"
                Else
                    Sql = "DELETE FROM RecordLock WHERE RecordId = @RecordId AND UPPER(RecordType) = @RecordType AND RecordType IS NOT NULL AND CreatedBy = @CreatedBy And LockedFrom=@LockedFrom"
                End If
                With alParamList
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@RecordType", DbType.String, parRecordType))
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@RecordId", DbType.Guid, parRecordId))
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@CreatedBy", DbType.Guid, parCreatedBy))
                    ' Added only when the chosen SQL names @LockedFrom, keeping the list and the
                    ' text in step.
                    If sLockedFrom <> "" Then
                        .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@LockedFrom", DbType.String, sLockedFrom))
                    End If
                End With
                objDBAccess.ExecuteNonQuery(Sql, alParamList, CommandType.Text)

            Catch ex As Exception
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

        End Sub


        ''' <summary>
        ''' Returns preferred resources from PreferredResourceByResId, filtered by license kinds
        ''' parsed from parResourceType and by parFeatureCode, which is empty by default. Guid.Empty
        ''' returns Nothing before any work.
        ''' </summary>
        Public Shared Function GetPreferredResourceList(ByVal parResourceId As Guid, ByVal parResourceType As String, Optional ByVal parFeatureCode As String = "") As DataSet
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing
            Dim alTempParamList As ArrayList = Nothing
            Dim strResult As DataSet = Nothing
            Dim strTempSQL As String
            Dim arrArrayList() As String
            Dim bEnterprise As Boolean = False
            Dim bNonLicensed As Boolean = False
            Dim bMyAlbezo As Boolean = False

            If parResourceId = Guid.Empty Then
                Return Nothing
            End If

            Try

                ' An empty parResourceType selects all three license kinds. Otherwise the codes
                ' are split on ";" and matched case-insensitively, and unknown codes are ignored.
                ' For example, "e;M" sets Enterprise and MyAlbezo and leaves NonLicensed False.
                ' "E; N" misses N because of the space. A string of only unknown codes leaves all
                ' three False. A Nothing parResourceType throws inside the Try and returns
                ' Nothing.
                If parResourceType.Length = 0 Then
                    bEnterprise = True
                    bNonLicensed = True
                    bMyAlbezo = True
                Else
                    arrArrayList = parResourceType.Split(";".ToCharArray)

                    For i As Integer = 0 To arrArrayList.Length - 1
                        Select Case arrArrayList(i).ToUpper
                            Case "E"
                                bEnterprise = True
                            Case "N"
                                bNonLicensed = True
                            Case "M"
                                bMyAlbezo = True
                        End Select
                    Next
                End If

                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess

                alTempParamList = New ArrayList
                With alTempParamList
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, parResourceId))
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@EnterpriseLicense", DbType.Boolean, bEnterprise))
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@NonLicense", DbType.Boolean, bNonLicensed))
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@MyAlbezoLicense", DbType.Boolean, bMyAlbezo))
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@FeatureCode", DbType.String, parFeatureCode))
                End With

                ' Sent as text, so the order of the five arguments here must match the procedure's
                ' parameter order.
                strTempSQL = "EXEC PreferredResourceByResId @ResourceId, @EnterpriseLicense, @NonLicense, @MyAlbezoLicense, @FeatureCode"

                strResult = objDBAccess.ExecuteDataSet(strTempSQL, alTempParamList, CommandType.Text, MissingSchemaAction.Add)

            Catch ex As Exception
                strResult = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return strResult
        End Function

        ''' <summary>
        ''' Explicit-connection version. It parses parResourceType exactly like the overload above,
        ''' including the rule that an empty string selects all three license kinds.
        ''' </summary>
        Public Shared Function GetPreferredResourceList(ByVal parResourceId As Guid, ByVal parResourceType As String, _
                                                        ByVal parProvider As String, ByVal parConnectionString As String, Optional ByVal parFeatureCode As String = "") As DataSet
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing
            Dim alTempParamList As ArrayList = Nothing
            Dim strResult As DataSet = Nothing
            Dim strTempSQL As String
            Dim arrArrayList() As String
            Dim bEnterprise As Boolean = False
            Dim bNonLicensed As Boolean = False
            Dim bMyAlbezo As Boolean = False

            If parResourceId = Guid.Empty Then
                Return Nothing
            End If

            Try

                If parResourceType.Length = 0 Then
                    bEnterprise = True
                    bNonLicensed = True
                    bMyAlbezo = True
                Else
                    arrArrayList = parResourceType.Split(";".ToCharArray)

                    For i As Integer = 0 To arrArrayList.Length - 1
                        Select Case arrArrayList(i).ToUpper
                            Case "E"
                                bEnterprise = True
                            Case "N"
                                bNonLicensed = True
                            Case "M"
                                bMyAlbezo = True
                        End Select
                    Next
                End If


                ' DBAccess is created only after parsing, inside the Try, so a bad connection
                ' string also ends in Nothing.
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(parConnectionString, parProvider)

                alTempParamList = New ArrayList
                With alTempParamList
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, parResourceId))
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@EnterpriseLicense", DbType.Boolean, bEnterprise))
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@NonLicense", DbType.Boolean, bNonLicensed))
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@MyAlbezoLicense", DbType.Boolean, bMyAlbezo))
                    .Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@FeatureCode", DbType.String, parFeatureCode))
                End With

                strTempSQL = "EXEC PreferredResourceByResId @ResourceId, @EnterpriseLicense, @NonLicense, @MyAlbezoLicense, @FeatureCode"

                strResult = objDBAccess.ExecuteDataSet(strTempSQL, alTempParamList, CommandType.Text, MissingSchemaAction.Add)

            Catch ex As Exception
                strResult = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return strResult
        End Function

        ''' <summary>
        ''' Populate Opportunity Fiscal Periods
        ''' </summary>
        ''' <param name="sOpportunityId">Opportunity Id</param>
        ''' <param name="sFPBillingOfficeId">Billing Office Id</param>
        ''' <param name="sResourceId">ResourceId</param>
        ''' <returns>Dataset</returns>
        Public Function GetOpportunityFiscalPeriods(ByVal sOpportunityId As String, _
            ByVal sFPBillingOfficeId As String, ByVal sResourceId As String, _
            ByVal bAllFiscalPeriods As Boolean) As DataSet

            ' Reads rows from the table-valued function FT_Opp_GetFiscalPeriods for an
            ' opportunity, billing office and resource, passing bAllFiscalPeriods through. Unlike
            ' the shared list methods, failures are rethrown with the method name prefixed, and
            ' string ids that are not Guids fail in the Guid constructor and are reported the same
            ' way. This method uses the default DBAccess, not the instance's connection settings.
            Dim objDBAccess As New DBAccess
            Dim alParamList As New ArrayList
            Dim strSql As String = String.Empty

            Try
                strSql = "SELECT * FROM dbo.FT_Opp_GetFiscalPeriods(?, ?, ?, ?)"

                alParamList.Add(New CPDBParameter("@OpportunityId", DbType.Guid, New Guid(sOpportunityId)))
                alParamList.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, New Guid(sFPBillingOfficeId)))
                alParamList.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))
                alParamList.Add(New CPDBParameter("@AllFiscalPeriods", DbType.Boolean, bAllFiscalPeriods))

                ' Returning from inside the Try still runs Finally, so ReleaseObjects is called
                ' after the data set has been filled.
                Return objDBAccess.ExecuteDataSet(strSql, alParamList, CommandType.Text, MissingSchemaAction.Add)

            Catch oEx As Exception
                ' The original exception is kept as InnerException, and only its message is copied
                ' into the new text.
                Throw New Exception("GetOpportunityFiscalPeriods() -- " & oEx.Message, oEx)
            Finally
                If (Not objDBAccess Is Nothing) Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
                alParamList = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Populate the Start and End Dates based on the Fiscal Periods
        ''' </summary>
        ''' <param name="sBillingOfficeId"></param>
        ''' <param name="strError"></param>
        ''' <returns>Boolean</returns>
        Public Function GetBillingOfficeDates(ByVal sBillingOfficeId As String, _
                                         ByRef strError As String) As Boolean
            ' Sets BillingOfficeStartDate and BillingOfficeEndDate from the office's non-deleted
            ' fiscal periods. Returns True on success; on failure it returns False and puts the
            ' full exception text in strError rather than throwing.
            Dim strSql As String = String.Empty
            Dim objDataReader As IDataReader = Nothing
            Dim objDBAccess As DBAccess = Nothing
            Dim alParamList As New ArrayList

            Try
                ' MIN and MAX without GROUP BY always return one row. When the office has no
                ' non-deleted periods, both values are NULL, GetDateTime fails, and the method
                ' returns False.
                strSql = "SELECT Min(StartDate) AS StartDate, Max(EndDate) AS EndDate " _
                & "FROM FiscalPeriod WITH (NOLOCK) WHERE BillingOfficeId = ? AND Deleted = 0"

                ' GetDataAccess uses the connection string given to the constructor, when one was
                ' given.
                objDBAccess = GetDataAccess()

                ' Text that is not a Guid throws here and is reported through strError.
                alParamList.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, New Guid(sBillingOfficeId)))
                objDataReader = objDBAccess.ExecuteReader(strSql, alParamList, CommandType.Text, CommandBehavior.CloseConnection)

                If objDataReader.Read Then
                    Me.BillingOfficeStartDate = objDataReader.GetDateTime(0)
                    Me.BillingOfficeEndDate = objDataReader.GetDateTime(1)
                End If
                Return True
            Catch ex As Exception
                strError = ex.ToString
                Return False
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
                alParamList = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Populate the Current Start and End Dates
        ''' </summary>
        ''' <param name="sBillingOfficeId"></param>
        ''' <param name="strError"></param>
        ''' <returns>Boolean</returns>
        Public Function GetCurrentFiscalDates(ByVal sBillingOfficeId As String, _
                                         ByRef strError As String) As Boolean
            Dim strSql As String = String.Empty
            Dim objDataReader As IDataReader = Nothing
            ' GetDataAccess is called here, outside the Try, so a failure while creating the
            ' DBAccess propagates as an exception instead of returning False.
            Dim objDBAccess As DBAccess = GetDataAccess()
            Dim alParamList As New ArrayList

            Try
                ' Both bounds are compared with dbo.F_DropTime(GetDate()), so the period whose
                ' StartDate and EndDate enclose that value is chosen. There is no ORDER BY, so if
                ' periods overlap on that day, whichever row the reader returns first is used.
                strSql = "SELECT StartDate, EndDate FROM FiscalPeriod WITH (NOLOCK) " _
                                & "WHERE BillingOfficeId = ? " _
                                & "AND Deleted = 0 " _
                                & " AND StartDate<=dbo.F_DropTime(GetDate())" _
                                & " AND EndDate>=dbo.F_DropTime(GetDate())"

                alParamList.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, New Guid(sBillingOfficeId)))
                objDataReader = objDBAccess.ExecuteReader(strSql, alParamList, CommandType.Text, CommandBehavior.CloseConnection)

                If objDataReader.Read Then
                    Me.CurrentStartDate = objDataReader.GetDateTime(0)
                    Me.CurrentEndDate = objDataReader.GetDateTime(1)
                Else

                    ' Fallback when no period contains the current date: both dates become the
                    ' local Now, including the time of day, and the method still returns True.
                    Me.CurrentStartDate = Now
                    Me.CurrentEndDate = Now
                End If
                Return True
            Catch ex As Exception
                strError = ex.ToString
                Return False
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
                alParamList = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns ServerSettings.RD_DefaultBillingOffice together with that office's description.
        ''' If the setting matches no billing office, the join yields no rows. Errors are rethrown
        ''' wrapped, and the default DBAccess is used.
        ''' </summary>
        Public Function GetRD_DefaultBillingOffice() As DataSet

            Dim ds As New DataSet
            Dim strSql As String = String.Empty
            Dim objDBAccess As New DBAccess

            Try
                strSql = "select s.RD_DefaultBillingOffice, bo.Description from ServerSettings s with(nolock), BillingOffice bo with(nolock) where(bo.BillingOfficeId = s.RD_DefaultBillingOffice)"

                ds = objDBAccess.ExecuteDataSet(strSql, Nothing, CommandType.Text, MissingSchemaAction.Add)

            Catch ex As Exception
                Throw New Exception("GetRD_DefaultBillingOffice() -- " & ex.Message, ex)
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return ds

        End Function

        ''' <summary>
        ''' Populate opportunity tmp fiscal period tables for multi-selection of billing offices
        ''' </summary>
        ''' <param name="sOpportunityId"></param>
        ''' <param name="sFPBillingOfficeId"></param>
        ''' <param name="sResourceId"></param>
        ''' <returns>Hashtable</returns>
        Public Shared Function PopulateOpportunityTmpFiscalPeriods _
                (ByVal sOpportunityId As String, ByVal sFPBillingOfficeId As String, _
                 ByVal sResourceId As String) As Hashtable

            ' Runs Opp_InsertTmpFiscalPeriods for the opportunity, billing office and resource and
            ' returns the Hashtable from ExecuteSPWithOutputValue holding the output values.
            ' Failures, including Guid text that does not parse, are rethrown with the method name
            ' prefixed.
            Dim objDBAccess As New DBAccess
            Dim alParamList As New ArrayList
            Dim ht As Hashtable = Nothing

            Try
                alParamList.Add(New CPDBParameter("@OpportunityId", DbType.Guid, New Guid(sOpportunityId)))
                alParamList.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, New Guid(sFPBillingOfficeId)))
                alParamList.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))

                ' The output parameters start at 0. Callers read results from the returned
                ' Hashtable by parameter name, as DeleteServicesFixedFees does with
                ' "@ServicesLocked", so renaming one here breaks those reads.
                alParamList.Add(New CPDBParameter("@ServicesCount", DbType.Int32, 0, ParameterDirection.Output))
                alParamList.Add(New CPDBParameter("@FixedFeesCount", DbType.Int32, 0, ParameterDirection.Output))
                alParamList.Add(New CPDBParameter("@ProductsCount", DbType.Int32, 0, ParameterDirection.Output))
                alParamList.Add(New CPDBParameter("@ExpensesCount", DbType.Int32, 0, ParameterDirection.Output))
                alParamList.Add(New CPDBParameter("@PastFPValueExist", DbType.Int16, 0, ParameterDirection.Output))

                'Run the Stored Procedure "Opp_InsertTmpFiscalPeriods"
                ht = objDBAccess.ExecuteSPWithOutputValue("Opp_InsertTmpFiscalPeriods", alParamList, CommandType.StoredProcedure, 0)

                ' Returning inside the Try still runs Finally, so ReleaseObjects follows the
                ' procedure call.
                Return ht
            Catch oEx As Exception
                Throw New Exception("PopulateOpportunityTmpFiscalPeriods() -- " & oEx.Message, oEx)
            Finally

                If (Not objDBAccess Is Nothing) Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
                alParamList = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Populate opportunity tmp fiscal period tables for multi-selection of billing offices
        ''' </summary>
        ''' <param name="sOpportunityId"></param>
        ''' <param name="sFPBillingOfficeId"></param>
        ''' <param name="sResourceId"></param>
        ''' <returns>Hashtable</returns>
        Public Shared Function PopulateOpportunityTmpFiscalPeriods _
                (ByVal sOpportunityId As String, ByVal sFPBillingOfficeId As String, _
                 ByVal sResourceId As String, ByVal parProvider As String, ByVal parConnectionString As String) As Hashtable

            ' Explicit-connection version. Here DBAccess is created inside the Try, so a bad
            ' connection string is reported through the wrapped exception as well.
            Dim objDBAccess As DBAccess = Nothing
            Dim alParamList As New ArrayList
            Dim ht As Hashtable = Nothing

            Try
                objDBAccess = New DBAccess(parConnectionString, parProvider)

                alParamList.Add(New CPDBParameter("@OpportunityId", DbType.Guid, New Guid(sOpportunityId)))
                alParamList.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, New Guid(sFPBillingOfficeId)))
                alParamList.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))

                alParamList.Add(New CPDBParameter("@ServicesCount", DbType.Int32, 0, ParameterDirection.Output))
                alParamList.Add(New CPDBParameter("@FixedFeesCount", DbType.Int32, 0, ParameterDirection.Output))
                alParamList.Add(New CPDBParameter("@ProductsCount", DbType.Int32, 0, ParameterDirection.Output))
                alParamList.Add(New CPDBParameter("@ExpensesCount", DbType.Int32, 0, ParameterDirection.Output))
                alParamList.Add(New CPDBParameter("@PastFPValueExist", DbType.Int16, 0, ParameterDirection.Output))

                'Run the Stored Procedure "Opp_InsertTmpFiscalPeriods"
                ht = objDBAccess.ExecuteSPWithOutputValue("Opp_InsertTmpFiscalPeriods", alParamList, CommandType.StoredProcedure, 0)

                Return ht
            Catch oEx As Exception
                Throw New Exception("PopulateOpportunityTmpFiscalPeriods() -- " & oEx.Message, oEx)
            Finally
                If (Not objDBAccess Is Nothing) Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
                alParamList = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Check if the opportunity is distributed.
        ''' </summary>
        ''' <param name="sOpportunityId">Opportunity Id</param>
        ''' <returns>Boolean</returns>
        Public Shared Function AllItemsAreDistributed(ByVal sOpportunityId As String) As Boolean

            Dim strSql As String = String.Empty
            Dim objDataReader As IDataReader = Nothing
            Dim objDBAccess As New DBAccess
            Dim alParamList As New ArrayList

            Try
                ' Decides whether the opportunity's items are covered by fiscal periods. First it
                ' checks whether any row exists in any of the four item tables; if none does,
                ' there is nothing to distribute and the result is True. If at least one exists,
                ' the result is True only when OpportunityFiscalPeriods has a row for the
                ' opportunity. For example, an opportunity with two services and no fiscal period
                ' rows returns False.
                strSql = "SELECT TOP 1 1 FROM OpportunityDetails WITH (NOLOCK) " _
                                & "WHERE OpportunityId = ? " _
                                & "UNION " _
                                & "SELECT TOP 1 1 FROM OpportunityExpenses WITH (NOLOCK) " _
                                & "WHERE OpportunityId = ? " _
                                & "UNION " _
                                & "SELECT TOP 1 1 FROM OpportunityFixedFees WITH (NOLOCK) " _
                                & "WHERE OpportunityId = ? " _
                                & "UNION " _
                                & "SELECT TOP 1 1 FROM OpportunityServices WITH (NOLOCK) " _
                                & "WHERE OpportunityId = ?"

                ' Four parameters carry the same id because each positional ? needs its own value.
                alParamList.Add(New CPDBParameter("@OpportunityId1", DbType.Guid, New Guid(sOpportunityId)))
                alParamList.Add(New CPDBParameter("@OpportunityId2", DbType.Guid, New Guid(sOpportunityId)))
                alParamList.Add(New CPDBParameter("@OpportunityId3", DbType.Guid, New Guid(sOpportunityId)))
                alParamList.Add(New CPDBParameter("@OpportunityId4", DbType.Guid, New Guid(sOpportunityId)))

                objDataReader = objDBAccess.ExecuteReader(strSql, _
                                                        alParamList, _
                                                        CommandType.Text, _
                                                        CommandBehavior.CloseConnection)

                If objDataReader.Read Then
                    ' The first reader is closed before the same DBAccess runs the second query.
                    objDataReader.Close()

                    ' Cleared so that the second query, which has a single ?, receives exactly one
                    ' parameter.
                    alParamList.Clear()

                    strSql = "SELECT TOP 1 1 FROM OpportunityFiscalPeriods WITH (NOLOCK) " _
                    & "WHERE OpportunityId = ?"
                    alParamList.Add(New CPDBParameter("@OpportunityId", DbType.Guid, New Guid(sOpportunityId)))

                    objDataReader = objDBAccess.ExecuteReader(strSql, alParamList, CommandType.Text, CommandBehavior.CloseConnection)

                    If objDataReader.Read Then
                        Return True
                    Else
                        Return False
                    End If
                Else

                    ' No items in any of the four tables counts as fully distributed.
                    Return True

                End If
            Catch oEx As Exception
                Throw New Exception("AllItemsAreDistributed() -- " & oEx.Message, oEx)
            Finally
                If (Not objDBAccess Is Nothing) Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
                alParamList = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Distribute all items
        ''' </summary>
        ''' <param name="sOpportunityId">Opportunity Id</param>
        ''' <param name="sFPBillingOfficeId">Fiscal Period Billing Office Id</param>
        ''' <param name="sResourceId">ResourceId</param>
        ''' <param name="sBillingType">Billing Type</param>
        Public Sub DistributeAllItems(ByVal sOpportunityId As String, _
                                        ByVal sFPBillingOfficeId As String, _
                                        ByVal sResourceId As String, _
                                        ByVal sBillingType As String)

            ' Runs Opp_AutoDistributeAllItems for the opportunity, billing office, resource and
            ' billing type. Nothing is returned, and failures are rethrown wrapped. This method
            ' uses the default DBAccess.
            Dim objDBAccess As New DBAccess
            Dim alParamList As New ArrayList

            Try
                alParamList.Add(New CPDBParameter("@OpportunityId", DbType.Guid, New Guid(sOpportunityId)))
                alParamList.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, New Guid(sFPBillingOfficeId)))
                alParamList.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))
                ' sBillingType is passed through unchecked; the other three ids must be Guid text
                ' or the Guid constructor throws.
                alParamList.Add(New CPDBParameter("@BillingType", DbType.String, sBillingType))

                'Run the Stored Procedure "Opp_AutoDistributeAllItems"
                objDBAccess.ExecuteNonQuery("Opp_AutoDistributeAllItems", alParamList, _
                                                CommandType.StoredProcedure)

            Catch oEx As Exception
                Throw New Exception("DistributeAllItems() -- " & oEx.Message, oEx)
            Finally
                If (Not objDBAccess Is Nothing) Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
                alParamList = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Update opportunity tmp fiscal period tables when changing the billing office
        ''' </summary>
        ''' <param name="sOpportunityId">Opportunity Id</param>
        ''' <param name="sFPBillingOfficeId">Fiscal Period Billing Office Id</param>
        ''' <param name="sResourceId">ResourceId</param>
        Public Sub UpdateOpportunityTmpFiscalPeriods(ByVal sOpportunityId As String, _
                                         ByVal sFPBillingOfficeId As String, ByVal sResourceId As String)

            Dim objDBAccess As DBAccess = Nothing
            Dim alParamList As New ArrayList

            Try
                ' Uses GetDataAccess, so unlike the other stored-procedure callers in this class
                ' it honours the connection settings given to the constructor.
                objDBAccess = GetDataAccess()

                alParamList.Add(New CPDBParameter("@OpportunityId", DbType.Guid, New Guid(sOpportunityId)))

                ' An empty billing office id is sent as DBNull rather than parsed. A Nothing id
                ' throws on Length and is rethrown wrapped.
                If sFPBillingOfficeId.Length > 0 Then
                    alParamList.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, New Guid(sFPBillingOfficeId)))
                Else
                    alParamList.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, DBNull.Value))
                End If

                alParamList.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))

                'Run the Stored Procedure "Opp_OnFPBillingOfficeChange"
                objDBAccess.ExecuteNonQuery("Opp_OnFPBillingOfficeChange", alParamList, _
                                                CommandType.StoredProcedure)
            Catch oEx As Exception
                Throw New Exception("UpdateOpportunityTmpFiscalPeriods() -- " & oEx.Message, oEx)
            Finally
                If (Not objDBAccess Is Nothing) Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
                alParamList = Nothing
            End Try
        End Sub

        Public Function DeleteServicesFixedFees(ByVal sOpportunityId As String, ByVal sResourceId As String, ByVal bService As Boolean, ByVal bFixedFee As Boolean) As Boolean
            Dim objDBAccess As New DBAccess
            Dim alParamList As New ArrayList
            Dim bServicesLocked As Boolean = False
            Dim ht As Hashtable = Nothing

            Try
                alParamList.Add(New CPDBParameter("@OpportunityId", DbType.Guid, New Guid(sOpportunityId)))
                alParamList.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))
                alParamList.Add(New CPDBParameter("@DeleteService", DbType.Boolean, bService))
                alParamList.Add(New CPDBParameter("@DeleteFixedFee", DbType.Boolean, bFixedFee))
                ' Declared as Output with a starting value of 0. Its name is the key read back
                ' from the Hashtable below.
                alParamList.Add(New CPDBParameter("@ServicesLocked", DbType.Boolean, 0, ParameterDirection.Output))

                'Run the Stored Procedure "Opp_DeleteTmpServicesFixedFees"
                ht = objDBAccess.ExecuteSPWithOutputValue("Opp_DeleteTmpServicesFixedFees", alParamList, CommandType.StoredProcedure, 0)
                ' The boxed output value is converted late-bound to Boolean. A value that cannot
                ' convert throws and is rethrown wrapped.
                bServicesLocked = ht.Item("@ServicesLocked")
            Catch oEx As Exception
                Throw New Exception("DeleteServicesFixedFees() -- " & oEx.Message, oEx)
            Finally
                If (Not objDBAccess Is Nothing) Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
                alParamList = Nothing
            End Try

            Return bServicesLocked
        End Function

        Public Function CheckIfFiscalPeriodsCanBeChanged(ByVal sOpportunityId As String, _
                                ByVal sFPBillingOfficeId As String, ByVal sResourceId As String) As Hashtable
            Dim objDBAccess As New DBAccess
            Dim alParamList As New ArrayList

            Try
                alParamList.Add(New CPDBParameter("@OpportunityId", DbType.Guid, New Guid(sOpportunityId)))

                If sFPBillingOfficeId.Length > 0 Then
                    alParamList.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, New Guid(sFPBillingOfficeId)))
                Else
                    alParamList.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, DBNull.Value))
                End If

                alParamList.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))
                ' Both flags are outputs starting at 0. Their names are the keys callers use on
                ' the returned Hashtable.
                alParamList.Add(New CPDBParameter("@IsOutsideFiscalPeriods", DbType.Boolean, 0, ParameterDirection.Output))
                alParamList.Add(New CPDBParameter("@ServicesLocked", DbType.Boolean, 0, ParameterDirection.Output))

                'Run the Stored Procedure "Opp_CheckIfFPCanBeChanged"
                Return objDBAccess.ExecuteSPWithOutputValue("Opp_CheckIfFPCanBeChanged", alParamList, CommandType.StoredProcedure, 0)
            Catch oEx As Exception
                Throw New Exception("CheckIfFiscalPeriodsCanBeChanged() -- " & oEx.Message, oEx)
            Finally
                If (Not objDBAccess Is Nothing) Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
                alParamList = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Runs Opp_UpdateProductStandardPrice for the opportunity in the given currency and
        ''' returns the result set it produces. The DataSet created at declaration is replaced by
        ''' that result, and errors are rethrown wrapped.
        ''' </summary>
        Public Function UpdateProductStandardPrice(ByVal sOpportunityId As String, ByVal sResourceId As String, ByVal sCurrency As String) As DataSet
            Dim objDBAccess As New DBAccess
            Dim alParamList As New ArrayList
            Dim ds As New DataSet

            Try
                alParamList.Add(New CPDBParameter("@OpportunityId", DbType.Guid, New Guid(sOpportunityId)))
                alParamList.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))
                alParamList.Add(New CPDBParameter("@Currency", DbType.String, sCurrency))

                'Run the Stored Procedure "Opp_UpdateProductStandardPrice"
                ds = objDBAccess.ExecuteDataSet("Opp_UpdateProductStandardPrice", alParamList, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)

            Catch oEx As Exception
                Throw New Exception("UpdateProductStandardPrice() -- " & oEx.Message, oEx)
            Finally
                If (Not objDBAccess Is Nothing) Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
                alParamList = Nothing
            End Try

            Return ds
        End Function

        ''' <summary>
        ''' Description of a non-deleted billing office. Guid.Empty returns String.Empty at once, an
        ''' error also gives String.Empty, and a deleted office matches no row.
        ''' </summary>
        Public Shared Function GetBillingOfficeDesc(ByVal parBillingOfficeId As Guid) As String
            Dim strResult As String = String.Empty
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing
            Dim alParamList As ArrayList = Nothing

            If parBillingOfficeId = Guid.Empty Then Return strResult

            Try

                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess
                alParamList = New ArrayList

                Dim sql As String = "Select BO.Description From BillingOffice BO WITH (NOLOCK) " _
                                            & "Where BO.BillingOfficeId = @bo And BO.Deleted = 0"

                alParamList.Add(New CommonServices.DataAccess.CPDBParameter("@bo", DbType.Guid, parBillingOfficeId))
                ' CType converts the scalar result to String.
                strResult = CType(objDBAccess.ExecuteScalar(sql, alParamList, CommandType.Text), String)

            Catch ex As Exception
                strResult = String.Empty
            Finally

                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If

                alParamList = Nothing
            End Try
            Return strResult
        End Function

        ''' <summary>
        ''' Retrieving the list of sales reps.
        ''' </summary>
        ''' <param name="parResourceId">ResourceId</param>
        ''' <param name="parCustomerId">Customer Id</param>
        ''' <param name="parBillingOfficeId">Billing Office</param>
        ''' <param name="sSearch">Search criteria</param>
        ''' <returns>Dataset</returns>
        Public Shared Function GetSalesRepList(ByVal parResourceId As Guid, ByVal parCustomerId As String, _
                                               ByVal parBillingOfficeId As String, ByVal sSearch As String) As DataSet

            Dim objDbResults As DataSet = Nothing
            Dim alParameters As New ArrayList
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess

                Dim strSQL As String

                ' Sales reps are non-deleted resources of type E or N that hold any of MOP, COP,
                ' MAO or MDO. They are found in two halves: features granted directly in
                ' ResourceFeature, and features granted through a role in RoleFeature. UNION
                ' merges people found both ways, and optional customer and billing office ids add
                ' access checks to each half.
                strSQL = "SELECT DISTINCT R1.ResourceID, R1.Name as Name  " _
                & "FROM Resources R1  WITH (NOLOCK), ResourceFeature RF1  WITH (NOLOCK)  " _
                & "WHERE R1.ResourceId = RF1.ResourceId  " _
                & "AND R1.Deleted = 0x0 " _
                & IIf(sSearch.Length > 0, " AND R1.Name like @sSearch1 + '%'", String.Empty) _
                & " AND (RF1.FeatureCode = 'MOP' OR  RF1.FeatureCode = 'COP' OR RF1.FeatureCode = 'MAO' OR RF1.FeatureCode = 'MDO') " _
                & "AND R1.ResourceType in ('E','N') "

                ' These are named parameters, not ? marks. Each half has its own copy, with suffix
                ' 1 or 2, because the same filter text appears twice.
                alParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sSearch1", DbType.String, sSearch))

                ' Len returns 0 for Nothing, so a Nothing or empty customer id skips the check,
                ' while a non-empty value must parse as a Guid or the method returns Nothing.
                ' sSearch, by contrast, is read with .Length and must not be Nothing.
                If Len(parCustomerId) > 0 Then
                    strSQL &= " AND dbo.F_AccessCheckCustomer(R1.ResourceId, @CustomerId1, 0) = 0x1 "
                    alParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@CustomerId1", DbType.Guid, New Guid(parCustomerId)))
                End If

                If Len(parBillingOfficeId) > 0 Then
                    strSQL &= " AND dbo.F_AccessCheckBillingOffice(R1.ResourceId, @BillingOfficeId1, 0) = 0x1 "
                    alParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@BillingOfficeId1", DbType.Guid, New Guid(parBillingOfficeId)))
                End If

                ' The second half repeats the same filters; a change to one half's conditions
                ' normally belongs in both.
                strSQL &= " UNION " _
                & " SELECT DISTINCT R2.ResourceId, R2.Name as Name  " _
                & " FROM Resources R2  WITH (NOLOCK), ResourceRole RR2  WITH (NOLOCK), RoleFeature RF2  WITH (NOLOCK) " _
                & " WHERE R2.ResourceId = RR2.ResourceId AND RR2.RoleId = RF2.RoleId AND R2.Deleted = 0x0 " _
                & IIf(sSearch.Length > 0, " AND R2.Name like @sSearch2 + '%'", String.Empty) _
               & " AND (RF2.FeatureCode = 'MOP' OR RF2.FeatureCode = 'COP' OR RF2.FeatureCode = 'MAO' OR RF2.FeatureCode = 'MDO') " _
                & " AND R2.ResourceType in ('E','N') "

                ' Added for the second half under its own name, matching @sSearch2 in the text.
                alParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sSearch2", DbType.String, sSearch))

                If Len(parCustomerId) > 0 Then
                    strSQL &= " AND dbo.F_AccessCheckCustomer(R2.ResourceId, @CustomerId2, 0) = 0x1 "
                    alParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@CustomerId2", DbType.Guid, New Guid(parCustomerId)))
                End If

                If Len(parBillingOfficeId) > 0 Then
                    strSQL &= " AND dbo.F_AccessCheckBillingOffice(R2.ResourceId, @BillingOfficeId2, 0) = 0x1 "
                    alParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@BillingOfficeId2", DbType.Guid, New Guid(parBillingOfficeId)))
                End If


                ' ORDER BY applies to the combined UNION result and sorts by the Name alias.
                strSQL &= " Order by Name"

                objDbResults = objDBAccess.ExecuteDataSet(strSQL, alParameters, CommandType.Text, MissingSchemaAction.Add)

            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return objDbResults
        End Function

        ''' <summary>
        ''' Retrieving the list of sales reps.
        ''' </summary>
        ''' <param name="parResourceId">ResourceId</param>
        ''' <param name="parCustomerId">Customer Id</param>
        ''' <param name="parBillingOfficeId">Billing Office</param>
        ''' <param name="sSearch">Search criteria</param>
        ''' <returns>Dataset</returns>
        Public Shared Function GetSalesRepList(ByVal parResourceId As Guid, ByVal parCustomerId As String, _
                                                 ByVal parBillingOfficeId As String, ByVal sSearch As String, ByVal parProvider As String, ByVal parConnectionString As String) As DataSet

            Dim objDbResults As DataSet = Nothing
            Dim alParameters As New ArrayList
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing

            Try
                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(parConnectionString, parProvider)

                Dim strSQL As String

                ' Explicit-connection version with the same two-half query and filters.
                strSQL = "SELECT DISTINCT R1.ResourceID, R1.Name as Name  " _
                & "FROM Resources R1  WITH (NOLOCK), ResourceFeature RF1  WITH (NOLOCK)  " _
                & "WHERE R1.ResourceId = RF1.ResourceId  " _
                & "AND R1.Deleted = 0x0 " _
                & IIf(sSearch.Length > 0, " AND R1.Name like @sSearch1 + '%'", String.Empty) _
                & " AND (RF1.FeatureCode = 'MOP' OR  RF1.FeatureCode = 'COP' OR RF1.FeatureCode = 'MAO' OR RF1.FeatureCode = 'MDO') " _
                & "AND R1.ResourceType in ('E','N') "

                alParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sSearch1", DbType.String, sSearch))

                If Len(parCustomerId) > 0 Then
                    strSQL &= " AND dbo.F_AccessCheckCustomer(R1.ResourceId, @CustomerId1, 0) = 0x1 "
                    alParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@CustomerId1", DbType.Guid, New Guid(parCustomerId)))
                End If

                If Len(parBillingOfficeId) > 0 Then
                    strSQL &= " AND dbo.F_AccessCheckBillingOffice(R1.ResourceId, @BillingOfficeId1, 0) = 0x1 "
                    alParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@BillingOfficeId1", DbType.Guid, New Guid(parBillingOfficeId)))
                End If

                strSQL &= " UNION " _
                & " SELECT DISTINCT R2.ResourceId, R2.Name as Name  " _
                & " FROM Resources R2  WITH (NOLOCK), ResourceRole RR2  WITH (NOLOCK), RoleFeature RF2  WITH (NOLOCK) " _
                & " WHERE R2.ResourceId = RR2.ResourceId AND RR2.RoleId = RF2.RoleId AND R2.Deleted = 0x0 " _
                & IIf(sSearch.Length > 0, " AND R2.Name like @sSearch2 + '%'", String.Empty) _
               & " AND (RF2.FeatureCode = 'MOP' OR RF2.FeatureCode = 'COP' OR RF2.FeatureCode = 'MAO' OR RF2.FeatureCode = 'MDO') " _
                & " AND R2.ResourceType in ('E','N') "

                alParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sSearch2", DbType.String, sSearch))

                If Len(parCustomerId) > 0 Then
                    strSQL &= " AND dbo.F_AccessCheckCustomer(R2.ResourceId, @CustomerId2, 0) = 0x1 "
                    alParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@CustomerId2", DbType.Guid, New Guid(parCustomerId)))
                End If

                If Len(parBillingOfficeId) > 0 Then
                    strSQL &= " AND dbo.F_AccessCheckBillingOffice(R2.ResourceId, @BillingOfficeId2, 0) = 0x1 "
                    alParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@BillingOfficeId2", DbType.Guid, New Guid(parBillingOfficeId)))
                End If


                strSQL &= " Order by Name"

                objDbResults = objDBAccess.ExecuteDataSet(strSQL, alParameters, CommandType.Text, MissingSchemaAction.Add)

            Catch ex As Exception
                objDbResults = Nothing
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try

            Return objDbResults
        End Function

        ''' <summary>
        ''' Applies the day-count comparison from GetFPBillingOfficeList to one billing office and
        ''' returns True when its fiscal years do not form one unbroken span.
        ''' </summary>
        Public Shared Function FPBillingOfficeHasGap(ByVal FPBillingOfficeId As Guid) As Boolean
            Dim bResult As Boolean = False
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing
            Dim alParamList As ArrayList = Nothing

            If FPBillingOfficeId = Guid.Empty Then Return bResult

            Try

                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess
                alParamList = New ArrayList

                ' The aggregate without GROUP BY always returns one row. If the office has no
                ' non-deleted fiscal years, both sides are NULL, the comparison is not true, and
                ' the CASE yields 1, so such an office reports a gap.
                Dim sql As String = "select case when  sum(round(cast(datediff(hh, StartDate, dateadd(mi,59, dateadd(hh, 23,EndDate))) as float)/24,0)) = " _
                    & " round(cast(datediff(hh, min(StartDate), dateadd(mi,59, dateadd(hh, 23,max(EndDate)))) as float)/24,0) " _
                    & " then 0 " _
                    & " else 1 " _
                    & " end as HasGap from fiscalyear where deleted=0 and billingofficeid=@bo"

                alParamList.Add(New CommonServices.DataAccess.CPDBParameter("@bo", DbType.Guid, FPBillingOfficeId))
                ' CType maps the 0 or 1 result to False or True. Guid.Empty and errors give False.
                bResult = CType(objDBAccess.ExecuteScalar(sql, alParamList, CommandType.Text), Boolean)

            Catch ex As Exception
                bResult = False
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If

            End Try
            Return bResult
        End Function

        Public Function GetNumberOfWorkDay(ByVal sResourceId As String, ByVal dStartDate As DateTime, _
                                                   ByVal dEndDate As DateTime) As Long

            Dim objDBAccess As New DBAccess
            Dim alParamList As New ArrayList
            Dim lngRetValue As Long = 0
            Dim ht As Hashtable = Nothing

            Try

                alParamList.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))
                alParamList.Add(New CPDBParameter("@DStart", DbType.Date, dStartDate))
                alParamList.Add(New CPDBParameter("@DEnd", DbType.Date, dEndDate))
                ' Fixed at False, so callers of this method cannot request weekend days.
                alParamList.Add(New CPDBParameter("@bIncludeWeekends", DbType.Boolean, False))
                alParamList.Add(New CPDBParameter("@NumOfWorkDay", DbType.Int64, 0, ParameterDirection.Output))

                'Run the Stored Procedure "GetNumberOfWorkDay"
                ht = objDBAccess.ExecuteSPWithOutputValue("GetNumberOfWorkDay", alParamList, CommandType.StoredProcedure, 0)
                ' Read by parameter name from the Hashtable and converted late-bound to Long.
                lngRetValue = ht.Item("@NumOfWorkDay")
            Catch oEx As Exception
                Throw New Exception("GetNumberOfWorkDay() -- " & oEx.Message, oEx)
            Finally
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
                alParamList = Nothing
            End Try

            Return lngRetValue
        End Function

        ''' <summary>
        ''' Name of a non-deleted resource. Guid.Empty or an error gives String.Empty.
        ''' </summary>
        Public Shared Function GetSalesRepName(ByVal parSalesRepId As Guid) As String
            Dim strResult As String = String.Empty
            Dim objDBAccess As albezo.commonservices.dataaccess.DBAccess = Nothing
            Dim alParamList As ArrayList = Nothing

            If parSalesRepId = Guid.Empty Then Return strResult

            Try

                objDBAccess = New Albezo.CommonServices.DataAccess.DBAccess
                alParamList = New ArrayList

                Dim sql As String = "Select Name From Resources WITH (NOLOCK) Where ResourceId = @SalesRepId And Deleted = 0"

                alParamList.Add(New CommonServices.DataAccess.CPDBParameter("@SalesRepId", DbType.Guid, parSalesRepId))
                ' A deleted resource matches no row because of the Deleted = 0 filter.
                strResult = CType(objDBAccess.ExecuteScalar(sql, alParamList, CommandType.Text), String)

            Catch ex As Exception
                strResult = String.Empty
            Finally

                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If

                alParamList = Nothing
            End Try
            Return strResult
        End Function

        ''' <summary>
        ''' Builds a new DBAccess for each call. It uses the stored connection string and provider
        ''' when a connection string was supplied, and the default constructor otherwise. Each
        ''' caller releases the object it receives.
        ''' </summary>
        Private Function GetDataAccess() As DBAccess
            ' The parameterless constructor leaves an empty string of length 0, so the default
            ' DBAccess is used; a one-character string also falls back to the default.
            If msConnectionString.Length > 1 Then
                Return New DBAccess(msConnectionString, msProvider)
            End If

            Return New DBAccess
        End Function


    End Class

End Namespace
