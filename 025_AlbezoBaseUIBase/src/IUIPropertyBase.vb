''' <summary>
''' Provides the interface to the mapping object for the property information.
''' </summary>
Public Interface IUIPropertyBase
    ''' <summary>
    ''' The item name
    ''' </summary>
    Property ItemName() As String

    ''' <summary>
    ''' The current caption for the mapping item.
    ''' </summary>
    Property Caption() As String

    ''' <summary>
    ''' The UI screen this item is mandatory.
    ''' </summary>
    Property Mandatory() As Boolean

    ''' <summary>
    ''' States whether the field is locked after data entry. Used to prevent users
    ''' from updating charge codes after transactions have been entered against
    ''' them.
    ''' </summary>
    Property LockedAfterEntry() As Boolean

    ''' <summary>
    ''' Whether duplicates are allowed.
    ''' </summary>
    Property DuplicateCheck() As CPDuplicateType

    ''' <summary>
    ''' The maximum value for a field... only applies for numeric types.
    ''' </summary>
    Property Maximum() As Decimal

    ''' <summary>
    ''' The minimum value for a field... only applies for numeric types.
    ''' </summary>
    Property Minimum() As Decimal

    ''' <summary>
    ''' The field format type.
    ''' </summary>
    Property FieldFormat() As CPFieldType

    ''' <summary>
    ''' Is it specified as hidden in the Mapping UI.  Note, this can be true yet the
    ''' field would be shown on page... this just specifies that the field is not
    ''' to be shown by default.
    ''' </summary>
    Property Hidden() As Boolean

    ''' <summary>
    ''' Has the item been defined as in use or not.
    ''' </summary>
    Property UnUsed() As Boolean

    ''' <summary>
    ''' Tells whether the object has changed since load.
    ''' </summary>
    Property Changed() As Boolean

End Interface
