' Stand-in for the COM class caprock.dictionary, which is not part of the suite and has no COM
' registration here: CreateObject("caprock.dictionary") (GetString.GetStrings, Customer, Resource,
' Engagement, SupportDesk.Requests, HomePage, Utilities) finds this class by its ProgId. Only the
' members the suite calls: Add, Item (the default member), Exists and For Each (the keys, in the order
' they were added; there is no Remove, so the inner Dictionary keeps that order).
Imports System.Runtime.InteropServices

Namespace Caprock

    <ComVisible(True), ProgId("caprock.dictionary"), ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class Dictionary
        Implements IEnumerable

        Private ReadOnly mItems As New Dictionary(Of String, Object)

        ''' <summary>
        ''' Adds an entry; a key that is already there is refused (ArgumentException).
        ''' </summary>
        Public Sub Add(ByVal Key As Object, ByVal Item As Object)
            mItems.Add(CStr(Key), Item)
        End Sub

        ''' <summary>
        ''' The entry for Key; Nothing when there is none.
        ''' </summary>
        Default Public Property Item(ByVal Key As Object) As Object
            Get
                Dim value As Object = Nothing
                mItems.TryGetValue(CStr(Key), value)
                Return value
            End Get
            Set(ByVal value As Object)
                mItems(CStr(Key)) = value
            End Set
        End Property

        Public Function Exists(ByVal Key As Object) As Boolean
            Return mItems.ContainsKey(CStr(Key))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.Keys.GetEnumerator()
        End Function

    End Class

End Namespace
