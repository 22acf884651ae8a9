Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase

Namespace WCF

    Public Class LookupIds
        Implements ILookupIds

        Private ReadOnly _lookupIds As New Albezo.BrareLia.LookupIds

        Public Function GetCodeByDescription(description As String, tableName As String) As WSString Implements ILookupIds.GetCodeByDescription
            Return _lookupIds.GetCodeByDescription(description, tableName)
        End Function

        Public Function GetCodeDetail(codeType As String) As WSDataSet Implements ILookupIds.GetCodeDetail
            Return _lookupIds.GetCodeDetail(codeType)
        End Function


        Public Function GetCountryCode() As WSDataSet Implements ILookupIds.GetCountryCode

            Return _lookupIds.GetCountryCode()

        End Function

        Public Function GetCurrencyCodes(currencyDescription As String) As WSDataSet Implements ILookupIds.GetCurrencyCodes
            Return _lookupIds.GetCurrencyCodes(currencyDescription)
        End Function


        Public Function GetProvincesByCountry(countryCode As String) As WSDataSet Implements ILookupIds.GetProvincesByCountry
            Return _lookupIds.GetProvincesByCountry(countryCode)
        End Function


        Public Function GetWorkLocationGroups() As WSDataSet Implements ILookupIds.GetWorkLocationGroups
            Return _lookupIds.GetWorkLocationGroups()
        End Function

        Public Function GetWorkLocationsByGroupName(workLocationGroupName As String) As WSDataSet Implements ILookupIds.GetWorkLocationsByGroupName
            Return _lookupIds.GetWorkLocationsByGroupName(workLocationGroupName)
        End Function


        Public Function GetWorkCodeCategories() As WSDataSet Implements ILookupIds.GetWorkCodeCategories

            Return _lookupIds.GetWorkCodeCategories()

        End Function

        Public Function GetWorkCodesByCategory(sWorkCodeCategoryId As String) As WSDataSet Implements ILookupIds.GetWorkCodesByCategory

            Return _lookupIds.GetWorkCodesByCategory(sWorkCodeCategoryId)

        End Function

        Public Function GetWorkLocationsByGroupId(sWorkLocationGroupId As String) As WSDataSet Implements ILookupIds.GetWorkLocationsByGroupId

            Return _lookupIds.GetWorkLocationsByGroupId(sWorkLocationGroupId)

        End Function

        Public Function GetBillingOffices(sBillingOfficeId As String) As WSDataSet Implements ILookupIds.GetBillingOffices

            Return _lookupIds.GetBillingOffices(sBillingOfficeId)

        End Function

        Public Function GetLookUpCodes(sTableName As String, sResourceGWkgpId As String, sResourceWkgpId As String) As WSDataSet Implements ILookupIds.GetLookUpCodes

            Return _lookupIds.GetLookUpCodes(sTableName, sResourceGWkgpId, sResourceWkgpId)

        End Function

        Public Function GetPayrollCycle() As WSDataSet Implements ILookupIds.GetPayrollCycle

            Return _lookupIds.GetPayrollCycle()

        End Function

        Public Function GetCertificationCycle() As WSDataSet Implements ILookupIds.GetCertificationCycle

            Return _lookupIds.GetCertificationCycle()

        End Function
        Public Function GetHelpDesks() As WSDataSet Implements ILookupIds.GetHelpDesks

            Return _lookupIds.GetHelpDesks()

        End Function
        Public Function GetTimeZones() As WSDataSet Implements ILookupIds.GetTimeZones

            Return _lookupIds.GetTimeZones()

        End Function

        Public Function GetGlobalWorkgroupIds(workgroupId As String) As WSDataSet Implements ILookupIds.GetGlobalWorkgroupIds
            Return _lookupIds.GetGlobalWorkgroupIds(workgroupId)
        End Function

        Public Function GetWorkgroupIdByName(workgroupName As String) As WSDataSet Implements ILookupIds.GetWorkgroupIdByName
            Return _lookupIds.GetWorkgroupIdByName(workgroupName)
        End Function


        Public Function GetFeatures(roleId As String) As WSDataSet Implements ILookupIds.GetFeatures

            Return _lookupIds.GetFeatures(roleId)

        End Function

        Public Function GetRoles() As WSDataSet Implements ILookupIds.GetRoles

            Return _lookupIds.GetRoles()

        End Function

        Public Function GetNameById(iEntity As CPEntity, sId As String) As WSIdentity Implements ILookupIds.GetNameById

            Return _lookupIds.GetNameById(iEntity, sId)

        End Function

        Public Function GetLookupFields(sTableName As String, sRetColumn1 As String, sRetColumn2 As String, sRetColumn3 As String, sFilter As String) As WSDataSet Implements ILookupIds.GetLookupFields

            Return _lookupIds.GetLookupFields(sTableName, sRetColumn1, sRetColumn2, sRetColumn3, sFilter)

        End Function

        Public Function GetUDF(entity As CPEntity, retOption As CPUDFReturnType, entityId As String, additionalId As String, actionResourceId As String) As WSString Implements ILookupIds.GetUDF


            Return _lookupIds.GetUDF(entity, retOption, entityId, additionalId, actionResourceId)

        End Function

        Public Function SaveUDF(sxmlUDF As String, needValidate As Boolean, bypassMetadata As CPMetadataCheck) As WSInt32 Implements ILookupIds.SaveUDF

            Return _lookupIds.SaveUDF(sxmlUDF, needValidate, bypassMetadata)

        End Function

        Public Function DeleteUDF(entity As CPEntity, entityId As String, actionResourceId As String) As WSInt32 Implements ILookupIds.DeleteUDF

            Return _lookupIds.DeleteUDF(entity, entityId, actionResourceId)

        End Function

        Public Function ValidateUDF(entity As CPEntity, sxmlUDF As String, entityId As String, additionalId As String, metadataCheck As CPMetadataCheck) As WSInt32 Implements ILookupIds.ValidateUDF

            Return _lookupIds.ValidateUDF(entity, sxmlUDF, entityId, additionalId, metadataCheck)

        End Function

        Public Function GetUDFCodeOptions(entity As CPEntity, codeName As String, filterFieldsXML As String, searchString As String, entityId As String, additionalId As String, actionResourceId As String) As WSString Implements ILookupIds.GetUDFCodeOptions


            Return _lookupIds.GetUDFCodeOptions(entity, codeName, filterFieldsXML, searchString, entityId, additionalId, actionResourceId)

        End Function

        Public Function GetUDFFilterFields(entity As CPEntity, codeName As String, additionalId As String, actionResourceId As String) As WSString Implements ILookupIds.GetUDFFilterFields

            Return _lookupIds.GetUDFFilterFields(entity, codeName, additionalId, actionResourceId)

        End Function

        Public Function GetIdByUDFText(iEntity As CPEntity, sUDFField As String, sUDFValue As String) As WSString Implements ILookupIds.GetIdByUDFText


            Return _lookupIds.GetIdByUDFText(iEntity, sUDFField, sUDFValue)


        End Function

    End Class


End Namespace
