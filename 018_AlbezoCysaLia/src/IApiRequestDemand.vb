''' <summary>
''' Demand rows of a request: the list, the rows of one request as XML, and the demand set of a code.
''' </summary>
Public Interface IApiRequestDemand
	Function GetList(Optional ByVal iRetRows As Short = -1) As System.Data.DataSet
	Function GetByRequestID(Optional ByVal sRequestId As String = "") As String
	Function getRDSetInfo(ByVal sCode As String) As System.Data.DataSet
End Interface
