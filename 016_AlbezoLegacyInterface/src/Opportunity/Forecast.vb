' Looks up the service details of one opportunity by running the MTS_GetOppService stored
' procedure through the inherited MainExecuteSP helper, passing the caller's connection together
' with msConnectionString, and returns the resulting ADO Recordset, or Nothing when the id is
' empty or the call fails.
Option Explicit On

Imports System.Runtime.InteropServices
Imports ADODB

Namespace Opportunity

    <ComVisible(True)> _
    <ClassInterface(ClassInterfaceType.AutoDual)> _
    <Guid("cc836956-607f-4e56-915a-f31d0ec1c145")> _
    <ProgId("CPOpportunity.Forecast")> _
    Public Class ForeCast

        Inherits Executor

        Private Const msOBJECT_NAME As String = "Albezo.Opportunity.ForeCast"

        Public Function GetServiceDetails(ByVal oDBConnection As Object, ByVal sOpportunityId As String) As Recordset

            Const PROCEDURE_NAME As String = msOBJECT_NAME & ".GetServiceDetails"

            Dim ParameterInfo(0) As Object
            On Error GoTo BADERROR

            ' An empty id returns Nothing at once, before any database call is made.
            If Len(sOpportunityId) = 0 Then
                GetServiceDetails = Nothing
                Exit Function
            End If

            'Call Main Execute Module (which calls the stored procedure)
            ParameterInfo(0) = New Object() {"OppId", DataTypeEnum.adBSTR, ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sOpportunityId)}

            ' The single parameter row gives the name, ADO type, direction, size and value, in
            ' that order; the size is left as Nothing for the BSTR type.
            GetServiceDetails = MainExecuteSP(oDBConnection, msConnectionString, True, "MTS_GetOppService", New Object()() {ParameterInfo})

            Exit Function

' Any runtime error lands here, so callers get Nothing and must not tell a failure apart from an
' empty id by the return value alone.
BADERROR:

            'Set error number and error constants
            GetServiceDetails = Nothing
            RaiseErrorToEventLog(True)

        End Function

    End Class

End Namespace
