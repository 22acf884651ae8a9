' Marks a cache region as in-process or not, and a region is in-process unless false is passed.
Imports System

Namespace FenbeLia
Public Class CacheRegionInfoAttribute
    Inherits Attribute
    Private ReadOnly _inProcess As Boolean

    Public Sub New(Optional inProcess As Boolean = True)
        _inProcess = inProcess
    End Sub

    Public ReadOnly Property InProcess As Boolean
        Get
            Return _inProcess
        End Get
    End Property
End Class
End Namespace
