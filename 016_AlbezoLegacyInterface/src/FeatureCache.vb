' Answers whether a resource has feature codes enabled for the current browser, using a
' per-resource dictionary held in the ResourceFeature cache region. Each public method uppercases
' the resource ID, strips braces and reads the dictionary from the cache. On a miss it goes
' through GetData to GetDataFromDbOrCache, which checks the cache once more and only then loads
' the dictionary from the database in InsertIntoCache and stores it. Dictionary keys are feature
' codes, and values are strings tested by substring match against
' Utility.Feature.GetBrowserCode().
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports Albezo.LegacyInterface.FenbeLia
Imports System.Data

''' <summary>
''' Class to manage resource feature codes in the cache
''' </summary>
Public Class FeatureCache
#Region "Constants"
    Private Const CACHE_KEY As String = "ResourceFeature"

#End Region

#Region " Public methods "
    ''' <summary>
    ''' Check whether specified resource (by ID) has the feature
    ''' </summary>
    ''' <param name="sResourceId">Resource ID without {}</param>
    ''' <param name="sFeatureCode">Feature code</param>
    ''' <returns>true if resource has the feature; false - otherwise</returns>
    ''' <remarks></remarks>
    Public Shared Function CheckFeature(ByVal sResourceId As String, ByVal sFeatureCode As String) As Boolean
        ' Normalising to uppercase without braces makes "{ab-1}" and "AB-1" share one cache key
        ' and one database lookup.
        Dim sResources As String = sResourceId.ToUpper.Replace("{", String.Empty).Replace("}", String.Empty)
        Try
            Dim features As Dictionary(Of String, String) = CPCache.MemCache(Of Dictionary(Of String, String)).CacheGet(sResources, CacheRegion.ResourceFeature, False, CacheSerializer.NewtonSoft)

            If features Is Nothing Then
                features = GetData(sResources)
            End If

            ' Contains is a substring test on the stored value, so a value such as "XY|A" matches
            ' browser code "XY", "Y" or "|A" alike; an absent code gives false rather than an
            ' exception.
            Return features.ContainsKey(sFeatureCode) AndAlso features(sFeatureCode).Contains(Utility.Feature.GetBrowserCode())

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Check whether specified resource (by ID) has at least one of the features listed (coma separated)
    ''' </summary>
    ''' <param name="sResourceId">Resource ID without {}</param>
    ''' <param name="sFeatureCodes">List of Feature codes each separated by comma (,)</param>
    ''' <returns>true if resource has any of the features; false - otherwise</returns>
    ''' <remarks></remarks>
    Public Shared Function CheckFeatures(ByVal sResourceId As String, ByVal sFeatureCodes As String) As Boolean
        Dim sFeatureCode As String = String.Empty
        Dim bReturn As Boolean = False

        Try
            ' Codes are not trimmed, so "F1, F2" checks "F1" and " F2" with a leading space, and
            ' an empty list checks one empty code. The loop stops at the first match.
            For Each sFeatureCode In sFeatureCodes.Split(New Char() {","c})
                bReturn = CheckFeature(sResourceId, sFeatureCode)
                If bReturn Then Exit For
            Next
            Return bReturn
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Get the Memory Cache Data from Db or Cache
    ''' </summary>
    ''' <param name="ResourceId"></param>
    ''' <returns>Memory Cache data for specified Resource Id.</returns>
    Private Shared Function GetData(ByVal ResourceId As String) As Dictionary(Of String, String)
        ' The cache is checked again inside, so a miss in the caller can still be answered from
        ' the cache before the database is queried.
        Return GetDataFromDbOrCache(ResourceId)
    End Function
#End Region

