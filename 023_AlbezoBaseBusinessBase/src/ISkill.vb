' Declares a skill record: its id, its category as an Identity reference, and its name and
' description as strings.
Imports System
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports System.ComponentModel
Imports Albezo.Licensing.UsageTracking

Public Interface ISkill
    Inherits IBusinessPropertyBase
    Property SkillId() As String
    Property SkillCategory() As Identity
    Property Name() As String
    Property Description() As String

End Interface
