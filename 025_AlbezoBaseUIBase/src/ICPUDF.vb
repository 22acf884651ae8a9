''' <summary>
''' The user-defined fields of one record: the entity and record they belong to, the fields, and
''' reading, validating and writing them as XML.
''' </summary>
Public Interface ICPUDF

    ReadOnly Property mVersion() As String
    Property Entity() As Byte
    Property EntityId() As String
    Property AdditionalId() As String
    Property ResourceId() As String
    Property Fields() As CPFields
    Property MetadataCheck() As CPMetadataCheck
    Property sxmlUDF() As String

    Function GetUDF(Optional ByVal retOption As CPUDFReturnType = 0) As String
    Function GetFilterFields(ByVal codeName As String) As String
    Function GetCodeOptions(ByVal codeName As String, Optional ByVal filterFieldsXML As String = "", Optional ByVal searchString As String = "", Optional ByVal udfXML As String = "") As String
    Function Validate() As Integer
    Function GetFromXML(ByVal xmlUDF As String) As Integer

End Interface
