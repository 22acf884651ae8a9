''' <summary>
''' The object signature used in the mapping collection within the Project object.
''' </summary>
Public Interface IListItem

    ''' <summary>
    ''' Tags the item as selected (used for enabled the item)
    ''' </summary>
    Property Selected() As Boolean

    ''' <summary>
    ''' The text for the LOV.
    ''' </summary>
    Property Text() As String

    ''' <summary>
    ''' The value for the LOV
    ''' </summary>
    Property Value() As String

End Interface
