' Declares the WCF contract for skill competencies: add, update, list by skill id and fetch one.
' The category lists skills and skills list competencies, so a client steps category, then skill,
' then competency.
Imports System.ServiceModel

Namespace WCF

    <ServiceContract([Namespace]:="http://albezo.com/albezo/BrareLia/SkillCompetency")>
    Public Interface ISkillCompetency

        <OperationContract()> Function Add(ByVal mySkillCompetency As CysaLia.ApiSkillCompetency) As WSString

        <OperationContract()> Function Update(ByVal mySkillCompetency As CysaLia.ApiSkillCompetency) As WSInt32

        <OperationContract()> Function GetSkillCompetencies(ByVal sSkillId As String) As WSDataSet

        <OperationContract()> Function GetSkillCompetency(ByVal sSkillCompetencyId As String) As BrareLia.SkillCompetency.WSSkillCompetency

    End Interface

End Namespace
