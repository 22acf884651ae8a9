' Stand-in for System.Web.Security.AntiXss.AntiXssEncoder on Mono.
' Mono's System.Web has no AntiXssEncoder, so every method that names it fails there with
' TypeLoadException (011 Utility.ConvToHTML, CP_encodeURL and, through them, Download). This file is
' compiled into 011 (AlbezoCommonServices), 016 (AlbezoLegacyInterface: Utility.Main's HTML
' encoding) and 018 (AlbezoCysaLia: COMUtility.CleanXMLString) as source, where it takes the place
' of System.Web's class (Friend, so that parts referencing 011 and System.Web see no second
' AntiXssEncoder).
' Only the members the suite calls are here; each does the encoding itself.
Imports System.Text

Namespace Global.System.Web.Security.AntiXss

    Friend Class AntiXssEncoder

        ''' <summary>
        ''' HTML-encodes the text: letters, digits, space and the harmless ASCII punctuation stay as
        ''' they are; &amp; &lt; &gt; &quot; become their named entities, the apostrophe &#39;, and every
        ''' other character a decimal entity (&#NNN;, a code point for a surrogate pair).
        ''' useNamedEntities asks for named entities beyond those four; none are written here.
        ''' </summary>
        Public Shared Function HtmlEncode(ByVal input As String, ByVal useNamedEntities As Boolean) As String
            If String.IsNullOrEmpty(input) Then
                Return input
            End If

            Dim sb As New StringBuilder(input.Length)
            Dim i As Integer = 0
            While i < input.Length
                Dim c As Char = input(i)
                Select Case c
                    Case "&"c : sb.Append("&amp;")
                    Case "<"c : sb.Append("&lt;")
                    Case ">"c : sb.Append("&gt;")
                    Case """"c : sb.Append("&quot;")
                    Case "'"c : sb.Append("&#39;")
                    Case Else
                        If (c >= " "c AndAlso c <= "~"c) Then
                            sb.Append(c)
                        ElseIf Char.IsHighSurrogate(c) AndAlso i + 1 < input.Length AndAlso Char.IsLowSurrogate(input(i + 1)) Then
                            sb.Append("&#").Append(Char.ConvertToUtf32(c, input(i + 1))).Append(";"c)
                            i += 1
                        Else
                            sb.Append("&#").Append(AscW(c) And &HFFFF).Append(";"c)
                        End If
                End Select
                i += 1
            End While
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' URL-encodes the text: the UTF-8 bytes of every character but A-Z, a-z, 0-9 and - _ . ~
        ''' become %XX (a space becomes %20).
        ''' </summary>
        Public Shared Function UrlEncode(ByVal input As String) As String
            If String.IsNullOrEmpty(input) Then
                Return input
            End If

            Dim sb As New StringBuilder(input.Length * 3)
            For Each b As Byte In Encoding.UTF8.GetBytes(input)
                Dim c As Char = ChrW(b)
                If (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "0"c AndAlso c <= "9"c) OrElse c = "-"c OrElse c = "_"c OrElse c = "."c OrElse c = "~"c Then
                    sb.Append(c)
                Else
                    sb.Append("%"c).Append(b.ToString("X2"))
                End If
            Next
            Return sb.ToString()
        End Function


        ''' <summary>
        ''' XML-encodes element text: as HtmlEncode, with the apostrophe as &amp;apos;.
        ''' </summary>
        Public Shared Function XmlEncode(ByVal input As String) As String
            If String.IsNullOrEmpty(input) Then
                Return input
            End If
            Return HtmlEncode(input, False).Replace("&#39;", "&apos;")
        End Function

        ''' <summary>
        ''' XML-encodes an attribute value, as XmlEncode does element text.
        ''' </summary>
        Public Shared Function XmlAttributeEncode(ByVal input As String) As String
            Return XmlEncode(input)
        End Function
    End Class

End Namespace
