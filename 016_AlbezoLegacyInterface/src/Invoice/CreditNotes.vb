' Reads and updates one row of the CreditNotes table, keyed by a credit note id sent as a GUID
' parameter. GetCreditNote builds a SELECT over the columns the caller names, or over all columns,
' and returns the recordset from COMUtils.MainExecute. UpdateCreditNotes turns each caller entry
' into a SET clause and converts the entries with COMUtils.ASPParmTOADOParm. It then appends the
' UpdatedBy and id parameters in placeholder order. Column names pass through QuoteIdentifier,
' while values travel only as parameters, and failures are logged to the event log.
Imports System
Imports System.Runtime.InteropServices
Imports ADODB

Namespace Invoice

    <ProgId("ObraVan.CreditNotes")> _
    <Guid("3a178ca8-cb4c-4e98-9de7-4ce24c430bc7")> _
    <ClassInterface(ClassInterfaceType.AutoDual)> _
    <ComVisible(True)> _
    Public Class CreditNotes
        Inherits Albezo.LegacyInterface.DBConnectedObject

        Const msObject_Name As String = "Albezo.Invoice.CreditNotes"
        Public Function GetCreditNote(ByVal oDBConnection As Object, ByVal sCreditNoteId As String, ParamArray avColumnNames() As Object) As ADODB.Recordset
            Const sPROCEDURE_NAME As String = msObject_Name & ".GetCreditNote"

            On Error GoTo ErrorFound
            Dim iCount As Short
            Dim sSQL As String = String.Empty
            Dim avPipedParams(0) As Object

            ' A blank id returns Nothing without querying.
            If Len(Trim(sCreditNoteId)) = 0 Then
                Exit Function
            End If

            ' Names Total and Status produce [Total], [Status], and the final name is added after
            ' the loop so no trailing comma remains. An empty ParamArray has upper bound -1 and
            ' leaves sSQL empty, which selects every column.
            If UBound(avColumnNames) > -1 Then
                'First part of SQL up to FROM CreditNotes
                For iCount = LBound(avColumnNames) To UBound(avColumnNames) - 1
                    sSQL = sSQL & QuoteIdentifier(CStr(avColumnNames(iCount))) & ", "
                Next
                sSQL = sSQL & QuoteIdentifier(CStr(avColumnNames(UBound(avColumnNames))))
            End If

            If Len(sSQL) <> 0 Then
                sSQL = "SELECT " & sSQL & " FROM CreditNotes" & " WHERE CreditNoteId = ?"
            Else
                sSQL = "SELECT *" & " FROM  CreditNotes" & " WHERE CreditNoteId = ?"
            End If


            ' The single placeholder is the credit note id, passed as a GUID.
            avPipedParams(0) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sCreditNoteId}

            'Execute the command
            GetCreditNote = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {avPipedParams})

            Exit Function

ErrorFound:
            COMUtils.RaiseErrorToEventLog(True)
            Resume ExitProc
ExitProc:
        End Function

        Public Function UpdateCreditNotes(ByVal oDBConnection As Object, ByVal sCreditNoteId As String, ByVal sUpdatedBy As String, ParamArray avParameters() As Object) As Integer
            Const sPROCEDURE_NAME As String = msOBJECT_NAME & ".UpdateCreditNotes"
            Dim iCountParams As Short
            Dim iCount As Short
            Dim sSQL As String = String.Empty
            Dim avPipedParams As Object
            Dim iParamCount As Short

            On Error GoTo ErrorFound

            ' Return codes are 1 for a blank id and -1 after an error. Otherwise the result is the
            ' Integer default of 0, since no other path assigns it.
            If Len(Trim(sCreditNoteId)) = 0 Then
                'No record to fetch from the Database
                UpdateCreditNotes = 1
                Exit Function
            End If

            ' Each entry of avParameters is itself an array whose first item is the column name;
            ' its value is handled by ASPParmTOADOParm. Two entries named Total and Status give
            ' SET [Total] = ?, [Status] = ?, UpdatedBy = ?, UpdatedOn = GetDate() WHERE
            ' CreditNoteId = ?.
            If UBound(avParameters) > -1 Then
                For iCount = LBound(avParameters) To UBound(avParameters)
                    iCountParams = iCountParams + 1
                    sSQL = sSQL & QuoteIdentifier(CStr(avParameters(iCount)(0))) & " = ?, "
                Next
                sSQL = "UPDATE CreditNotes" _
                  & " SET " & sSQL _
                  & " UpdatedBy = ?," _
                  & " UpdatedOn = GetDate()" _
                  & " WHERE CreditNoteId = ? "
            End If

            ' With no parameters there is nothing to set, so the function returns 0 without
            ' running any SQL.
            If Len(sSQL) = 0 Then
                'Invalid procedure Call or argument
                Exit Function
            End If
            avPipedParams = COMUtils.ASPParmTOADOParm(New Object() {avParameters})
            ' The two extra parameters go after the last converted entry, matching the UpdatedBy
            ' and CreditNoteId placeholders that close the statement.
            iParamCount = UBound(avPipedParams)
            'Redimension the Parameter array
            ReDim Preserve avPipedParams(iParamCount + 2)

            ' UpdatedBy is sent as a GUID, so the caller must pass an id that converts to one, or
            ' the call fails into the error path.
            avPipedParams(iParamCount + 1) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sUpdatedBy}
            avPipedParams(iParamCount + 2) = New Object() {"P2", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sCreditNoteId}

            ' The value MainExecute returns is not used, and success is reported as 0.
            COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {avPipedParams})
            Exit Function

ErrorFound:
            UpdateCreditNotes = -1
            COMUtils.RaiseErrorToEventLog(True)
            ' After logging, control leaves through ExitProc with -1 already set as the result.
            Resume ExitProc
ExitProc:
        End Function

        Private Shared Function QuoteIdentifier(ByVal sName As String) As String
            Return "[" & Replace(sName, "]", "]]") & "]"
        End Function
    End Class
End Namespace
