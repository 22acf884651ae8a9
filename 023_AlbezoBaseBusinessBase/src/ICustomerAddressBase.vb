''' <summary>
''' Contract of one API object: the members its implementing class maps to it.
''' </summary>
Public Interface ICustomerAddressBase
    Property AddressLine() As String
    Property AddressLine2() As String
    Property AddressLine3() As String
    Property City() As String
    Property Country() As Identity
    Property PostalCode() As String
    Property StateProvince() As Identity

End Interface
