Namespace DataTypes
''' <summary>
''' Wraps one form field with its position (group, container and index) and the field object itself
''' in Item.
''' </summary>
Public Class CPFieldItem
    Implements ICPFieldItem


#Region "Public Properties"

    Private _Enabled As Boolean

    Public Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' The field group Id in which the field resides
    ''' </summary>
    ''' <remarks>     
    ''' This field will be delimited by curly braces
    ''' </remarks>
    Private _GroupId As String = String.Empty
    ''' <summary>
    ''' The setter stores the string as given and neither adds nor checks the braces.
    ''' </summary>
    Public Property GroupId() As String
        Get
            Return _GroupId
        End Get
        Set(ByVal Value As String)
            _GroupId = Value
        End Set
    End Property

    ''' <summary>
    ''' The Name of the field group in which the field resides
    ''' </summary>
    Private _GroupName As String = String.Empty
    Public Property GroupName() As String
        Get
            Return _GroupName
        End Get
        Set(ByVal Value As String)
            _GroupName = Value
        End Set
    End Property

    ''' <summary>
    ''' The numeric Index of the group in which the field resides
    ''' </summary>
    Private _GroupIndex As Integer
    Public Property GroupIndex() As Integer
        Get
            Return _GroupIndex
        End Get
        Set(ByVal Value As Integer)
            _GroupIndex = Value
        End Set
    End Property

    ''' <summary>
    ''' The Id of the container in which the field resides
    ''' </summary>
    ''' <remarks>     
    ''' This field will be delimited by curly braces
    ''' </remarks>
    Private _ContainerId As String = String.Empty
    Public Property ContainerId() As String
        Get
            Return _ContainerId
        End Get
        Set(ByVal Value As String)
            _ContainerId = Value
        End Set
    End Property

    ''' <summary>
    ''' The CtrlId of the container in which the field resides
    ''' </summary>
    ''' <remarks>     
    ''' This field will be delimited by curly braces
    ''' </remarks>
    Private _ContCtrlId As String = String.Empty
    ''' <summary>
    ''' The public name ContainerCtrlId differs from the backing field _ContCtrlId, so search for
    ''' both when renaming.
    ''' </summary>
    Public Property ContainerCtrlId() As String
        Get
            Return _ContCtrlId
        End Get
        Set(ByVal Value As String)
            _ContCtrlId = Value
        End Set
    End Property

    ''' <summary>
    ''' The numeric Index of the field item
    ''' </summary>
    Private _Index As Integer
    ''' <summary>
    ''' Index, Item, FieldId, FieldName and FieldFormat come from ICPFieldItem. The group, container
    ''' and DBValued properties exist only on this class.
    ''' </summary>
    Public Property Index() As Integer Implements ICPFieldItem.Index
        Get
            Return _Index
        End Get
        Set(ByVal Value As Integer)
            _Index = Value
        End Set
    End Property

    ''' <summary>
    ''' The object of the field item, this could be a CPText, CPCode, etc
    ''' </summary>
    Private _Item As Object
    ''' <summary>
    ''' Typed as Object, so callers must cast to CPText, CPCode or another type before use. Nothing
    ''' here checks that it agrees with FieldFormat.
    ''' </summary>
    Public Property Item() As Object Implements ICPFieldItem.Item
        Get
            Return _Item
        End Get
        Set(ByVal Value As Object)
            _Item = Value
        End Set
    End Property

    ''' <summary>
    ''' The Id of the field
    ''' </summary>
    ''' <remarks>     
    ''' This field will be delimited by curly braces
    ''' </remarks>
    Private _FieldId As String = String.Empty
    Public Property FieldId() As String Implements ICPFieldItem.FieldId
        Get
            Return _FieldId
        End Get
        Set(ByVal Value As String)
            _FieldId = Value
        End Set
    End Property

    ''' <summary>
    ''' The name of the form field
    ''' </summary>
    Private _FieldName As String = String.Empty
    Public Property FieldName() As String Implements ICPFieldItem.FieldName
        Get
            Return _FieldName
        End Get
        Set(ByVal Value As String)
            _FieldName = Value
        End Set
    End Property

    ''' <summary>
    ''' The data type of the field
    ''' </summary>
    Private _FieldFormat As Enumerations.CPFieldType = Enumerations.CPFieldType.UnKnown
    ''' <summary>
    ''' Starts as UnKnown until a caller sets it.
    ''' </summary>
    Public Property FieldFormat() As Enumerations.CPFieldType Implements ICPFieldItem.FieldFormat
        Get
            Return _FieldFormat
        End Get
        Set(ByVal Value As Enumerations.CPFieldType)
            _FieldFormat = Value
        End Set
    End Property

    ''' <summary>
    ''' Is the field DBValued
    ''' </summary>
    Private _DBValued As Boolean
    ''' <summary>
    ''' Separate from any DBValued on the object in Item, and this class does not keep the two in
    ''' step.
    ''' </summary>
    Public Property DBValued() As Boolean
        Get
            Return _DBValued
        End Get
        Set(ByVal value As Boolean)
            _DBValued = value
        End Set
    End Property

#End Region

End Class
End Namespace
