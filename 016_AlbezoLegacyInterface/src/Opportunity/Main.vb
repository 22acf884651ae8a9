' Feeds opportunity screens with lookup lists and summary data as ADO Recordsets. The two Populate
' methods share one lookup path through ListBoxUtility.PopulateLookUpCode and differ only in the
' sort key they apply afterwards. The billing summary goes through MainExecuteSP with one string
' parameter. Each method reports errors through RaiseErrorToEventLog and returns Nothing.
Option Explicit On

Imports System.Runtime.InteropServices
Imports ADODB

Namespace Opportunity

    <ComVisible(True)> _
    <ClassInterface(ClassInterfaceType.AutoDual)> _
    <Guid("11f4aac7-3048-4fe5-be6f-7d527d3dc54e")> _
    <ProgId("CPOpportunity.Main")> _
    Public Class Main

        Inherits Executor

        Private Const msOBJECT_NAME As String = "Albezo.Opportunity.Main"

        Public Function PopulateOpportunityType(ByVal oDBConnection As Object, ByVal sTable As String, ByVal sGlobalWorkGroupId As String, ByVal sWorkGroupId As String) As Recordset

            Const PROCEDURE_NAME As String = msOBJECT_NAME & ".PopulateOpportunityType"

            On Error GoTo BADERROR

            ' Or is not short-circuited here, but Len is safe on every operand, so all three
            ' lengths are checked; any empty one makes the method return Nothing without touching
            ' the database.
            If Len(sTable) = 0 Or Len(sGlobalWorkGroupId) = 0 Or Len(sWorkGroupId) = 0 Then
                PopulateOpportunityType = Nothing
                Exit Function
            End If

            PopulateOpportunityType = ListBoxUtility.PopulateLookUpCode(oDBConnection, msConnectionString, sTable, sGlobalWorkGroupId, sWorkGroupId, True)
            ' Sorting happens on the returned recordset, not in the query. If the lookup returned
            ' Nothing, this assignment raises an error that jumps to BADERROR and also yields
            ' Nothing.
            PopulateOpportunityType.Sort = "Description"

            Exit Function

BADERROR:

            'Set error number and error constants
            PopulateOpportunityType = Nothing
            RaiseErrorToEventLog(True)

        End Function

        Public Function PopulateOpportunityStatus(ByVal oDBConnection As Object, ByVal sTable As String, ByVal sGlobalWorkGroupId As String, ByVal sWorkGroupId As String) As Recordset

            Const PROCEDURE_NAME As String = msOBJECT_NAME & ".PopulateOpportunityStatus"

            On Error GoTo BADERROR

            If Len(sTable) = 0 Or Len(sGlobalWorkGroupId) = 0 Or Len(sWorkGroupId) = 0 Then
                PopulateOpportunityStatus = Nothing
                Exit Function
            End If

            PopulateOpportunityStatus = ListBoxUtility.PopulateLookUpCode(oDBConnection, msConnectionString, sTable, sGlobalWorkGroupId, sWorkGroupId, True)
            ' Statuses are ordered by their Probability column, whereas types are ordered by
            ' Description.
            PopulateOpportunityStatus.Sort = "Probability"

            Exit Function

BADERROR:

            'Set error number and error constants
            PopulateOpportunityStatus = Nothing
            RaiseErrorToEventLog(True)

        End Function

        Public Function GetBillingInfoAndForecastSummary(ByVal oDBConnection As Object, ByVal sOpportunityId As String) As Recordset

            Const PROCEDURE_NAME As String = msOBJECT_NAME & ".GetBillingInfoAndForecastSummary"
            Dim ParameterInfo(0) As Object

            On Error GoTo BADERROR

            'Call Main Execute Module (which calls the stored procedure)
            ParameterInfo(0) = New Object() {"P1", DataTypeEnum.adBSTR, ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sOpportunityId)}

            ' Unlike the other methods, there is no empty-id guard, so an empty string is passed
            ' on to the stored procedure as is.
            Return MainExecuteSP(oDBConnection, msConnectionString, True, "Opp_GetBillingInfoAndForecastSummary", New Object()() {ParameterInfo})

' Only reached through On Error, because the success path leaves with Return above.
BADERROR:
            'Set error number and error constants
            RaiseErrorToEventLog(True)
            Return Nothing

        End Function

    End Class

End Namespace
