Namespace DataTypes
''' <summary>
''' List of code items
''' </summary>
''' <remarks>
'''     Defines a specific type of list that contains CodeItems objects
''' </remarks>
Public Class CodeItems
    Inherits List(Of CodeItem)

    ''' <remarks>
    '''     Initializes an object of the CodeItems class
    ''' </remarks>
    Public Sub New()
        ' A plain list of CodeItem that keeps the order of addition and accepts duplicates.
        MyBase.New()
    End Sub

End Class
End Namespace
