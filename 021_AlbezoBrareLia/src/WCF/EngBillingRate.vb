Imports Albezo.CysaLia

Namespace WCF
    ''' <summary>
    ''' WCF endpoint for engagement billing rates. Each operation forwards its arguments, untouched,
    ''' to the single BrareLia.EngBillingRate held below and returns its result.
    ''' </summary>
    Public Class EngBillingRate
        Implements IEngBillingRate

        ''' <summary>
        ''' Shared by all operations on this service object.
        ''' </summary>
        Private ReadOnly _engBillingRate As New BrareLia.EngBillingRate()


        ''' <summary>
        ''' The ByRef sId carries back any id the business class sets for the new rate.
        ''' </summary>
        Public Function Add(ByRef sId As String, oEngBillingRate As ApiEngBillingRate) As WSInt32 Implements IEngBillingRate.Add
            Return _engBillingRate.Add(sId, oEngBillingRate)
        End Function


        Public Function Delete(sId As String) As WSInt32 Implements IEngBillingRate.Delete
            Return _engBillingRate.Delete(sId)
        End Function

        Public Function Exists(sId As String) As WSBoolean Implements IEngBillingRate.Exists
            Return _engBillingRate.Exists(sId)
        End Function


        Public Function GetById(sId As String) As BrareLia.EngBillingRate.WSEngBillingRate Implements IEngBillingRate.GetById
            Return _engBillingRate.GetById(sId)
        End Function

        ''' <summary>
        ''' Billing roles are looked up by billing office id, which is forwarded as given.
        ''' </summary>
        Public Function GetBillingRoles(sBillingOfficeId As String) As WSDataSet Implements IEngBillingRate.GetBillingRoles
            Return _engBillingRate.GetBillingRoles(sBillingOfficeId)
        End Function

        ''' <summary>
        ''' Returns every rate the business class finds for the engagement, as a data set.
        ''' </summary>
        Public Function GetByEngagementId(sEngagementId As String) As WSDataSet Implements IEngBillingRate.GetByEngagementId
            Return _engBillingRate.GetByEngagementId(sEngagementId)
        End Function

        ''' <summary>
        ''' Reads engagement-level data as a data set. UpdateEngagementInfo below writes it from a
        ''' whole ApiEngBillingRate.
        ''' </summary>
        Public Function GetEngagementInfo(sEngagementId As String) As WSDataSet Implements IEngBillingRate.GetEngagementInfo
            Return _engBillingRate.GetEngagementInfo(sEngagementId)
        End Function

        Public Function UpdateEngagementInfo(oEngBillingRate As ApiEngBillingRate) As WSInt32 Implements IEngBillingRate.UpdateEngagementInfo
            Return _engBillingRate.UpdateEngagementInfo(oEngBillingRate)
        End Function
    End Class
End Namespace
