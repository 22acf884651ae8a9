' Serves read-only lookup lists of currencies and billing types to COM callers: each method builds
' a fixed SELECT that skips rows with Deleted set, runs it with COMUtils.MainExecute on the given
' connection and returns the ADO recordset, sending any error to COMUtils.RaiseErrorToEventLog.
Option Strict Off
Option Explicit On 

Imports ADODB

Namespace Engagement
	<System.Runtime.InteropServices.ProgId("CPEngagement.Billing"), System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), System.Runtime.InteropServices.Guid("76fa6944-d1ed-4275-93ca-f74837543f48")> Public Class Billing
		Inherits DBConnectedObject
		
        Private Const msOBJECT_NAME As String = "Albezo.Engagement.Billing"

        ''' <summary>
        ''' OrderBy is ByRef but only read here, so the caller's variable is left unchanged.
        ''' </summary>
        Function GetCurrencies(ByVal oDBConnection As Object, Optional ByRef OrderBy As String = "Description") As ADODB.Recordset
            Const PROCEDURE_NAME As String = "GetCurrencies"

            Dim sSQL As String

            On Error GoTo ErrHandler

            ' Only a case-insensitive match of "code" sorts by currency code; "CODE" lowercases to
            ' "code" and matches, while any other value, empty included, sorts by description.
            If LCase(OrderBy) = "code" Then
                ' WITH (NOLOCK) reads without taking shared locks, so rows from uncommitted
                ' transactions can appear in the list.
                sSQL = "SELECT CD.Code, CD.Description FROM Currency C  WITH (NOLOCK) " & "INNER JOIN CurrencyDescription CD  WITH (NOLOCK) ON C.Code = CD.Code WHERE C.Deleted = 0 ORDER BY CD.Code"
            Else
                sSQL = "SELECT CD.Code, CD.Description FROM Currency C  WITH (NOLOCK) " & "INNER JOIN CurrencyDescription CD  WITH (NOLOCK) ON C.Code = CD.Code WHERE C.Deleted = 0 ORDER BY CD.Description"
            End If

            GetCurrencies = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL)
            
            Exit Function
ErrHandler: 
            Call COMUtils.RaiseErrorToEventLog(True)
        End Function
		
		
		
        Function GetBillingTypes(ByVal oDBConnection As Object) As ADODB.Recordset
            Const PROCEDURE_NAME As String = "GetBillingTypes"

            Dim sSQL As String

            On Error GoTo ErrHandler

            'Return all the billing types that are not flagged for deletion
            'and order them consistently
            sSQL = "SELECT Code, Description FROM BillingType  WITH (NOLOCK) WHERE Deleted = 0 ORDER BY Description"

            GetBillingTypes = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL)
            Exit Function

ErrHandler: 
            Call COMUtils.RaiseErrorToEventLog(True)
        End Function
		
		
		
		
	End Class
End Namespace
