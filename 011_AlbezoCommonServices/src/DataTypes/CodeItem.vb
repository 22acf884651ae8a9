Namespace DataTypes
''' <summary>
''' This class represents a code item.
''' </summary>
''' <remarks>
''' So far, this class is only for CPText. If it works for CPText, then we can use the code item for other 
''' CP Dynamic Field types.
''' </remarks>
Public Class CodeItem
    Implements IListItem

#Region "Private Class variables"

    ''' <summary>
    ''' New items start unselected; both constructors set Selected explicitly.
    ''' </summary>
    Private _Selected As Boolean

    Private _Text As String = String.Empty
    Private _Value As String = String.Empty
#End Region

#Region "Public Properties"

    Public Property Selected() As Boolean Implements IListItem.Selected
        Get
            Return _Selected
        End Get
        Set(ByVal Value As Boolean)
            _Selected = Value
        End Set
    End Property

    Public Property Text() As String Implements IListItem.Text
        Get
            Return _Text
        End Get
        Set(ByVal Value As String)
            _Text = Value
        End Set
    End Property

    Public Property Value() As String Implements IListItem.Value
        Get
            Return _Value
        End Get
        Set(ByVal Value As String)
            _Value = Value
        End Set
    End Property

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Leaves Text and Value as empty strings rather than Nothing, so callers can compare them
    ''' without a null check.
    ''' </summary>
    Public Sub New()
        _Text = String.Empty
        _Value = String.Empty
        _Text = String.Empty
        _Value = String.Empty
        _Selected = False
    End Sub

    ''' <summary>
    ''' Stores the arguments as given, so a Nothing text or value stays Nothing, unlike the
    ''' parameterless constructor.
    ''' </summary>
    Public Sub New(ByVal sText As String, ByVal sValue As String, ByVal bSelected As Boolean)
        _Text = sText
        _Value = sValue
        _Selected = bSelected
    End Sub
#End Region

End Class
End Namespace
