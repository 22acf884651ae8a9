Imports Albezo.CysaLia

Namespace WCF
    ''' <summary>
    ''' WCF facade for engagement revenue recognition, forwarding each call to one
    ''' BrareLia.EngRevRec.
    ''' </summary>
    Public Class EngRevRec
        Implements IEngRevRec

        Private ReadOnly _engRevRec As New BrareLia.EngRevRec()


        Public Function GetById(sId As String) As BrareLia.EngRevRec.WSEngRevRec Implements IEngRevRec.GetById
            Return _engRevRec.GetById(sId)
        End Function

        ''' <summary>
        ''' Returns a single decimal amount for the engagement rather than a data set.
        ''' </summary>
        Public Function GetDeliverableAmount(sEngagementId As String) As WSDecimal Implements IEngRevRec.GetDeliverableAmount
            Return _engRevRec.GetDeliverableAmount(sEngagementId)
        End Function

        ''' <summary>
        ''' The whole ApiEngRevRec object is passed on unchanged.
        ''' </summary>
        Public Function Update(oEngRevRec As ApiEngRevRec) As WSInt32 Implements IEngRevRec.Update
            Return _engRevRec.Update(oEngRevRec)
        End Function
    End Class
End Namespace
