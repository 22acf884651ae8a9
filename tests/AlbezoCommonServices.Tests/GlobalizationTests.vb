Imports System.Globalization
Imports System.Threading
Imports Albezo.CommonServices.CPCache
Imports Xunit

Public Class GlobalizationTests
    Implements IDisposable

    ''' <summary>
    ''' Read when the test object is built, before the test runs, so Dispose can put back the thread
    ''' cultures that CP_SetLocale replaces.
    ''' </summary>
    Private ReadOnly _culture As CultureInfo = Thread.CurrentThread.CurrentCulture
    Private ReadOnly _uiCulture As CultureInfo = Thread.CurrentThread.CurrentUICulture

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with the Strings region
    ''' empty.
    ''' </summary>
    Public Sub New()
        ' The language tables are cached in the Strings region once read from the settings.
        MemCache.CacheClearRegion(CacheRegion.Strings)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Thread.CurrentThread.CurrentCulture = _culture
        Thread.CurrentThread.CurrentUICulture = _uiCulture
    End Sub

    <Fact>
    Public Sub LocaleFromTheBrowserLanguageDrivesFormatting()
        Dim oGlobal As New Globalization
        ' An Accept-Language style list whose first tag, fr-CA, is matched directly. The second
        ' argument is False here in every call.
        oGlobal.CP_SetLocale("fr-CA,fr;q=0.8,en;q=0.5", False)
        Assert.Equal({"3084", "F", "CAN", "10pt", "DEF"}, {oGlobal.usrLCID, oGlobal.LangId, oGlobal.CodeId, oGlobal.TypeSize, oGlobal.ColorId})
        Assert.Equal("fr-CA", Thread.CurrentThread.CurrentCulture.Name)
        ' CPFormatNumber follows the thread culture that CP_SetLocale set, so it gives fr-CA's own
        ' N2 text, ending in ",50".
        Assert.Equal(1234.5D.ToString("N2", New CultureInfo("fr-CA")), Utility.CPFormatNumber(1234.5D, "N2"))
        Assert.EndsWith(",50", Utility.CPFormatNumber(1234.5D, "N2"))

        ' A regional variant falls back to its language, an unknown language to the default one.
        oGlobal = New Globalization
        oGlobal.CP_SetLocale("fr-BE", False)
        ' fr-BE has no entry of its own and takes fr-FR's values, and the thread culture becomes
        ' fr-FR.
        Assert.Equal({"1036", "F", "FRA"}, {oGlobal.usrLCID, oGlobal.LangId, oGlobal.CodeId})
        Assert.Equal("fr-FR", Thread.CurrentThread.CurrentCulture.Name)
        oGlobal = New Globalization
        oGlobal.CP_SetLocale("de-DE", False)
        ' de-DE is not known at all and falls back to the default English/USA entry, with
        ' month/day/year short dates.
        Assert.Equal({"1033", "E", "USA", "9pt"}, {oGlobal.usrLCID, oGlobal.LangId, oGlobal.CodeId, oGlobal.TypeSize})
        Assert.Equal("12/22/1999", New DateTime(1999, 12, 22).ToString("d"))
    End Sub

    <Fact>
    Public Sub StringsAreFilledWithTheirReplacementValues()
        ' A string as the PageContent lookup caches it (the lookup itself needs the database).
        Dim cached As New Hashtable From {{"12", "  Assign ÿxÿ to ÿyÿ (ÿz1ÿ) <a href=""help.htm"">Help</a> "}}
        ' The key joins the language letter, the country code and the string id's hash, the same
        ' parts that GetDString is given below.
        Dim sCacheKey As String = "EUSA" & "12".GetHashCode().ToString()
        MemCache(Of Hashtable).CachePut(sCacheKey, cached, CacheRegion.Strings, Nothing, False, True, CacheSerializer.Binary)

        Dim oGlobal As New Globalization
        ' Traced: the outer spaces are trimmed, the ÿ-wrapped markers are filled in order with
        ' Smith, Project 7 and today, and each <, > and double quote of the markup is wrapped in
        ' pipes.
        Assert.Equal("Assign Smith to Project 7 (today) |<|a href=|""|help.htm|""||>|Help|<|/a|>|", oGlobal.GetDString("E", "USA", "12", "Smith", "Project 7", "today"))
        ' An empty language letter is refused with ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() oGlobal.GetString("", "USA", "12"))
    End Sub

End Class
