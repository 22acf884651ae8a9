' Settings for a status-dot column: each colour pairs a threshold value, held as Object, with a
' CompareType comparison, plus the dot size and whether hover display is on.
Namespace CPTable.PlugInColumns
    Public Interface IStatusDot

#Region " Enums "

        Enum CompareType
            LessThan
            LessEqualThan
            LargeThan
            LargeEqualThan
            EqualThan
        End Enum

#End Region

#Region " Properties "

        Property RedValue() As Object
        Property RedFormular() As CompareType
        Property GreenValue() As Object
        Property GreenFormular() As CompareType
        Property YellowValue() As Object
        Property YellowFormular() As CompareType
        Property DotSize() As Integer
        Property DisplayHover() As Boolean

#End Region

    End Interface
End Namespace
