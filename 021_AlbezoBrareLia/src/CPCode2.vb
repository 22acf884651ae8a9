Imports System.Collections.Generic

''' <summary>
''' A code (pick-list) field as the WCF services return it (WSCodes2): name, caption, mandatory flag
''' and its options as a plain list of CodeItem.
''' </summary>
Public Class CPCode2
    Public Property ItemName As String = String.Empty
    Public Property Caption As String = String.Empty
    Public Property Mandatory As Boolean
    Public Property CodeItems As New List(Of CodeItem)
End Class
