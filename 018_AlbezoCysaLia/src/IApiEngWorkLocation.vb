''' <summary>
''' Automation contract of an engagement's work locations (ApiEngWorkLocation).
''' </summary>
Public Interface IApiEngWorkLocation
End Interface
