''' <summary>
''' An object that carries its user-defined fields as an XML string.
''' </summary>
Public Interface IBusinessUDF
    Property sxmlUDF() As String

End Interface
