Imports System.EnterpriseServices
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class ApplicationSettings
    Inherits Object

    ''' <summary>
    ''' Any exception, such as a missing "Application" property, gives an empty string.
    ''' A Nothing result is not turned into an empty string here, unlike in GetSessionProperty.
    ''' </summary>
    Friend Shared Function GetApplicationProperty(ByVal key As String) As String
        Dim sValue As String = String.Empty
        Try
            ' Indexing the object returned by GetNamedProperty is a late-bound call resolved at
            ' run time.
            sValue = CStr(GetNamedProperty("Application")(key))
        Catch ex As Exception
            sValue = ""
        End Try
        Return sValue
    End Function

    ''' <summary>
    ''' Outside a COM+ context (no classic ASP host; on Mono ContextUtil always throws) the host
    ''' program's appSettings stand for the ASP Application and Session values, read by key.
    ''' </summary>
    Friend Shared Function GetNamedProperty(key As String) As Object
        Try
            Return System.EnterpriseServices.ContextUtil.GetNamedProperty(key)
        Catch ex As Exception When key = "Application" OrElse key = "Session"
            Return System.Configuration.ConfigurationManager.AppSettings
        End Try
    End Function

    Friend Shared Function GetSessionProperty(ByVal key As String) As String
        Dim sValue As String = String.Empty
        Try
            ' The cache key is the machine name, then the process ID, then ":", the session ID,
            ' ":" and the key. For example, "WEB01", process 4120, session "123" and key "UserID"
            ' give "WEB014120:123:UserID". Each session in a host process therefore keeps its own
            ' copy of a session value, held in the system-level region.
            ' Outside a COM+ context the host program's settings are the one session, with no ID.
            Dim oSession As Object = GetNamedProperty("Session")
            Dim sCacheKey As String = Environment.MachineName & System.Diagnostics.Process.GetCurrentProcess().Id.ToString() & ":" & If(TypeOf oSession Is System.Collections.Specialized.NameValueCollection, "", CStr(oSession.SessionID)) & ":" & key
            sValue = CPCache.MemCacheExtension.CacheGet(Of String)(sValue, sCacheKey, CPCache.CacheRegion.SystemLevel, False, CPCache.CacheSerializer.NetDataContractSerializer)
            ' An empty cached string counts as a miss. A session value that really is empty is
            ' read from the context again on every call and stored again.
            If sValue IsNot Nothing AndAlso sValue <> String.Empty Then
                Return sValue
            Else
                sValue = CStr(GetNamedProperty("Session")(key))
                ' Nothing from the context is stored as String.Empty, so the cache never receives
                ' Nothing.
                If sValue Is Nothing Then
                    sValue = String.Empty
                End If
                CPCache.MemCacheExtension.CachePut(Of String)(sValue, sCacheKey, CPCache.CacheRegion.SystemLevel, Nothing, False, False, CPCache.CacheSerializer.NetDataContractSerializer)
            End If
        Catch ex As Exception
            ' Any failure in the cache or the context gives an empty string. A failure after the
            ' lookup leaves nothing cached for this key.
            sValue = ""
        End Try
        Return sValue
    End Function

    ''' <summary>
    ''' Drops every ";"-separated segment that starts with "provider=", in any letter case.
    ''' "Provider=SQLOLEDB;Data Source=db1;Initial Catalog=cp" gives "Data Source=db1;Initial
    ''' Catalog=cp". A segment with a space before "Provider" is kept. Empty segments are kept too,
    ''' so a trailing ";" survives. A Nothing argument throws at Split.
    ''' </summary>
    Friend Shared Function GetPartialConnectionStr(ByVal sConnectionStr As String) As String
        Dim toks As String() = sConnectionStr.Split(";".ToCharArray())
        Dim sReturn As String = ""
        Dim sTok As String
        For Each sTok In toks
            If Not LCase(sTok).StartsWith("provider=") Then
                If sReturn.Length > 0 Then
                    sReturn &= ";"
                End If
                sReturn &= sTok
            End If
        Next
        ' When every segment is removed, as with "Provider=X" alone, the input is returned
        ' unchanged rather than an empty string.
        If sReturn.Length = 0 Then
            Return sConnectionStr
        Else
            Return sReturn
        End If
    End Function

End Class
