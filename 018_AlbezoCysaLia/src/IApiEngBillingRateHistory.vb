''' <summary>
''' Automation contract of an engagement billing rate history row (ApiEngBillingRateHistory).
''' </summary>
Public Interface IApiEngBillingRateHistory
End Interface
