' Declares the work-code settings an engagement object carries: the engagement it belongs to,
' flags for all codes and real-time override, default category and code, and the code list held in
' one string.
Imports System
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports Albezo.Licensing.UsageTracking

Public Interface IEngWorkCodeBase
    Inherits IBusinessPropertyBase

    Property Engagement() As Identity
    Property AllWorkCodes() As Boolean
    Property AllowRTCodeOverride() As Boolean
    Property DefaultWorkCodeCategory() As Identity
    Property DefaultWorkCode() As Identity
    Property sxmlWorkCodes() As String

    Property BypassMetadataCheck() As Albezo.Base.UIBase.CPMetadataCheck

End Interface
