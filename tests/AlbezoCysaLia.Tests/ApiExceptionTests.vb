Imports System.IO
Imports Albezo.Base.UIBase
Imports Xunit

''' <summary>
''' ApiException: error numbers take their text from the message catalog, warnings and errors are
''' listed for the web service, and the web service's log file is written at the LogLevel and into
''' the LogFilePath the configuration names.
''' </summary>
Public Class ApiExceptionTests

    <Fact>
    Public Sub SetError_TakesTheCatalogTextAndListsTheError()
        Dim ex As New ApiException()
        ' The False stops SetError from throwing; the message joins the catalog text for -25 and
        ' the extra text with a space, and the listed entry reads E|number|catalog text|extra
        ' text|field.
        ex.SetError(-25, "while saving", False, "EngagementId")

        Assert.True(ex.HasError())
        Assert.Equal(-25, ex.Number)
        Assert.Equal("No connection to the database. while saving", ex.Message)
        Assert.Equal("E|-25|No connection to the database.|while saving|EngagementId", ex.WarningAndError(0))

        ' With True as the third argument the same call throws, and the thrown ApiException
        ' carries the number and the joined message.
        Dim thrown As ApiException = Assert.Throws(Of ApiException)(Sub() ex.SetError(-7, "[Name]", True))
        Assert.Equal(-7, thrown.Number)
        Assert.Equal("Missing or invalid parameter. [Name]", thrown.Message)
    End Sub

    <Fact>
    Public Sub SetWarnings_KeepsCatalogWarningsApartFromErrors()
        Dim ex As New ApiException()
        ex.SetWarnings(-10, "ProjectId")
        ' -123456 has no catalog entry, so it adds no warning: only -10 is counted.
        ex.SetWarnings(-123456, "unknown")

        ' Warnings alone do not make HasError true.
        Assert.False(ex.HasError())
        Assert.Equal(1, ex.Warnings.Count)
        Assert.Equal("Warning for error code:-10 The record was not found. [ProjectId]", ex.Warnings(0).Message)
        Assert.Equal("W|-10|The record was not found. [ProjectId]|ProjectId", ex.WarningAndError(0))
    End Sub

    <Fact>
    Public Sub CopyError_CarriesNumberMessageAndLogsToTheCaller()
        Dim caller As New ApiException()
        caller.LogLevel = 4
        ' LogLevel is set before Clone, so the callee comes from a caller that already logs at
        ' level 4; the caller then holds at least two log entries after the copy.
        Dim callee As ApiException = caller.Clone()
        callee.SetSource(New StackFrame())
        callee.SetError(-10, "", False)

        Assert.Equal(-10, caller.CopyError(callee, True)) ' -10 is never rethrown
        Assert.Equal(-10, caller.Number)
        Assert.Equal("The record was not found.", caller.Message)
        Assert.True(caller.Logs.Count >= 2)

        ' A plain exception copied with True comes back as an ApiException; the caller keeps the
        ' number it had and takes the new message.
        Assert.Throws(Of ApiException)(Sub() caller.CopyError(New InvalidOperationException("boom"), True))
        Assert.Equal(-10, caller.Number) ' an existing number is kept
        Assert.Equal("boom", caller.Message)
    End Sub

    <Fact>
    Public Sub WriteLogs_WritesTheWebServiceLogAtTheConfiguredLevel()
        Directory.CreateDirectory(LogFolder)
        ' Deleting today's file first means the assertions below see only what this test writes.
        If File.Exists(TodaysLogFile()) Then File.Delete(TodaysLogFile())

        ' The web-service type takes LogLevel 4 and LogFilePath from App.config.
        Dim ex As New ApiException(CPAppType.WebService)
        Assert.Equal(4, ex.LogLevel)
        Assert.Equal(LogFolder, ex.LogPath)
        ex.SetSource(New StackFrame())
        ex.SetLogs(CPLogLevelType.Argument, "E-100", "EngagementCode:")
        ' Level 6 is above the configured 4, so this entry is filtered out of the file.
        ex.SetLogs(CType(6, CPLogLevelType), "above the configured level")
        ex.SetError(-7, "[EngagementCode]", False)
        ' WriteLogs writes the pending entries and empties Logs.
        ex.WriteLogs(False)

        Dim text As String = File.ReadAllText(TodaysLogFile())
        ' The frame handed to SetSource puts the calling test's class and method name in the log.
        Assert.Contains("ApiExceptionTests.WriteLogs_WritesTheWebServiceLogAtTheConfiguredLevel", text)
        Assert.Contains("EngagementCode: E-100", text)
        Assert.Contains("Number= -7 Message= Missing or invalid parameter. [EngagementCode]", text)
        Assert.DoesNotContain("above the configured level", text)
        Assert.Equal(0, ex.Logs.Count) ' written once

        ' The desktop API logs nothing unless a level is set.
        Dim quiet As New ApiException()
        ' Only a path is set and no level, so WriteLogs writes nothing.
        quiet.LogPath = LogFolder
        quiet.SetError(-9, "not written", False)
        quiet.WriteLogs(False)
        Assert.DoesNotContain("not written", File.ReadAllText(TodaysLogFile()))
    End Sub

    <Fact>
    Public Sub LogPath_EndsARootedBackslashPathWithItsSeparator()
        Dim ex As New ApiException()
        ' The setter appends the missing backslash, both to a UNC path and to a drive path.
        ex.LogPath = "\\logserver\api\logs"
        Assert.Equal("\\logserver\api\logs\", ex.LogPath)
        ex.LogPath = "D:\logs"
        Assert.Equal("D:\logs\", ex.LogPath)
    End Sub

    <Fact>
    Public Sub CopyError_OfNoExceptionChangesNothing()
        Dim ex As New ApiException()
        Dim none As Exception = Nothing
        ' Copying Nothing returns -1 and records no error.
        Assert.Equal(-1, ex.CopyError(none, True))
        Assert.False(ex.HasError())
    End Sub

End Class
