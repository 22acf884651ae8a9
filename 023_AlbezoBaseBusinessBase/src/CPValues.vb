''' <summary>
''' Fixed values the API checks input against.
''' </summary>
Public NotInheritable Class CPValues

    ''' <summary>
    ''' Highest billing or cost rate (and lowest negative discount) a rate may hold.
    ''' </summary>
    Public Const CP_MAX_RATE As Decimal = 99999999.99D

    ''' <summary>
    ''' The empty GUID in the braced form Identity stores ids in.
    ''' </summary>
    Public Const EMPTY_GUID As String = "{00000000-0000-0000-0000-000000000000}"

    Private Sub New()
    End Sub

End Class
