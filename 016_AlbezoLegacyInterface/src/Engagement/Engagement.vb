' Provides COM-visible data access for engagements, their customers, contacts and workflow
' statuses over ADO, with every query going through the inherited MainExecute helpers and the
' inherited connection string. The read methods build parameterized SQL and return open
' recordsets, or Nothing when a required id is empty or an error is logged. AddFromQuickPlan and
' Update swap the caller's connection for a TransactionHelper, so every statement they run,
' including nested calls such as GetEngagement, shares one transaction. That transaction is
' committed at the end or rolled back in the error handler, and the methods return -1 on failure.
Option Strict Off
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.EnterpriseServices
Imports System.Linq
Imports System.Runtime.InteropServices

Imports ADODB
Imports Albezo.GLOBALS.Modules.COM

Namespace Engagement

''' <summary>
''' AutoDual exposes both the class and its inherited public members to late-bound COM clients, such
''' as ASP pages, under this ProgId.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
<ComVisible(True)> _
<Guid("660f3a44-9665-4f3a-b675-b2e2055639be")> _
<ProgId("CPEngagement.Engagement")> _
Public Class Engagement
    Inherits Executor

    Private Const msOBJECT_NAME As String = "Albezo.Engagement.Main"
    
    ''' <summary>
    ''' Company profile read once at construction; AddFromQuickPlan compares it to "ITD" to set the
    ''' flag passed to the caption function.
    ''' </summary>
    Private msProfile As String
    
    Public Sub New()
        MyBase.New()

        msProfile = ApplicationSettings.GetApplicationProperty("CompanyProfile")
    End Sub

    ''' <summary>
    ''' Chooses one of four queries by which optional argument is set, in priority order customer
    ''' id, then name prefix, then row count, then all. Every query restricts to non-deleted,
    ''' qualified, engagement-enabled customers that are available to all, created by the resource,
    ''' or listed for it in CustomerAvailableTo.
    ''' </summary>
    Public Function GetCustomers(ByVal oDBConnection As Object, ByVal sResourceId As String, _
                          Optional ByVal sCustomerId As String = "", _
                          Optional ByRef sName As String = "", _
                          Optional ByRef lRecordCount As Integer = 0) As ADODB.Recordset

        Dim sSQLStmt As String = String.Empty
        Dim aADOParams(1) As Object

        On Error GoTo ErrHandler

        ' An empty resource id returns Nothing without querying, because both resource
        ' placeholders are mandatory.
        If Len(sResourceId) = 0 Then Return Nothing

        ' Len of a non-empty string converts to True under Option Strict Off, so this reads as
        ' "customer id given".
        If Len(sCustomerId) Then
            sSQLStmt = "SELECT C.CustomerId, C.Name, C.AlternateName, A.Description" & _
                         " FROM Customer C LEFT OUTER JOIN AccountType A ON C.AccountType = A.Code" & _
                         " WHERE C.Deleted = 0 AND C.Qualified = '1' AND C.AllowEngagement = 1" & _
                         " AND (C.AvailableToAll = 1 OR C.CreatedBy = ? OR" & _
                         " (EXISTS(SELECT CA.CustomerId FROM CustomerAvailableTo CA WHERE" & _
                         " CA.CustomerId = C.CustomerId AND CA.ResourceId = ?)))" & _
                         " AND C.CustomerId = ?"
        ElseIf Len(sName) Then
            ' sName is ByRef, so the caller sees the doubled quotes afterwards; for example
            ' O'Brien becomes O''Brien before the LIKE pattern is built with a trailing % and the
            ' pipe as escape character.
            sName = Replace(sName, "'", "''")
            sSQLStmt = "SELECT C.CustomerId, C.Name, C.AlternateName, A.Description" & _
                         " FROM Customer C  WITH (NOLOCK) LEFT OUTER JOIN AccountType A  WITH (NOLOCK) ON C.AccountType = A.Code" & _
                         " WHERE C.Deleted = 0 AND C.Qualified = '1' AND C.AllowEngagement = 1" & _
                         " AND (C.AvailableToAll = 1 OR C.CreatedBy = ? OR" & _
                         " (EXISTS(SELECT CA.CustomerId FROM CustomerAvailableTo CA WHERE" & _
                         " CA.CustomerId = C.CustomerId AND CA.ResourceId = ?)))" & _
                         " AND upper(C.Name) LIKE upper('" & FormatSQLLikeString(sName) & "%') ESCAPE '|'" & _
                         " ORDER BY C.Name"
        ElseIf lRecordCount Then
            ' The count is concatenated into TOP; for example 25 gives "SELECT TOP 25 ...",
            ' ordered by name.
            sSQLStmt = "SELECT TOP " & lRecordCount & " C.CustomerId, C.Name, C.AlternateName, A.Description" & _
                         " FROM Customer C  WITH (NOLOCK) LEFT OUTER JOIN AccountType A  WITH (NOLOCK) ON C.AccountType = A.Code" & _
                         " WHERE C.Deleted = 0 AND C.Qualified = '1' AND C.AllowEngagement = 1" & _
                         " AND (C.AvailableToAll = 1 OR C.CreatedBy = ? OR" & _
                         " (EXISTS(SELECT CA.CustomerId FROM CustomerAvailableTo CA WHERE" & _
                         " CA.CustomerId = C.CustomerId AND CA.ResourceId = ?)))" & _
                         " ORDER BY C.Name"
        Else
            sSQLStmt = "SELECT C.CustomerId, C.Name, C.AlternateName, A.Description" & _
                         " FROM Customer C  WITH (NOLOCK) LEFT OUTER JOIN AccountType A  WITH (NOLOCK) ON C.AccountType = A.Code" & _
                         " WHERE C.Deleted = 0 AND C.Qualified = '1' AND C.AllowEngagement = 1" & _
                         " AND (C.AvailableToAll = 1 OR C.CreatedBy = ? OR" & _
                         " (EXISTS(SELECT CA.CustomerId FROM CustomerAvailableTo CA WHERE" & _
                         " CA.CustomerId = C.CustomerId AND CA.ResourceId = ?)))" & _
                         " ORDER BY C.Name"
        End If

        ' P1 and P2 both carry the resource id, filling the CreatedBy placeholder and the
        ' CustomerAvailableTo placeholder in that order.
        aADOParams(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sResourceId}
        aADOParams(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sResourceId}
        ' Only the customer-id query has a third placeholder, so the array grows to three entries
        ' in that case alone.
        If Len(sCustomerId) Then
            ReDim Preserve aADOParams(2)
            aADOParams(2) = New Object() {"P3", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sCustomerId}
        End If
        Return MainExecute(oDBConnection, msConnectionString, True, sSQLStmt, aADOParams)

' On any error the failure is logged and the function returns Nothing.
ErrHandler:
        RaiseErrorToEventLog(True)
        Exit Function
    End Function

    ''' <summary>
    ''' Returns the non-deleted contacts of one customer, with a null name turned into an empty
    ''' string for both output and sort order.
    ''' </summary>
    Public Function GetMainContacts(ByVal oDBConnection As Object, ByVal sCustomerId As String) As ADODB.Recordset
        Dim sSQLStmt As String
        Dim aADOParams(0) As Object

        On Error GoTo ErrHandler

        If Len(sCustomerId) = 0 Then Return Nothing

        sSQLStmt = " SELECT C.ContactId, isnull(C.Name,'') as Name" & _
                    " FROM Contact C WHERE C.CustomerId = ?" & _
                    " AND C.Deleted = 0 ORDER BY isnull(C.Name,'')"

        aADOParams(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sCustomerId}
        Return MainExecute(oDBConnection, msConnectionString, True, sSQLStmt, aADOParams)

ErrHandler:
        RaiseErrorToEventLog(True)
        Exit Function
    End Function

    ''' <summary>
    ''' Lists the workflow steps defined for a billing office joined to their non-deleted status
    ''' codes, skipping steps marked Unused, ordered by step and then by description.
    ''' </summary>
    Public Function GetStatuses(ByVal oDBConnection As Object, ByVal sBillingOfficeId As String) As ADODB.Recordset
        Dim sSQLStmt As String
        Dim aADOParams(0) As Object

        On Error GoTo ErrHandler

        If Len(sBillingOfficeId) = 0 Then Return Nothing

        sSQLStmt = " SELECT DISTINCT ES.Code, ES.Description, EWF.Step, EWF.EngagementWorkFlowId, EWF.Billable" & _
                    " FROM EngagementStatus ES, EngagementWorkFlow EWF" & _
                    " WHERE ES.Code = EWF.EngagementStatusCode" & _
                    " AND ES.Deleted = 0 AND EWF.Unused = 0" & _
                    " AND EWF.BillingOfficeId = ?" & _
                    " ORDER BY EWF.Step, ES.Description"

        aADOParams(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sBillingOfficeId}
        Return MainExecute(oDBConnection, msConnectionString, True, sSQLStmt, aADOParams)

ErrHandler:
        RaiseErrorToEventLog(True)
        Exit Function
    End Function

    ''' <summary>
    ''' Inserts an engagement from name/value parameter arrays, adds its contract-limits row, and
    ''' optionally writes a customer history entry, all in one transaction. Each avParameters
    ''' element is an array whose index 0 is the column name and index 3 the value. The first
    ''' element's value is used as the engagement name and the second's as the history reference, so
    ''' at least two elements are expected. Returns 0 on success and -1 on invalid input or error.
    ''' </summary>
    Public Function AddFromQuickPlan(ByVal oDBConnection As Object, ByVal LanguageId As Object, ByVal LanguageCode As Object, ByVal sEngagementId As String, ByVal sCustomerId As String, _
                              ByVal sCreatedBy As String, ByVal ParamArray avParameters() As Object) As Integer

        ' Keeps the caller's original connection, because oDBConnection is replaced by the
        ' transaction helper and the caption branch below tests the original.
        Dim cnLocal As Object = oDBConnection
        Dim oLocalTrans As New TransactionHelper(oDBConnection, msConnectionString)

        oDBConnection = oLocalTrans

        Dim sSQLStmt As String = String.Empty
        Dim sValuesSQLStmt As String = String.Empty
        Dim iSeq As Short
        Dim aADOParams As Object
        Dim oResString As Object
        Dim oRS As ADODB.Recordset
        Dim strEngId As String

        On Error GoTo ErrHandler

        ' Any of the three required ids missing returns -1 before any SQL runs.
        If Len(sEngagementId) = 0 Or Len(sCustomerId) = 0 Or Len(sCreatedBy) = 0 Then Return -1

        If UBound(avParameters) > -1 Then

            sSQLStmt = "("
            sValuesSQLStmt = "("

            ' Builds matching column and placeholder lists; for two parameters A and B this gives
            ' "([A], [B], CustomerId, EngagementId, CreatedBy, CreatedOn) VALUES (?, ?, ?, ?, ?,
            ' GetDate())".
            For iSeq = LBound(avParameters) To UBound(avParameters)
                sSQLStmt = sSQLStmt & QuoteIdentifier(avParameters(iSeq)(0)) & ", "
                sValuesSQLStmt = sValuesSQLStmt & "?, "
            Next

            sSQLStmt = sSQLStmt & "CustomerId, EngagementId, CreatedBy, CreatedOn)"
            sValuesSQLStmt = sValuesSQLStmt & "?, ?, ?, GetDate())"

            sSQLStmt = "INSERT INTO Engagement " & sSQLStmt & " VALUES " & sValuesSQLStmt

            ' Appends a second INSERT to the same batch, so one execute creates both rows and
            ' needs one more placeholder.
            sSQLStmt = sSQLStmt & " INSERT INTO EngagementContractLimits (EngagementId) VALUES (?) "
        End If

        If Len(sSQLStmt) = 0 Then Return -1

        ' The four fixed values go after the converted caller parameters, in the same order as
        ' their placeholders: customer, engagement, creator, then engagement again for the
        ' contract-limits insert.
        aADOParams = ASPParmTOADOParm(avParameters)
        iSeq = UBound(aADOParams)
        ReDim Preserve aADOParams(iSeq + 4)
        aADOParams.SetValue(New Object() {"CustomerID", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sCustomerId}, iSeq + 1)
        aADOParams.SetValue(New Object() {"EngagementId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sEngagementId}, iSeq + 2)
        aADOParams.SetValue(New Object() {"CreatedBy", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sCreatedBy}, iSeq + 3)
        aADOParams.SetValue(New Object() {"EngagementId1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sEngagementId}, iSeq + 4)

        oLocalTrans.StartTransactionIfNotStarted()     'Start a transaction, required for multiple updates
        MainExecute(oDBConnection, msConnectionString, True, sSQLStmt, aADOParams)

        Dim oGetString As New GetString
        Dim sName As String
        ' The first parameter's value is taken as the engagement name for the history trace.
        Dim sEngagementName As String = avParameters(0)(3)
        oResString = CreateObject("caprock.dictionary")
        Dim strResCaption As String = String.Empty
        ' With a caller-supplied connection, fixed English captions are stored under the same keys
        ' the localized branch uses, so later lookups by key work either way.
        If cnLocal IsNot Nothing AndAlso Not cnLocal.Equals("") Then
            oResString.Add("64466", "Created by:")
            oResString.Add("64370", "Engagement:")
            strEngId = oResString.Item("64370")
        Else
            On Error GoTo ErrHandler
            ' Otherwise localized strings are fetched, and the singular engagement caption comes
            ' from F_GetCaption, whose last argument is true only under the ITD profile.
            oResString = oGetString.GetStrings(LanguageId, LanguageCode, "64466", "64370", "90898")

            Dim blnITDFlag As Boolean = False
            If msProfile = "ITD" Then
                blnITDFlag = True
            End If

            sSQLStmt = "SELECT dbo.F_GetCaption(?,?,?,?) As Caption"
            aADOParams = New Object(3) {}
            aADOParams.SetValue(New Object() {"Language", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 3, LanguageId}, 0)
            aADOParams.SetValue(New Object() {"Type", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 30, "SingularTitle"}, 1)
            aADOParams.SetValue(New Object() {"Item", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 30, "Engagement"}, 2)
            aADOParams.SetValue(New Object() {"ITDFlag", DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, 0, blnITDFlag}, 3)

            oLocalTrans.StartTransactionIfNotStarted()     'Start a transaction, required for multiple updates
            oRS = MainExecute(oDBConnection, msConnectionString, True, sSQLStmt, aADOParams)

            ' With no caption row, strResCaption stays empty and is passed as is to GetDString.
            If Not oRS.EOF Then
                strResCaption = oRS.Fields("Caption").Value
            End If
            oRS.Close()
            oRS = Nothing

            strEngId = oGetString.GetDString(LanguageId, LanguageCode, "90898", strResCaption)
        End If

        ' History is written only when the server setting CustomerHistoryTracking is true; the
        ' first row of ServerSettings is read.
        sSQLStmt = "Select CustomerHistoryTracking from ServerSettings"
        oLocalTrans.StartTransactionIfNotStarted()     'Start a transaction, required for multiple updates
        oRS = MainExecute(oDBConnection, msConnectionString, True, sSQLStmt)

        Dim fMainTimeTrack As Boolean

        fMainTimeTrack = oRS.Fields("CustomerHistoryTracking").Value
        oRS.Close()
        oRS = Nothing
        If fMainTimeTrack Then
            sSQLStmt = "Select Name, AlternateName FROM Resources where ResourceId = ? AND Deleted = 0"
            aADOParams = New Object(0) {}
            aADOParams.SetValue(New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sCreatedBy}, 0)

            oRS = MainExecute(oDBConnection, msConnectionString, True, sSQLStmt, aADOParams)

            If Not oRS.EOF Then
                ' The trace joins the values with "|2||" and "|1||" separators; for example
                ' "Engagement:|2||Audit 2024|1||Created by:|2||J. Doe" when the English captions
                ' are used. If the creator's resource row is missing or deleted, the trace is
                ' empty.
                sName = (strEngId & "|2||" & sEngagementName & "|1||" & oResString.Item("64466") & "|2||" & oRS.Fields("Name").Value)
            Else
                sName = ""
            End If

            oRS.Close()
            ' Detaches the recordset from the connection before releasing it.
            oRS.ActiveConnection = Nothing
            oRS = Nothing

            ' The second parameter's value is stored as ReferenceId with Filter 2, unless it is
            ' empty or equals the nil-GUID literal, in which case the row is written without it
            ' and with Filter 0.
            If Len(avParameters(1)(3)) <> 0 And avParameters(1)(3) <> "{00000000-0000-0000-0000-000000000000}" Then
                sSQLStmt = "Insert INTO CustomerHistory (CustomerId, HistoryId, ReferenceId, CustomerHistoryType, Filter, Trace, CreatedBy, CreatedOn) " & _
                            "Values(?,?,?,?,2,?,?,GetDate())"
            Else
                sSQLStmt = "Insert INTO CustomerHistory (CustomerId, HistoryId, CustomerHistoryType, Filter, Trace, CreatedBy, CreatedOn) " & _
                              "Values(?,?,?,0,?,?,GetDate())"
            End If

            ' Five slots fit the statement without ReferenceId; the array grows to six below when
            ' that column is included, and iSeq moves the remaining three values up by one slot.
            aADOParams = New Object(4) {}
            aADOParams.SetValue(New Object() {"CustomerId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(sCustomerId)}, 0)
            aADOParams.SetValue(New Object() {"HistoryId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(GetUniqueId())}, 1)
            iSeq = 2
            If Len(avParameters(1)(3)) <> 0 And avParameters(1)(3) <> "{00000000-0000-0000-0000-000000000000}" Then
                ReDim Preserve aADOParams(5)
                aADOParams.SetValue(New Object() {"ReferenceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(avParameters(1)(3))}, 2)
                iSeq = 3
            End If
            aADOParams.SetValue(New Object() {"CustomerHistoryType", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 15, VB2SQLString("Engagement")}, iSeq)
            aADOParams.SetValue(New Object() {"Trace", DataTypeEnum.adLongVarWChar, ParameterDirectionEnum.adParamInput, 2048, VB2SQLString(sName)}, iSeq + 1)
            aADOParams.SetValue(New Object() {"CreatedBy", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(sCreatedBy)}, iSeq + 2)

            oLocalTrans.StartTransactionIfNotStarted()     'Start a transaction, required for multiple updates
            MainExecute(oDBConnection, msConnectionString, True, sSQLStmt, aADOParams)
        End If

        'Commit the updates.
        oLocalTrans.CompleteTransactionIfActive()

        ' Exit Function here returns the Integer default of 0, which is the success result.
        Exit Function

' Closes any open recordset, returns -1 and rolls back, so neither the engagement rows nor the
' history row remain after a failure.
ErrHandler:
        If oRS IsNot Nothing Then
            If oRS.State = ADODB.ObjectStateEnum.adStateOpen Then oRS.Close()
            oRS = Nothing
        End If
        AddFromQuickPlan = -1

        oLocalTrans.AbortTransactionIfActive()
        RaiseErrorToEventLog(True)
        Exit Function

    End Function

    ''' <summary>
    ''' Updates the named columns of one engagement plus UpdatedBy and UpdatedOn inside one
    ''' transaction, then calls the UpdateEngagementStatus procedure when the status value changes.
    ''' Returns 0 on success and -1 on error; an empty id or updater exits before any work and also
    ''' returns 0.
    ''' </summary>
    Public Function Update(ByVal oDBConnection As Object, ByVal sEngagementId As String, ByVal sUpdatedBy As String, ByVal ParamArray avParameters() As Object) As Integer
        Dim oLocalTrans As New TransactionHelper(oDBConnection, msConnectionString)

        ' From here on oDBConnection is the helper, so GetEngagement and isValidParentID calls
        ' below run inside the same transaction.
        oDBConnection = oLocalTrans

        Dim aADOParams As Object
        Dim iSeq As Short
        Dim sSQLStmt As String = String.Empty
        Dim sCurStatus As String = String.Empty
        Dim sSetStatus As String = String.Empty

        On Error GoTo ErrHandler

        If Len(sEngagementId) = 0 Or Len(sUpdatedBy) = 0 Then Exit Function

        oLocalTrans.StartTransactionIfNotStarted()     'Start a transaction, required for multiple updates

        If UBound(avParameters) > -1 Then
            For iSeq = LBound(avParameters) To UBound(avParameters)
                sSQLStmt = sSQLStmt & QuoteIdentifier(avParameters(iSeq)(0)) & " = ?, "

                ' When the status column is being set, the current value is read first so a change
                ' can be detected after the update.
                If CStr(avParameters(iSeq)(0)) = "EngagementStatus" Then
                    Dim oStatusRS As ADODB.Recordset = GetEngagement(oDBConnection, sEngagementId, "EngagementStatus")
                    sCurStatus = oStatusRS.Fields("EngagementStatus").Value
                    oStatusRS.Close()
                    sSetStatus = avParameters(iSeq)(3)
                End If

                ' When the new associated engagement is already recorded in EngagementRelation as
                ' a child of this engagement, the value is replaced with DBNull before the
                ' parameters are converted.
                If avParameters(iSeq)(0) = "AssociatedEngagement" AndAlso isValidParentID(oDBConnection, sEngagementId, avParameters(iSeq)(3)) Then
                    avParameters(iSeq)(3) = System.DBNull.Value
                End If
            Next

            ' For parameters A and B this yields "UPDATE Engagement SET [A] = ?, [B] = ?,
            ' UpdatedBy = ?, UpdatedOn = GetDate() WHERE EngagementId = ?".
            sSQLStmt = "UPDATE Engagement SET " & sSQLStmt & "UpdatedBy = ?, UpdatedOn = GetDate() WHERE EngagementId = ?"
        End If

        ' With no parameters there is nothing to update, so the transaction opened above is
        ' completed and 0 is returned.
        If Len(sSQLStmt) = 0 Then
            oLocalTrans.CompleteTransactionIfActive()
            Exit Function
        End If

        aADOParams = ASPParmTOADOParm(avParameters)
        iSeq = UBound(aADOParams)
        ReDim Preserve aADOParams(iSeq + 2)
        aADOParams.SetValue(New Object() {"UpdatedBy", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sUpdatedBy}, iSeq + 1)
        aADOParams.SetValue(New Object() {"EngagementId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sEngagementId}, iSeq + 2)

        oLocalTrans.StartTransactionIfNotStarted()
        MainExecute(oDBConnection, msConnectionString, True, sSQLStmt, aADOParams)

        ' When no status parameter is passed both strings stay empty and the procedure is skipped;
        ' otherwise it runs only on an actual change.
        If sCurStatus <> sSetStatus Then

            aADOParams = New Object(2) {}
            aADOParams.SetValue(New Object() {"EngagementId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sEngagementId}, 0)
            aADOParams.SetValue(New Object() {"EngagementStatus", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 3, sSetStatus}, 1)
            aADOParams.SetValue(New Object() {"UpdatedBy", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sUpdatedBy}, 2)

            oLocalTrans.StartTransactionIfNotStarted _
            ()     'Start a transaction, required for multiple updates
            MainExecuteSP(oDBConnection, msConnectionString, True, "UpdateEngagementStatus", aADOParams)

        End If

        'Commit the updates.
        oLocalTrans.CompleteTransactionIfActive()

        Return 0

' Any failure, including in the status procedure, rolls back the column update as well.
ErrHandler:
        'Rollback any updates.
        oLocalTrans.AbortTransactionIfActive()

        RaiseErrorToEventLog(True)
        Update = -1
        Exit Function
    End Function

    ''' <summary>
    ''' Returns one engagement with display names from its customer, billing office, currency,
    ''' billing type, work group and cost center, plus either the requested engagement columns or
    ''' all of them.
    ''' </summary>
    Public Function GetEngagement(ByVal oDBConnection As Object, ByVal sEngagementId As String, ByVal ParamArray avColumnNames() As Object) As ADODB.Recordset
        Dim sSQLStmt As String
        Dim aADOParams(0) As Object
        Dim iSeq As Short
        Dim sColumnSQLStmt As String = String.Empty

        On Error GoTo ErrHandler

        If Len(sEngagementId) = 0 Then Return Nothing

        If UBound(avColumnNames) > -1 Then
            ' All but the last name get a trailing comma; for example ("EngagementStatus",
            ' "BillingType") gives "E.[EngagementStatus], E.[BillingType]".
            For iSeq = LBound(avColumnNames) To UBound(avColumnNames) - 1
                sColumnSQLStmt = sColumnSQLStmt & "E." & QuoteIdentifier(avColumnNames(iSeq)) & ", "
            Next

            sColumnSQLStmt = sColumnSQLStmt & "E." & QuoteIdentifier(avColumnNames(UBound(avColumnNames)))

        End If

        ' No column names selects every engagement column.
        If Len(sColumnSQLStmt) = 0 Then
            sColumnSQLStmt = "E.*"
        End If

        ' Customer, billing office, currency and billing type are inner joins, so an engagement
        ' lacking any of those matches returns an empty recordset; work group and cost center may
        ' be missing.
        sSQLStmt = "SELECT C.Name as CustomerName, C.AlternateName, BO.description as BillingOfficeName, BO.FedAudit as FedAudit, CD.Description as CurrencyName, " & _
                    "BT.Description AS BillingTypeName, WG.GlobalWorkGroupId, cc.Name as CostCenterName, " & _
                    sColumnSQLStmt & _
                    " FROM Engagement E  WITH (NOLOCK) inner join Customer C  WITH (NOLOCK) on E.CustomerId = C.CustomerId " & _
                    " inner join BillingOffice BO  WITH (NOLOCK) on BO.BillingOfficeId = E.BillingOfficeId " & _
                    " inner join CurrencyDescription CD  WITH (NOLOCK) on CD.Code = E.BillingCurrency " & _
                    " inner join BillingType BT WITH (NOLOCK) on BT.Code = E.BillingType " & _
                    " left outer join WorkGroup WG WITH (NOLOCK) on E.AssociatedWorkgroup = WG.WorkGroupId " & _
                    " Left outer join CostCenters CC WITH (NOLOCK) on e.Costcenterid = CC.CostCenter " & _
                    " WHERE E.EngagementId = ? "

        aADOParams(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sEngagementId}
        Return MainExecute(oDBConnection, msConnectionString, True, sSQLStmt, aADOParams)

ErrHandler:
        RaiseErrorToEventLog(True)
        Exit Function

    End Function


    ''' <summary>
    ''' Returns the auto-numbering option configured for entity code ENG, or 0 when no setup row
    ''' exists or an error is logged.
    ''' </summary>
    Public Function GetANOption(ByVal oDBConnection As Object) As Short

        On Error GoTo ErrHandler

        Dim SQLSTMT1 As String = "Select AutoNumberingOption from AutoNumberingSetup  WITH (NOLOCK) where EntityCode ='ENG'"
        Dim rs_ANO As New ADODB.Recordset

        rs_ANO = MainExecute(oDBConnection, msConnectionString, True, SQLSTMT1)
        If rs_ANO.EOF Then
            GetANOption = 0
        Else
            GetANOption = rs_ANO.Fields("AutoNumberingOption").Value
        End If
        rs_ANO.Close()
        rs_ANO = Nothing

        Exit Function

ErrHandler:
        If rs_ANO IsNot Nothing Then
            If rs_ANO.State = ADODB.ObjectStateEnum.adStateOpen Then rs_ANO.Close()
            rs_ANO = Nothing
        End If
        RaiseErrorToEventLog(True)
        Exit Function

    End Function


    ''' <summary>
    ''' Asks the GetNextUserDefinedID procedure for the next ENG identifier through a 255-character
    ''' output parameter and returns it, or an empty string for a null result or an error.
    ''' </summary>
    Public Function GetNextUserID(ByVal oDBConnection As Object) As String
        Dim alParameters(1) As Object
        Dim avParms As Object = Nothing

        On Error GoTo ErrHandler

        alParameters(0) = New Object() {"P1", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 3, "ENG"}
        alParameters(1) = New Object() {"P2", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamOutput, 255}
        MainExecuteSPParams(oDBConnection, msConnectionString, True, "GetNextUserDefinedID", avParms, alParameters)

        ' avParms is filled by MainExecuteSPParams; entry 0, item 1 holds the output value read
        ' here.
        If IsDBNull(avParms(0)(1)) Then
            Return ""
        Else
            Return avParms(0)(1)
        End If

ErrHandler:
        ' Logs only when an error number is set, and always returns an empty string from this
        ' path.
        GetNextUserID = ""
        If Err.Number Then
            RaiseErrorToEventLog(True)
        End If
    End Function

    ''' <summary>
    ''' Brackets a column name and doubles any closing bracket inside it, so "a]b" becomes "[a]]b]"
    ''' and cannot end the identifier early.
    ''' </summary>
    Private Function QuoteIdentifier(ByVal vName As Object) As String
        Return "[" & Replace(CStr(vName), "]", "]]") & "]"
    End Function

    ''' <summary>
    ''' True when EngagementRelation holds a row with Cid as the child and Pid as the parent, False
    ''' otherwise; Update passes its own engagement as Pid and the proposed value as Cid.
    ''' </summary>
    Private Function isValidParentID(ByVal oDBConnection As Object, ByVal Pid As String, ByVal Cid As String) As Boolean
        Dim strSql As String
        Dim rs As ADODB.Recordset
        Dim bPresent As Boolean = True

        strSql = "Select * from EngagementRelation  WITH (NOLOCK) where childEngagementid = ? and parentEngagementID = ? "

        Dim aadoparams(1) As Object
        aadoparams(0) = New Object() {"childEngagementid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 38, Cid}
        aadoparams(1) = New Object() {"parentEngagementID", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 38, Pid}

        rs = MainExecute(oDBConnection, msConnectionString, True, strSql, aadoparams)

        If rs.EOF = False Then
            bPresent = True
        Else
            bPresent = False
        End If
        rs.Close()
        isValidParentID = bPresent
    End Function

End Class

End Namespace
