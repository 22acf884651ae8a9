Namespace WCF

    Public Class Opportunity
        Implements IOpportunity

        Private ReadOnly _opportunity As New Albezo.BrareLia.Opportunity


        Public Function Add(ByRef sId As String, oOpportunity As CysaLia.ApiOpportunity) As WSInt32 Implements IOpportunity.Add

            Return _opportunity.Add(sId, oOpportunity)

        End Function

        Public Function CreateByXML(sXML As String, ByRef sId As String) As WSInt32 Implements IOpportunity.CreateByXML

            Return _opportunity.CreateByXML(sXML, sId)

        End Function

        Public Function Delete(sId As String) As WSInt32 Implements IOpportunity.Delete

            Return _opportunity.Delete(sId)

        End Function

        Public Function GetSalesReps(sCustomerId As String, sBillingOfficeId As String, sSearchString As String) As WSDataSet Implements IOpportunity.GetSalesReps

            Return _opportunity.GetSalesReps(sCustomerId, sBillingOfficeId, sSearchString)

        End Function

        Public Function GetRequests(sSearchString As String) As WSDataSet Implements IOpportunity.GetRequests

            Return _opportunity.GetRequests(sSearchString)

        End Function

        Public Function GetOpportunityTypes(sGlobalWorkgroupId As String, sWorkgroupId As String) As WSDataSet Implements IOpportunity.GetOpportunityTypes

            Return _opportunity.GetOpportunityTypes(sGlobalWorkgroupId, sWorkgroupId)

        End Function

        Public Function GetOppPriorities() As WSDataSet Implements IOpportunity.GetOppPriorities

            Return _opportunity.GetOppPriorities()

        End Function

        Public Function GetBillingOffices(sSalesRepId As String, sCurrencyId As String, sSearchString As String) As WSDataSet Implements IOpportunity.GetBillingOffices

            Return _opportunity.GetBillingOffices(sSalesRepId, sCurrencyId, sSearchString)

        End Function

        Public Function GetBillingTypes(sBillingOfficeId As String) As WSDataSet Implements IOpportunity.GetBillingTypes

            Return _opportunity.GetBillingTypes(sBillingOfficeId)

        End Function

        Public Function GetFPBillingOffices(sSearchString As String) As WSDataSet Implements IOpportunity.GetFPBillingOffices

            Return _opportunity.GetFPBillingOffices(sSearchString)

        End Function

        Public Function GetOpportunityStatus() As WSDataSet Implements IOpportunity.GetOpportunityStatus

            Return _opportunity.GetOpportunityStatus()

        End Function

        Public Function GetOpportunityCurrencies() As WSDataSet Implements IOpportunity.GetOpportunityCurrencies

            Return _opportunity.GetOpportunityCurrencies()

        End Function

        Public Function GetSources() As WSDataSet Implements IOpportunity.GetSources

            Return _opportunity.GetSources()

        End Function

        Public Function GetContacts(sCustomerId As String, sResourceId As String) As WSDataSet Implements IOpportunity.GetContacts

            Return _opportunity.GetContacts(sCustomerId, sResourceId)

        End Function

        Public Function GetSalesTeams(sResourceId As String) As WSDataSet Implements IOpportunity.GetSalesTeams

            Return _opportunity.GetSalesTeams(sResourceId)

        End Function

        Public Function GetCompetitors() As WSDataSet Implements IOpportunity.GetCompetitors

            Return _opportunity.GetCompetitors()

        End Function

        Public Function GetCostCenters(sSearchString As String) As WSDataSet Implements IOpportunity.GetCostCenters

            Return _opportunity.GetCostCenters(sSearchString)

        End Function

        Public Function GetOppProducts(sSearchString As String) As WSDataSet Implements IOpportunity.GetOppProducts

            Return _opportunity.GetOppProducts(sSearchString)

        End Function

        Public Function GetCustomers(sSearchString As String) As WSDataSet Implements IOpportunity.GetCustomers

            Return _opportunity.GetCustomers(sSearchString)

        End Function

        Public Sub SaveOppFixedFee(oOppFixedFee As CysaLia.ApiOppFixedFee, ByRef oOpportunity As CysaLia.ApiOpportunity) Implements IOpportunity.SaveOppFixedFee

            _opportunity.SaveOppFixedFee(oOppFixedFee, oOpportunity)

        End Sub

        Public Sub SaveOppExpense(oOppExpense As CysaLia.ApiOppExpense, ByRef oOpportunity As CysaLia.ApiOpportunity) Implements IOpportunity.SaveOppExpense

            _opportunity.SaveOppExpense(oOppExpense, oOpportunity)

        End Sub

        Public Sub SaveOppProduct(oOppProduct As CysaLia.ApiOppProduct, ByRef oOpportunity As CysaLia.ApiOpportunity) Implements IOpportunity.SaveOppProduct

            _opportunity.SaveOppProduct(oOppProduct, oOpportunity)

        End Sub

        Public Sub SaveOppService(oOppService As CysaLia.ApiOppService, ByRef oOpportunity As CysaLia.ApiOpportunity) Implements IOpportunity.SaveOppService

            _opportunity.SaveOppService(oOppService, oOpportunity)

        End Sub

        Public Function GetUDF(retOption As Base.UIBase.CPUDFReturnType, entityId As String, actionResourceId As String) As WSString Implements IOpportunity.GetUDF

            Return _opportunity.GetUDF(retOption, entityId, actionResourceId)

        End Function

        Public Function GetUDFCodeOptions(sOpportunityId As String, sCodeName As String, sSearchString As String) As WSString Implements IOpportunity.GetUDFCodeOptions

            Return _opportunity.GetUDFCodeOptions(sOpportunityId, sCodeName, sSearchString)

        End Function

        Public Function Update(oOpportunity As CysaLia.ApiOpportunity) As WSInt32 Implements IOpportunity.Update

            Return _opportunity.Update(oOpportunity)

        End Function

        Public Function UpdateByXML(sXML As String, sOpportunityId As String) As WSInt32 Implements IOpportunity.UpdateByXML

            Return _opportunity.UpdateByXML(sXML, sOpportunityId)

        End Function

        Public Function GetIdByUDFText(sUDFField As String, sUDFValue As String) As WSString Implements IOpportunity.GetIdByUDFText

            Return _opportunity.GetIdByUDFText(sUDFField, sUDFValue)

        End Function

        Public Function Exists(sOpportunityId As String) As WSBoolean Implements IOpportunity.Exists

            Return _opportunity.Exists(sOpportunityId)

        End Function

        Public Function GetById(sOpportunityId As String) As Albezo.BrareLia.Opportunity.WSOpportunity Implements IOpportunity.GetById

            Return _opportunity.GetById(sOpportunityId)

        End Function

        Public Function GetList(iRetRows As Short) As WSDataSet Implements IOpportunity.GetList

            Return _opportunity.GetList(iRetRows)

        End Function

        Public Function GetXMLStructure() As WSString Implements IOpportunity.GetXMLStructure

            Return _opportunity.GetXMLStructure()

        End Function

        Public Function GetByXML(sXML As String, sOpportunityId As String) As WSString Implements IOpportunity.GetByXML

            Return _opportunity.GetByXML(sXML, sOpportunityId)

        End Function

        ''' <summary>
        ''' Saves UDF Object
        ''' </summary>
        ''' <param name="sxmlUDF">XML UDF Object orientation</param>
        ''' <param name="needValidate">Validation Required (true|false) Defaults to True</param>
        ''' <returns>WSInt32 - Successful = 0, Error = - 1</returns>
        ''' <remarks></remarks>                 
        Public Function SaveUDF(sxmlUDF As String, needValidate As Boolean, bypassMetadata As Base.UIBase.CPMetadataCheck) As WSInt32 Implements IOpportunity.SaveUDF

            Return _opportunity.SaveUDF(sxmlUDF, needValidate, bypassMetadata)

        End Function

    End Class

End Namespace
