Namespace WCF

    Public Class OppProduct
        Implements IOppProduct

        Private ReadOnly _oppProduct As New Albezo.BrareLia.OppProduct

        Public Function GetList(sOpportunityId As String, iRetRows As Short) As WSDataSet Implements IOppProduct.GetList
            Return _oppProduct.GetList(sOpportunityId, iRetRows)
        End Function

        Public Function GetProducts(sSearchString As String) As WSDataSet Implements IOppProduct.GetProducts
            Return _oppProduct.GetProducts(sSearchString)
        End Function
    End Class

End Namespace
