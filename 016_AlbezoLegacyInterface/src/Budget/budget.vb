Option Strict Off
Option Explicit On

Imports ADODB

Namespace Budget
''' <summary>
''' Reads customers, projects and contingency for budgets.
''' </summary>
<System.Runtime.InteropServices.ProgId("JalroVio.Budget")>
<System.Runtime.InteropServices.Guid("bb82186b-4683-491d-a7f3-4dd67a4c64a8")>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
Public Class Budget
    Inherits Executor
    Private Const msOBJECT_NAME As String = "Albezo.Budget.Main"

    Public Function GetCustomersForReport(ByVal oDBConnection As Object, Optional ByVal sCustomerID As String = "", Optional ByRef sName As String = "", Optional ByRef lRecordCount As Integer = 0) As Recordset
        ' Purpose   : Return the recordset of Budget for the given customer ID or the name.  If the
        '             sName is provided then search for Like.
        '
        ' Returns   :   Recordset of the customer either from the customer ID or the name
        '
        ' Inputs    :   oDBConnection  -   The ADODB Database Connection
        '               sCustomerID   -   Optional string Customer Id.  The default value is ""
        '               sName         -   Optional string customer Name.  The default value is ""
        '               lRecordCount  -   Optional output customer record count

        On Error GoTo ErrHandler
        Dim lstrSQL As String = String.Empty
        Dim lavPars() As Object = New Object(0) {}
        Dim lrsRecords As ADODB.Recordset
        ' The customer id takes precedence over the name; with neither, every non-deleted customer
        ' is returned.
        If Len(sCustomerID) <> 0 Then
            lstrSQL = "SELECT C.CustomerId, C.Name, C.AlternateName FROM customer c  WITH (NOLOCK) where C.Deleted=0 AND C.CustomerId = ?"
            lavPars(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sCustomerID}
            lrsRecords = MainExecute(oDBConnection, msConnectionString, True, lstrSQL, New Object() {lavPars})
        Else
            If Len(sName) <> 0 Then
                ' Null alternate names sort as a single space.
                lstrSQL = "SELECT C.CustomerId, C.Name, C.AlternateName FROM customer c  WITH (NOLOCK) where C.Deleted=0 AND UPPER(C.Name) LIKE ? ESCAPE '|' ORDER BY Upper(C.Name), isnull(Upper(C.AlternateName),' ')"
                ' Case-insensitive prefix match: the pattern is upper-cased and ends in %. The
                ' query names '|' as the LIKE escape character, so any escaping inside the pattern
                ' has to use it.
                lavPars(0) = New Object() {"P1", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 256, FormatSQLLikeString(UCase(sName)) & "%"}
                lrsRecords = MainExecute(oDBConnection, msConnectionString, True, lstrSQL, New Object() {lavPars})
            Else
                lstrSQL = "SELECT C.CustomerId, C.Name, C.AlternateName FROM customer c  WITH (NOLOCK) where C.Deleted=0 ORDER BY Upper(C.Name), isnull(upper(C.AlternateName),' ')"
                lrsRecords = MainExecute(oDBConnection, msConnectionString, True, lstrSQL)
            End If
        End If
        GetCustomersForReport = lrsRecords
        Exit Function
ErrHandler:
        RaiseErrorToEventLog(True)
    End Function

    Public Function GetProjectByEngagement(ByVal oDBConnection As Object, ByVal strEngagementId As String, ByVal strResourceId As String, ByVal ParamArray avColumnNames() As Object) As Recordset
        'Purpose    : This function returns the recordset of project information based on the Engagementid and Resource Id

        'Returns    : Returns the recordset of project information based on the selection.

        'Inputs     : oDBConnection    -   The ADODB database connection object
        '             strEngagementId      Engagement Id of the project
        '             strResourceId    -   Manager Id of the project
        '             avColumnNames()  -   Input Array of column names which are optional.

        Dim lrsTemp As Recordset
        Dim liLoopIndex As Short
        Dim lstrProjColumn As String = String.Empty
        Dim lvPars(1) As Object
        On Error GoTo ErrHandler

        ' Both ids are required; blank or whitespace-only values return Nothing.
        If Len(Trim(strEngagementId)) = 0 Or Len(Trim(strResourceId)) = 0 Then
            GetProjectByEngagement = Nothing
            Exit Function
        End If

        ' An empty ParamArray has UBound -1 and falls through to SELECT *. Every name but the last
        ' gets a trailing comma, so the list never ends in one.
        If UBound(avColumnNames) > -1 Then
            For liLoopIndex = LBound(avColumnNames) To UBound(avColumnNames) - 1
                ' Each name goes through QuoteColumnName and reaches the SQL as a bracketed
                ' identifier, not raw text.
                lstrProjColumn = lstrProjColumn & QuoteColumnName(CStr(avColumnNames(liLoopIndex))) & ", "
            Next liLoopIndex
            lstrProjColumn = lstrProjColumn & QuoteColumnName(CStr(avColumnNames(UBound(avColumnNames))))
        End If

        lvPars(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, strEngagementId}
        lvPars(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, strResourceId}

        If Len(lstrProjColumn) <> 0 Then
            ' Keeps non-deleted projects of the engagement for which dbo.F_CheckProjectAccess
            ' returns 1 for the resource id. The variable now holds the whole statement.
            lstrProjColumn = "SELECT " & lstrProjColumn & " FROM Project  WITH (NOLOCK)" & _
                            " WHERE Deleted=0 And EngagementId=? AND dbo.F_CheckProjectAccess(?, ProjectId)=1" & _
                            " Order by Upper(Name)"
        Else
            lstrProjColumn = "SELECT * FROM Project  WITH (NOLOCK)" & _
            " WHERE Deleted=0 And EngagementId=? AND dbo.F_CheckProjectAccess(?, ProjectId)=1" & _
                            " Order by UPPER(Name)"
        End If

        GetProjectByEngagement = MainExecute(oDBConnection, msConnectionString, True, lstrProjColumn, New Object() {lvPars})

        Exit Function

ErrHandler:
        ' The result is set to Nothing before the error is logged.
        GetProjectByEngagement = Nothing
        If Err.Number <> 0 Then
            RaiseErrorToEventLog(True)
        End If
    End Function

    ''' <summary>
    ''' Returns the name as a bracketed identifier with every ] doubled, while * passes through
    ''' unchanged. A name already in brackets is unwrapped and unescaped first so it is not escaped
    ''' twice: Name and [Name] both give [Name], and a]b gives [a]]b].
    ''' </summary>
    Private Function QuoteColumnName(ByVal sColumnName As String) As String
        Dim lstrName As String = Trim(sColumnName)
        If lstrName = "*" Then
            Return lstrName
        End If
        If Len(lstrName) >= 2 AndAlso Left(lstrName, 1) = "[" AndAlso Right(lstrName, 1) = "]" Then
            lstrName = Mid(lstrName, 2, Len(lstrName) - 2).Replace("]]", "]")
        End If
        Return "[" & lstrName.Replace("]", "]]") & "]"
    End Function
    ''' <summary>
    '''  Purpose   : This function returns the Contingency percentage If the
    '''              Budget No Is given
    ''' </summary>
    ''' <param name="oDBConnection"> The ADODB database connection object</param>
    ''' <param name="sBudgetId">The budget id</param>
    ''' <returns>Recordset of the budget contingency</returns>
    Public Function GetContingency(ByVal oDBConnection As Object, ByVal sBudgetId As String) As Recordset
        On Error GoTo ErrHandler

        Dim lstrSQL As String = String.Empty
        Dim lavPars() As Object = New Object(0) {}
        Dim lrsRecords As ADODB.Recordset

        ' An empty budget id returns Nothing without querying.
        If Len(sBudgetId) = 0 Then
            GetContingency = Nothing
            Exit Function
        End If

        lstrSQL = "SELECT Contingency FROM Budget  WITH (NOLOCK) WHERE BudgetID = ?"
        lavPars(0) = New Object() {"P0", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sBudgetId}
        GetContingency = MainExecute(oDBConnection, msConnectionString, True, lstrSQL, New Object() {lavPars})

        Exit Function
ErrHandler:
        RaiseErrorToEventLog(True)
    End Function
End Class
End Namespace
