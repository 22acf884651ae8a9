' Lists address operations, numbered from zero: Load through Delete.
Namespace Address

    Public Enum AddressAction
        Load
        Create
        Edit
        Delete
    End Enum

End Namespace
