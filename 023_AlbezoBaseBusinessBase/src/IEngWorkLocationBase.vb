' Declares the work-location settings an engagement object carries: the owning engagement, flags
' for all locations and real-time override, default group and location, and the location list held
' in one string.
Imports System
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports Albezo.Licensing.UsageTracking

Public Interface IEngWorkLocationBase
    Inherits IBusinessPropertyBase

    Property Engagement() As Identity
    Property AllLocations() As Boolean
    Property AllowRTLocOverride() As Boolean
    Property DefaultWorkLocationGroup() As Identity
    Property DefaultWorkLocation() As Identity
    Property sxmlWorkLocations() As String

    Property BypassMetadataCheck() As Albezo.Base.UIBase.CPMetadataCheck

End Interface
