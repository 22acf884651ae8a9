' Serves function descriptions and their billing-role links as a service by passing each call,
' with its arguments unchanged, to one BrareLia.Functions instance built in the constructor. No
' checks or exception handling happen here, and the WS-typed result of the inner call is returned
' untouched.
Namespace WCF
Public Class Functions
  Implements IFunctions
  ''' <summary>
  ''' ReadOnly and assigned only in the constructor, so one inner object serves all calls made on
  ''' this instance.
  ''' </summary>
  Private ReadOnly _functions As BrareLia.Functions

  Public Sub New()
    _functions = New BrareLia.Functions()
  End Sub


    Public Function Add(myFunctionDescription As CysaLia.ApiFunctionDescription) As WSString Implements IFunctions.Add
        Return _functions.Add(myFunctionDescription)
    End Function

    Public Function Update(myFunctionDescription As CysaLia.ApiFunctionDescription) As WSInt32 Implements IFunctions.Update
        Return _functions.Update(myFunctionDescription)
    End Function

    Public Function GetFunctions() As WSDataSet Implements IFunctions.GetFunctions
        Return _functions.GetFunctions()
    End Function

    Public Function GetFunction(sFunctionId As String) As BrareLia.Functions.WSFunction Implements IFunctions.GetFunction
        Return _functions.GetFunction(sFunctionId)
    End Function

    ''' <summary>
    ''' GetFunctionByBillingRole reads the link that UptBillingRoleWithFunction writes. The update
    ''' takes the billing role id first and the function id second, and both are forwarded in that
    ''' order.
    ''' </summary>
    Public Function GetFunctionByBillingRole(sBillingRoleId As String) As WSString Implements IFunctions.GetFunctionByBillingRole
        Return _functions.GetFunctionByBillingRole(sBillingRoleId)
    End Function

    Public Function UptBillingRoleWithFunction(sBillingRoleId As String, sFunctionId As String) As WSInt32 Implements IFunctions.UptBillingRoleWithFunction
        Return _functions.UptBillingRoleWithFunction(sBillingRoleId, sFunctionId)
    End Function

End Class
End Namespace
