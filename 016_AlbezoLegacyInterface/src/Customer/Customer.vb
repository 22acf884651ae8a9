' Gives COM callers access to customer data through one class that runs parameterized SQL against
' Customer and related tables. Update builds an UPDATE from column/value pairs and uses
' isValidParentID to check the parent link. When server settings ask for it, Update also writes a
' CustomerHistory row, all through one TransactionHelper that is completed on success and aborted
' in the error handler. GetCustomer reads chosen columns of one customer, and the six Populate
' methods pass a lookup name to ListBoxUtility.PopulateLookUpCode. InsertSalesStatusHistory adds
' one status-change row. Every statement goes through COMUtils.MainExecute with "?" placeholders,
' and every error handler reports through COMUtils.RaiseErrorToEventLog.
Namespace Customer
''' <summary>
''' Registered for COM under the ProgId shown, with an AutoDual class interface, so clients can call
''' the public methods, inherited ones included, both early and late bound.
''' </summary>
<System.Runtime.InteropServices.ProgId("CPCustomer.Customer"), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), _
System.Runtime.InteropServices.ComVisible(True), _
System.Runtime.InteropServices.Guid("3dcb61af-1e3b-4189-a323-d010fb7ec287")> _
Public Class Customer
    Inherits Executor
    Private Const GUEST_LICENSE As String = "GUL"

        '------------------------'
        ' Private class variables
        '------------------------'
        Private Const msOBJECT_NAME As String = "Albezo.Customer.Main"

        ''' <summary>
        ''' Each avParameters element is itself an array: index 0 holds the column name, and index 3
        ''' holds the new value that this method reads and may replace. ASPParmTOADOParm turns those
        ''' elements into ADO parameter descriptors. The statements run in a fixed order: the
        ''' customer UPDATE, the ServerSettings read, the Resources lookup, then the history INSERT.
        ''' Any failure in between jumps to ErrHandler.
        ''' </summary>
        Public Function Update(ByVal oDBConnection As Object, _
                        ByVal LanguageId As Object, _
                        ByVal LanguageCode As Object, _
                        ByVal sCustomerId As String, _
                        ByVal sUpdatedBy As String, _
                        ByVal sHistoryComments As String, _
                        ByVal sHistoryId As String, _
                        ByVal sTimeStamp As Object, _
                        ByVal ParamArray avParameters() As Object) As Integer
            '---------------------------------------------------------------------------------------
            ' Procedure	: Update
            ' DateTime	: 01/17/2001 11:12
            ' Purpose	: This function updates customer for changes following its original insertion
            '           : Returns - Possible error codes are as follows:
            '           :  0 = Success
            '           : -1 = Unexpected error
            '           :  1 = Required parameters are missing
            '           :
            '---------------------------------------------------------------------------------------
            '-----------------------'
            ' Variable declarations  '
            '-----------------------'
            Dim vDBConnection = oDBConnection
            Dim objectTransactionHelper As TransactionHelper
            ' The helper wraps the caller's connection and the class connection string. Assigning
            ' it back to oDBConnection makes every later MainExecute call in this method go
            ' through the helper.
            objectTransactionHelper = New TransactionHelper(oDBConnection, MsConnectionString)
            oDBConnection = objectTransactionHelper
            Dim vCriteria As Object = Nothing
            Dim iLoop As Short
            Dim sQuery As String = String.Empty
            Dim rsCustomerTrackingHistory As ADODB.Recordset
            Dim sTrace As String
            Dim rsResults As ADODB.Recordset
            Dim oDictionary As Object

            ' Errors anywhere below jump to ErrHandler, which aborts an active transaction, closes
            ' any open recordsets and returns -1.
            On Error GoTo ErrHandler

            '-----------------------------'
            ' Validate required parameter '
            '-----------------------------'
            If Len(sCustomerId) = 0 Or Len(sUpdatedBy) = 0 Or Len(LanguageId) = 0 Or Len(LanguageCode) = 0 Then
                Update = 1
                Exit Function
            End If
            '----------------------------------------------------'
            ' Loop thru the passed in param array and build the  '
            ' update portion of the SQL statement.  Also build   '
            ' array of parameters for execute.                   '
            '----------------------------------------------------'
            If UBound(avParameters) > -1 Then
                For iLoop = LBound(avParameters) To UBound(avParameters)
                    ' Check the first element of the array
                    sQuery = sQuery & QuoteColumnName(avParameters(iLoop)(0)) & " = ?, "
                    'Check for parentCustomer relation with the current customer Id (Done to avoid DB exception).
                    If avParameters(iLoop)(0) = "ParentCustomerId" Then

                        ' A DBNull parent needs no check. For any other value, a transaction is
                        ' opened before the lookup so the check and the update share the helper.
                        If Not IsDBNull(avParameters(iLoop)(3)) Then
                            objectTransactionHelper.StartTransactionIfNotStarted()
                            ' isValidParentID receives the customer being updated as its Pid and
                            ' the proposed parent as its Cid. It returns True when
                            ' CustomerRelation already lists the proposed parent as a child of
                            ' this customer. In that case the new parent value is replaced with
                            ' DBNull, and the column is set to NULL instead.
                            If isValidParentID(oDBConnection, sCustomerId, avParameters(iLoop)(3)) Then
                                avParameters(iLoop)(3) = System.DBNull.Value
                            End If
                        End If
                    End If
                Next
                ' The finished statement has one placeholder per column, then UpdatedBy, then
                ' CustomerId. The two descriptors appended to vCriteria below must follow that
                ' same order.
                sQuery = "UPDATE Customer SET " & sQuery & _
                        "UpdatedBy = ?, UpdatedOn = GetDate() " & _
                        "WHERE CustomerId = ?"
            End If
            If Len(sQuery) = 0 Then
                Return 0
            End If
            '----------------------------------'
            ' Build array of parameters from   '
            ' ASP args to ActiveData args      '
            '----------------------------------'
            vCriteria = COMUtils.ASPParmTOADOParm(New Object() {avParameters})
            ' iLoop is reused here to hold the last index of the converted descriptors. The array
            ' is grown by two, keeping the existing entries.
            iLoop = UBound(vCriteria)
            ReDim Preserve vCriteria(iLoop + 2)
            ' Binds the UpdatedBy placeholder to sUpdatedBy as a GUID. The descriptor name differs
            ' from the column name because binding is by position.
            vCriteria(iLoop + 1) = New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sUpdatedBy}
            ' Binds the final WHERE placeholder. With two columns the descriptors sit at indexes 0
            ' and 1, so this pair lands at 2 and 3.
            vCriteria(iLoop + 2) = New Object() {"CustomerId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sCustomerId}
            '------------------------------------------'
            ' Execute the statement against the server '
            '------------------------------------------'
            objectTransactionHelper.StartTransactionIfNotStarted()
            ' MainExecute receives the descriptor array wrapped in a one-element Object array,
            ' which is the form used by every other call in Update.
            COMUtils.MainExecute(oDBConnection, msConnectionString, True, sQuery, New Object() {vCriteria})
            ' When the caller passed no connection or an empty string, the "Updated by" label
            ' comes from GetString for the caller's language. Otherwise a COM dictionary is
            ' created by ProgID and filled with a fixed English label under the same key "64475".
            If (vDBConnection Is Nothing) OrElse (vDBConnection.Equals("")) Then
                Dim oStrings As GetString
                oStrings = New GetString
                oDictionary = oStrings.GetStrings(LanguageId, LanguageCode, "64475")
            Else
                oDictionary = CreateObject("caprock.dictionary")
                oDictionary.Add("64475", "Updated by:")
            End If
            'Check if automatic customer history has to be created.
            sQuery = "Select CustomerHistoryTracking from ServerSettings WITH (NOLOCK) "
            objectTransactionHelper.StartTransactionIfNotStarted()
            rsCustomerTrackingHistory = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sQuery)
            Dim bCustomerHistoryTracking As Boolean = rsCustomerTrackingHistory.Fields("CustomerHistoryTracking").Value
            ' The settings recordset is closed and released at once, so the error handler's
            ' cleanup finds it already set to Nothing.
            rsCustomerTrackingHistory.Close()
            rsCustomerTrackingHistory = Nothing

            If bCustomerHistoryTracking = True Then
                'If history id and time stamp are not passed then pass unique ID and ServerTimeStamp
                If IsDBNull(sHistoryId) Or Len(sHistoryId) = 0 Then sHistoryId = COMUtils.GetUniqueId()
                If IsDBNull(sTimeStamp) Or Len(sTimeStamp) = 0 Then sTimeStamp = Now()

                'To get the name of the user 
                sQuery = "Select Name, AlternateName FROM Resources  WITH (NOLOCK) where ResourceId = ? AND Deleted = 0"
                vCriteria = New Object(0) {}
                vCriteria(0) = New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sUpdatedBy}
                objectTransactionHelper.StartTransactionIfNotStarted()
                rsResults = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sQuery, New Object() {vCriteria})
                If rsResults.EOF = False Then
                    ' The trace is the label, then "|2||", then the resource name, for example
                    ' "Updated by:|2||" followed by the name. An unknown or deleted resource
                    ' leaves the trace empty.
                    sTrace = oDictionary.Item("64475") & "|2||" & rsResults.Fields("Name").Value
                Else
                    sTrace = ""
                End If
                rsResults.Close()
                'Insert into Customer History tables
                sQuery = "Insert INTO CustomerHistory (CustomerId, HistoryId, CustomerHistoryType, Filter, Trace, Comments, CreatedBy, CreatedOn) Values(?,?,?,0,?,?,?,?)"
                vCriteria = New Object(6) {}
                vCriteria(0) = New Object() {"CustomerId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sCustomerId}
                vCriteria(1) = New Object() {"HistoryId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sHistoryId)}
                ' The history type is always the fixed text "Company" in a varchar of size 15.
                vCriteria(2) = New Object() {"Type", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 15, "Company"}
                ' Trace and Comments are sent as Unicode varchar parameters sized 2048.
                vCriteria(3) = New Object() {"Trace", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 2048, sTrace}
                vCriteria(4) = New Object() {"Comments", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 2048, sHistoryComments}
                vCriteria(5) = New Object() {"CreatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sUpdatedBy}
                vCriteria(6) = New Object() {"CreatedOn", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, Nothing, CDate(sTimeStamp)}
                objectTransactionHelper.StartTransactionIfNotStarted()
                COMUtils.MainExecute(oDBConnection, msConnectionString, True, sQuery, New Object() {vCriteria})
                ' rsResults was already closed above. Here it is detached from its connection and
                ' released, so the error handler has nothing left to close.
                rsResults.ActiveConnection = Nothing
                rsResults = Nothing
            End If
            '-----------------'
            ' Release objects '
            '-----------------'
            oDictionary = Nothing
            '----------------'
            ' Returns success '
            '----------------'
            Update = 0
            ' Success completes the helper's transaction, if one is active, after every statement
            ' has run, so the update and the history row are committed together.
            objectTransactionHelper.CompleteTransactionIfActive()
            Exit Function

        ErrHandler:
            ' Aborting first rolls back the update and any history insert made within the helper's
            ' transaction before the -1 result and cleanup.
            objectTransactionHelper.AbortTransactionIfActive()
            '-----------------'
            ' Returns failure '
            '-----------------'
            Update = -1
            '-----------------------------'
            ' Release all object reference '
            '-----------------------------'
            oDictionary = Nothing
            ' Each recordset is closed only when it is still open, because the error may have
            ' happened before it was opened or after it was closed.
            If Not rsCustomerTrackingHistory Is Nothing Then
                If rsCustomerTrackingHistory.State = ADODB.ObjectStateEnum.adStateOpen Then rsCustomerTrackingHistory.Close()
                rsCustomerTrackingHistory = Nothing
            End If

            If Not rsResults Is Nothing Then
                If rsResults.State = ADODB.ObjectStateEnum.adStateOpen Then rsResults.Close()
                rsResults = Nothing
            End If
            ' RaiseErrorToEventLog is called last, after the return value is set and resources are
            ' released.
            COMUtils.RaiseErrorToEventLog(True)
        End Function

        '-------------'
        ' COMPONENTS  '
        '-------------'

        Public Function GetCustomer(ByVal oDBConnection As Object, _
                                    ByVal sCustomerId As String, _
                                    ByVal ParamArray avColumnNames() As Object) As ADODB.Recordset
            '---------------------------------------------------------------------------------------
            ' Procedure	: GetCustomer
            ' DateTime	: 08/11/1998
            ' Purpose	: This function returns the customer information
            '           : Possible error codes are as follows:
            '           :	 1 = invalid id
            '---------------------------------------------------------------------------------------
            '-----------------------'
            ' Variable declarations '
            '-----------------------'
            Dim rsResults As ADODB.Recordset
            ' Holds the single parameter descriptor for the CustomerId placeholder.
            Dim vCriteria(0) As Object
            Dim iLoop As Short
            Dim sQuery As String = String.Empty

            On Error GoTo ErrHandler

            '-----------------------------'
            ' Validate required parameter '
            '-----------------------------'
            If Len(sCustomerId) = 0 Then
                GetCustomer = Nothing
                Exit Function
            End If
            '-----------------------------'
            ' Build the select portion of '
            ' the SQL statement           '
            '-----------------------------'
            If UBound(avColumnNames) > -1 Then
                For iLoop = LBound(avColumnNames) To UBound(avColumnNames) - 1
                    sQuery = sQuery & "CU." & QuoteColumnName(avColumnNames(iLoop)) & ", "
                Next
                sQuery = sQuery & "CU." & QuoteColumnName(avColumnNames(UBound(avColumnNames)))
            End If
            ' Calling with no column names selects every Customer column.
            If Len(sQuery) = 0 Then
                sQuery = "CU.*"
            End If
            sQuery = "SELECT " & sQuery & " FROM Customer CU  WITH (NOLOCK) WHERE CU.CustomerId = ?"
            '-------------------------------------'
            ' Build parameter array for execution '
            '-------------------------------------'
            vCriteria(0) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sCustomerId)}
            '-----------------------------------------'
            ' Execute the query against the database '
            '-----------------------------------------'
            GetCustomer = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sQuery, New Object() {vCriteria})
            Exit Function

ErrHandler:
            '-----------------------'
            ' Receipt is unsuccessful '
            '-----------------------'
            GetCustomer = Nothing
            ' GetCustomer is set to Nothing before the error is reported, so a failed read returns
            ' no recordset.
            COMUtils.RaiseErrorToEventLog(True)
        End Function

        Public Function PopulateCustomerAnnualRevenue(ByVal oDBConnection As Object, _
                                                      ByVal sGlobalWorkGroupId As String, _
                                                      ByVal sWorkGroupId As String) As ADODB.Recordset
            '---------------------------------------------------------------------------------------
            ' Procedure	: PopulateCustomerAnnualRevenue
            ' DateTime	: 2012/04/11
            ' Purpose	: This function returns a recordset contains Annual Revenue lookup codes
            '           : Possible error codes are as follows:
            '           :	 1 = invalid id
            '---------------------------------------------------------------------------------------

            On Error GoTo ErrHandler

            '-----------------------------'
            ' Validate required parameter '
            '-----------------------------'
            If Len(sGlobalWorkGroupId) = 0 And Len(sWorkGroupId) = 0 Then
                PopulateCustomerAnnualRevenue = Nothing
                Exit Function
            End If

            ' Only the lookup name "AnnualRevenue" sets this method apart from the other Populate
            ' methods. Filtering by the two workgroup ids is left to PopulateLookUpCode.
            PopulateCustomerAnnualRevenue = ListBoxUtility.PopulateLookUpCode(oDBConnection, MsConnectionString, "AnnualRevenue", sGlobalWorkGroupId, sWorkGroupId, True)
            Exit Function

ErrHandler:
            ' No return value is assigned here, so a failed lookup returns Nothing, the default
            ' for a recordset result.
            COMUtils.RaiseErrorToEventLog(True)
        End Function

        Public Function PopulateCustomerEmployees(ByVal oDBConnection As Object, _
                                                  ByVal sGlobalWorkGroupId As String, _
                                                  ByVal sWorkGroupId As String) As ADODB.Recordset
            '---------------------------------------------------------------------------------------
            ' Procedure	: PopulateCustomerEmployees
            ' DateTime	: 2012/04/11
            ' Purpose	: This function returns a recordset contains Employees lookup codes
            '           : Possible error codes are as follows:
            '           :	 1 = invalid id
            '---------------------------------------------------------------------------------------

            On Error GoTo ErrHandler

            '-----------------------------'
            ' Validate required parameter '
            '-----------------------------'
            If Len(sGlobalWorkGroupId) = 0 And Len(sWorkGroupId) = 0 Then
                PopulateCustomerEmployees = Nothing
                Exit Function
            End If

            ' Same pattern as the other Populate methods, with the lookup name "Employees".
            PopulateCustomerEmployees = ListBoxUtility.PopulateLookUpCode(oDBConnection, MsConnectionString, "Employees", sGlobalWorkGroupId, sWorkGroupId, True)
            Exit Function

ErrHandler:
            COMUtils.RaiseErrorToEventLog(True)
        End Function

        Public Function PopulateCustomerIndustryType(ByVal oDBConnection As Object, _
                                                     ByVal sGlobalWorkGroupId As String, _
                                                     ByVal sWorkGroupId As String) As ADODB.Recordset
            '---------------------------------------------------------------------------------------
            ' Procedure	: PopulateCustomerIndustryType
            ' DateTime	: 2012/04/11
            ' Purpose	: This function returns a recordset contains IndustryType lookup codes
            '           : Possible error codes are as follows:
            '           :	 1 = invalid id
            '---------------------------------------------------------------------------------------

            On Error GoTo ErrHandler

            '-----------------------------'
            ' Validate required parameter '
            '-----------------------------'
            If Len(sGlobalWorkGroupId) = 0 And Len(sWorkGroupId) = 0 Then
                PopulateCustomerIndustryType = Nothing
                Exit Function
            End If

            ' Same pattern as the other Populate methods, with the lookup name "IndustryType".
            PopulateCustomerIndustryType = ListBoxUtility.PopulateLookUpCode(oDBConnection, MsConnectionString, "IndustryType", sGlobalWorkGroupId, sWorkGroupId, True)
            Exit Function

ErrHandler:
            COMUtils.RaiseErrorToEventLog(True)
        End Function

        Public Function PopulateCustomerAccountType(ByVal oDBConnection As Object, _
                                                    ByVal sGlobalWorkGroupId As String, _
                                                    ByVal sWorkGroupId As String) As ADODB.Recordset
            '---------------------------------------------------------------------------------------
            ' Procedure	: PopulateCustomerAccountType
            ' DateTime	: 2012/04/11
            ' Purpose	: This function returns a recordset contains AccountType lookup codes
            '           : Possible error codes are as follows:
            '           :	 1 = invalid id
            '---------------------------------------------------------------------------------------

            On Error GoTo ErrHandler

            '-----------------------------'
            ' Validate required parameter '
            '-----------------------------'
            If Len(sGlobalWorkGroupId) = 0 And Len(sWorkGroupId) = 0 Then
                PopulateCustomerAccountType = Nothing
                Exit Function
            End If

            ' Same pattern as the other Populate methods, with the lookup name "AccountType".
            PopulateCustomerAccountType = ListBoxUtility.PopulateLookUpCode(oDBConnection, MsConnectionString, "AccountType", sGlobalWorkGroupId, sWorkGroupId, True)
            Exit Function

ErrHandler:
            COMUtils.RaiseErrorToEventLog(True)
        End Function

        Public Function PopulateCustomerStatus(ByVal oDBConnection As Object, _
                                               ByVal sGlobalWorkGroupId As String, _
                                               ByVal sWorkGroupId As String) As ADODB.Recordset
            '---------------------------------------------------------------------------------------
            ' Procedure	: PopulateCustomerStatus
            ' DateTime	: 2012/04/11
            ' Purpose	: This function returns a recordset contains CustomerStatus lookup codes
            '           : Possible error codes are as follows:
            '           :	 1 = invalid id
            '---------------------------------------------------------------------------------------

            On Error GoTo ErrHandler

            '-----------------------------'
            ' Validate required parameter '
            '-----------------------------'
            If Len(sGlobalWorkGroupId) = 0 And Len(sWorkGroupId) = 0 Then
                PopulateCustomerStatus = Nothing
                Exit Function
            End If

            ' Same pattern as the other Populate methods, with the lookup name "CustomerStatus".
            PopulateCustomerStatus = ListBoxUtility.PopulateLookUpCode(oDBConnection, MsConnectionString, "CustomerStatus", sGlobalWorkGroupId, sWorkGroupId, True)
            Exit Function

ErrHandler:
            COMUtils.RaiseErrorToEventLog(True)
        End Function

        Public Function PopulateCustomerSalesRegion(ByVal oDBConnection As Object, _
                                                    ByVal sGlobalWorkGroupId As String, _
                                                    ByVal sWorkGroupId As String) As ADODB.Recordset
            '---------------------------------------------------------------------------------------
            ' Procedure	: PopulateCustomerSalesRegion
            ' DateTime	: 2012/04/11
            ' Purpose	: This function returns a recordset contains SalesRegion lookup codes
            '           : Possible error codes are as follows:
            '           :	 1 = invalid id
            '---------------------------------------------------------------------------------------

            On Error GoTo ErrHandler

            '-----------------------------'
            ' Validate required parameter '
            '-----------------------------'
            If Len(sGlobalWorkGroupId) = 0 And Len(sWorkGroupId) = 0 Then
                PopulateCustomerSalesRegion = Nothing
                Exit Function
            End If

            ' Same pattern as the other Populate methods, with the lookup name "SalesRegion".
            PopulateCustomerSalesRegion = ListBoxUtility.PopulateLookUpCode(oDBConnection, MsConnectionString, "SalesRegion", sGlobalWorkGroupId, sWorkGroupId, True)
            Exit Function

ErrHandler:
            COMUtils.RaiseErrorToEventLog(True)
        End Function

    '------------------------------------------------'
        ' GENERIC FUNCTIONS                              '
        '------------------------------------------------'

        Public Function InsertSalesStatusHistory(oDBConnection As Object, ByVal sCustomerId As String, ByVal sStatus As String, ByVal sResourceId As String) As Integer
            '---------------------------------------------------------------------------------------
            ' Procedure	: InsertSalesStatusHistory
            ' DateTime	: 08/05/2008
            ' Purpose	: This function will insert a data row in SalesStatusHistory table for tracking
            '           : - customer status changes over time.
            '           :
            '           : Possible error codes are as follows:
            '           :  0 = Success
            '           : -1 = Unexpected error
            '           :  1 = Required parameters are missing
            '---------------------------------------------------------------------------------------

            '-----------------------------'
            ' Variable declaration '
            '-----------------------------'
            Dim sHistoryId As String
            Dim sQuery As String
            ' Four descriptors, one for each "?" in the INSERT, in column order.
            Dim arrParameters(3) As Object

            On Error GoTo ErrHandler

            '-----------------------------'
            ' Validate required parameters '
            '-----------------------------'
            If Len(sCustomerId) = 0 Or Len(sStatus) = 0 Or Len(sResourceId) = 0 Then
                InsertSalesStatusHistory = 1
                Exit Function
            End If

            '-----------------------'
            ' Insert the Sales Status history row
            '-----------------------'
            sHistoryId = COMUtils.GetUniqueId()
            ' ChangeDate is taken from the database server's GetDate(), not from the client clock.
            sQuery = "INSERT INTO SalesStatusHistory(CustomerId, SalesStatusHistoryId, SalesStatus, ChangeDate, ChangedBy) VALUES(?, ?, ?, GetDate(), ?)"
            arrParameters(0) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sCustomerId)}
            arrParameters(1) = New Object() {"P2", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sHistoryId)}
            ' The status is sent as a varchar of length 3.
            arrParameters(2) = New Object() {"P3", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, COMUtils.VB2SQLString(sStatus)}
            arrParameters(3) = New Object() {"P4", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sResourceId)}

            ' Unlike Update, this method uses no TransactionHelper, so the insert runs on whatever
            ' connection handling MainExecute applies.
            COMUtils.MainExecute(oDBConnection, MsConnectionString, True, sQuery, New Object() {arrParameters})

            ' Success leaves the Integer result at its default of 0.
            Exit Function

ErrHandler:
            '-----------------'
            ' Returns failure '
            '-----------------'
            InsertSalesStatusHistory = -1
            COMUtils.RaiseErrorToEventLog(True)
        End Function

    ''' <summary>
    ''' Wraps a name in square brackets and doubles any "]" inside it, so the name cannot close the
    ''' bracket early. For example, "a]b" becomes "[a]]b]".
    ''' </summary>
    Private Function QuoteColumnName(ByVal vName As Object) As String
        Return "[" & CStr(vName).Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Returns True when a CustomerRelation row pairs the given child and parent ids. Update passes
    ''' the current customer as Pid and the proposed parent as Cid.
    ''' </summary>
    Private Function isValidParentID(ByVal oDBConnection As Object, ByVal Pid As String, ByVal Cid As String) As Boolean

        Dim rsResults As ADODB.Recordset
        Dim vCriteria(1) As Object
        Dim bResults As Boolean = True

        Dim sQuery As String

        ' Rows are only tested for existence, so the selected columns do not matter.
        sQuery = "Select * from CustomerRelation where childCustomerid = ? and parentCustomerID = ? "

        ' The GUID descriptors carry the size 38, unlike the other GUID descriptors in this class,
        ' which pass Nothing.
        vCriteria(0) = New Object() {"childCustomerid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 38, Cid}
        vCriteria(1) = New Object() {"parentCustomerID", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 38, Pid}

        rsResults = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sQuery, vCriteria)
        ' An empty result leaves EOF True, which gives False.
        If rsResults.EOF = False Then
            bResults = True
        Else
            bResults = False
        End If

        ' The recordset is closed before the result is returned. The method has no error handler
        ' of its own, so an error here is handled by the caller's handler in Update.
        rsResults.Close()
        isValidParentID = bResults

    End Function


    End Class
End Namespace
