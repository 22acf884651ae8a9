Namespace WCF
    Public Class OppFixedFee
        Implements IOppFixedFee

        Private ReadOnly _oppFixedFee As New Albezo.BrareLia.OppFixedFee


        Public Function GetList(sOpportunityId As String, iRetRows As Short) As WSDataSet Implements IOppFixedFee.GetList
            Return _oppFixedFee.GetList(sOpportunityId, iRetRows)
        End Function
    End Class
End Namespace
