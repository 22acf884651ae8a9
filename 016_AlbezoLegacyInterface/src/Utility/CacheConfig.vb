' Keeps UI language and display settings in a shared memory cache under fixed keys in the
' PageContent region. Each Set method takes one value, usually from an application property, turns
' it into a String or a Hashtable, and stores it under its key. The matching Get method reads that
' key back with the same serializer the setter used. The setters return 1 when something was
' stored and 0 when there was nothing to store. Every method rethrows any exception to its caller.
Imports System.Runtime.InteropServices
Imports Albezo.LegacyInterface.Utility

Namespace Utility
   ''' <summary>
   ''' The class is registered for COM with an AutoDual class interface, so COM clients can call its
   ''' public functions.
   ''' </summary>
   <ProgId("CPUtility.CacheConfig")> _
<Guid("b29bb4cd-f3a1-491e-a8e4-59ac3f933f00")> _
<ClassInterface(classInterfaceType.AutoDual), ComVisible(True)> _
Public Class CacheConfig

    ''' <summary>
    ''' Uses the same key, region and NetDataContractSerializer as SetUIDefLanguageCache, so it
    ''' returns the string that method stored.
    ''' </summary>
    Public Function GetUIDefLanguageCache() As String
        Try
            Return CPCache.MemCacheExtension.CacheGet(Of String)(String.Empty, "UIDefaultLanguage", CPCache.CacheRegion.PageContent, False, CPCache.CacheSerializer.NetDataContractSerializer)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Copies the UIDefaultLanguage application property into the cache. When the property is
    ''' missing or empty, nothing is written, any earlier cached value stays in place, and 0 is
    ''' returned.
    ''' </summary>
    Public Function SetUIDefLanguageCache() As Integer
        Dim intReturn As Integer = 0
        Try
            Dim strUIDefLanguage As String = ApplicationSettings.GetApplicationProperty("UIDefaultLanguage")
            If strUIDefLanguage Is Nothing Then Return intReturn

            If Len(strUIDefLanguage) > 0 Then
                CPCache.MemCacheExtension.CachePut(Of String)(strUIDefLanguage, "UIDefaultLanguage", CPCache.CacheRegion.PageContent, Nothing, False, False, CPCache.CacheSerializer.NetDataContractSerializer)
                intReturn = 1
            End If
        Catch ex As Exception
            intReturn = 0
            Throw ex
        End Try
        Return intReturn
    End Function
    Public Function GetUIFontSizeAndUnilingualCache() As Hashtable
        Try
            ' Reads with the NewtonSoft serializer, the same one SetUIFontSizeAndUnilingualCache
            ' writes with, so the Hashtable is read back in the format it was stored in.
            Return CPCache.MemCache(Of Hashtable).CacheGet("UIFontSizeAndUnilingual", CPCache.CacheRegion.PageContent, False, CPCache.CacheSerializer.NewtonSoft)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Parses the UIFontSizeAndUnilingual property, a comma-separated list of key|value pairs, into
    ''' a Hashtable and caches it. For example, "A|1, B|2" splits into "A|1" and " B|2", and after
    ''' trimming the Hashtable holds A→"1" and B→"2".
    ''' </summary>
    Public Function SetUIFontSizeAndUnilingualCache() As Integer
        Dim intReturn As Integer = 0
        Dim mySizeAndUnilingual As Hashtable = Nothing
        Try
            Dim strUIFontSizeAndUnilingual As String = ApplicationSettings.GetApplicationProperty("UIFontSizeAndUnilingual")
            If strUIFontSizeAndUnilingual Is Nothing Then Return intReturn

            If Len(strUIFontSizeAndUnilingual) > 0 Then
                Dim strArrKeyValue As Array = strUIFontSizeAndUnilingual.Split(",".ToCharArray)
                mySizeAndUnilingual = New Hashtable()
                Dim keyValue = String.Empty
                Dim keytmp = String.Empty
                Dim valuetmp = String.Empty
                If strArrKeyValue.Length > 0 Then
                    For Each keyValue In strArrKeyValue
                        ' Finds the position of the first '|', so "A|1|2" gives key "A" and value
                        ' "1|2". An entry with no '|', including the empty entry left by a
                        ' trailing comma, gives -1, Substring throws, and nothing is cached.
                        Dim key As Integer = keyValue.ToString().Trim().IndexOf("|")
                        keytmp = keyValue.ToString().Trim().Substring(0, key)
                        valuetmp = keyValue.ToString().Trim().Substring(key + 1, keyValue.ToString().Trim().Length - key - 1)
                        ' Hashtable.Add throws on a repeated key, so a duplicate key anywhere in
                        ' the setting stops the whole update before CachePut runs.
                        mySizeAndUnilingual.Add(keytmp, valuetmp)
                    Next
                End If
                CPCache.MemCacheExtension.CachePut(Of Hashtable)(mySizeAndUnilingual, "UIFontSizeAndUnilingual", CPCache.CacheRegion.PageContent, Nothing, False, False, CPCache.CacheSerializer.NewtonSoft)
                intReturn = 1
            End If
        Catch ex As Exception
            intReturn = 0
            Throw ex
        End Try
        Return intReturn
    End Function
    Public Function GetUILanguagesCache() As Hashtable
        Try
            Return CPCache.MemCache(Of Hashtable).CacheGet("UILanguages", CPCache.CacheRegion.PageContent, False, CPCache.CacheSerializer.NewtonSoft)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Uses the same parsing, failure cases and return values as SetUIFontSizeAndUnilingualCache,
    ''' applied to the UILanguages property and stored under the "UILanguages" key.
    ''' </summary>
    Public Function SetUILanguagesCache() As Integer
        Dim intReturn As Integer = 0
        Dim myLanguages As Hashtable = Nothing
        Try
            Dim strUILanguages As String = ApplicationSettings.GetApplicationProperty("UILanguages")
            If strUILanguages Is Nothing Then Return intReturn

            If Len(strUILanguages) > 0 Then
                Dim strArrKeyValue As Array = strUILanguages.Split(",".ToCharArray)
                myLanguages = New Hashtable()
                Dim keyValue = String.Empty
                Dim keytmp = String.Empty
                Dim valuetmp = String.Empty
                If strArrKeyValue.Length > 0 Then
                    For Each keyValue In strArrKeyValue
                        Dim key As Integer = keyValue.ToString().Trim().IndexOf("|")
                        keytmp = keyValue.ToString().Trim().Substring(0, key)
                        valuetmp = keyValue.ToString().Trim().Substring(key + 1, keyValue.ToString().Trim().Length - key - 1)
                        myLanguages.Add(keytmp, valuetmp)
                    Next
                End If
                CPCache.MemCacheExtension.CachePut(Of Hashtable)(myLanguages, "UILanguages", CPCache.CacheRegion.PageContent, Nothing, False, False, CPCache.CacheSerializer.NewtonSoft)
                intReturn = 1
            End If
        Catch ex As Exception
            intReturn = 0
            Throw ex
        End Try
        Return intReturn
    End Function
    Public Function GetUnilingualUICache() As String
        Try
            ' Reads the value SetUnilingualUICache stored, using the same key, region and
            ' serializer.
            Return CPCache.MemCacheExtension.CacheGet(Of String)(String.Empty, "Unilingual", CPCache.CacheRegion.PageContent, False, CPCache.CacheSerializer.NetDataContractSerializer)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Unlike the other setters, this one caches the string passed in by the caller, not an
    ''' application property. Nothing or an empty string stores nothing and returns 0.
    ''' </summary>
    Public Function SetUnilingualUICache(ByVal strUI As String) As Integer
        Dim intReturn As Integer = 0
        Try
            If strUI Is Nothing Then Return intReturn

            If Len(strUI) > 0 Then
                CPCache.MemCacheExtension.CachePut(Of String)(strUI, "Unilingual", CPCache.CacheRegion.PageContent, Nothing, False, False, CPCache.CacheSerializer.NetDataContractSerializer)
                intReturn = 1
            End If
        Catch ex As Exception
            intReturn = 0
            Throw ex
        End Try
        Return intReturn
    End Function
End Class
End Namespace
