Imports Albezo.CysaLia

Namespace WCF
    ''' <summary>
    ''' WCF endpoint for engagement fixed fees. Each operation forwards its arguments to one
    ''' BrareLia.EngFixedFee and returns its result unchanged.
    ''' </summary>
    Public Class EngFixedFee
        Implements IEngFixedFee

        ''' <summary>
        ''' Shared across all operations on this service object.
        ''' </summary>
        Private ReadOnly _engFixedFee As New BrareLia.EngFixedFee()


        ''' <summary>
        ''' The ByRef sId returns any id the business class assigns to the new fee.
        ''' </summary>
        Public Function Add(ByRef sId As String, oEngFixedFee As ApiEngFixedFee) As WSInt32 Implements IEngFixedFee.Add
            Return _engFixedFee.Add(sId, oEngFixedFee)
        End Function

        Public Function Update(oEngFixedFee As ApiEngFixedFee) As WSInt32 Implements IEngFixedFee.Update
            Return _engFixedFee.Update(oEngFixedFee)
        End Function

        Public Function Delete(sId As String) As WSInt32 Implements IEngFixedFee.Delete
            Return _engFixedFee.Delete(sId)
        End Function

        Public Function Exists(sId As String) As WSBoolean Implements IEngFixedFee.Exists
            Return _engFixedFee.Exists(sId)
        End Function

        Public Function GetById(sId As String) As BrareLia.EngFixedFee.WSEngFixedFee Implements IEngFixedFee.GetById
            Return _engFixedFee.GetById(sId)
        End Function

        ''' <summary>
        ''' iRetRows is a Short, so it cannot exceed 32767, and it is forwarded as given.
        ''' </summary>
        Public Function GetList(iRetRows As Short) As WSDataSet Implements IEngFixedFee.GetList
            Return _engFixedFee.GetList(iRetRows)
        End Function

        ''' <summary>
        ''' Returns the fixed fees for one engagement, as a data set.
        ''' </summary>
        Public Function GetByEngagementId(sEngagementId As String) As WSDataSet Implements IEngFixedFee.GetByEngagementId
            Return _engFixedFee.GetByEngagementId(sEngagementId)
        End Function
    End Class
End Namespace
