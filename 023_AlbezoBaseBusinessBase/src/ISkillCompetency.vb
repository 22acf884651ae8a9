' Declares a skill competency contract with id, name, description, and skill and skill-category
' references.
#Region " Namespaces "

Imports System

#End Region

#Region " ISkillCompetency "

Public Interface ISkillCompetency
    Inherits IBusinessPropertyBase
    Property SkillCompetencyId() As String
    Property Name() As String
    Property Description() As String
    Property Skill() As Identity
    Property SkillCategory() As Identity
End Interface

#End Region
