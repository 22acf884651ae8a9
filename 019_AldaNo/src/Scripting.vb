' Stand-in for the COM class Scripting.Dictionary (Microsoft Scripting Runtime), which needs COM:
' modUtility.CheckUserLicenses gathers the licence codes of a role in one. Only the members it
' calls: Add, Exists, RemoveAll, Count and Items (in the order added).
Imports System.Runtime.InteropServices

Namespace Global.Scripting

    <ComVisible(True), ProgId("Scripting.Dictionary"), ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class Dictionary

        Private ReadOnly mItems As New Dictionary(Of String, Object)

        ''' <summary>
        ''' Adds an entry; a key that is already there is refused (ArgumentException).
        ''' </summary>
        Public Sub Add(ByVal Key As Object, ByVal Item As Object)
            mItems.Add(CStr(Key), Item)
        End Sub

        Public Function Exists(ByVal Key As Object) As Boolean
            Return mItems.ContainsKey(CStr(Key))
        End Function

        Public Sub RemoveAll()
            mItems.Clear()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        Public Function Items() As Object()
            Return mItems.Values.ToArray()
        End Function

    End Class

End Namespace
