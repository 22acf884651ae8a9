' Records one resource as a member of a product's team, with a deleted flag, as a COM-visible data
' object. New sets Deleted to False, and deserialization replaces a Nothing ResourceId with an
' empty string.
Option Strict Off

Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports Albezo.BusinessServices

<ClassInterface(ClassInterfaceType.AutoDual)>
<Runtime.InteropServices.Guid(ApiProductTeamMember.ClassId)>
Public Class ApiProductTeamMember
    Inherits APIBase

    Friend Const ClassId As String = "587A87AE-253A-4154-A1B1-9D8FC6F87838"

    'local variable(s) to hold property value(s)
    Private msResourceId As String 'local copy
    Private mbDeleted As Boolean 'local copy

    Public Property ResourceId() As String
        Get
            Return msResourceId
        End Get
        Set(ByVal vData As String)
            msResourceId = vData
        End Set
    End Property

    Public Property Deleted() As Boolean
        Get
            Return mbDeleted
        End Get
        Set(ByVal vData As Boolean)
            mbDeleted = vData
        End Set
    End Property

    Private Sub Class_Initialize_Renamed()
        ' False is already Boolean's default, so this only makes the starting state explicit.
        mbDeleted = False
    End Sub

    Sub New()
        MyBase.New()

        Class_Initialize_Renamed()
    End Sub

#Region " NotNull Handling "

    <OnDeserialized()>
    Private Sub OnDeserialized(ByVal context As StreamingContext)
        ' Runs after the serializer fills the fields, so a ResourceId missing from the stream
        ' reads as an empty string.
        If ResourceId Is Nothing Then ResourceId = String.Empty
    End Sub

#End Region

End Class
