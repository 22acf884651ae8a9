' Declares a contract exposing work code and work code category references.
#Region " Namespaces "


#End Region

#Region "IWorkCode"
Public Interface IWorkCode
	Property WorkCode() As Identity
	Property WorkCodeCategory() As Identity
End Interface
#End Region
