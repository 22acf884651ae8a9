' Fetches the additional items of one invoice as an ADO recordset, joined to TaxSchedule for the
' schedule name and the tax percentage in force at the invoice date. Callers may name the columns
' to return: each name gets the a. alias and bracket quoting from QuoteIdentifier, and with no
' names all item columns are selected. The ? placeholders are positional, so the parameter arrays
' are built in exactly the order the placeholders appear, and that order differs between the two
' tax modes. Errors are logged through COMUtils, and the function then returns Nothing.
Imports System
Imports System.Runtime.InteropServices
Imports ADODB

Namespace Invoice

    <ProgId("ObraVan.AdditionalItems")> _
    <Guid("c49ff34c-b5b6-4da8-93cb-61c02b3a99b1")> _
    <ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True)> _
    Public Class AdditionalItems
        Inherits Albezo.LegacyInterface.DBConnectedObject

        Const msObject_Name As String = "Albezo.Invoice.AdditionalItems"

        Public Function GetAdditionalItems(ByVal oDBConnection As Object, ByVal sInvoiceId As String, ByVal sInvoiceDate As Date, ByVal bTaxOnItemDate As Boolean, ParamArray avColumnNames() As Object) As ADODB.Recordset
            Const sPROCEDURE_NAME As String = msObject_Name & ".GetAdditionalItems"

            On Error GoTo ErrorFound
            Dim iCount As Short
            Dim sSQL As String = String.Empty

            ' A blank or whitespace-only invoice id returns Nothing without touching the database.
            If Len(Trim$(sInvoiceId)) = 0 Then
                'InValid ParameterValue (InvoiceId)
                Exit Function
            End If

            ' An empty ParamArray has an upper bound of -1, so this skips the column list. For
            ' names Amount and Note, the loop and the line after it give a.[Amount], a.[Note]. The
            ' last name is added outside the loop so no trailing comma is left.
            If UBound(avColumnNames) > -1 Then
                sSQL = "a."
                For iCount = LBound(avColumnNames) To UBound(avColumnNames) - 1
                    sSQL = sSQL & QuoteIdentifier(CStr(avColumnNames(iCount))) & ", " & "a."
                Next
                sSQL = sSQL & QuoteIdentifier(CStr(avColumnNames(UBound(avColumnNames))))
            End If

            Dim parms As Object

            If bTaxOnItemDate Then
                If Len(sSQL) <> 0 Then
                    ' With an explicit column list, a.TaxSchedule is appended so the schedule is
                    ' still returned; a.* already includes it.
                    sSQL = "SELECT " & sSQL & ", a.TaxSchedule, ts.Name, dbo.F_TaxSchedulePercent(a.TaxSchedule, ?) as Percentage, dbo.F_TaxScheduleMinEffectiveDate(a.TaxSchedule, ?) AS EffectiveDateInt FROM AdditionalItems a left outer join TaxSchedule ts on a.TaxSchedule = ts.TaxScheduleId WHERE a.InvoiceId = ?"
                Else
                    sSQL = "SELECT a.*, ts.Name, dbo.F_TaxSchedulePercent(a.TaxSchedule, ?) as Percentage, dbo.F_TaxScheduleMinEffectiveDate(a.TaxSchedule, ?) AS EffectiveDateInt FROM AdditionalItems a left outer join TaxSchedule ts on a.TaxSchedule = ts.TaxScheduleId WHERE a.InvoiceId = ?"
                End If
                ' Three placeholders here: the invoice date twice, for the percentage and the
                ' minimum effective date, then the invoice id for the WHERE clause.
                ReDim parms(2)
                parms(0) = New Object() {"P1", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sInvoiceDate}
                parms(1) = New Object() {"P2", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sInvoiceDate}
                parms(2) = New Object() {"P3", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sInvoiceId}
            Else
                If Len(sSQL) <> 0 Then
                    ' Without item-date tax, EffectiveDateInt is the constant 0, so both branches
                    ' return the same set of columns.
                    sSQL = "SELECT " & sSQL & ", a.TaxSchedule, ts.Name, dbo.F_TaxSchedulePercent(a.TaxSchedule, ?) as Percentage, 0 AS EffectiveDateInt FROM AdditionalItems a left outer join TaxSchedule ts on a.TaxSchedule = ts.TaxScheduleId WHERE a.InvoiceId = ?"
                Else
                    sSQL = "SELECT a.*, ts.Name, dbo.F_TaxSchedulePercent(a.TaxSchedule, ?) as Percentage, 0 AS EffectiveDateInt FROM AdditionalItems a left outer join TaxSchedule ts on a.TaxSchedule = ts.TaxScheduleId WHERE a.InvoiceId = ?"
                End If
                ' Only two placeholders remain here: the date for the percentage, then the invoice
                ' id.
                ReDim parms(1)
                parms(0) = New Object() {"P1", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sInvoiceDate}
                parms(1) = New Object() {"P2", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sInvoiceId}
            End If

            ' The parameter arrays are wrapped in a one-element array, the same layout the credit
            ' note methods pass to COMUtils.
            GetAdditionalItems = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {parms})

            Exit Function
ErrorFound:
            COMUtils.RaiseErrorToEventLog(True)
            ' Resume clears the pending error and leaves through ExitProc, so the function returns
            ' Nothing after logging.
            Resume ExitProc
ExitProc:
        End Function

        ''' <summary>
        ''' Wraps a name in square brackets and doubles any closing bracket inside it. A name such
        ''' as Qty]x becomes [Qty]]x], so it cannot end the identifier early.
        ''' </summary>
        Private Shared Function QuoteIdentifier(ByVal sName As String) As String
            Return "[" & Replace(sName, "]", "]]") & "]"
        End Function

    End Class

End Namespace
