Namespace WCF
    ''' <summary>
    ''' WCF facade for fixed fee items, delegating each call to one BrareLia.EngFixedFeeItem.
    ''' </summary>
    Public Class EngFixedFeeItem
        Implements IEngFixedFeeItem

        Private ReadOnly _engFixedFeeItem As New BrareLia.EngFixedFeeItem()


        Public Function GetById(sId As String) As BrareLia.EngFixedFeeItem.WSEngFixedFeeItem Implements IEngFixedFeeItem.GetById
            Return _engFixedFeeItem.GetById(sId)
        End Function


        ''' <summary>
        ''' The items of a parent fixed fee come back as a string rather than a data set.
        ''' </summary>
        Public Function GetByParentFixedFeeId(sFixedFeeId As String) As WSString Implements IEngFixedFeeItem.GetByParentFixedFeeId
            Return _engFixedFeeItem.GetByParentFixedFeeId(sFixedFeeId)
        End Function

        Public Function GetXMLStructure() As WSString Implements IEngFixedFeeItem.GetXMLStructure
            Return _engFixedFeeItem.GetXMLStructure()
        End Function

        ''' <summary>
        ''' All items arrive as a single XML string and are passed to the business class in one
        ''' call.
        ''' </summary>
        Public Function Save(sXmlFixedFeeItems As String) As WSInt32 Implements IEngFixedFeeItem.Save
            Return _engFixedFeeItem.Save(sXmlFixedFeeItems)
        End Function
    End Class
End Namespace