#Region " Public Methods"
    Public Shared Function GetResourceFeatures(ByVal sResourceID As String) As List(Of String)

        Dim sBrowserCode As String = Utility.Feature.GetBrowserCode()
        Dim features As Dictionary(Of String, String)

        Try
            Dim sResource As String = sResourceID.ToUpper.Replace("{", String.Empty).Replace("}", String.Empty)
            features = CPCache.MemCache(Of Dictionary(Of String, String)).CacheGet(sResource, CacheRegion.ResourceFeature, False, CacheSerializer.NewtonSoft)

            If features Is Nothing Then
                features = GetData(sResource)
            End If

        Catch ex As Exception
            Throw ex
        End Try

        ' Runs outside the Try; keys come back in the dictionary's enumeration order.
        Return (From feature In features
            Where feature.Value.Contains(sBrowserCode)
            Select feature.Key).ToList()
    End Function

    Public Shared Function GetResourceFeatures(ByVal sResourceId As String, ByVal sFeatureList As String) As List(Of String)
        Dim sBrowserCode As String = Utility.Feature.GetBrowserCode()
        Dim features As List(Of String)

        Try
            Dim features_Dict As Dictionary(Of String, String)
            Dim sResource As String = sResourceId.ToUpper.Replace("{", String.Empty).Replace("}", String.Empty)
            features_Dict = CPCache.MemCache(Of Dictionary(Of String, String)).CacheGet(sResource, CacheRegion.ResourceFeature, False, CacheSerializer.NewtonSoft)

            If features_Dict Is Nothing Then
                features_Dict = GetData(sResource)
            End If

            ' Intersect keeps only requested codes that are enabled for the browser, drops
            ' duplicates and follows the order of the enabled list, not of sFeatureList; requested
            ' codes are split on commas without trimming.
            features = (From feature In features_Dict Where feature.Value.Contains(sBrowserCode) Select feature.Key).ToList().Intersect(sFeatureList.Split(New Char() {","c})).ToList()

        Catch ex As Exception
            Throw ex
        End Try

        Return features
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Returns a collection of the Resources Feature codes.
    ''' </summary>
    ''' <param name="ResourceId">String</param>
    ''' <returns>A collection of the Resources Feature codes.</returns>
    Private Shared Function GetDataFromDbOrCache(ByVal ResourceId As String) As Dictionary(Of String, String)

        Dim features As Dictionary(Of String, String) = IsDataInCache(ResourceId)
        If features Is Nothing Then
            features = InsertIntoCache(ResourceId)
        End If

        Return features
    End Function

    Private Shared Function InsertIntoCache(ByVal ResourceId As String) As Dictionary(Of String, String)
        Dim memcacheprovider As New Dictionary(Of String, String)

        Dim dsn As String = ApplicationSettings.GetSessionProperty("DSN")
        Dim partialconnectstring As String = String.Empty
        Dim timeoutPosition As Integer = 0

        Try
            ' The match is case-insensitive, and the DSN is cut to everything before the
            ' semicolon. For "abc;timeout=30", InStr gives 4, timeoutPosition becomes 13, and Left
            ' keeps 13 - 10 = 3 characters, "abc", which is then decrypted.
            If InStr(1, UCase(dsn), ";TIMEOUT=", CompareMethod.Text) Then
                timeoutPosition = InStr(1, UCase(dsn), ";TIMEOUT=", CompareMethod.Text) + 9
                dsn = Left(dsn, (timeoutPosition) - 10)
            End If

            partialconnectstring = COMUtils.DecryptString(dsn)
            Using connection As New SqlConnection(ApplicationSettings.GetPartialConnectionStr(partialconnectstring))
                connection.Open()
                Using cmd As New SqlCommand("FindAllFeaturesByResource", connection)
                    cmd.CommandType = System.Data.CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@UserId", ResourceId)
                    ' @BrowserCode goes in as DBNull, so browser filtering in this class happens
                    ' later in memory through the Contains tests.
                    cmd.Parameters.AddWithValue("@BrowserCode", DBNull.Value)

                    Using reader As IDataReader = cmd.ExecuteReader
                        While reader.Read
                            ' Column 0 is the feature code, column 1 the stored string and column
                            ' 2 a flag that appends "|A" when true. Dictionary.Add throws on a
                            ' repeated code; the exception is rethrown and CachePut is never
                            ' reached.
                            memcacheprovider.Add(reader.GetString(0), reader.GetString(1) & IIf(reader.GetBoolean(2), "|A", ""))
                        End While
                    End Using
                End Using
            End Using
            ' Stored under the normalised ID in the region the public methods read, so the next
            ' call for this resource finds it; it is put even when the query returned no rows.
            memcacheprovider.CachePut(ResourceId, CacheRegion.ResourceFeature, Nothing, False, False, CacheSerializer.NewtonSoft)

        Catch ex As Exception
            Throw ex
        End Try

        Return memcacheprovider
    End Function

    Private Shared Function IsDataInCache(ByVal ResourceId As String) As Dictionary(Of String, String)
        ' Nothing here means a miss and sends the caller to the database.
        Return MemCache(Of Dictionary(Of String, String)).CacheGet(ResourceId, CacheRegion.ResourceFeature, False, CacheSerializer.NewtonSoft)
    End Function
#End Region

End Class
