''' <summary>
''' Work codes of one engagement: read by engagement, saved, and the XML structure.
''' </summary>
Public Interface IApiEngWorkCode
	Function GetById(Optional ByVal sEngagementId As String = "") As Integer
	Function GetXMLStructure() As String
	Function Save() As Integer
End Interface
