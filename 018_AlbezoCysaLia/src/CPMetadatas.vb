''' <summary>
''' The metadata of one entity's fields, keyed by field name (case-insensitive), as
''' ApiMetadata.getByEntity reads it from CPMetaData and Validate looks each field up.
''' </summary>
Friend Class CPMetadatas
    Inherits Dictionary(Of String, CPMetadata1)

    Public Sub New()
        MyBase.New(StringComparer.OrdinalIgnoreCase)
    End Sub

    Public Function Contains(ByVal field As String) As Boolean
        Return field IsNot Nothing AndAlso ContainsKey(field)
    End Function
End Class
