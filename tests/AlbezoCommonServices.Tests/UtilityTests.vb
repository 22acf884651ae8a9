Imports System.Reflection
Imports Xunit

Public Class UtilityTests

    <Fact>
    Public Sub QueryStringValueRoundTripsUnderItsKeyOnly()
        Dim id As String = "{10000001-0000-0000-0000-000000000001}"
        Dim encrypted As String = Utility.EncryptQueryStringValue("{SESSION-KEY}", id)

        Assert.NotEqual(id, encrypted)
        Assert.Equal(id, Utility.DecryptQueryStringValue("{SESSION-KEY}", encrypted))
        Assert.Equal(String.Empty, Utility.DecryptQueryStringValue("{OTHER-KEY}", encrypted))
        ' An empty key means the fixed default key on both sides.
        Assert.Equal(id, Utility.DecryptQueryStringValue("", Utility.EncryptQueryStringValue("", id)))
        ' No key at all: the value goes out as it came and nothing decrypts.
        Assert.Equal(id, Utility.EncryptQueryStringValue(Nothing, id))
        Assert.Equal(String.Empty, Utility.DecryptQueryStringValue(Nothing, encrypted))
        Assert.Equal(String.Empty, Utility.EncryptQueryStringValue("{SESSION-KEY}", ""))
    End Sub

    <Fact>
    Public Sub HtmlAndJavaScriptEscaping()
        ' The whitelist the shared constructor loads from ServerSettings.HTMLWhiteList, keyed by
        ' its HTML-encoded form (the database is not reachable here).
        Dim whitelist As New Dictionary(Of String, String) From {{"&lt;br&gt;", "<br>"}}
        GetType(Utility).GetField("_htmlPublicWhiteList", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, whitelist)

        Assert.Equal("Tom &amp; &quot;Jerry&quot;<br>&lt; script&gt;alert(&#39;x&#39;)&lt; /script&gt;|", Utility.ConvToHTML("Tom & ""Jerry""<br><script>alert('x')</script>|", True, True))
        ' Outside a text area, sanitizing breaks every tag first; stored pipe-wrapped entities come out raw.
        Assert.Equal("&lt; br&gt;", Utility.ConvToHTML("<br>"))
        Assert.Equal("a<b", Utility.ConvToHTML("a|<|b", False))

        Assert.Equal("< script>x< /script> a < b & #1;", Utility.Sanitize("<script>x</script>" & ChrW(0) & " a < b &#1;"))
        Assert.Equal("line1\r\nline2\u0027", Utility.ConvToJs("line1" & vbCrLf & "line2'", False))
        Assert.Equal("a\nb", Utility.ConvToJs("a\r\nb", False))
        Assert.Equal("Q1%20report%2B%C3%A9.xlsx", Utility.CP_encodeURL("Q1 report+é.xlsx"))
        Assert.Equal("Q1 report é.xlsx", Utility.CP_decodeURL("Q1+report%20%C3%A9.xlsx"))
        Assert.Equal(String.Empty, Utility.ConvToHTML(Nothing))
    End Sub

    <Fact>
    Public Sub FormattingIsCultureFreeWhereStoredAndCulturalWhereShown()
        Dim d As New DateTime(1999, 12, 22, 14, 5, 9)
        Assert.Equal("12/22/1999", Utility.CPFormatDate(d))
        Assert.Equal("12/22/1999 14:5:9", Utility.CPFormatDatetime(d))
        Assert.Equal(d, Utility.CPUsEnDateStringToDatetime(Utility.CPFormatDatetime(d)))
        Assert.Equal(New DateTime(1999, 12, 22, 14, 5, 9), Utility.CPUsEnDateStringToDatetime("12/22/1999 2:05:09 PM"))
        Assert.Equal(New DateTime(1999, 12, 22, 0, 30, 0), Utility.CPUsEnDateStringToDatetime("12/22/1999 12:30:00 AM"))
        Assert.Equal("1234.5", Utility.CPFormatNumber(1234.5D))
        Assert.Equal(1234.5D, Utility.CPUsEnDecimalStringToDecimal("1,234.5"))
        ' Zero is shown as "0" whatever the format.
        Assert.Equal("0", Utility.CPFormatNumber(0D, "N2"))
        Assert.Equal("{10000001-0000-0000-0000-00000000000A}", Utility.FormatGuid("10000001-0000-0000-0000-00000000000a"))
        Assert.Equal(String.Empty, Utility.FormatGuid("1000000100000000000000000000000a"))
        Assert.Equal("{AB}", Utility.AppendBracesToId("ab}"))
    End Sub

End Class
