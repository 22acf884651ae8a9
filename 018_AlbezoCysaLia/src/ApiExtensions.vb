Imports System.Runtime.CompilerServices

''' <summary>
''' COMUtility.ValidatedId in the extension form the engagement children call it in
''' (<c>id.ToString.ValidatedId(True)</c>); unqualified calls reach the same function.
''' </summary>
Friend Module ApiExtensions

    <Extension()>
    Friend Function ValidatedId(ByRef sId As String, Optional ByVal allowNullId As Boolean = False, Optional ByVal useRef As Boolean = False) As String
        Return COMUtility.ValidatedId(sId, allowNullId, useRef)
    End Function

End Module
