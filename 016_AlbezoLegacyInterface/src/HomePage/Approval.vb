' Exposes to COM callers a set of home-page checks, each running one query or stored procedure
' through COMUtils against msConnectionString and reducing the returned recordset to a flag, a
' count or a name. Every method follows the same shape: build an array of parameter descriptors,
' execute, test EOF or read the first row, then close the recordset and detach its connection. The
' methods share no state besides the connection string and can be called in any order. On any
' error, control jumps to a local handler that closes the recordset if it is still open, sets a
' fallback result and hands the error to COMUtils.RaiseErrorToEventLog.
Option Strict Off
Option Explicit On


Namespace HomePage

	'''<summary>
    '''''CFLegacyInterfaceLibrary.Approval object
	'''</summary>
    <System.Runtime.InteropServices.Guid("fe27e2da-37fc-470c-b604-443a71d45824"),
        System.Runtime.InteropServices.ComVisible(True),
        System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual),
        System.Runtime.InteropServices.ProgId("CPHomePage.Approval")>
    Public Class Approval
        Inherits Executor

        Const msOBJECT_NAME As String = "Albezo.HomePage.Approval" 'Class name

        '''<summary>
        '''Check if user has items for approval
        '''</summary>
        '''<param name="ResourceId">(String)</param>
        '''<return>(False/True)</return>
        Public Function GetItemsForApproval(ByVal ResourceId As Object, ByVal sProc As Object) As Object
            ' ResourceId is bound as a GUID input parameter, and sProc names the stored procedure,
            ' so the same check serves any procedure taking a single ResourceId argument.
            On Error GoTo ErrHandler

            Dim vParams As Object
            Dim rsADO As ADODB.Recordset

            ' Each parameter is described by a five-element array of name, ADO type, direction,
            ' size (left as Nothing) and value, and the outer array holds one descriptor per
            ' parameter.
            vParams = New Object(0) {}
            vParams(0) = New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, _
                                       ADODB.ParameterDirectionEnum.adParamInput, Nothing, CStr(ResourceId)}

            rsADO = COMUtils.MainExecuteSP(msConnectionString, msConnectionString, True, sProc, vParams)

            ' Only EOF is tested, so one returned row or many gives the same True, and the row
            ' contents are never read.
            GetItemsForApproval = Not rsADO.EOF
            rsADO.Close()
            ' Clearing ActiveConnection after Close releases the recordset's hold on the
            ' connection before the reference is dropped.
            rsADO.ActiveConnection = Nothing
            rsADO = Nothing
            Exit Function
ErrHandler:
            ' rsADO is still Nothing if the failure came before or inside the execute call, so
            ' this check avoids a second error inside the handler, and the State test avoids
            ' closing a recordset that is already closed.
            If Not rsADO Is Nothing Then
                If rsADO.State = ADODB.ObjectStateEnum.adStateOpen Then rsADO.Close()
                rsADO = Nothing
            End If
            ' The fallback value is assigned before the error is passed on, so it is the result if
            ' the call returns.
            GetItemsForApproval = False
            COMUtils.RaiseErrorToEventLog(True)

        End Function

        '''<summary>
        '''Get the number of open calls
        '''</summary>
        Public Function GetOpenCalls(ByVal ResourceId As Object) As Object
            On Error GoTo ErrHandler

            Dim vParams As Object
            Dim rsADO As ADODB.Recordset

            vParams = New Object(0) {}
            vParams(0) = New Object() {"ResourceID", ADODB.DataTypeEnum.adGUID, _
                                       ADODB.ParameterDirectionEnum.adParamInput, Nothing, _
                                       CStr(ResourceId)}

            ' The stored procedure name is fixed here, unlike GetItemsForApproval, where the
            ' caller supplies it.
            rsADO = COMUtils.MainExecuteSP(msConnectionString, msConnectionString, True, "GetOpenCalls", vParams)

            ' OpenCalls is read from the first row without an EOF test; if the procedure returns
            ' no rows, ADO raises an error on the field access and the handler returns 0.
            GetOpenCalls = rsADO.Fields.Item("OpenCalls").Value
            rsADO.Close()
            rsADO.ActiveConnection = Nothing
            rsADO = Nothing
            Exit Function
ErrHandler:
            If Not rsADO Is Nothing Then
                If rsADO.State = ADODB.ObjectStateEnum.adStateOpen Then rsADO.Close()
                rsADO = Nothing
            End If
            GetOpenCalls = 0
            COMUtils.RaiseErrorToEventLog(True)

        End Function

        '''<summary>
        '''Test to see if a finance/expense approver
        '''</summary>
        '''<param name="ResourceId">Resource Id (String)</param>
        '''<return>True/False</return>
        Public Function FinanceExpApprover(ByVal ResourceId As Object) As Object
            Dim vParams As Object
            Dim rsADO As ADODB.Recordset
            Dim sSQL As String
            On Error GoTo ErrHandler


            ' A row comes back for each role of the resource that appears in MultiPurposeRoles
            ' with an ID matching a Workgroup, so any one such role makes the result True. NOLOCK
            ' reads uncommitted data, so the answer can reflect changes still in progress.
            sSQL = "SELECT RR.RoleId " & _
                "FROM ResourceRole RR  WITH (NOLOCK), Workgroup W   WITH (NOLOCK) , MultiPurposeRoles MPR  WITH (NOLOCK) " & _
                "WHERE RR.ResourceId = ? AND RR.RoleId = MPR.RoleId AND MPR.ID = W.WorkgroupId"

            vParams = New Object(0) {}
            ' ResourceId is passed as given, without the CStr conversion the stored-procedure
            ' methods apply.
            vParams(0) = New Object() {"ResourceID", ADODB.DataTypeEnum.adGUID, _
                                       ADODB.ParameterDirectionEnum.adParamInput, Nothing, _
                                       ResourceId}

            rsADO = COMUtils.MainExecute(msConnectionString, msConnectionString, True, sSQL, vParams)

            FinanceExpApprover = Not rsADO.EOF

            rsADO.Close()
            rsADO.ActiveConnection = Nothing
            rsADO = Nothing
            Exit Function
