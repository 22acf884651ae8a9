' Declares a skill category record with an id, a name and a description, all held as strings.
Imports System
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports System.ComponentModel
Imports Albezo.Licensing.UsageTracking

Public Interface ISkillCategory
    Inherits IBusinessPropertyBase
    Property SkillCategoryId() As String
    Property Name() As String
    Property Description() As String
End Interface
