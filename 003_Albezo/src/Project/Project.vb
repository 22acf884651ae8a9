' Reads project data from the database for the Project class, either filling the current
' instance's properties or returning single values and DataSets to the caller. Every method
' follows the same steps. It picks a DBAccess from msConnectionString and msProvider, binds Guid
' and string parameters to ? placeholders in fixed SQL text, and reads the first row or a whole
' DataSet. It then closes the reader and releases DBAccess in Finally. GetProject runs only when
' miCpAction is CPAction.GetProjectValues, and copies each column it finds into a matching
' property. Errors are reported in three ways: some methods return text through a ByRef strError,
' GetFPBillingOffice and GetCostCenter ignore them, and PopulateCompetitors rethrows them.
#Region " Imports "

Imports System
Imports System.Data
Imports System.Web.HttpContext
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.ExceptionHandling
Imports System.Text
Imports Albezo.CommonServices.Logging
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.Extensions

#End Region

Namespace Project

#Region " Project "

    Partial Public Class Project

#Region " Methods "

#Region " public "

#Region " GetProject "
        ''' <summary>
        ''' Loads one project row by id into this instance's properties. Returns True when the query
        ''' ran, or False on error, with strError holding the full exception text. Nothing is
        ''' queried unless miCpAction equals CPAction.GetProjectValues; otherwise strError gets
        ''' INVALID_Mode. Passing column names in StrColumns narrows the SELECT to those Project
        ''' columns. Passing Nothing or an empty array runs the wide joined query instead.
        ''' </summary>
        Public Function GetProject(ByVal sProjectId As System.Guid, ByVal StrColumns() As String, ByRef strError As String) As Boolean

            ' --------------------------------------------------
            ' Purpose: This function retrieves a record from the 
            '          project table, given a project id.
            ' --------------------------------------------------

            Dim iIterator As IEnumerator
            ' Counts the names appended so far, so that only the first name goes in without a
            ' leading comma.
            Dim iCount As Short
            Dim strSQL As String = String.Empty
            Dim sbTemp As New StringBuilder
            Dim db As DBAccess = Nothing
            Dim arrParam As New ArrayList
            Dim dataReader As IDataReader = Nothing
            Dim iPosition As Short
            ' Stays False unless the query completes, so the wrong-mode and error paths both
            ' return False.
            Dim bRetVal As Boolean = False

            ' Cleared first so a caller that reuses the variable sees only text from this call.
            strError = String.Empty

            Try

                ' The mode check comes before any database work; in any other mode the method
                ' falls straight to the INVALID_Mode branch.
                If miCpAction = CPAction.GetProjectValues Then

                    If StrColumns IsNot Nothing Then
                        ' Example: {"Name", "ProjectStatus"} builds "Name,ProjectStatus", giving
                        ' SELECT Name,ProjectStatus FROM Project WITH (NOLOCK) WHERE ProjectId =
                        ' ?. The names are pasted into the SQL text as given, so each must be a
                        ' column of the Project table.
                        iIterator = StrColumns.GetEnumerator
                        While iIterator.MoveNext
                            If iCount = 0 Then
                                strSQL = CType(iIterator.Current, String)
                            Else
                                strSQL = strSQL & "," & CType(iIterator.Current, String)
                            End If
                            iCount += 1
                        End While
                    End If

                    ' strSQL is still empty here when StrColumns was Nothing or held no entries,
                    ' and that case selects the full joined query below.
                    If strSQL.Length > 0 Then
                        strSQL = "SELECT " & strSQL & " FROM Project  WITH (NOLOCK) WHERE ProjectId = ?"
                    Else
                        ' Inner joins to Customer, Engagement and ManageMember mean that a project
                        ' lacking any of them returns no row. Left joins to Contact and
                        ' CostCenters keep the row when those are missing. The aliases (COName,
                        ' EngagementName, AltCName, ManagerId, CostCenterName and others) are the
                        ' names looked up below. If ManageMember holds several rows for the
                        ' project, only the first row returned is read.
                        strSQL = "Select p.*, co.Name As COName, e.name as EngagementName, e.AlternateName as AltEName, e.EngagementStatus, e.billable as EB, e.AllowPrjMgrBillCont, e.AllowProjectOveride, c.name as CustomerName, c.AlternateName as AltCName, co1.Name As BCOName, m.ResourceId as ManagerId, cc.name as CostCenterName From  Project p  WITH (NOLOCK) LEFT OUTER JOIN Contact co  WITH (NOLOCK) on p.ProjectContactId = co.ContactId  LEFT OUTER JOIN Contact co1   WITH (NOLOCK) on p.BillingContactId = co1.ContactId INNER JOIN  Customer c  WITH (NOLOCK) on c.CustomerId = p.CustomerId INNER JOIN  Engagement e  WITH (NOLOCK) on e.EngagementId = p.EngagementId INNER JOIN ManageMember m  WITH (NOLOCK) on p.ProjectId=m.ProjectId Left Join CostCenters cc  WITH (NOLOCK) on cc.CostCenter = p.CostCenterId where p.ProjectId = ?"
                    End If

                    ' A stored connection string longer than one character is used together with
                    ' msProvider. Otherwise the parameterless DBAccess constructor supplies the
                    ' connection. Every method below repeats this choice.
                    If msConnectionString.Length > 1 Then
                        db = New DBAccess(msConnectionString, msProvider)
                    Else
                        db = New DBAccess()
                    End If

                    ' The id is bound as a Guid parameter for the single ? placeholder and never
                    ' enters the SQL text.
                    arrParam.Add(New CPDBParameter("@ProjectId", DbType.Guid, sProjectId))
                    ' CloseConnection ties the connection to the reader, so closing the reader in
                    ' Finally also closes the connection.
                    dataReader = db.ExecuteReader(strSQL, arrParam, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

                    ' Only the first row is read. When no row matches, no property changes, yet
                    ' bRetVal is still set True below.
                    If dataReader.Read Then

                        ' Each block assigns a property only when GetColumnPosition returns a
                        ' position above -1. A column absent from a narrowed SELECT therefore
                        ' leaves that property at its earlier value. If a typed getter fails, the
                        ' Catch sets strError and returns False, but properties assigned before
                        ' that point keep their new values.
                        iPosition = Me.GetColumnPosition(dataReader, "ManagerId")

                        If iPosition > -1 Then
                            Me.ManagerId = dataReader.GetGuid(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, "CustomerName")

                        If iPosition > -1 Then
                            Me.CustomerName = dataReader.GetString(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, "AltCName")

                        If iPosition > -1 Then
                            Me.AltCusName = dataReader.GetString(iPosition)
                        End If

                        ' Customerid and Engagementid come through p.* in the full query. With a
                        ' narrowed list they are present only when requested.
                        iPosition = Me.GetColumnPosition(dataReader, "Customerid")

                        If iPosition > -1 Then
                            Me.CustomerId = dataReader.GetGuid(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, "Engagementid")

                        If iPosition > -1 Then
                            Me.EngagementId = dataReader.GetGuid(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, "EngagementName")

                        If iPosition > -1 Then
                            Me.EngagementName = dataReader.GetString(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, "AltEName")

                        If iPosition > -1 Then
                            Me.AltEngName = dataReader.GetString(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, "EngagementStatus")

                        If iPosition > -1 Then
                            Me.EngagementStatus = dataReader.GetString(iPosition)
                        End If

                        ' The P_ constants are the Project column names used in this lookup. The
                        ' quoted literals above match aliases that exist only in the joined query.
                        iPosition = Me.GetColumnPosition(dataReader, P_Name)

                        If iPosition > -1 Then
                            Me.Name = dataReader.GetString(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_AltName)

                        If iPosition > -1 Then
                            Me.AlternateName = dataReader.GetString(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_Description)

                        If iPosition > -1 Then
                            Me.Description = dataReader.GetString(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_UserDefinedProjectId)

                        If iPosition > -1 Then
                            Me.UserDefinedProjectId = dataReader.GetString(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_ProjectStatus)

                        If iPosition > -1 Then
                            Me.ProjectStatus = dataReader.GetString(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_Currency)

                        If iPosition > -1 Then
                            Me.Currency = dataReader.GetString(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_ProjectType)

                        If iPosition > -1 Then
                            Me.ProjectType = dataReader.GetString(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_Billable)

                        If iPosition > -1 Then
                            Me.Billable = dataReader.GetBoolean(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_AllowExpenseOveride)

                        If iPosition > -1 Then
                            Me.AllowExpenseOveride = dataReader.GetBoolean(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_AvailToGuest)

                        If iPosition > -1 Then
                            Me.AvailToGuest = dataReader.GetBoolean(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_DisplaymSP_WBS)

                        If iPosition > -1 Then
                            Me.DisplaymSP_WBS = dataReader.GetBoolean(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_AllowTransfer)

                        If iPosition > -1 Then
                            Me.AllowTransfer = dataReader.GetBoolean(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_SecondLevelApproval)

                        If iPosition > -1 Then
                            Me.SecondLevelApproval = dataReader.GetBoolean(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_AllowTaskExpenses)

                        If iPosition > -1 Then
                            Me.AllowTaskExpenses = dataReader.GetBoolean(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_ProjectAllocation)

                        If iPosition > -1 Then
                            Me.ProjectAllocation = dataReader.GetBoolean(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_PlannedStart)

                        If iPosition > -1 Then
                            Me.PlannedStart = dataReader.GetDateTime(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_PlannedFinish)

                        If iPosition > -1 Then
                            Me.PlannedFinish = dataReader.GetDateTime(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_FirstStatus)

                        If iPosition > -1 Then
                            Me.FirstStatus = dataReader.GetDateTime(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_SecondLevelApprovalId)

                        If iPosition > -1 Then
                            Me.SecondLevelApprovalId = dataReader.GetGuid(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_AltSecondLevelApprovalId)

                        If iPosition > -1 Then
                            Me.AltSecondLevelApprovalId = dataReader.GetGuid(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_CPProjectType)

                        If iPosition > -1 Then
                            Me.CPProjectType = dataReader.GetGuid(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_ProjectContactId)

                        If iPosition > -1 Then
                            Me.ProjectContactId = dataReader.GetGuid(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_BillingContactId)

                        If iPosition > -1 Then
                            Me.BillingContactId = dataReader.GetGuid(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_WorkPerformedFor)

                        If iPosition > -1 Then
                            Me.WorkPerformedFor = dataReader.GetGuid(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_OpportunityId)

                        If iPosition > -1 Then
                            Me.OpportunityId = dataReader.GetGuid(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_ProjectPriority)

                        If iPosition > -1 Then
                            ' Decimal columns go straight into Decimal properties. BaselineHours
                            ' further down is the exception and is converted to Double.
                            Me.ProjectPriority = dataReader.GetDecimal(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_RevAdj)

                        If iPosition > -1 Then
                            Me.RevAdj = dataReader.GetDecimal(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_Value)

                        If iPosition > -1 Then
                            Me.ProjectValue = dataReader.GetDecimal(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_PlannedHours)

                        If iPosition > -1 Then
                            Me.PlannedHours = dataReader.GetDecimal(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_LabourBudget)

                        If iPosition > -1 Then
                            Me.LabourBudget = dataReader.GetDecimal(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_ExpenseBudget)

                        If iPosition > -1 Then
                            Me.ExpenseBudget = dataReader.GetDecimal(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_OtherExpenseBudget)

                        If iPosition > -1 Then
                            Me.OtherExpenseBudget = dataReader.GetDecimal(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_StatusFrequency)

                        If iPosition > -1 Then
                            ' StatusFrequency and LCID are read with GetInt16, so the column
                            ' values must be 16-bit integers for the getter to succeed.
                            Me.StatusFrequency = dataReader.GetInt16(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_SubprojectOrder)

                        If iPosition > -1 Then
                            ' Read as Int32 and then narrowed to Int16. A value outside
                            ' -32768..32767 raises an overflow, which the Catch reports through
                            ' strError.
                            Me.SubprojectOrder = CType(dataReader.GetInt32(iPosition), Int16)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_LCID)

                        If iPosition > -1 Then
                            Me.LCID = dataReader.GetInt16(iPosition)
                        End If

                        ' In the full query these two flags come from the Engagement join
                        ' (e.AllowProjectOveride, e.AllowPrjMgrBillCont). A narrowed query selects
                        ' only from Project and returns them only if Project has such columns.
                        iPosition = Me.GetColumnPosition(dataReader, "AllowProjectOveride")
                        If iPosition > -1 Then
                            Me.AllowProjectOveride = dataReader.GetBoolean(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, "AllowPrjMgrBillCont")
                        If iPosition > -1 Then
                            Me.AllowPrjMgrBillCont = dataReader.GetBoolean(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, "MSP_ProjectId")
                        If iPosition > -1 Then
                            ' MSP_ProjectId is the one field here read with GetInt32 and stored
                            ' without narrowing.
                            Me.MSP_ProjectId = dataReader.GetInt32(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_CoMgrAssignSumTask)

                        If iPosition > -1 Then
                            Me.CoMgrAssignSumTask = dataReader.GetBoolean(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_CoMgrAddNewTask)

                        If iPosition > -1 Then
                            Me.CoMgrAddNewTask = dataReader.GetBoolean(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_CoMgrDeleteTask)

                        If iPosition > -1 Then
                            Me.CoMgrDeleteTask = dataReader.GetBoolean(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_SumMgrEditTask)

                        If iPosition > -1 Then
                            Me.SumMgrEditTask = dataReader.GetBoolean(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_SumMgrAddNewTask)

                        If iPosition > -1 Then
                            Me.SumMgrAddNewTask = dataReader.GetBoolean(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_SumMgrDeleteTask)

                        If iPosition > -1 Then
                            Me.SumMgrDeleteTask = dataReader.GetBoolean(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_BaselineStart)

                        If iPosition > -1 Then
                            Me.BaselineStart = dataReader.GetDateTime(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_BaselineFinish)

                        If iPosition > -1 Then
                            Me.BaselineFinish = dataReader.GetDateTime(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_BaselineHours)

                        If iPosition > -1 Then
                            ' Decimal converted to Double for the BaselineHours property.
                            Me.BaselineHours = Convert.ToDouble(dataReader.GetDecimal(iPosition))
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_MSP_AttachmentProject)

                        If iPosition > -1 Then
                            ' The flag becomes True whenever the column is present in the result.
                            ' The stored value is never read, and an absent column leaves the flag
                            ' as it was.
                            Me.MSP_AttachmentProject = True
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_ProposedPhase)
                        If iPosition > -1 Then
                            Me.ProposedPhase = dataReader.GetGuid(iPosition)
                        End If

                        ' CostCenterID comes from p.*, and CostCenterName comes from the
                        ' CostCenters left join.
                        iPosition = Me.GetColumnPosition(dataReader, "CostCenterID")

                        If (iPosition > -1) Then
                            Me.CostCenterId = dataReader.GetGuid(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, "CostCenterName")

                        If (iPosition > -1) Then
                            Me.CostCenterName = dataReader.GetString(iPosition)
                        End If
                        iPosition = Me.GetColumnPosition(dataReader, P_AllowCreateSubProject)

                        If iPosition > -1 Then
                            Me.AllowCreateSubProject = dataReader.GetBoolean(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_DisplaySubProject)

                        If iPosition > -1 Then
                            Me.DisplaySubProject = dataReader.GetBoolean(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_IncludePlannedInRollup)
                        If iPosition > -1 Then
                            Me.IncludePlannedInRollup = dataReader.GetBoolean(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_InheritProjectManager)
                        If iPosition > -1 Then
                            Me.InheritProjectManager = dataReader.GetBoolean(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_DisableRequestRestriction)
                        If iPosition > -1 Then
                            Me.DisableRequestRestriction = dataReader.GetBoolean(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_AllowCoMgrSaveBaselines)
                        If iPosition > -1 Then
                            Me.AllowCoMgrSaveBaselines = dataReader.GetBoolean(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_AllowSumMgrSaveBaselines)
                        If iPosition > -1 Then
                            Me.AllowSumMgrSaveBaselines = dataReader.GetBoolean(iPosition)
                        End If

                        iPosition = Me.GetColumnPosition(dataReader, P_AllowSBLWOUppTSK)
                        If iPosition > -1 Then
                            Me.AllowSBLWOUppTSK = dataReader.GetBoolean(iPosition)
                        End If
                    End If

                    ' Set whether or not a row was found, so True means only that the query ran
                    ' without error.
                    bRetVal = True

                Else

                    ' Wrong mode: no connection is opened and bRetVal stays False.
                    strError = INVALID_Mode

                End If

            Catch expError As Exception

                ' ToString keeps the exception type and stack trace. The other methods here keep
                ' only Message, prefixed with the method name.
                strError = expError.ToString
                bRetVal = False

            Finally

                ' Runs on success and on failure. The reader is closed first, which also closes
                ' its connection, and then DBAccess is released.
                If dataReader IsNot Nothing Then

                    dataReader.Close()
                    dataReader.Dispose()
                    dataReader = Nothing

                End If

                If db IsNot Nothing Then

                    db.ReleaseObjects()
                    db = Nothing

                End If

                ' Setting the locals to Nothing only drops references; the parameter objects are
                ' not otherwise changed.
                arrParam = Nothing

            End Try

            Return bRetVal

        End Function
#End Region '    GetProject

        ''' <summary>
        ''' Returns a billing office id as a Guid string, for a task when bSubProject is True or for
        ''' a project when it is False. Returns an empty string when no row matches or an error
        ''' occurs. sId must parse as a Guid in either mode; a parse failure goes to the Catch and
        ''' sets strError.
        ''' </summary>
        Public Function GetBillingOfficeId(ByVal sId As String, ByVal bSubProject As Boolean, ByRef strError As String) As String

            Dim db As DBAccess = Nothing
            Dim arrParam As New ArrayList
            Dim dataReader As IDataReader = Nothing
            Dim strSQL As String = String.Empty
            Dim strRetVal As String = String.Empty

            strError = String.Empty

            Try

                ' Task mode: sId is a task id. The Tasks join resolves the task's project, and
                ' DISTINCT collapses repeated rows for the same office.
                If bSubProject Then
                    strSQL = "SELECT Distinct PFO.FPBillingOfficeId FROM ProjectFiscalOffice PFO  WITH (NOLOCK) INNER JOIN Tasks T  WITH (NOLOCK) ON PFO.ProjectId = T.ProjectId AND T.TaskId = ?"
                Else
                    ' Project mode: sId is a project id, and the query is built only when that
                    ' string is non-empty.
                    If sId.Length <> 0 Then
                        strSQL = "SELECT FPBillingOfficeId FROM ProjectFiscalOffice WHERE ProjectId = ?"
                    End If
                End If

                If msConnectionString.Length > 1 Then
                    db = New DBAccess(msConnectionString, msProvider)
                Else
                    db = New DBAccess()
                End If

                ' One Guid parameter, @Id, serves both query shapes, since each has a single
                ' placeholder.
                arrParam.Add(New CPDBParameter("@Id", DbType.Guid, New System.Guid(sId)))
                dataReader = db.ExecuteReader(strSQL, arrParam, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

                ' Only the first column of the first row is used. Neither query has ORDER BY, so
                ' when several offices match, which one comes first is not fixed.
                If dataReader.Read Then
                    strRetVal = dataReader.GetGuid(0).ToString
                End If

            Catch expError As Exception

                ' Only the message is kept, prefixed with the method name, and the return value
                ' stays empty.
                strError = "GetBillingOfficeId --> " & expError.Message.ToString

            Finally

                If dataReader IsNot Nothing Then

                    dataReader.Close()
                    dataReader.Dispose()
                    dataReader = Nothing

                End If

                If db IsNot Nothing Then

                    db.ReleaseObjects()
                    db = Nothing

                End If

                arrParam = Nothing

            End Try

            Return strRetVal

        End Function


        ''' <summary>
        ''' Returns billing offices with the date span of their non-deleted fiscal periods and a
        ''' Selected column, which is 1 when ProjectFiscalOffice links the office to the project.
        ''' Task mode (bSubProject True and a non-empty sTaskId) lists the offices of that task's
        ''' project. Otherwise, project mode lists non-deleted offices whose description starts with
        ''' sSearch, optionally narrowed to sBillingOfficeId.
        ''' </summary>
        Public Function GetFPBillingOffice(ByVal sTaskId As String, ByVal sProjectId As String, ByVal bSubProject As Boolean, ByVal sSearch As String, ByVal sBillingOfficeId As String) As DataSet
            Dim dsReturn As New DataSet
            Dim oDBAccess As DBAccess = Nothing
            Dim arrParam As New ArrayList
            Dim sRestriction As String = String.Empty
            Dim sSQL As String = String.Empty
            Dim sGuid As System.Guid
            Dim sParam As String = String.Empty

            Try

                If msConnectionString.Length > 1 Then
                    oDBAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oDBAccess = New DBAccess()
                End If

                ' Task mode: the inner join to ProjectFiscalOffice means PFO.ProjectId is never
                ' NULL, so Selected is 1 on each row. sSearch and sBillingOfficeId play no part.
                ' The id column is named FPBillingOfficeId here but BillingOfficeId in the other
                ' query.
                If bSubProject AndAlso sTaskId.Length <> 0 Then
                    sSQL = "SELECT PFO.FPBillingOfficeId, BO.Description, Min(FP.StartDate) AS StartDate, Max(FP.EndDate) AS EndDate, CASE LEN(ISNULL(CAST(PFO.ProjectId AS VARCHAR(36)), '')) WHEN 0 THEN 0 ELSE 1 END AS Selected FROM  ProjectFiscalOffice PFO  WITH (NOLOCK) INNER JOIN BillingOffice BO  WITH (NOLOCK) ON PFO.FPBillingOfficeId = BO.BillingOfficeId INNER JOIN FiscalYear FY  WITH (NOLOCK) ON BO.BillingOfficeID = FY.BillingOfficeID AND FY.Deleted = 0 INNER JOIN FiscalPeriod FP  WITH (NOLOCK) ON FY.FiscalYearId = FP.FiscalYearId AND FP.Deleted = 0 INNER JOIN Project P  WITH (NOLOCK) ON P.ProjectId = PFO.ProjectId INNER JOIN Tasks T  WITH (NOLOCK) ON T.ProjectId = P.ProjectId AND T.TaskId = ? GROUP BY PFO.FPBillingOfficeId, BO.Description, PFO.ProjectId "
                    sGuid = New System.Guid(sTaskId)
                    sParam = "@TaskId"
                Else
                    ' The restriction is inserted before GROUP BY and adds a third placeholder,
                    ' which the @BillingOfficeId parameter further down fills.
                    If sBillingOfficeId.Length <> 0 Then
                        sRestriction = " AND BO.BillingOfficeId = ? "
                    End If

                    ' The left join keeps offices with no link to the project. For those, CAST of
                    ' a NULL ProjectId becomes '' with length 0, so Selected is 0. Min and Max
                    ' span all non-deleted fiscal periods of the office's non-deleted fiscal
                    ' years.
                    sSQL = "SELECT BO.BillingOfficeId, BO.Description, Min(FP.StartDate) AS StartDate, Max(FP.EndDate) AS EndDate, " & _
                           "CASE LEN(ISNULL(CAST(PFO.ProjectId AS VARCHAR(36)), '')) WHEN 0 THEN 0 ELSE 1 END AS Selected " & _
                           "FROM BillingOffice BO  WITH (NOLOCK) INNER JOIN FiscalYear FY  WITH (NOLOCK) ON BO.BillingOfficeID = FY.BillingOfficeID AND FY.Deleted = 0 " & _
                           "INNER JOIN FiscalPeriod FP  WITH (NOLOCK) ON FY.FiscalYearId = FP.FiscalYearId AND FP.Deleted = 0 " & _
                           "Left outer Join ProjectFiscalOffice PFO  WITH (NOLOCK) ON PFO.FPBillingOfficeId = BO.BillingOfficeId " & _
                           "AND PFO.ProjectId = ? WHERE BO.Deleted = 0 AND BO.Description LIKE ? " & sRestriction & "GROUP BY BO.BillingOfficeId, " & _
                           "BO.Description, PFO.ProjectId ORDER BY BO.Description"


                    ' The query always carries the PFO.ProjectId placeholder, so a Guid is bound
                    ' even when sProjectId is empty, with the fixed value below filling that slot.
                    If sProjectId.Length <> 0 Then
                        sGuid = New System.Guid(sProjectId)
                    Else
                        sGuid = New System.Guid("00000000-0000-0000-0000-000000000000")
                    End If

                    sParam = "@ProjectId"
                End If

                ' Parameters are added in the order their ? placeholders appear: the id, then
                ' @Search, then @BillingOfficeId. Keep this order when changing the SQL.
                arrParam.Add(New CPDBParameter(sParam, DbType.Guid, sGuid))

                ' sParam records which branch ran; only the project-mode query has the LIKE
                ' placeholder.
                If sParam = "@ProjectId" Then
                    ' Prefix match: sSearch "Lon" becomes "Lon%", and an empty sSearch gives "%",
                    ' which matches every description.
                    arrParam.Add(New CPDBParameter("@Search", DbType.String, sSearch & "%"))
                End If

                If sRestriction.Length <> 0 Then
                    arrParam.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, New System.Guid(sBillingOfficeId)))
                End If

                ' MissingSchemaAction.Add lets the fill create the table and columns inside the
                ' empty DataSet.
                dsReturn = oDBAccess.ExecuteDataSet(sSQL, arrParam, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)

            Catch expError As Exception
            Finally
                ' The Catch records nothing, so on any error the caller gets the DataSet created
                ' at the start, empty if the query never completed.
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If

                arrParam = Nothing

            End Try

            Return dsReturn

        End Function

        ''' <summary>
        ''' Returns the Name of the opportunity with the given id, or an empty string when none
        ''' matches. On error the return stays empty and strError carries the message with the
        ''' method name in front.
        ''' </summary>
        Public Function GetOpportunityName(ByVal sOpportunityId As Guid, ByRef strError As String) As String

            Dim db As DBAccess = Nothing
            Dim arrParam As New ArrayList
            Dim dataReader As IDataReader = Nothing
            Dim strSQL As String = String.Empty
            Dim strRetVal As String = String.Empty

            strError = String.Empty

            Try

                strSQL = "SELECT Name  FROM Opportunity  WITH (NOLOCK) WHERE OpportunityId=? "

                If msConnectionString.Length > 1 Then
                    db = New DBAccess(msConnectionString, msProvider)
                Else
                    db = New DBAccess()
                End If

                ' Bound as a Guid for the single placeholder, so no string parsing is needed here.
                arrParam.Add(New CPDBParameter("@OpportunityId", DbType.Guid, sOpportunityId))
                dataReader = db.ExecuteReader(strSQL, arrParam, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

                ' Only the first row's Name is taken.
                If dataReader.Read Then
                    strRetVal = dataReader.GetString(0)
                End If

            Catch expError As Exception

                strError = "GetOpportunityName --> " & expError.Message.ToString

            Finally

                If dataReader IsNot Nothing Then

                    dataReader.Close()
                    dataReader.Dispose()
                    dataReader = Nothing

                End If

                If db IsNot Nothing Then

                    db.ReleaseObjects()
                    db = Nothing

                End If

                arrParam = Nothing

            End Try

            Return strRetVal

        End Function

        ''' <summary>
        ''' this procedure will return the Cost Centers 
        ''' </summary>
        ''' <param name="sSearch">The typed text</param>
        ''' <returns>dataset of Cost Centers</returns>
        Public Function GetCostCenter(ByVal sSearch As String) As DataSet

            ' Kept Nothing until created, so the Finally check can tell whether there is anything
            ' to release.
            Dim oDBAccess As DBAccess = Nothing
            Dim sSQL As String = String.Empty
            Dim dsReturnValue As New DataSet
            Dim arrParam As New ArrayList

            Try

                ' Same connection choice as the other methods: a stored string longer than one
                ' character, otherwise the default DBAccess.
                If msConnectionString.Length > 1 Then
                    oDBAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oDBAccess = New DBAccess
                End If

                ' Excludes deleted rows, matches Name by prefix, and returns the CostCenter column
                ' under the alias Id.
                sSQL = "SELECT cc.CostCenter as Id, cc.Name from CostCenters cc where Deleted = 0 And Name LIKE ? order by cc.Name"
                ' Example: sSearch "Ad" becomes "Ad%"; an empty sSearch lists every non-deleted
                ' cost center.
                arrParam.Add(New CPDBParameter("@Search", DbType.String, sSearch & "%"))

                ' The Catch records nothing, so a failure returns the empty DataSet created above.
                dsReturnValue = oDBAccess.ExecuteDataSet(sSQL, arrParam, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)

            Catch expError As Exception
            Finally

                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If

                arrParam = Nothing

            End Try

            Return dsReturnValue

        End Function

        ''' <summary>
        ''' Returns an opportunity's competitors, restricted to non-deleted competitors in
        ''' non-deleted categories with ITD = 1, or Nothing when the lookup is skipped. With a
        ''' project id, the lookup runs only if the project has no ProjectObjectives rows. Without
        ''' one, it runs when an opportunity id is given. Errors are rethrown as a new Exception
        ''' carrying only the original message.
        ''' </summary>
        Public Function PopulateCompetitors(ByVal sProjectId As String, ByVal sOpportunityId As String) As DataSet

            Dim oDBAccess As DBAccess = Nothing
            Dim arrParam As New ArrayList
            Dim dataReader As IDataReader = Nothing
            Dim dsReturn As New DataSet
            Dim sSQL As String = String.Empty
            Dim bCheck As Boolean = False
            Dim bReturnValue As Boolean = False

            Try
                If msConnectionString.Length > 1 Then
                    oDBAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oDBAccess = New DBAccess()
                End If

                ' A non-empty project id takes precedence; sOpportunityId is consulted only after
                ' the objectives check.
                If sProjectId.Length <> 0 Then

                    sSQL = "SELECT ObjectiveId FROM ProjectObjectives  WITH (NOLOCK) WHERE ProjectId = ?"
                    arrParam.Add(New CPDBParameter("@ProjectId", DbType.Guid, New System.Guid(sProjectId)))
                    dataReader = oDBAccess.ExecuteReader(sSQL, arrParam, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

                    ' Any ProjectObjectives row keeps bCheck False, so the method returns Nothing
                    ' rather than competitors.
                    If Not dataReader.Read Then
                        bCheck = True
                    End If

                Else

                    ' No project id: the competitor lookup runs whenever an opportunity id is
                    ' supplied.
                    If sOpportunityId.Length <> 0 Then
                        bCheck = True
                    End If

                End If

                If bCheck Then

                    ' Each competitor is returned as ObjectiveId and Name. PrimaryObj is 1 when
                    ' the opportunity was awarded to that competitor and 0 otherwise. DISTINCT
                    ' removes the duplicates that arise when a competitor sits in several
                    ' qualifying categories.
                    sSQL = "SELECT DISTINCT OC.CompetitorId ObjectiveId, C.Name Name, CASE " & _
                           " WHEN EXISTS (SELECT TOP 1 * FROM Opportunity O  WITH (NOLOCK) WHERE O.OpportunityId = OC.OpportunityId AND O.AwardedToCompetitorId = OC.CompetitorId) THEN 1 " & _
                           " ELSE 0 END PrimaryObj FROM Competitors C  WITH (NOLOCK) INNER JOIN OpportunityCompetitors OC  WITH (NOLOCK) ON C.CompetitorId = OC.CompetitorId " & _
                           " INNER JOIN  CompetitorCategoryLink CCL  WITH (NOLOCK) ON C.CompetitorId = CCL.CompetitorId INNER JOIN  CompetitorCategory CC  WITH (NOLOCK) ON CCL.CategoryId = CC.CategoryId And CC.ITD = 1 AND CC.Deleted = 0 WHERE C.Deleted=0 AND OC.OpportunityId = ? ORDER BY Name "

                    ' The list still holds @ProjectId from the objectives query. Clearing it
                    ' leaves only @OpportunityId for the single placeholder.
                    arrParam.Clear()
                    arrParam.Add(New CPDBParameter("@OpportunityId", DbType.Guid, New System.Guid(sOpportunityId)))

                    ' sOpportunityId is parsed as a Guid just above, so an unparsable value goes
                    ' to the Catch.
                    dsReturn = oDBAccess.ExecuteDataSet(sSQL, arrParam, CommandType.Text, MissingSchemaAction.Add, miCommandTimeout)
                    bReturnValue = True

                Else
                    bReturnValue = False
                End If


            Catch expError As Exception
                ' Only the message survives, not the original exception type or stack trace. The
                ' Finally block still releases the reader and DBAccess before the new exception
                ' leaves the method.
                Throw New Exception(expError.Message)
            Finally
                If dataReader IsNot Nothing Then
                    dataReader.Dispose()
                    dataReader.Close()
                    dataReader = Nothing
                End If
                If oDBAccess IsNot Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
                arrParam = Nothing
            End Try

            ' Separates a skipped lookup (Nothing) from a lookup that ran (a DataSet, which may
            ' hold no rows).
            If bReturnValue Then
                Return dsReturn
            Else
                Return Nothing
            End If

        End Function

        ''' <summary>
        ''' Returns 1 when the project has at least one non-deleted Tasks row and 0 when it has
        ''' none. iRetVal starts at 1, so any error, such as sProjectId failing to parse as a Guid,
        ''' returns 1 with strError set.
        ''' </summary>
        Public Function ProjectHasChildren(ByVal sProjectId As String, ByRef strError As String) As Short

            Dim db As DBAccess = Nothing
            Dim arrParam As New ArrayList
            Dim dataReader As IDataReader = Nothing
            Dim strSQL As String = String.Empty
            Dim iRetVal As Short = 1

            strError = String.Empty

            Try

                strSQL = "SELECT * FROM Tasks  WITH (NOLOCK) WHERE Deleted = 0 AND ProjectId = ?"

                If msConnectionString.Length > 1 Then
                    db = New DBAccess(msConnectionString, msProvider)
                Else
                    db = New DBAccess()
                End If

                ' sProjectId is parsed as a Guid here, and a parse failure skips the query,
                ' leaving the starting value of 1.
                arrParam.Add(New CPDBParameter("@ProjectId", DbType.Guid, New System.Guid(sProjectId)))
                dataReader = db.ExecuteReader(strSQL, arrParam, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

                ' Only the presence of a first row matters; no column is read.
                If dataReader.Read Then
                    iRetVal = 1
                Else
                    iRetVal = 0
                End If

            Catch expError As Exception

                ' The message is prefixed with the method name, and the return value keeps
                ' whatever was set before the failure.
                strError = "ProjectHasChildren --> " & expError.Message.ToString

            Finally

                If dataReader IsNot Nothing Then

                    dataReader.Dispose()
                    dataReader.Close()
                    dataReader = Nothing

                End If

                If db IsNot Nothing Then

                    db.ReleaseObjects()
                    db = Nothing

                End If

                arrParam = Nothing

            End Try

            Return iRetVal

        End Function

        ''' <summary>
        ''' Returns the customer's Name, optionally followed by sSeparator and the alternate name.
        ''' Example: Name "North", AlternateName "N1" and separator " / " give "North / N1". With an
        ''' empty separator or an empty alternate name the result is just "North". If no row
        ''' matches, the result is an empty string.
        ''' </summary>
        Public Function GetCustomerName(ByVal sCustomerId As Guid, _
                                        ByVal sSeparator As String, _
                                        ByRef strError As String) As String

            Dim db As DBAccess = Nothing
            Dim arrParam As New ArrayList
            Dim dataReader As IDataReader = Nothing
            Dim strSQL As String = String.Empty
            Dim strRetVal As String = String.Empty

            strError = String.Empty

            Try

                ' ISNULL turns a NULL AlternateName into '', so GetString(1) always has a string
                ' to read.
                strSQL = "SELECT  Name , ISNULL(AlternateName,'')  FROM Customer  WITH (NOLOCK) WHERE CustomerId = ?"

                If msConnectionString.Length > 1 Then
                    db = New DBAccess(msConnectionString, msProvider)
                Else
                    db = New DBAccess()
                End If

                arrParam.Add(New CPDBParameter("@CustomerId", DbType.Guid, sCustomerId))
                dataReader = db.ExecuteReader(strSQL, arrParam, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

                If dataReader.Read Then

                    strRetVal = dataReader.GetString(0)

                    ' Both conditions must hold for the alternate name to be appended. sSeparator
                    ' must not be Nothing, since its Length is read; a Nothing separator ends up
                    ' in the Catch.
                    If sSeparator.Length > 0 And (dataReader.GetString(1).Length > 0) Then

                        strRetVal = strRetVal & sSeparator & dataReader.GetString(1)

                    End If

                End If

            Catch expError As Exception

                ' The message is prefixed with the method name, and strRetVal keeps any name
                ' already read.
                strError = "GetCustomerName --> " & expError.Message.ToString

            Finally

                ' Same cleanup as the other methods: the reader goes first, then DBAccess is
                ' released.
                If dataReader IsNot Nothing Then

                    dataReader.Dispose()
                    dataReader.Close()
                    dataReader = Nothing

                End If

                If db IsNot Nothing Then

                    db.ReleaseObjects()
                    db = Nothing

                End If

                arrParam = Nothing

            End Try

            Return strRetVal

        End Function

#End Region '   public
#End Region '    Methods

    End Class

#End Region '     Project

End Namespace
