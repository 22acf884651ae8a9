' Runs database lookups for the Task class: billing-role lists for an engagement, task dates taken
' from history and invoiced time, yes/no checks answered by database scalar functions or counts,
' and an XML map of functions to their skills and competencies. Most methods follow one pattern:
' check the id with ValidateGuidList, build a DBAccess from msConnectionString and msProvider, run
' one query whose ? markers are bound by position from an ArrayList, read the first row, then
' release the reader, DBAccess and parameter list in Finally. The two billing-role methods instead
' hand a DataSet to ExecuteToDataset. A failure inside any Try block is rethrown as a plain
' Exception whose message starts with the class and method name. No method writes shared fields;
' they only read the connection string, provider and command timeout.
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.BO
Imports Albezo.BusinessServices

Namespace Task
    Partial Public Class Task

#Region "  Private Members  "

#End Region


#Region "  Public Methods  "


        ''' <summary>
        ''' Populate Distinct Billing Roles for specific Engagement
        ''' </summary>
        ''' <param name="sEngagementId"></param>
        ''' <returns>datset with key in billing office table for Engagement</returns>
        ''' <remarks>Populate Order by Description</remarks>
        Public Function PopulateBillingRoles(ByVal sEngagementId As String) As DataSet

            ' alParameters stays Nothing until the query text is built, so Finally only clears a
            ' list that was actually created.
            Dim alParameters As ArrayList = Nothing
            Dim strSQL As String = String.Empty
            ' ds is created before the Try and returned after ExecuteToDataset, so a successful
            ' call never returns Nothing, even for an engagement with no rates.
            Dim ds As New DataSet
            Try
                'Task #147422
                'Removed the ending date condition so that Billing Roles get populated for 
                'disabled users also.                

                strSQL = "SELECT Distinct EBR.BillingRoleId, " & _
               "br.Description + ' - ' + b.Description AS Description, " & _
                " CASE WHEN (EXISTS (SELECT TOP 1 * FROM Engagement E " & Common.WithNoLock & " WHERE E.Deleted = 0 AND E.EngagementID = EBR.EngagementID " & _
                " AND E.DefaultBillingRole = EBR.BillingRoleId)) " & _
                " THEN 1 " & _
                " ELSE 0 END bDefaultBillingRole, isnull(f.FunctionId,'00000000-0000-0000-0000-000000000000') FunctionId " & _
               " FROM EngagementBillingRates EBR " & Common.WithNoLock & " INNER JOIN BillingRole BR " & Common.WithNoLock & " ON EBR.BillingRoleId = BR.BillingRoleID " & _
             " INNER JOIN BillingOffice B " & Common.WithNoLock & " ON B.BillingOfficeId = BR.BillingOfficeId " & _
             " LEFT OUTER JOIN FunctionDescription f " & Common.WithNoLock & " ON f.Functionid=BR.Functionid " & _
             " WHERE EBR.RequestOnly = 0 and EBR.EngagementID = ? ORDER BY Description"

                ' The query lists each billing role with a rate row for the engagement where
                ' RequestOnly is 0, labelled as role description, ' - ', office description.
                ' DISTINCT collapses several rate rows for the same role into one.
                ' bDefaultBillingRole is 1 only for the role equal to DefaultBillingRole on a
                ' non-deleted engagement, otherwise 0. The LEFT OUTER JOIN keeps roles without a
                ' FunctionDescription row, and ISNULL then puts the Guid literal in FunctionId.
                alParameters = New ArrayList

                ' An empty or malformed sEngagementId makes New Guid throw, and a Nothing value
                ' fails at ToUpper; both surface through the Catch below as the wrapped exception.
                alParameters.Add(New CPDBParameter("@EngagementID", DbType.Guid, New Guid(sEngagementId.ToUpper()), ParameterDirection.Input))

                ' The query, its single bound parameter and ds go to ExecuteToDataset; the empty
                ' last argument is passed through unchanged.
                ExecuteToDataset(strSQL, alParameters, ds, "")

            Catch ex As Exception
                ' Only the original message is carried over, behind the method prefix; the
                ' original exception type, stack trace and inner exception are not attached, so
                ' callers can only inspect the text.
                Throw New Exception("Albezo.Task.PopulateBillingRoles -> " & ex.Message)
            Finally
                ' Runs on success and on failure, so the parameter list is emptied before ds is
                ' returned or the wrapped exception leaves.
                If Not alParameters Is Nothing Then
                    alParameters.Clear()
                    alParameters = Nothing
                End If
            End Try

            Return ds

        End Function

        ''' <summary>
        ''' Search variant of the lookup: it returns the same role label and FunctionId columns as
        ''' the overload above but no bDefaultBillingRole column, and narrows the rows either to one
        ''' role or to a label prefix. Rows are still limited to rates with RequestOnly 0 on the
        ''' given engagement.
        ''' </summary>
        Public Function PopulateBillingRoles(ByVal sEngagementId As String, sSearch As String, ByRef strError As String, ByVal sBillingRoleId As String) As DataSet


            Dim alParameters As ArrayList = Nothing

            ' Task 188262: changes to remove the Request Only billing roles from the list of roles
            Dim strSQL As String = String.Empty
            Dim ds As New DataSet

            Try
                'Task #147422
                'Removed the ending date condition so that Billing Roles get populated for 
                'disabled users also.   

                strSQL = "SELECT Distinct EBR.BillingRoleId, " & _
               "br.Description + ' - ' + b.Description AS Description, " & _
               " isnull(f.FunctionId,'00000000-0000-0000-0000-000000000000') FunctionId " & _
               " FROM EngagementBillingRates EBR " & Common.WithNoLock & " INNER JOIN BillingRole BR " & Common.WithNoLock & " ON EBR.BillingRoleId = BR.BillingRoleID " & _
             " INNER JOIN BillingOffice B " & Common.WithNoLock & " ON B.BillingOfficeId = BR.BillingOfficeId " & _
             " LEFT OUTER JOIN FunctionDescription f " & Common.WithNoLock & " ON f.Functionid=BR.Functionid " & _
             " WHERE EBR.RequestOnly = 0 and EBR.EngagementID = ? "


                alParameters = New ArrayList

                ' The engagement parameter goes in first because its ? comes before the filter's ?
                ' in the SQL text; markers are positional, so list order must match text order.
                alParameters.Add(New CPDBParameter("@EngagementID", DbType.Guid, New Guid(sEngagementId.ToUpper()), ParameterDirection.Input))

                ' A non-empty sBillingRoleId wins and sSearch is then ignored. In Visual Basic
                ' Nothing compares equal to an empty string, so a Nothing sBillingRoleId also
                ' falls through to the search branch.
                If sBillingRoleId <> "" Then
                    strSQL = strSQL + " And BR.BillingRoleID=? ORDER BY Description "
                    ' Example: a role Guid here yields at most one row, that role, and none if the
                    ' role has no rate row with RequestOnly 0 on the engagement.
                    alParameters.Add(New CPDBParameter("@BillingRoleId", DbType.Guid, New Guid(sBillingRoleId.ToUpper()), ParameterDirection.Input))
                Else
                    ' The label is upper-cased in SQL while the parameter is sent as given, so the
                    ' match ignores case only when sSearch is already upper case or the collation
                    ' ignores case. ESCAPE '|' lets a caller match a literal % or _ by writing |%
                    ' or |_.
                    strSQL = strSQL + " And UPPER(br.Description + ' - ' + b.Description) like ? ESCAPE '|' " & _
                           " ORDER BY Description"
                    ' Appending % makes this a starts-with match. Example: sSearch 'SEN' becomes
                    ' 'SEN%' and matches 'SENIOR - EAST'. A Nothing sSearch concatenates to just
                    ' '%', which matches every role on the engagement.
                    alParameters.Add(New CPDBParameter("@Description", DbType.String, sSearch + "%", ParameterDirection.Input))
                End If

                ExecuteToDataset(strSQL, alParameters, ds, "")

                ' Return sits inside the Try; Finally still runs and clears the parameter list
                ' before the DataSet reaches the caller.
                Return ds

            Catch ex As Exception
                Throw New Exception("Albezo.Task.PopulateBillingRoles -> " & ex.Message)
            Finally
                If Not alParameters Is Nothing Then
                    alParameters.Clear()
                    alParameters = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Retrieves the maximum task applied date from TaskHistory table.
        ''' This value is to be compared against the max invoice applied date.
        ''' </summary>
        ''' <param name="sTaskId">Task to check</param>
        ''' <param name="dtEffectiveDate">Task applied date after the last invoice being applied</param>
        ''' <param name="dtApprovalInvoicedTimeDate">Task approved date (max date) before the last invoice being applied</param>
        ''' <returns>value to take action on Task Effective Date field</returns>
        ''' <remarks>Long</remarks>
        Public Function GetEffectiveAndAppInvoicedTimeDate(sTaskId As String, ByRef dtEffectiveDate As String, ByRef dtApprovalInvoicedTimeDate As String, ByRef bInvoicedTask As Boolean) As Long

            ' The return value is 1 on every path, including the early exit; the results travel
            ' through the three ByRef arguments, which are written only when matching rows exist,
            ' so callers need to preset them.
            Dim dba As DBAccess = Nothing
            Dim alParameters As New ArrayList
            Dim strSQL As String = String.Empty
            Dim dr As IDataReader = Nothing
            ' dtAppDate holds the latest TaskHistory applied date as a short date string, or stays
            ' empty when the task has no history; that choice picks the branch taken after the
            ' invoiced-time query.
            Dim dtAppDate As String = String.Empty

            ' Change to accepting Guid list.
            If Not Albezo.CommonServices.CPUtilities.ValidateGuidList(sTaskId) Then
                ' A rejected id exits before any connection is made, leaving all ByRef arguments
                ' untouched.
                Return 1
            End If
            Try
                ' A connection string of one character or less counts as unset, and the
                ' parameterless DBAccess is used instead; every method below picks its connection
                ' the same way.
                If msConnectionString.Length > 1 Then
                    dba = New DBAccess(msConnectionString, msProvider)
                Else
                    dba = New DBAccess
                End If

                'do the difference to get new value if approved completely. 
                strSQL = "Select Max(AppliedDate) as AppliedDate FROM TaskHistory " & Common.WithNoLock & " " & _
                            "WHERE TaskId = ? "
                alParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))
                ' CloseConnection ties the connection to the reader, so closing dr below also
                ' closes the connection before the second query runs.
                dr = dba.ExecuteReader(strSQL, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
                ' MAX over no rows still returns one row holding NULL, so the IsDBNull check, not
                ' Read, is what detects a task without history.
                If dr.Read Then
                    If (Not dr.IsDBNull(0)) Then
                        ' ToShortDateString drops the time part and follows the current culture's
                        ' short date pattern.
                        dtAppDate = dr.GetDateTime(0).ToShortDateString
                        dtEffectiveDate = dr.GetDateTime(0).ToShortDateString
                    End If
                End If

                'see if there is approved invoiced time -- max date
                If Not dr Is Nothing Then
                    ' The first reader and the DBAccess resources are released here so the same
                    ' DBAccess object can run the second query.
                    If Not dr.IsClosed Then dr.Close()
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not dba Is Nothing Then
                    dba.ReleaseObjects()
                End If

                ' The second query takes the latest TimeDate among time entries invoiced against
                ' this task on invoices whose upper-cased status is PA, P2A, A or D; invoices in
                ' any other status are not counted.
                strSQL = "SELECT Max(T.TimeDate)as AppliedDate FROM Time T " & Common.WithNoLock & ", InvoicedTime IT " & Common.WithNoLock & ", Invoice I " & Common.WithNoLock & " " & _
                            " WHERE T.TimeId = IT.TimeId AND IT.InvoiceId = I.InvoiceId " & _
                            " AND (upper(I.Status)='PA' OR upper(I.Status)='P2A' OR upper(I.Status)='A' OR upper(I.Status)='D') " & _
                            " AND IT.TaskId = ?"
                ' A new list is built because the first one still holds the @TaskId parameter from
                ' the history query.
                alParameters = New ArrayList
                alParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))
                dr = dba.ExecuteReader(strSQL, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
                If dr.Read Then
                    If (Not dr.IsDBNull(0)) Then
                        ' bInvoicedTask is only ever set to True here; a task with no matching
                        ' invoiced time leaves the caller's value as it was.
                        bInvoicedTask = True 'invoicing has occured
                        'see if dtApprovalInvoicedTimeDate is less than or equal to dtEffectiveDate.  if so exit function and do not return a value for b/c effectivedate will 'auto-update' correctly.
                        If (dtAppDate <> "") Then
                            ' DateDiff gives the applied date minus the invoiced maximum in days.
                            ' Example: invoiced maximum on day 10 and applied date on day 15 gives
                            ' 5, so dtApprovalInvoicedTimeDate becomes the applied date; applied
                            ' on day 8 gives -2 and the same day gives 0, and both leave it
                            ' unchanged. CDate reparses dtAppDate under the same culture that
                            ' formatted it.
                            If DateDiff("d", dr.GetDateTime(0), FormatDateTime(CDate(dtAppDate), DateFormat.ShortDate)) > 0 Then
                                dtApprovalInvoicedTimeDate = dtAppDate
                            End If
                        Else
                            ' With no history date to compare, the latest invoiced TimeDate itself
                            ' is reported.
                            dtApprovalInvoicedTimeDate = dr.GetDateTime(0).ToShortDateString
                        End If
                    End If
                End If

            Catch ex As Exception
                Throw New Exception("Albezo.Task.GetEffectiveAndAppInvoicedTimeDate -> " & ex.Message)
            Finally
                If Not dr Is Nothing Then
                    ' The reader is still open here when the second query succeeded, so it is
                    ' closed and disposed before the connection objects are released.
                    dr.Close()
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not dba Is Nothing Then
                    dba.ReleaseObjects()
                    dba = Nothing
                End If
                If Not alParameters Is Nothing Then
                    alParameters.Clear()
                    alParameters = Nothing
                End If
            End Try

            Return 1

        End Function

        '#######################################################################################################
        'Function Name: IsRSWorkFlowEnable
        'Purpose: Passing EntID and Level as paramter and getting status based on Feature set up.
        'Begin of Procedure
        'Parameters:   sEntityID,sLevel
        'Returns:      Boolean
        'Created Date : -
        '#######################################################################################################

        Public Function IsRSWorkFlowEnable(ByVal sEntityID As String, ByVal sLevel As String) As Boolean

            Dim dba As DBAccess = Nothing
            Dim alParameters As New ArrayList
            Dim strSQL As String = String.Empty
            Dim dr As IDataReader = Nothing
            ' A Boolean starts as False, so a query that returns no row gives False.
            Dim bIsResRequestEnable As Boolean

            ' Change to accepting Guid list.
            If Not Albezo.CommonServices.CPUtilities.ValidateGuidList(sEntityID) Then
                Return False
            End If

            Try

                If msConnectionString.Length > 1 Then
                    dba = New DBAccess(msConnectionString, msProvider)
                Else
                    dba = New DBAccess
                End If
                ' The Provider app setting picks the SQL form: SqlClient selects the scalar
                ' function directly, while OleDB appends FROM DUAL.
                If System.Configuration.ConfigurationManager.AppSettings("Provider") = "SqlClient" Then
                    strSQL = "SELECT [dbo].[F_IsRESResourceRequest](?,?)"
                Else
                    If System.Configuration.ConfigurationManager.AppSettings("Provider") = "OleDB" Then
                        strSQL = "SELECT [dbo].[F_IsRESResourceRequest](?,?) FROM DUAL"
                    End If
                End If

                ' Parameter order follows the function's two ? markers: entity id first, then
                ' level.
                alParameters.Add(New CPDBParameter("@EntityID", DbType.Guid, New Guid(sEntityID.ToUpper)))
                alParameters.Add(New CPDBParameter("@Level", DbType.String, sLevel))
                dr = dba.ExecuteReader(strSQL, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
                If dr.Read Then
                    ' Convert.ToBoolean accepts a bit or numeric result, any non-zero number
                    ' giving True; a DBNull result throws and is reported through the Catch.
                    bIsResRequestEnable = Convert.ToBoolean(dr.GetValue(0))
                End If

            Catch ex As Exception
                Throw New Exception("Albezo.Task.IsRSWorkFlowEnable -> " & ex.Message)
            Finally
                If Not dr Is Nothing Then
                    If Not dr.IsClosed Then dr.Close()
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not dba Is Nothing Then
                    dba.ReleaseObjects()
                    dba = Nothing
                End If
                If Not alParameters Is Nothing Then
                    alParameters.Clear()
                    alParameters = Nothing
                End If
            End Try

            Return bIsResRequestEnable

        End Function

        '#######################################################################################################
        'Function Name: IsResourceManager
        'Purpose: Checks whether the resource is resource manager at given level
        'Begin of Procedure
        'Parameters:   sRID,sEngID,sPrjID,sLevel
        'Returns:      Boolean
        'Created Date : -
        '#######################################################################################################

        Public Function IsResourceManager(ByVal sRID As String, ByVal sEngID As String, ByVal sPrjID As String, ByVal sLevel As String) As Boolean

            Dim dba As DBAccess = Nothing
            Dim alParameters As New ArrayList
            Dim strSQL As String = String.Empty
            Dim dr As IDataReader = Nothing
            Dim bIsResourceManager As Boolean = False
            ' change to accept comma separated list
            If Not Albezo.CommonServices.CPUtilities.ValidateGuidList(sRID) Then
                Return False
            End If

            Try

                If msConnectionString.Length > 1 Then
                    dba = New DBAccess(msConnectionString, msProvider)
                Else
                    dba = New DBAccess
                End If
                If System.Configuration.ConfigurationManager.AppSettings("Provider") = "SqlClient" Then
                    strSQL = "SELECT [dbo].[F_isResourceManager](?,?,?,?)"
                Else
                    If System.Configuration.ConfigurationManager.AppSettings("Provider") = "OleDB" Then
                        strSQL = "SELECT [dbo].[F_isResourceManager](?,?,?,?) FROM DUAL"
                    End If
                End If

                ' The four parameters follow the function's argument order: resource, engagement,
                ' project, level. These ids skip ToUpper, which does not matter because Guid
                ' parsing ignores letter case.
                alParameters.Add(New CPDBParameter("@ResourceID", DbType.Guid, New Guid(sRID)))
                alParameters.Add(New CPDBParameter("@EngID", DbType.Guid, New Guid(sEngID)))
                alParameters.Add(New CPDBParameter("@PrjID", DbType.Guid, New Guid(sPrjID)))
                alParameters.Add(New CPDBParameter("@Level", DbType.String, sLevel))
                dr = dba.ExecuteReader(strSQL, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
                If dr.Read Then
                    ' The database function alone decides the answer; with no row the method keeps
                    ' its initial False.
                    bIsResourceManager = Convert.ToBoolean(dr.GetValue(0))
                End If

            Catch ex As Exception
                Throw New Exception("Albezo.Task.IsResourceManager -> " & ex.Message)
            Finally
                If Not dr Is Nothing Then
                    If Not dr.IsClosed Then dr.Close()
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not dba Is Nothing Then
                    dba.ReleaseObjects()
                    dba = Nothing
                End If
                If Not alParameters Is Nothing Then
                    alParameters.Clear()
                    alParameters = Nothing
                End If
            End Try

            Return bIsResourceManager

        End Function

        '#######################################################################################################
        'Function Name: IsAllowSoftBooking
        'Purpose: Passing EnitityID and Level as paramter and get back status
        'Begin of Procedure
        'Parameters:   sEntityID,sLevel
        'Returns:      Boolean
        'Created Date : Jan 10,2007
        '#######################################################################################################

        Public Function IsAllowSoftBooking(ByVal sEntityID As String, _
        ByVal sLevel As String) As Boolean

            Dim dba As DBAccess = Nothing
            Dim alParameters As New ArrayList
            Dim strSQL As String = String.Empty
            Dim dr As IDataReader = Nothing
            ' status starts False and is replaced only when the function returns a row.
            Dim status As Boolean = False
            ' change to accept comma separated list.
            If Not Albezo.CommonServices.CPUtilities.ValidateGuidList(sEntityID) Then
                Return False
            End If

            Try

                If msConnectionString.Length > 1 Then
                    dba = New DBAccess(msConnectionString, msProvider)
                Else
                    dba = New DBAccess
                End If
                If System.Configuration.ConfigurationManager.AppSettings("Provider") = "SqlClient" Then
                    strSQL = "SELECT [dbo].[F_AllowSoftBooking](?,?)"
                Else
                    If System.Configuration.ConfigurationManager.AppSettings("Provider") = "OleDB" Then
                        strSQL = "SELECT [dbo].[F_AllowSoftBooking](?,?) FROM DUAL"
                    End If
                End If

                ' Bound in the order of the function's markers: entity id, then level.
                alParameters.Add(New CPDBParameter("@EntityID", DbType.Guid, New Guid(sEntityID.ToUpper)))
                alParameters.Add(New CPDBParameter("@Level", DbType.String, sLevel))
                dr = dba.ExecuteReader(strSQL, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
                If dr.Read Then
                    ' As in the other checks, a DBNull result makes Convert.ToBoolean throw rather
                    ' than return False.
                    status = Convert.ToBoolean(dr.GetValue(0))
                End If

            Catch ex As Exception
                Throw New Exception("Albezo.Task.IsAllowSoftBooking -> " & ex.Message)
            Finally
                If Not dr Is Nothing Then
                    If Not dr.IsClosed Then dr.Close()
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not dba Is Nothing Then
                    dba.ReleaseObjects()
                    dba = Nothing
                End If
                If Not alParameters Is Nothing Then
                    alParameters.Clear()
                    alParameters = Nothing
                End If
            End Try

            Return status

        End Function


        '#######################################################################################################
        'Function Name: IsAllowLevelResourceRequest
        'Purpose: Checks whether resource requests are allowed for the entity at the given levels
        'Created Date : Jan 10,2008
        '#######################################################################################################

        Public Function IsAllowLevelResourceRequest(ByVal sEntityID As String, _
        ByVal sELevel As String, ByVal sRLevel As String) As Boolean

            Dim dba As DBAccess = Nothing
            Dim alParameters As New ArrayList
            Dim strSQL As String = String.Empty
            Dim dr As IDataReader = Nothing
            Dim status As Boolean = False
            'change to accept comma separated list.
            If Not Albezo.CommonServices.CPUtilities.ValidateGuidList(sEntityID) Then
                Return False
            End If

            Try

                If msConnectionString.Length > 1 Then
                    dba = New DBAccess(msConnectionString, msProvider)
                Else
                    dba = New DBAccess
                End If
                If System.Configuration.ConfigurationManager.AppSettings("Provider") = "SqlClient" Then
                    strSQL = "SELECT [dbo].[F_IsAllowLevelResourceRequest](?,?,?)"
                Else
                    If System.Configuration.ConfigurationManager.AppSettings("Provider") = "OleDB" Then
                        strSQL = "SELECT [dbo].[F_IsAllowLevelResourceRequest](?,?,?) FROM DUAL"
                    End If
                End If

                ' sELevel and sRLevel are bound to the second and third markers in that order;
                ' swapping the arguments swaps which level the database function receives in each
                ' position.
                alParameters.Add(New CPDBParameter("@EntityID", DbType.Guid, New Guid(sEntityID.ToUpper)))
                alParameters.Add(New CPDBParameter("@ELevel", DbType.String, sELevel))
                alParameters.Add(New CPDBParameter("@RLevel", DbType.String, sRLevel))
                dr = dba.ExecuteReader(strSQL, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
                If dr.Read Then
                    ' The function's scalar becomes the result; no row leaves False.
                    status = Convert.ToBoolean(dr.GetValue(0))
                End If

            Catch ex As Exception
                Throw New Exception("Albezo.Task.IsAllowLevelResourceRequest -> " & ex.Message)
            Finally
                If Not dr Is Nothing Then
                    If Not dr.IsClosed Then dr.Close()
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not dba Is Nothing Then
                    dba.ReleaseObjects()
                    dba = Nothing
                End If
                If Not alParameters Is Nothing Then
                    alParameters.Clear()
                    alParameters = Nothing
                End If
            End Try

            Return status

        End Function

        ''' <summary>
        ''' Retrieves the functions and associated skills or competencies and returns a cross referenced
        ''' xml string for use on a client page.
        ''' </summary>
        ''' <returns>String referencing functions, skills and/or competencies as arrays</returns>
        ''' <remarks>All entitled functions, skills or competencies are returned. This means function 1 
        ''' is referenced twice as there are two rows that reference it. As the user selects various functions, 
        ''' skills or competencies a cross referenced match (or many or none) is 
        ''' returned. The client treatment of the xml is detailed 
        ''' on an MSDN Online article - please refer to 
        ''' http://msdn2.microsoft.com/en-us/library/ms974576.aspx
        ''' Detailed up all 4 sections which explain the entire process.
        ''' </remarks>
        Public Function GetFunctionQualification() As String

            Dim dba As DBAccess = Nothing
            Dim strSQL As String = String.Empty
            Dim dr As IDataReader = Nothing
            Dim strResult As String

            Dim objRoot As System.Xml.XmlElement
            Dim objFunction As System.Xml.XmlElement
            Dim objSkillsArray As System.Xml.XmlElement = Nothing
            Dim objCompetenciesArray As System.Xml.XmlElement = Nothing
            Dim objNode As System.Xml.XmlElement
            Dim objDoc As New System.Xml.XmlDocument()
            ' prevFuncID holds the previous row's function id; starting empty means the first row
            ' always opens a new Function element.
            Dim currFuncID As String
            Dim prevFuncID As String = String.Empty

            Try
                If msConnectionString.Length > 1 Then
                    dba = New DBAccess(msConnectionString, msProvider)
                Else
                    dba = New DBAccess
                End If

                ' The UNION merges skill rows, with competency NULL, and competency rows, with
                ' skill NULL, into one three-column result read by ordinal: 0 function, 1 skill, 2
                ' competency. fs.* therefore has to yield exactly function then skill to line up
                ' with the second SELECT. UNION also drops exact duplicate rows, and ORDER BY
                ' functionid keeps each function's rows together, which the grouping loop depends
                ' on; unordered rows would split one function into several Function elements.
                strSQL = "select fs.*, null as competencyid from functionskills fs " & Common.WithNoLock & _
                         " union select fc.functionid, null as skillid, fc.skillcompetencyid " & _
                         " from functioncompetency fc " & Common.WithNoLock & _
                         " order by functionid, skillid"

                ' The query has no markers, so Nothing is passed instead of a parameter list.
                dr = dba.ExecuteReader(strSQL, Nothing, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

                'Declare Root element
                objRoot = objDoc.CreateElement("root")
                objDoc.AppendChild(objRoot)

                While dr.Read()
                    ' The ordered rows make this a control-break loop: when the function id
                    ' changes, new Function, Skills and Competencies elements are started and
                    ' later rows append to them.
                    currFuncID = dr.GetGuid(0).ToString

                    'Create new Function, Skill and Competency arrays only if necessary.
                    If prevFuncID <> currFuncID Then

                        ' Example: rows (F1,S1,null), (F1,S2,null), (F1,null,C1), (F2,S3,null)
                        ' produce two Function elements; F1 holds Skills S1 and S2 and Competency
                        ' C1, while F2 holds Skill S3 and an empty Competencies element.
                        objFunction = objDoc.CreateElement("Function")
                        objFunction.SetAttribute("ID", currFuncID.ToUpper)
                        objRoot.AppendChild(objFunction)

                        objSkillsArray = objDoc.CreateElement("Skills")
                        objFunction.AppendChild(objSkillsArray)

                        objCompetenciesArray = objDoc.CreateElement("Competencies")
                        objFunction.AppendChild(objCompetenciesArray)

                    End If


                    'Create element to represent current skill or competency

                    If dr.IsDBNull(2) Then
                        'Skill node
                        objNode = objDoc.CreateElement("Skill")
                        ' Guid.ToString gives lower-case hex, so ToUpper is what makes every Skill
                        ' and Competency ID upper case, like the Function ID.
                        objNode.SetAttribute("ID", dr.GetGuid(1).ToString.ToUpper)
                        objSkillsArray.AppendChild(objNode)

                    ElseIf dr.IsDBNull(1) Then
                        'Competency node
                        objNode = objDoc.CreateElement("Competency")
                        objNode.SetAttribute("ID", dr.GetGuid(2).ToString.ToUpper)
                        objCompetenciesArray.AppendChild(objNode)

                    End If

                    ' Saved after the row is placed so the next row can tell whether it still
                    ' belongs to the same function.
                    prevFuncID = currFuncID

                End While

                ' With no rows the result is the root element with no children.
                strResult = objDoc.OuterXml


            Catch ex As Exception
                Throw New Exception("Albezo.Task.GetFunctionQualification -> " & ex.Message)
            Finally

                If Not dr Is Nothing Then
                    If Not dr.IsClosed Then
                        dr.Close()
                    End If
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not dba Is Nothing Then
                    dba.ReleaseObjects()
                    dba = Nothing
                End If

                ' strResult already holds the serialized text, so dropping the XML references here
                ' does not affect the returned value.
                objRoot = Nothing
                objFunction = Nothing
                objSkillsArray = Nothing
                objCompetenciesArray = Nothing
                objNode = Nothing
                objDoc = Nothing
            End Try

            Return strResult

        End Function

        Public Function EngHasNonCommitedInvoice(ByVal sTaskId As String, ByVal sType As String) As Boolean

            Dim dba As DBAccess = Nothing
            Dim alParameters As New ArrayList
            Dim strSQL As String = String.Empty
            Dim dr As IDataReader = Nothing
            Dim bRetVal As Boolean = False

            ' Change to accepting Guid list.
            If Not Albezo.CommonServices.CPUtilities.ValidateGuidList(sTaskId) Then
                ' An id rejected by ValidateGuidList gives False without touching the database.
                Return (bRetVal)
            End If

            Try

                If msConnectionString.Length > 1 Then
                    dba = New DBAccess(msConnectionString, msProvider)
                Else
                    dba = New DBAccess
                End If
                If System.Configuration.ConfigurationManager.AppSettings("Provider") = "SqlClient" Then
                    strSQL = "SELECT [dbo].[F_EngHasNonCommitedInvoice](?,?)"
                Else
                    If System.Configuration.ConfigurationManager.AppSettings("Provider") = "OleDB" Then
                        strSQL = "SELECT [dbo].[F_EngHasNonCommitedInvoice](?,?) FROM DUAL"
                    End If
                End If

                alParameters.Add(New CPDBParameter("@ItemId", DbType.Guid, New Guid(sTaskId.ToUpper)))
                alParameters.Add(New CPDBParameter("@Type", DbType.String, sType))
                dr = dba.ExecuteReader(strSQL, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
                If dr.Read Then
                    ' CBool converts the function's scalar; no row leaves False.
                    bRetVal = CBool(dr.GetValue(0))
                End If

            Catch ex As Exception
                Throw New Exception("Albezo.Task.EngHasNonCommitedInvoice -> " & ex.Message)
            Finally
                If Not dr Is Nothing Then
                    If Not dr.IsClosed Then dr.Close()
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not dba Is Nothing Then
                    dba.ReleaseObjects()
                    dba = Nothing
                End If
                If Not alParameters Is Nothing Then
                    alParameters.Clear()
                    alParameters = Nothing
                End If
            End Try

            ' return the result
            Return bRetVal

        End Function

        ''' <summary>
        ''' Returns True when the task has invoiced time on a split-billing engagement whose invoice
        ''' is in any status other than A, C or X.
        ''' </summary>
        Public Function DisableFixFee(ByVal sTaskId As String) As Boolean

            Dim dba As DBAccess = Nothing
            Dim alParameters As New ArrayList
            Dim strSQL As String = String.Empty
            Dim dr As IDataReader = Nothing
            Dim bRetVal As Boolean = False

            ' Change to accepting Guid list.
            If Not Albezo.CommonServices.CPUtilities.ValidateGuidList(sTaskId) Then
                Return (bRetVal)
            End If

            Try

                If msConnectionString.Length > 1 Then
                    dba = New DBAccess(msConnectionString, msProvider)
                Else
                    dba = New DBAccess
                End If

                ' Counts invoiced time entries for the task, joined through their engagement with
                ' SplitBilling 1, on invoices whose upper-cased status is not A, C or X. Example:
                ' two such entries give a count of 2 and the method returns True; a task whose
                ' invoiced time sits only on A, C or X invoices, or that has none, gives 0 and
                ' False.
                strSQL = "SELECT COUNT(1) FROM Engagement E " & Common.WithNoLock & " " & _
                            "INNER JOIN Time T " & Common.WithNoLock & " ON E.EngagementId = T.EngagementId AND E.SplitBilling = 1 " & _
                            " INNER JOIN InvoicedTime IT " & Common.WithNoLock & " ON T.TimeId = IT.TimeId " & _
                            " INNER JOIN Invoice I " & Common.WithNoLock & " ON IT.InvoiceId = I.InvoiceId AND (UPPER(I.Status)<>'A' AND upper(I.Status)<>'C' AND upper(I.Status)<>'X') " & _
                            " WHERE IT.TaskId = ?"
                alParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))
                dr = dba.ExecuteReader(strSQL, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
                If dr.Read Then
                    'since these are splt billing engagement, if we find even 1 PRE-APPLIED invoice - disable the field
                    If CInt(dr.GetValue(0)) > 0 Then
                        bRetVal = True
                    Else
                        bRetVal = False 'if we assigned bRetVal to false and if sesssion var is true it will keep the 1 td dark-colored
                    End If
                End If

            Catch ex As Exception
                Throw New Exception("Albezo.Task.DisableFixFee -> " & ex.Message)
            Finally
                If Not dr Is Nothing Then
                    If Not dr.IsClosed Then dr.Close()
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not dba Is Nothing Then
                    dba.ReleaseObjects()
                    dba = Nothing
                End If
                If Not alParameters Is Nothing Then
                    alParameters.Clear()
                    alParameters = Nothing
                End If
            End Try

            ' return the result
            Return bRetVal
        End Function

        Public Function CheckMspTask(ByVal sTaskId As String) As Boolean

            Dim dba As DBAccess = Nothing
            Dim alParameters As New ArrayList
            Dim strSQL As String = String.Empty
            Dim dr As IDataReader = Nothing
            Dim bRetVal As Boolean = False

            ' Change to accepting Guid list.
            If Not Albezo.CommonServices.CPUtilities.ValidateGuidList(sTaskId) Then
                Return (bRetVal)
            End If

            Try

                If msConnectionString.Length > 1 Then
                    dba = New DBAccess(msConnectionString, msProvider)
                Else
                    dba = New DBAccess
                End If

                ' A task row that exists, is not deleted and has a non-NULL MSP_TaskUniqueId gives
                ' True; a missing or deleted task, or a NULL column, gives False.
                strSQL = "SELECT MSP_TaskUniqueId FROM Tasks " & Common.WithNoLock & " WHERE TaskID = ? and DELETED =0"
                alParameters.Add(New CPDBParameter("@TaskId", DbType.Guid, New Guid(sTaskId.ToUpper)))
                dr = dba.ExecuteReader(strSQL, alParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
                If dr.Read Then
                    If Not dr.IsDBNull(0) Then
                        bRetVal = True
                    End If
                End If

            Catch ex As Exception
                Throw New Exception("Albezo.Task.CheckMspTask -> " & ex.Message)
            Finally
                If Not dr Is Nothing Then
                    If Not dr.IsClosed Then dr.Close()
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not dba Is Nothing Then
                    dba.ReleaseObjects()
                    dba = Nothing
                End If
                If Not alParameters Is Nothing Then
                    alParameters.Clear()
                    alParameters = Nothing
                End If
            End Try

            ' return the result
            Return bRetVal
        End Function

        Public Function GetResourceFeature(ByVal sResourceId As String, ByVal sFeatCode As String) As Boolean
            Try
                ' The answer comes straight from CPFeatures.CheckFeature; this method adds only
                ' the error-message prefix and does no id validation of its own.
                Return CPFeatures.CheckFeature(sResourceId, sFeatCode)
            Catch ex As Exception
                Throw New Exception("Albezo.Task.GetResourceFeature -> " & ex.Message)
            End Try
        End Function

#End Region


    End Class 'Task

End Namespace
