''' <summary>
''' Automation contract of an engagement billing rate (ApiEngBillingRate); its members are those
''' of IEngBillingRate.
''' </summary>
Public Interface IApiEngBillingRate
End Interface