ErrHandler:
            If Not rsADO Is Nothing Then
                If rsADO.State = ADODB.ObjectStateEnum.adStateOpen Then rsADO.Close()
                rsADO = Nothing
            End If
            FinanceExpApprover = False
            COMUtils.RaiseErrorToEventLog(True)
        End Function

        '''<summary>
        '''Checks if the user can approve a KBA
        '''</summary>
        '''<returns>True/False</returns>
        Public Function KBAApprovals() As Object
            Dim sSQL As String
            Dim rsADO As ADODB.Recordset
            On Error GoTo ErrHandler


            ' There is no resource filter: the result is True whenever any public, unapproved,
            ' non-deleted knowledge base entry exists, so it is the same for every caller.
            sSQL = "SELECT KBId From KnowledgeBase  WITH (NOLOCK) Where Approved = 0 and Deleted = 0 AND IsPublic = 1"
            rsADO = COMUtils.MainExecute(msConnectionString, msConnectionString, True, sSQL)
            If Not rsADO.EOF Then
                KBAApprovals = True
            Else
                KBAApprovals = False
            End If
            rsADO.Close()
            rsADO.ActiveConnection = Nothing
            rsADO = Nothing
            Exit Function
ErrHandler:
            If Not rsADO Is Nothing Then
                If rsADO.State = ADODB.ObjectStateEnum.adStateOpen Then rsADO.Close()
                rsADO = Nothing
            End If
            KBAApprovals = False
            COMUtils.RaiseErrorToEventLog(True)

        End Function


        '''<summary>
        '''Check if the user is an invoice approver
        '''</summary>
        '''<param name="ResourceId">Resource Id (String)</param>
        '''<return>True/False</return>
        Public Function UserIsSecondLevelApprover(ByVal ResourceId As Object) As Object
            Dim vParams As Object
            Dim rsADO As ADODB.Recordset
            Dim sSQL As String
            On Error GoTo ErrHandler

            ' Four UNION branches match the resource as billing manager, delegate invoice
            ' approver, second-level approver or second-level delegate; the billing-manager and
            ' second-level branches only count rows whose matching delegate column equals the
            ' fixed GUID literal. UNION drops duplicate rows, which does not change the EOF test.
            ' Example: a resource that is second-level approver on one non-deleted engagement
            ' whose DelegateSLInvoiceApproverID holds that literal yields one row, so the method
            ' returns True.
            sSQL = "SELECT BillingManagerId, SecondLevelApprover " & _
                " FROM engagement   WITH (NOLOCK) " & _
                " WHERE  BillingManagerId = ? and DelegateInvoiceApproverID = '{00000000-0000-0000-0000-000000000000}' " & _
                " and Deleted = 0 " & _
                " UNION SELECT BillingManagerId, SecondLevelApprover " & _
               " FROM engagement   WITH (NOLOCK)" & _
               " WHERE  DelegateInvoiceApproverID = ? " & _
               " and Deleted = 0 " & _
               " UNION SELECT BillingManagerId, SecondLevelApprover " & _
              " FROM engagement   WITH (NOLOCK)" & _
              " WHERE  SecondLevelApprover = ? and DelegateSLInvoiceApproverID ='{00000000-0000-0000-0000-000000000000}' " & _
              " and Deleted = 0 " & _
              " UNION SELECT BillingManagerId, SecondLevelApprover " & _
             " FROM engagement   WITH (NOLOCK)" & _
             " WHERE  DelegateSLInvoiceApproverID = ? " & _
             " and Deleted = 0 "

            ' The four ? placeholders are bound by position, so the descriptors must stay in the
            ' same order as the branches; all four carry the same ResourceId.
            vParams = New Object(3) {}
            vParams(0) = New Object() {"BillingManagerId", ADODB.DataTypeEnum.adGUID, _
                                       ADODB.ParameterDirectionEnum.adParamInput, Nothing, _
                                       ResourceId}

            vParams(1) = New Object() {"DelegateInvoiceApproverId", ADODB.DataTypeEnum.adGUID, _
                                       ADODB.ParameterDirectionEnum.adParamInput, Nothing, _
                                       ResourceId}

            vParams(2) = New Object() {"SecondLevelApprover", ADODB.DataTypeEnum.adGUID, _
                                       ADODB.ParameterDirectionEnum.adParamInput, Nothing, _
                                       ResourceId}

            vParams(3) = New Object() {"DelegateSLInvoiceApproverId", ADODB.DataTypeEnum.adGUID, _
                                       ADODB.ParameterDirectionEnum.adParamInput, Nothing, _
                                       ResourceId}

            rsADO = COMUtils.MainExecute(msConnectionString, msConnectionString, True, sSQL, vParams)
            UserIsSecondLevelApprover = Not rsADO.EOF
            rsADO.Close()
            rsADO.ActiveConnection = Nothing
            rsADO = Nothing

            Exit Function
ErrHandler:
            If Not rsADO Is Nothing Then
                If rsADO.State = ADODB.ObjectStateEnum.adStateOpen Then rsADO.Close()
                rsADO = Nothing
            End If
            UserIsSecondLevelApprover = False
            COMUtils.RaiseErrorToEventLog(True)
        End Function


        '''<summary>
        '''Get the name of approver allowed to delegate for a resource for time approvals.
        '''</summary>
        '''<param name="ResourceId">Resource Id (String)</param>
        '''<return> Resource Name (String)</return>
        Public Function ApprovalDelegated(ByVal ResourceId As Object) As Object

            Dim vParams As Object
            Dim rsADO As ADODB.Recordset
            ' Starts as an empty string so a resource with no delegated time approver gets an
            ' empty name back.
            ApprovalDelegated = String.Empty
            Dim sSQL As String = String.Empty
            On Error GoTo ErrHandler

            'Check and get time approver for a resource using resource approval table
            sSQL = "SELECT ra.TimeApprovalDelegated, r.Name, r.AlternateName from ResourceApproval ra  WITH (NOLOCK), Resources r  WITH (NOLOCK) " & _
            "where r.ResourceId = ra.TimeApproverId and TimeApprovalDelegated = 1 " & _
                "and ra.ResourceId = ?"

            vParams = New Object(0) {}
            vParams(0) = New Object() {"resourceID", ADODB.DataTypeEnum.adGUID, _
                                       ADODB.ParameterDirectionEnum.adParamInput, Nothing, _
                                       ResourceId}

            rsADO = COMUtils.MainExecute(msConnectionString, msConnectionString, True, sSQL, vParams)

            ' Only the first matching row is used; with several delegated approval rows, which
            ' name comes back depends on the unordered query result.
            If Not rsADO.EOF Then
                ApprovalDelegated = rsADO.Fields.Item("Name").Value
            End If

            rsADO.Close()
            rsADO.ActiveConnection = Nothing
            rsADO = Nothing
            Exit Function
