Imports Albezo.LegacyInterface.FenbeLia
Imports Xunit

Public Class CacheAndEncodingTests

    ''' <summary>
    ''' Captions put through Utility.Main go to the Redis that the program's configuration names,
    ''' so every web server sees them, and are gone once removed.
    ''' </summary>
    <Fact>
    Public Sub CaptionsAreSharedThroughRedis()
        Dim oMain As Object = CreateObject("CPUtility.Main")
        Dim key As String = "Caption" & Guid.NewGuid().ToString("N")
        Dim before As Long = MemCache.GetObjectCount("Captions")

        oMain.LegacyCachePut(key, "Customer name")
        Dim deadline As Date = Now.AddSeconds(5)
        While MemCache.GetObjectCount("Captions") = before AndAlso Now < deadline
            Threading.Thread.Sleep(50)
        End While
        Assert.Equal(before + 1, MemCache.GetObjectCount("Captions"))
        Assert.Equal("Customer name", oMain.LegacyCacheGet(key))

        MemCache.CacheRemove(key, CacheRegion.Captions)
        Assert.Equal("", oMain.LegacyCacheGet(key))
        Assert.Equal(before, MemCache.GetObjectCount("Captions"))
    End Sub

    ''' <summary>
    ''' An entry read back after its timeout, several keys at a time, is gone from Redis too.
    ''' </summary>
    <Fact>
    Public Sub ExpiredEntriesAreRemovedByABulkRead()
        Dim region As String = "Expiry" & Guid.NewGuid().ToString("N")
        Dim key As String = "Caption" & Guid.NewGuid().ToString("N")
        MemCache(Of String).CacheBulkPut({New KeyValuePair(Of String, String)(key, "Customer name")}, region, TimeSpan.FromSeconds(1))
        Dim deadline As Date = Now.AddSeconds(5)
        While MemCache.GetObjectCount(region) = 0 AndAlso Now < deadline
            Threading.Thread.Sleep(50)
        End While
        Assert.Equal(1L, MemCache.GetObjectCount(region))

        Threading.Thread.Sleep(2500)
        Assert.Null(MemCache(Of String).CacheBulkGet({key}, region).Single().Value)
        Assert.Equal(0L, MemCache.GetObjectCount(region))
        MemCache.CacheClearRegion(region)
    End Sub

    <Fact>
    Public Sub TextIsEncodedForJavaScript()
        Dim oMain As Object = CreateObject("CPUtility.Main")
        Assert.Equal("it\u0027s \u003cb\u003e\""x\""", oMain.ConvToJs("it's <b>""x"""))
        ' A written \n stays a line break for the script.
        Assert.Equal("line1\nline2", oMain.ConvToJs("line1\nline2"))
        Assert.Equal("", oMain.ConvToJs(Nothing))
    End Sub

    ''' <summary>
    ''' The validation script for a user's culture: separators, the date pattern and where day,
    ''' month and year stand in it.
    ''' </summary>
    <Fact>
    Public Sub ValidationScriptFollowsTheCulture()
        StartWebRuntime()
        Dim oMain As Object = CreateObject("CPUtility.Main")
        Dim us As String = oMain.BuildCultrueInfoJsValidate(1033)
        Assert.Contains("var jvusrGroupDelimiter = "","";", us)
        Assert.Contains("var jvusrMonthIndex = 0;", us)
        Assert.Contains("var jvusrDayIndex = 1;", us)
        Assert.Contains("var jvusrYearIndex = 2;", us)

        Dim german As String = oMain.BuildCultrueInfoJsValidate(1031)
        Assert.Contains("var jvusrPoint = "","";", german)
        Assert.Contains("var jvusrDayIndex = 0;", german)
        Assert.Contains("var jvusrMonthIndex = 1;", german)
        Assert.Contains("var jvusrRegExDateFormat = /\d{1,2}\.\d{1,2}\.\d{2,4}/;", german)
    End Sub

    ''' <summary>
    ''' The user's words for day, month and year come in a caprock.dictionary (as GetStrings hands
    ''' them back), walked with For Each, and stand in the date format the script shows.
    ''' </summary>
    <Fact>
    Public Sub ValidationScriptShowsTheDateWordsOfTheStrings()
        StartWebRuntime()
        Dim oStrings As Object = CreateObject("caprock.dictionary")
        oStrings.Add("91247", "TT")
        oStrings.Add("91246", "MM")
        oStrings.Add("91245", "JJJJ")
        Dim us As String = CreateObject("CPUtility.Main").BuildCultrueInfoJsValidate(1033, oStrings)
        Assert.Contains("var jvusrDateFormat = ""MM/TT/JJJJ"";", us)
    End Sub

    ''' <summary>
    ''' HTML encoding lets through the tags that the server settings allow, so it needs the
    ''' database first.
    ''' </summary>
    <Fact>
    Public Sub HtmlEncodingNeedsTheAllowedTags()
        Dim oMain As Object = CreateObject("CPUtility.Main")
        Assert.ThrowsAny(Of Exception)(Function() oMain.ConvToHTML("<b>bold</b>"))
    End Sub

End Class
