''' <summary>
''' One entry of an API object's property bag (CPVariable): the value with its data type, the
''' metadata column and XML tag it maps to, and whether a value was assigned. A class, so a change
''' to an entry read from the bag reaches the bag.
''' </summary>
Public Class CPStructure
    Public cpAlias As String
    Public cpDataType As DbType
    Public cpValue As Object
    Public cpMetadataColumn As String
    Public cpXMLTag As String
    Public ValueAssigned As Boolean
    Public IgnoreMetadataCheck As Boolean
End Class
