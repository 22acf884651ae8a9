' Builds a newline-separated summary of time-entry changes by comparing old and new values in a
' two-dimensional array. It fills message templates looked up by numeric keys in the shared
' mdicStrings dictionary. GetChanges decides which rows changed and calls GlobDString to
' substitute values into templates. mdicStrings must be assigned before either function runs,
' because both read it through late binding.
Imports System.Runtime.InteropServices
Imports ADODB
Namespace Time
Module TimeShared

    Friend mdicStrings As Object

    Private Structure GUID
        Public Data1 As Int32
        Public Data2 As Int16
        Public Data3 As Int16
        <VBFixedArray(7)> Public Data4() As Byte
        Public Sub Initialize()
            ReDim Data4(7)
        End Sub
    End Structure

    ''' <summary>
    ''' For rows 0 to 6, column 0 holds the old value and column 1 the new one. Rows 3 to 6 display
    ''' columns 2 and 3 but decide on columns 0 and 1. The result is an empty string when no row
    ''' differs.
    ''' </summary>
    Public Function GetChanges(ByVal aValues As Object) As String

        Dim strChanges As String = String.Empty
        strChanges = ""
        'target to approved
        If aValues(0, 0) <> aValues(0, 1) Then
            ' When row 7 also changed, only its new value is shown, and the old and new values of
            ' row 0 are left out.
            If aValues(7, 0) <> aValues(7, 1) Then
                strChanges = mdicStrings.Item("64368") & " " & mdicStrings.Item("98897") & " " & aValues(7, 1).ToString & vbLf
            Else
                strChanges = mdicStrings.Item("64368") & " " & GlobDString("97193", aValues(0, 0).ToString, aValues(0, 1).ToString) & vbLf
            End If
        End If
        'target to submitted
        If aValues(1, 0) <> aValues(1, 1) Then
            If aValues(8, 0) <> aValues(8, 1) Then
                strChanges = strChanges & mdicStrings.Item("64369") & " " & mdicStrings.Item("98897") & " " & aValues(8, 1).ToString & vbLf
            Else
                strChanges = strChanges & mdicStrings.Item("64369") & " " & GlobDString("97193", aValues(1, 0).ToString, aValues(1, 1).ToString) & vbLf
            End If
        End If
        If aValues(2, 0) <> aValues(2, 1) Then
            strChanges = strChanges & mdicStrings.Item("65135") & " " & GlobDString("97193", aValues(2, 0), aValues(2, 1)) & vbLf

        End If

        'rejected to approved
        If aValues(3, 0) <> aValues(3, 1) Then
            strChanges = strChanges & mdicStrings.Item("93427") & " " & GlobDString("97193", aValues(3, 2), aValues(3, 3)) & vbLf

        End If
        'rejected to submitted
        If aValues(4, 0) <> aValues(4, 1) Then
            strChanges = strChanges & mdicStrings.Item("93428") & " " & GlobDString("97193", aValues(4, 2), aValues(4, 3)) & vbLf
        End If
        'denied to approved
        If aValues(5, 0) <> aValues(5, 1) Then
            strChanges = strChanges & mdicStrings.Item("93429") & " " & GlobDString("97193", aValues(5, 2), aValues(5, 3)) & vbLf
        End If
        'denied to submitted
        If aValues(6, 0) <> aValues(6, 1) Then
            strChanges = strChanges & mdicStrings.Item("93430") & " " & GlobDString("97193", aValues(6, 2), aValues(6, 3)) & vbLf
        End If

        Return strChanges
    End Function
    ''' <summary>
    ''' An unknown key gives an empty string. For example, template "A ÿxÿ B ÿyÿ" with "2" and "5"
    ''' gives "A 2 B 5".
    ''' </summary>
    Public Function GlobDString(ByRef pageContentId As Object, ByRef parm1 As Object, ByRef parm2 As Object) As Object
        Dim parmID1 As String = "ÿxÿ"
        Dim strTemp As String
        Dim parmID2 As Object = "ÿyÿ"
        If mdicStrings.Exists(pageContentId) Then
            strTemp = mdicStrings.Item(pageContentId)
            strTemp = Replace(strTemp, parmID1, CType(parm1, String))
            ' When parm2 is empty, the second placeholder stays in the text.
            If parm2 <> "" Then strTemp = Replace(strTemp, CStr(parmID2), CStr(parm2))
            GlobDString = strTemp
        Else
            GlobDString = ""
        End If

    End Function

End Module
End Namespace
