Imports System.ServiceModel

Namespace WCF

    Public Class OppService
        Implements IOppService

        Private ReadOnly _oppService As New Albezo.BrareLia.OppService

        Public Function GetList(sOpportunityId As String, iRetRows As Short) As WSDataSet Implements IOppService.GetList
            Return _oppService.GetList(sOpportunityId, iRetRows)
        End Function

        Public Function GetFixedFeeList(sOpportunityId As String) As WSDataSet Implements IOppService.GetFixedFeeList
            Return _oppService.GetFixedFeeList(sOpportunityId)
        End Function

        Public Function GetBillingOfficeList(sSaleRepId As String, searchCriteria As String) As WSDataSet Implements IOppService.GetBillingOfficeList
            Return _oppService.GetBillingOfficeList(sSaleRepId, searchCriteria)
        End Function

        Public Function GetResourceList(searchCriteria As String) As WSDataSet Implements IOppService.GetResourceList
            Return _oppService.GetResourceList(searchCriteria)
        End Function

        Public Function GetBillingRoleList(billingOfficeId As String) As WSDataSet Implements IOppService.GetBillingRoleList
            Return _oppService.GetBillingRoleList(billingOfficeId)
        End Function

        Public Function GetCurrencyByBillingRoleList(billingRoleId As String, effectivedate As Date) As WSDataSet Implements IOppService.GetCurrencyByBillingRoleList
            Return _oppService.GetCurrencyByBillingRoleList(billingRoleId, effectivedate)
        End Function
    End Class

End Namespace
