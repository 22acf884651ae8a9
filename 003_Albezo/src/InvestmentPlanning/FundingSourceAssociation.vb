' Reads and maintains the links that tie opportunities, budgets, requests, projects, tasks and
' materials, and their fixed-fee, product, expense and service lines, to funding categories and
' funding sources. It also serves the category and source lookups used to choose those links.
' Editing runs through Wrk tables: the InsertTmp methods copy a line's rows from its main link
' table into the matching Wrk table, GetItemAssociation reads them back with names joined in,
' SaveItemFundingAssociation passes an XML payload to a stored procedure, and the Delete methods
' clear or mark the Wrk rows. Budget lines use tilde-prefixed table and procedure names; these go
' through TempDbUtility.ParseQueryForTempDb with a resource id and a budget id, and
' PrepareEnvironment registers the tilde procedure with TempDbUtility. Roll-down lookups resolve
' sub-sources through dated rows in IP_FundingSourceEffectiveDates, while roll-up lookups read the
' parent links stored on IP_FundingSource directly.
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Extensions

Namespace InvestmentPlanning
    ''' <summary>
    ''' The class has no fields, so instances share no state between calls. Most methods create
    ''' their own DBAccess and a fresh ArrayList of CPDBParameter, run one command, and release both
    ''' in Finally. Commands use positional ? markers, and the parameters are added in the same
    ''' order as the markers appear in the text, so reordering an Add call misaligns the values even
    ''' though each parameter has a distinct name. Failures, including a FormatException from New
    ''' Guid on a malformed id string, are rethrown as a new Exception whose message is prefixed
    ''' with the method name, with the original kept as the inner exception.
    ''' </summary>
    Public Class FundingSourceAssociation

#Region "Members"

#Region "Public Members"

        ''' <summary>
        ''' Insert No linked items into tempDB
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub InsertTmpItemAssociation(ByVal sItemId As String, ByVal sType As String, Optional ByVal sId As String = Nothing, Optional ByVal sRId As String = Nothing)

            ' Routes a line type code to the private copy routine for that line kind. The four OPP
            ' codes and Demand use only sItemId, so sId and sRId are ignored for them. A code that
            ' matches no case, such as "BGT" or "OPP" on their own, does nothing and raises no
            ' error.
            Select Case sType
                Case "OPPF" ' Opportunity
                    InsertTmpOpportunityFixedFeeAssociation(sItemId)
                Case "OPPP"
                    InsertTmpOpportunityProductAssociation(sItemId)
                Case "OPPE"
                    InsertTmpOpportunityExpenseAssociation(sItemId)
                Case "OPPS"
                    InsertTmpOpportunityServiceAssociation(sItemId)
                Case "Demand" ' Request
                    InsertTmpRequestDemandAssociation(sItemId)
                Case "BGTF" ' Budget
                    ' The budget routines need sId as the budget id and sRId as the resource id,
                    ' both for ParseQueryForTempDb; if either is left at Nothing, New Guid inside
                    ' the callee throws and the error comes back wrapped with that callee's name.
                    InsertTmpBudgetFixedFeeAssociation(sItemId, sId, sRId)
                Case "BGTP"
                    InsertTmpBudgetProductAssociation(sItemId, sId, sRId)
                Case "BGTE"
                    InsertTmpBudgetExpenseAssociation(sItemId, sId, sRId)
                Case "BGTS"
                    InsertTmpBudgetServiceAssociation(sItemId, sId, sRId)
            End Select

        End Sub

        ''' <summary>
        ''' Registers the single tilde-prefixed stored procedure object that
        ''' SaveItemFundingAssociation executes on its budget-line path with TempDbUtility, keyed by
        ''' the resource GUID (sRId) and the GUID in sId. It passes False as the last argument. Both
        ''' strings must parse as GUIDs; unlike the other methods here, a parse failure is not
        ''' wrapped.
        ''' </summary>
        Public Sub PrepareEnvironment(ByVal sRId As String, ByVal sId As String)
            TempDbUtility.PrepareEnvironment(
                New List(Of TempDbUtility.TempDbObject) From {
                    TempDbUtility.TempDbObject.Make("~IP_SaveItemFundingAssociation", TempDbUtility.TempDbObject.TempDbObjectType.SP)
                }, New Guid(sRId), New Guid(sId), False)
        End Sub

        ''' <summary>
        ''' Get all associated items on the given parent
        ''' </summary>
        ''' <returns>The dataset of funding associations</returns>
        ''' <remarks></remarks>
        Public Function GetItemAssociation(ByVal sItemId As String, ByVal sType As String, ByVal sEntityType As String, Optional ByVal sId As String = Nothing, Optional ByVal sRId As String = Nothing) As System.Data.DataSet
            ' Builds one SELECT from three type-specific pieces (select list start, FROM table,
            ' WHERE filter) plus a shared middle section of joins and columns, then runs it either
            ' directly or, for budget lines, after ParseQueryForTempDb. bIsRequestEntity is set
            ' only for the REQ and Demand types and is later matched against
            ' IP_FundingTargetEntities.RequestEntity, which is how AllowOverride is found for the
            ' parent category. If sType matches no case, the three pieces stay empty, so the
            ' command text starts at the shared column list without SELECT, FROM or WHERE;
            ' execution then fails and the error surfaces wrapped.
            Dim dsItemAssociation As System.Data.DataSet = Nothing
            Dim objData As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty
            Dim sSelect As String = String.Empty
            Dim sFrom As String = String.Empty
            Dim sWhere As String = String.Empty
            Dim bIsRequestEntity As Boolean = False
            Try
                ' Figure out what the item is and generate the appropriate sql given the type
                Select Case sType
                    ' Each case aliases its own link-id column as LinkId, so callers read one
                    ' column name whatever the table. The entity-level tables (OPP, BGT, REQ, PRJ,
                    ' TSK, MTR) are read directly, while the line-level OPP cases read the Wrk
                    ' tables that the InsertTmp routines fill.
                    Case "OPP" ' Search For The Opportunity Association
                        sSelect = "SELECT O.OpportunitySourceLinkId AS LinkId, "
                        sFrom = "FROM IP_OpportunitySourceLink O WITH (NOLOCK) "
                        sWhere = "WHERE O.OpportunityId = ? "
                    Case "OPPF" ' Search For The Work/Actual/History Association
                        sSelect = "SELECT O.OppFixedFeeSourceLinkId AS LinkId, "
                        sFrom = "FROM IP_OppFixedFeeWrkSourceLink O WITH (NOLOCK) "
                        sWhere = "WHERE O.OpportunityFixedFeeId = ? "
                    Case "OPPP" ' Search For The Work/Actual/History Association
                        sSelect = "SELECT O.OppDetailSourceLinkId AS LinkId, "
                        sFrom = "FROM IP_OppDetailWrkSourceLink O WITH (NOLOCK) "
                        sWhere = "WHERE O.OpportunityDetailId = ? "
                    Case "OPPE" ' Search For The Work/Actual/History Association
                        sSelect = "SELECT O.OppExpenseSourceLinkId AS LinkId,  "
                        sFrom = "FROM IP_OppExpenseWrkSourceLink O WITH (NOLOCK) "
                        sWhere = "WHERE O.OpportunityExpenseId = ? "
                    Case "OPPS" ' Search For The Work/Actual/History Association
                        sSelect = "SELECT O.OppServiceSourceLinkId AS LinkId,  "
                        sFrom = "FROM IP_OppServiceWrkSourceLink O WITH (NOLOCK) "
                        sWhere = "WHERE O.OpportunityServiceId = ? "
                    ' BGT is the only case with two markers in its filter, budget then revision;
                    ' the matching RevisionId parameter is added further down only for this type,
                    ' taking its value from sId.
                    Case "BGT" ' Search For The Budget Association
                        sSelect = "SELECT O.BudgetSourceLinkId AS LinkId, "
                        sFrom = "FROM IP_BudgetSourceLink O WITH (NOLOCK) "
                        sWhere = "WHERE O.BudgetId = ? AND O.RevisionId=? "
                    ' The four budget-line cases name bracketed tilde tables. Their text is
                    ' executed only after ParseQueryForTempDb, and the GUIDs given to that call
                    ' come from sRId and sId, so both must be valid for these types even though
                    ' the filter itself uses only the line id.
                    Case "BGTF" ' Search For The Work/Actual/History Association
                        sSelect = "SELECT O.BudgetFixedFeeSourceLinkId AS LinkId, "
                        sFrom = "FROM [~IP_BudgetFixedFeeWrkSourceLink] O WITH (NOLOCK) "
                        sWhere = "WHERE O.BudgetFixedFeeId = ? "
                    Case "BGTP" ' Search For The Work/Actual/History Association
                        sSelect = "SELECT O.BudgetProductSourceLinkId AS LinkId, "
                        sFrom = "FROM [~IP_BudgetProductWrkSourceLink] O WITH (NOLOCK) "
                        sWhere = "WHERE O.BudgetProductId = ? "
                    Case "BGTE" ' Search For The Work/Actual/History Association
                        sSelect = "SELECT O.BudgetExpenseSourceLinkId AS LinkId,  "
                        sFrom = "FROM [~IP_BudgetExpenseWrkSourceLink] O WITH (NOLOCK) "
                        sWhere = "WHERE O.BudgetExpenseId = ? "
                    Case "BGTS" ' Search For The Work/Actual/History Association
                        sSelect = "SELECT O.BudgetServiceSourceLinkId AS LinkId,  "
                        sFrom = "FROM [~IP_BudgetServiceWrkSourceLink] O WITH (NOLOCK) "
                        sWhere = "WHERE O.BudgetServiceId = ? "
                    ' REQ and Demand are the only cases that set the request flag, so the override
                    ' lookup joins against IP_FundingTargetEntities rows with RequestEntity true;
                    ' every other type matches rows with RequestEntity false.
                    Case "REQ" ' Search For The Request Association
                        sSelect = "SELECT O.RequestSourceLinkId AS LinkId,  "
                        sFrom = "FROM IP_RequestSourceLink O WITH (NOLOCK) "
                        sWhere = "WHERE O.RequestId = ? "
                        bIsRequestEntity = True
                    Case "PRJ" ' Search For The Project Association
                        sSelect = "SELECT O.ProjectSourceLinkId AS LinkId, "
                        sFrom = "FROM IP_ProjectSourceLink O WITH (NOLOCK) "
                        sWhere = "WHERE O.ProjectId = ? "
                    Case "TSK" ' Search For The Task Association
                        sSelect = "SELECT O.TaskSourceLinkId AS LinkId, "
                        sFrom = "FROM IP_TaskSourceLink O WITH (NOLOCK) "
                        sWhere = "WHERE O.TaskId = ? "
                    Case "MTR" ' Search For The Material Association
                        sSelect = "SELECT O.MaterialSourceLinkId AS LinkId, "
                        sFrom = "FROM IP_MaterialSourceLink O WITH (NOLOCK) "
                        sWhere = "WHERE O.MaterialId = ? "
                    ' Demand rows carrying UserAction 'D' are left out, which hides rows that
                    ' DeleteFundingSourceAssociationOnRequest has marked while they still exist in
                    ' the Wrk table. This filter also lacks the trailing space that the other
                    ' WHERE pieces carry before ORDER BY.
                    Case "Demand"
                        sSelect = "SELECT O.RequestDemandSourceLinkId AS LinkId, "
                        sFrom = "FROM IP_RequestDemandWrkSourceLink O WITH (NOLOCK) "
                        sWhere = "WHERE O.RequestDemandId = ? and UserAction<>'D'"
                        bIsRequestEntity = True
                End Select

                ' Generate the rest of the sql and add the parameters
                sSQL = sSelect & _
                    "O.ActiveRecord, FC1.FundingCategoryId AS ParentFundingCategoryId, FC1.CategoryName AS ParentCategory, " & _
                    "FS1.FundingSourceId AS ParentFundingSourceId, FS1.SourceName AS ParentSource, FC2.FundingCategoryId AS FundingCategoryId, FC2.CategoryName AS Category, " & _
                    "O.FundingSourceId, FS2.SourceName AS Source, O.FundingLinkStartDate, O.FundingLinkEndDate, 1 as Include, O.FundingPercentage*100 as FundingPercentage, " & _
                    "ISNULL(FC1.AllowRollup, 0) AS AllowRollup, ISNULL(FC1.AllowRollDown, 0) AS AllowRollDown, " & _
                    "CASE WHEN FS2.FundingClassificationId = '00000000-0000-0000-0000-000000000000' THEN NULL ELSE FS2.FundingClassificationId END AS ClassificationId, ISNULL(ST.AllowOverride, 0) AS AllowOverride " & _
                    sFrom & _
                    "LEFT OUTER JOIN IP_FundingCategory FC1 WITH (NOLOCK) ON O.ParentFundingCategoryId = FC1.FundingCategoryId " & _
                    "LEFT OUTER JOIN IP_FundingSource FS1 WITH (NOLOCK) ON O.ParentFundingSourceId = FS1.FundingSourceId " & _
                    "LEFT OUTER JOIN IP_FundingCategory FC2 WITH (NOLOCK) ON O.FundingCategoryId = FC2.FundingCategoryId " & _
                    "LEFT OUTER JOIN IP_FundingTargetEntities ST WITH (NOLOCK) ON ST.FundingCategoryId = FC1.FundingCategoryId AND ST.EntityType = ? AND ST.RequestEntity = ? " & _
                    "INNER JOIN IP_FundingSource FS2 WITH (NOLOCK) ON O.FundingSourceId = FS2.FundingSourceId " & _
                    sWhere & _
                    "ORDER BY FundingCategoryId, ParentFundingSourceId, O.FundingLinkStartDate, LinkId, Source"
                ' Marker order in the final text is the two override-join markers (EntityType,
                ' RequestEntity) from the shared middle section, then the WHERE markers. That is
                ' why the entity type and flag are added before the item id. FundingPercentage is
                ' multiplied by 100 in the select list, so a stored 0.25 comes back as 25.
                ' ClassificationId comes back as NULL when the source's classification is the
                ' all-zero GUID. The INNER JOIN to FS2 drops any link whose FundingSourceId has no
                ' IP_FundingSource row, while the LEFT joins keep links whose parent category or
                ' parent source is missing.
                objParams.Add(New CPDBParameter("@EntityType", DbType.String, sEntityType))
                objParams.Add(New CPDBParameter("@RequestEntity", DbType.Boolean, bIsRequestEntity))
                objParams.Add(New CPDBParameter("@ItemId", DbType.Guid, New Guid(sItemId)))
                ' Supplies the second WHERE marker that only the BGT filter has; sId here is a
                ' revision id, whereas for the budget-line types the same argument is the budget
                ' id passed to ParseQueryForTempDb.
                If sType = "BGT" Then
                    objParams.Add(New CPDBParameter("@RevisionId", DbType.Guid, New Guid(sId)))
                End If

                ' Budget-line queries name tilde tables, so the text is first passed to
                ' ParseQueryForTempDb with the resource GUID (sRId) and the GUID in sId, and the
                ' result is what executes.
                If sType = "BGTF" Or sType = "BGTP" Or sType = "BGTE" Or sType = "BGTS" Then
                    dsItemAssociation = objData.ExecuteDataSet(
                        TempDbUtility.ParseQueryForTempDb(sSQL, New Guid(sRId), New Guid(sId), True),
                        objParams, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)
                Else
                    ' All non-budget-line types, BGT included, run the text as built.
                    dsItemAssociation = objData.ExecuteDataSet(sSQL, objParams, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)
                End If

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetItemAssociation() -- " & objException.Message, objException)
            Finally
                ' Runs on success and failure alike, so the DBAccess instance is released even
                ' when the query or a Guid parse throws.
                If objData IsNot Nothing Then
                    objData.ReleaseObjects()
                    objData = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try
            ' Reached only when no exception was raised; a failure always leaves through the
            ' rethrow in Catch.
            Return dsItemAssociation
        End Function


        ''' <summary>
        ''' Get categories associated with the given effective date
        ''' </summary>
        ''' <param name="dtEffectiveDate" type="DateTime">
        ''' <paramref name="dtEffectiveDate">Date when categories and sources should be evaluated</paramref>
        ''' </param>
        ''' <param name="sEntityType" type="String">
        ''' <paramref name="sEntityType">String to determine if it is OPP,BGT,PRJ</paramref>
        ''' </param>
        ''' <param name="iRequestEntity" type="Boolean">
        ''' <paramref name="iRequestEntity">boolean to determine 1 or 0</paramref>
        ''' </param>
        ''' <returns>Dataset of funding categories</returns>
        ''' <remarks>Gets a list of categories based on effective date and allowed to be associated at top level</remarks>
        Public Function GetEntityParentCategories(ByVal dtEffectiveDate As Date, ByVal sEntityType As String, ByVal iRequestEntity As Boolean) As System.Data.DataSet

            ' Thin wrapper around the IP_GetEntityParentCategories stored procedure; all filtering
            ' by date, entity type and request flag happens in the procedure, whose parameters are
            ' passed by name here.
            Dim objDB As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim dsCats As System.Data.DataSet = Nothing

            Try

                objParams.Add(New CPDBParameter("@EffectiveDate", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EntityType", DbType.String, sEntityType))
                objParams.Add(New CPDBParameter("@RequestEntity", DbType.Boolean, iRequestEntity))

                dsCats = objDB.ExecuteDataSet("IP_GetEntityParentCategories", objParams, System.Data.CommandType.StoredProcedure, System.Data.MissingSchemaAction.Add, 0)
            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetEntityParentCategories() -- " & objException.Message, objException)
            Finally
                If objDB IsNot Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try
            Return dsCats

        End Function

        ''' <summary>
        ''' Get parent sources associated with the given classification that can be rolled-down
        ''' </summary>
        ''' <param name="sParentCategoryId" type="string">
        ''' <paramref name="sParentCategoryId">Guid identifying the selected parent classification</paramref>
        ''' </param>
        ''' <param name="dtEffectiveDate" type="DateTime">
        ''' <paramref name="dtEffectiveDate">Date when sources should be evaluated</paramref>
        ''' </param>
        ''' <returns>Dataset of parent funding sources</returns>
        ''' <remarks></remarks>
        Public Function GetParentSourcesForRollDownClassification(ByVal sParentCategoryId As String, ByVal dtEffectiveDate As Date) As System.Data.DataSet

            ' Lists the sources of one category that are usable on a date and that appear as a
            ' parent on at least one active effective-date row dated no later than that date.
            ' DISTINCT collapses the several effective-date rows a parent can have into one row
            ' per source.
            Dim objDB As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim dsSources As System.Data.DataSet = Nothing
            Dim sSQL As String = String.Empty

            Try

                ' The ISNULL pattern, used by every availability check in this class, turns a
                ' missing bound into the test date itself. With AvailableFrom NULL and AvailableTo
                ' set, the test becomes date BETWEEN date AND AvailableTo, so only the upper bound
                ' applies; with both NULL it is always true. For that reason the same date value
                ' is bound three times for each BETWEEN.
                sSQL = "SELECT DISTINCT S.FundingSourceId, S.SourceName " & _
                       "FROM IP_FundingSource S WITH (NOLOCK) " & _
                       "INNER JOIN IP_FundingSourceEffectiveDates FSD WITH (NOLOCK) ON S.FundingSourceId = FSD.ParentSourceId AND S.FundingCategoryId = ? AND S.Deleted = 0x0 AND ? BETWEEN ISNULL(S.AvailableFrom, ?) AND ISNULL(S.AvailableTo, ?) AND FSD.EffectiveDate <= ? AND FSD.ActiveRecord = 0x1 " & _
                       "ORDER BY S.SourceName"
                ' One category id followed by four copies of the date: three for the availability
                ' BETWEEN and one for the EffectiveDate <= test, in marker order.
                objParams.Add(New CPDBParameter("@ParentCategoryId", DbType.Guid, New Guid(sParentCategoryId)))
                objParams.Add(New CPDBParameter("@EffectiveDate1", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate2", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate3", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate4", DbType.DateTime, dtEffectiveDate))
                dsSources = objDB.ExecuteDataSet(sSQL, objParams, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetParentSourcesForRollDownClassification() -- " & objException.Message, objException)
            Finally
                If objDB IsNot Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try
            Return dsSources

        End Function

        ''' <summary>
        ''' Get parent sources associated with the given classification that can be rolled-up
        ''' </summary>
        ''' <param name="sParentCategoryId" type="string">
        ''' <paramref name="sParentCategoryId">Guid identifying the selected parent classification</paramref>
        ''' </param>
        ''' <param name="dtEffectiveDate" type="DateTime">
        ''' <paramref name="dtEffectiveDate">Date when sources should be evaluated</paramref>
        ''' </param>
        ''' <returns>Dataset of parent funding sources</returns>
        ''' <remarks></remarks>
        Public Function GetParentSourcesForRollUpClassification(ByVal sParentCategoryId As String, ByVal dtEffectiveDate As Date) As System.Data.DataSet

            ' Returns undeleted sources of the given category that have at least one undeleted
            ' child source, found through IP_FundingSource.ParentSourceId, available on the date.
            ' Only the child's availability window is tested; the parent row is filtered by
            ' category and the deleted flag alone. No effective-date rows are involved, unlike the
            ' roll-down counterpart.
            Dim objDB As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim dsSources As System.Data.DataSet = Nothing
            Dim sSQL As String = String.Empty

            Try

                ' EXISTS with TOP 1 stops at the first qualifying child, so a parent appears once
                ' however many children it has, without needing DISTINCT.
                sSQL = "SELECT S.FundingSourceId, S.SourceName FROM IP_FundingSource S WITH (NOLOCK) " & _
                       "WHERE S.FundingCategoryId = ? AND S.Deleted = 0x0 AND EXISTS(" & _
                       "SELECT TOP 1 1 FROM IP_FundingSource S1 WITH (NOLOCK) " & _
                       "WHERE S.FundingSourceId = S1.ParentSourceId " & _
                       "AND S1.Deleted = 0x0 AND ? BETWEEN ISNULL(S1.AvailableFrom, ?) AND ISNULL(S1.AvailableTo, ?)) " & _
                       "ORDER BY S.SourceName"
                objParams.Add(New CPDBParameter("@ParentCategoryId", DbType.Guid, New Guid(sParentCategoryId)))
                objParams.Add(New CPDBParameter("@EffectiveDate1", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate2", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate3", DbType.DateTime, dtEffectiveDate))
                dsSources = objDB.ExecuteDataSet(sSQL, objParams, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetParentSourcesForRollUpClassification() -- " & objException.Message, objException)
            Finally
                If objDB IsNot Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try
            Return dsSources

        End Function

        ''' <summary>
        ''' Get sub-sources associated with the given classification's parent source that can be rolled-down
        ''' </summary>
        ''' <param name="sParentSourceId" type="string">
        ''' <paramref name="sParentSourceId">Guid identifying the selected parent source</paramref>
        ''' </param>
        ''' <param name="dtEffectiveDate" type="DateTime">
        ''' <paramref name="dtEffectiveDate">Date when sub-sources should be evaluated</paramref>
        ''' </param>
        ''' <returns>Dataset of sub-sources</returns>
        ''' <remarks>GetEntityCategories function relies on the ordering of the "ORDER BY S.SourceName" section and the LinkId column
        ''' Do not modify these</remarks>
        Public Function GetSubSourcesForRollDownClassification(ByVal sParentSourceId As String, ByVal dtEffectiveDate As Date) As System.Data.DataSet

            ' Works in two steps. First it finds the latest active effective-date row date for the
            ' parent source on or before dtEffectiveDate. Then it returns the sub-sources and
            ' their percentages recorded on exactly that date. For example, with rows dated D1 and
            ' D2 (D1 earlier) and a request date between them, D1 is chosen, so a later
            ' reallocation at D2 is not yet visible.
            Dim objDB As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim dsSources As System.Data.DataSet = Nothing
            Dim sSQL As String = String.Empty
            Dim iDR As System.Data.IDataReader = Nothing
            Dim dtEndEffectiveDate As Date = Date.MinValue

            Try
                ' accounts for classifications that associated with no longer selected parent sources. 
                sSQL = "SELECT MAX(EffectiveDate) FROM IP_FundingSourceEffectiveDates WHERE ParentSourceId = ? AND EffectiveDate <= ? AND ActiveRecord = 0x1"
                ' MAX over no rows still yields one row holding NULL, so the NULL branch below is
                ' the usual path when no effective-date row qualifies.
                objParams.Add(New CPDBParameter("@ParentSourceId", DbType.Guid, New Guid(sParentSourceId)))
                objParams.Add(New CPDBParameter("@EffectiveDate", DbType.DateTime, dtEffectiveDate))
                iDR = objDB.ExecuteReader(sSQL, objParams, System.Data.CommandType.Text, System.Data.CommandBehavior.CloseConnection, 0)
                ' Falls back to the request date when nothing qualifies; the second query then
                ' needs an effective-date row dated exactly at that date, so it normally returns
                ' an empty table rather than failing.
                If iDR.Read() Then
                    If iDR.IsDBNull(0) Then
                        dtEndEffectiveDate = dtEffectiveDate
                    Else
                        dtEndEffectiveDate = iDR.GetDateTime(0)
                    End If
                Else
                    dtEndEffectiveDate = dtEffectiveDate
                End If
                ' Clears the list so the second command's markers start from the beginning. The
                ' reader from the first command stays open until Finally closes it.
                objParams.Clear()
                ' Percentage is scaled by 100, so a stored 0.4 is returned as 40. Sub-sources are
                ' matched through FSD.FundingSourceId, and their own availability window is still
                ' checked against the original date, not the resolved effective date.
                sSQL = "SELECT DISTINCT S.FundingSourceId, S.SourceName, FSD.Percentage*100 AS Percentage " & _
                       "FROM IP_FundingSource S WITH (NOLOCK) " & _
                       "INNER JOIN IP_FundingSourceEffectiveDates FSD WITH (NOLOCK) ON S.FundingSourceId = FSD.FundingSourceId AND FSD.ParentSourceId = ? " & _
                       "AND S.Deleted = 0x0 AND ? BETWEEN ISNULL(S.AvailableFrom, ?) AND ISNULL(S.AvailableTo, ?) " & _
                       "AND FSD.EffectiveDate = ? AND FSD.ActiveRecord = 0x1 " & _
                       "ORDER BY S.SourceName"
                objParams.Add(New CPDBParameter("@ParentSourceId", DbType.Guid, New Guid(sParentSourceId)))
                objParams.Add(New CPDBParameter("@EffectiveDate1", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate2", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate3", DbType.DateTime, dtEffectiveDate))
                ' The fourth date is the resolved effective date rather than the request date; it
                ' is the only place the two differ.
                objParams.Add(New CPDBParameter("@EffectiveDate4", DbType.DateTime, dtEndEffectiveDate))
                dsSources = objDB.ExecuteDataSet(sSQL, objParams, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)
            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetSubSourcesForRollDownClassification() -- " & objException.Message, objException)
            Finally
                ' Closes the reader left open from the MAX query. It was opened with
                ' CloseConnection, so its connection closes with it.
                If iDR Is Nothing = False Then
                    iDR.Close()
                    iDR.Dispose()
                    iDR = Nothing
                End If
                If objDB IsNot Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try

            Return dsSources

        End Function

        ''' <summary>
        ''' Get sub-sources associated with the given classification's parent source that can be rolled-up
        ''' </summary>
        ''' <param name="sParentSourceId" type="string">
        ''' <paramref name="sParentSourceId">Guid identifying the selected parent source</paramref>
        ''' </param>
        ''' <param name="dtEffectiveDate" type="DateTime">
        ''' <paramref name="dtEffectiveDate">Date when sub-sources should be evaluated</paramref>
        ''' </param>
        ''' <returns>Dataset of sub-sources</returns>
        ''' <remarks></remarks>
        Public Function GetSubSourcesForRollUpClassification(ByVal sParentSourceId As String, ByVal dtEffectiveDate As Date) As System.Data.DataSet

            ' Returns undeleted direct children of one source, found through
            ' IP_FundingSource.ParentSourceId, that are available on the date, ordered by name.
            ' Effective-date rows and percentages are not consulted.
            Dim objDB As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim dsSources As System.Data.DataSet = Nothing
            Dim sSQL As String = String.Empty

            Try

                sSQL = "SELECT S.FundingSourceId, S.SourceName FROM IP_FundingSource S WITH (NOLOCK) " & _
                       "WHERE S.ParentSourceId = ? AND S.Deleted = 0x0 AND ? BETWEEN ISNULL(S.AvailableFrom, ?) AND ISNULL(S.AvailableTo, ?) " & _
                       "ORDER BY S.SourceName"
                objParams.Add(New CPDBParameter("@ParentSourceId", DbType.Guid, New Guid(sParentSourceId)))
                objParams.Add(New CPDBParameter("@EffectiveDate1", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate2", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate3", DbType.DateTime, dtEffectiveDate))
                dsSources = objDB.ExecuteDataSet(sSQL, objParams, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetSubSourcesForRollUpClassification() -- " & objException.Message, objException)
            Finally
                If objDB IsNot Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try

            Return dsSources

        End Function

        ''' <summary>
        ''' Same children query as the two-argument overload, optionally narrowed to the sources
        ''' whose GUID text appears inside sRestrictedGUIDs. A Nothing list throws on .Length, and
        ''' the error comes back wrapped; an empty list takes the unrestricted branch.
        ''' </summary>
        Public Function GetSubSourcesForRollUpClassification(ByVal sParentSourceId As String, ByVal dtEffectiveDate As Date, ByVal sRestrictedGUIDs As String) As System.Data.DataSet

            Dim objDB As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim dsSources As System.Data.DataSet = Nothing
            Dim sSQL As String = String.Empty

            Try
                If sRestrictedGUIDs.Length > 0 Then
                    ' CHARINDEX tests whether the source id, cast to text, occurs anywhere in the
                    ' passed string. The list can therefore use any separator, and each id only
                    ' needs to be present in full as a substring.
                    sSQL = "SELECT S.FundingSourceId, S.SourceName FROM IP_FundingSource S WITH (NOLOCK) " & _
                           "WHERE S.ParentSourceId = ? AND S.Deleted = 0x0 AND ? BETWEEN ISNULL(S.AvailableFrom, ?) AND ISNULL(S.AvailableTo, ?) AND CHARINDEX(CAST(S.FundingSourceID AS VARCHAR(40)), ?) > 0" & _
                           "ORDER BY S.SourceName"
                    objParams.Add(New CPDBParameter("@ParentSourceId", DbType.Guid, New Guid(sParentSourceId)))
                    objParams.Add(New CPDBParameter("@EffectiveDate1", DbType.DateTime, dtEffectiveDate))
                    objParams.Add(New CPDBParameter("@EffectiveDate2", DbType.DateTime, dtEffectiveDate))
                    objParams.Add(New CPDBParameter("@EffectiveDate3", DbType.DateTime, dtEffectiveDate))
                    objParams.Add(New CPDBParameter("@sRestrictedGUIDs", DbType.String, sRestrictedGUIDs))

                    dsSources = objDB.ExecuteDataSet(sSQL, objParams, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)
                Else
                    ' Identical to the query in the two-argument overload; the restriction marker
                    ' and its parameter are absent, so only four values are bound.
                    sSQL = "SELECT S.FundingSourceId, S.SourceName FROM IP_FundingSource S WITH (NOLOCK) " & _
                           "WHERE S.ParentSourceId = ? AND S.Deleted = 0x0 AND ? BETWEEN ISNULL(S.AvailableFrom, ?) AND ISNULL(S.AvailableTo, ?) " & _
                           "ORDER BY S.SourceName"
                    objParams.Add(New CPDBParameter("@ParentSourceId", DbType.Guid, New Guid(sParentSourceId)))
                    objParams.Add(New CPDBParameter("@EffectiveDate1", DbType.DateTime, dtEffectiveDate))
                    objParams.Add(New CPDBParameter("@EffectiveDate2", DbType.DateTime, dtEffectiveDate))
                    objParams.Add(New CPDBParameter("@EffectiveDate3", DbType.DateTime, dtEffectiveDate))
                    dsSources = objDB.ExecuteDataSet(sSQL, objParams, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)
                End If


            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetSubSourcesForRollUpClassification() -- " & objException.Message, objException)
            Finally
                If objDB IsNot Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try

            Return dsSources

        End Function

        ''' <summary>
        ''' Get parent sources associated with the given classification that can be rolled-down
        ''' </summary>
        ''' <param name="sParentCategoryId" type="string">
        ''' <paramref name="sParentCategoryId">Guid identifying the selected parent classification</paramref>
        ''' </param>
        ''' <param name="dtEffectiveDate" type="DateTime">
        ''' <paramref name="dtEffectiveDate">Date when sources should be evaluated</paramref>
        ''' </param>
        ''' <returns>Dataset of parent funding sources</returns>
        ''' <remarks></remarks>
        Public Function GetParentSourcesForRollDown(ByVal sParentCategoryId As String, ByVal dtEffectiveDate As Date, ByVal sEntityType As String, ByVal iRequestEntity As Boolean) As System.Data.DataSet

            ' Roll-down parent sources for an entity. It is the classification variant plus an
            ' inner join to IP_FundingTargetEntities on the effective-date row's category, so a
            ' parent is kept only if at least one of its dated sub-category rows targets the given
            ' entity type and request flag.
            Dim objDB As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim dsSources As System.Data.DataSet = Nothing
            Dim sSQL As String = String.Empty

            Try

                ' The EffectiveDate <= marker keeps effective-date rows dated no later than the
                ' given date; ActiveRecord = 0x1 drops inactive ones. DISTINCT is needed because
                ' several qualifying rows per parent are expected.
                sSQL = "SELECT DISTINCT S.FundingSourceId, S.SourceName FROM IP_FundingSource S WITH (NOLOCK) " & _
                        "INNER JOIN IP_FundingSourceEffectiveDates FSD WITH (NOLOCK) ON S.FundingSourceId = FSD.ParentSourceId AND S.FundingCategoryId = ? AND S.Deleted = 0x0 AND ? BETWEEN ISNULL(S.AvailableFrom, ?) AND ISNULL(S.AvailableTo, ?) " & _
                         "AND FSD.EffectiveDate <= ? AND FSD.ActiveRecord = 0x1 " & _
                         "INNER JOIN IP_FundingTargetEntities T WITH (NOLOCK) ON FSD.FundingCategoryId = T.FundingCategoryId AND T.EntityType = ? AND T.RequestEntity = ? " & _
                         "ORDER BY S.SourceName"
                ' Marker order: category, three availability dates, the effective-date bound, then
                ' entity type and request flag from the final join.
                objParams.Add(New CPDBParameter("@ParentCategoryId", DbType.Guid, New Guid(sParentCategoryId)))
                objParams.Add(New CPDBParameter("@EffectiveDate1", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate2", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate3", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate4", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EntityType", DbType.String, sEntityType))
                objParams.Add(New CPDBParameter("@RequestEntity", DbType.Boolean, iRequestEntity))
                dsSources = objDB.ExecuteDataSet(sSQL, objParams, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetParentSourcesForRollDown() -- " & objException.Message, objException)
            Finally
                If objDB IsNot Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try
            Return dsSources

        End Function

        ''' <summary>
        ''' Get parent sources associated with the given classification that can be rolled-up
        ''' </summary>
        ''' <param name="sParentCategoryId" type="string">
        ''' <paramref name="sParentCategoryId">Guid identifying the selected parent classification</paramref>
        ''' </param>
        ''' <param name="dtEffectiveDate" type="DateTime">
        ''' <paramref name="dtEffectiveDate">Date when sources should be evaluated</paramref>
        ''' </param>
        ''' <returns>Dataset of parent funding sources</returns>
        ''' <remarks></remarks>
        Public Function GetParentSourcesForRollUp(ByVal sParentCategoryId As String, ByVal dtEffectiveDate As Date, ByVal sEntityType As String, ByVal iRequestEntity As Boolean) As System.Data.DataSet

            ' Roll-up parent sources for an entity. FSD here is a second alias of IP_FundingSource
            ' standing for a child source, so a parent qualifies when it and at least one
            ' undeleted child are both available on the date and that child's category targets the
            ' entity.
            Dim objDB As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim dsSources As System.Data.DataSet = Nothing
            Dim sSQL As String = String.Empty

            Try

                ' Two BETWEEN tests, parent then child, account for six date markers; DISTINCT
                ' collapses parents that have several matching children.
                sSQL = "SELECT DISTINCT S.FundingSourceId, S.SourceName " & _
                       "FROM IP_FundingSource S WITH (NOLOCK) " & _
                       "INNER JOIN IP_FundingSource FSD WITH (NOLOCK) ON S.FundingSourceId = FSD.ParentSourceId AND S.FundingCategoryId = ? " & _
                       "AND S.Deleted = 0x0 AND FSD.Deleted = 0x0 AND ? BETWEEN ISNULL(S.AvailableFrom, ?) AND ISNULL(S.AvailableTo, ?) AND ? BETWEEN ISNULL(FSD.AvailableFrom, ?) AND ISNULL(FSD.AvailableTo, ?) " & _
                       "INNER JOIN IP_FundingTargetEntities T WITH (NOLOCK) ON FSD.FundingCategoryId = T.FundingCategoryId AND T.EntityType = ? AND T.RequestEntity = ? " & _
                       "ORDER BY S.SourceName"
                ' Six identical date values: three for the parent window and three for the child
                ' window, then entity type and request flag.
                objParams.Add(New CPDBParameter("@ParentCategoryId", DbType.Guid, New Guid(sParentCategoryId)))
                objParams.Add(New CPDBParameter("@EffectiveDate1", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate2", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate3", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate4", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate5", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate6", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EntityType", DbType.String, sEntityType))
                objParams.Add(New CPDBParameter("@RequestEntity", DbType.Boolean, iRequestEntity))
                dsSources = objDB.ExecuteDataSet(sSQL, objParams, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetParentSourcesForRollUp() -- " & objException.Message, objException)
            Finally
                If objDB IsNot Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try
            Return dsSources

        End Function

        ''' <summary>
        ''' Get sub-categories associated with the given classification's parent source that can be rolled-down
        ''' </summary>
        ''' <param name="sParentCategoryId" type="string">
        ''' <paramref name="sParentCategoryId">Guid identifying the selected parent classification</paramref>
        ''' </param>
        ''' <param name="sParentSourceId" type="string">
        ''' <paramref name="sParentSourceId">Guid identifying the selected parent source</paramref>
        ''' </param>
        ''' <param name="dtEffectiveDate" type="DateTime">
        ''' <paramref name="dtEffectiveDate">Date when sub-categories should be evaluated</paramref>
        ''' </param>
        ''' <returns>Dataset of sub-categories</returns>
        ''' <remarks>GetEntityCategories function relies on the ordering of the "ORDER BY C.CategoryName" section and the LinkId column
        ''' Do not modify these</remarks>
        Public Function GetSubCategoriesForRollDown(ByVal sParentCategoryId As String, ByVal sParentSourceId As String, ByVal dtEffectiveDate As Date, ByVal sEntityType As String, ByVal iRequestEntity As Boolean) As System.Data.DataSet

            ' Lists the sub-categories under a given parent source and parent category that have
            ' an active effective-date row on or before the date, whose category is undeleted,
            ' available and targeted at the entity type and request flag.
            Dim objDB As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim dsCats As System.Data.DataSet = Nothing
            Dim sSQL As String = String.Empty

            Try

                ' Both parent ids are matched on the effective-date row itself, so a sub-category
                ' recorded under a different parent category is excluded even if the source
                ' matches.
                sSQL = "SELECT DISTINCT C.FundingCategoryId, C.CategoryName FROM IP_FundingCategory C WITH (NOLOCK) " & _
                       "INNER JOIN IP_FundingSourceEffectiveDates FSD WITH (NOLOCK) ON C.FundingCategoryId = FSD.FundingCategoryId " & _
                       "AND FSD.ParentSourceId = ? AND FSD.ParentCategoryId = ? " & _
                       "AND C.Deleted = 0x0 AND ? BETWEEN ISNULL(C.AvailableFrom, ?) AND ISNULL(C.AvailableTo, ?) " & _
                       "AND FSD.EffectiveDate <= ? AND FSD.ActiveRecord = 0x1 " & _
                       "INNER JOIN IP_FundingTargetEntities T WITH (NOLOCK) ON FSD.FundingCategoryId = T.FundingCategoryId AND T.EntityType = ? AND T.RequestEntity = ? " & _
                       "ORDER BY C.CategoryName"
                ' The signature takes category then source, but the markers expect source then
                ' category, so the parameters are added in that order; swapping them would
                ' silently match nothing.
                objParams.Add(New CPDBParameter("@ParentSourceId", DbType.Guid, New Guid(sParentSourceId)))
                objParams.Add(New CPDBParameter("@ParentCategoryId", DbType.Guid, New Guid(sParentCategoryId)))
                objParams.Add(New CPDBParameter("@EffectiveDate1", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate2", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate3", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate4", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EntityType", DbType.String, sEntityType))
                objParams.Add(New CPDBParameter("@RequestEntity", DbType.Boolean, iRequestEntity))
                dsCats = objDB.ExecuteDataSet(sSQL, objParams, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetSubCategoriesForRollDown() -- " & objException.Message, objException)
            Finally
                If objDB IsNot Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try

            Return dsCats

        End Function

        ''' <summary>
        ''' Get sub-categories associated with the given classification's parent source that can be rolled-up
        ''' </summary>
        ''' <param name="sParentCategoryId" type="string">
        ''' <paramref name="sParentCategoryId">Guid identifying the selected parent classification</paramref>
        ''' </param>
        ''' <param name="sParentSourceId" type="string">
        ''' <paramref name="sParentSourceId">Guid identifying the selected parent source</paramref>
        ''' </param>
        ''' <param name="dtEffectiveDate" type="DateTime">
        ''' <paramref name="dtEffectiveDate">Date when sub-categories should be evaluated</paramref>
        ''' </param>
        ''' <returns>Dataset of sub-categories</returns>
        ''' <remarks></remarks>
        Public Function GetSubCategoriesForRollUp(ByVal sParentCategoryId As String, ByVal sParentSourceId As String, ByVal dtEffectiveDate As Date, ByVal sEntityType As String, ByVal iRequestEntity As Boolean) As System.Data.DataSet

            ' Roll-up counterpart of the sub-category lookup. It reads child sources directly from
            ' IP_FundingSource by ParentSourceId and ParentCategoryId and requires both the
            ' category and the child source to be available on the date and undeleted. The child's
            ' category must also target the entity.
            Dim objDB As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim dsCats As System.Data.DataSet = Nothing
            Dim sSQL As String = String.Empty

            Try

                ' The DISTINCT is needed because several child sources can share one category,
                ' which would otherwise repeat the category row.
                sSQL = "SELECT DISTINCT C.FundingCategoryId, C.CategoryName " & _
                       "FROM IP_FundingCategory C WITH (NOLOCK) " & _
                       "INNER JOIN IP_FundingSource S WITH (NOLOCK) ON C.FundingCategoryId = S.FundingCategoryId " & _
                       "AND S.ParentSourceId = ? AND S.ParentCategoryId = ? " & _
                       "AND C.Deleted = 0x0 AND ? BETWEEN ISNULL(C.AvailableFrom, ?) AND ISNULL(C.AvailableTo, ?) " & _
                       "AND ? BETWEEN ISNULL(S.AvailableFrom, ?) AND ISNULL(S.AvailableTo, ?) AND S.Deleted = 0x0 " & _
                       "INNER JOIN IP_FundingTargetEntities T WITH (NOLOCK) ON S.FundingCategoryId = T.FundingCategoryId AND T.EntityType = ? AND T.RequestEntity = ? " & _
                       "ORDER BY C.CategoryName"
                objParams.Add(New CPDBParameter("@ParentSourceId", DbType.Guid, New Guid(sParentSourceId)))
                objParams.Add(New CPDBParameter("@ParentCategoryId", DbType.Guid, New Guid(sParentCategoryId)))
                objParams.Add(New CPDBParameter("@EffectiveDate1", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate2", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate3", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate4", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate5", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate6", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EntityType", DbType.String, sEntityType))
                objParams.Add(New CPDBParameter("@RequestEntity", DbType.Boolean, iRequestEntity))
                dsCats = objDB.ExecuteDataSet(sSQL, objParams, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetSubCategoriesForRollUp() -- " & objException.Message, objException)
            Finally
                If objDB IsNot Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try

            Return dsCats

        End Function

        ''' <summary>
        ''' Get sub-sources associated with the given parent source that can be rolled-down to.
        ''' </summary>
        ''' <param name="sParentSourceId" type="string">
        ''' <paramref name="sParentSourceId">Guid identifying the selected parent source</paramref>
        ''' </param>
        ''' <param name="sFundingCategoryId" type="string">
        ''' <paramref name="sFundingCategoryId">Guid identifying the selected sub-source's funding classification</paramref>
        ''' </param>
        ''' <param name="dtEffectiveDate" type="DateTime">
        ''' <paramref name="dtEffectiveDate">Date when sub-sources should be evaluated</paramref>
        ''' </param>
        ''' <returns>Dataset of sub-sources</returns>
        ''' <remarks>GetEntitySources function relies on the ordering of the "ORDER BY S.SourceName" section and the LinkId column
        ''' Do not modify these</remarks>
        Public Function GetSubSourcesForRollDown(ByVal sParentCategoryId As String, ByVal sParentSourceId As String, ByVal sFundingCategoryId As String, ByVal dtEffectiveDate As Date) As System.Data.DataSet

            ' Same two-step resolution as the classification roll-down lookup, but the effective
            ' date is searched for the combination of parent source, parent category and
            ' sub-category, so different sub-categories under one parent can resolve to different
            ' dates. The second query has no DISTINCT, so duplicate effective-date rows for one
            ' source on that date would produce duplicate rows.
            Dim objDB As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim dsSources As System.Data.DataSet = Nothing
            Dim sSQL As String = String.Empty
            Dim iDR As System.Data.IDataReader = Nothing
            Dim dtEndEffectiveDate As Date = Date.MinValue

            Try
                ' accounts for classifications that associated with no longer selected parents source or category (roll down to different year of the categories) 
                sSQL = "SELECT MAX(EffectiveDate) FROM IP_FundingSourceEffectiveDates WHERE ParentSourceId = ? AND ParentCategoryId = ? AND FundingCategoryId = ? AND EffectiveDate <= ? AND ActiveRecord = 0x1"
                ' Marker order for the MAX query: parent source, parent category, sub-category,
                ' then the upper date bound.
                objParams.Add(New CPDBParameter("@ParentSourceId", DbType.Guid, New Guid(sParentSourceId)))
                objParams.Add(New CPDBParameter("@ParentCategoryId", DbType.Guid, New Guid(sParentCategoryId)))
                objParams.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
                objParams.Add(New CPDBParameter("@EffectiveDate", DbType.DateTime, dtEffectiveDate))
                iDR = objDB.ExecuteReader(sSQL, objParams, System.Data.CommandType.Text, System.Data.CommandBehavior.CloseConnection, 0)
                ' When no row qualifies, the request date is used as the exact match date, which
                ' normally yields an empty result in the second query.
                If iDR.Read() Then
                    If iDR.IsDBNull(0) Then
                        dtEndEffectiveDate = dtEffectiveDate
                    Else
                        dtEndEffectiveDate = iDR.GetDateTime(0)
                    End If
                Else
                    dtEndEffectiveDate = dtEffectiveDate
                End If
                objParams.Clear()

                ' Returns each source with its allocation percentage scaled by 100, for example
                ' 0.5 stored becomes 50. The source's availability window is checked against the
                ' request date, and the effective-date row against the resolved date.
                sSQL = "SELECT S.FundingSourceId, S.SourceName, FSD.Percentage*100 AS Percentage FROM IP_FundingSource S WITH (NOLOCK) " & _
                       "INNER JOIN IP_FundingSourceEffectiveDates FSD WITH (NOLOCK) ON S.FundingSourceId = FSD.FundingSourceId " & _
                       "AND FSD.ParentSourceId = ? AND FSD.ParentCategoryId = ? AND FSD.FundingCategoryId = ? " & _
                       "AND ? BETWEEN ISNULL(S.AvailableFrom, ?) AND ISNULL(S.AvailableTo, ?) " & _
                       "AND S.Deleted = 0x0 AND FSD.EffectiveDate = ? AND FSD.ActiveRecord = 0x1 " & _
                       "ORDER BY S.SourceName"
                objParams.Add(New CPDBParameter("@ParentSourceId", DbType.Guid, New Guid(sParentSourceId)))
                objParams.Add(New CPDBParameter("@ParentCategoryId", DbType.Guid, New Guid(sParentCategoryId)))
                objParams.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
                objParams.Add(New CPDBParameter("@EffectiveDate1", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate2", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate3", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate4", DbType.DateTime, dtEndEffectiveDate))
                dsSources = objDB.ExecuteDataSet(sSQL, objParams, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetSubSourcesForRollDown() -- " & objException.Message, objException)
            Finally
                If iDR Is Nothing = False Then
                    iDR.Close()
                    iDR.Dispose()
                    iDR = Nothing
                End If
                If objDB IsNot Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try

            Return dsSources

        End Function

        ''' <summary>
        ''' Get sub-sources associated with the given parent source and funding category that can be rolled-up to.
        ''' </summary>
        ''' <param name="sParentSourceId" type="string">
        ''' <paramref name="sParentSourceId">Guid identifying the selected parent source</paramref>
        ''' </param>
        ''' <param name="sFundingCategoryId" type="string">
        ''' <paramref name="sFundingCategoryId">Guid identifying the selected sub-source's funding classification</paramref>
        ''' </param>
        ''' <param name="dtEffectiveDate" type="DateTime">
        ''' <paramref name="dtEffectiveDate">Date when sub-sources should be evaluated</paramref>
        ''' </param>
        ''' <returns>Dataset of sub-sources</returns>
        ''' <remarks></remarks>
        Public Function GetSubSourcesForRollUp(ByVal sParentCategoryId As String, ByVal sParentSourceId As String, ByVal sFundingCategoryId As String, ByVal dtEffectiveDate As Date) As System.Data.DataSet

            ' Roll-up sub-sources: undeleted children of the parent source that are recorded under
            ' the given parent category and belong to the given funding category, available on the
            ' date. No percentages are returned, since no effective-date rows are read.
            Dim objDB As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim dsSources As System.Data.DataSet = Nothing
            Dim sSQL As String = String.Empty

            Try

                sSQL = "SELECT S.FundingSourceId, S.SourceName FROM IP_FundingSource S WITH (NOLOCK) " & _
                       "WHERE S.ParentSourceId = ? AND S.ParentCategoryId = ? AND S.FundingCategoryId = ? AND ? BETWEEN ISNULL(S.AvailableFrom, ?) AND ISNULL(S.AvailableTo, ?) " & _
                       "AND S.Deleted = 0x0 ORDER BY S.SourceName"
                objParams.Add(New CPDBParameter("@ParentSourceId", DbType.Guid, New Guid(sParentSourceId)))
                objParams.Add(New CPDBParameter("@ParentCategoryId", DbType.Guid, New Guid(sParentCategoryId)))
                objParams.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
                objParams.Add(New CPDBParameter("@EffectiveDate1", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate2", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate3", DbType.DateTime, dtEffectiveDate))
                dsSources = objDB.ExecuteDataSet(sSQL, objParams, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetSubSourcesForRollUp() -- " & objException.Message, objException)
            Finally
                If objDB IsNot Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try

            Return dsSources

        End Function

        ''' <summary>
        ''' Restricted variant of the roll-up sub-source query; a non-empty sRestrictedGUIDs keeps
        ''' only sources whose GUID text occurs in it (substring match via CHARINDEX), while an
        ''' empty string falls back to the unrestricted query and Nothing throws on .Length.
        ''' </summary>
        Public Function GetSubSourcesForRollUp(ByVal sParentCategoryId As String, ByVal sParentSourceId As String, ByVal sFundingCategoryId As String, ByVal dtEffectiveDate As Date, ByVal sRestrictedGUIDs As String) As System.Data.DataSet

            Dim objDB As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim dsSources As System.Data.DataSet = Nothing
            Dim sSQL As String = String.Empty

            Try
                If sRestrictedGUIDs.Length > 0 Then
                    sSQL = "SELECT S.FundingSourceId, S.SourceName FROM IP_FundingSource S WITH (NOLOCK) " & _
                           "WHERE S.ParentSourceId = ? AND S.ParentCategoryId = ? AND S.FundingCategoryId = ? AND ? BETWEEN ISNULL(S.AvailableFrom, ?) AND ISNULL(S.AvailableTo, ?) " & _
                           "AND S.Deleted = 0x0 AND CHARINDEX(CAST(S.FundingSourceID AS VARCHAR(40)), ?) > 0" & _
                           "ORDER BY S.SourceName"
                    objParams.Add(New CPDBParameter("@ParentSourceId", DbType.Guid, New Guid(sParentSourceId)))
                    objParams.Add(New CPDBParameter("@ParentCategoryId", DbType.Guid, New Guid(sParentCategoryId)))
                    objParams.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
                    objParams.Add(New CPDBParameter("@EffectiveDate1", DbType.DateTime, dtEffectiveDate))
                    objParams.Add(New CPDBParameter("@EffectiveDate2", DbType.DateTime, dtEffectiveDate))
                    objParams.Add(New CPDBParameter("@EffectiveDate3", DbType.DateTime, dtEffectiveDate))
                    objParams.Add(New CPDBParameter("@sRestrictedGUIDs", DbType.String, sRestrictedGUIDs))
                    dsSources = objDB.ExecuteDataSet(sSQL, objParams, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)
                Else
                    sSQL = "SELECT S.FundingSourceId, S.SourceName FROM IP_FundingSource S WITH (NOLOCK) " & _
                           "WHERE S.ParentSourceId = ? AND S.ParentCategoryId = ? AND S.FundingCategoryId = ? AND ? BETWEEN ISNULL(S.AvailableFrom, ?) AND ISNULL(S.AvailableTo, ?) " & _
                           "AND S.Deleted = 0x0 ORDER BY S.SourceName"
                    objParams.Add(New CPDBParameter("@ParentSourceId", DbType.Guid, New Guid(sParentSourceId)))
                    objParams.Add(New CPDBParameter("@ParentCategoryId", DbType.Guid, New Guid(sParentCategoryId)))
                    objParams.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
                    objParams.Add(New CPDBParameter("@EffectiveDate1", DbType.DateTime, dtEffectiveDate))
                    objParams.Add(New CPDBParameter("@EffectiveDate2", DbType.DateTime, dtEffectiveDate))
                    objParams.Add(New CPDBParameter("@EffectiveDate3", DbType.DateTime, dtEffectiveDate))
                    dsSources = objDB.ExecuteDataSet(sSQL, objParams, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)
                End If
            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetSubSourcesForRollUp() -- " & objException.Message, objException)
            Finally
                If objDB IsNot Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try

            Return dsSources
        End Function

        ''' <summary>
        ''' Get categories associated with the given effective date for entity type, that have 
        ''' one level funding sources.
        ''' </summary>
        ''' <param name="dtEffectiveDate" type="DateTime">
        ''' <paramref name="dtEffectiveDate">Date when categories should be evaluated</paramref>
        ''' </param>
        ''' <returns>Dataset of categories</returns>
        ''' <remarks>Gets a list of categories based on effective date and allowed to be associated at top level</remarks>
        Public Function GetEntityOneLevelCategories(ByVal dtEffectiveDate As Date, ByVal sEntityType As String, ByVal iRequestEntity As Boolean) As System.Data.DataSet

            ' Thin wrapper around the IP_GetEntityOneLevelCategories stored procedure; all
            ' filtering happens there, with date, entity type and request flag passed by name.
            Dim objDB As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim dsCats As System.Data.DataSet = Nothing

            Try

                objParams.Add(New CPDBParameter("@EffectiveDate", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EntityType", DbType.String, sEntityType))
                objParams.Add(New CPDBParameter("@RequestEntity", DbType.Boolean, iRequestEntity))
                dsCats = objDB.ExecuteDataSet("IP_GetEntityOneLevelCategories", objParams, System.Data.CommandType.StoredProcedure, System.Data.MissingSchemaAction.Add, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetEntityOneLevelCategories() -- " & objException.Message, objException)
            Finally
                If objDB IsNot Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try

            Return dsCats

        End Function

        ''' <summary>
        ''' Get sources associated with the given category that can be rolled-down to.
        ''' </summary>
        ''' <param name="sFundingCategoryId" type="string">
        ''' <paramref name="sFundingCategoryId">Guid identifying the selected classification</paramref>
        ''' </param>
        ''' <returns>Dataset of sub-sources</returns>
        ''' <remarks>GetEntitySources function relies on the ordering of the "ORDER BY S.SourceName" section and the LinkId column
        ''' Do not modify these</remarks>
        Public Function GetEntityOneLevelSources(ByVal sFundingCategoryId As String, ByVal dtEffectiveDate As Date, ByVal sRestrictedGUIDs As String) As System.Data.DataSet

            ' Lists undeleted sources of one category available on the date, with no parent-source
            ' level involved. A non-empty sRestrictedGUIDs narrows the result to sources whose
            ' GUID text appears in that string; an empty string returns them all.
            Dim objDB As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim dsSources As System.Data.DataSet = Nothing
            Dim sSQL As String = String.Empty

            Try
                ' Nothing for sRestrictedGUIDs throws here, and the error is rethrown wrapped;
                ' callers wanting no restriction must pass an empty string or use the two-argument
                ' overload.
                If sRestrictedGUIDs.Length > 0 Then
                    sSQL = "SELECT S.FundingSourceId, S.SourceName FROM IP_FundingSource S WITH (NOLOCK) " & _
                           "WHERE S.FundingCategoryId = ? AND S.Deleted = 0x0 AND ? BETWEEN ISNULL(S.AvailableFrom, ?) AND ISNULL(S.AvailableTo, ?) " & _
                           "AND CHARINDEX(CAST(S.FundingSourceID AS VARCHAR(40)), ?) > 0" & _
                           "ORDER BY S.SourceName"
                    objParams.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
                    objParams.Add(New CPDBParameter("@EffectiveDate1", DbType.DateTime, dtEffectiveDate))
                    objParams.Add(New CPDBParameter("@EffectiveDate2", DbType.DateTime, dtEffectiveDate))
                    objParams.Add(New CPDBParameter("@EffectiveDate3", DbType.DateTime, dtEffectiveDate))
                    objParams.Add(New CPDBParameter("@sRestrictedGUIDs", DbType.String, sRestrictedGUIDs))
                    dsSources = objDB.ExecuteDataSet(sSQL, objParams, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)
                Else
                    sSQL = "SELECT S.FundingSourceId, S.SourceName FROM IP_FundingSource S WITH (NOLOCK) " & _
                           "WHERE S.FundingCategoryId = ? AND S.Deleted = 0x0 AND ? BETWEEN ISNULL(S.AvailableFrom, ?) AND ISNULL(S.AvailableTo, ?) " & _
                           "ORDER BY S.SourceName"
                    objParams.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
                    objParams.Add(New CPDBParameter("@EffectiveDate1", DbType.DateTime, dtEffectiveDate))
                    objParams.Add(New CPDBParameter("@EffectiveDate2", DbType.DateTime, dtEffectiveDate))
                    objParams.Add(New CPDBParameter("@EffectiveDate3", DbType.DateTime, dtEffectiveDate))
                    dsSources = objDB.ExecuteDataSet(sSQL, objParams, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)
                End If

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetEntityOneLevelSources() -- " & objException.Message, objException)
            Finally
                If objDB IsNot Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try

            Return dsSources

        End Function

        ''' <summary>
        ''' Unrestricted form of the one-level source lookup, the same query as the empty-list
        ''' branch of the three-argument overload.
        ''' </summary>
        Public Function GetEntityOneLevelSources(ByVal sFundingCategoryId As String, ByVal dtEffectiveDate As Date) As System.Data.DataSet

            Dim objDB As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim dsSources As System.Data.DataSet = Nothing
            Dim sSQL As String = String.Empty

            Try

                sSQL = "SELECT S.FundingSourceId, S.SourceName FROM IP_FundingSource S WITH (NOLOCK) " & _
                       "WHERE S.FundingCategoryId = ? AND S.Deleted = 0x0 AND ? BETWEEN ISNULL(S.AvailableFrom, ?) AND ISNULL(S.AvailableTo, ?) " & _
                       "ORDER BY S.SourceName"
                objParams.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, New Guid(sFundingCategoryId)))
                objParams.Add(New CPDBParameter("@EffectiveDate1", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate2", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate3", DbType.DateTime, dtEffectiveDate))
                dsSources = objDB.ExecuteDataSet(sSQL, objParams, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetEntityOneLevelSources() -- " & objException.Message, objException)
            Finally
                If objDB IsNot Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try

            Return dsSources

        End Function

        ''' <summary>
        ''' Check if the categories/sources selected for funding association are valid
        ''' </summary>
        ''' <param name="sParentCategoryId" type="string">
        ''' <paramref name="sParentCategoryId">selected funding parent category id GUID. If it is emtpy, then it is top level source category selected</paramref>
        ''' </param>
        ''' <param name="sParentSourceId" type="string">
        ''' <paramref name="sParentSourceId">selected funding parent source id GUID. If it is emtpy, then it is top level source category selected</paramref>
        ''' </param>
        ''' <param name="sCategoryId" type="string">
        ''' <paramref name="sCategoryId">selected funding category id GUID. If it is emtpy, then it is top level source category selected</paramref>
        ''' </param>
        ''' <param name="dtEffectiveDate" type="DateTime">
        ''' <paramref name="dtEffectiveDate">Date when the items are being approved</paramref>
        ''' </param>
        ''' <returns> true if the selected categories or sources are valid</returns>
        ''' <remarks></remarks>
        Public Function AreItemsAvailable(ByVal sParentCategoryId As String, ByVal sParentSourceId As String, ByVal sCategoryId As String, ByVal dtEffectiveDate As Date, ByVal sEntityType As String, ByVal iRequestEntity As Boolean) As Boolean

            ' Checks, at a date, that a chosen category/source combination is still usable for an
            ' entity type and request flag; it returns True as soon as the chosen query yields a
            ' row. Which check runs depends on which ids are empty, and empty here means exactly
            ' "", since Nothing also compares equal to "" in VB.
            Dim objDB As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty
            Dim iDR As System.Data.IDataReader = Nothing
            Dim bIsAvailable As Boolean = False

            Try

                ' No category chosen: checks the source in sParentSourceId itself, requiring it to
                ' be undeleted, available and in a category that targets the entity.
                ' sParentCategoryId is not consulted in this branch.
                If sCategoryId = "" Then
                    sSQL = "SELECT TOP 1 1 FROM IP_FundingSource S WITH (NOLOCK) " & _
                           "INNER JOIN IP_FundingTargetEntities T WITH (NOLOCK) ON S.FundingCategoryId = T.FundingCategoryId " & _
                           "WHERE S.FundingSourceId = ? AND S.Deleted = 0x0 AND T.EntityType = ? AND T.RequestEntity = ? AND ? BETWEEN ISNULL(S.AvailableFrom, ?) AND ISNULL(S.AvailableTo, ?)"
                    objParams.Add(New CPDBParameter("@FundingSourceId", DbType.Guid, New Guid(sParentSourceId)))
                ElseIf sParentCategoryId = "" Then
                    ' Category chosen without a parent category: checks that the category is
                    ' undeleted, available and targeted at the entity; the source ids are not
                    ' consulted.
                    sSQL = "SELECT TOP 1 1 FROM IP_FundingCategory C WITH (NOLOCK) " & _
                           "INNER JOIN IP_FundingTargetEntities T WITH (NOLOCK) ON C.FundingCategoryId = T.FundingCategoryId " & _
                           "WHERE C.FundingCategoryId = ? AND C.Deleted = 0x0 AND T.EntityType = ? AND T.RequestEntity = ? AND ? BETWEEN ISNULL(C.AvailableFrom, ?) AND ISNULL(C.AvailableTo, ?)"
                    objParams.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, New Guid(sCategoryId)))
                Else
                    ' Both set: the category and its own ParentCategoryId must each have a target
                    ' row for the same entity type and request flag. The parent category comes
                    ' from the category row, not from sParentCategoryId, which serves only to
                    ' choose this branch.
                    sSQL = "SELECT TOP 1 1 FROM IP_FundingCategory C WITH (NOLOCK) " & _
                           "INNER JOIN IP_FundingTargetEntities T1 WITH (NOLOCK) ON C.FundingCategoryId = T1.FundingCategoryId " & _
                           "INNER JOIN IP_FundingTargetEntities T2 WITH (NOLOCK) ON C.ParentCategoryId = T2.FundingCategoryId " & _
                           "WHERE C.FundingCategoryId = ? AND T1.EntityType = ? AND T1.RequestEntity = ? AND T2.EntityType = ? AND T2.RequestEntity = ? " & _
                           "AND C.Deleted = 0x0 AND ? BETWEEN ISNULL(C.AvailableFrom, ?) AND ISNULL(C.AvailableTo, ?)"
                    objParams.Add(New CPDBParameter("@FundingCategoryId", DbType.Guid, New Guid(sCategoryId)))
                    objParams.Add(New CPDBParameter("@EntityType1", DbType.String, sEntityType))
                    objParams.Add(New CPDBParameter("@RequestEntity1", DbType.Boolean, iRequestEntity))
                End If

                ' These five parameters are shared by all three branches and follow the
                ' branch-specific ones, matching the trailing markers that each query text ends
                ' with. The third branch already added a first entity-type/flag pair for T1, so
                ' this pair feeds T2.
                objParams.Add(New CPDBParameter("@EntityType", DbType.String, sEntityType))
                objParams.Add(New CPDBParameter("@RequestEntity", DbType.Boolean, iRequestEntity))
                objParams.Add(New CPDBParameter("@EffectiveDate1", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate2", DbType.DateTime, dtEffectiveDate))
                objParams.Add(New CPDBParameter("@EffectiveDate3", DbType.DateTime, dtEffectiveDate))
                iDR = objDB.ExecuteReader(sSQL, objParams, System.Data.CommandType.Text, System.Data.CommandBehavior.CloseConnection, 0)
                ' A single row is enough; TOP 1 1 in every branch limits the result to at most one
                ' row anyway.
                If iDR.Read() Then
                    bIsAvailable = True
                End If

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("AreItemsAvailable() -- " & objException.Message, objException)
            Finally
                If iDR Is Nothing = False Then
                    iDR.Close()
                    iDR.Dispose()
                    iDR = Nothing
                End If
                If objDB IsNot Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try

            Return bIsAvailable

        End Function

        ''' <summary>
        ''' Check if the given parent entity has any funding associations
        ''' </summary>
        ''' <returns>True if the parent entity is associated</returns>
        ''' <remarks></remarks>
        Public Function IsParentEntityAssociated(ByVal sParentEntityId As String, ByVal sEntityType As String, ByVal iRequestEntity As Boolean) As Boolean
            ' Returns True when the entity has at least one row in its entity-level link table.
            ' The request flag takes precedence over sEntityType. Any type other than OPP or BGT,
            ' for example PRJ, TSK or MTR, is checked against the project link table.
            Dim objData As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty
            Dim iDR As System.Data.IDataReader = Nothing
            Dim bIsAssociated As Boolean = False

            Try
                ' With the flag set, the request link table is used whatever sEntityType says.
                If iRequestEntity Then
                    sSQL = "SELECT TOP 1 1 FROM IP_RequestSourceLink WITH (NOLOCK) WHERE RequestId = ?"
                Else
                    If sEntityType = "OPP" Then
                        sSQL = "SELECT TOP 1 1 FROM IP_OpportunitySourceLink WITH (NOLOCK) WHERE OpportunityId = ?"
                    ElseIf sEntityType = "BGT" Then
                        sSQL = "SELECT TOP 1 1 FROM IP_BudgetSourceLink WITH (NOLOCK) WHERE BudgetId = ?"
                    Else
                        ' Catch-all branch: TSK and MTR also land here and are looked up by
                        ' ProjectId, so the id passed for them must be a project id to match.
                        sSQL = "SELECT TOP 1 1 FROM IP_ProjectSourceLink WITH (NOLOCK) WHERE ProjectId = ?"
                    End If
                End If

                objParams.Add(New CPDBParameter("@ParentEntityId", DbType.Guid, New Guid(sParentEntityId)))

                iDR = objData.ExecuteReader(sSQL, objParams, System.Data.CommandType.Text, System.Data.CommandBehavior.CloseConnection, 0)

                ' Only the presence of a row matters; its value is never read.
                If iDR.Read() Then
                    bIsAssociated = True
                End If

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("IsParentEntityAssociated() -- " & objException.Message, objException)
            Finally
                If iDR Is Nothing = False Then
                    iDR.Close()
                    iDR.Dispose()
                    iDR = Nothing
                End If
                If objData IsNot Nothing Then
                    objData.ReleaseObjects()
                    objData = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try
            Return bIsAssociated
        End Function

        ''' <summary>
        ''' Save the funding sources associated with the given parent
        ''' </summary>
        ''' <param name="sParentId" type="String">
        ''' <paramref name="sParentId">Id of the parent entity</paramref>
        ''' </param>
        ''' <param name="sChildId" type="String">
        ''' <paramref name="sChildId">Id of the child fixed fee, expense, product or service</paramref>
        ''' </param>
        ''' <param name="sEntityType" type="String">
        ''' <paramref name="sEntityType">Type of entity being saved (PRJ, OPP, BGT)</paramref>
        ''' </param>
        ''' <param name="iRequestEntity" type="Boolean">
        ''' <paramref name="iRequestEntity">ParentId is a requestelement</paramref>
        ''' </param>
        ''' <param name="sXML" type="String">
        ''' <paramref name="sXML">Associated Funding xml</paramref>
        ''' </param>
        ''' <remarks></remarks>
        Public Sub SaveItemFundingAssociation(ByVal sParentId As String, ByVal sChildId As String, ByVal sEntityType As String, ByVal iRequestEntity As Boolean, ByVal sUserId As String, ByVal sXML As String, Optional ByVal sRevisionId As String = Nothing)
            ' Passes all identifiers and the association XML to a save procedure, which does the
            ' actual insert/update work. Budget-line types (BGTF, BGTP, BGTE, BGTS) run the
            ' tilde-named procedure that PrepareEnvironment registers, resolved through
            ' ParseQueryForTempDb with the user id and the parent id. All other types run
            ' IP_SaveItemFundingAssociation directly.
            Dim objDB As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList

            Try
                objParams.Add(New CPDBParameter("@ParentId", DbType.Guid, New Guid(sParentId)))
                ' An empty child id is sent as a database NULL, which is how saves for the parent
                ' entity itself are passed. Nothing for sChildId throws on .Length and is rethrown
                ' wrapped.
                If sChildId.Length = 0 Then
                    objParams.Add(New CPDBParameter("@ChildId", DbType.Guid, DBNull.Value))
                Else
                    objParams.Add(New CPDBParameter("@ChildId", DbType.Guid, New Guid(sChildId)))
                End If
                objParams.Add(New CPDBParameter("@EntityType", DbType.String, sEntityType))
                objParams.Add(New CPDBParameter("@RequestEntity", DbType.Boolean, iRequestEntity))
                objParams.Add(New CPDBParameter("@UserId", DbType.Guid, New Guid(sUserId)))
                objParams.Add(New CPDBParameter("@STRXML", DbType.String, sXML))
                ' The revision id is optional: Nothing or "" become NULL, and any other value must
                ' parse as a GUID.
                If String.IsNullOrEmpty(sRevisionId) Then
                    objParams.Add(New CPDBParameter("@RevisionId", DbType.Guid, DBNull.Value))
                Else
                    objParams.Add(New CPDBParameter("@RevisionId", DbType.Guid, New Guid(sRevisionId)))
                End If

                ' The GUIDs given to ParseQueryForTempDb are the user id and the parent id, in
                ' that order, matching the resource/id pair that PrepareEnvironment registers
                ' under.
                If sEntityType = "BGTF" Or sEntityType = "BGTP" Or sEntityType = "BGTE" Or sEntityType = "BGTS" Then
                    objDB.ExecuteNonQuery(TempDbUtility.ParseQueryForTempDb("[~IP_SaveItemFundingAssociation]", New Guid(sUserId), New Guid(sParentId), True) _
                                          , objParams, System.Data.CommandType.StoredProcedure, 0)
                Else
                    objDB.ExecuteNonQuery("IP_SaveItemFundingAssociation", objParams, System.Data.CommandType.StoredProcedure, 0)
                End If

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("SaveItemFundingAssociation() -- " & objException.Message, objException)
            Finally
                If objDB IsNot Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try
        End Sub


        ''' <summary>
        ''' Determine if request type change is allowed
        ''' </summary>
        ''' <returns>true if change is allowed</returns>
        ''' <remarks></remarks>
        Public Function RequestTypeChangeAllowed(ByVal sRequestId As String, ByVal sNewType As String) As Boolean

            ' Decides whether a request can switch to type sNewType without orphaning funding
            ' links. Every category used by the request's links, whether as a category or as a
            ' parent category, must be among the categories that target the new type as a request
            ' entity. For example, links using {A, B} under a type allowing {A, C} fail on B and
            ' return False. The check runs first on request-level links, then on demand links, and
            ' stops at the first missing category. A request with no links of either kind returns
            ' True.
            Dim bCanChange As Boolean = True
            Dim dsRequestAssociatedCats As New DataSet
            Dim dsRequestTypeAvailableCats As New DataSet
            Dim dtRequestAssociatedCats As New DataTable
            Dim iCatRow As DataRow
            Dim sSearchKey As String = String.Empty

            Try

                ' Skipped when the request has no request-level links, which keeps the default
                ' True for this stage.
                If IsEntityAssociated(sRequestId, "REQ") Then
                    dsRequestAssociatedCats = GetAssociatedCategoriesForId(sRequestId, "REQ")
                    dsRequestTypeAvailableCats = GetCategoriesForRequestType(sNewType)
                    dtRequestAssociatedCats = dsRequestAssociatedCats.Tables(0)

                    For Each iCatRow In dtRequestAssociatedCats.Rows
                        ' The DataTable.Select filter compares the available-categories table's
                        ' FundingCategoryId column to the GUID text of the associated row's first
                        ' column; an empty match array means the new type does not allow that
                        ' category.
                        sSearchKey = " FundingCategoryId='" & iCatRow(0).ToString & "'"
                        If dsRequestTypeAvailableCats.Tables(0).Select(sSearchKey, "").Length = 0 Then
                            bCanChange = False
                            Exit For
                        End If
                    Next

                End If

                ' The demand check runs only when the request-level check passed; it uses the
                ' IP_RequestDemandSourceLink table, also keyed by RequestId, and reloads the
                ' allowed categories for the same type.
                If bCanChange Then
                    If IsEntityAssociated(sRequestId, "Demand") Then
                        dsRequestAssociatedCats = GetAssociatedCategoriesForId(sRequestId, "Demand")
                        dsRequestTypeAvailableCats = GetCategoriesForRequestType(sNewType)
                        dtRequestAssociatedCats = dsRequestAssociatedCats.Tables(0)

                        For Each iCatRow In dtRequestAssociatedCats.Rows
                            sSearchKey = " FundingCategoryId='" & iCatRow(0).ToString & "'"
                            If dsRequestTypeAvailableCats.Tables(0).Select(sSearchKey, "").Length = 0 Then
                                bCanChange = False
                                Exit For
                            End If
                        Next

                    End If
                End If


            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("RequestTypeChangeAllowed() -- " & objException.Message, objException)
            Finally
                ' Disposes whichever datasets the lookups returned. The initial empty datasets
                ' replaced by those lookups are not disposed here.
                If dsRequestAssociatedCats IsNot Nothing Then
                    dsRequestAssociatedCats.Dispose()
                    dsRequestAssociatedCats = Nothing
                End If
                If dsRequestTypeAvailableCats IsNot Nothing Then
                    dsRequestTypeAvailableCats.Dispose()
                    dsRequestTypeAvailableCats = Nothing
                End If
            End Try

            Return bCanChange

        End Function


        ''' <summary>
        ''' Returns True when the link table chosen by sType has a row for the request. REQ reads
        ''' IP_RequestSourceLink and Demand reads IP_RequestDemandSourceLink; both match on
        ''' RequestId. Any other sType leaves the table and key empty, so the text is malformed,
        ''' execution fails, and the error surfaces wrapped.
        ''' </summary>
        Public Function IsEntityAssociated(ByVal sEntityId As String, ByVal sType As String) As Boolean
            Dim objData As DBAccess = New DBAccess
            Dim iDR As System.Data.IDataReader = Nothing
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty
            Dim bIsEntityAssociated As Boolean = False
            Dim sEntityTable As String = String.Empty
            Dim sEntityKey As String = String.Empty

            Try
                If sType = "REQ" Then
                    sEntityTable = "IP_RequestSourceLink"
                    sEntityKey = "RequestId"
                ElseIf sType = "Demand" Then
                    sEntityTable = "IP_RequestDemandSourceLink"
                    sEntityKey = "RequestId"
                End If

                ' The table and column names are concatenated into the text because markers can
                ' only carry values; both come from the fixed literals above, never from the
                ' caller.
                sSQL = "SELECT TOP 1 1 FROM " & sEntityTable & " with(nolock) WHERE " & sEntityKey & "=?"
                objParams.Add(New CPDBParameter("@EntityId", DbType.Guid, New Guid(sEntityId)))

                iDR = objData.ExecuteReader(sSQL, objParams, System.Data.CommandType.Text, System.Data.CommandBehavior.CloseConnection, 0)

                If iDR.Read() Then
                    bIsEntityAssociated = True
                End If

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("IsEntityAssociated() -- " & objException.Message, objException)
            Finally
                If iDR Is Nothing = False Then
                    iDR.Close()
                    iDR.Dispose()
                    iDR = Nothing
                End If
                If objData IsNot Nothing Then
                    objData.ReleaseObjects()
                    objData = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try
            Return bIsEntityAssociated
        End Function

        ''' <summary>
        ''' Set the enddate for request associations when request is canceled/declined.
        ''' </summary>
        ''' <param name="sRequestId" type="String">
        ''' <paramref name="sRequestId">Request to be canceled/declined.</paramref>
        ''' </param>
        ''' <remarks></remarks>
        Public Sub DeleteFundingSourceAssociationOnRequest(ByVal sRequestId As String)
            ' Marks every demand link of a request as deleted in the Wrk table in one batch. First
            ' it copies main-table demand links into IP_RequestDemandWrkSourceLink for demand
            ' lines that have no Wrk rows yet, so those lines get a Wrk copy to mark. Then it sets
            ' UserAction to 'D' on all Wrk rows of the request. GetItemAssociation's Demand query
            ' hides these marked rows. Nothing in this method touches end dates.
            Dim objData As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty

            Try

                ' The copy is filtered per demand line, not per link: a line that already has any
                ' Wrk row gets none of its main rows copied, while
                ' InsertTmpRequestDemandAssociation merges per link id. The three markers are the
                ' request id for the copy, the request id for the exclusion subquery, and the
                ' request id for the update.
                sSQL = "Insert into IP_RequestDemandWrkSourceLink(RequestDemandSourceLinkId, RequestId, RequestDemandId, FundingCategoryId, FundingSourceId, ParentFundingCategoryId, ParentFundingSourceId, FundingPercentage, FundingLinkStartDate, FundingLinkEndDate, UserAction) Select RequestDemandSourceLinkId, RequestId, RequestDemandId, FundingCategoryId, FundingSourceId, ParentFundingCategoryId, ParentFundingSourceId, FundingPercentage, FundingLinkStartDate, FundingLinkEndDate, '' From IP_RequestDemandSourceLink Where Requestid=? and RequestDemandId not in (select RequestDemandId from IP_RequestDemandWrkSourceLink WITH (NOLOCK) where Requestid=?); Update IP_RequestDemandWrkSourceLink Set UserAction='D' WHERE RequestId=?"
                objParams.Add(New CPDBParameter("@RequestId", DbType.Guid, New Guid(sRequestId)))
                objParams.Add(New CPDBParameter("@RequestId1", DbType.Guid, New Guid(sRequestId)))
                objParams.Add(New CPDBParameter("@RequestId2", DbType.Guid, New Guid(sRequestId)))

                ' ExecuteScalar is used only to run the batch; its return value is discarded.
                objData.ExecuteScalar(sSQL, objParams, System.Data.CommandType.Text, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("DeleteFundingSourceAssociationOnRequest() -- " & objException.Message, objException)
            Finally
                If objData IsNot Nothing Then
                    objData.ReleaseObjects()
                    objData = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Cleanup Request Funding Association
        ''' </summary>
        ''' <param name="sRequestId" type="String">
        ''' <paramref name="sRequestId">Request to be canceled/converted.</paramref>
        ''' </param>
        ''' <remarks></remarks>
        Public Sub DeleteFundingSourceAssociationOnRequestDemand(ByVal sRequestId As String)
            ' Removes all Wrk demand link rows for the request, both rows marked 'D' and unmarked
            ' edits. Main link rows in IP_RequestDemandSourceLink are left untouched.
            Dim objData As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty

            Try

                sSQL = "DELETE FROM IP_RequestDemandWrkSourceLink WHERE RequestId=?"
                objParams.Add(New CPDBParameter("@RequestId", DbType.Guid, New Guid(sRequestId)))
                objData.ExecuteScalar(sSQL, objParams, System.Data.CommandType.Text, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("DeleteFundingSourceAssociationOnRequestDemand() -- " & objException.Message, objException)
            Finally
                If objData IsNot Nothing Then
                    objData.ReleaseObjects()
                    objData = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Delete records from FSAssociation tables
        ''' </summary>
        ''' <param name="sOpportunityId">OpportunityId or record to be deleted from tables.</param>
        ''' <remarks></remarks>
        Public Sub DeleteFSAOppTmpRecord(ByVal sOpportunityId As String)
            ' Clears the Wrk link rows of all four opportunity line kinds for one opportunity in a
            ' single batch, so a later InsertTmp call copies fresh rows from the main tables
            ' again.
            Dim objData As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty

            Try
                ' Four DELETE statements, one marker each, hence four copies of the same GUID; the
                ' Clear on a new list has no effect.
                sSQL = "DELETE FROM IP_OppDetailWrkSourceLink WHERE OpportunityId=?;DELETE FROM IP_OppExpenseWrkSourceLink WHERE OpportunityId=?;DELETE FROM IP_OppFixedFeeWrkSourceLink WHERE OpportunityId=?;DELETE FROM IP_OppServiceWrkSourceLink WHERE OpportunityId=?;"
                objParams.Clear()
                objParams.Add(New CPDBParameter("@sOpportunityId", DbType.Guid, New Guid(sOpportunityId)))
                objParams.Add(New CPDBParameter("@sOpportunityId1", DbType.Guid, New Guid(sOpportunityId)))
                objParams.Add(New CPDBParameter("@sOpportunityId2", DbType.Guid, New Guid(sOpportunityId)))
                objParams.Add(New CPDBParameter("@sOpportunityId3", DbType.Guid, New Guid(sOpportunityId)))
                objData.ExecuteScalar(sSQL, objParams, System.Data.CommandType.Text, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("DeleteFSAOppTmpRecord() -- " & objException.Message, objException)
            Finally
                If objData IsNot Nothing Then
                    objData.ReleaseObjects()
                    objData = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Delete records from FSAssociation tables
        ''' </summary>
        ''' <param name="sBudgetId">BudgetId or record to be deleted from tables.</param>
        ''' <remarks></remarks>
        Public Sub DeleteFSABGTTmpRecord(ByVal sBudgetId As String, sResourceId As String)
            ' Budget counterpart of the opportunity cleanup. It clears the four tilde line tables
            ' for one budget through ParseQueryForTempDb, keyed by the resource GUID and the
            ' budget GUID. The resource id is used only for that call, not in any filter.
            Dim objData As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty

            Try
                sSQL = "DELETE FROM [~IP_BudgetProductWrkSourceLink] WHERE BudgetId=?;DELETE FROM [~IP_BudgetExpenseWrkSourceLink] WHERE BudgetId=?;" &
                    "DELETE FROM [~IP_BudgetFixedFeeWrkSourceLink] WHERE BudgetId=?;DELETE FROM [~IP_BudgetServiceWrkSourceLink] WHERE BudgetId=?;"
                objParams.Clear()
                objParams.Add(New CPDBParameter("@sBudgetId", DbType.Guid, New Guid(sBudgetId)))
                objParams.Add(New CPDBParameter("@sBudgetId1", DbType.Guid, New Guid(sBudgetId)))
                objParams.Add(New CPDBParameter("@sBudgetId2", DbType.Guid, New Guid(sBudgetId)))
                objParams.Add(New CPDBParameter("@sBudgetId3", DbType.Guid, New Guid(sBudgetId)))
                ' Each of the four statements filters on BudgetId, so four copies of the budget
                ' GUID are bound in statement order.
                objData.ExecuteScalar(TempDbUtility.ParseQueryForTempDb(sSQL, New Guid(sResourceId), New Guid(sBudgetId), True), objParams, System.Data.CommandType.Text, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("DeleteFSABGTTmpRecord() -- " & objException.Message, objException)
            Finally
                If objData IsNot Nothing Then
                    objData.ReleaseObjects()
                    objData = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Gets the parent funding sources associated with the given sub-sources
        ''' </summary>
        ''' <param name="sParentId" type="String">
        ''' <paramref name="sParentId">Id of the parent entity</paramref>
        ''' </param>
        ''' <param name="sChildId" type="String">
        ''' <paramref name="sChildId">Id of the child fixed fee, expense, product or service</paramref>
        ''' </param>
        ''' <param name="sType" type="String">
        ''' <paramref name="sType">WRK, ACT or HST</paramref>
        ''' </param>
        ''' <param name="sEntityType" type="String">
        ''' <paramref name="sEntityType">Type of entity being saved (PRJ, OPP, BGT)</paramref>
        ''' </param>
        ''' <param name="iRequestEntity" type="Boolean">
        ''' <paramref name="iRequestEntity">parent entity type</paramref>
        ''' </param>
        ''' <returns>Dataset of funding sources</returns>
        ''' <remarks>GetEntityCategories function relies on the ordering of the "ORDER BY S.SourceName" section and the "LinkId" column
        ''' Do not modify these</remarks>
        Public Function GetParentAssociation(ByVal sParentId As String, ByVal sChildId As String, ByVal sType As String, ByVal sEntityType As String, ByVal iRequestEntity As Boolean) As System.Data.DataSet

            ' Thin wrapper around the stored procedure IP_GetParentEnityAssociation; the procedure
            ' name is used exactly as stored. All five values are passed by name.
            Dim objDB As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim dsParentAssociation As System.Data.DataSet = Nothing
            Try

                objParams.Add(New CPDBParameter("@ParentId", DbType.Guid, New Guid(sParentId)))
                ' Unlike SaveItemFundingAssociation, an empty child id is not mapped to NULL here:
                ' "" fails to parse and the error is rethrown wrapped, so callers must supply a
                ' real child GUID.
                objParams.Add(New CPDBParameter("@ChildId", DbType.Guid, New Guid(sChildId)))
                objParams.Add(New CPDBParameter("@Type", DbType.String, sType))
                objParams.Add(New CPDBParameter("@EntityType", DbType.String, sEntityType))
                objParams.Add(New CPDBParameter("@RequestEntity", DbType.Boolean, iRequestEntity))
                dsParentAssociation = objDB.ExecuteDataSet("IP_GetParentEnityAssociation", objParams, System.Data.CommandType.StoredProcedure, System.Data.MissingSchemaAction.Add, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetParentAssociation() -- " & objException.Message, objException)
            Finally
                If objDB IsNot Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try
            Return dsParentAssociation
        End Function

        ''' <summary>
        ''' Check if there are any opp fixedfee, detail, expense, service linked items
        ''' </summary>
        ''' <param name="sItemId">Id of the item, OpportunityFixedFeeId or OpportunityDetailId or OpportunityExpenseId or OpportunityServiceId.</param>
        ''' <param name="sType">OppFixedfee, Detail or Expense or Service type. </param>
        ''' <remarks></remarks>
        Public Function GetOpportunityItemAssociation(ByVal sItemId As String, ByVal sType As String) As Boolean

            ' Returns True when a line, or with "ALL" a whole opportunity, has any funding link in
            ' either the main or the Wrk link tables. UNION of single-row TOP 1 1 selects yields
            ' at most one row, so reading one row answers the question. An sType outside the five
            ' cases leaves the text empty and execution fails.
            Dim objData As DBAccess = New DBAccess
            Dim iDR As System.Data.IDataReader = Nothing
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty
            Dim bIsEntityAssociated As Boolean = False

            Try
                Select Case sType
                    Case "OPPF"
                        ' Each line case checks the main table and the Wrk table for the same line
                        ' id, hence two markers.
                        sSQL = "SELECT TOP 1 1 FROM IP_OppFixedFeeSourceLink O WITH (NOLOCK) WHERE O.OpportunityFixedFeeId = ? UNION " & _
                               "SELECT TOP 1 1 FROM IP_OppFixedFeeWrkSourceLink O WITH (NOLOCK) WHERE O.OpportunityFixedFeeId = ? "
                    Case "OPPP"
                        sSQL = "SELECT TOP 1 1 FROM IP_OppDetailSourceLink O WITH (NOLOCK) WHERE O.OpportunityDetailId = ? UNION " & _
                               "SELECT TOP 1 1 FROM IP_OppDetailWrkSourceLink O WITH (NOLOCK) WHERE O.OpportunityDetailId = ? "
                    Case "OPPE"
                        sSQL = "SELECT TOP 1 1 FROM IP_OppExpenseSourceLink O WITH (NOLOCK) WHERE O.OpportunityExpenseId = ? UNION " & _
                               "SELECT TOP 1 1 FROM IP_OppExpenseWrkSourceLink O WITH (NOLOCK) WHERE O.OpportunityExpenseId = ? "
                    Case "OPPS"
                        sSQL = "SELECT TOP 1 1 FROM IP_OppServiceSourceLink O WITH (NOLOCK) WHERE O.OpportunityServiceId = ? UNION " & _
                               "SELECT TOP 1 1 FROM IP_OppServiceWrkSourceLink O WITH (NOLOCK) WHERE O.OpportunityServiceId = ? "
                    Case "ALL"
                        ' "ALL" filters on OpportunityId across both copies of all four line
                        ' tables plus the entity-level link table, nine selects in all, so sItemId
                        ' must then be an opportunity id rather than a line id.
                        sSQL = "SELECT TOP 1 1 FROM IP_OppFixedFeeSourceLink O WITH (NOLOCK) WHERE O.OpportunityId = ? " &
                                "UNION SELECT TOP 1 1 FROM IP_OppFixedFeeWrkSourceLink O WITH (NOLOCK) WHERE O.OpportunityId = ? " &
                                "UNION SELECT TOP 1 1 FROM IP_OppDetailSourceLink O WITH (NOLOCK) WHERE O.OpportunityId = ? " &
                                "UNION SELECT TOP 1 1 FROM IP_OppDetailWrkSourceLink O WITH (NOLOCK) WHERE O.OpportunityId = ? " &
                                "UNION SELECT TOP 1 1 FROM IP_OppExpenseSourceLink O WITH (NOLOCK) WHERE O.OpportunityId = ? " &
                                "UNION SELECT TOP 1 1 FROM IP_OppExpenseWrkSourceLink O WITH (NOLOCK) WHERE O.OpportunityId = ? " &
                                "UNION SELECT TOP 1 1 FROM IP_OppServiceSourceLink O WITH (NOLOCK) WHERE O.OpportunityId = ? " &
                                "UNION SELECT TOP 1 1 FROM IP_OppServiceWrkSourceLink O WITH (NOLOCK) WHERE O.OpportunityId = ? " &
                                "UNION SELECT TOP 1 1 FROM IP_OpportunitySourceLink O WITH (NOLOCK) WHERE O.OpportunityId = ? "
                End Select

                ' Two parameters are always bound; "ALL" adds seven more to reach the nine
                ' markers, and line types leave these two to cover their two markers.
                objParams.Add(New CPDBParameter("@ItemId", DbType.Guid, New Guid(sItemId)))
                objParams.Add(New CPDBParameter("@ItemId2", DbType.Guid, New Guid(sItemId)))
                If sType = "ALL" Then
                    objParams.Add(New CPDBParameter("@ItemId3", DbType.Guid, New Guid(sItemId)))
                    objParams.Add(New CPDBParameter("@ItemId4", DbType.Guid, New Guid(sItemId)))
                    objParams.Add(New CPDBParameter("@ItemId5", DbType.Guid, New Guid(sItemId)))
                    objParams.Add(New CPDBParameter("@ItemId6", DbType.Guid, New Guid(sItemId)))
                    objParams.Add(New CPDBParameter("@ItemId7", DbType.Guid, New Guid(sItemId)))
                    objParams.Add(New CPDBParameter("@ItemId8", DbType.Guid, New Guid(sItemId)))
                    objParams.Add(New CPDBParameter("@ItemId9", DbType.Guid, New Guid(sItemId)))
                End If

                iDR = objData.ExecuteReader(sSQL, objParams, System.Data.CommandType.Text, System.Data.CommandBehavior.CloseConnection, 0)

                ' True as soon as one row comes back, whichever table it came from.
                If iDR.Read() Then
                    bIsEntityAssociated = True
                End If

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetOpportunityItemAssociation() -- " & objException.Message, objException)
            Finally
                If iDR Is Nothing = False Then
                    iDR.Close()
                    iDR.Dispose()
                    iDR = Nothing
                End If
                If objData IsNot Nothing Then
                    objData.ReleaseObjects()
                    objData = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try
            Return bIsEntityAssociated

        End Function

        ''' <summary>
        ''' Check if there are any Budget fixedfee, detail, expense, service linked items
        ''' </summary>
        ''' <param name="sItemId">Id of the item, BudgetFixedFeeId or BudgetDetailId or BudgetExpenseId or BudgetServiceId.</param>
        ''' <param name="sType">BudgetFixedfee, Detail or Expense or Service type. </param>
        ''' <remarks></remarks>
        Public Function GetBudgetItemAssociation(ByVal sItemId As String, ByVal sType As String, ByVal sResourceId As String) As Boolean

            ' Budget counterpart of the opportunity check, with two differences. Every variant's
            ' text is passed through ParseQueryForTempDb with the resource GUID and sItemId. The
            ' single-line cases name the plain IP_Budget...WrkSourceLink tables, while "ALL" names
            ' the bracketed tilde tables together with the main and entity-level link tables.
            Dim objData As DBAccess = New DBAccess
            Dim iDR As System.Data.IDataReader = Nothing
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty
            Dim bIsEntityAssociated As Boolean = False

            Try
                Select Case sType

                    Case "BGTF"
                        ' Line cases check main and Wrk tables by line id, two markers. sItemId is
                        ' the line id here and is also the second GUID given to
                        ' ParseQueryForTempDb.
                        sSQL = "SELECT TOP 1 1 FROM IP_BudgetFixedFeeSourceLink O WITH (NOLOCK) WHERE O.BudgetFixedFeeId = ? UNION " & _
                               "SELECT TOP 1 1 FROM IP_BudgetFixedFeeWrkSourceLink O WITH (NOLOCK) WHERE O.BudgetFixedFeeId = ? "
                    Case "BGTP"
                        sSQL = "SELECT TOP 1 1 FROM IP_BudgetProductSourceLink O WITH (NOLOCK) WHERE O.BudgetProductId = ? UNION " & _
                               "SELECT TOP 1 1 FROM IP_BudgetProductWrkSourceLink O WITH (NOLOCK) WHERE O.BudgetProductId = ? "
                    Case "BGTE"
                        sSQL = "SELECT TOP 1 1 FROM IP_BudgetExpenseSourceLink O WITH (NOLOCK) WHERE O.BudgetExpenseId = ? UNION " & _
                               "SELECT TOP 1 1 FROM IP_BudgetExpenseWrkSourceLink O WITH (NOLOCK) WHERE O.BudgetExpenseId = ? "
                    Case "BGTS"
                        sSQL = "SELECT TOP 1 1 FROM IP_BudgetServiceSourceLink O WITH (NOLOCK) WHERE O.BudgetServiceId = ? UNION " & _
                               "SELECT TOP 1 1 FROM IP_BudgetServiceWrkSourceLink O WITH (NOLOCK) WHERE O.BudgetServiceId = ? "
                    Case "ALL"
                        ' "ALL" filters on BudgetId, so sItemId must be a budget id. Nine selects
                        ' need nine bound values.
                        sSQL = "SELECT TOP 1 1 FROM IP_BudgetFixedFeeSourceLink O WITH (NOLOCK) WHERE O.BudgetId = ? " &
                                "UNION SELECT TOP 1 1 FROM [~IP_BudgetFixedFeeWrkSourceLink] O WITH (NOLOCK) WHERE O.BudgetId = ? " &
                                "UNION SELECT TOP 1 1 FROM IP_BudgetProductSourceLink O WITH (NOLOCK) WHERE O.BudgetId = ? " &
                                "UNION SELECT TOP 1 1 FROM [~IP_BudgetProductWrkSourceLink] O WITH (NOLOCK) WHERE O.BudgetId = ? " &
                                "UNION SELECT TOP 1 1 FROM IP_BudgetExpenseSourceLink O WITH (NOLOCK) WHERE O.BudgetId = ? " &
                                "UNION SELECT TOP 1 1 FROM [~IP_BudgetExpenseWrkSourceLink] O WITH (NOLOCK) WHERE O.BudgetId = ? " &
                                "UNION SELECT TOP 1 1 FROM IP_BudgetServiceSourceLink O WITH (NOLOCK) WHERE O.BudgetId = ? " &
                                "UNION SELECT TOP 1 1 FROM [~IP_BudgetServiceWrkSourceLink] O WITH (NOLOCK) WHERE O.BudgetId = ? " &
                                "UNION SELECT TOP 1 1 FROM IP_BudgetSourceLink O WITH (NOLOCK) WHERE O.BudgetId = ? "
                End Select

                objParams.Add(New CPDBParameter("@ItemId", DbType.Guid, New Guid(sItemId)))
                objParams.Add(New CPDBParameter("@ItemId2", DbType.Guid, New Guid(sItemId)))
                If sType = "ALL" Then
                    objParams.Add(New CPDBParameter("@ItemId3", DbType.Guid, New Guid(sItemId)))
                    objParams.Add(New CPDBParameter("@ItemId4", DbType.Guid, New Guid(sItemId)))
                    objParams.Add(New CPDBParameter("@ItemId5", DbType.Guid, New Guid(sItemId)))
                    objParams.Add(New CPDBParameter("@ItemId6", DbType.Guid, New Guid(sItemId)))
                    objParams.Add(New CPDBParameter("@ItemId7", DbType.Guid, New Guid(sItemId)))
                    objParams.Add(New CPDBParameter("@ItemId8", DbType.Guid, New Guid(sItemId)))
                    objParams.Add(New CPDBParameter("@ItemId9", DbType.Guid, New Guid(sItemId)))
                End If

                ' Unlike GetOpportunityItemAssociation, the text always passes through
                ' ParseQueryForTempDb, using the resource GUID and the same GUID that filters the
                ' query.
                iDR = objData.ExecuteReader(TempDbUtility.ParseQueryForTempDb(sSQL, New Guid(sResourceId), New Guid(sItemId), True), objParams, System.Data.CommandType.Text, System.Data.CommandBehavior.CloseConnection, 0)

                If iDR.Read() Then
                    bIsEntityAssociated = True
                End If

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetBudgetItemAssociation() -- " & objException.Message, objException)
            Finally
                If iDR Is Nothing = False Then
                    iDR.Close()
                    iDR.Dispose()
                    iDR = Nothing
                End If
                If objData IsNot Nothing Then
                    objData.ReleaseObjects()
                    objData = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try
            Return bIsEntityAssociated

        End Function

        ''' <summary>
        ''' Check if there are records related to this request in IP_RequestSourceLink and IP_RequestDemandWrkSourceLink
        ''' </summary>
        ''' <param name="sEntityId">EntityId</param>
        ''' <param name="sType">Request type. </param>
        ''' <remarks></remarks>
        Public Function IsFundingSourcesInAssociationTmpDeleted(ByVal sEntityId As String, ByVal sType As String) As Boolean

            ' Returns True when a request has at least one active Wrk demand link pointing to a
            ' funding source that no longer has an undeleted IP_FundingSource row. Only sType
            ' "Demand" names a table; any other value leaves the table and key empty, so the text
            ' fails to execute and the error is rethrown wrapped.
            Dim objData As DBAccess = New DBAccess
            Dim iDR As System.Data.IDataReader = Nothing
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty
            Dim bIsEntityAssociated As Boolean = False
            Dim sEntityTable As String = String.Empty
            Dim sEntityKey As String = String.Empty

            Try
                If sType = "Demand" Then
                    sEntityTable = "IP_RequestDemandWrkSourceLink"
                    sEntityKey = "RequestId"
                End If

                ' NOT IN compares against the undeleted source ids, so a link to a source marked
                ' deleted, or to one missing from IP_FundingSource, counts as a hit.
                sSQL = "SELECT TOP 1 1 FROM " & sEntityTable & " WITH (NOLOCK) WHERE " & sEntityKey & "=?  and ActiveRecord=1 and FundingSourceId not in (SELECT FundingSourceId from IP_FundingSource WITH (NOLOCK) WHERE deleted=0)"
                objParams.Add(New CPDBParameter("@EntityId", DbType.Guid, New Guid(sEntityId)))

                iDR = objData.ExecuteReader(sSQL, objParams, System.Data.CommandType.Text, System.Data.CommandBehavior.CloseConnection, 0)

                If iDR.Read() Then
                    bIsEntityAssociated = True
                End If

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("IsFundingSourcesInAssociationTmpDeleted() -- " & objException.Message, objException)
            Finally
                If iDR Is Nothing = False Then
                    iDR.Close()
                    iDR.Dispose()
                    iDR = Nothing
                End If
                If objData IsNot Nothing Then
                    objData.ReleaseObjects()
                    objData = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try
            Return bIsEntityAssociated
        End Function


        ''' <summary>
        ''' Get all the entity item name
        ''' </summary>
        ''' <returns>The Budget or  Request or Project or Material or Task Name.</returns>
        ''' <remarks></remarks>
        Public Function GetAssociatedEntityItemName(ByVal sEntityType As String, ByVal sItemId As String) As System.Data.DataSet
            ' Returns a one-column dataset with the display field of the entity row: Name for
            ' projects and opportunities, Budgetname for budgets, RequestNum for requests. The SQL
            ' is chosen before the Try, so an unknown type leaves it empty, and the failure only
            ' appears at execution, wrapped.
            Dim objData As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim dsEntityAssociationName As System.Data.DataSet = Nothing
            Dim sSQL As String = String.Empty

            ' PRJ, MTR and TSK all read the Project table by ProjectId, so for MTR and TSK the id
            ' passed must be a project id for a row to return.
            Select Case sEntityType
                Case "PRJ"
                    sSQL = "select [Name] from Project WITH (NOLOCK) where ProjectId=?"
                Case "MTR"
                    sSQL = "select [Name] from Project WITH (NOLOCK) where ProjectId=?"
                Case "TSK"
                    sSQL = "select [Name] from Project WITH (NOLOCK) where ProjectId=?"
                Case "OPP"
                    sSQL = "select [Name] from Opportunity WITH (NOLOCK) where OpportunityId=?"
                Case "BGT"
                    sSQL = "select Budgetname from Budget WITH (NOLOCK) where BudgetId=?"
                Case "REQ"
                    sSQL = "select RequestNum from Request WITH (NOLOCK) where RequestId=?"
            End Select

            Try

                ' A valid id with no matching row still returns a dataset, with an empty table.
                objParams.Add(New CPDBParameter("@ItemId", DbType.Guid, New Guid(sItemId)))
                dsEntityAssociationName = objData.ExecuteDataSet(sSQL, objParams, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetEntityItemName() -- " & objException.Message, objException)
            Finally
                If objData IsNot Nothing Then
                    objData.ReleaseObjects()
                    objData = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try
            Return dsEntityAssociationName

        End Function


        ''' <summary>
        ''' Check if there are any temp associations
        ''' </summary>
        Public Function HasTmpRecords(ByVal sFrom As String, ByVal sItemId As Guid, ByVal sResourceId As Guid) As Boolean
            ' Checks whether an entity has any Wrk link rows, taking GUIDs directly instead of
            ' strings. REQ and RED share the request-demand table. OPP unions the four opportunity
            ' Wrk tables. BGT unions the four tilde budget tables. Every path's text goes through
            ' ParseQueryForTempDb with the resource and item GUIDs. An unrecognised sFrom leaves
            ' the text empty, and the execution failure is rethrown wrapped.
            Dim objData As DBAccess = New DBAccess
            Dim iDR As System.Data.IDataReader = Nothing
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty
            Dim bHasTmpRecords As Boolean = False

            Select Case sFrom
                ' The SQL and parameters are chosen outside the Try, but they involve no parsing,
                ' so nothing here can throw before execution.
                Case "REQ", "RED"
                    sSQL = "select top 1 1 from IP_RequestDemandWrkSourceLink WITH (NOLOCK) where RequestId=?"
                    objParams.Add(New CPDBParameter("@ItemId", DbType.Guid, sItemId))
                Case "OPP"
                    sSQL = "select top 1 1 from dbo.IP_OppDetailWrkSourceLink WITH (NOLOCK) where OpportunityId=? " & _
                            "Union select top 1 1 from dbo.IP_OppExpenseWrkSourceLink WITH (NOLOCK) where OpportunityId=? " & _
                            "Union  select top 1 1 from dbo.IP_OppFixedFeeWrkSourceLink WITH (NOLOCK) where OpportunityId=? " & _
                            "Union  select top 1 1 from dbo.IP_OppServiceWrkSourceLink WITH (NOLOCK) where OpportunityId=?"
                    objParams.Add(New CPDBParameter("@ItemId", DbType.Guid, sItemId))
                    objParams.Add(New CPDBParameter("@ItemId1", DbType.Guid, sItemId))
                    objParams.Add(New CPDBParameter("@ItemId2", DbType.Guid, sItemId))
                    objParams.Add(New CPDBParameter("@ItemId3", DbType.Guid, sItemId))
                Case "BGT"
                    sSQL = "select top 1 1 from [~IP_BudgetProductWrkSourceLink] WITH (NOLOCK) where BudgetId=? " & _
                           "Union select top 1 1 from [~IP_BudgetExpenseWrkSourceLink] WITH (NOLOCK) where BudgetId=? " & _
                           "Union  select top 1 1 from [~IP_BudgetFixedFeeWrkSourceLink] WITH (NOLOCK) where BudgetId=? " & _
                           "Union  select top 1 1 from [~IP_BudgetServiceWrkSourceLink] WITH (NOLOCK) where BudgetId=?"
                    objParams.Add(New CPDBParameter("@ItemId", DbType.Guid, sItemId))
                    objParams.Add(New CPDBParameter("@ItemId1", DbType.Guid, sItemId))
                    objParams.Add(New CPDBParameter("@ItemId2", DbType.Guid, sItemId))
                    objParams.Add(New CPDBParameter("@ItemId3", DbType.Guid, sItemId))
            End Select


            Try
                ' All variants pass through ParseQueryForTempDb, even the request and opportunity
                ' ones that name no tilde table.
                iDR = objData.ExecuteReader(TempDbUtility.ParseQueryForTempDb(sSQL, sResourceId, sItemId, True), objParams, System.Data.CommandType.Text, System.Data.CommandBehavior.CloseConnection, 0)
                If iDR.Read() Then
                    bHasTmpRecords = True
                End If

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("HasTmpRecords() -- " & objException.Message, objException)
            Finally
                If iDR Is Nothing = False Then
                    iDR.Close()
                    iDR.Dispose()
                    iDR = Nothing
                End If
                If objData IsNot Nothing Then
                    objData.ReleaseObjects()
                    objData = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try
            Return bHasTmpRecords
        End Function

        ''' <summary>
        ''' Check if entity is deleted
        ''' </summary>
        Public Function EntityIsDeleted(ByVal sParentId As String, ByVal sChildId As String, ByVal sFrom As String) As Boolean
            ' Returns True when no matching live row is found. That covers both a soft-deleted row
            ' (deleted flag set) and a row that does not exist. REQ is the exception: it checks
            ' only for existence, because Request is queried without a deleted filter. Guid
            ' parsing happens outside the Try, so a bad id throws a raw FormatException instead of
            ' the usual wrapped exception.
            Dim bIsDeleted As Boolean = False
            Dim objData As DBAccess = New DBAccess
            Dim iDR As System.Data.IDataReader = Nothing
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty

            ' PRJ, OPP, BGT and REQ use the parent id. TSK uses only the child id. MTR needs both,
            ' project then material, matching its two markers.
            Select Case sFrom
                Case "PRJ"
                    sSQL = "select top 1 1 from Project with (NOLOCK) where ProjectId=? and deleted=0"
                    objParams.Add(New CPDBParameter("@ItemId", DbType.Guid, New Guid(sParentId)))
                Case "TSK"
                    sSQL = "select top 1 1 from Tasks with (NOLOCK) where TaskId=? and deleted=0"
                    objParams.Add(New CPDBParameter("@ItemId", DbType.Guid, New Guid(sChildId)))
                Case "MTR"
                    sSQL = "select top 1 1 from Materials with (NOLOCK) where ProjectId=? and MaterialId=? and deleted=0"
                    objParams.Add(New CPDBParameter("@ItemId", DbType.Guid, New Guid(sParentId)))
                    objParams.Add(New CPDBParameter("@ItemId1", DbType.Guid, New Guid(sChildId)))
                Case "REQ"
                    sSQL = "select top 1 1 from Request with (NOLOCK) where RequestId=?"
                    objParams.Add(New CPDBParameter("@ItemId", DbType.Guid, New Guid(sParentId)))
                Case "OPP"
                    sSQL = "select top 1 1 from Opportunity with (NOLOCK) where OpportunityId=? and deleted=0"
                    objParams.Add(New CPDBParameter("@ItemId", DbType.Guid, New Guid(sParentId)))
                Case "BGT"
                    sSQL = "select top 1 1 from Budget with (NOLOCK) where BudgetId=? and deleted=0"
                    objParams.Add(New CPDBParameter("@ItemId", DbType.Guid, New Guid(sParentId)))

            End Select


            Try
                iDR = objData.ExecuteReader(sSQL, objParams, System.Data.CommandType.Text, System.Data.CommandBehavior.CloseConnection, 0)
                ' Returns the inverse of "row found", so an unrecognised sFrom does not reach this
                ' point; its empty text fails at execution and the exception is rethrown wrapped.
                If iDR.Read() = False Then
                    bIsDeleted = True
                End If

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("EntityIsDeleted() -- " & objException.Message, objException)
            Finally
                If iDR Is Nothing = False Then
                    iDR.Close()
                    iDR.Dispose()
                    iDR = Nothing
                End If
                If objData Is Nothing = False Then
                    objData.ReleaseObjects()
                    objData = Nothing
                End If
                If objParams Is Nothing = False Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try

            Return bIsDeleted
        End Function

        ''' <summary>
        ''' Check if entity is unlocked
        ''' </summary>
        Public Function EntityIsUnlocked(ByVal sParentId As String, ByVal sChildId As String, ByVal sFrom As String, ByVal sResourceId As String) As Boolean
            ' Looks for a RecordLock row of type FSA on the parent id that the given resource
            ' created. It returns True when no such row exists and False when the caller holds
            ' one. An empty sFrom matches only locks whose LockedFrom is NULL; any other value
            ' must equal LockedFrom exactly. The Guid parsing and SQL choice run before the Try,
            ' so a malformed id throws unwrapped.
            Dim bIsLocked As Boolean = False
            Dim objData As DBAccess = New DBAccess
            Dim iDR As System.Data.IDataReader = Nothing
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty
            Dim sItemId As String = String.Empty
            sItemId = sParentId

            ' sItemId is only a copy of sParentId, so the child id plays no part in the lookup.
            If sFrom = "" Then
                sSQL = "select Top 1 1 from RecordLock WITH (NOLOCK) where RecordType='FSA' and RecordId=? and CreatedBy=? and LockedFrom is null"
            Else
                sSQL = "select Top 1 1 from RecordLock WITH (NOLOCK) where RecordType='FSA' and RecordId=? and CreatedBy=? and LockedFrom=?"
            End If

            objParams.Add(New CPDBParameter("@ItemId", DbType.Guid, New Guid(sItemId)))
            objParams.Add(New CPDBParameter("@CreatedBy", DbType.Guid, New Guid(sResourceId)))
            ' The third marker exists only in the non-empty branch, so the LockedFrom value is
            ' bound only there.
            If sFrom <> "" Then
                objParams.Add(New CPDBParameter("@LocedFrom", DbType.String, sFrom))
            End If

            Try
                iDR = objData.ExecuteReader(sSQL, objParams, System.Data.CommandType.Text, System.Data.CommandBehavior.CloseConnection, 0)
                ' A missing lock row sets the result to True.
                If iDR.Read() = False Then
                    bIsLocked = True
                End If

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("EntityIsDeleted() -- " & objException.Message, objException)
            Finally
                If iDR Is Nothing = False Then
                    iDR.Close()
                    iDR.Dispose()
                    iDR = Nothing
                End If
                If objData Is Nothing = False Then
                    objData.ReleaseObjects()
                    objData = Nothing
                End If
                If objParams Is Nothing = False Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try

            Return bIsLocked
        End Function

        ''' <summary>
        ''' Gets the effective dates on which not all sub-sources of the given parent source are available
        ''' </summary>
        Public Function SubsourceAvailabilityOnEffectiveDate(ByVal sEfDateList As String, ByVal sParentSourceId As String) As System.Data.DataSet

            ' Takes a comma-separated list of effective-date row ids for one parent source. It
            ' returns a single-table dataset with string columns date and id, holding one row for
            ' each listed id where not all of its sub-sources are available on their effective
            ' date. Ids whose sub-sources are all available produce no row, so an empty table
            ' means every listed date is fully covered.
            Dim iDR As System.Data.IDataReader = Nothing
            Dim iEFDate As String()
            Dim i As Short = 0
            Dim ds As New DataSet
            Dim dsDateList As DataSet = New DataSet
            Dim dr As DataRow
            Dim objDB As DBAccess = New DBAccess
            Dim objParams As New ArrayList
            Dim sSQL As String = String.Empty
            Dim sSQL1 As String = String.Empty
            Try

                Dim dt As DataTable = New DataTable("Table1")

                dt.Columns.Add("date", System.Type.GetType("System.String"))
                dt.Columns.Add("id", System.Type.GetType("System.String"))

                ' Split on "," with binary comparison; an empty input gives one empty element,
                ' which fails New Guid and is rethrown wrapped. Spaces around ids are kept, and
                ' New Guid accepts a GUID with surrounding whitespace.
                iEFDate = Split(sEfDateList, ",", Compare:=vbBinaryCompare)
                ' Fallback query that fetches the effective date of the listed id when the main
                ' query finds no available sources at all, so the output row can still show a
                ' date.
                sSQL1 = "select distinct EffectiveDate from IP_FundingSourceEffectiveDates with(nolock) where ParentSourceId=? and FundingSourceEffectiveDateId=?"
                ' The inner derived table lists the sub-source rows for the parent and this
                ' effective-date id, with OrgNum counting them. Joined to IP_FundingSource, only
                ' sources available on that date survive, and grouping gives AvailableSources.
                ' When the effective date equals the literal date in the CASE,
                ' dbo.F_DropTime(getdate()) is compared instead. For example, three rows with two
                ' sources available give OrgNum 3 and AvailableSources 2, so that id is reported.
                sSQL = "select a.EffectiveDate,a.OrgNum, count(1) as AvailableSources from IP_FundingSource s with(nolock) inner join " & _
                       "(select FundingSourceId, EffectiveDate, (select count(1) from IP_FundingSourceEffectiveDates d with(nolock)" & _
                       " where d.FundingSourceEffectiveDateId=? and d.ParentSourceId=? ) as OrgNum from IP_FundingSourceEffectiveDates with(nolock)" & _
                       " where ParentSourceId=? and FundingSourceEffectiveDateId=? ) a on a.FundingSourceId=s.FundingSourceId where " & _
                       "(case a.EffectiveDate when '1900-01-01' then dbo.F_DropTime(getdate()) else a.EffectiveDate end >= s.AvailableFrom or " & _
                       "s.AvailableFrom is null) and (case a.EffectiveDate when '1900-01-01' then dbo.F_DropTime(getdate()) else a.EffectiveDate end <= s.AvailableTo or s.AvailableTo is null)" & _
                       " group by a.EffectiveDate,a.OrgNum"

                ' The index is a Short, so more than 32767 ids would overflow the counter and
                ' throw.
                While i < iEFDate.Length

                    ' Marker order is effective-date id and parent for the OrgNum subquery, then
                    ' parent and effective-date id for the outer filter; the list is cleared right
                    ' after execution so the fallback query starts clean.
                    objParams.Add(New CPDBParameter("@EFDateid", DbType.Guid, New Guid(iEFDate(i))))
                    objParams.Add(New CPDBParameter("@PSID", DbType.Guid, New Guid(sParentSourceId)))
                    objParams.Add(New CPDBParameter("@PSID2", DbType.Guid, New Guid(sParentSourceId)))
                    objParams.Add(New CPDBParameter("@EFDateid2", DbType.Guid, New Guid(iEFDate(i))))
                    ds = objDB.ExecuteDataSet(sSQL, objParams, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)
                    objParams.Clear()

                    ' No group rows means none of the sub-sources is available. Grouping over an
                    ' empty join yields nothing, so OrgNum cannot be compared, and the id is
                    ' always reported.
                    If ds.Tables(0).Rows.Count = 0 Then
                        objParams.Add(New CPDBParameter("@PSID", DbType.Guid, New Guid(sParentSourceId)))
                        objParams.Add(New CPDBParameter("@EFDateid", DbType.Guid, New Guid(iEFDate(i))))

                        iDR = objDB.ExecuteReader(sSQL1, objParams, System.Data.CommandType.Text, System.Data.CommandBehavior.CloseConnection, 0)
                        objParams.Clear()
                        dr = dt.NewRow()
                        ' If the fallback finds no row, the date column stays empty but the id row
                        ' is still added; the reader is disposed each round so the next iteration
                        ' can open a new one.
                        If iDR.Read() Then
                            dr("date") = FormatDateTime(CDate(iDR.GetValue(0)), DateFormat.ShortDate).ToString()
                        End If
                        iDR.Dispose()
                        dr("id") = iEFDate(i).ToString
                        dt.Rows.Add(dr)
                    ElseIf (ds.Tables(0).Rows(0).Item(1) <> ds.Tables(0).Rows(0).Item(2)) Then
                        ' insert this date and effective date 
                        dr = dt.NewRow()
                        ' Only the first group row is compared, with OrgNum as column 1 and
                        ' AvailableSources as column 2. The date is formatted with FormatDateTime
                        ' ShortDate, so its text follows the current culture.
                        dr("date") = FormatDateTime(CDate(ds.Tables(0).Rows(0).Item(0)), DateFormat.ShortDate).ToString()
                        dr("id") = iEFDate(i).ToString
                        dt.Rows.Add(dr)
                    End If
                    ' Advances through the list even when no row was added, so each id is
                    ' evaluated exactly once in input order.
                    i = i + 1

                End While

                ' The table is attached only after the loop completes; an exception part-way
                ' leaves the caller with the wrapped error and no partial result.
                dsDateList.Tables.Add(dt)


            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("SubsourceAvailabilityOnEffectiveDate() -- " & objException.Message, objException)
            Finally
                If objDB IsNot Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If

                If iDR Is Nothing = False Then
                    iDR.Close()
                    iDR.Dispose()
                    iDR = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try
            Return dsDateList
        End Function

        ''' <summary>
        ''' Passes filter values to the IP_GetFundingSourceException stored procedure and returns
        ''' its dataset. Empty filter strings become database NULLs, and in VB Nothing compares
        ''' equal to "", so Nothing and "" are treated the same for every filter.
        ''' </summary>
        Public Function GetAssociationException(ByVal ResourceId As System.Guid, ByVal sEntityType As String, ByVal sClient As String, ByVal sEng As String, ByVal sStatus As String, ByVal sCreatedBy As String, Optional ByVal sCreatedAfter As String = Nothing) As System.Data.DataSet
            Dim objDB As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList

            Dim dsFundingSources As DataSet = Nothing

            Try

                objParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, ResourceId))

                objParams.Add(New CPDBParameter("@EntityType", DbType.String, sEntityType))
                ' IIf evaluates both branches and returns Object, so the parameter receives either
                ' DBNull.Value or the original string.
                objParams.Add(New CPDBParameter("@Status", DbType.String, IIf(sStatus = "", DBNull.Value, sStatus)))
                objParams.Add(New CPDBParameter("@Client", DbType.String, IIf(sClient = "", DBNull.Value, sClient)))
                objParams.Add(New CPDBParameter("@Eng", DbType.String, IIf(sEng = "", DBNull.Value, sEng)))
                objParams.Add(New CPDBParameter("@CreatedBy", DbType.String, IIf(sCreatedBy = "", DBNull.Value, sCreatedBy)))
                ' CreatedAfter is omitted entirely, not sent as NULL, when blank. Otherwise CDate
                ' parses the text using the current culture, and an unparsable value is rethrown
                ' wrapped.
                If sCreatedAfter <> "" Then
                    objParams.Add(New CPDBParameter("@CreatedAfter", DbType.Date, CDate(sCreatedAfter)))
                End If

                ' The resource id is sent as given, with no parsing, because it already arrives as
                ' a Guid.
                dsFundingSources = objDB.ExecuteDataSet("IP_GetFundingSourceException", objParams, CommandType.StoredProcedure, System.Data.MissingSchemaAction.Add, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetAssociationException() -- " & objException.Message, objException)
            Finally
                If objDB IsNot Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try
            Return dsFundingSources
        End Function

        ''' <summary>
        ''' Asks the IP_IsMandatoryFCAssociated procedure whether the selection described in sXML
        ''' leaves a mandatory funding category unselected for the entity type and request flag. The
        ''' answer comes back through an output parameter.
        ''' </summary>
        Public Function IsMandatoryFundingCategoryNotSelected(ByVal sEntityType As String, ByVal bRequestEntity As Boolean, ByVal sXML As String) As Boolean
            Dim objDB As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            ' Starts as True, but any execution failure is rethrown, so the caller sees either the
            ' procedure's answer or an exception, never this default.
            Dim bIsMandatoryNotSelected As Boolean = True

            Try
                objParams.Add(New CPDBParameter("@EntityType", DbType.String, sEntityType))
                objParams.Add(New CPDBParameter("@RequestEntity", DbType.Boolean, bRequestEntity))
                objParams.Add(New CPDBParameter("@STRXML", DbType.String, sXML))
                ' Declared as an Output parameter with an initial value of 0; the procedure's
                ' assignment is what gets read back.
                objParams.Add(New CPDBParameter("@MandatoryNotSelected", DbType.Boolean, 0, ParameterDirection.Output))

                ' The returned collection is indexed by the output parameter's name and the value
                ' converted to Boolean; a DBNull there would make CType throw, and that is
                ' rethrown wrapped.
                bIsMandatoryNotSelected = CType(objDB.ExecuteSPWithOutputValue("IP_IsMandatoryFCAssociated", objParams, CommandType.StoredProcedure, 0)("@MandatoryNotSelected"), Boolean)


            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("IsMandatoryFundinCategoryNotSelected() -- " & objException.Message, objException)
            Finally
                If objDB IsNot Nothing Then
                    objDB.ReleaseObjects()
                    objDB = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try
            Return bIsMandatoryNotSelected
        End Function

#End Region

#Region "Private Members"

        ''' <summary>
        ''' Insert No linked items into tempDB
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub InsertTmpOpportunityFixedFeeAssociation(ByVal sOpportunityFixedFeeId As String)
            ' Copies the main links of one opportunity fixed-fee line into its Wrk table, but only
            ' when the line has no Wrk rows yet. Calling it again after edits keeps the Wrk rows
            ' as they are, instead of duplicating or overwriting them. Copied rows get an empty
            ' UserAction.
            Dim objData As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty
            Try

                ' IF NOT EXISTS and INSERT ... SELECT run as one batch, and both filter on the
                ' same line id, hence two bound copies.
                sSQL = "IF NOT EXISTS(SELECT TOP 1 1 FROM IP_OppFixedFeeWrkSourceLink WITH (NOLOCK) WHERE OpportunityFixedFeeId = ?) INSERT INTO IP_OppFixedFeeWrkSourceLink (OppFixedFeeSourceLinkId, OpportunityId, OpportunityFixedFeeId, FundingCategoryId, FundingSourceId, ParentFundingCategoryId, ParentFundingSourceId, FundingPercentage, FundingLinkStartDate, FundingLinkEndDate, ActiveRecord, UserAction) SELECT OppFixedFeeSourceLinkId, OpportunityId, OpportunityFixedFeeId, FundingCategoryId, FundingSourceId, ParentFundingCategoryId, ParentFundingSourceId, FundingPercentage, FundingLinkStartDate, FundingLinkEndDate, ActiveRecord, '' AS UserAction FROM IP_OppFixedFeeSourceLink WHERE OpportunityFixedFeeId = ?"
                objParams.Add(New CPDBParameter("@OpportunityFixedFeeId1", DbType.Guid, New Guid(sOpportunityFixedFeeId)))
                objParams.Add(New CPDBParameter("@OpportunityFixedFeeId2", DbType.Guid, New Guid(sOpportunityFixedFeeId)))
                objData.ExecuteNonQuery(sSQL, objParams, System.Data.CommandType.Text, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("InsertTmpOpportunityFixedFeeAssociation() -- " & objException.Message, objException)
            Finally
                If objData IsNot Nothing Then
                    objData.ReleaseObjects()
                    objData = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Insert No linked items into tempDB
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub InsertTmpOpportunityProductAssociation(ByVal sOpportunityProductId As String)
            ' Same copy-once rule as the fixed-fee version, applied to the opportunity detail
            ' (product) link tables, keyed by OpportunityDetailId.
            Dim objData As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty
            Try

                sSQL = "IF NOT EXISTS(SELECT TOP 1 1 FROM IP_OppDetailWrkSourceLink WITH (NOLOCK) WHERE OpportunityDetailId = ?) INSERT INTO IP_OppDetailWrkSourceLink (OppDetailSourceLinkId, OpportunityId, OpportunityDetailId, FundingCategoryId, FundingSourceId, ParentFundingCategoryId, ParentFundingSourceId, FundingPercentage, FundingLinkStartDate, FundingLinkEndDate, ActiveRecord, UserAction) SELECT OppDetailSourceLinkId, OpportunityId, OpportunityDetailId, FundingCategoryId, FundingSourceId, ParentFundingCategoryId, ParentFundingSourceId, FundingPercentage, FundingLinkStartDate, FundingLinkEndDate, ActiveRecord, '' AS UserAction FROM IP_OppDetailSourceLink WHERE OpportunityDetailId = ?"

                objParams.Add(New CPDBParameter("@sOpportunityProductId1", DbType.Guid, New Guid(sOpportunityProductId)))
                objParams.Add(New CPDBParameter("@sOpportunityProductId2", DbType.Guid, New Guid(sOpportunityProductId)))
                objData.ExecuteNonQuery(sSQL, objParams, System.Data.CommandType.Text, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("InsertTmpOpportunityProductAssociation() -- " & objException.Message, objException)
            Finally
                If objData IsNot Nothing Then
                    objData.ReleaseObjects()
                    objData = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Insert No linked items into tempDB
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub InsertTmpOpportunityExpenseAssociation(ByVal sOpportunityExpenseId As String)
            ' Same copy-once rule for opportunity expense links, keyed by OpportunityExpenseId;
            ' existing Wrk rows block the whole copy.
            Dim objData As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty
            Try
                sSQL = "IF NOT EXISTS(SELECT TOP 1 1 FROM IP_OppExpenseWrkSourceLink WITH (NOLOCK) WHERE OpportunityExpenseId = ?) INSERT INTO IP_OppExpenseWrkSourceLink (OppExpenseSourceLinkId, OpportunityId, OpportunityExpenseId, FundingCategoryId, FundingSourceId, ParentFundingCategoryId, ParentFundingSourceId, FundingPercentage, FundingLinkStartDate, FundingLinkEndDate, ActiveRecord, UserAction) SELECT OppExpenseSourceLinkId, OpportunityId, OpportunityExpenseId, FundingCategoryId, FundingSourceId, ParentFundingCategoryId, ParentFundingSourceId, FundingPercentage, FundingLinkStartDate, FundingLinkEndDate, ActiveRecord, '' AS UserAction FROM IP_OppExpenseSourceLink WHERE OpportunityExpenseId = ?"
                objParams.Add(New CPDBParameter("@sOpportunityExpenseId1", DbType.Guid, New Guid(sOpportunityExpenseId)))
                objParams.Add(New CPDBParameter("@sOpportunityExpenseId2", DbType.Guid, New Guid(sOpportunityExpenseId)))
                objData.ExecuteNonQuery(sSQL, objParams, System.Data.CommandType.Text, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("InsertTmpOpportunityExpenseAssociation() -- " & objException.Message, objException)
            Finally
                If objData IsNot Nothing Then
                    objData.ReleaseObjects()
                    objData = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Insert No linked items into tempDB
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub InsertTmpOpportunityServiceAssociation(ByVal sOpportunityServiceId As String)
            ' Same copy-once rule for opportunity service links, keyed by OpportunityServiceId.
            Dim objData As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty
            Try
                sSQL = "IF NOT EXISTS(SELECT TOP 1 1 FROM IP_OppServiceWrkSourceLink WITH (NOLOCK) WHERE OpportunityServiceId = ?) INSERT INTO IP_OppServiceWrkSourceLink (OppServiceSourceLinkId, OpportunityId, OpportunityServiceId, FundingCategoryId, FundingSourceId, ParentFundingCategoryId, ParentFundingSourceId, FundingPercentage, FundingLinkStartDate, FundingLinkEndDate, ActiveRecord, UserAction) SELECT OppServiceSourceLinkId, OpportunityId, OpportunityServiceId, FundingCategoryId, FundingSourceId, ParentFundingCategoryId, ParentFundingSourceId, FundingPercentage, FundingLinkStartDate, FundingLinkEndDate, ActiveRecord, '' AS UserAction FROM IP_OppServiceSourceLink WHERE OpportunityServiceId = ?"
                objParams.Add(New CPDBParameter("@sOpportunityServiceId1", DbType.Guid, New Guid(sOpportunityServiceId)))
                objParams.Add(New CPDBParameter("@sOpportunityServiceId2", DbType.Guid, New Guid(sOpportunityServiceId)))
                objData.ExecuteNonQuery(sSQL, objParams, System.Data.CommandType.Text, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("InsertTmpOpportunityServiceAssociation() -- " & objException.Message, objException)
            Finally
                If objData IsNot Nothing Then
                    objData.ReleaseObjects()
                    objData = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Insert No linked items into tempDB
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub InsertTmpRequestDemandAssociation(ByVal sRequestDemandId As String)
            ' Unlike the other copy routines, this one merges per link. It inserts each main
            ' demand link whose RequestDemandSourceLinkId is not yet in the Wrk table for that
            ' demand line, so repeated calls add only missing rows and never duplicate existing
            ' ones.
            Dim objData As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty
            Try
                ' The first marker filters the main rows to the demand line and the second limits
                ' the exclusion subquery to that line's Wrk rows.
                sSQL = "INSERT INTO IP_RequestDemandWrkSourceLink (RequestDemandSourceLinkId, RequestId, RequestDemandId, FundingCategoryId, FundingSourceId, ParentFundingCategoryId, ParentFundingSourceId, FundingPercentage, FundingLinkStartDate, FundingLinkEndDate, ActiveRecord, UserAction) SELECT RequestDemandSourceLinkId, RequestId, RequestDemandId, FundingCategoryId, FundingSourceId, ParentFundingCategoryId, ParentFundingSourceId, FundingPercentage, FundingLinkStartDate, FundingLinkEndDate, ActiveRecord, '' AS UserAction FROM IP_RequestDemandSourceLink WHERE RequestDemandId  = ? AND RequestDemandSourceLinkId not in (Select RequestDemandSourceLinkId From IP_RequestDemandWrkSourceLink WITH (NOLOCK)  Where RequestDemandId  = ?) "
                objParams.Add(New CPDBParameter("@RequestDemandId1", DbType.Guid, New Guid(sRequestDemandId)))
                objParams.Add(New CPDBParameter("@RequestDemandId2", DbType.Guid, New Guid(sRequestDemandId)))
                objData.ExecuteNonQuery(sSQL, objParams, System.Data.CommandType.Text, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("InsertTmpRequestDemandAssociation() -- " & objException.Message, objException)
            Finally
                If objData IsNot Nothing Then
                    objData.ReleaseObjects()
                    objData = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Insert No linked items into tempDB
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub InsertTmpBudgetFixedFeeAssociation(ByVal sBudgetFixedFeeId As String, ByVal sBudgetId As String, ByVal sResourceId As String)
            ' Copy-once routine for budget fixed-fee links. The target is the tilde Wrk table, so
            ' the batch runs through ParseQueryForTempDb with the resource GUID and the budget
            ' GUID. The source rows still come from the plain IP_BudgetFixedFeeSourceLink table.
            Dim objData As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty
            Try

                ' The existence check and the insert both name the tilde table, so both are
                ' resolved together when the text is parsed.
                sSQL = "IF NOT EXISTS(SELECT TOP 1 1 FROM [~IP_BudgetFixedFeeWrkSourceLink] WITH (NOLOCK) WHERE BudgetFixedFeeId = ?) INSERT INTO [~IP_BudgetFixedFeeWrkSourceLink] (BudgetFixedFeeSourceLinkId, BudgetId, BudgetFixedFeeId, FundingCategoryId, FundingSourceId, ParentFundingCategoryId, ParentFundingSourceId, FundingPercentage, FundingLinkStartDate, FundingLinkEndDate, ActiveRecord, UserAction) SELECT BudgetFixedFeeSourceLinkId, BudgetId, BudgetFixedFeeId, FundingCategoryId, FundingSourceId, ParentFundingCategoryId, ParentFundingSourceId, FundingPercentage, FundingLinkStartDate, FundingLinkEndDate, ActiveRecord, '' AS UserAction FROM IP_BudgetFixedFeeSourceLink WHERE BudgetFixedFeeId = ?"
                objParams.Add(New CPDBParameter("@BudgetFixedFeeId1", DbType.Guid, New Guid(sBudgetFixedFeeId)))
                objParams.Add(New CPDBParameter("@BudgetFixedFeeId2", DbType.Guid, New Guid(sBudgetFixedFeeId)))
                ' Argument order for the parse call is resource, then budget, the same pair
                ' DeleteFSABGTTmpRecord and GetItemAssociation use for the same tables.
                objData.ExecuteNonQuery(TempDbUtility.ParseQueryForTempDb(sSQL, New Guid(sResourceId), New Guid(sBudgetId), True), objParams, System.Data.CommandType.Text, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("InsertTmpBudgetFixedFeeAssociation() -- " & objException.Message, objException)
            Finally
                If objData IsNot Nothing Then
                    objData.ReleaseObjects()
                    objData = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Insert No linked items into tempDB
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub InsertTmpBudgetProductAssociation(ByVal sBudgetProductId As String, ByVal sBudgetId As String, ByVal sResourceId As String)
            ' Copy-once routine for budget product links into the tilde product Wrk table, keyed
            ' by BudgetProductId and resolved with the resource and budget GUIDs.
            Dim objData As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty
            Try

                sSQL = "IF NOT EXISTS(SELECT TOP 1 1 FROM [~IP_BudgetProductWrkSourceLink] WITH (NOLOCK) WHERE BudgetProductId = ?) INSERT INTO [~IP_BudgetProductWrkSourceLink] (BudgetProductSourceLinkId, BudgetId, BudgetProductId, FundingCategoryId, FundingSourceId, ParentFundingCategoryId, ParentFundingSourceId, FundingPercentage, FundingLinkStartDate, FundingLinkEndDate, ActiveRecord, UserAction) SELECT BudgetProductSourceLinkId, BudgetId, BudgetProductId, FundingCategoryId, FundingSourceId, ParentFundingCategoryId, ParentFundingSourceId, FundingPercentage, FundingLinkStartDate, FundingLinkEndDate, ActiveRecord, '' AS UserAction FROM IP_BudgetProductSourceLink WHERE BudgetProductId = ?"
                objParams.Add(New CPDBParameter("@sBudgetProductId1", DbType.Guid, New Guid(sBudgetProductId)))
                objParams.Add(New CPDBParameter("@sBudgetProductId2", DbType.Guid, New Guid(sBudgetProductId)))
                objData.ExecuteNonQuery(TempDbUtility.ParseQueryForTempDb(sSQL, New Guid(sResourceId), New Guid(sBudgetId), True), objParams, System.Data.CommandType.Text, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("InsertTmpBudgetProductAssociation() -- " & objException.Message, objException)
            Finally
                If objData IsNot Nothing Then
                    objData.ReleaseObjects()
                    objData = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Insert No linked items into tempDB
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub InsertTmpBudgetExpenseAssociation(ByVal sBudgetExpenseId As String, ByVal sBudgetId As String, ByVal sResourceId As String)
            ' Copy-once routine for budget expense links into the tilde expense Wrk table, keyed
            ' by BudgetExpenseId.
            Dim objData As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty
            Try
                sSQL = "IF NOT EXISTS(SELECT TOP 1 1 FROM [~IP_BudgetExpenseWrkSourceLink] WITH (NOLOCK) WHERE BudgetExpenseId = ?) INSERT INTO [~IP_BudgetExpenseWrkSourceLink] (BudgetExpenseSourceLinkId, BudgetId, BudgetExpenseId, FundingCategoryId, FundingSourceId, ParentFundingCategoryId, ParentFundingSourceId, FundingPercentage, FundingLinkStartDate, FundingLinkEndDate, ActiveRecord, UserAction) SELECT BudgetExpenseSourceLinkId, BudgetId, BudgetExpenseId, FundingCategoryId, FundingSourceId, ParentFundingCategoryId, ParentFundingSourceId, FundingPercentage, FundingLinkStartDate, FundingLinkEndDate, ActiveRecord, '' AS UserAction FROM IP_BudgetExpenseSourceLink WHERE BudgetExpenseId = ?"
                objParams.Add(New CPDBParameter("@sBudgetExpenseId1", DbType.Guid, New Guid(sBudgetExpenseId)))
                objParams.Add(New CPDBParameter("@sBudgetExpenseId2", DbType.Guid, New Guid(sBudgetExpenseId)))
                objData.ExecuteNonQuery(TempDbUtility.ParseQueryForTempDb(sSQL, New Guid(sResourceId), New Guid(sBudgetId), True), objParams, System.Data.CommandType.Text, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("InsertTmpBudgetExpenseAssociation() -- " & objException.Message, objException)
            Finally
                If objData IsNot Nothing Then
                    objData.ReleaseObjects()
                    objData = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Insert No linked items into tempDB
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub InsertTmpBudgetServiceAssociation(ByVal sBudgetServiceId As String, ByVal sBudgetId As String, ByVal sResourceId As String)
            ' Copy-once routine for budget service links into the tilde service Wrk table, keyed
            ' by BudgetServiceId.
            Dim objData As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty
            Try
                sSQL = "IF NOT EXISTS(SELECT TOP 1 1 FROM [~IP_BudgetServiceWrkSourceLink] WITH (NOLOCK) WHERE BudgetServiceId = ?) INSERT INTO [~IP_BudgetServiceWrkSourceLink] (BudgetServiceSourceLinkId, BudgetId, BudgetServiceId, FundingCategoryId, FundingSourceId, ParentFundingCategoryId, ParentFundingSourceId, FundingPercentage, FundingLinkStartDate, FundingLinkEndDate, ActiveRecord, UserAction) SELECT BudgetServiceSourceLinkId, BudgetId, BudgetServiceId, FundingCategoryId, FundingSourceId, ParentFundingCategoryId, ParentFundingSourceId, FundingPercentage, FundingLinkStartDate, FundingLinkEndDate, ActiveRecord, '' AS UserAction FROM IP_BudgetServiceSourceLink WHERE BudgetServiceId = ?"
                objParams.Add(New CPDBParameter("@sBudgetServiceId1", DbType.Guid, New Guid(sBudgetServiceId)))
                objParams.Add(New CPDBParameter("@sBudgetServiceId2", DbType.Guid, New Guid(sBudgetServiceId)))
                objData.ExecuteNonQuery(TempDbUtility.ParseQueryForTempDb(sSQL, New Guid(sResourceId), New Guid(sBudgetId), True), objParams, System.Data.CommandType.Text, 0)

            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("InsertTmpBudgetServiceAssociation() -- " & objException.Message, objException)
            Finally
                If objData IsNot Nothing Then
                    objData.ReleaseObjects()
                    objData = Nothing
                End If
                If objParams IsNot Nothing Then
                    objParams.Clear()
                    objParams = Nothing
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Get all funding categories for Request Type
        ''' </summary>
        ''' <param name="sRequestType">RequestType.</param>
        ''' <remarks></remarks>
        Private Function GetCategoriesForRequestType(ByVal sRequestType As String) As System.Data.DataSet
            ' Lists the distinct undeleted categories that have a target row for the given type as
            ' a request entity (RequestEntity = 1). RequestTypeChangeAllowed uses this list as the
            ' allowed set. This method has no Finally, so its DBAccess is not released here.
            Dim objData As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty
            Dim dsCategories As New DataSet

            Try

                ' Only the category id column is returned, which is the column
                ' RequestTypeChangeAllowed's Select filter names.
                sSQL = "SELECT DISTINCT C.FundingCategoryId " & _
                "FROM IP_FundingCategory C WITH (NOLOCK) " & _
                "INNER JOIN IP_FundingTargetEntities T WITH (NOLOCK) ON C.FundingCategoryId = T.FundingCategoryId " & _
                "AND T.EntityType = ? AND T.RequestEntity = 1 WHERE C.Deleted=0x0"
                objParams.Add(New CPDBParameter("@EntityType", DbType.String, sRequestType))

                dsCategories = objData.ExecuteDataSet(sSQL, objParams, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)


            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetCategoriesForEntity() -- " & objException.Message, objException)
            End Try

            Return dsCategories
        End Function

        ''' <summary>
        ''' Returns every category an entity's links use, whether as FundingCategoryId or
        ''' ParentFundingCategoryId, in one column (the first UNION branch's name). UNION removes a
        ''' category that appears in both roles, and rows holding the all-zero GUID in either column
        ''' are left out. An sType other than REQ or Demand leaves the table name empty and
        ''' execution fails.
        ''' </summary>
        Private Function GetAssociatedCategoriesForId(ByVal sEntityId As String, ByVal sType As String) As System.Data.DataSet
            Dim objData As DBAccess = New DBAccess
            Dim objParams As ArrayList = New ArrayList
            Dim sSQL As String = String.Empty
            Dim dsCategories As New DataSet
            Dim sEntityTable As String = String.Empty
            Dim sEntityKey As String = String.Empty

            Try
                If sType = "REQ" Then
                    sEntityTable = "IP_RequestSourceLink"
                    sEntityKey = "RequestId"
                ElseIf sType = "Demand" Then
                    sEntityTable = "IP_RequestDemandSourceLink"
                    sEntityKey = "RequestId"
                End If

                ' Table and key names are concatenated from the fixed literals above; only the
                ' entity id travels as a parameter.
                sSQL = "SELECT DISTINCT FundingCategoryId FROM " & sEntityTable & " WITH (NOLOCK) WHERE " & sEntityKey & " =?  AND FundingCategoryId<>'00000000-0000-0000-0000-000000000000' " & _
                    "UNION SELECT DISTINCT ParentFundingCategoryId FROM " & sEntityTable & " WITH (NOLOCK) WHERE " & sEntityKey & " =? AND ParentFundingCategoryId<>'00000000-0000-0000-0000-000000000000'"
                ' The id is bound as a string, not as a Guid, so no parsing happens here and a
                ' malformed id only fails inside the database.
                objParams.Add(New CPDBParameter("@EntityId", DbType.String, sEntityId))
                objParams.Add(New CPDBParameter("@EntityId2", DbType.String, sEntityId))

                dsCategories = objData.ExecuteDataSet(sSQL, objParams, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)


            Catch objException As Exception
                ' catch any errors 
                Throw New Exception("GetAssociatedCategoriesForId() -- " & objException.Message, objException)
            End Try

            Return dsCategories
        End Function

#End Region

#End Region

    End Class
End Namespace
