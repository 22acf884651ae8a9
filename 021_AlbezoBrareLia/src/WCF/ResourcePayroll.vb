' Exposes resource-payroll read, update and XML-to-object calls by forwarding each one, arguments
' unchanged, to a single BrareLia.ResourcePayroll instance built in the constructor.
Namespace WCF
Public Class ResourcePayroll
  Implements IResourcePayroll
  Private ReadOnly _resourcePayroll As BrareLia.ResourcePayroll

  Public Sub New()
    _resourcePayroll = New BrareLia.ResourcePayroll()
  End Sub


    Public Function GetById(sId As String) As BrareLia.ResourcePayroll.WSResourcePayroll Implements IResourcePayroll.GetById
        Return _resourcePayroll.GetById(sId)
    End Function

    Public Function Update(oResourcePayroll As CysaLia.ApiResourcePayroll) As WSInt32 Implements IResourcePayroll.Update
        Return _resourcePayroll.Update(oResourcePayroll)
    End Function

    ''' <summary>
    ''' The XML and bNotInitialize pass straight through, and the WSResourcePayroll returned by the
    ''' inner call is handed back.
    ''' </summary>
    Public Function SetPropertiesByXML(sXML As String, bNotInitialize As Boolean) As BrareLia.ResourcePayroll.WSResourcePayroll Implements IResourcePayroll.SetPropertiesByXML
        Return _resourcePayroll.SetPropertiesByXML(sXML, bNotInitialize)
    End Function
End Class
End Namespace
