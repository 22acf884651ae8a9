Imports System.Configuration
Imports System.Text
Imports System.Web
Imports System.Web.SessionState
Imports System.Linq
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.CPCache

''' <summary>
''' This class is meant to be instantiated once by the Process and contains all needed Properties for the users language, Code and color.
''' </summary>
''' <remarks>
''' Methods contained in this class rely on first setting the SQLSettings, CompanyProfile and Provider settings
''' as wouldbe done in the web.config file.
''' </remarks>
Public Class Globalization

    ''' <summary>
    ''' These fields hold the locale picked by CP_SetLocale. Apart from CompanyProfile, they stay
    ''' empty until that method runs.
    ''' </summary>
    Public bDBCS As Integer = 0
    Public CodeId As String = String.Empty
    Public ColorId As String = String.Empty
    Public CompanyProfile As String = String.Empty
    Public LangId As String = String.Empty
    Public TypeSize As String = String.Empty
    Public usrLCID As String = String.Empty


#Region "Private Declarations"
    Private m_EventLogSource As String = "Albezo"
    Private UniCodeId As String = String.Empty
    Private _bGlobalDebug As Boolean
    Private _sCompanyProfile As String
    Private _sConnection As String
    Private _sProvider As String

#End Region


#Region "Constructors"
    ''' <summary>
    ''' This method reads the <appSettings> element from the application's configuration file()
    ''' looking for all the settings it understands. 
    ''' These settings include CompanyProfile, SQLSettings, Provider
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' Reads CompanyProfile, Provider, SQLSettings and GlobalDebug from appSettings. Provider
        ' and SQLSettings stay Nothing when their keys are absent.
        GetServerSettings()
    End Sub

    ''' <summary>
    ''' Call this method to instantiate this class
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal sProvider As String, ByVal sSQLSetting As String, ByVal sCompanyProfile As String)

        ' Let's save these settings in memory for future use
        _sCompanyProfile = sCompanyProfile
        _sProvider = sProvider
        _sConnection = sSQLSetting

        ' Get Global Debug Setting
        Boolean.TryParse(ConfigurationManager.AppSettings("GlobalDebug"), _bGlobalDebug)

        ' Nothing becomes an empty string, so the "ITD" comparisons and UCase calls always receive
        ' a string.
        If (_sCompanyProfile Is Nothing) Then
            _sCompanyProfile = ""
        End If
        CompanyProfile = _sCompanyProfile
    End Sub

#End Region

#Region "Public Methods"


    ''' <summary>
    ''' Populate Locale based on header information
    ''' </summary>
    ''' <param name="strAcceptLanguage"></param>
    ''' <param name="enforceUnilingual"></param>
    ''' <remarks>Populate Locale based on header information HTTP_ACCEPT_LANGUAGE</remarks>
    Public Sub CP_SetLocale(ByVal strAcceptLanguage As String, ByVal enforceUnilingual As Boolean)
        Dim languages As String()
        If (strAcceptLanguage IsNot Nothing) Then
            ' Only the first comma-separated entry is kept, lowercased. "en-US,fr;q=0.8" gives
            ' "en-us". A ";q=" suffix on that first entry stays attached.
            languages = strAcceptLanguage.ToLower().Split(","c)
            If languages.Length > 0 Then
                strAcceptLanguage = languages(0).ToLower()
            End If
        End If
        ' SetUILanguages takes the language ByRef and, when the full tag is not configured,
        ' shortens it to the part before the first dash ("fr-ca" becomes "fr").
        If (SetUILanguages(strAcceptLanguage) = 0) Then
            If (SetUIDefaultLanguage() = 0) Then
                usrLCID = 1033
                LangId = "E"
                CodeId = "USA"
            End If
        End If
        ' The font table is keyed by upper-case LangId. With no entry, TypeSize falls back to
        ' "9pt".
        If (SetUIFontSizeAndUnilingual(UCase(LangId)) = 0) Then
            TypeSize = "9pt"
        End If
        ColorId = "DEF"


        ' Unilingual mode can overwrite LangId, CodeId and TypeSize. It must therefore run after
        ' the browser-based choices, and before the culture is built.
        If (enforceUnilingual) Then
            SetUnilingualUI()
        End If

        Dim bestMatchingCulture As System.Globalization.CultureInfo

        ' usrLCID must hold a number. A non-numeric value throws here, outside the Try below.
        Dim mLCID As Integer = CType(usrLCID, Integer)
        Try

            ' An LCID unknown to CultureInfo throws an ArgumentException subclass and falls back
            ' to 1033.
            bestMatchingCulture = New System.Globalization.CultureInfo(mLCID)

        Catch ex As ArgumentException
            mLCID = 1033
            Try
                bestMatchingCulture = New System.Globalization.CultureInfo(mLCID)
            Catch ex2 As Exception
                Throw New Exception(ex2.Message)
            End Try
        End Try
        Dim currentThread As Threading.Thread = Threading.Thread.CurrentThread

        ' A neutral culture (language without region) is replaced by a specific one built from the
        ' chosen culture's name. For example "fr" gives fr-FR.
        If (bestMatchingCulture.IsNeutralCulture) Then
            currentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(bestMatchingCulture.Name)
            currentThread.CurrentUICulture = System.Globalization.CultureInfo.CreateSpecificCulture(bestMatchingCulture.Name)
        Else
            currentThread.CurrentCulture = bestMatchingCulture
            currentThread.CurrentUICulture = bestMatchingCulture
        End If
        currentThread = Nothing

    End Sub

    ''' <summary>
    ''' Populate Locale based on header information
    ''' </summary>
    ''' <param name="strAcceptLanguage"></param>
    ''' <remarks>Populate Locale based on header information HTTP_ACCEPT_LANGUAGE</remarks>
    Public Sub CP_SetLocale(ByVal strAcceptLanguage As String)
        ' Matches CP_SetLocale(String, Boolean) called with True. This overload always applies
        ' unilingual mode.
        Dim languages As String()
        If (strAcceptLanguage IsNot Nothing) Then
            languages = strAcceptLanguage.ToLower().Split(","c)
            If languages.Length > 0 Then
                strAcceptLanguage = languages(0).ToLower()
            End If
        End If
        If (SetUILanguages(strAcceptLanguage) = 0) Then
            If (SetUIDefaultLanguage() = 0) Then
                usrLCID = 1033
                LangId = "E"
                CodeId = "USA"
            End If
        End If
        If (SetUIFontSizeAndUnilingual(UCase(LangId)) = 0) Then
            TypeSize = "9pt"
        End If
        ColorId = "DEF"
        ' Always runs here, unlike the two-argument overload, where it depends on
        ' enforceUnilingual.
        SetUnilingualUI()

        Dim bestMatchingCulture As System.Globalization.CultureInfo

        Dim mLCID As Integer = CType(usrLCID, Integer)
        Try

            bestMatchingCulture = New System.Globalization.CultureInfo(mLCID)

        Catch ex As ArgumentException
            mLCID = 1033
            Try
                bestMatchingCulture = New System.Globalization.CultureInfo(mLCID)
            Catch ex2 As Exception
                Throw New Exception(ex2.Message)
            End Try
        End Try
        Dim currentThread As Threading.Thread = Threading.Thread.CurrentThread

        If (bestMatchingCulture.IsNeutralCulture) Then
            currentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(bestMatchingCulture.Name)
            currentThread.CurrentUICulture = System.Globalization.CultureInfo.CreateSpecificCulture(bestMatchingCulture.Name)
        Else
            currentThread.CurrentCulture = bestMatchingCulture
            currentThread.CurrentUICulture = bestMatchingCulture
        End If
        currentThread = Nothing

    End Sub


    ''' <summary>
    ''' This function uses the F_GetCaption function in the database to retrieve the result of the function.
    ''' </summary>
    ''' <param name="TitleDefType">
    ''' The titleDefType parameter must exist in the TitleDefinitionType.TitleDefinitionType field.  Anything else will cause the function to fail.
    ''' </param>
    ''' <param name="TitleItem">
    ''' The titleItems parameter is the item associated to the titleDefinitionType.  There is no constraint on the value of the titleitem since it 
    ''' is associated to the type rather than the database.  If titleItem is longer than 100 characters it must be pre-truncated by the caller.
    ''' </param>
    ''' <remarks></remarks>
    Public Function GetCaption(ByVal TitleDefType As String, ByVal TitleItem As String) As String

        Dim sTitleDescription As String = String.Empty
        Dim oTitleDescription As Object
        Dim sUseITDFlag As String = String.Empty

        'Set the use itd flag if the company profile is ITD
        sUseITDFlag = "0"
        ' This ITD test ignores case. The PageContent queries below compare with = "ITD" and are
        ' case-sensitive.
        If UCase(_sCompanyProfile) = "ITD" Then
            sUseITDFlag = "1"
        End If

        Try
            ' Len treats Nothing as 0, so null arguments also skip the query and give an empty
            ' string. LangId must already be set by CP_SetLocale.
            If Len(LangId) > 0 And Len(TitleDefType) > 0 And Len(TitleItem) > 0 Then
                Using oDBAccess As New DataAccess.DBAccess(_sConnection, "SqlClient")
                    ' Values are embedded as literals with single quotes doubled; "O'Brien"
                    ' becomes 'O''Brien'. The ITD flag is sent unquoted as 0 or 1.
                    oTitleDescription = oDBAccess.ExecuteScalar(String.Format("SELECT dbo.F_GetCaption( '{0}', '{1}', '{2}', {3}) as Caption", Replace(LangId, "'", "''"), Replace(TitleDefType, "'", "''"), Replace(TitleItem, "'", "''"), sUseITDFlag), Nothing)

                    If Not oTitleDescription Is Nothing Then
                        sTitleDescription = CType(oTitleDescription, String)
                    End If
                End Using
            End If
        Catch ex As Exception
            ' The new exception carries the caught message and the caught exception's
            ' InnerException, not the caught exception itself, so its type and stack trace are not
            ' kept.
            Throw New Exception(ex.Message, ex.InnerException)
        End Try

        Return (sTitleDescription)
    End Function

    ''' <summary>
    ''' A new function that performs at most a single trip to the database, but can translate multiple values.
    ''' </summary>
    ''' <param name="TitleDefType">
    ''' string of all titleDefinitionTypes.  It can be either a string array, comma separated list or passed as a single string variable.
    ''' </param>
    ''' <returns>
    ''' A hashtable of key/value pairs or null on error
    ''' </returns>
    ''' <remarks>
    ''' Key will be TitleDefinitionType value preceeded by "-" to separate namespace and the actual value.
    ''' </remarks>
    Public Function GetCaptions(ByVal ParamArray TitleDefType() As Object) As Hashtable
        ' Each argument must hold a String array. Element 0 is the title definition type, and the
        ' whole array, element 0 included, forms the Item IN list. {"Status","A","B"} gives keys
        ' "Status-A" and "Status-B".
        Dim htReturn As New Hashtable
        Dim sSql As StringBuilder
        Dim sTitleDefTypes() As String
        Dim sUseITDFlag As String = String.Empty

        'Set the use itd flag if the company profile is ITD
        sUseITDFlag = "0"
        If UCase(_sCompanyProfile) = "ITD" Then
            sUseITDFlag = "1"
        End If

        Try
            ' No arguments returns Nothing rather than an empty table.
            If TitleDefType.GetUpperBound(0) = -1 Then Return Nothing

            Using oDBAccess As New DataAccess.DBAccess(_sConnection, "SqlClient")
                Dim oDBParams As New ArrayList

                Dim ubDefType As Integer = TitleDefType.GetUpperBound(0)

                For iCount As Integer = 0 To ubDefType
                    sTitleDefTypes = TitleDefType(iCount)

                    ' Arrays holding only the type produce no query and no keys.
                    If sTitleDefTypes.Length - 1 > 0 Then
                        sSql = New StringBuilder
                        sSql.Append("SELECT Item, dbo.F_GetCaption( '" & Replace(LangId, "'", "''") & "', TitleDefinitionType, Item, " & sUseITDFlag & ") as Caption FROM TitleDefinitionDescription WHERE  TitleDefinitionType = ?")
                        sSql.AppendFormat(" AND Item IN ({0})", ToSqlLiteralList(sTitleDefTypes))

                        oDBParams.Clear()
                        oDBParams.Add(New CPDBParameter("@TitleDefinitionType", DbType.String, TitleDefType(iCount)(0)))
                        Using idrData As IDataReader = oDBAccess.ExecuteReader(sSql.ToString, oDBParams, CommandType.Text, CommandBehavior.CloseConnection)

                            Do While idrData.Read
                                ' Add throws on a repeated key. Any failure, this one included,
                                ' makes the whole result Nothing.
                                htReturn.Add(TitleDefType(iCount)(0) & "-" & idrData.GetString(0), idrData.GetString(1))
                            Loop
                        End Using
                    End If

                Next
            End Using
        Catch ex As Exception
            ' Errors are swallowed here. Callers see only Nothing, never the exception.
            htReturn = Nothing
        End Try

        Return (htReturn)
    End Function

    ''' <summary>
    ''' Returns a single string given the key <paramref name="pageContentId" />.
    ''' </summary>
    ''' <param name="langId"></param>
    ''' <param name="codeId"></param>
    ''' <param name="pageContentId"></param>
    ''' <returns></returns>
    ''' <remarks>Utilizes default string</remarks>
    Public Function GetDString(ByVal langId As String, ByVal codeId As String, ByVal pageContentId As String, ByVal ParamArray DString() As String) As String

        ' When the id is missing or the lookup failed, the base string is empty and the result is
        ' an empty string.
        Return (DoStringReplacement(GetStringFromCacheOrDB(_bGlobalDebug, langId, codeId, pageContentId), DString))

    End Function

    ''' <summary>
    ''' Returns a single string given the key <paramref name="pageContentId" />.
    ''' </summary>
    ''' <param name="langId"></param>
    ''' <param name="codeId"></param>
    ''' <param name="oHttpSessionState"></param>
    ''' <param name="pageContentId"></param>
    ''' <returns></returns>
    ''' <remarks>Utilizes default strings</remarks>
    Public Function GetDString(ByVal langId As String, ByVal codeId As String, ByVal oHttpSessionState As HttpSessionState, ByVal pageContentId As String, ByVal ParamArray DString() As String) As String

        Dim bIsDebug As Boolean = False
        ' Placeholder mode is on when the session value "PageContentIdDisplay" reads "1" or when
        ' GlobalDebug is true. Placeholders look like "X-123", or "FX-123" for language "F".
        If Not oHttpSessionState Is Nothing AndAlso Not oHttpSessionState.Item("PageContentIdDisplay") Is Nothing AndAlso oHttpSessionState.Contents("PageContentIdDisplay").ToString = "1" Then
            bIsDebug = True
        End If

        If _bGlobalDebug = True Then bIsDebug = True
        Return (DoStringReplacement(GetStringFromCacheOrDB(bIsDebug, langId, codeId, pageContentId), DString))

    End Function

    ''' <summary>
    ''' Returns the key/value pairs given the key <paramref name="pageContentIds" />.
    ''' </summary>
    ''' <returns>Dictionary or Hashtable</returns>
    ''' <remarks>Returns default strings if errors occur</remarks>
    Public Function GetDStrings(ByVal langId As String, ByVal codeId As String, ByVal ParamArray pageContentIds() As Object) As Hashtable

        ' Each element must be a String array: the id first, then its replacement values.
        Return GetDStringsFromCacheOrDB(_bGlobalDebug, langId, codeId, pageContentIds)

    End Function

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="langId"></param>
    ''' <param name="codeId"></param>
    ''' <param name="oHttpSessionState"></param>
    ''' <param name="pageContentIds"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDStrings(ByVal langId As String, ByVal codeId As String, ByVal oHttpSessionState As HttpSessionState, ByVal ParamArray pageContentIds() As Object) As Hashtable

        Dim bIsDebug As Boolean = False
        If Not oHttpSessionState Is Nothing AndAlso Not oHttpSessionState.Item("PageContentIdDisplay") Is Nothing AndAlso oHttpSessionState.Contents("PageContentIdDisplay").ToString = "1" Then
            bIsDebug = True
        End If

        If _bGlobalDebug = True Then bIsDebug = True
        Return GetDStringsFromCacheOrDB(bIsDebug, langId, codeId, pageContentIds)

    End Function

    ''' <summary>
    ''' Returns a single string given the key <paramref name="pageContentId" />.
    ''' </summary>
    ''' <param name="langId"></param>
    ''' <param name="codeId"></param>
    ''' <param name="pageContentId"></param>
    ''' <returns>String</returns>
    ''' <remarks>Returns default string if errors occur</remarks>
    Public Function GetString(ByVal langId As String, ByVal codeId As String, ByVal pageContentId As String) As String

        Return GetStringFromCacheOrDB(_bGlobalDebug, langId, codeId, pageContentId)

    End Function

    ''' <summary>
    ''' This function returns the Lookup value for the strings with the <paremref name="pageContentId" />.
    ''' </summary>
    ''' <param name="langId"></param>
    ''' <param name="codeId"></param>
    ''' <param name="pageContentId"></param>
    ''' <returns>String</returns>
    ''' <remarks>
    ''' Returns default strings if errors occur
    ''' The PageContent table in CPINT is seeded to contain the string for translation purposes
    ''' The use of PageContent table is not recommended for normal application usage moving on 
    ''' The intended purpose for this function is to look up the actual string in the PageContent table when a page content ID is given.
    ''' This function can also be called to lookup the actual strings of a known middle tier string.
    ''' </remarks>
    Public Function GetStringLookUp(ByVal langId As String, ByVal codeId As String, ByVal pageContentId As String) As String

        ' Nothing arguments throw NullReferenceException, and empty ones throw ArgumentException.
        ' codeId is checked but not used by the query.
        If langId.Length = 0 OrElse codeId.Length = 0 OrElse pageContentId.Length = 0 Then
            Throw New System.ArgumentException("Invalid argument is passed to GetString() method")
        End If

        Dim pc_Content As String = Nothing
        Try
            Using odbAccess As New DBAccess(_sConnection, "SqlClient")

                Dim odbParams As New ArrayList
                odbParams.Add(New CPDBParameter("@Language", DbType.String, langId))
                ' The id is sent as DbType.Int32, so it must hold an integer.
                odbParams.Add(New CPDBParameter("@PageContentId", DbType.Int32, pageContentId))

                Using idrData As IDataReader = odbAccess.ExecuteReader(String.Format("SELECT dbo.F_GetStringLookup(?, ?, {0}) AS ContentShort", IIf(_sCompanyProfile = "ITD", "1", "0")), _
                                                odbParams, CommandType.Text, CommandBehavior.CloseConnection)
                    odbParams = Nothing
                    ' No row gives the placeholder "X-<id>" for English or "<LANG>X-<id>"
                    ' otherwise; for example "F" with 12 gives "FX-12".
                    If idrData.Read Then
                        pc_Content = idrData.GetString(0)
                    Else
                        If langId.ToUpper() = "E" Then
                            pc_Content = "X-" & pageContentId
                        Else
                            pc_Content = langId.ToUpper & "X-" & pageContentId
                        End If
                    End If
                End Using

            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
        Return pc_Content

    End Function


    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="langId"></param>
    ''' <param name="codeId"></param>
    ''' <param name="pageContentId"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' PageContentId is no longer validated as a numeric value.</remarks>
    Public Function GetStrings(ByVal langId As String, ByVal codeId As String, ByVal ParamArray pageContentId() As String) As Hashtable

        Return GetStringsFromCacheOrDB(_bGlobalDebug, langId, codeId, pageContentId)

    End Function


    ''' <summary>
    ''' This method makes a call to get the key/value strings.  Since the call will be cached, there is no reason to
    ''' worry about global bDDebug parameter.
    ''' </summary>
    ''' <param name="langId"></param>
    ''' <param name="codeId"></param>
    ''' <param name="oHttpSessionState"></param>
    ''' <param name="pageContentId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetStrings(ByVal langId As String, ByVal codeId As String, ByVal oHttpSessionState As HttpSessionState, ByVal ParamArray pageContentId() As String) As System.Collections.Hashtable

        If Not oHttpSessionState Is Nothing AndAlso Not oHttpSessionState.Item("PageContentIdDisplay") Is Nothing AndAlso oHttpSessionState.Contents("PageContentIdDisplay").ToString = "1" Then
        End If
        Return (GetStringsFromCacheOrDB(_bGlobalDebug, langId, codeId, pageContentId))

    End Function

    ''' <summary>
    ''' Same as GetStrings except it returns the dataset after executing the query.
    ''' </summary>
    ''' <remarks>
    ''' PageContentId is no longer validated as a numeric value.</remarks>
    ''' <param name="langId"></param>
    ''' <param name="codeId"></param>
    ''' <param name="pageContentId"></param>
    ''' <returns></returns>
    Public Function GetStringsEx(ByVal langId As String, ByVal codeId As String, ByVal ParamArray pageContentId() As String) As DataSet

        ' Or evaluates every test, so a Nothing language, code or id array throws
        ' NullReferenceException before the ArgumentException is reached.
        If langId.Length = 0 Or codeId.Length = 0 Or pageContentId.GetLength(0) = 0 Then
            Throw New System.ArgumentException("Invalid argument is passed to GetStringsEx() method")
        End If

        Dim dsContent As DataSet = New DataSet
        Dim sqlStr As New StringBuilder
        Try
            With sqlStr
                If _sCompanyProfile = "ITD" Then
                    ' Only ids found in PageContent produce rows; no placeholders are added. The
                    ' ITD profile prefers ContentITD over ContentShort.
                    .AppendFormat("SELECT PageContentId, ISNULL(ContentITD, ContentShort) AS ContentShort FROM PageContent  WITH (NOLOCK) WHERE Language = ? AND Code = ? AND PageContentId  IN ({0})", ToSqlLiteralList(pageContentId))
                Else
                    .AppendFormat("SELECT PageContentId, ContentShort FROM PageContent  WITH (NOLOCK) WHERE Language = ? AND Code = ? AND PageContentId  IN ({0})", ToSqlLiteralList(pageContentId))
                End If
            End With

            Using odbAccess As New DBAccess(_sConnection, "SqlClient")

                Dim odbParams As New ArrayList
                odbParams.Add(New CPDBParameter("@Language", DbType.String, langId))
                odbParams.Add(New CPDBParameter("@Code", DbType.String, codeId))
                dsContent = odbAccess.ExecuteDataSet(sqlStr.ToString, odbParams, CommandType.Text, MissingSchemaAction.Add)
                odbParams = Nothing
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try

        Return dsContent
    End Function

    ''' <summary>
    ''' This function returns the Lookup values for the strings with the <paramref name="pageContentId" />.
    ''' </summary>
    ''' <param name="langId"></param>
    ''' <param name="codeId"></param>
    ''' <param name="pageContentId"></param>
    ''' <returns>Hashtable</returns>
    ''' <remarks>
    ''' Returns default strings if errors occur
    ''' The PageContent table in CPINT is seeded to contain the string for translation purposes
    ''' The use of PageContent table is not recommended for normal application usage moving on 
    ''' The intended purpose for this function is to look up the actual string in the PageContent table when a page content ID is given.
    ''' This function can also be called to lookup the actual strings of a known middle tier string.
    ''' PageContentId is no longer validated as a numeric value.</remarks>
    Public Function GetStringsLookUp(ByVal langId As String, ByVal codeId As String, ByVal ParamArray pageContentId() As String) As Hashtable

        If langId.Length = 0 Or codeId.Length = 0 Or pageContentId.GetLength(0) = 0 Then
            Throw New System.ArgumentException("Invalid argument is passed to GetStrings() method")
        End If
        Dim dicContent As Hashtable = New Hashtable
        Dim sqlStr As StringBuilder
        Dim defaultStrings As String = String.Empty

        Try
            If langId.ToUpper() = "E" Then
                defaultStrings = "X-"
            Else
                defaultStrings = langId.ToUpper() & "X-"
            End If
            ' Placeholders are seeded first, so ids without a row keep "X-<id>" and found rows
            ' overwrite them.
            For Each pcId As String In pageContentId
                dicContent(pcId) = defaultStrings & pcId
            Next

            If _sCompanyProfile = "ITD" Then
                sqlStr = New StringBuilder(String.Format("SELECT PageContentId, ISNULL(dbo.F_GetStringLookup(Language, PageContentId, 1),'') AS ContentShort FROM PageContent  WITH (NOLOCK) WHERE Language = ? AND Code = ? AND PageContentId IN ({0})", ToSqlLiteralList(pageContentId)))
            Else
                sqlStr = New StringBuilder(String.Format("SELECT PageContentId, ISNULL(dbo.F_GetStringLookup(Language, PageContentId, 0),'') AS ContentShort FROM PageContent  WITH (NOLOCK) WHERE Language = ? AND Code = ? AND PageContentId IN ({0})", ToSqlLiteralList(pageContentId)))
            End If

            Using odbAccess As New DBAccess(_sConnection, "SqlClient")

                Dim odbParams As New ArrayList
                odbParams.Add(New CPDBParameter("@Language", DbType.String, langId))
                odbParams.Add(New CPDBParameter("@Code", DbType.String, codeId))
                Using idrData As IDataReader = odbAccess.ExecuteReader(sqlStr.ToString, _
                                                    odbParams, CommandType.Text, CommandBehavior.CloseConnection)

                    Do While idrData.Read()
                        ' The indexer overwrites instead of throwing on repeats. A key read from a
                        ' numeric column, such as "7" for id "007", leaves the original
                        ' placeholder beside it.
                        dicContent(CType(idrData.GetValue(0), String)) = idrData.GetString(1)
                    Loop
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
        Return dicContent
    End Function

    ''' <summary>
    ''' This function returns the Lookup values for the strings with the <paramref name="pageContentId" />.
    ''' </summary>
    ''' <param name="langId"></param>
    ''' <param name="codeId"></param>
    ''' <param name="oHttpSessionState"></param>
    ''' <param name="pageContentId"></param>
    ''' <returns>Hashtable</returns>
    ''' <remarks>
    ''' Returns default strings if errors occur
    ''' The PageContent table in CPINT is seeded to contain the string for translation purposes
    ''' The use of PageContent table is not recommended for normal application usage moving on 
    ''' The intended purpose for this function is to look up the actual string in the PageContent table when a page content ID is given.
    ''' This function can also be called to lookup the actual strings of a known middle tier string.
    ''' 
    ''' </remarks>
    Public Function GetStringsLookUp(ByVal langId As String, ByVal codeId As String, ByVal oHttpSessionState As HttpSessionState, ByVal ParamArray pageContentId() As String) As Hashtable

        Dim bIsDebug As Boolean = False
        If langId.Length = 0 Or codeId.Length = 0 Or pageContentId.GetLength(0) = 0 Then
            Throw New System.ArgumentException("Invalid argument is passed to GetStrings() method")
        End If
        If Not oHttpSessionState Is Nothing AndAlso _
            Not oHttpSessionState.Item("PageContentIdDisplay") Is Nothing AndAlso _
            oHttpSessionState.Contents("PageContentIdDisplay").ToString = "1" Then
            bIsDebug = True
        End If
        Dim dicContent As Hashtable = New Hashtable
        Dim sqlStr As New StringBuilder
        Dim sWhere As String = String.Empty
        Dim defaultStrings As String = String.Empty
        Try

            If langId.ToUpper() = "E" Then
                defaultStrings = "X-"
            Else
                defaultStrings = langId.ToUpper() & "X-"
            End If
            For Each pcId As String In pageContentId
                dicContent(pcId) = defaultStrings & pcId
            Next

            ' In placeholder mode only the seeded placeholders are returned, with no database
            ' call.
            If Not bIsDebug Then
                With sqlStr
                    If _sCompanyProfile = "ITD" Then
                        .AppendFormat("SELECT PageContentId, ISNULL(dbo.F_GetStringLookup(Language, PageContentId, 1),'') AS ContentShort FROM PageContent  WITH (NOLOCK) WHERE Language = ? AND Code = ? AND PageContentId IN ({0})", String.Join(",", pageContentId.Select(Function(pcId As String) "?")))
                    Else
                        .AppendFormat("SELECT PageContentId, ISNULL(dbo.F_GetStringLookup(Language, PageContentId, 0),'') AS ContentShort FROM PageContent  WITH (NOLOCK) WHERE Language = ? AND Code = ? AND PageContentId IN ({0})", String.Join(",", pageContentId.Select(Function(pcId As String) "?")))
                    End If
                End With

                Using odbAccess As New DBAccess(_sConnection, "SqlClient")

                    Dim odbParams As New ArrayList
                    odbParams.Add(New CPDBParameter("@Language", DbType.String, langId))
                    odbParams.Add(New CPDBParameter("@Code", DbType.String, codeId))
                    For Each pcId As String In pageContentId
                        odbParams.Add(New CPDBParameter("@PageContentId" & odbParams.Count, DbType.String, pcId))
                    Next
                    Using idrData As IDataReader = odbAccess.ExecuteReader(sqlStr.ToString, _
                                                        odbParams, CommandType.Text, CommandBehavior.CloseConnection)
                        odbParams = Nothing
                        Do While idrData.Read()
                            dicContent(CType(idrData.GetValue(0), String)) = idrData.GetString(1)
                        Loop

                    End Using
                End Using
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
        Return dicContent
    End Function

#End Region

#Region "Private Methods"
    Private Class StringLookupRecord
        Friend Enum ResultType
            OK = 0
            NoCategory = 1
            NoValuesFound = 2
            CachingOff = 3
            Undefined = 4
        End Enum

        Friend m_eResultCode As ResultType
        Friend m_oResults As Specialized.StringDictionary

        Public Sub New()
            m_eResultCode = ResultType.Undefined
            m_oResults = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' Builds a comma separated list of quoted SQL string literals from the given values.
    ''' </summary>
    ''' <param name="values">Values to quote.</param>
    ''' <returns>List such as '1','2' with embedded quotes doubled.</returns>
    Private Function ToSqlLiteralList(ByVal values As IEnumerable(Of String)) As String
        ' Example: {"1","O'K"} gives "'1','O''K'". An empty sequence gives an empty string and
        ' therefore an "IN ()" clause, so callers must pass at least one value.
        Return String.Join(",", values.Select(Function(value As String) "'" & Replace(value, "'", "''") & "'"))
    End Function

    ''' <summary>
    ''' Looks for replacement values in the string, replace them and return the new string.
    ''' </summary>
    ''' <param name="baseString">base string that the replacement values need to be done.</param>
    ''' <param name="replacementValues">List of replacement values.</param>
    ''' <returns>final translated string.</returns>
    Private Function DoStringReplacement(ByVal baseString As String, ByVal replacementValues() As String) As String
        ' baseString must not be Nothing, because IndexOf is called on it. GetStringFromCacheOrDB
        ' returns String.Empty rather than Nothing for this reason.
        Dim sTempString As String = baseString
        Dim sVariableKey As String = String.Empty
        Dim iCounter As Integer
        Dim iStartIndex As Integer

        Dim sFirstReplacementKey As String = String.Empty
        Dim sSeconfReplacementKey As String = String.Empty

        sFirstReplacementKey = "ÿxÿ"
        sSeconfReplacementKey = "ÿyÿ"

        ' The first two values fill the markers "ÿxÿ" and "ÿyÿ", and numbered "ÿzNÿ" markers take
        ' the rest. With {"A","B","C"} and an "ÿxÿ" in the text, the result is ÿxÿ=A, ÿyÿ=B,
        ' ÿz1ÿ=C. Without "ÿxÿ" or "ÿyÿ", numbering starts at the first value: ÿz1ÿ=A, ÿz2ÿ=B,
        ' ÿz3ÿ=C.
        If sTempString.IndexOf(sFirstReplacementKey) >= 0 Or sTempString.IndexOf(sSeconfReplacementKey) >= 0 Then
            If replacementValues.Length > 0 Then sTempString = sTempString.Replace(sFirstReplacementKey, replacementValues(0))
            If replacementValues.Length > 1 Then sTempString = sTempString.Replace(sSeconfReplacementKey, replacementValues(1))
            iStartIndex = 2
        Else
            iStartIndex = 0
        End If


        For iCounter = iStartIndex To replacementValues.Length - 1
            sVariableKey = "ÿz" & (iCounter - iStartIndex + 1).ToString & "ÿ"
            sTempString = sTempString.Replace(sVariableKey, replacementValues(iCounter))
        Next

        ' The result is always trimmed, and anchor strings are escaped by ReplaceBrackets.
        Return ReplaceBrackets(sTempString)

    End Function

    ''' <summary>
    ''' Returns a collection of string for multiple pageContentIds
    ''' </summary>
    ''' <param name="pageContentIds">
    ''' pageContentids array: array content PageContentId and all necessary replacement values. First element has to be PageContentId.
    ''' </param>
    ''' <returns>Key/Value Hashtable</returns>
    ''' <remarks>Returns default strings</remarks>
    Private Function GetDStringsFromCacheOrDB(ByVal useDefaultStrings As Boolean, ByVal langID As String, ByVal codeID As String, ByVal pageContentIds() As Object) As Hashtable

        Dim sPCIDWithoutParams() As String
        sPCIDWithoutParams = CType(Array.CreateInstance(GetType(String), pageContentIds.Length), String())
        For index As Integer = 0 To pageContentIds.Length - 1
            sPCIDWithoutParams(index) = CType(pageContentIds(index), String())(0)
        Next

        Dim htResultSet As Hashtable = GetStringsFromCacheOrDB(useDefaultStrings, langID, codeID, sPCIDWithoutParams)
        Dim htRep As New Hashtable
        For index As Integer = 0 To pageContentIds.Length - 1
            Dim sTempWithParams() As String = CType(pageContentIds(index), String())
            ' Ids passed without replacement values are copied as stored. They skip
            ' DoStringReplacement, and with it the trimming and escaping done by ReplaceBrackets.
            If sTempWithParams.Length > 1 Then
                Dim sOnlyParams() As String
                sOnlyParams = CType(Array.CreateInstance(GetType(String), sTempWithParams.Length - 1), String())
                For index1 As Integer = 1 To sTempWithParams.Length - 1
                    sOnlyParams(index1 - 1) = sTempWithParams(index1)
                Next
                If htResultSet.ContainsKey(sTempWithParams(0)) Then
                    htRep(sTempWithParams(0)) = DoStringReplacement(CType(htResultSet.Item(sTempWithParams(0)), String), sOnlyParams)
                Else
                    htRep(sTempWithParams(0)) = htResultSet.Item(sTempWithParams(0))
                End If
            Else
                htRep(sTempWithParams(0)) = htResultSet.Item(sTempWithParams(0))
            End If
        Next

        Return htRep

    End Function

    ''' <summary>
    '''This method reads the <appSettings> element from the application's configuration file()
    ''' looking for all the settings it understands. 
    ''' These settings include CompanyProfile, SQLSettings, Provider
    ''' </summary>
    Private Sub GetServerSettings()
        Try
            ' Let's save these settings in memory for future use
            _sCompanyProfile = ConfigurationManager.AppSettings("CompanyProfile")
            _sProvider = ConfigurationManager.AppSettings("Provider")
            _sConnection = ConfigurationManager.AppSettings("SQLSettings")

            ' Get Global Debug Setting
            Boolean.TryParse(ConfigurationManager.AppSettings("GlobalDebug"), _bGlobalDebug)

            If (_sCompanyProfile Is Nothing) Then
                _sCompanyProfile = ""
            End If
            CompanyProfile = _sCompanyProfile
        Catch ex As System.Configuration.ConfigurationException
            ' Configuration read failures reach callers as ConfigurationErrorsException, with the
            ' original exception as inner.
            Throw New System.Configuration.ConfigurationErrorsException(ex.Message, ex)
        End Try
    End Sub

    Private Function GetStringFromCacheOrDB(ByVal useDefaultString As Boolean, ByVal langID As String, ByVal codeID As String, ByVal pageContentId As String) As String

        ' Returns an empty string when the id is absent or the lookup returned Nothing.
        Dim htReturn As Hashtable = GetStringsFromCacheOrDB(useDefaultString, langID, codeID, New String() {pageContentId})

        If Not htReturn Is Nothing AndAlso htReturn.ContainsKey(pageContentId) Then
            Return CStr(htReturn.Item(pageContentId))
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' perform all caching and retrieving for Browser Strings.  This function performs no
    ''' encoding of the pageContentId list and simply returns what comes from the database.
    ''' This version should probably be used for all future revisions which do not include the
    ''' numeric check.
    ''' </summary>
    ''' <param name="langID"></param>
    ''' <param name="codeID"></param>
    ''' <param name="pageContentId"></param>
    ''' <returns></returns>
    ''' <remarks>perform all caching and retrieving for Browser Strings.  This function performs no
    '''encoding of the pageContentId list and simply returns what comes from the database.
    '''This version should probably be used for all future revisions which do not include the
    '''numeric check.</remarks>
    Private Function GetStringsFromCacheOrDB(ByVal useDefaultStrings As Boolean, ByVal langID As String, ByVal codeID As String, ByVal pageContentId() As String) As Hashtable


        ' This validation is outside the Try, so the ArgumentException reaches the caller. Every
        ' later failure is logged, and the placeholders for all ids are returned instead; that
        ' table is not cached.
        If langID.Length = 0 Or codeID.Length = 0 Or pageContentId.GetLength(0) = 0 Then
            Throw New System.ArgumentException("Invalid argument is passed to GetStrings() method")
        End If
        Dim htResultSet As Hashtable = Nothing
        Dim sCacheKey As String = String.Empty
        Dim defaultStrings As String = String.Empty

        If langID.ToUpper() = "E" Then
            defaultStrings = "X-"
        Else
            defaultStrings = langID.ToUpper() & "X-"
        End If
        Try

            'LINQ for Distinct PageContentIds
            Dim pggetids = pageContentId.Distinct()

            ' Placeholder mode returns keys without touching the cache or the database, so it
            ' never stores placeholders in the cache.
            If useDefaultStrings Then
                htResultSet = New Hashtable
                For Each id As String In pggetids
                    htResultSet.Add(id, defaultStrings & id)
                Next
                Return htResultSet
            Else
                ' The key is lang + code + profile + the hash of the ids joined with "|". For "E",
                ' "USA", "ITD" and ids {"12","40"} it is "EUSAITD" followed by the hash of
                ' "12|40". Order matters, so {"40","12"} is cached under a different key.
                sCacheKey = String.Format("{0}{1}{2}{3}", langID, codeID, _sCompanyProfile, String.Join("|", pggetids).GetHashCode.ToString)

                htResultSet = CPCache.MemCache(Of Hashtable).CacheGet(sCacheKey, CPCache.CacheRegion.Strings, False, CPCache.CacheSerializer.Binary)

                If htResultSet Is Nothing Then

                    htResultSet = New Hashtable

                    Using DBAccess As New DataAccess.DBAccess(_sConnection, "SqlClient")
                        Dim params As New ArrayList
                        params.Add(New CPDBParameter("@LandId", DbType.String, langID))
                        params.Add(New CPDBParameter("@CodeId", DbType.String, codeID))

                        ' ITD reads ContentITD, then ContentShort, then '', so the text column is
                        ' never NULL. Other profiles read ContentShort or ''.
                        Using idrData As IDataReader = DBAccess.ExecuteReader(String.Format("SELECT PageContentId, {0} AS ContentShort FROM PageContent  WITH (NOLOCK) WHERE Language = @LandId AND Code = @CodeId AND PageContentId  IN ({1})", IIf(_sCompanyProfile = "ITD", "ISNULL(ContentITD, ISNULL(ContentShort,''))", "ISNULL(ContentShort,'')"), ToSqlLiteralList(pggetids)), _
                                                    params, CommandType.Text, CommandBehavior.CloseConnection)
                            params = Nothing

                            Do While idrData.Read()
                                ' The key is the integer column turned back into text, so ids must
                                ' be plain integers to match. An id passed as "007" is stored from
                                ' the row as "7", and the default-value loop below then also adds
                                ' "X-007" under the original "007".
                                htResultSet.Add(idrData.GetInt32(0).ToString, idrData.GetString(1))
                            Loop

                            'Add Default Values
                            For Each id As String In pggetids.Except(htResultSet.Keys.Cast(Of String))
                                htResultSet.Add(id, String.Format("{0}{1}", defaultStrings, id))
                            Next

                        End Using
                    End Using

                    ' Only database results reach the cache, under the Strings region with binary
                    ' serialization.
                    CPCache.MemCacheExtension.CachePut(htResultSet, sCacheKey, CPCache.CacheRegion.Strings, Nothing, False, False, CPCache.CacheSerializer.Binary)
                End If

            End If

        Catch ex As Exception
            Utility.RaiseErrorToEventLog(Utility.CPEventSource.Albezo, EventLogEntryType.Error, ex)
            htResultSet = New Hashtable
            For Each id As String In pageContentId.Distinct()
                htResultSet.Add(id, defaultStrings & id)
            Next
        End Try

        Return htResultSet

    End Function

    ''' <summary>
    ''' finds the characters &<>'" and replaces them with |&|, |<|, |>|, etc
    ''' </summary>
    ''' <param name="ch1sStr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ReplaceBrackets(ByVal ch1sStr As String) As String
        'SDLT - this function checks the page content string to see if it needs to have replacement processing done on
        'it. Only the strings with <a, </a, &, ", ', <, > in them will accepted replacement handling. Strings with the right
        'angle bracket (>) need to have special handling done because this particular bracket is accepted and replace during
        'constructing header and footer. The replacement would be |>|.
        'This function will then replace these above characters with the special characters to avoid
        'javascript errors. The placement of the code is in between the DB retrieval process and the string return stage.

        Dim sTempString As String = String.Empty

        ' Nothing gives an empty string. Any other input is trimmed even when no escaping is
        ' needed.
        If Not ch1sStr Is Nothing Then

            sTempString = ch1sStr.Trim

            ' Escaping only happens when an anchor tag is present. Example: <a href="x">Go</a>
            ' becomes |<|a href=|"|x|"||>|Go|<|/a|>|. A "<" that does not start an anchor is left
            ' as is.
            If sTempString.IndexOf("<a ") > -1 Or sTempString.IndexOf("<A ") > -1 Or sTempString.IndexOf("</a>") > -1 Or sTempString.IndexOf("</A>") > -1 Then

                sTempString = Replace(sTempString, "<a ", "|<|a ", 1, -1, CompareMethod.Text)
                sTempString = Replace(sTempString, "</a", "|<|/a", 1, -1, CompareMethod.Text)
                sTempString = Replace(sTempString, "&", "|&|")
                sTempString = Replace(sTempString, """", "|""|")
                sTempString = Replace(sTempString, "'", "|'|")
                sTempString = Replace(sTempString, ">", "|>|")
            End If

        End If
        Return sTempString

    End Function

    Private Function SetUIDefaultLanguage() As Integer

        Dim iRetVal As Integer = Nothing
        Dim _UIDefaultLanguage As String = String.Empty
        Dim arrLang As Array
        Dim sSeperators As Char() = "|".ToCharArray

        Try
            'Get the default Language from the Cache
            _UIDefaultLanguage = CPCache.MemCacheExtension.CacheGet(Of String)(_UIDefaultLanguage, CPCache.CacheKeys.UIDefaultLanguage, CPCache.CacheRegion.Strings, False, CPCache.CacheSerializer.None)
            ' Only a non-empty config value is cached. An empty UIDefaultLanguage setting is
            ' therefore read from config on every call.
            If _UIDefaultLanguage Is Nothing Or Len(_UIDefaultLanguage) = 0 Then
                'Default language not found in the cache. Get it from config file
                _UIDefaultLanguage = ConfigurationManager.AppSettings("UIDefaultLanguage")
                If (_UIDefaultLanguage Is Nothing) Then Return iRetVal

                'add it to the cache
                If Len(_UIDefaultLanguage) > 0 Then
                    CPCache.MemCacheExtension.CachePut(_UIDefaultLanguage, CPCache.CacheKeys.UIDefaultLanguage, CPCache.CacheRegion.Strings, Nothing, False, False, CPCache.CacheSerializer.None)
                End If

            End If

            'load the language specific information into the locale script variables.
            If _UIDefaultLanguage IsNot Nothing And Len(_UIDefaultLanguage) > 0 Then
                arrLang = _UIDefaultLanguage.Split(sSeperators)
                If arrLang.Length > 0 Then
                    usrLCID = arrLang(1).ToString()
                    LangId = arrLang(2).ToString()
                    CodeId = arrLang(3).ToString()
                    bDBCS = arrLang(4)
                    iRetVal = 1
                Else
                    iRetVal = 0
                End If
            End If

        Catch ex As Exception
            ' Any parse failure returns 0. Fields assigned before the failure keep their new
            ' values.
            iRetVal = 0
        End Try
        Return iRetVal
    End Function

    ''' <summary>
    ''' Reads appSettings "UIFontSizeAndUnilingual" as comma separated "KEY|size|code" entries.
    ''' "F|10|CAN" sets TypeSize to "10pt" and UniCodeId to "CAN". Callers pass the upper-cased
    ''' LangId as the key.
    ''' </summary>
    Private Function SetUIFontSizeAndUnilingual(ByVal strBrowserLang As String) As Integer

        Dim iRetVal As Integer = Nothing
        Dim _UIFontSizeAndUnilingual As System.Collections.Hashtable = Nothing
        Dim sTemp As String = String.Empty
        Dim aryFontSizeUnilingual As Array
        Dim arrLang As Array
        Dim iIndex As Integer
        Dim sSeperators As Char() = ",".ToCharArray
        Dim sSeperators1 As Char() = "|".ToCharArray
        Dim sLanguageKey As String = String.Empty
        Dim sLanguageKeyValue As String = String.Empty

        Try
            'Try to Get the List from Cache First
            _UIFontSizeAndUnilingual = CPCache.MemCacheExtension.CacheGet(Of System.Collections.Hashtable)(_UIFontSizeAndUnilingual, CPCache.CacheKeys.UIFontSizeAndUnilingual, CPCache.CacheRegion.Strings, False, CPCache.CacheSerializer.Binary)
            If _UIFontSizeAndUnilingual Is Nothing Then
                'List not found in Cache. Get it from the config file
                _UIFontSizeAndUnilingual = New Hashtable
                sTemp = ConfigurationManager.AppSettings("UIFontSizeAndUnilingual")
                If (sTemp Is Nothing) Then Return iRetVal

                If Len(sTemp) > 0 Then
                    aryFontSizeUnilingual = sTemp.Split(sSeperators)
                    If aryFontSizeUnilingual.Length > 0 Then
                        'using table to set fonts and unilingual settings relative to UI language
                        For Each sTemp In aryFontSizeUnilingual
                            ' An entry without "|" makes Substring throw. The function then
                            ' returns 0 and nothing is cached, so the config is read again on
                            ' every call. A repeated key has the same effect through Add.
                            iIndex = sTemp.ToString.Trim.IndexOf("|")
                            sLanguageKey = sTemp.ToString.Trim.Substring(0, iIndex)
                            sLanguageKeyValue = sTemp.ToString.Trim.Substring(iIndex + 1, sTemp.ToString.Trim.Length - iIndex - 1)
                            _UIFontSizeAndUnilingual.Add(sLanguageKey, sLanguageKeyValue)
                        Next
                    End If

                    'add it to the cache
                    CPCache.MemCacheExtension.CachePut(_UIFontSizeAndUnilingual, CPCache.CacheKeys.UIFontSizeAndUnilingual, CPCache.CacheRegion.Strings, Nothing, False, False, CPCache.CacheSerializer.Binary)
                End If

            End If

            'load the language specific information into the locale script variables.
            If Not _UIFontSizeAndUnilingual Is Nothing Then
                ' A language with no entry gives Nothing here. ToString then throws and the
                ' function returns 0, which leaves TypeSize and UniCodeId unchanged.
                arrLang = _UIFontSizeAndUnilingual.Item(strBrowserLang).ToString.Split(sSeperators1)
                If arrLang.Length > 0 Then
                    TypeSize = arrLang(0).ToString() & "pt"
                    UniCodeId = arrLang(1).ToString()
                    iRetVal = 1
                Else
                    iRetVal = 0
                End If
            End If

        Catch ex As Exception
            iRetVal = 0
        End Try
        Return iRetVal
    End Function

    ''' <summary>
    ''' Reads appSettings "UILanguages" as comma separated entries of the form
    ''' key|LCID|LangId|CodeId|DBCS, for example "fr-ca|3084|F|CAN|0". Each entry is split at its
    ''' first "|". The resulting table is cached, so config changes are not seen until that cache
    ''' entry is gone.
    ''' </summary>
    Private Function SetUILanguages(ByRef strBrowserLang As String) As Integer

        Dim iRetVal As Integer = Nothing
        Dim _UILanguages As Hashtable = Nothing
        Dim sTemp As String = String.Empty
        Dim arrLang As Array
        Dim arrListLangs As Array
        Dim iIndex As Integer
        Dim sSeperators As Char() = ",".ToCharArray
        Dim sSeperators1 As Char() = "|".ToCharArray
        Dim sLanguageKey As String = String.Empty
        Dim sLanguageKeyValue As String = String.Empty

        Try

            'Try to Get the List from Cache First
            _UILanguages = CPCache.MemCacheExtension.CacheGet(Of System.Collections.Hashtable)(_UILanguages, CPCache.CacheKeys.UILanguages, CPCache.CacheRegion.Strings, False, CPCache.CacheSerializer.Binary)
            If _UILanguages Is Nothing Then
                'List not found in Cache. Get it from the config file
                _UILanguages = New Hashtable
                sTemp = ConfigurationManager.AppSettings("UILanguages")
                If (sTemp Is Nothing) Then Return iRetVal
                If Len(sTemp) > 0 Then
                    arrListLangs = sTemp.Split(sSeperators).Select(Function(x As String) x.Trim()).ToArray
                    If arrListLangs.Length > 0 Then
                        For Each sTemp In arrListLangs
                            iIndex = sTemp.ToString.Trim.IndexOf("|", StringComparison.Ordinal)
                            sLanguageKey = sTemp.ToString.Trim.Substring(0, iIndex)
                            sLanguageKeyValue = sTemp.ToString.Trim.Substring(iIndex + 1, sTemp.ToString.Trim.Length - iIndex - 1)
                            _UILanguages.Add(sLanguageKey, sLanguageKeyValue)
                        Next
                    End If

                    'add it to the cache
                    CPCache.MemCacheExtension.CachePut(_UILanguages, CPCache.CacheKeys.UILanguages, CPCache.CacheRegion.Strings, Nothing, False, False, CPCache.CacheSerializer.Binary)
                End If

            End If

            If Not _UILanguages Is Nothing Then
                ' Keys are matched as written in the config. The header value arriving here is
                ' lowercased, so keys must be lower case, such as "fr-ca". A Nothing language
                ' makes ContainsKey throw, which ends in the Catch and returns 0.
                If _UILanguages.ContainsKey(strBrowserLang) Then
                    arrLang = _UILanguages.Item(strBrowserLang).ToString.Split(sSeperators1)
                    usrLCID = arrLang(0).ToString()
                    LangId = arrLang(1).ToString()
                    CodeId = arrLang(2).ToString()
                    ' A non-numeric DBCS field throws, so the function returns 0 even though
                    ' usrLCID, LangId and CodeId have already been overwritten.
                    bDBCS = CInt(arrLang(3))
                    Return 1
                Else
                    'look for the first part of the language with variants
                    Dim idxDash As Integer = strBrowserLang.IndexOf("-", StringComparison.Ordinal)

                    If idxDash > -1 Then
                        strBrowserLang = strBrowserLang.Substring(0, idxDash)
                        If _UILanguages.ContainsKey(strBrowserLang) Then
                            arrLang = _UILanguages.Item(strBrowserLang).ToString.Split(sSeperators1)
                            usrLCID = arrLang(0).ToString()
                            LangId = arrLang(1).ToString()
                            CodeId = arrLang(2).ToString()
                            bDBCS = CInt(arrLang(3))
                            Return 1
                        End If
                    End If

                    ' Neither the full tag nor its prefix matched, so the configured default
                    ' language is applied here. The caller's own SetUIDefaultLanguage call
                    ' therefore runs only when this function returned 0.
                    If SetUIDefaultLanguage() = 0 Then
                        Return 0
                    Else
                        Return 1
                    End If
                End If

            End If

        Catch ex As Exception
            iRetVal = 0
        End Try
        Return iRetVal
    End Function

    Private Sub SetUnilingualUI()
        Dim sUniLanguage As String = String.Empty

        Try
            'check the cache or the version table if we are in the unilingual mode
            sUniLanguage = CPCache.MemCacheExtension.CacheGet(Of String)(sUniLanguage, CPCache.CacheKeys.Unilingual, CPCache.CacheRegion.Strings, False, CPCache.CacheSerializer.None)
            ' The cache holds either "All" for multilingual mode or the language code. An empty or
            ' missing entry means the version table has not been read yet.
            If sUniLanguage Is Nothing Or Len(sUniLanguage) = 0 Then
                'cache was empty so lookup the table version
                Using DBAccess As New DataAccess.DBAccess(_sConnection, "SqlClient")

                    Dim vResult As Object = DBAccess.ExecuteScalar("select Unilingual from version WITH (NOLOCK)", Nothing)

                    If Not vResult Is Nothing And Not (IsDBNull(vResult)) Then
                        ' The version value is used as LangId exactly as stored and is cached for
                        ' later calls, so later calls skip the database.
                        LangId = CStr(vResult)
                        CPCache.MemCacheExtension.CachePut(LangId, CPCache.CacheKeys.Unilingual, CPCache.CacheRegion.Strings, Nothing, False, False, CPCache.CacheSerializer.None)
                    Else
                        'the result was nothing so we are in multilingual mode
                        'NOTE THAT WE ARE CACHING "All" SO THAT WE DON'T DO THE DB CONNECTION EVERY TIME
                        CPCache.MemCacheExtension.CachePut("All", CPCache.CacheKeys.Unilingual, CPCache.CacheRegion.Strings, Nothing, False, False, CPCache.CacheSerializer.None)
                        Return
                    End If
                    vResult = Nothing

                End Using

            Else
                'The cache contains the unilingual setting.  Either "All" or two character code that is ready for use.
                'Cache has "All" so we are in multilingual mode
                If sUniLanguage = "All" Then Return

                'cache did not contain "All" so I can assume that there is a valid two character code here.  Set it.
                LangId = sUniLanguage

            End If

            'At this point I know that we are in unilingual mode.  Next query for the font settings based on the language.

            'Get font and size information from UILanguages file based on the browser lang.
            If SetUIFontSizeAndUnilingual(UCase(LangId)) = 0 Then
                'Nothing set, using default Language
                LangId = "E"
                ' Without a font entry for the unilingual language, the UI falls back to E/USA at
                ' 9pt. usrLCID is not touched here, so the thread culture still follows the
                ' browser choice.
                CodeId = "USA"
                TypeSize = "9pt"
            Else
                'Already Set, use the values from the config
                CodeId = UniCodeId
            End If


        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Unit of the column widths of 014's CPTable, by the number of its ColumnWidthUnitType.
    ''' </summary>
    Public Enum CPColumnWidthUnit As Integer
        WidthUnitPercent = 0
        WidthUnitPixel = 1
    End Enum

End Class
