Imports Albezo.CommonServices.CPCache
Imports System.Data
Imports Albezo.CommonServices.DataAccess
Imports System.Web
Imports System.Collections.Generic
Imports System.Threading

Namespace SQLDependency

	''' <summary>
	''' Provides services of caching feature information, introduced in CP 2008 R1
	''' </summary>
	''' <remarks>
	''' </remarks>
	Public Class FeatureCache
		''' <summary>
		''' A feature's cached value is searched with Contains for one of these one-letter codes, so
		''' no code may also occur inside another code or inside the "|A" admin suffix.
		''' </summary>
		Const IE As String = "E" 'Internet Explorer
		Const Chrome As String = "C" 'Chrome
		Const FireFox As String = "F" 'FireFox
		Const Safari As String = "S"
		Const Tablet_Chrome As String = "T" 'Tablet-based chrome
		Const Tablet_Safari As String = "I" 'iPad
		Const Tablet_FireFox As String = "R" 'FireFox on tablet
		Const Tablet_Generic As String = "G" 'Any tablet with a generic user agent
		Private _bFromMobile As Boolean = False

		''' <summary>
		''' Default constructor
		''' </summary>
		Public Sub New()
			MyBase.New()
		End Sub
		''' <summary>
		''' Compatible constructor
		''' </summary>
		Public Sub New(bMobile As Boolean)
			MyBase.New()
			Me._bFromMobile = bMobile
		End Sub

		''' <summary>
		''' Check the feature
		''' </summary>
		''' <param name="sResourceId">Id of target resource</param>
		''' <param name="sFeatureCode">Code of feature/right</param>
		''' <param name="sBrowserCode">Browser Code</param>
		''' <returns>True: having certain right; False: having no right</returns>
		''' <remarks></remarks>
		Public Shared Function CheckFeature(ByVal sResourceId As String, ByVal sFeatureCode As String, _
				Optional ByVal sBrowserCode As String = "") As Boolean
			' Callers may pass the id with or without braces and in any case; "{a1b2}" and "A1B2"
			' both become "A1B2", the same cache key every method here builds.
			Dim sUserId As String = sResourceId.ToUpper.Replace("{", String.Empty).Replace("}", String.Empty)
			Try
				' An empty code means the current request's browser decides.
				If sBrowserCode.Length = 0 Then sBrowserCode = GetBrowserCode()

				' A cache hit answers directly; on a miss GetData looks again and queries the
				' database only if the entry is still absent.
				Dim hshFeatures As Dictionary(Of String, String) = MemCache(Of Dictionary(Of String, String)).CacheGet(sUserId, CacheRegion.ResourceFeature, False, CacheSerializer.Json)
				If (Not hshFeatures Is Nothing) Then
					' A feature that is missing is False, not an error; a present one also needs
					' the browser letter in its value.
					Return (hshFeatures.ContainsKey(sFeatureCode) AndAlso hshFeatures.Item(sFeatureCode).Contains(sBrowserCode))
				End If

				hshFeatures = GetData(sUserId)
				Return (hshFeatures.ContainsKey(sFeatureCode) AndAlso hshFeatures.Item(sFeatureCode).Contains(sBrowserCode))
			Catch ex As Exception
				Throw ex
			End Try
		End Function

		Public Shared Function CheckFeature(ByVal sResourceId As String, ByVal sFeatureCode As String, ByVal bMobile As Boolean) As Boolean
			Try
				' Mobile callers are always checked with the IE code, whatever their real browser.
				If bMobile Then
					Return CheckFeature(sResourceId, sFeatureCode, IE)
				End If
				Return CheckFeature(sResourceId, sFeatureCode, GetBrowserCode())
			Catch ex As Exception
				Throw ex
			End Try
		End Function

		Public Shared Function CheckFeature(ByVal sResourceId As String, ByVal sFeatureCode As String, ByVal bMobile As Boolean, ByVal bBypassBrowser As Boolean) As Boolean
			Try
				' With bBypassBrowser set, the IE code is used regardless of the request's
				' browser.
				If bBypassBrowser Then
					Return CheckFeature(sResourceId, sFeatureCode, IE)
				End If
				Return CheckFeature(sResourceId, sFeatureCode, GetBrowserCode())
			Catch ex As Exception
				Throw ex
			End Try
		End Function

		''' <summary>
		''' Check if particular admin feature applies across all resources currently in the cache
		''' </summary>
		''' <param name="sResourceId"></param>
		Public Shared Function CheckAdminFeature(ByVal sResourceId As String) As Boolean
			Dim sUserId As String = sResourceId.ToUpper.Replace("{", String.Empty).Replace("}", String.Empty)
			Try
				Dim userFeatures As Dictionary(Of String, String) = MemCache(Of Dictionary(Of String, String)).CacheGet(sUserId, CacheRegion.ResourceFeature, False, CacheSerializer.Json)
				If (userFeatures Is Nothing) Then
					userFeatures = GetData(sUserId)
				End If
				' True when any feature was loaded with its admin flag, which InsertIntoCache
				' marks with "|A"; the browser is not considered, and a user with no features gets
				' False.
				For Each featureCode As KeyValuePair(Of String, String) In userFeatures
					If featureCode.Value.Contains("|A") Then
						Return True
					End If
				Next
			Catch ex As Exception
				Throw ex
			End Try
			Return False
		End Function

		''' <summary>
		''' Check whether the user has rights over more than one permission. For example, Old Feature, Old Feature&New Feature, 
		''' New Feature.
		''' </summary>
		''' <param name="sResourceId">resource id</param>
		''' <param name="sFeatureCodes">Feature code list delimited by &</param>
		'''	<example><code language="vb.net">
		'''     ' one feature code
		'''	    Assert.IsTrue(FeatureCache.CheckFeatures(Resource1.ResourceId, "B073"))
		''' 
		'''     ' Feature codes list
		'''     Assert.IsTrue(FeatureCache.CheckFeatures(Resource1.ResourceId, "B073;B364"))
		'''     Assert.IsTrue(FeatureCache.CheckFeatures(Resource1.ResourceId, "B364;B073"))
		'''     Assert.IsTrue(FeatureCache.CheckFeatures(Resource1.ResourceId, "B073;B364&B073"))
		'''     Assert.IsFalse(FeatureCache.CheckFeatures(Resource1.ResourceId, "B364"))
		'''     Assert.IsTrue(FeatureCache.CheckFeatures(Resource1.ResourceId, "B065,B073;B364&B073")) 'B065,B073 count as two features
		''' </code></example>
		Public Shared Function CheckFeatures(ByVal sResourceId As String, ByVal sFeatureCodes As String) As Boolean
			' "B065,B073;B364&B073" splits into alternatives "B065", "B073" and "B364&B073"; the
			' result is True once one alternative holds, and every code joined by "&" must hold
			' together.
			Dim i, j As Integer
			Dim bSuccess, bResult As Boolean
			Dim sFeatureCode(), sFeatureArray() As String
			' Resolved once so every code in the list is checked against the same browser.
			Dim sBrowserCode As String = GetBrowserCode()

			'if the sFeatureCode is null or empty, return true
			If sFeatureCodes.Length = 0 Then Return True

			'set multiple seperator to ";"
			sFeatureArray = Split(sFeatureCodes.Replace(",", ";"), ";")

			' Empty segments from ";;" or a trailing ";" are skipped; if every segment is empty
			' the result is False, while an empty string returns True.
			For i = 0 To UBound(sFeatureArray)
				If sFeatureArray(i).Length >= 1 Then
					bSuccess = True

					'split the pattern by "&": they need happen simultaneously
					sFeatureCode = Split(sFeatureArray(i), "&")
					For j = 0 To UBound(sFeatureCode)
						If sFeatureCode(j).Length >= 1 Then
							If CheckFeature(sResourceId, sFeatureCode(j), sBrowserCode) = False Then
								bSuccess = False
								Exit For
							End If
						End If
					Next

					'If all the features in a pattern are echeck true, then success
					If CheckFeature(sResourceId, sFeatureArray(i), sBrowserCode) Then
						bResult = True
						Exit For
					Else
						' bResult is still False here, so this takes bSuccess; the loop stops at
						' the first alternative that holds.
						bResult = bResult Or bSuccess
						If bResult Then Exit For
					End If
				End If
			Next

			Return bResult
		End Function

		''' <summary>
		''' Get all the features with certain resource.
		''' </summary>
		''' <param name="sResourceID"></param>
		''' <returns>HashTable that contains all features with the special resource. </returns>
		''' <remarks>
		''' NOT thread-safe. 
		''' It need outer loop for more than one loading since the resource has many features.
		''' <example>
		'''     While (rd.Read())
		'''          features = FeatureCache.GetResourceFeatures(rd.Item("ResourceId").ToString)
		'''     End While
		''' </example>
		''' </remarks>
		Public Shared Function GetResourceFeatures(ByVal sResourceID As String, Optional ByVal bFromMobile As Boolean = False) As Hashtable
			' Keys are the feature codes enabled for the current browser, each mapped to True;
			' features for other browsers are absent rather than False.
			Dim hsResult As New Hashtable
			Dim sBrowserCode As String = GetBrowserCode()

			Try
				Dim sUserId As String = sResourceID.ToUpper.Replace("{", String.Empty).Replace("}", String.Empty)
				'get dictionary
				Dim features As Dictionary(Of String, String) = MemCache(Of Dictionary(Of String, String)).CacheGet(sUserId, CacheRegion.ResourceFeature, False, CacheSerializer.Json)
				If (features Is Nothing) Then
					features = GetData(sUserId)
				End If
				For Each feature As KeyValuePair(Of String, String) In features
					If feature.Value.Contains(sBrowserCode) Then
						hsResult.Add(feature.Key, True)
					End If
				Next
				Return hsResult
			Catch ex As Exception
				Throw ex
			End Try
		End Function

		''' <summary>
		''' Get resource features from a feature list with one resource that exist or not
		''' </summary>
		''' <param name="sResourceId"></param>
		''' <param name="sFeatureList"></param>
		Public Shared Function GetResourceFeatures(ByVal sResourceId As String, ByVal sFeatureList As String, _
				   Optional ByVal bFromMobile As Boolean = False) As List(Of String)
			Dim sBrowserCode As String = GetBrowserCode()

			Try
				Dim sUserId As String = sResourceId.ToUpper.Replace("{", String.Empty).Replace("}", String.Empty)
				Dim features As Dictionary(Of String, String) = MemCache(Of Dictionary(Of String, String)).CacheGet(sUserId, CacheRegion.ResourceFeature, False, CacheSerializer.Json)
				If (features Is Nothing) Then
					features = GetData(sUserId)
				End If
				' Intersect compares exactly, so list entries must match the codes' case with no
				' spaces: "B073, B364" does not find "B364". Duplicates in the list come back
				' once.
				Return (From feature In features Where feature.Value.Contains(sBrowserCode) Select _
				   feature.Key).ToList.Intersect(sFeatureList.Split(","c)).ToList
			Catch ex As Exception
				Throw ex
			End Try
		End Function

		'======== Private functions (open to subclass) ==========

		''' <summary>
		''' Check if the record in Cache
		''' </summary>
		''' <param name="ResourceId">Insert Id</param>
		''' <returns></returns>
		''' <remarks>
		''' [SharedFramework]
		''' Part of the cache service 
		''' </remarks>
		Protected Shared Function IsDataInCache(ByVal ResourceId As String) As Dictionary(Of String, String)
			' Returns Nothing on a miss; ResourceId must already be upper-cased with braces
			' removed, or the entry is not found.
			Return MemCache(Of Dictionary(Of String, String)).CacheGet(ResourceId, CacheRegion.ResourceFeature, False, CacheSerializer.Json)
		End Function

		''' <summary>
		''' No request or an unknown browser gives Tablet_Generic under the forceTablet cookie, else
		''' IE. For Firefox, Safari and Chrome a tablet user agent wins over the cookie, and the
		''' cookie wins over the desktop code.
		''' </summary>
		Private Shared Function GetBrowserCode() As String
			Dim httpContext As HttpContext = HttpContext.Current
			Dim tabletMode As Boolean = False
			Dim browserName As String

			If httpContext IsNot Nothing Then
				' Only the exact value "1" turns tablet mode on.
				If httpContext.Request.Cookies.Get("forceTablet") IsNot Nothing Then
					If httpContext.Request.Cookies.Get("forceTablet").Value = "1" Then
						tabletMode = True
					End If
				End If
			End If

			' During integration testing, the browser may not be recognizable. 
			' In this case, we assume it's a supported browser and simulate
			' as much of its browser characteristics as possible.
			If httpContext Is Nothing OrElse httpContext.Request.Browser.Browser = "Unknown" Then
				If tabletMode Then
					Return Tablet_Generic
				Else
					Return IE
				End If
			Else
				' Upper-cased so the Case labels below match however the browser name is
				' capitalised.
				browserName = httpContext.Request.Browser.Browser.ToUpper()
			End If

			Select Case browserName
				' IE is never tested for a tablet user agent; only the cookie can make it
				' Tablet_Generic.
				Case "IE", "INTERNETEXPLORER" 'obviously can't have "TABLET" on it because it isn't running any of the tablet chrome/safari. 
					If tabletMode Then
						Return Tablet_Generic
					Else
						Return IE
					End If
				Case "FIREFOX"
					If Utility.IsTablet(httpContext.Request.UserAgent) Then
						Return Tablet_FireFox
					Else
						If tabletMode Then
							Return Tablet_Generic
						Else
							Return FireFox
						End If
					End If
				Case "SAFARI"
					If Utility.IsTablet(httpContext.Request.UserAgent) Then
						Return Tablet_Safari
					Else
						If tabletMode Then
							Return Tablet_Generic
						Else
							Return Safari
						End If
					End If
				Case "CHROME"
					If Utility.IsTablet(httpContext.Request.UserAgent) Then
						Return Tablet_Chrome
					Else
						If tabletMode Then
							Return Tablet_Generic
						Else
							Return Chrome
						End If
					End If
				Case Else
					Return "X" 'not a browser code, just a placeholder that means our browser isn't supported. 
			End Select
		End Function

		''' <summary>
		''' Get data from cache and insert it if it isn't there
		''' </summary>
		''' <param name="ResourceId"></param>
		Private Shared Function GetData(ByVal ResourceId As String) As Dictionary(Of String, String)
			' There is no lock; two requests that miss at once can both query the database and
			' both put the entry.
			Dim hshFeatures As Dictionary(Of String, String) = IsDataInCache(ResourceId)

			If hshFeatures Is Nothing Then
				hshFeatures = InsertIntoCache(ResourceId)
			End If

			Return hshFeatures
		End Function

		''' <summary>
		''' Insert a record into Cache, if not allowed to evict, 
		''' Change this flag to False, and it will be evicted based on  
		''' Cache expiration logic.
		''' </summary>
		''' <param name="ResourceId">Insert Id</param>
		''' <remarks>
		''' As soon as there is a change in the aspect, it will pull from
		''' Data base again
		'''</remarks>
		Private Shared Function InsertIntoCache(ByVal ResourceId As String) As Dictionary(Of String, String)
			' A user with no rows still gets an empty dictionary, which is cached and returned.
			Dim hshFeatures As New Dictionary(Of String, String)

			Try
				'get all features from database
				Using cmd As New DBAccess
					Dim params As New ArrayList
					' SqlGuid throws for a ResourceId that is not a GUID string; callers have
					' already stripped the braces.
					params.Add(New CPDBParameter("@UserID", DbType.Guid, New System.Data.SqlTypes.SqlGuid(ResourceId)))
					' Filtering by browser happens in memory against the returned letters.
					params.Add(New CPDBParameter("@BrowserCode", DbType.String, DBNull.Value))  'Cannot send null for string

					' CloseConnection closes the connection when the reader is disposed.
					Using rd As IDataReader = cmd.ExecuteReader("FindAllFeaturesByResource", params, CommandType.StoredProcedure, CommandBehavior.CloseConnection, 0)
						'adding dictionary
						While rd.Read()
							' Column 0 is the feature code, column 1 its browser letters, column 2
							' the admin flag that appends "|A". A repeated feature code makes Add
							' throw, and nothing is cached.
							hshFeatures.Add(rd.GetString(0), rd.GetString(1) & IIf(rd.GetBoolean(2), "|A", ""))
						End While
					End Using
				End Using

				'put dictionary into cache
				hshFeatures.CachePut(ResourceId, CacheRegion.ResourceFeature, Nothing, False, False, CacheSerializer.Json)

			Catch ex As Exception
				Throw ex
			End Try

			Return hshFeatures
		End Function

		''' <summary>
		''' To describe resource info that notify to the observers
		''' </summary>
		Public Structure ResourceInfo
			Public FeatureCode As String
			Public ResourceId As String
		End Structure

	End Class
End Namespace
