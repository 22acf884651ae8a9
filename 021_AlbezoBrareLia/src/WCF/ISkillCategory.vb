' Declares the WCF contract for skill categories: add, update, list all and fetch one. The list
' takes no filter, and Add returns a WSString instead of setting a ByRef id.
Imports System.ServiceModel

Namespace WCF

    <ServiceContract([Namespace]:="http://albezo.com/albezo/BrareLia/SkillCategory")>
    Public Interface ISkillCategory

        <OperationContract()> Function Add(ByVal mySkillCategory As CysaLia.ApiSkillCategory) As WSString

        <OperationContract()> Function Update(ByVal mySkillCategory As CysaLia.ApiSkillCategory) As WSInt32

        <OperationContract()> Function GetSkillCategories() As WSDataSet

        <OperationContract()> Function GetSkillCategory(ByVal sSkillCategoryId As String) As BrareLia.SkillCategory.WSSkillCategory

    End Interface

End Namespace
