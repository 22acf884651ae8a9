''' <summary>
''' Declares getting and setting decimal properties by name, passed as strings, with integer
''' results.
''' </summary>
<System.Runtime.InteropServices.GuidAttribute("3EFE43AF-8899-49BD-8BB0-498BA11710A2")> _
Public Interface IAPIBase

	Function GetDecimalProperty(ByVal propertyName As String) As String
	Function SetDecimalProperty(ByVal propertyName As String, ByVal value As String) As Integer

End Interface
