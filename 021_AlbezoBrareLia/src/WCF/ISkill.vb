' Declares the WCF contract for skills: add, update, list by skill category id and fetch one. Add
' returns a WSString and has no ByRef id, unlike the Add operations in the request and resource
' contracts.
Imports System.ServiceModel

Namespace WCF

    <ServiceContract([Namespace]:="http://albezo.com/albezo/BrareLia/Skill")>
    Public Interface ISkill

        <OperationContract()> Function Add(ByVal mySkill As CysaLia.ApiSkill) As WSString

        <OperationContract()> Function Update(ByVal mySkill As CysaLia.ApiSkill) As WSInt32

        <OperationContract()> Function GetSkills(ByVal sSkillCategoryId As String) As WSDataSet

        <OperationContract()> Function GetSkill(ByVal sSkillId As String) As BrareLia.Skill.WSSkill

    End Interface

End Namespace
