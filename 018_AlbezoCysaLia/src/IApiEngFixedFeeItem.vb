''' <summary>
''' Fixed fee schedule items of an engagement: read by item, by engagement or by parent fixed fee,
''' and saved from an XML document.
''' </summary>
Public Interface IApiEngFixedFeeItem
	Function GetById(Optional ByVal sId As String = "") As Integer
	Function GetByEngagementId(ByVal sEngagementId As String) As System.Data.DataSet
	Function GetByParentFixedFeeId(ByVal sFixedFeeId As String) As String
	Function GetXMLStructure() As String
	Function Save(ByVal sXmlFixedFeeItems As String) As Integer
End Interface
