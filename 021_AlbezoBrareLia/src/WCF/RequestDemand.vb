' Offers two request-demand queries, a list taking iRetRows and a lookup by request id, each
' forwarded unchanged to one BrareLia.RequestDemand instance built in the constructor.
Namespace WCF
Public Class RequestDemand
  Implements IRequestDemand
  Private ReadOnly _requestDemand As BrareLia.RequestDemand

  Public Sub New()
    _requestDemand = New BrareLia.RequestDemand()
  End Sub


    Public Function GetList(iRetRows As Short) As WSDataSet Implements IRequestDemand.GetList
        Return _requestDemand.GetList(iRetRows)
    End Function

    Public Function GetByRequestId(sRequestId As String) As WSString Implements IRequestDemand.GetByRequestId
        Return _requestDemand.GetByRequestId(sRequestId)
    End Function

End Class
End Namespace
