Imports System.Collections.Specialized

Namespace Opportunity
Public Class QueryStringBuilder
    Private paramsCollection As NameValueCollection

#Region "Constructors"

    Public Sub New()
        paramsCollection = New NameValueCollection()
    End Sub

    ''' <summary>
    ''' Parses provided collection and keeps values.
    ''' This is to help prevent endless appending of 
    ''' dictionary keys on Request.QueryString.ToString
    ''' </summary>
    Public Sub New(ByVal col As NameValueCollection)
        Try
            ' Edits act on a copy, so the source collection (such as a read-only
            ' Request.QueryString) is never modified; any failure while copying leaves an empty
            ' collection instead.
            paramsCollection = New NameValueCollection(col)
        Catch ex As Exception
            paramsCollection = New NameValueCollection()
        End Try
    End Sub

#End Region

#Region "Methods"
    ''' <summary>
    ''' Builds the query string.
    ''' To resolve an issue in the NameValueCollection.ToString which doesn't
    ''' apply url encoding to both keys and values it was decided to build
    ''' query string from scratch
    ''' </summary>
    Public Function ToQueryString() As String
        Dim result As New System.Text.StringBuilder(512)
        Dim keys As String

        If paramsCollection.Count = 0 Then
            Return result.ToString()
        End If

        For Each keys In paramsCollection.AllKeys

            If result.Length > 0 Then
                result.Append("&")
            End If

            ' A key with several values yields one pair, its values joined by commas, so "a" with
            ' "1" and "2" becomes a=1%2C2.
            If keys Is Nothing Then
                result.Append(Uri.EscapeDataString(If(paramsCollection(keys), String.Empty)))
            Else
                result.Append(Uri.EscapeDataString(keys) + "=" + Uri.EscapeDataString(If(paramsCollection(keys), String.Empty)))
            End If

        Next

        Return result.ToString()

    End Function

    Public Function SetKeyValue(ByVal key As String, ByVal value As String) As QueryStringBuilder
        ' Set replaces every existing value for the key rather than adding another.
        paramsCollection.Set(key, value)
        Return Me
    End Function

    Public Function RemoveKey(ByVal key As String) As QueryStringBuilder
        paramsCollection.Remove(key)
        Return Me
    End Function

#End Region

End Class
End Namespace