ErrHandler:
            If Not rsADO Is Nothing Then
                If rsADO.State = ADODB.ObjectStateEnum.adStateOpen Then rsADO.Close()
                rsADO = Nothing
            End If
            ApprovalDelegated = False
            COMUtils.RaiseErrorToEventLog(True)
        End Function
        '''<summary>
        '''Test to see if help desk manager 
        '''</summary>
        '''<param name="ResourceId">Resource Id (String)</param>
        '''<return>True/False</return>
        Public Function UserIsHDManager(ByVal ResourceId As Object) As Object

            Dim vParams As Object
            Dim rsADO As ADODB.Recordset
            Dim sSQL As String
            On Error GoTo ErrHandler

            ' True when the resource is recorded as manager of at least one non-deleted help desk.
            sSQL = "SELECT HelpDeskId   From HelpDesk  WITH (NOLOCK) Where HelpDeskMgr = ? AND Deleted = 0"
            vParams = New Object(0) {}

            vParams(0) = New Object() {"ResourceID", ADODB.DataTypeEnum.adGUID, _
                                       ADODB.ParameterDirectionEnum.adParamInput, Nothing, _
                                       CStr(ResourceId)}

            rsADO = COMUtils.MainExecute(msConnectionString, msConnectionString, True, sSQL, vParams)

            If Not rsADO.EOF Then
                UserIsHDManager = True
            Else
                UserIsHDManager = False
            End If

            rsADO.Close()
            rsADO.ActiveConnection = Nothing
            rsADO = Nothing
            Exit Function
ErrHandler:
            If Not rsADO Is Nothing Then
                If rsADO.State = ADODB.ObjectStateEnum.adStateOpen Then rsADO.Close()
                rsADO = Nothing
            End If
            UserIsHDManager = False
            COMUtils.RaiseErrorToEventLog(True)

        End Function

    End Class

End Namespace
