Imports Albezo.CysaLia

Namespace WCF
    ''' <summary>
    ''' WCF facade for billing rate history, forwarding each call to one
    ''' BrareLia.EngBillingRateHistory. There is no Delete operation on this endpoint.
    ''' </summary>
    Public Class EngBillingRateHistory
        Implements IEngBillingRateHistory

        ''' <summary>
        ''' Created with the service object and used by every operation.
        ''' </summary>
        Private ReadOnly _engBillingRateHistory As New BrareLia.EngBillingRateHistory()


        ''' <summary>
        ''' Any id assigned by the business class is returned through sId.
        ''' </summary>
        Public Function Add(ByRef sId As String, oEngBillingRateHistory As ApiEngBillingRateHistory) As WSInt32 Implements IEngBillingRateHistory.Add
            Return _engBillingRateHistory.Add(sId, oEngBillingRateHistory)
        End Function

        Public Function Exists(sId As String) As WSBoolean Implements IEngBillingRateHistory.Exists
            Return _engBillingRateHistory.Exists(sId)
        End Function

        Public Function GetById(sId As String) As BrareLia.EngBillingRateHistory.WSEngBillingRateHistory Implements IEngBillingRateHistory.GetById
            Return _engBillingRateHistory.GetById(sId)
        End Function

        ''' <summary>
        ''' Lists history entries for a billing rate id, as a data set.
        ''' </summary>
        Public Function GetByBillingRateId(sBillingRateId As String) As WSDataSet Implements IEngBillingRateHistory.GetByBillingRateId
            Return _engBillingRateHistory.GetByBillingRateId(sBillingRateId)
        End Function

        ''' <summary>
        ''' Takes the whole ApiEngBillingRateHistory object and passes it on unchanged.
        ''' </summary>
        Public Function Update(oEngBillingRateHistory As ApiEngBillingRateHistory) As WSInt32 Implements IEngBillingRateHistory.Update
            Return _engBillingRateHistory.Update(oEngBillingRateHistory)
        End Function
    End Class
End Namespace
