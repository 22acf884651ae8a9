' Declares a contract exposing work location and work location group references.
#Region " Namespaces "


#End Region

#Region "IWorkLocation"
Public Interface IWorkLocation
	Property WorkLocation As Identity
	Property WorkLocationGroup As Identity
End Interface
#End Region
