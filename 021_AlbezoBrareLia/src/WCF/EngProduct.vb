Imports Albezo.CysaLia

Namespace WCF
    ''' <summary>
    ''' WCF endpoint for engagement products. Every operation hands its arguments to the single
    ''' BrareLia.EngProduct below and returns that result without changes.
    ''' </summary>
    Public Class EngProduct
        Implements IEngProduct

        ''' <summary>
        ''' Created with the service object and reused by all operations.
        ''' </summary>
        Private ReadOnly _engProduct As New BrareLia.EngProduct()


        ''' <summary>
        ''' Any id the business class sets for the new product comes back through the ByRef sId.
        ''' </summary>
        Public Function Add(ByRef sId As String, oEngProduct As ApiEngProduct) As WSInt32 Implements IEngProduct.Add
            Return _engProduct.Add(sId, oEngProduct)
        End Function

        Public Function Update(oEngProduct As ApiEngProduct) As WSInt32 Implements IEngProduct.Update
            Return _engProduct.Update(oEngProduct)
        End Function

        Public Function Delete(sId As String) As WSInt32 Implements IEngProduct.Delete
            Return _engProduct.Delete(sId)
        End Function

        Public Function Exists(sId As String) As WSBoolean Implements IEngProduct.Exists
            Return _engProduct.Exists(sId)
        End Function

        Public Function GetById(sId As String) As BrareLia.EngProduct.WSEngProduct Implements IEngProduct.GetById
            Return _engProduct.GetById(sId)
        End Function

        ''' <summary>
        ''' iRetRows is a Short, limiting the value to 32767 or less; it is forwarded untouched.
        ''' </summary>
        Public Function GetList(iRetRows As Short) As WSDataSet Implements IEngProduct.GetList
            Return _engProduct.GetList(iRetRows)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngProduct.GetProducts()'
        ''' <summary>
        ''' Takes no arguments; the product list comes entirely from the business class.
        ''' </summary>
        Public Function GetProducts() As WSDataSet Implements IEngProduct.GetProducts
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngProduct.GetProducts()'
            Return _engProduct.GetProducts()
        End Function

        ''' <summary>
        ''' The price lookup takes both the product id and a currency, forwarded as given.
        ''' </summary>
        Public Function GetProductPrice(sProductId As String, sCurrency As String) As WSDataSet Implements IEngProduct.GetProductPrice
            Return _engProduct.GetProductPrice(sProductId, sCurrency)
        End Function

        ''' <summary>
        ''' Lists projects for an engagement id.
        ''' </summary>
        Public Function GetProjects(sEngagementId As String) As WSDataSet Implements IEngProduct.GetProjects
            Return _engProduct.GetProjects(sEngagementId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngProduct.GetByEngagementId(String)'
        ''' <summary>
        ''' Returns the engagement's products as a data set.
        ''' </summary>
        Public Function GetByEngagementId(sEngagementId As String) As WSDataSet Implements IEngProduct.GetByEngagementId
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngProduct.GetByEngagementId(String)'
            Return _engProduct.GetByEngagementId(sEngagementId)
        End Function
    End Class
End Namespace
