' Holds one product's price in one currency, as a COM-visible data object with four plain
' read/write properties backed by private fields. After deserialization, a hook replaces Nothing
' in ProdCurId or CurCode with an empty string, so callers reading them never get Nothing.
Option Strict Off

Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports Albezo.BusinessServices

''' <summary>
''' AutoDual exposes both late-bound and early-bound interfaces to COM clients, and the Guid
''' attribute fixes the class identity to ClassId.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
<Runtime.InteropServices.Guid(ApiProductCurrency.ClassId)>
Public Class ApiProductCurrency
    Inherits APIBase

    Friend Const ClassId As String = "C7CC7BAB-54A5-4322-8F87-52285A50DF14"

    'local variable(s) to hold property value(s)
    Private msProdCurId As String 'local copy
    Private msCurCode As String 'local copy
    Private mcurPrice As Decimal 'local copy
    Private mbDeleted As Boolean 'local copy

    Friend mExist As Boolean

    Public Property ProdCurId() As String
        Get
            Return msProdCurId
        End Get
        Set(ByVal vData As String)
            msProdCurId = vData
        End Set
    End Property

    Public Property CurCode() As String
        Get
            Return msCurCode
        End Get
        Set(ByVal vData As String)
            msCurCode = vData
        End Set
    End Property

    Public Property Price() As Decimal
        Get
            Return mcurPrice
        End Get
        Set(ByVal vData As Decimal)
            mcurPrice = vData
        End Set
    End Property

    Public Property [Deleted]() As Boolean
        Get
            Return mbDeleted
        End Get
        Set(ByVal vData As Boolean)
            mbDeleted = vData
        End Set
    End Property

#Region " NotNull Handling "

    ''' <summary>
    ''' Runs after the serializer has filled the fields; Price and Deleted are value types, so only
    ''' the two strings need a default.
    ''' </summary>
    <OnDeserialized()>
    Private Sub OnDeserialized(ByVal context As StreamingContext)
        If ProdCurId Is Nothing Then ProdCurId = String.Empty
        If CurCode Is Nothing Then CurCode = String.Empty
    End Sub

#End Region

End Class
