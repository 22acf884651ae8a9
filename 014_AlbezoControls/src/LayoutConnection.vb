''' <summary>
''' Holds the plain fields for one link between two layout items, plus a hashtable of extra custom
''' attributes.
''' </summary>
Public Class LayoutConnection
    Public ID As String
    Public FromID As String
    Public ToID As String
    Public Type As String
    Public Name As String
    Public Img As String
    Public BorderColor As String
    Public BorderWidth As Integer
    Public DialogURL As String
    Public customAttribute As New Hashtable(53)

End Class
