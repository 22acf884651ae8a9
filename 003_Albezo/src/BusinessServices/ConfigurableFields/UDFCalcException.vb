' Exception type for failures updating calculated configurable fields; both constructors use the
' same fixed message.
Namespace BusinessServices.ConfigurableFields
Public Class UDFCalcException
    Inherits Exception

    Private Const _errmessage As String = "An exception occurred updating calculated configurable fields."

    Public Sub New()
        MyBase.New(_errmessage)
    End Sub

    ''' <summary>
    ''' Keeps the original failure as InnerException.
    ''' </summary>
    Public Sub New(ByVal mEx As Exception)
        MyBase.New(_errmessage, mEx)
    End Sub

End Class
End Namespace
