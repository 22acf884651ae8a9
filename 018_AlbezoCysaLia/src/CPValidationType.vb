''' <summary>
''' How far validateMe checks an API object before it is saved: nothing beyond the basic values,
''' also the required ids and the metadata rules, or all of that and the user-defined fields. The
''' levels are ordered: a level includes the checks of the levels below it.
''' </summary>
Public Enum CPValidationType As Byte
    None = 0
    Metadata = 1
    All = 2
End Enum
