''' <summary>
''' How a web user signed in. Callers only store and read the value, so it holds the one member an
''' unset login type has.
''' </summary>
Public Enum CPLoginType
    None = 0
End Enum
