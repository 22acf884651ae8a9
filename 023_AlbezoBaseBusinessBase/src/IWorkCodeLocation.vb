' Combines work code and work location references with their category and group.
#Region " Namespaces "


#End Region

#Region "IWorkCodeLocation"
Public Interface IWorkCodeLocation
	Property WorkCode As Identity
	Property WorkCodeCategory As Identity
	Property WorkLocation As Identity
	Property WorkLocationGroup As Identity
End Interface
#End Region
