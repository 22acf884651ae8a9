' Publishes the expense service over WCF. Each operation hands its arguments to a single
' Albezo.BrareLia.Expense field and returns the WS* wrapper that comes back. Reads come in three
' kinds: single-record calls (Exists, GetById, GetByXML), list calls capped by a row count, and
' lookup calls that take parent ids plus a search string. Writes arrive either as typed ApiExpense
' objects or as XML. No argument is inspected or altered here, and no call here depends on an
' earlier one, so any ordering rules belong to the inner object.
Imports System.ServiceModel
Imports Albezo.CysaLia
Imports Albezo.Base.UIBase

Namespace WCF
''' <summary>
''' WCF endpoint for expenses. Every operation forwards unchanged to the matching member of one
''' Albezo.BrareLia.Expense object. Argument checks, logging and the error carried in each WS*
''' result therefore come from that object, not from this class.
''' </summary>
Public Class Expense
    Implements IExpense
    ''' <summary>
    ''' ReadOnly and created along with the service instance, so every call served by that instance
    ''' reaches the same inner object. Any state that object keeps is shared across those calls, and
    ''' how long it lives follows the WCF instancing mode chosen for the service.
    ''' </summary>
    Private ReadOnly _expense As New Albezo.BrareLia.Expense()
    ''' <summary>
    ''' sId is ByRef, so WCF carries it back in the reply; whatever value the inner Add leaves in it
    ''' reaches the client alongside the WSInt32 result.
    ''' </summary>
    Public Function Add(ByRef sId As String, oExpense As ApiExpense) As Albezo.BrareLia.WSInt32 Implements Albezo.BrareLia.WCF.IExpense.Add
        Return _expense.Add(sId, oExpense)
    End Function
    ''' <summary>
    ''' Follows the same ByRef pattern as Add: the XML goes in, and the id that the inner
    ''' CreateByXML sets comes back to the caller through sId.
    ''' </summary>
    Public Function CreateByXML(sXML As String, ByRef sId As String) As Albezo.BrareLia.WSInt32 Implements Albezo.BrareLia.WCF.IExpense.CreateByXML
        Return _expense.CreateByXML(sXML, sId)
    End Function
    ''' <summary>
    ''' Here the id is passed by value, unlike in CreateByXML, so it only selects the record and
    ''' nothing is written back to the client through it.
    ''' </summary>
    Public Function UpdateByXML(sXML As String, sExpenseId As String) As Albezo.BrareLia.WSInt32 Implements Albezo.BrareLia.WCF.IExpense.UpdateByXML
        Return _expense.UpdateByXML(sXML, sExpenseId)
    End Function
    Public Function Delete(sId As String) As Albezo.BrareLia.WSInt32 Implements Albezo.BrareLia.WCF.IExpense.Delete
        Return _expense.Delete(sId)
    End Function
    Public Function GetIdByUDFText(sUDFField As String, sUDFValue As String) As Albezo.BrareLia.WSString Implements Albezo.BrareLia.WCF.IExpense.GetIdByUDFText
        Return _expense.GetIdByUDFText(sUDFField, sUDFValue)
    End Function
    Public Function Exists(sId As String) As Albezo.BrareLia.WSBoolean Implements Albezo.BrareLia.WCF.IExpense.Exists
        Return _expense.Exists(sId)
    End Function
    Public Function GetById(sId As String) As Albezo.BrareLia.Expense.WSExpense Implements Albezo.BrareLia.WCF.IExpense.GetById
        Return _expense.GetById(sId)
    End Function
    ''' <summary>
    ''' iRetRows is a Short, so the largest row count a client can request is 32767; what zero or a
    ''' negative value means is decided by the inner GetList.
    ''' </summary>
    Public Function GetList(iRetRows As Short) As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IExpense.GetList
        Return _expense.GetList(iRetRows)
    End Function
    ''' <summary>
    ''' The row cap and all four ids are passed through in the same order. An empty id is handed on
    ''' as empty, and the inner GetExpenseList decides what it selects.
    ''' </summary>
    Public Function GetExpenseList(iRetRows As Short, sCustomerId As String, sEngagementId As String, sProjectId As String, sResourceId As String) As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IExpense.GetExpenseList
        Return _expense.GetExpenseList(iRetRows, sCustomerId, sEngagementId, sProjectId, sResourceId)
    End Function
    Public Function GetXMLStructure() As Albezo.BrareLia.WSString Implements Albezo.BrareLia.WCF.IExpense.GetXMLStructure
        ' Called without parentheses, which VB allows for a member with no parameters; it behaves
        ' the same as GetXMLStructure().
        Return _expense.GetXMLStructure
    End Function
    Public Function GetByXML(sXML As String, sExpenseId As String) As Albezo.BrareLia.WSString Implements Albezo.BrareLia.WCF.IExpense.GetByXML
        Return _expense.GetByXML(sXML, sExpenseId)
    End Function
    ''' <summary>
    ''' Takes no ByRef id, unlike Add, so any record id for the update must travel inside oExpense
    ''' itself.
    ''' </summary>
    Public Function Update(oExpense As ApiExpense) As Albezo.BrareLia.WSInt32 Implements Albezo.BrareLia.WCF.IExpense.Update
        Return _expense.Update(oExpense)
    End Function
    Public Function GetCategories(sSearchString As String) As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IExpense.GetCategories
        Return _expense.GetCategories(sSearchString)
    End Function
    ''' <summary>
    ''' From here through GetFixedFees, the lookup calls pair one or more parent ids with a search
    ''' string and return a WSDataSet. Both are forwarded untouched, so the inner object decides
    ''' what empty or partial search text matches.
    ''' </summary>
    Public Function GetTypes(sCategoryId As String, sSearchString As String) As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IExpense.GetTypes
        Return _expense.GetTypes(sCategoryId, sSearchString)
    End Function
    Public Function GetWorkLocationGroups(sProjectId As String, sSearchString As String) As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IExpense.GetWorkLocationGroups
        Return _expense.GetWorkLocationGroups(sProjectId, sSearchString)
    End Function
    Public Function GetWorkLocations(sProjectId As String, sWorkLocationGroupId As String, sSearchString As String) As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IExpense.GetWorkLocations
        Return _expense.GetWorkLocations(sProjectId, sWorkLocationGroupId, sSearchString)
    End Function
    Public Function GetWorkCodeCategories(sProjectId As String, sSearchString As String) As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IExpense.GetWorkCodeCategories
        Return _expense.GetWorkCodeCategories(sProjectId, sSearchString)
    End Function
    Public Function GetWorkCodes(sProjectId As String, sWorkCodeCategoryId As String, sSearchString As String) As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IExpense.GetWorkCodes
        Return _expense.GetWorkCodes(sProjectId, sWorkCodeCategoryId, sSearchString)
    End Function
    Public Function GetCustomers(sResourceId As String, sSearchString As String) As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IExpense.GetCustomers
        Return _expense.GetCustomers(sResourceId, sSearchString)
    End Function
    Public Function GetEngagements(sResourceId As String, sCustomerId As String, sSearchString As String) As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IExpense.GetEngagements
        Return _expense.GetEngagements(sResourceId, sCustomerId, sSearchString)
    End Function
    Public Function GetProjects(sResourceId As String, sEngagementId As String, sSearchString As String) As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IExpense.GetProjects
        Return _expense.GetProjects(sResourceId, sEngagementId, sSearchString)
    End Function
    Public Function GetAssociatedTasks(sResourceId As String, sProjectId As String, sSearchString As String) As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IExpense.GetAssociatedTasks
        Return _expense.GetAssociatedTasks(sResourceId, sProjectId, sSearchString)
    End Function
    Public Function GetFixedFees(sEngagementId As String) As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IExpense.GetFixedFees
        Return _expense.GetFixedFees(sEngagementId)
    End Function
    ''' <summary>
    ''' The no-argument calls from here through GetMetadataHiddenEntityFields are invoked without
    ''' parentheses, and each returns a WSDataSet built entirely by the inner object.
    ''' </summary>
    Public Function GetCurrency() As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IExpense.GetCurrency
        Return _expense.GetCurrency
    End Function
    Public Function GetAllEntityLists() As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IExpense.GetAllEntityLists
        Return _expense.GetAllEntityLists
    End Function
    Public Function GetAllWorkCategoriesAndWorkCodes() As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IExpense.GetAllWorkCategoriesAndWorkCodes
        Return _expense.GetAllWorkCategoriesAndWorkCodes
    End Function
    Public Function GetAllWorkLocGroupsAndWorkLocs() As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IExpense.GetAllWorkLocGroupsAndWorkLocs
        Return _expense.GetAllWorkLocGroupsAndWorkLocs
    End Function
    Public Function GetMetadataMandatoryEntityFields() As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IExpense.GetMetadataMandatoryEntityFields
        Return _expense.GetMetadataMandatoryEntityFields
    End Function
    Public Function GetMetadataHiddenEntityFields() As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IExpense.GetMetadataHiddenEntityFields
        Return _expense.GetMetadataHiddenEntityFields
    End Function
    ''' <summary>
    ''' retOption and bypassMetadata are enums from Albezo.Base.UIBase. Because they appear in the
    ''' operation signatures, clients must send values those enums can hold.
    ''' </summary>
    Public Function GetUDF(retOption As Albezo.Base.UIBase.CPUDFReturnType, entityId As String, actionResourceId As String) As Albezo.BrareLia.WSString Implements Albezo.BrareLia.WCF.IExpense.GetUDF
        Return _expense.GetUDF(retOption, entityId, actionResourceId)
    End Function
    Public Function GetUDFCodeOptions(codeName As String, searchString As String) As Albezo.BrareLia.WSString Implements Albezo.BrareLia.WCF.IExpense.GetUDFCodeOptions
        Return _expense.GetUDFCodeOptions(codeName, searchString)
    End Function
    ''' <summary>
    ''' sxmlUDF is passed on as raw text, and both flags go through unchanged. Whether validation or
    ''' the metadata check runs is decided by the inner SaveUDF.
    ''' </summary>
    Public Function SaveUDF(sxmlUDF As String, needValidate As Boolean, bypassMetadata As Albezo.Base.UIBase.CPMetadataCheck) As Albezo.BrareLia.WSInt32 Implements Albezo.BrareLia.WCF.IExpense.SaveUDF
        Return _expense.SaveUDF(sxmlUDF, needValidate, bypassMetadata)
    End Function
    ''' <summary>
    ''' sErrorXml is ByRef, so any error XML the inner call writes into it returns to the client in
    ''' the WCF reply, together with the WSInt32.
    ''' </summary>
    Public Function PopulateCreditCardTable(CreditCardTransactions As String, ByRef sErrorXml As String) As Albezo.BrareLia.WSInt32 Implements Albezo.BrareLia.WCF.IExpense.PopulateCreditCardTable
        Return _expense.PopulateCreditCardTable(CreditCardTransactions, sErrorXml)
    End Function
End Class
End Namespace
