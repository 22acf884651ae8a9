''' <summary>
''' Caption and description of an API property, as the split-billing override classes tag their
''' properties: <c>&lt;Description("caption", "description")&gt;</c>.
''' </summary>
<AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False)>
Public NotInheritable Class DescriptionAttribute
    Inherits Attribute

    Private ReadOnly _Caption As String
    Private ReadOnly _Description As String

    Public Sub New(ByVal caption As String, ByVal description As String)
        _Caption = caption
        _Description = description
    End Sub

    Public ReadOnly Property Caption() As String
        Get
            Return _Caption
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return _Description
        End Get
    End Property
End Class
