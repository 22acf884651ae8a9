' Declares a link record joining a function to a skill and a skill competency, each held as an
' Identity reference.
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports Albezo.Licensing.UsageTracking

Public Interface IFunctionSkill
    Inherits IBusinessPropertyBase

    Property Functions() As Identity
    Property Skill() As Identity
    Property SkillCompetency() As Identity

End Interface
