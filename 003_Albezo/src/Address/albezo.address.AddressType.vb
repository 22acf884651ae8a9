Namespace Address
    ''' <summary>
    ''' Type of Address like AltAddress , Billing or Physical Address which are represented in the database 
    ''' </summary>
    Public Enum AddressType
        ''' <summary>
        ''' These are the values stored in the database, so keep them fixed.
        ''' </summary>
        Address1 = 0
        Address2 = 1
        Address3 = 2

    End Enum
End Namespace
