Imports System
Imports System.IdentityModel.Selectors
Imports System.ServiceModel
Imports Albezo.CysaLia
Imports System.IdentityModel.Tokens

''' <summary>
''' Plugs into WCF's user name and password check: returning normally accepts the credentials and
''' throwing rejects them, so every failure path below has to end in the exception thrown from the
''' Finally block.
''' </summary>
Public Class CustomUserNameValidator
    Inherits UserNamePasswordValidator

    Public Overrides Sub Validate(userName As String, password As String)
        ' Gathers every error raised during validation, so the Finally block can decide in one
        ' place whether to log and reject.
        Dim oApiException As New ApiException
        Dim oPwd As String = String.Empty

        ' Records the current stack frame as the error source for the logs.
        oApiException.SetSource(New System.Diagnostics.StackFrame)

        ' Reset at the start of each call so the shared flag reflects only this validation; it
        ' becomes True only when the shared-secret check succeeds.
        Utility.UsingSharedSecret = False

        Try
            ' Check inputs
            If String.IsNullOrEmpty(userName) OrElse String.IsNullOrEmpty(password) Then
                ' Control does not return here: the shared-secret and password checks still run,
                ' and the Finally block turns the recorded error into a fault.
                oApiException.SetError(-2001)
            End If

            If Not Utility.VerifySharedSecret(oApiException, userName, password) Then
                ' Connection object to execute SQL statement
                Dim oConnection As New WSConnection()

                oPwd = oConnection.getWebPassword(userName)
                ' Len of Nothing is 0 in VB, so an empty result and a Nothing result are both
                ' rejected.
                If Len(oPwd) = 0 Then
                    oApiException.SetError(-23, "Login user of [" & userName & "] is not valid.")
                End If

                ' Compare passwords
                If String.Compare(oPwd, password) <> 0 Then
                    oApiException.SetError(-23, "Login user of [" & userName & "] is not valid.")
                End If
            Else
                Utility.UsingSharedSecret = True
            End If
        Catch ex As Exception
            ' Exceptions from the secret check or the lookup are recorded rather than allowed to
            ' escape, so they also end as the FaultException below.
            oApiException.CopyError(ex)
        Finally
            If oApiException.HasError Then
                oApiException.WriteLogs()
                ' Only the message text goes back to the client; the details stay in the logs.
                Throw New FaultException(oApiException.Message)
            End If
        End Try
    End Sub
End Class
