' Declares the basic fields of a function record: its id, its name and its description, all held
' as strings.
Imports System
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports System.ComponentModel
Imports Albezo.Licensing.UsageTracking

Public Interface IFunctions
    Inherits IBusinessPropertyBase

    Property FunctionId() As String
    Property Name() As String
    Property Description() As String

End Interface
