' Wraps database access for project records behind a COM-visible class, so legacy callers pass
' either an open connection or a connection string with each call. Every method builds SQL text or
' a stored-procedure name plus an array of parameter descriptors, each shaped {name, ADO type,
' direction, size, value}, and hands both to COMUtils, which returns a recordset or fills output
' values. Caller-supplied values travel as ? placeholders or procedure parameters; only
' caller-supplied column names are spliced into SQL text, and those must first pass
' IsSafeColumnName. Errors go through On Error handlers that call COMUtils.RaiseErrorToEventLog
' and return a fallback such as Nothing, -1, True or an empty string. AddProject is the one
' multi-statement write: it runs its insert and optional history row through a TransactionHelper
' that replaces the caller's connection for the rest of the call.
Option Explicit On

Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
Imports ADODB.DataTypeEnum
Imports ADODB.ParameterDirectionEnum

Namespace Project

    ''' <summary>
    ''' Exposes the class to COM under the ProgId CPProject.Project with a fixed GUID. AutoDual
    ''' publishes a dual class interface, so changing public signatures or member order alters what
    ''' existing COM clients bind to.
    ''' </summary>
    <Guid("a4db00fc-f86e-4267-8b77-f32c36ed35eb"), ProgId("CPProject.Project"), ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True)>
    Public Class Project
         Inherits Executor

        Private Const msOBJECT_NAME As String = "Albezo.CPProject.Project"

        ' --------------------------------------------------------------------------------
        ' Name:         GetProject
        ' Purpose:      Gets the project record from the database
        '
        ' Inputs:       oDBConnection - the database connection
        '               sProjectId - the ID of the project
        '               avColumnNames - an array containing column names
        '               DO NOT CALL WITH THE COLUMN NAMES, CALL WITH NOTHING!!!!
        ' Returns:      recordset
        ' --------------------------------------------------------------------------------
        Public Function GetProject(oDBConnection As Object, sProjectId As String, ParamArray avColumnNames() As Object) As ADODB.Recordset
            ' Holds one parameter descriptor, for the single ? in whichever query is built below.
            Dim avParms(0) As Object
            Dim i As Short
            ' sErrDesc serves first as the column list and then as the full SQL text passed to
            ' MainExecute.
            Dim sErrDesc As String = String.Empty
            On Error GoTo Failure

            ' check validity of key
            If Len(Trim(sProjectId)) = 0 Then
                ' A blank or whitespace-only id returns Nothing without touching the database.
                GetProject = Nothing
                Exit Function
            End If

            ' check for columns
            If (UBound(avColumnNames) > -1) Then
                ' An empty ParamArray has UBound -1, so this block runs only when columns were
                ' passed. Every name is checked before any is used, and one rejected name ends the
                ' call with the default result Nothing.
                For i = LBound(avColumnNames) To UBound(avColumnNames)
                    If Not IsSafeColumnName(avColumnNames(i)) Then Exit Function
                Next i
                ' Joins the names with ", " by appending all but the last with a separator and the
                ' last without. For example, ("Name", "Status") gives "Name, Status".
                For i = LBound(avColumnNames) To UBound(avColumnNames) - 1
                    sErrDesc = sErrDesc & CStr(avColumnNames(i)) & ", "
                Next i
                sErrDesc = sErrDesc & CStr(avColumnNames(UBound(avColumnNames)))
            End If

            ' A non-empty column list selects from Project alone. For example, the list above
            ' yields SELECT Name, Status FROM Project WITH (NOLOCK) WHERE ProjectId = ?.
            If Len(sErrDesc) Then
                sErrDesc = "SELECT " & sErrDesc & " FROM Project  WITH (NOLOCK)" & _
                " WHERE ProjectId = ?"
            Else
                ' With no columns, returns every Project column plus the project and billing
                ' contact names, the customer and engagement names, and the engagement's billing
                ' flags. Contacts are outer-joined and wrapped in isnull, so a project without
                ' contacts still comes back with empty names. Customer and engagement are inner
                ' joins, so a project lacking either returns no row.
                sErrDesc = "Select p.*, co.ContactId as COId, isnull(co.Name,'') As COName, e.name as EName, e.AlternateName as AltEName, e.billable as EB, e.AllowPrjMgrBillCont," & _
                " e.AllowProjectOveride, c.name as CName, c.AlternateName as AltCName, co1.ContactId as BCOId, isnull(co1.Name,'') As BCOName" & _
                " From  Project p  WITH (NOLOCK)" & _
                 " LEFT OUTER JOIN Contact co  WITH (NOLOCK) on p.ProjectContactId = co.ContactId " & _
                 " LEFT OUTER JOIN Contact co1  WITH (NOLOCK) on p.BillingContactId = co1.ContactId" & _
                " INNER JOIN  Customer c  WITH (NOLOCK) on c.CustomerId = p.CustomerId" & _
                " INNER JOIN  Engagement e  WITH (NOLOCK) on e.EngagementId = p.EngagementId" & _
                " where p.ProjectId = ?"
            End If

            ' The id is bound as a GUID parameter rather than spliced into the SQL.
            avParms(0) = New Object() {"P1", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sProjectId)}
            ' The parameter array is wrapped in a one-element Object array, the shape these
            ' MainExecute calls use.
            GetProject = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sErrDesc, New Object() {avParms})


Success:
            Exit Function

Failure:
            ' On any failure the error is logged and the caller receives Nothing instead of an
            ' exception.
            COMUtils.RaiseErrorToEventLog(True)

            GetProject = Nothing

            Resume Success

        End Function


        ' ---------------------------------------------------------------------
        '   Name:   HasSubProject

        '   Purpose:    Check if there is any sub project for this project

        '   Inputs: oDBConnection  - Connection object or connection string
        '               sProjectId - Project Id

        '   Returns:    true/false
        ' ---------------------------------------------------------------------
        Function HasSubProject(oDBConnection As Object, sProjectId As String) As Boolean
            Dim avParms(1) As Object
            Dim rs As ADODB.Recordset
            Dim sErrDesc As String = String.Empty
            On Error GoTo Failure


            ' Starts as True, so a blank id or any failure reports that sub projects exist. Only a
            ' successful query that finds no row sets False.
            HasSubProject = True

            ' check validity of key
            If Len(Trim(sProjectId)) = 0 Then
                Exit Function
            End If


            ' Counts only sub projects linked through SubProject whose own Project row is
            ' undeleted and whose status equals the second parameter.
            sErrDesc = "SELECT P.ProjectId FROM Project P WITH (NOLOCK) , SubProject SP  WITH (NOLOCK) WHERE P.ProjectId = SP.SubProjectid and P.Deleted = 0 and SP.ProjectId  = ? AND P.ProjectStatus=?"

            avParms(0) = New Object() {"P1", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sProjectId)}
            ' Status code "A" is passed as a one-character varchar bound to the second ?.
            avParms(1) = New Object() {"P2", adVarChar, adParamInput, 1, "A"}

            rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sErrDesc, New Object() {avParms})
            ' Any returned row keeps the True result; an empty recordset means no matching sub
            ' project.
            If rs.EOF Then
                HasSubProject = False
            End If

            rs.Close()

Success:
            rs = Nothing
            Exit Function

Failure:

            ' clean up any open recordsets
            If Not rs Is Nothing Then
                ' Closes the recordset only if it was assigned and is still open, so the handler
                ' works whether the failure came before or after the query.
                If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                rs = Nothing
            End If

            COMUtils.RaiseErrorToEventLog(True)

            Resume Success

        End Function

        ' ---------------------------------------------------------------------
        '   Name:   HasLockedMaterials
        ' ---------------------------------------------------------------------
        Function HasLockedMaterials(oDBConnection As Object, sProjectId As String) As Boolean
            Dim avParms(0) As Object
            Dim rs As ADODB.Recordset
            Dim sErrDesc As String = String.Empty
            On Error GoTo Failure


            ' check validity of key
            If Len(Trim(sProjectId)) = 0 Then
                ' A blank id exits with the Boolean default False.
                Exit Function
            End If

            ' set params
            avParms(0) = New Object() {"p1", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sProjectId)}

            ' set error string
            sErrDesc = "SELECT DISTINCT ProjectID FROM Materials  WITH (NOLOCK) " & _
                "WHERE Deleted = 0 AND Exported = 1 AND ProjectID = ?"

            ' Materials count as locked here when an undeleted row for the project has Exported =
            ' 1. DISTINCT limits the result to at most one row.
            rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sErrDesc, New Object() {avParms})
            If Not rs.EOF Then
                HasLockedMaterials = True
            Else
                HasLockedMaterials = False
            End If


Success:
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
            rs = Nothing
            Exit Function


Failure:
            ' clean up any open recordsets
            If Not rs Is Nothing Then
                If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                rs = Nothing
            End If

            COMUtils.RaiseErrorToEventLog(True)
            Resume Success

        End Function

        ' ---------------------------------------------------------------------
        '   Name:   HasMaterials

        '   Purpose:    Check if there is any materials for this project
        ' ---------------------------------------------------------------------
        Function HasMaterials(oDBConnection As Object, sProjectId As String) As Boolean
            Dim avParms(0) As Object
            Dim rs As ADODB.Recordset
            Dim sErrDesc As String = String.Empty
            On Error GoTo Failure

            ' Starts True, so a blank id reports that materials exist; only an empty query result
            ' clears it.
            HasMaterials = True

            ' check validity of key
            If Len(Trim(sProjectId)) = 0 Then
                Exit Function
            End If

            ' set params
            avParms(0) = New Object() {"p1", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sProjectId)}

            ' set error string
            sErrDesc = "SELECT DISTINCT ProjectID FROM Materials  WITH (NOLOCK) " & _
                "WHERE Deleted = 0 AND ProjectID = ?"

            ' Unlike HasLockedMaterials, any undeleted material row counts, exported or not.
            rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sErrDesc, New Object() {avParms})
            If rs.EOF Then
                HasMaterials = False
            End If


Success:
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
            rs = Nothing
            Exit Function

Failure:
            ' clean up any open recordsets
            If Not rs Is Nothing Then
                If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                rs = Nothing
            End If

            COMUtils.RaiseErrorToEventLog(True)

            Resume Success

        End Function

        ' ---------------------------------------------------------------------
        '   Name:   HasTimeExpense

        '   Purpose:    Check if there is any expense/time for this project
        ' ---------------------------------------------------------------------
        Function HasTimeExpense(oDBConnection As Object, sProjectId As String) As Boolean
            Dim avParms(1) As Object
            Dim rs As Object = Nothing
            On Error GoTo Failure

            ' check validity of key
            If Len(Trim(sProjectId)) = 0 Then
                ' A blank id returns the Boolean default False.
                Exit Function
            End If


            avParms(0) = New Object() {"p1", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sProjectId)}
            ' Output parameter: the procedure reports its answer here rather than through a result
            ' set, so the descriptor carries no size or value.
            avParms(1) = New Object() {"flag", adBoolean, adParamOutput}

            ' MainExecuteSPParams runs CheckProjForDeletion and fills rs with what it gets back.
            ' rs(0)(1) below reads the flag from it, the same access CopyProject uses for its
            ' output flag.
            COMUtils.MainExecuteSPParams(oDBConnection, msConnectionString, True, "CheckProjForDeletion", rs, New Object() {avParms})

            Return (rs(0)(1))


Success:

            Exit Function

Failure:
            ' Failures are logged and the function returns its default False.
            COMUtils.RaiseErrorToEventLog(True)

            Resume Success

        End Function

        '   Name:   AddProject
        '   Purpose:    Add a project
        ' ---------------------------------------------------------------------
        Function AddProject(oDBConnection As Object, LanguageId As Object, LanguageCode As Object, sProjectId As String, _
            sCustomerId As String, sEngagementId As String, sCreatedBy As String, ParamArray avParameters() As Object) As Integer


            ' The helper wraps the caller's connection or connection string. Assigning it back to
            ' oDBConnection makes every later MainExecute in this call go through the same helper,
            ' where it can join the transaction the helper starts.
            Dim oTransactionHelper As New TransactionHelper(oDBConnection, msConnectionString)
            oDBConnection = oTransactionHelper

            Dim avParm As Object = Nothing
            Dim i As Short
            Dim sSQLInsert As String = String.Empty
            Dim h As String = String.Empty
            Dim rs As ADODB.Recordset
            On Error GoTo Failure

            ' check validity of key
            If Len(Trim(sProjectId)) = 0 Or Len(Trim(sCustomerId)) = 0 _
                Or Len(Trim(sEngagementId)) = 0 Or Len(Trim(sCreatedBy)) = 0 Then
                ' Any blank required id returns -1 before SQL is built or run.
                AddProject = -1
                Exit Function
            End If

            ' generate the SQL statement
            sSQLInsert = "("
            h = "("

            ' Each extra argument is itself an array whose element 0 is the column name. The name
            ' is vetted and then spliced into the column list, and a matching ? is added for its
            ' value.
            If (UBound(avParameters) > -1) Then
                For i = LBound(avParameters) To UBound(avParameters)
                    If Not IsSafeColumnName(avParameters(i)(0)) Then
                        AddProject = -1
                        Exit Function
                    End If
                    sSQLInsert = sSQLInsert & CStr(avParameters(i)(0)) & ", "
                    h = h & "?, "
                Next i
            End If

            ' Fixed columns follow the caller's. CreatedOn and UpdatedOn use Getdate() in the SQL,
            ' so only five more placeholders are needed: CustomerId, EngagementId, ProjectId,
            ' CreatedBy and UpdatedBy.
            sSQLInsert = sSQLInsert & "CustomerId, EngagementId,ProjectId, " & _
            "CreatedBy, CreatedOn, Updatedby, UpdatedOn)"
            h = h & "?, ?, ?, ?, Getdate(),?, GetDate())"


            ' With two caller columns, Name and Status, the statement becomes INSERT INTO Project
            ' (Name, Status, CustomerId, EngagementId,ProjectId, CreatedBy, CreatedOn, Updatedby,
            ' UpdatedOn) VALUES (?, ?, ?, ?, ?, ?, Getdate(),?, GetDate()), with seven
            ' placeholders in all.
            sSQLInsert = "INSERT INTO Project " & sSQLInsert & " VALUES " & h

            ' add standard params
            avParm = COMUtils.ASPParmTOADOParm(New Object() {avParameters})

            ' resize array
            i = UBound(avParm)
            ' Grows the converted array by exactly five slots. For example, two caller parameters
            ' give UBound 1, so i = 1 and the new entries land at 2 through 6. They follow the
            ' same order as the fixed columns because ? placeholders are matched by position.
            ReDim Preserve avParm(i + 5)

            ' populate new params
            avParm(i + 1) = New Object() {"CustomerID", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sCustomerId)}
            avParm(i + 2) = New Object() {"EngagementId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sEngagementId)}
            avParm(i + 3) = New Object() {"ProjectId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sProjectId)}
            avParm(i + 4) = New Object() {"CreatedBy", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sCreatedBy)}
            ' sCreatedBy fills both CreatedBy and UpdatedBy, so a new row starts with the creator
            ' as its last updater.
            avParm(i + 5) = New Object() {"UpdatedBy", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sCreatedBy)}

            ' execute sql statement
            oTransactionHelper.StartTransactionIfNotStarted()

            COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQLInsert, avParm)

            'Audit Vs. Customer History Tracking

            Dim strMultilingualStrings As Object = Nothing
            Dim sSQL As String = String.Empty
            Dim strProjectName As String = String.Empty
            Dim strPhase As String = String.Empty
            ' Takes element 3 of the first extra argument as the phase text for the history entry,
            ' so the code expects at least one extra argument. With none, this index fails and
            ' control goes to Failure.
            strPhase = avParameters(0)(3)

            Dim msData As New GetString()

            ' Fetches two localized labels for the caller's language, keyed by the ids passed; the
            ' result is read later with .Item using the same keys.
            strMultilingualStrings = msData.GetStrings(LanguageId, LanguageCode, "64466", "91968")


            ' The server-wide CustomerHistoryTracking setting decides whether a customer history
            ' row is written at all.
            sSQL = "Select CustomerHistoryTracking from ServerSettings"
            oTransactionHelper.StartTransactionIfNotStarted()
            rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL)
            ' Converts the first row's value with CBool, so this step expects ServerSettings to
            ' return a row.
            Dim bHistoryTracking As Boolean = CBool(rs.Fields("CustomerHistoryTracking").Value)
            rs.Close()
            rs = Nothing
            If bHistoryTracking = True Then

                sSQL = "Select Name, AlternateName FROM Resources  WITH (NOLOCK) where ResourceId = ? AND Deleted = 0"

                ' avParm is replaced by a fresh one-slot array, so the Project insert's parameters
                ' are not carried into this lookup.
                avParm = New Object(0) {}

                avParm(0) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sCreatedBy}
                oTransactionHelper.StartTransactionIfNotStarted()
                rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, avParm)

                If Not rs.EOF Then
                    ' Trace is a pipe-delimited string: label "91968", the phase, label "64466"
                    ' and the creator's resource name, separated by |2|| and |1|| markers. If the
                    ' creator has no undeleted Resources row, Trace is empty.
                    strProjectName = strMultilingualStrings.Item("91968") & "|2||" & strPhase & "|1||" & strMultilingualStrings.Item("64466") & "|2||" & rs.Fields("Name").Value
                Else
                    strProjectName = ""
                End If

                rs.Close()

                ' Detaches the closed recordset from the connection before releasing it.
                rs.ActiveConnection = Nothing
                rs = Nothing

                ' HistoryId comes from newId() in the SQL and Filter is fixed at 0, so six
                ' placeholders remain, filled in the column order below.
                sSQL = "Insert INTO CustomerHistory (CustomerId, HistoryId, ReferenceId, CustomerHistoryType, Filter, Trace,Comments, CreatedBy) " _
                    & "Values(?,newId(),?,?,0,?,?,?)"
                avParm = New Object(5) {}
                avParm(0) = New Object() {"CustomerId", adGUID, adParamInput, 38, COMUtils.VB2SQLString(sCustomerId)}
                avParm(1) = New Object() {"ReferenceId", adGUID, adParamInput, 38, COMUtils.VB2SQLString(sProjectId)}
                avParm(2) = New Object() {"Type", adVarChar, adParamInput, 7, "Project"}
                avParm(3) = New Object() {"Trace", adVarWChar, adParamInput, 2048, strProjectName}
                ' Comments is bound as an empty string with a declared size of one.
                avParm(4) = New Object() {"Comments", adVarWChar, adParamInput, 1, ""}
                avParm(5) = New Object() {"CreatedBy", adGUID, adParamInput, 38, COMUtils.VB2SQLString(sCreatedBy)}
                oTransactionHelper.StartTransactionIfNotStarted()
                COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, avParm)
            End If

            ' Reached only when every statement succeeded. AddProject is left at its default 0, so
            ' 0 means success and -1 means failure.
            oTransactionHelper.CompleteTransactionIfActive()

            Exit Function

Failure:

            ' Aborts any transaction the helper has open before reporting -1.
            oTransactionHelper.AbortTransactionIfActive()

            AddProject = -1
            COMUtils.RaiseErrorToEventLog(True)

        End Function

        ' ---------------------------------------------------------------------
        '   Name:   CopyProject

        '   Purpose:    Copy a project it uses the baseline library to call the corresponding stored procedure.
        ' -------------------------------------------------------------------------------------------------------------------------
        Function CopyProject(oDBConnection As Object, _
                            sManagerId As String, sDefaultResourceId As String, sNewEngagementId As String, _
                            sOldProjetctId As String, sNewProjName As String, sNewAlternateName As String, dDayDiff As Double, _
                            bCopyResources As Boolean, bCopyRoles As Boolean, _
                            bTaskLevelRestriction As Boolean, bProjectLevelRestriction As Boolean, bRestrictTaskAssFeature As Boolean, _
                            vusrLCID As Object, bWithAttach As Boolean, bCopyProjectTaxation As Boolean, _
                            bCopyTaskTaxation As Boolean, _
                            sPMId As String, sUpdProjectId As String, _
                            sPhases As String, sSumTaskId As String, sProcessId As String, sNewProjectId As String, _
                            sUserDefinedProjectID As String, sProjApprover As String, sAltProjApprover As String, sWFStepId As String, bOpenTask As Boolean, Optional ByVal sProposedPhase As String = Nothing) As String
            ' Twenty-nine descriptors, indices 0 to 28: twenty-eight inputs and one output flag at
            ' the end.
            Dim oarrParam(28) As Object
            Dim rs As Object = Nothing
            On Error GoTo Failure

            ' name is optional so dont check empty length but defauel parameters
            If Len(Trim(sUpdProjectId)) = 0 And (Len(Trim(sManagerId)) = 0 _
                                Or Len(Trim(sNewEngagementId)) = 0 Or Len(Trim(sOldProjetctId)) = 0 _
                                Or Len(Trim(sNewProjName)) = 0) Or Not IsNumeric(dDayDiff) Then
                ' When sUpdProjectId is given, the manager, engagement, source project and name
                ' checks are skipped. Otherwise, any of those being blank returns Nothing without
                ' calling the procedure.
                Return Nothing
            End If

            'Changed to 10 minitues because some task were not copying fast.

            COMUtils.lTimeout = 10 * 60

            ' Setting parameters before calling the stored procedure.

            ' manager id
            oarrParam(0) = New Object() {"managerId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sManagerId)}
            ' default resource Id
            oarrParam(1) = New Object() {"defResourceId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sDefaultResourceId)}
            ' New Engagement Id
            oarrParam(2) = New Object() {"engagementId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sNewEngagementId)}
            ' Old project Id (We will create a new project based on this one)
            oarrParam(3) = New Object() {"projetctId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sOldProjetctId)}

            ' project Name
            If sNewProjName <> String.Empty Then
                ' Names are cut to 256 characters with Left to match the declared parameter size.
                ' The empty-string branch sends the value as is, since there is nothing to cut.
                oarrParam(4) = New Object() {"projectname", adVarWChar, adParamInput, 256, Left(COMUtils.VB2SQLString(sNewProjName), 256)}
            Else
                oarrParam(4) = New Object() {"projectname", adVarWChar, adParamInput, 256, COMUtils.VB2SQLString(sNewProjName)}
            End If

            ' Alternate Name
            If sNewAlternateName <> String.Empty Then
                oarrParam(5) = New Object() {"Alternatename", adVarWChar, adParamInput, 256, Left(COMUtils.VB2SQLString(sNewAlternateName), 256)}
            Else
                oarrParam(5) = New Object() {"Alternatename", adVarWChar, adParamInput, 256, COMUtils.VB2SQLString(sNewAlternateName)}
            End If
            ' days of difference between the original starting date and the new one
            oarrParam(6) = New Object() {"dayDiff", adDouble, adParamInput, Nothing, dDayDiff}
            ' should we copy the resources?
            oarrParam(7) = New Object() {"copyResources", adBoolean, adParamInput, Nothing, bCopyResources}
            ' should we copy the roles
            oarrParam(8) = New Object() {"copyRoles", adBoolean, adParamInput, Nothing, bCopyRoles}
            ' Restrict task assignment feature?
            oarrParam(9) = New Object() {"RestrictTaskAssFeature", adBoolean, adParamInput, Nothing, bRestrictTaskAssFeature}
            ' usr LCID
            oarrParam(10) = New Object() {"usrLCID", adInteger, adParamInput, Nothing, vusrLCID}
            'Copy attachments.
            oarrParam(11) = New Object() {"withAttach", adBoolean, adParamInput, Nothing, bWithAttach}
            ' sProposedPhase is optional and defaults to Nothing; it is bound as a GUID like the
            ' other ids.
            oarrParam(12) = New Object() {"proposedPhase", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sProposedPhase)}

            ' Copy Project-Taxation from source
            oarrParam(13) = New Object() {"CopyFromSrcProject", adBoolean, adParamInput, Nothing, bCopyProjectTaxation}
            ' Copy Task-Taxation from source
            oarrParam(14) = New Object() {"CopyFromSrcTask", adBoolean, adParamInput, Nothing, bCopyTaskTaxation}
            'PMid
            oarrParam(15) = New Object() {"PMid", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sPMId)}
            'Task Project Id
            oarrParam(16) = New Object() {"UpdProjectId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sUpdProjectId)}
            'Task Phases
            oarrParam(17) = New Object() {"PhaseList", adVarChar, adParamInput, 8000, COMUtils.VB2SQLString(sPhases)}
            'Task Summary
            oarrParam(18) = New Object() {"SummaryTask", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sSumTaskId)}
            ' Process ID
            oarrParam(19) = New Object() {"ProcessId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sProcessId)}
            ' sNewProjectId
            oarrParam(20) = New Object() {"NProjectId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sNewProjectId)}
            ' sUserDefinedProjectID
            If Len(sUserDefinedProjectID) = 0 Then
                ' Blank optional values for the user-defined id, the approvers and the workflow
                ' step are sent as DBNull rather than as empty strings. A supplied user-defined id
                ' is cut to 255 characters.
                oarrParam(21) = New Object() {"UserDefinedProjectID", adVarWChar, adParamInput, 255, DBNull.Value}
            Else
                oarrParam(21) = New Object() {"UserDefinedProjectID", adVarWChar, adParamInput, 255, Left(COMUtils.VB2SQLString(sUserDefinedProjectID), 255)}
            End If
            ' sProjApprover
            If Len(sProjApprover) = 0 Then
                oarrParam(22) = New Object() {"ProjApprover", adGUID, adParamInput, Nothing, DBNull.Value}
            Else
                oarrParam(22) = New Object() {"ProjApprover", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sProjApprover)}
            End If
            ' sAltProjApprover
            If Len(sAltProjApprover) = 0 Then
                oarrParam(23) = New Object() {"AltProjApprover", adGUID, adParamInput, Nothing, DBNull.Value}
            Else
                oarrParam(23) = New Object() {"AltProjApprover", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sAltProjApprover)}
            End If
            ' sWFStepId
            If Len(sWFStepId) = 0 Then
                oarrParam(24) = New Object() {"WFStepId", adGUID, adParamInput, Nothing, DBNull.Value}
            Else
                oarrParam(24) = New Object() {"WFStepId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sWFStepId)}
            End If
            ' OpenTask
            oarrParam(25) = New Object() {"OpenTask", adBoolean, adParamInput, Nothing, bOpenTask}

            ' Copy the Task Level Restriction
            oarrParam(26) = New Object() {"TaskLevelRestriction", adBoolean, adParamInput, Nothing, bTaskLevelRestriction}

            ' Copy the Project Level Restriction
            oarrParam(27) = New Object() {"ProjectLevelRestriction", adBoolean, adParamInput, Nothing, bProjectLevelRestriction}

            ' OUT parameter for Successful Process (1) or Not (0)
            oarrParam(28) = New Object() {"OUTCopyResult", adBoolean, adParamOutput}



            ' Runs the CopyProject procedure under the 600-second (10 × 60) COMUtils.lTimeout set
            ' above.
            COMUtils.MainExecuteSPParams(oDBConnection, msConnectionString, True, "CopyProject", rs, New Object() {oarrParam})

            ' The output flag is read back from rs: a true value returns "1", anything else
            ' returns "0", and a failure returns Nothing.
            If rs(0)(1) Then
                Return "1"
            Else
                Return "0"
            End If

Failure:
            CopyProject = Nothing
            COMUtils.RaiseErrorToEventLog(True)

        End Function


        '   Name:   GetProjectHistory
        ' ---------------------------------------------------------------------
        Function GetProjectHistory(oDBConnection As Object, sResourceId As String) As ADODB.Recordset
            Dim avParms(0) As Object
            On Error GoTo Failure


            avParms(0) = New Object() {"P1", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sResourceId)}

            ' Runs the GetProjectHistory procedure with the resource id as its only parameter. No
            ' blank check is made, and a failure returns Nothing.
            GetProjectHistory = COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, "GetProjectHistory", New Object() {avParms})


            Exit Function

Failure:
            COMUtils.RaiseErrorToEventLog(True)

            GetProjectHistory = Nothing

        End Function

        '   Name:   TransferSubProject
        '   Purpose:    Wrapper to call the ReAssignProjectManager proc
        ' ---------------------------------------------------------------------
        Function TransferSubProject(oDBConnection As Object, sProjectId As String, sNewManId As Object, _
       ByRef vPStart As Object, ByRef vPFinish As Object, ByRef vPHours As Object, ByRef vAStart As Object, _
       ByRef vAFinish As Object, ByRef vAHours As Object) As Integer

            Dim oParm(2) As Object
            On Error GoTo Failure

            ' Calls the procedure only when both the project id and the new manager id are
            ' non-blank. Otherwise control falls past the block into Failure and the result is -1.
            If (Not ((Len(Trim(sProjectId)) = 0 Or Len(Trim(sNewManId)) = 0))) Then

                ' set params
                oParm(0) = New Object() {"ProjectId", adGUID, adParamInput, Nothing, sProjectId}
                oParm(1) = New Object() {"NewManagerId", adGUID, adParamInput, Nothing, sNewManId}
                ' SubProject is always passed as the tinyint 1, so this entry point issues only
                ' that mode of ReAssignProjectManager.
                oParm(2) = New Object() {"SubProject", adTinyInt, adParamInput, Nothing, 1}

                ' run proc
                COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, "ReAssignProjectManager", New Object() {oParm})

                ' A completed call exits here with the default 0.
                Exit Function
            End If

Failure:
            TransferSubProject = -1
            COMUtils.RaiseErrorToEventLog(True)

        End Function

        ' ---------------------------------------------------------------------
        '   Name:   GetGUID

        '   Purpose:    To get the GUID
        ' ---------------------------------------------------------------------
        Function GetGUID() As String

            ' Delegates id generation to COMUtils.GetUniqueId.
            GetGUID = COMUtils.GetUniqueId()

        End Function

        '   Name:   LoadProjectObjectives
        '   Purpose:    Load previously applied project objectives under a project
        ' ---------------------------------------------------------------------
        Public Function LoadProjectObjectives(oDBConnection As Object, sProjectId As String, Optional ByVal sCandidateId As String = "") As ADODB.Recordset
            Dim rs As ADODB.Recordset
            Dim sql As String = String.Empty

            On Error GoTo Failure

            ' set params
            Dim aParms(0) As Object
            ' An empty sCandidateId lists the objectives stored for the project. Otherwise
            ' sProjectId is ignored and sCandidateId is bound as an OpportunityId.
            If Len(sCandidateId) = 0 Then
                sql = "SELECT DISTINCT PO.ObjectiveId ObjectiveId, C.Name Name, PO.PrimaryObj PrimaryObj " & _
                            " FROM Competitors C  WITH (NOLOCK), ProjectObjectives PO  WITH (NOLOCK) " & _
                            " WHERE PO.ObjectiveId = C.CompetitorID AND PO.ProjectId = ? " & _
                            " AND C.Deleted = 0 ORDER BY Name"

                aParms(0) = New Object() {"ProjectId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sProjectId)}
            Else
                ' In this mode the competitors come from the opportunity, limited to undeleted
                ' competitors in undeleted categories with ITD = 1. PrimaryObj is 1 only for the
                ' competitor the opportunity was awarded to. The column aliases match the project
                ' query, so both results have the same shape.
                sql = " SELECT DISTINCT OC.CompetitorId ObjectiveId, C.Name Name, " & _
                            " CASE " & _
                            " WHEN EXISTS (SELECT O.AwardedToCompetitorId FROM Opportunity O  WITH (NOLOCK) WHERE O.OpportunityId = OC.OpportunityId AND O.AwardedToCompetitorId = OC.CompetitorId) " & _
                            " THEN 1 " & _
                            " ELSE 0 " & _
                            " END PrimaryObj " & _
                            " FROM Competitors C  WITH (NOLOCK), OpportunityCompetitors OC  WITH (NOLOCK), CompetitorCategory CC  WITH (NOLOCK), CompetitorCategoryLink CCL  WITH (NOLOCK) " & _
                            " WHERE OC.CompetitorId = C.CompetitorId And C.CompetitorId = CCL.CompetitorId And CCL.CategoryId = CC.CategoryId And CC.ITD = 1 " & _
                            " AND C.Deleted=0 AND CC.Deleted = 0 AND OpportunityId = ? " & _
                            " ORDER BY Name"
                aParms(0) = New Object() {"OpportunityId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sCandidateId)}
            End If

            rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sql, New Object() {aParms})

            ' The recordset is returned unclosed; a failure leaves the result Nothing.
            LoadProjectObjectives = rs

            Exit Function

Failure:
            COMUtils.RaiseErrorToEventLog(True)

        End Function


        ' ---------------------------------------------------------------------
        '   Name:   GetANOption

        '   Purpose:    Get project auto Numbering option (auto/mannual)
        ' ---------------------------------------------------------------------
        Function GetANOption(oDBConnection) As Short
            Dim rs As ADODB.Recordset
            Dim sSQL As String = String.Empty
            On Error GoTo Failure


            ' Reads the auto-numbering option for the project entity code PRJ.
            sSQL = "Select AutoNumberingOption from AutoNumberingSetup  WITH (NOLOCK) where EntityCode ='PRJ'"

            rs = New ADODB.Recordset
            rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL)

            ' No setup row yields 0; otherwise the stored value is converted to Short.
            If rs.EOF Then
                GetANOption = 0
            Else
                GetANOption = CShort(rs.Fields("AutoNumberingOption").Value)
            End If

            rs.Close()
            rs = Nothing
            Exit Function

Failure:
            ' clean up any open recordsets
            If Not rs Is Nothing Then
                If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                rs = Nothing
            End If
            ' Failures are logged and the Short default 0 is returned, the same as for a missing
            ' row.
            COMUtils.RaiseErrorToEventLog(True)

        End Function

        '   Name:   GetNextUserID
        ' ---------------------------------------------------------------------
        Function GetNextUserID(oDBConnection As Object) As String
            Dim sUserDefinedID As String = String.Empty
            Dim oParm(1) As Object
            Dim rs = Nothing
            On Error GoTo Failure


            ' set params
            oParm(0) = New Object() {"P1", adVarChar, adParamInput, 3, "PRJ"}
            ' The first descriptor passes the three-character entity code PRJ; this second one is
            ' an nvarchar(255) output that receives the next id.
            oParm(1) = New Object() {"P2", adVarWChar, adParamOutput, 255}

            ' call object
            COMUtils.MainExecuteSPParams(oDBConnection, msConnectionString, True, "GetNextUserDefinedID", rs, New Object() {oParm})

            ' A NULL output means no id was produced and becomes an empty string.
            If IsDBNull(rs(0)(1)) Then
                GetNextUserID = ""
            Else
                GetNextUserID = rs(0)(1)
            End If

            Exit Function

Failure:
            GetNextUserID = ""
            ' Logs only when an error is actually set.
            If (Err.Number <> 0) Then COMUtils.RaiseErrorToEventLog(True)

        End Function ' GetNextUserID

        ' ---------------------------------------------------------------------
        '   Name:   IsSafeColumnName

        '   Purpose:    Check that a column name holds no SQL beyond an identifier
        ' ---------------------------------------------------------------------
        Private Function IsSafeColumnName(ByVal vName As Object) As Boolean
            Dim sName As String = CStr(vName)
            ' An empty or Nothing name is rejected before the pattern runs. The pattern accepts
            ' only letters, digits, underscore, dot, square brackets and *, so "p.Name",
            ' "[Status]" and "*" pass, while "Name, Status" fails on the comma and space.
            ' GetProject and AddProject rely on this because they insert these names into SQL
            ' text.
            Return Not String.IsNullOrEmpty(sName) AndAlso _
                System.Text.RegularExpressions.Regex.IsMatch(sName, "^[A-Za-z0-9_\.\[\]\*]+$")
        End Function

    End Class ' Project

End Namespace ' Albezo.LegacyInterface.Project
