' Checks whether a proposed change to an engagement's billing type or status may go ahead,
' returning 0 when allowed, a negative code for the first blocking condition found, or -1 when an
' exception is raised. Both functions follow the same sequence: clone the shared mCPEx logger,
' record the inputs at verbose level, initialize the global context and validate the connection,
' then run engagement check-command queries in a fixed order.
Imports System.Runtime.InteropServices
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase

Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements IEngagementBase

#Region "Member Functions"

    '#2916 
    Private Function verifyBillingTypeChange(ByVal sEngagementId As String, ByVal sOldBillingType As String, ByVal sNewBillingType As String) As Integer
        Dim ex As ApiException = mCPEx.Clone()      'Mantis Item#3172
        ex.SetSource(New StackFrame())              'Mantis Item#3172
        ' Inputs are logged before the Try block, so they accompany any error that is later
        ' written.
        ex.SetLogs(CPLogLevelType.Verbose, sEngagementId, "sEngagementId:")
        ex.SetLogs(CPLogLevelType.Verbose, sOldBillingType, "sOldBillingType:")
        ex.SetLogs(CPLogLevelType.Verbose, sNewBillingType, "sNewBillingType:")

        Try
            InitializeGlobalContext()

            validateConnection()

            ' An uncommitted invoice blocks any billing type change and is tested first, so -318
            ' takes priority over every later code. A malformed id makes New Guid throw, which
            ' ends in Catch and returns -1.
            If Albezo.BusinessServices.Engagement.CheckCommand.HasNonCommittedInvoice(New Guid(sEngagementId)).Found Then
                Return -318
            End If

            '#3064
            'if new billing type is fixed hourly recurring or fixed daily reccuring
            If sNewBillingType = "D" Or sNewBillingType = "H" Then
                ' The first match returns. For example, switching to "H" when both a matching task
                ' and billed fixed fees exist returns -312, not -313.
                If Albezo.BusinessServices.Engagement.CheckCommand.CheckTask(New Guid(sEngagementId), 0).Found Then
                    Return -312
                ElseIf Albezo.BusinessServices.Engagement.CheckCommand.HasBilledFixedFees(New Guid(sEngagementId)).Found Then
                    Return -313
                ElseIf Albezo.BusinessServices.Engagement.CheckCommand.HasRecognizedFixedFees(New Guid(sEngagementId)).Found Then
                    Return -314
                End If
            End If

            '#3064
            'if the engagement was fixed hourly recurring or daily recurring and the new billing type is "F"
            If (sOldBillingType = "D" Or sOldBillingType = "H") And sNewBillingType = "F" And Albezo.BusinessServices.Engagement.CheckCommand.CheckTask(New Guid(sEngagementId), 1).Found Then
                Return -315
            End If

            'if the engagement was monthly fixed volume amount hourly or monthly fixed volume amount daily and the new billing type is "F"
            If (sOldBillingType = "MD" Or sOldBillingType = "MH") And sNewBillingType = "F" And Albezo.BusinessServices.Engagement.CheckCommand.CheckTask(New Guid(sEngagementId), 2).Found Then
                Return -316
            End If

            '#3064
            If InStr(sOldBillingType, "D") > 0 And InStr(sNewBillingType, "D") = 0 _
                Or InStr(sOldBillingType, "D") = 0 And InStr(sNewBillingType, "D") > 0 Then
                If Albezo.BusinessServices.Engagement.CheckCommand.HasServicesRates(New Guid(sEngagementId)).Found Then
                    Return -317
                End If
            End If
            Return 0

        Catch e As Exception
            ' Assigning to the function name sets the value returned once Finally has run.
            verifyBillingTypeChange = -1
            ex.CopyError(e, True)
        Finally
            ' Logs are written only when an error was recorded, so normal and rejection returns
            ' leave no log entry.
            If ex.HasError Then ex.WriteLogs(False)
            ex = Nothing
        End Try
    End Function
    Private Function verifyEngStatusChange(ByVal sEngagementId As String, ByVal sEngageStatus As String) As Integer
        Dim ex As ApiException = mCPEx.Clone()      'Mantis Item#3172
        ex.SetSource(New StackFrame())              'Mantis Item#3172
        ex.SetLogs(CPLogLevelType.Verbose, sEngagementId, "sEngagementId:")
        ex.SetLogs(CPLogLevelType.Verbose, sEngageStatus, "sEngageStatus:")

        Try
            InitializeGlobalContext()

            validateConnection()

            ' And does not short-circuit, so the active-project query runs for every status. -311
            ' results only when a project is found and the new status is "C", "F" or "I".
            If Albezo.BusinessServices.Engagement.CheckCommand.HasActiveProject(New Guid(sEngagementId), 3).Found And (sEngageStatus = "C" Or sEngageStatus = "F" Or sEngageStatus = "I") Then
                Return -311
            End If

            Return 0

        Catch e As Exception
            verifyEngStatusChange = -1
            ex.CopyError(e, True)
        Finally
            If ex.HasError Then ex.WriteLogs(False)
            ex = Nothing
        End Try
    End Function

#End Region
End Class
