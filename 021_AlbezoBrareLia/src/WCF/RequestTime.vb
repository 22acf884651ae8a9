' Exposes request-time entries as a service by forwarding each method, arguments in order, to one
' BrareLia.RequestTime instance created in the constructor. The entries cover create, read, update
' and delete, listing by request, resource or period, submission and approval, and XML create and
' update. Results come back exactly as the inner object returns them; this class adds no checks or
' error handling.
Namespace WCF
Public Class RequestTime
  Implements IRequestTime
  ''' <summary>
  ''' ReadOnly and assigned only in the constructor, so every method uses this same inner object.
  ''' </summary>
  Private ReadOnly _requestTime As BrareLia.RequestTime

  Public Sub New()
    _requestTime = New BrareLia.RequestTime()
  End Sub

    ''' <summary>
    ''' sId is ByRef so that an id set by the inner Add can come back to the caller.
    ''' </summary>
    Public Function Add(ByRef sId As String, oRequestTime As CysaLia.ApiRequestTime) As WSInt32 Implements IRequestTime.Add
        Return _requestTime.Add(sId, oRequestTime)
    End Function

    Public Function Update(oRequestTime As CysaLia.ApiRequestTime) As WSInt32 Implements IRequestTime.Update
        Return _requestTime.Update(oRequestTime)
    End Function

    Public Function Delete(sId As String) As WSInt32 Implements IRequestTime.Delete
        Return _requestTime.Delete(sId)
    End Function

    Public Function Exists(sId As String) As WSBoolean Implements IRequestTime.Exists
        Return _requestTime.Exists(sId)
    End Function

    Public Function GetById(sId As String) As BrareLia.RequestTime.WSRequestTime Implements IRequestTime.GetById
        Return _requestTime.GetById(sId)
    End Function

    ''' <summary>
    ''' The start and end dates are forwarded as given; GetByRes and GetIdsWithinPeriod below do the
    ''' same.
    ''' </summary>
    Public Function GetByRequest(sRequestId As String, daStartDate As Date, daEndDate As Date) As WSDataSet Implements IRequestTime.GetByRequest
        Return _requestTime.GetByRequest(sRequestId, daStartDate, daEndDate)
    End Function

    Public Function GetByRes(sResourceId As String, daStartDate As Date, daEndDate As Date) As WSDataSet Implements IRequestTime.GetByRes
        Return _requestTime.GetByRes(sResourceId, daStartDate, daEndDate)
    End Function

    Public Function GetIdsWithinPeriod(daStartDate As Date, daEndDate As Date) As WSDataSet Implements IRequestTime.GetIdsWithinPeriod
        Return _requestTime.GetIdsWithinPeriod(daStartDate, daEndDate)
    End Function

    Public Function GetList(iRetRows As Short) As WSDataSet Implements IRequestTime.GetList
        Return _requestTime.GetList(iRetRows)
    End Function

    ''' <summary>
    ''' Submits for one resource over a date range; all three values pass straight through.
    ''' </summary>
    Public Function Submit(sResourceId As String, daStartDate As Date, daEndDate As Date) As WSInt32 Implements IRequestTime.Submit
        Return _requestTime.Submit(sResourceId, daStartDate, daEndDate)
    End Function

    ''' <summary>
    ''' bAction and sReason are forwarded untouched, so which bAction value approves is decided by
    ''' the inner call.
    ''' </summary>
    Public Function ApproveOrReject(sResourceId As String, sRequestId As String, daStartDate As Date, daEndDate As Date, bAction As Boolean, sReason As String) As WSInt32 Implements IRequestTime.ApproveOrReject
        Return _requestTime.ApproveOrReject(sResourceId, sRequestId, daStartDate, daEndDate, bAction, sReason)
    End Function

    Public Function GetByXML(sXML As String, sRequestTimeId As String) As WSString Implements IRequestTime.GetByXML
        Return _requestTime.GetByXML(sXML, sRequestTimeId)
    End Function

    Public Function GetXMLStructure() As WSString Implements IRequestTime.GetXMLStructure
        Return _requestTime.GetXMLStructure()
    End Function

    ''' <summary>
    ''' CreateByXML returns the id through ByRef sId. UpdateByXML below takes the XML first, then
    ''' the time id.
    ''' </summary>
    Public Function CreateByXML(sXML As String, ByRef sId As String) As WSInt32 Implements IRequestTime.CreateByXML
        Return _requestTime.CreateByXML(sXML, sId)
    End Function

    Public Function UpdateByXML(sXML As String, sTimeId As String) As WSInt32 Implements IRequestTime.UpdateByXML
        Return _requestTime.UpdateByXML(sXML, sTimeId)
    End Function

End Class
End Namespace
