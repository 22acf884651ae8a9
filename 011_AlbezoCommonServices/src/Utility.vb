Imports System.Configuration
Imports Albezo.CommonServices.Crypto
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Security.AntiXss
Imports System.IO
Imports System.Web
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Globalization

Imports Albezo.CommonServices.DataTypes
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.DataAccess

''' <summary>
''' Shared helpers only; state lives in shared fields filled by the shared constructor and by
''' GetURLReferrerCode.
''' </summary>
Public Class Utility

#Region " constants and private variables "
    ' Please don't touch these values. They are referenced by many different apps
    ' These are the common subsystems and should never be changed without ABSOLUTE necessity 
    ' and approval from the SCC

    ' snotes delimiters
    Public Const Delimiter1 As String = "|1||"
    Public Const Delimiter2 As String = "|2||"
    Public Const Delimiter3 As String = "|3||"
    Public Const Delimiter4 As String = "|4||"
    ' xml node names
    Public Const SUPPORTED_MOBILE_DEVICE As String = "SupportedMobileDevice"
    ' XML Tags
    Public Const Supported_Tablet_Device As String = "SupportedTabletDevice"

    ''' <summary> 
    ''' Internal set of allowed values for sanitization of request values, by default this is the HTML entity 
    ''' and common catches for &Gt; and &amp; 
    ''' </summary>
    ''' <remarks> 
    ''' Added default allowed values for html encoded entites, also inserted catches for &amp; and 
    ''' &quot; that are usually received encoded in the request string, several other QuerystringParams 
    ''' are directly set after the sanitize call so this catches them without having to increase the whitelist 
    ''' to contain dangerous things like " for passing strings to javascript calls when setting variables 
    ''' </remarks>
    Private Shared ReadOnly _htmlInternalWhiteList As New Dictionary(Of String, String) From {
                {"|&amp;|", "&"},
                {"|&quot;|", """"},
                {"|&#39;|", "'"},
                {"|&lt;|", "<"},
                {"|&lt;/|", "</"},
                {"|&gt;|", ">"}
                }

    ''' <summary> 
    ''' Internal set of allowed values for sanitization of request values inserted into Javascript. These are escaped 
    ''' defined as Key without Escape and Value with Escape, so that we don't have to double process these
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Shared ReadOnly _javascriptWhiteList As Dictionary(Of String, String) = New String() {"\n"}.ToDictionary(Function(x) HttpUtility.JavaScriptStringEncode(x), Function(x) x)

    ''' <summary> 
    ''' Public Whitelist set, unlike the internal version this is defined as Key as Escaped, Value as Unescaped 
    ''' because we need to allow lookups and unescape, i.e {rd} to unescaped value (various other similar examples)
    ''' </summary>
    ''' <remarks> 
    ''' </remarks>
    Private Shared _htmlPublicWhiteList As Dictionary(Of String, String)

    ''' <summary> 
    ''' Precompile the regex since it is potentially used in loops/cursors and on every form/querystring value, its not
    ''' overly restrictive but should catch most dangerous inputs that a user could enter
    ''' </summary>
    ''' <remarks> 
    ''' </remarks>
    Private Shared _regExDangerousString As New Regex("(?:\<[a-zA-Z\!\/\?])|(?:\&\#)", RegexOptions.Compiled)

    Private Shared _requestValidationFieldExceptions As String()

    Private Shared _requestValidationPathExceptions As String()

    ''' <summary> 
    ''' Static dictionary of referenceCodes for lookup rather than hitting the database each time
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Shared _referrerCodeList As Dictionary(Of String, Integer)

#End Region

#Region " constructors "
    ''' <summary>
    ''' Runs once per AppDomain before Utility is first used. Any failure, such as a missing table
    ''' or connection, is swallowed and leaves the whitelist empty and both exception lists as Nothing for
    ''' the life of the process.
    ''' </summary>
    Shared Sub New()
        Try
            Dim htmlWhiteListString As String = String.Empty
            Using db As New DBAccess
                Using reader As IDataReader = db.ExecuteReader("SELECT HTMLWhiteList, RequestValidationFieldExceptions, RequestValidationPathExceptions FROM dbo.ServerSettings WITH (NOLOCK)", Nothing, CommandType.Text, CommandBehavior.CloseConnection, 0)
                    ' Every row overwrites the previous one, so with several rows the last wins,
                    ' and no rows leaves the fields unset.
                    While reader.Read()
                        htmlWhiteListString = reader.Item(0).ToString()
                        ' Values are lower-cased with the invariant culture and split on "|". An
                        ' empty column gives a one-element array holding an empty string.
                        RequestValidationFieldExceptions = reader.Item(1).ToString().ToLowerInvariant().Split("|"c)
                        RequestValidationPathExceptions = reader.Item(2).ToString().ToLowerInvariant().Split("|"c)
                    End While
                End Using
            End Using
            If Not String.IsNullOrWhiteSpace(htmlWhiteListString) Then
                ' Keys are the HTML-encoded form of each comma-separated entry, and values the
                ' entry itself. Entries are not trimmed, so a space after a comma stays part of
                ' the entry. A repeated entry makes ToDictionary throw, the Catch swallows it, and
                ' the list is left empty.
                _htmlPublicWhiteList = htmlWhiteListString.Split(","c).ToDictionary(Function(x) AntiXssEncoder.HtmlEncode(x, False), Function(x) x)
            End If
        Catch
            ' Do nothing
        End Try
        If _htmlPublicWhiteList Is Nothing Then
            _htmlPublicWhiteList = New Dictionary(Of String, String)
        End If
    End Sub
#End Region

#Region "Public Properties and methods"

    ''' <summary>
    ''' Nothing when the SQLSettings key is missing.
    ''' </summary>
    Public Shared ReadOnly Property ConnectionString() As String
        Get
            Return ConfigurationManager.AppSettings("SQLSettings")
        End Get
    End Property

    ''' <summary> 
    ''' Public property that combines the 2 whitelists together without having to iterate through each, to play nicely with htmlencoding/decoding routines
    ''' </summary>
    ''' <value>Key as Escaped, Value as Unescaped</value>
    ''' <returns>Concatenated Whitelist</returns>
    ''' <remarks> 
    ''' </remarks>
    Public Shared ReadOnly Property HtmlWhitelist() As IEnumerable(Of KeyValuePair(Of String, String))
        Get
            ' Union compares whole pairs, so a pair present in both lists appears once. The public
            ' list must be loaded, since Union throws on Nothing.
            Return _htmlPublicWhiteList.Union(_htmlInternalWhiteList)
        End Get
    End Property

    Public Shared ReadOnly Property Provider() As String
        Get
            Return ConfigurationManager.AppSettings("Provider")
        End Get
    End Property

    ''' <summary> 
    ''' Publicly exposes the whitelist embedded in the Serverconfiguration as html
    ''' </summary>
    ''' <value> 
    ''' Key as Escaped, Value as Unescaped
    ''' </value>
    ''' <remarks> 
    ''' </remarks>
    Public Shared ReadOnly Property PublicHtmlWhitelist() As Dictionary(Of String, String)
        Get
            ' Returns the shared dictionary itself, so changes made through it affect ConvToHTML
            ' and Sanitize for every request.
            Return _htmlPublicWhiteList
        End Get
    End Property

    ''' <summary> 
    ''' Static set of fields that are permitted to bypass the validateRequest step in .Net, these are fields
    ''' that are text controls and other fields that fail generally on end user input on the site
    ''' </summary>
    ''' <remarks> 
    ''' If internet users can go to these fields or controls, the query string should be sanitized
    ''' </remarks>
    Public Shared Property RequestValidationFieldExceptions As String()
        Get
            Return _requestValidationFieldExceptions
        End Get
        Set(value As String())
            ' The setter replaces the array for the whole AppDomain, overriding what the shared
            ' constructor loaded from ServerSettings.
            _requestValidationFieldExceptions = value
        End Set
    End Property

    ''' <summary> 
    ''' Static set of paths that are permitted to bypass the validateRequest step in .Net. Cannot be used for html 
    ''' encoded control names. Not to be used to provide a "back door" to customization .aspx pages, can only be 
    ''' set by the system
    ''' </summary>
    ''' <remarks> 
    ''' These paths are embedded in the code to support the new multipart form uploads. Older browsers 
    ''' don't support populating the Request.Params and Form element until after the form is submitted, 
    ''' in order to check the params the Form element has to be accessed which in turn raises an error
    ''' The paths selected bypass Request.Form check since the request form element reference 
    ''' </remarks>
    Public Shared Property RequestValidationPathExceptions As String()
        Get
            Return _requestValidationPathExceptions
        End Get
        Set(value As String())
            _requestValidationPathExceptions = value
        End Set
    End Property

    ''' <summary>
    ''' Adds a child node to an XML document
    ''' </summary>
    ''' <param name="oXML">Document containing the parent node.  Document is modified to include the newly created child node.</param>
    ''' <param name="oPNode">Parent node reference (by reference) to add the child node to.</param>
    ''' <param name="Name">Name of the child node.</param>
    ''' <returns>Reference to the newly created child node.</returns>
    Public Overloads Shared Function AddANode(ByRef oXML As XmlDocument, ByRef oPNode As XmlElement, _
                                    ByVal Name As String) As XmlElement
        Dim oNode As XmlElement

        ' oXML must be the document that owns oPNode, because AppendChild throws when the new node
        ' comes from another document. The ByRef parameters are never reassigned.
        oNode = oXML.CreateElement(Name)
        oPNode.AppendChild(oNode)

        Return oNode

    End Function

    ''' <summary>
    ''' Adds a new child node to an XML document with an associated value
    ''' </summary>
    ''' <param name="oXML">Document containing the parent node.  Document is modified to include the newly created child node.</param>
    ''' <param name="oPNode">Parent node (by reference) to add the child node to.</param>
    ''' <param name="Name">Name of the child node.</param>
    ''' <param name="Value">Value of the child node.</param>
    ''' <returns>Reference to the newly created child node.</returns>
    Public Overloads Shared Function AddANode(ByRef oXML As XmlDocument, ByRef oPNode As XmlElement, _
                                    ByVal Name As String, ByVal Value As String) As XmlElement
        Dim oNode As XmlElement

        oNode = oXML.CreateElement(Name)
        ' Nothing and an empty string both leave an empty element.
        If Not Value Is Nothing Then
            oNode.InnerText = Value
        End If
        oPNode.AppendChild(oNode)

        Return oNode

    End Function

    ''' <summary>
    ''' Adds a new child node to an XML document with an associated value
    ''' </summary>
    ''' <param name="oXML">Document containing the parent node.  Document is modified to include the newly created child node.</param>
    ''' <param name="oPNode">Parent node (by reference) to add the child node to.</param>
    ''' <param name="Name">Name of the child node.</param>
    ''' <param name="Value">Value of the child node.</param>
    ''' <returns>Reference to the newly created child node.</returns>
    Public Overloads Shared Function AddANode(ByRef oXML As XmlDocument, ByRef oPNode As XmlElement, _
                                    ByVal Name As String, ByVal Value As Boolean) As XmlElement
        Dim oNode As XmlElement

        oNode = oXML.CreateElement(Name)
        ' Booleans are stored as "1" and "0", the form GetXmlNodeBooleanValue reads back.
        If Value Then
            oNode.InnerText = "1"
        Else
            oNode.InnerText = "0"
        End If
        oPNode.AppendChild(oNode)

        Return oNode

    End Function

    ''' <summary>
    ''' Adds a new child node to an XML document with an associated value
    ''' </summary>
    ''' <param name="oXML">Document containing the parent node.  Document is modified to include the newly created child node.</param>
    ''' <param name="oPNode">Parent node (by reference) to add the child node to.</param>
    ''' <param name="Name">Name of the child node.</param>
    ''' <param name="Value">Value of the child node.</param>
    ''' <returns>Reference to the newly created child node.</returns>
    Public Overloads Shared Function AddANode(ByRef oXML As XmlDocument, ByRef oPNode As XmlElement, _
                                    ByVal Name As String, ByVal Value As Int16) As XmlElement
        Dim oNode As XmlElement

        oNode = oXML.CreateElement(Name)
        ' Invariant formatting keeps the text independent of the thread culture; a negative value
        ' always uses "-".
        oNode.InnerText = Value.ToString(System.Globalization.NumberFormatInfo.InvariantInfo)
        oPNode.AppendChild(oNode)

        Return oNode

    End Function

    ''' <summary>
    ''' Adds a new child node to an XML document with an associated value
    ''' </summary>
    ''' <param name="oXML">Document containing the parent node.  Document is modified to include the newly created child node.</param>
    ''' <param name="oPNode">Parent node (by reference) to add the child node to.</param>
    ''' <param name="Name">Name of the child node.</param>
    ''' <param name="Value">Value of the child node.</param>
    ''' <returns>Reference to the newly created child node.</returns>
    Public Overloads Shared Function AddANode(ByRef oXML As XmlDocument, ByRef oPNode As XmlElement, _
                                    ByVal Name As String, ByVal Value As Int32) As XmlElement
        Dim oNode As XmlElement

        oNode = oXML.CreateElement(Name)
        oNode.InnerText = Value.ToString(System.Globalization.NumberFormatInfo.InvariantInfo)
        oPNode.AppendChild(oNode)

        Return oNode

    End Function

    ''' <summary>
    ''' Adds a new child node to an XML document with an associated value
    ''' </summary>
    ''' <param name="oXML">Document containing the parent node.  Document is modified to include the newly created child node.</param>
    ''' <param name="oPNode">Parent node (by reference) to add the child node to.</param>
    ''' <param name="Name">Name of the child node.</param>
    ''' <param name="Value">Value of the child node.</param>
    ''' <returns>reference to the newly created child node.</returns>
    Public Overloads Shared Function AddANode(ByRef oXML As XmlDocument, ByRef oPNode As XmlElement, _
                                    ByVal Name As String, ByVal Value As Int64) As XmlElement
        Dim oNode As XmlElement

        oNode = oXML.CreateElement(Name)
        oNode.InnerText = Value.ToString(System.Globalization.NumberFormatInfo.InvariantInfo)
        oPNode.AppendChild(oNode)

        Return oNode

    End Function

    ''' <summary>
    ''' Adds whichever brace is missing, each checked against the original sId, then upper-cases and
    ''' trims. "ab}" gives "{AB}". Trim runs after the braces are added, so inner spaces stay: " ab
    ''' " gives "{ AB }". Nothing and "" are returned as passed.
    ''' </summary>
    Public Shared Function AppendBracesToId(ByVal sId As String) As String

        Dim sAppendBracesToId As String = String.Empty

        Try
            sAppendBracesToId = sId

            If Len(sAppendBracesToId) > 0 Then
                If InStr(sId, "{") = 0 Then
                    sAppendBracesToId = "{" & sAppendBracesToId
                End If

                If InStr(sId, "}") = 0 Then
                    sAppendBracesToId = sAppendBracesToId & "}"
                End If

                sAppendBracesToId = Trim(sAppendBracesToId.ToUpper)
            End If

            Return sAppendBracesToId
        Catch ex As Exception
            Return sId
        End Try

    End Function

    ''' <summary>
    ''' Builds a block of client script for one LCID: separator and format variables plus
    ''' CP_formatDate and CP_formatTime. The result is cached per LCID and string table, so the work
    ''' runs once per key.
    ''' </summary>
    Public Shared Function BuildCultrueInfoJsValidate(intLCID As Integer, Optional hColStrings As Hashtable = Nothing) As String

        Dim sCacheString As String = "{0}{1}"
        Dim sLCID As String = intLCID.ToString

        Dim sStringCollection As String
        If Not hColStrings Is Nothing Then
            ' Hashtable does not override GetHashCode, so the cache entry belongs to this
            ' Hashtable instance, not to its contents. Two tables with equal entries produce two
            ' keys. With no table the key is just the LCID, e.g. "1033".
            Dim hashcode As Integer = hColStrings.GetHashCode
            sStringCollection = hashcode.ToString
        Else
            sStringCollection = String.Empty
        End If

        Dim sCacheKey As String = String.Format(sCacheString, sLCID, sStringCollection)

        BuildCultrueInfoJsValidate = CType(HttpRuntime.Cache.Get(sCacheKey), String)

        If BuildCultrueInfoJsValidate Is Nothing Then

            Dim cultInfo As New CultureInfo(intLCID)
            Dim strFormat As String = String.Empty
            Dim strTemp As String = String.Empty
            Dim iMatchCount As Integer


            Dim sbOutput As New StringBuilder(2500)

            With sbOutput
                'Handle the NO-BREAK SPACE character
                If String.Compare(cultInfo.NumberFormat.NumberGroupSeparator, ChrW(160)) = 0 Then
                    .Append("var jvusrGroupDelimiter = String.fromCharCode(32);" & vbNewLine)
                Else
                    .Append("var jvusrGroupDelimiter = " & """" & cultInfo.NumberFormat.NumberGroupSeparator & """" & ";" & vbNewLine)
                End If
                .Append("var jvusrPoint = " & """" & cultInfo.NumberFormat.NumberDecimalSeparator & """" & ";" & vbNewLine)
                ' Only the first group size is emitted, so cultures with mixed sizes such as 3;2
                ' expose just the 3.
                .Append("var jvusrGroupLen = " & cultInfo.NumberFormat.NumberGroupSizes(0).ToString & ";" & vbNewLine)

                'handle date
                'make sure year, day and month are clear for replacement later on 
                strFormat = cultInfo.DateTimeFormat.ShortDatePattern

                If Not hColStrings Is Nothing Then

                    ' Each step searches the output of the step before it. The day, month and year
                    ' texts taken from hColStrings must therefore not contain a run of m or y that
                    ' comes before the real one. A missing key gives Nothing, which String.Replace
                    ' treats as empty, so that part of the pattern disappears.
                    strFormat = JsValidateRegEx(strFormat, "d+", CStr(hColStrings("91247")))
                    strFormat = JsValidateRegEx(strFormat, "m+", CStr(hColStrings("91246")))
                    strFormat = JsValidateRegEx(strFormat, "y+", CStr(hColStrings("91245")))

                End If

                .Append("var jvusrDateFormat = " & """" & strFormat & """" & ";" & vbNewLine)

                .Append("var jvusrInvariantDateFormat = " & """" & cultInfo.DateTimeFormat.ShortDatePattern & """" & ";" & vbNewLine)

                .Append("var jvusrDateSeparator = " & """" & cultInfo.DateTimeFormat.DateSeparator & """" & ";" & vbNewLine)

                .Append("var jvusrTimeSeparator = " & """" & cultInfo.DateTimeFormat.TimeSeparator & """" & ";" & vbNewLine)

                strFormat = cultInfo.DateTimeFormat.ShortDatePattern
                ' A single d or M is doubled, e.g. "M/d/yyyy" becomes "MM/dd/yyyy". The replace is
                ' case-insensitive and only runs when exactly one such letter is present.
                If Regex.Matches(strFormat, "d", RegexOptions.IgnoreCase).Count = 1 Then
                    strFormat = Regex.Replace(strFormat, "d", "dd", RegexOptions.IgnoreCase)
                End If
                If Regex.Matches(strFormat, "m", RegexOptions.IgnoreCase).Count = 1 Then
                    strFormat = Regex.Replace(strFormat, "m", "MM", RegexOptions.IgnoreCase)
                End If
                .Append("var jvusrSilverlightDateFormat = " & """" & strFormat & """" & ";" & vbNewLine)

                'use in date validation. Avoid the use of "\" for special character, it will cause problem
                'in SOAP message some product are using: .NET SOAP implementation.
                'For example: /\d{2,4}/ .net will convert the "\d{2,4" to "d{2,4" left the "\" alone cause 
                'problem
                'for this existing code we just put the regular express together eventhough some of them are
                'duplicate. For example: none duplicate short month or day and dynamic year are actually 
                'duplicate.
                strFormat = cultInfo.DateTimeFormat.ShortDatePattern
                ' The day step has to run first. Its replacement contains "d", and a later "d+"
                ' search would find the "d" inside "\d" and replace every copy of it. For
                ' "M/d/yyyy" the three steps give "\d{1,2}/\d{1,2}/\d{2,4}".
                strFormat = JsValidateRegEx(strFormat, "d+", "\d{1,2}")
                strFormat = JsValidateRegEx(strFormat, "m+", "\d{1,2}")
                strFormat = JsValidateRegEx(strFormat, "y+", "\d{2,4}")
                ' The date separator is escaped so it cannot close the /.../ literal. With "/" the
                ' pattern above becomes "\d{1,2}\/\d{1,2}\/\d{2,4}".
                strFormat = strFormat.Replace(cultInfo.DateTimeFormat.DateSeparator, "\" & cultInfo.DateTimeFormat.DateSeparator)
                .AppendLine(String.Format("var jvusrRegExDateFormat = /{0}/;", strFormat))

                ' Day (22), month (12) and year (1999 or 99) are all different in this sample
                ' date, which lets the loop below tell which captured group is which.
                strTemp = New Date(1999, 12, 22).ToString("d", cultInfo.DateTimeFormat)

                strFormat = cultInfo.DateTimeFormat.ShortDatePattern
                strFormat = JsValidateRegEx(strFormat, "d+", "(?<D>\d{1,2})")
                strFormat = JsValidateRegEx(strFormat, "m+", "(?<M>\d{1,2})")
                strFormat = JsValidateRegEx(strFormat, "y+", "(?<Y>\d{2,4})")
                strFormat = strFormat.Replace(cultInfo.DateTimeFormat.DateSeparator, "\" & cultInfo.DateTimeFormat.DateSeparator)

                Dim rgReg As New Regex(strFormat, RegexOptions.IgnoreCase)

                ' Group 0 is the whole match, and the named groups follow in order of appearance,
                ' because .NET numbers named groups after unnamed ones and there are none here. ii
                ' - 1 is therefore the zero-based position of each part: "12/22/1999" writes month
                ' 0, day 1, year 2. Adding an unnamed capturing group to the replacements above
                ' would shift these numbers. When the pattern does not match, for instance with a
                ' month name, no index variable is written.
                iMatchCount = rgReg.Match(strTemp).Groups.Count
                ' The loop runs one past the last group. GroupCollection returns an empty group
                ' for that index, which matches no case.
                For ii As Integer = 0 To iMatchCount
                    Select Case rgReg.Match(strTemp).Groups(ii).Value
                        Case "12"        'month
                            .Append("var jvusrMonthIndex = " & CStr(ii - 1) & ";" & vbNewLine)
                        Case "22"        'day
                            .Append("var jvusrDayIndex = " & CStr(ii - 1) & ";" & vbNewLine)
                        Case "1999", "99"     'year
                            .Append("var jvusrYearIndex = " & CStr(ii - 1) & ";" & vbNewLine)
                    End Select
                Next

                strFormat = cultInfo.DateTimeFormat.ShortDatePattern
                strFormat = JsValidateRegEx(strFormat, "d+", "sDate")
                strFormat = JsValidateRegEx(strFormat, "m+", "sMonth")
                strFormat = JsValidateRegEx(strFormat, "y+", "sYear")
                strFormat = strFormat.Replace(cultInfo.DateTimeFormat.DateSeparator, " + """ & cultInfo.DateTimeFormat.DateSeparator & """ + ")

                .AppendLine("function CP_formatDate(oDate, bFullYear) {")
                .AppendLine("   if (isNaN(oDate.valueOf()))" & vbTab & "return """";")
                .AppendLine("   var orgDate = new Date(oDate);")
                ' The pad width is the length of the day run in ShortDatePattern, e.g. 2 for
                ' "dd.MM.yyyy" and 1 for "M/d/yyyy". The month line does the same with the M run.
                .AppendLine(String.Format("   var sDate = CP_PadZero(orgDate.getDate(), {0});", Regex.Match(cultInfo.DateTimeFormat.ShortDatePattern, "d+", RegexOptions.IgnoreCase).Length.ToString))
                .AppendLine(String.Format("   var sMonth = CP_PadZero(orgDate.getMonth() + 1, {0});", Regex.Match(cultInfo.DateTimeFormat.ShortDatePattern, "m+", RegexOptions.IgnoreCase).Length.ToString))
                .AppendLine("   var sYear = String(orgDate.getFullYear());")
                .AppendLine("   if (CP_formatDate.arguments.length < 2) bFullYear = true;")
                .AppendLine("   if (!bFullYear) sYear = sYear.substr(2,2);")
                .AppendLine(String.Format("   return ({0});", strFormat))
                .AppendLine("}")

                'handle time
                strFormat = cultInfo.DateTimeFormat.LongTimePattern
                ' Seconds are replaced first because every placeholder name starts with "s", and a
                ' later "s+" step would match inside "sDesg", "sHour" or "sMin". None of the names
                ' contains t, h or m. For "h:mm:ss tt" the four steps give "sHour:sMin:sSec
                ' sDesg".
                strFormat = JsValidateRegEx(strFormat, "s+", "sSec")
                strFormat = JsValidateRegEx(strFormat, "t+", "sDesg")
                strFormat = JsValidateRegEx(strFormat, "h+", "sHour")
                strFormat = JsValidateRegEx(strFormat, "m+", "sMin")
                ' Each time separator becomes a JavaScript string join, e.g. sHour + ":" + sMin +
                ' ":" + sSec sDesg. SetTimeDesignator later turns sDesg into a quoted designator
                ' carrying its own "+".
                strFormat = strFormat.Replace(cultInfo.DateTimeFormat.TimeSeparator, " + """ & cultInfo.DateTimeFormat.TimeSeparator & """ + ")

                .Append("function CP_formatTime( oDate , bDisplay24)" & vbCrLf)
                .Append("{" & vbCrLf)
                .Append("   if ( isNaN(oDate.valueOf()) ) return """";" & vbCrLf)
                .Append("   var orgDate = new Date(oDate); " & vbCrLf)
                .Append("   var sHour = orgDate.getHours(); " & vbCrLf)
                .Append("   var sMin = orgDate.getMinutes(); " & vbCrLf)
                .Append("   var sSec = orgDate.getSeconds(); " & vbCrLf)
                .Append("   if ( CP_formatTime.arguments.length < 2 ) bDisplay24 = false; " & vbCrLf)
                .Append("   if (sMin < 10) sMin = CP_PadZero(sMin,2); " & vbCrLf)
                .Append("   if (sSec < 10) sSec = CP_PadZero(sSec,2); " & vbCrLf)

                ' This match is case-sensitive: an uppercase H marks a 24-hour pattern, and only
                ' HH asks for a leading zero. In this branch bDisplay24 is not consulted.
                If Regex.IsMatch(cultInfo.DateTimeFormat.LongTimePattern, "H+") Then
                    If Regex.IsMatch(cultInfo.DateTimeFormat.LongTimePattern, "HH+") Then
                        .Append("   if (sHour < 10) sHour = CP_PadZero(sHour,2); " & vbCrLf)
                    End If
                    .Append("       sTemp = " & strFormat & ";" & vbCrLf)
                Else
                    .Append("   if (bDisplay24 === false) " & vbCrLf)
                    .Append("   {" & vbCrLf)
                    .Append("      if (sHour < 12) " & vbCrLf)
                    .Append("      {" & vbCrLf)
                    ' Hour 0 is shown as 12 in 12-hour mode, and hours 13 to 23 drop by 12 in the
                    ' else part.
                    .Append("         if (sHour == 0) sHour = sHour + 12; " & vbCrLf)
                    .Append("         sTemp = " & SetTimeDesignator(cultInfo, strFormat, cultInfo.DateTimeFormat.AMDesignator) & ";" & vbCrLf)
                    .Append("      }" & vbCrLf)
                    .Append("      else" & vbCrLf)
                    .Append("      {" & vbCrLf)
                    .Append("         if (sHour > 12) sHour = sHour - 12;" & vbCrLf)
                    .Append("         sTemp = " & SetTimeDesignator(cultInfo, strFormat, cultInfo.DateTimeFormat.PMDesignator) & ";" & vbCrLf)
                    .Append("      }" & vbCrLf)
                    .Append("   }" & vbCrLf)
                    .Append("   else" & vbCrLf)
                    .Append("   {" & vbCrLf)
                    .Append("      sTemp = " & SetTimeDesignator(cultInfo, strFormat, String.Empty) & ";" & vbCrLf)
                    .Append("   }" & vbCrLf)
                End If

                .Append("   return sTemp;" & vbCrLf)
                .Append("}" & vbCrLf)

            End With

            BuildCultrueInfoJsValidate = sbOutput.ToString
            ' Insert without expiry keeps the script until the cache removes it or the AppDomain
            ' restarts.
            HttpRuntime.Cache.Insert(sCacheKey, BuildCultrueInfoJsValidate)

        End If

        Return BuildCultrueInfoJsValidate.ToString

    End Function

    Public Shared Function ConvBRtoCR(ByVal ch1sStr As String) As String

        If ch1sStr Is Nothing Then
            Return String.Empty
        End If

        ' Only the exact lowercase "<br>" is converted; "<BR>" and "<br/>" stay. Trim runs first,
        ' so edge whitespace is dropped.
        Return ch1sStr.Trim().Replace("<br>", vbCrLf)

    End Function

    ''' <summary>
    '''  convert carriage return line feed to html break.
    ''' </summary>
    ''' <param name="ch1sStr">A string.</param>
    ''' <returns>A string.</returns>
    ''' <remarks></remarks>
    Public Shared Function ConvCRtoBR(ByVal ch1sStr As String) As String

        If ch1sStr Is Nothing Then
            Return String.Empty
        End If

        ' CRLF is replaced before lone LF and CR, so one line break gives one "<br>", not two. The
        ' encoded pair "&#13;&#10;" likewise goes before "&#10;". A lone "&#13;" is left
        ' unchanged.
        Return ch1sStr.Trim().Replace(vbCrLf, "<br>").Replace(vbLf, "<br>").Replace(vbCr, "<br>").Replace("&#13;&#10;", "<br>").Replace("&#10;", "<br>")

    End Function

    Public Shared Function ConvertAlbezoToCognosId(ByVal reportId As System.Guid) As String
        ' "N" gives 32 hex digits, so with the "i" prefix the ID is 33 characters.
        Return String.Format("i{0}", reportId.ToString("N").ToUpper())
    End Function

    Public Shared Function ConvertCognosToAlbezoId(ByVal strCognosReportId As String) As String

        ' This is the inverse of ConvertAlbezoToCognosId: it skips the first character and
        ' splits the next 32 into 8-4-4-4-12 groups. Case is kept, and input shorter than 33
        ' characters throws ArgumentOutOfRangeException.
        ConvertCognosToAlbezoId = strCognosReportId.Substring(1, 8) + "-" +
                                    strCognosReportId.Substring(9, 4) + "-" +
                                    strCognosReportId.Substring(13, 4) + "-" +
                                    strCognosReportId.Substring(17, 4) + "-" +
                                    strCognosReportId.Substring(21, 12)
        Return ConvertCognosToAlbezoId

    End Function

    ''' <summary>
    ''' Converts a guid that is delimited with dashes to underscores
    ''' example 123-456-222 to 123_456_222; used in client side script
    ''' </summary>
    ''' <param name="g"></param>
    ''' <returns>converted guid string</returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertGuidToClientFormat(ByVal g As Guid) As String

        Return g.ToString("D").Replace("-", "_")

    End Function

    ''' <summary>
    ''' Converts a guid that is delimited with dashes to underscores
    ''' example 123-456-222 to 123_456_222; used in client side script
    ''' </summary>
    ''' <param name="g"></param>
    ''' <returns>converted guid string</returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertGuidToClientFormat(ByVal g As String) As String

        ' The string overload keeps the input's case, and g must not be Nothing.
        ConvertGuidToClientFormat = g.Replace("-", "_").Replace("{", String.Empty).Replace("}", String.Empty)

    End Function

    ''' <summary>
    ''' Converts a guid with dashes to lower case no curly brackets  
    ''' example 123-456-222 to 123-456-222; 
    ''' </summary>
    ''' <param name="g"></param>
    ''' <returns>converted guid string</returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertGuidToClientFormat1(ByVal g As Guid) As String
        '' ToString("D") gives guid string in lower case.
        Return g.ToString("D")
    End Function

    ''' <summary>
    ''' Converts a guid string to no curly brackets  
    ''' example {123-456-222} to 123-456-222; 
    ''' </summary>
    ''' <param name="g"></param>
    ''' <returns>converted guid string</returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertGuidToClientFormat1(ByVal g As String) As String
        Return g.Replace("{", String.Empty).Replace("}", String.Empty)
    End Function

    ''' <summary>
    ''' Converts a guid with dash to no dash no curly bracket 
    ''' example {123-456-222} to 123456222
    ''' </summary>
    ''' <param name="g"></param>
    ''' <returns>converted guid string</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function ConvertGuidToClientFormat2(ByVal g As String) As String
        Return g.Replace("-", String.Empty).Replace("{", String.Empty).Replace("}", String.Empty)
    End Function

    ''' <summary>
    ''' Converts a guid with dash to no dash no curly bracket 
    ''' example 123-456-222 to 123456222
    ''' </summary>
    ''' <param name="g"></param>
    ''' <returns>converted guid string</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function ConvertGuidToClientFormat2(ByVal g As Guid) As String
        Return g.ToString("N")
    End Function

    Public Shared Function ConvertGUIDToStringForTreeview(ByVal g As Guid) As String

        ConvertGUIDToStringForTreeview = g.ToString

    End Function

    Public Shared Function ConvertGUIDToStringForTreeview(ByVal g As String) As String

        Dim gT As Guid

        Guid.TryParse(g, gT)

        ' Text that does not parse leaves gT as Guid.Empty, so invalid input returns the empty
        ' Guid in "D" form rather than failing.
        ConvertGUIDToStringForTreeview = gT.ToString("D").ToLower()

    End Function

    ''' <summary> 
    ''' Converts a HashTable to a soap Message
    ''' </summary>
    ''' <param name="hs">HashTable to serialize</param>
    ''' <remarks/>
    Public Shared Function ConvertHashtableToSoapString(hs As Hashtable) As String
        Using stream As Stream = New MemoryStream()
            Using sr As New StreamReader(stream)
                Dim sf As New SoapFormatter()
                ' SoapFormatter needs every key and value in the table to be serializable;
                ' otherwise it throws SerializationException.
                sf.Serialize(stream, hs)
                ' The reader was created before writing but reads nothing until here. Rewinding is
                ' needed because Serialize leaves the position at the end.
                stream.Position = 0
                Return sr.ReadToEnd()
            End Using
        End Using
    End Function

    Public Shared Function ConvertToJavascriptString(s As String) As String
        Return HttpUtility.JavaScriptStringEncode(s)
    End Function

    ''' <Summary>
    ''' Convert a string embedded in the database into a suitable string for a html page
    ''' (handles encoding, teststring traslation (ie {rd} to raw data) and minor SCC filtering)
    ''' </Summary>
    ''' <param name="ch1sStr">A string.</param>
    ''' <returns>A string.</returns>
    ''' <remarks></remarks>
    Public Shared Function ConvToHTML(ByVal ch1sStr As String, Optional ByVal sanitize As Boolean = True, Optional ByVal textArea As Boolean = False) As String
        Dim sb As StringBuilder
        If String.IsNullOrEmpty(ch1sStr) Then
            Return String.Empty
        End If

        ' The order matters: sanitize, then HTML-encode everything, then turn the encoded form of
        ' each whitelist entry back into raw text. Public list entries therefore reach the page
        ' unencoded, as do the pipe-wrapped entities of the internal list. Stored text "|<|" is
        ' encoded to "|&lt;|" and then emitted as a bare "<".
        If sanitize Then
            ch1sStr = Utility.Sanitize(ch1sStr, textArea)
        End If
        sb = New StringBuilder(AntiXssEncoder.HtmlEncode(ch1sStr, False))

        ' _htmlPublicWhiteList must be loaded, since Union throws on Nothing. Public entries are
        ' replaced before internal ones.
        For Each keyValue In _htmlPublicWhiteList.Union(_htmlInternalWhiteList)
            sb.Replace(keyValue.Key, keyValue.Value)
        Next

        Return sb.ToString()
    End Function

    ''' <Summary>
    ''' Convert a string embedded into the database and sanitize it for use with Javascript. (handles escaping). 
    ''' It will leave the testString or character placeholder alone. These values should not be relied upon.
    ''' This shoud only be used for strings that are going to be sent to jssetfocus() or to innerHtml tags
    ''' </Summary>
    ''' <param name="ch1sStr">A string.</param>
    ''' <returns>A string.</returns>
    ''' <remarks></remarks>
    Public Shared Function ConvToJs(ByVal ch1sStr As String, Optional ByVal sanitize As Boolean = True, Optional ByVal textArea As Boolean = False) As String
        Dim sb As StringBuilder

        If String.IsNullOrEmpty(ch1sStr) Then
            Return String.Empty
        End If

        If sanitize Then
            ch1sStr = Utility.Sanitize(ch1sStr, textArea)
        End If

        ' VB string literals have no escape sequences, so "\r\n" and "\r" here are literal
        ' backslash texts, folded to the text "\n" before encoding. Real CR and LF characters are
        ' escaped by JavaScriptStringEncode itself.
        sb = New StringBuilder(HttpUtility.JavaScriptStringEncode(ch1sStr.Replace("\r\n", "\n").Replace("\r", "\n")))

        ' The key is the encoded form "\\n" and the value "\n", so the text "\n" in the input
        ' comes out as the escape \n, a line break in JavaScript. Worked through: the text a\r\nb
        ' becomes a\nb, is encoded to a\\nb and restored to a\nb.
        For Each keyValue As KeyValuePair(Of String, String) In _javascriptWhiteList
            sb.Replace(keyValue.Key, keyValue.Value)
        Next

        Return sb.ToString()
    End Function

    Public Shared Function CovertSQLLikeString(ByVal s As String, Optional ByVal ForParameter As Boolean = False) As String

        If s Is Nothing Then
            Return s
        End If

        ' The escape character is "|", so the LIKE clause using the result needs ESCAPE '|'.
        ' "50%_off" becomes "50|%|_off", and Nothing comes back as Nothing.
        Return s.Replace("%", "|%").Replace("_", "|_").Replace("[", "|[")
    End Function

    Public Shared Function CPFormatDate(ByVal d As DateTime) As String

        Dim sDateSeparator As String
        Dim sTimeSeparator As String

        sDateSeparator = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat.DateSeparator
        sTimeSeparator = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat.TimeSeparator

        ' Invariant separators give "/" with no zero padding: 22 Dec 1999 gives "12/22/1999".
        Return String.Format("{1}{0}{2}{0}{3}", sDateSeparator, d.Month.ToString, d.Day.ToString, d.Year.ToString)

    End Function

    Public Shared Function CPFormatDatetime(ByVal d As DateTime) As String

        Dim sDateSeparator As String
        Dim sTimeSeparator As String

        sDateSeparator = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat.DateSeparator
        sTimeSeparator = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat.TimeSeparator

        ' Hours run 0 to 23 and no part is padded, e.g. "12/22/1999 14:5:9".
        ' CPUsEnDateStringToDatetime reads this two-part form back.
        Return String.Format("{2}{0}{3}{0}{4} {5}{1}{6}{1}{7}", _
                    sDateSeparator, sTimeSeparator, _
                    d.Month.ToString, d.Day.ToString, d.Year.ToString, d.Hour.ToString, d.Minute.ToString, d.Second.ToString)

    End Function

    ''' <summary>
    ''' When fs is empty the value uses CurrentUICulture's default format. When bCulturalAware is
    ''' False the OS installed UI culture is used instead of the thread's. fs must not be Nothing.
    ''' The numeric overloads taking bCulturalAware follow the same rules.
    ''' </summary>
    Public Shared Function CPFormatDatetime(ByVal n As DateTime, ByVal fs As String, ByVal bCulturalAware As Boolean) As String

        If fs.Length = 0 Then
            Return n.ToString(System.Globalization.CultureInfo.CurrentUICulture)
        End If

        If bCulturalAware Then
            Return n.ToString(fs, System.Globalization.CultureInfo.CurrentUICulture)
        Else
            Dim sCultureID As String = System.Globalization.CultureInfo.InstalledUICulture.Name
            Dim myCultureInfo As New System.Globalization.CultureInfo(sCultureID)
            Return n.ToString(fs, myCultureInfo)
        End If

    End Function

    Public Overloads Shared Function CPFormatNumber(ByVal n As Short) As String

        Return n.ToString(System.Globalization.CultureInfo.InvariantCulture)

    End Function

    Public Overloads Shared Function CPFormatNumber(ByVal n As Integer) As String

        Return n.ToString(System.Globalization.CultureInfo.InvariantCulture)

    End Function

    Public Overloads Shared Function CPFormatNumber(ByVal n As Long) As String

        Return n.ToString(System.Globalization.CultureInfo.InvariantCulture)

    End Function

    Public Overloads Shared Function CPFormatNumber(ByVal n As Double) As String

        Return n.ToString(System.Globalization.CultureInfo.InvariantCulture)

    End Function

    Public Overloads Shared Function CPFormatNumber(ByVal n As Single) As String

        Return n.ToString(System.Globalization.CultureInfo.InvariantCulture)

    End Function

    Public Overloads Shared Function CPFormatNumber(ByVal n As Decimal) As String

        Return n.ToString(System.Globalization.CultureInfo.InvariantCulture)

    End Function

    Public Overloads Shared Function CPFormatNumber(ByVal n As Short, _
        ByVal fs As String) As String

        ' Zero returns "0" before the format is applied, so "N2" gives "0", not "0.00". For Double
        ' and Single, -0.0 also counts as zero.
        If n = 0 Then
            Return "0"
        End If

        Return n.ToString(fs, System.Globalization.CultureInfo.CurrentUICulture)

    End Function

    Public Overloads Shared Function CPFormatNumber(ByVal n As Integer, _
        ByVal fs As String) As String

        If n = 0 Then
            Return "0"
        End If

        Return n.ToString(fs, System.Globalization.CultureInfo.CurrentUICulture)

    End Function

    Public Overloads Shared Function CPFormatNumber(ByVal n As Long, ByVal fs As String) As String

        If n = 0 Then
            Return "0"
        End If

        Return n.ToString(fs, System.Globalization.CultureInfo.CurrentUICulture)

    End Function

    Public Overloads Shared Function CPFormatNumber(ByVal n As Double, ByVal fs As String) As String

        If n = 0 Then
            Return "0"
        End If

        Return n.ToString(fs, System.Globalization.CultureInfo.CurrentUICulture)

    End Function

    Public Overloads Shared Function CPFormatNumber(ByVal n As Single, ByVal fs As String) As String

        If n = 0 Then
            Return "0"
        End If

        Return n.ToString(fs, System.Globalization.CultureInfo.CurrentUICulture)

    End Function

    Public Overloads Shared Function CPFormatNumber(ByVal n As Decimal, ByVal fs As String) As String

        If n = 0 Then
            Return "0"
        End If

        Return n.ToString(fs, System.Globalization.CultureInfo.CurrentUICulture)

    End Function


    Public Overloads Shared Function CPFormatNumber(ByVal n As Short, _
        ByVal fs As String, ByVal bCulturalAware As Boolean) As String

        If fs.Length = 0 Then
            Return n.ToString(System.Globalization.CultureInfo.CurrentUICulture)
        End If

        If bCulturalAware Then
            Return n.ToString(fs, System.Globalization.CultureInfo.CurrentUICulture)
        Else
            Dim sCultureID As String = System.Globalization.CultureInfo.InstalledUICulture.Name
            Dim myCultureInfo As New System.Globalization.CultureInfo(sCultureID)
            Return n.ToString(fs, myCultureInfo)
        End If

    End Function

    Public Overloads Shared Function CPFormatNumber(ByVal n As Integer, _
        ByVal fs As String, ByVal bCulturalAware As Boolean) As String

        If fs.Length = 0 Then
            Return n.ToString(System.Globalization.CultureInfo.CurrentUICulture)
        End If

        If bCulturalAware Then
            Return n.ToString(fs, System.Globalization.CultureInfo.CurrentUICulture)
        Else
            Dim sCultureID As String = System.Globalization.CultureInfo.InstalledUICulture.Name
            Dim myCultureInfo As New System.Globalization.CultureInfo(sCultureID)
            Return n.ToString(fs, myCultureInfo)
        End If

    End Function

    Public Overloads Shared Function CPFormatNumber(ByVal n As Long, ByVal fs As String, ByVal bCulturalAware As Boolean) As String

        If fs.Length = 0 Then
            Return n.ToString(System.Globalization.CultureInfo.CurrentUICulture)
        End If

        If bCulturalAware Then
            Return n.ToString(fs, System.Globalization.CultureInfo.CurrentUICulture)
        Else
            Dim sCultureID As String = System.Globalization.CultureInfo.InstalledUICulture.Name
            Dim myCultureInfo As New System.Globalization.CultureInfo(sCultureID)
            Return n.ToString(fs, myCultureInfo)
        End If

    End Function

    Public Overloads Shared Function CPFormatNumber(ByVal n As Double, ByVal fs As String, ByVal bCulturalAware As Boolean) As String

        If fs.Length = 0 Then
            Return n.ToString(System.Globalization.CultureInfo.CurrentUICulture)
        End If

        If bCulturalAware Then
            Return n.ToString(fs, System.Globalization.CultureInfo.CurrentUICulture)
        Else
            Dim sCultureID As String = System.Globalization.CultureInfo.InstalledUICulture.Name
            Dim myCultureInfo As New System.Globalization.CultureInfo(sCultureID)
            Return n.ToString(fs, myCultureInfo)
        End If

    End Function

    Public Overloads Shared Function CPFormatNumber(ByVal n As Single, ByVal fs As String, ByVal bCulturalAware As Boolean) As String

        If fs.Length = 0 Then
            Return n.ToString(System.Globalization.CultureInfo.CurrentUICulture)
        End If

        If bCulturalAware Then
            Return n.ToString(fs, System.Globalization.CultureInfo.CurrentUICulture)
        Else
            Dim sCultureID As String = System.Globalization.CultureInfo.InstalledUICulture.Name
            Dim myCultureInfo As New System.Globalization.CultureInfo(sCultureID)
            Return n.ToString(fs, myCultureInfo)
        End If

    End Function

    Public Overloads Shared Function CPFormatNumber(ByVal n As Decimal, ByVal fs As String, ByVal bCulturalAware As Boolean) As String

        If fs.Length = 0 Then
            Return n.ToString(System.Globalization.CultureInfo.CurrentUICulture)
        End If

        If bCulturalAware Then
            Return n.ToString(fs, System.Globalization.CultureInfo.CurrentUICulture)
        Else
            Dim sCultureID As String = System.Globalization.CultureInfo.InstalledUICulture.Name
            Dim myCultureInfo As New System.Globalization.CultureInfo(sCultureID)
            Return n.ToString(fs, myCultureInfo)
        End If
    End Function

    Public Overloads Shared Function CPFormatNumber(ByVal n As Short, ByVal dNumber As Short) As String
        ' FormatNumber uses the current culture with dNumber digits after the decimal point;
        ' 1234.5 with 2 gives "1,234.50" under en-US.
        Return FormatNumber(n, dNumber)
    End Function

    Public Overloads Shared Function CPFormatNumber(ByVal n As Integer, ByVal dNumber As Short) As String
        Return FormatNumber(n, dNumber)
    End Function

    Public Overloads Shared Function CPFormatNumber(ByVal n As Long, ByVal dNumber As Short) As String
        Return FormatNumber(n, dNumber)
    End Function

    Public Overloads Shared Function CPFormatNumber(ByVal n As Double, ByVal dNumber As Short) As String
        Return FormatNumber(n, dNumber)
    End Function

    Public Overloads Shared Function CPFormatNumber(ByVal n As Single, ByVal dNumber As Short) As String
        Return FormatNumber(n, dNumber)
    End Function

    Public Overloads Shared Function CPFormatNumber(ByVal n As Decimal, ByVal dNumber As Short) As String
        Return FormatNumber(n, dNumber)
    End Function

    ''' <Summary>
    ''' Convert FromCPFormattedNum(Datetime string) to datetime always as USEnglishDatetimeString
    ''' </Summary>
    ''' <param name="s">A datetime string in US-English format</param>
    ''' <returns>DateTime object equivalent to </returns>
    ''' <remarks></remarks>
    Public Shared Function CPUsEnDateStringToDatetime(ByVal s As String) As DateTime

        Dim vDate As Date

        Dim sDateSeparator As String
        Dim sTimeSeparator As String
        Dim sDateTime() As String
        Dim sDatePart() As String
        Dim sTimePart() As String

        sDateSeparator = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat.DateSeparator
        sTimeSeparator = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat.TimeSeparator


        ' Parts are split on single spaces: a date "M/d/yyyy", an optional time "H:m:s", then
        ' either a numeric millisecond value or AM/PM. Two spaces in a row give an empty part that
        ' CInt cannot convert.
        sDateTime = s.Split(" "c)
        '  ' Datetime in USEnglishConverted DateString format is: MM/dd/yyyy hh:mm:ss tt (tt - AM/PM Indicator)

        sDatePart = sDateTime.GetValue(0).ToString.Split(CChar(sDateSeparator))

        If sDateTime.Length = 1 Then
            ' it is a date only value
            vDate = New DateTime(CInt(sDatePart.GetValue(2)), CInt(sDatePart.GetValue(0)), CInt(sDatePart.GetValue(1)))
        Else
            ' it has a time component
            If sDateTime.Length = 2 Then
                ' The time needs all three fields; "2:05" without seconds throws
                ' IndexOutOfRangeException.
                sTimePart = sDateTime.GetValue(1).ToString.Split(CChar(sTimeSeparator))

                vDate = New DateTime(CInt(sDatePart.GetValue(2)), CInt(sDatePart.GetValue(0)), CInt(sDatePart.GetValue(1)), _
                            CInt(sTimePart.GetValue(0)), CInt(sTimePart.GetValue(1)), CInt(sTimePart.GetValue(2)))

            Else
                sTimePart = sDateTime.GetValue(1).ToString.Split(CChar(sTimeSeparator))

                ' A numeric third part is taken as milliseconds and must be 0 to 999.
                If IsNumeric(sDateTime(2)) Then
                    vDate = New DateTime(CInt(sDatePart.GetValue(2)), CInt(sDatePart.GetValue(0)), CInt(sDatePart.GetValue(1)), _
                                CInt(sTimePart.GetValue(0)), CInt(sTimePart.GetValue(1)), CInt(sTimePart.GetValue(2)), CInt(sDateTime(2)))
                Else
                    vDate = New DateTime(CInt(sDatePart.GetValue(2)), CInt(sDatePart.GetValue(0)), CInt(sDatePart.GetValue(1)), _
                                CInt(sTimePart.GetValue(0)), CInt(sTimePart.GetValue(1)), CInt(sTimePart.GetValue(2)))

                    ' PM adds 12 only to hours below 12, so "12:30:00 PM" stays 12:30 and "2:05:09
                    ' PM" becomes 14:05:09. AM takes 12 from hour 12, so "12:30:00 AM" becomes 0:30.
                    If String.Compare(sDateTime.GetValue(2).ToString, "PM", True) = 0 AndAlso vDate.Hour < 12 Then
                        vDate = vDate.AddHours(12)
                    ElseIf String.Compare(sDateTime.GetValue(2).ToString, "AM", True) = 0 AndAlso vDate.Hour = 12 Then
                        vDate = vDate.AddHours(-12)
                    End If
                End If
            End If
        End If

        CPUsEnDateStringToDatetime = vDate

    End Function

    ''' <Summary>
    ''' Convert FromCPFormattedNum(String) to decimal always as USEnglishDecimalString
    ''' </Summary>
    ''' <param name="s">A decimal string in US-English format</param>
    ''' <returns>Decimal object equivalent to the srCPFormattedNumStr</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function CPUsEnDecimalStringToDecimal(ByVal s As String) As Decimal
        ' Reading as en-US makes "," the group separator and "." the decimal point regardless of
        ' thread culture. Nothing converts to 0, and unparsable text throws FormatException. The
        ' other CPUsEn converters behave the same way.
        CPUsEnDecimalStringToDecimal = System.Convert.ToDecimal(s, New System.Globalization.CultureInfo("en-US"))

    End Function

    ''' <Summary>
    ''' Convert FromCPFormattedNum(String) to double always as USEnglishDoubleString
    ''' </Summary>
    ''' <param name="s">A double string in US-English format</param>
    ''' <returns>Double object equivalent to the srCPFormattedNumStr</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function CPUsEnDoubleStringToDouble(ByVal s As String) As Double
        CPUsEnDoubleStringToDouble = System.Convert.ToDouble(s, New System.Globalization.CultureInfo("en-US"))

    End Function

    ''' <Summary>
    ''' Convert FromCPFormattedNum(String) to Int16 always as USEnglishInt16String
    ''' </Summary>
    ''' <param name="s">An Int16 string in US-English format</param>
    ''' <returns>Int16 object equivalent to the srCPFormattedNumStr</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function CPUsEnInt16StringToInt16(ByVal s As String) As Short
        ' Values outside -32768 to 32767 throw OverflowException.
        CPUsEnInt16StringToInt16 = System.Convert.ToInt16(s, New System.Globalization.CultureInfo("en-US"))

    End Function

    ''' <Summary>
    ''' Convert FromCPFormattedNum(String) to Int32 always as USEnglishInt32String
    ''' </Summary>
    ''' <param name="s">An Int32 string in US-English format</param>
    ''' <returns>Int32 object equivalent to the srCPFormattedNumStr</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function CPUsEnInt32StringToInt32(ByVal s As String) As Integer
        CPUsEnInt32StringToInt32 = System.Convert.ToInt32(s, New System.Globalization.CultureInfo("en-US"))

    End Function

    ''' <Summary>
    ''' Convert FromCPFormattedNum(String) to Int64 always as USEnglishInt64String
    ''' </Summary>
    ''' <param name="s">An Int64 string in US-English format</param>
    ''' <returns>Int64 object equivalent to the srCPFormattedNumStr</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function CPUsEnInt64StringToInt64(ByVal s As String) As Long
        CPUsEnInt64StringToInt64 = System.Convert.ToInt64(s, New System.Globalization.CultureInfo("en-US"))

    End Function

    ''' <Summary>
    ''' Convert FromCPFormattedNum(String) to single always as USEnglishSingleString
    ''' </Summary>
    ''' <param name="s">A single string in US-English format</param>
    ''' <returns>Single object equivalent to the srCPFormattedNumStr</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function CPUsEnSingleStringToSingle(ByVal s As String) As Single
        CPUsEnSingleStringToSingle = System.Convert.ToSingle(s, New System.Globalization.CultureInfo("en-US"))

    End Function

    Public Shared Function CP_decodeURL(ByVal ch1sStr As String) As String

        If String.IsNullOrEmpty(ch1sStr) Then
            Return String.Empty
        End If

        ' UrlDecode also turns "+" into a space.
        Return HttpUtility.UrlDecode(ch1sStr)

    End Function

    Public Shared Function CP_encodeURL(ByVal ch1sStr As String) As String

        If String.IsNullOrEmpty(ch1sStr) Then
            Return String.Empty
        End If

        Return AntiXssEncoder.UrlEncode(ch1sStr)

    End Function

    ''' <summary>
    '''  Decrypt field values in query string 
    '''  (directly comes from function DecryptQueryStringValue in albezo.asp.common.vbs)
    ''' </summary>
    ''' <param name="sKey">A string. Decrypt key string.</param>
    ''' <param name="sValue">A string. Value to be decrypted.</param>
    ''' <returns>A string.</returns>
    ''' <remarks></remarks>
    Public Shared Function DecryptQueryStringValue(ByVal sKey As String, ByVal sValue As String) As String

        If String.IsNullOrEmpty(sValue) Then
            Return String.Empty
        End If

        DecryptQueryStringValue = String.Empty

        Using oCrypto As New Crypto
            Try
                ' A Nothing key throws inside the Try and also yields an empty string, as does any
                ' decryption failure. Both this method and EncryptQueryStringValue call
                ' GenerateKey with the same text, including the fixed default for an empty key.
                If sKey.Length = 0 Then
                    oCrypto.GenerateKey("QUERYSTRING_DEFAULT_KEY_PLACEHOLDER")
                Else
                    oCrypto.GenerateKey(sKey)
                End If

                DecryptQueryStringValue = oCrypto.Decrypt(sValue)
            Catch ex2 As Exception
                Return String.Empty
            End Try
        End Using

        Return DecryptQueryStringValue
    End Function

    Public Shared Function Empty2DataTypeMini(ByVal vObj As Object, Optional ByVal dataType As DbType = DbType.String, Optional ByVal returnNullId As CPEmptyGuidType = CPEmptyGuidType.ReturnEmptyString) As Object
        Dim vOutObj As Object
        vOutObj = vObj

        Try
            Dim bValueIsEmpty As Boolean = False

            ' CStr runs on every non-null value, so a value with no string conversion fails here
            ' and the whole call returns Nothing. Empty means Nothing, DBNull or a value whose
            ' string form is "".
            If IsNothing(vObj) OrElse IsDBNull(vObj) OrElse (CStr(vObj) = "") Then
                bValueIsEmpty = True
            End If

            Select Case dataType
                Case DbType.Boolean
                    If bValueIsEmpty Then
                        vOutObj = False
                    Else
                        vOutObj = CBool(vObj)
                    End If
                Case DbType.Date, DbType.DateTime
                    If bValueIsEmpty Then
                        ' Empty dates become DateTime.MinValue.
                        vOutObj = DateTime.MinValue
                    Else
                        vOutObj = CDate(vObj)
                    End If
                Case DbType.Byte
                    If bValueIsEmpty Then
                        ' The literal 0 is a boxed Integer, so every empty numeric case returns
                        ' Integer 0 whatever dataType says.
                        vOutObj = 0
                    Else
                        vOutObj = CByte(vObj)
                    End If
                Case DbType.Decimal
                    If bValueIsEmpty Then
                        vOutObj = 0
                    Else
                        vOutObj = CDec(vObj)
                    End If
                Case DbType.Double
                    If bValueIsEmpty Then
                        vOutObj = 0
                    Else
                        vOutObj = CDbl(vObj)
                    End If
                Case DbType.Guid
                    Select Case returnNullId
                        Case CPEmptyGuidType.ReturnEmptyString
                            If bValueIsEmpty Then
                                vOutObj = String.Empty
                            Else
                                vOutObj = Utility.FormatGuid(vObj)
                            End If
                        Case CPEmptyGuidType.ReturnNullIdString
                            If bValueIsEmpty Then
                                vOutObj = Utility.FormatGuid(Guid.Empty)
                            Else
                                vOutObj = Utility.FormatGuid(vObj)
                            End If
                        ' In this and the next two modes a non-empty value is returned as passed,
                        ' without parsing or formatting.
                        Case CPEmptyGuidType.ReturnNullIdGuid
                            If bValueIsEmpty Then
                                vOutObj = Guid.Empty
                            End If
                        Case CPEmptyGuidType.ReturnDBNull
                            If bValueIsEmpty Then
                                vOutObj = DBNull.Value
                            End If
                        Case CPEmptyGuidType.ReturnNothing
                            If bValueIsEmpty Then
                                vOutObj = Nothing
                            End If
                    End Select
                Case DbType.Int16
                    If bValueIsEmpty Then
                        vOutObj = 0
                    Else
                        vOutObj = CShort(vObj)
                    End If
                Case DbType.Int32
                    If bValueIsEmpty Then
                        vOutObj = 0
                    Else
                        vOutObj = CInt(vObj)
                    End If
                Case DbType.Int64
                    If bValueIsEmpty Then
                        vOutObj = 0
                    Else
                        vOutObj = CLng(vObj)
                    End If
                Case DbType.AnsiString, DbType.String
                    If bValueIsEmpty Then
                        vOutObj = String.Empty
                    Else
                        vOutObj = CStr(vObj)
                    End If
                ' Other DbType values return vObj unchanged, empty or not.
                Case Else
                    vOutObj = vObj
            End Select
        Catch
            Return Nothing
        End Try

        Return vOutObj

    End Function

    Public Shared Function Empty2Nothing(ByVal vObj As Object, ByVal dataType As DbType, _
                Optional ByVal iRetType As CPReturnType = CPReturnType.ReturnNothing) As Object

        Dim vTmpObj As Object
        vTmpObj = Nothing

        ' Identity values are handled like empty ones. Non-empty values go to Empty2DataTypeMini
        ' in its default ReturnEmptyString Guid mode. CStr here is outside any Try, so an
        ' unconvertible value throws.
        If Not IsNothing(vObj) AndAlso Not IsDBNull(vObj) AndAlso Not (TypeOf vObj Is Identity) AndAlso (CStr(vObj) <> "") Then
            vTmpObj = Empty2DataTypeMini(vObj, dataType)
        Else
            Select Case iRetType
                Case CPReturnType.ReturnNothing
                    'Do nothing here.
                Case CPReturnType.ReturnDBNull
                    vTmpObj = DBNull.Value
                ' Only Guid gets String.Empty for XML; other types stay Nothing.
                Case CPReturnType.ReturnForXMLNode
                    Select Case dataType
                        Case DbType.Guid
                            vTmpObj = String.Empty
                        Case Else
                            'do nothing
                    End Select
            End Select
        End If

        Return vTmpObj

    End Function

    ''' <summary>
    '''  Encrypt field values in query string 
    '''  (directly comes from function EncryptQueryStringValue in albezo.asp.common.vbs)
    ''' </summary>
    ''' <param name="sKey">A string. Encrypt key string.</param>
    ''' <param name="sValue">A string. Value to be encrypted.</param>
    ''' <returns>A string.</returns>
    ''' <remarks></remarks>
    Public Shared Function EncryptQueryStringValue(ByVal sKey As String, ByVal sValue As String) As String

        If String.IsNullOrEmpty(sValue) Then
            Return String.Empty
        End If

        EncryptQueryStringValue = String.Empty

        Using oCrypto As New Crypto
            Try
                If sKey.Length = 0 Then
                    oCrypto.GenerateKey("QUERYSTRING_DEFAULT_KEY_PLACEHOLDER")
                Else
                    oCrypto.GenerateKey(sKey)
                End If

                EncryptQueryStringValue = oCrypto.Encrypt(sValue)
            Catch ex2 As Exception
                ' On any failure, including a Nothing key, the input comes back unchanged.
                Return sValue
            End Try
        End Using

    End Function

    Public Overloads Shared Function EntityName(ByVal iEntity As CPEntity) As String

        Return EntityName(iEntity, EntityStringType.EntityName)

    End Function

    ''' <summary>
    ''' Only KnowledgeManagement, Resource, ResourceRequest, SupportDesk and Task have a different
    ''' table name. Unknown values give "".
    ''' </summary>
    Public Overloads Shared Function EntityName(ByVal iEntity As CPEntity, ByVal iStrType As EntityStringType) As String

        Select Case iEntity
            Case CPEntity.Budget
                Return "Budget"
            Case CPEntity.Contact
                Return "Contact"
            Case CPEntity.Customer
                Return "Customer"
            Case CPEntity.Engagement
                Return "Engagement"
            Case CPEntity.EngRevRec
                Return "EngRevRec"
            Case CPEntity.Expense
                Return "Expense"
            Case CPEntity.FundingSource
                Return "FundingSource"
            Case CPEntity.Invoice
                Return "Invoice"
            Case CPEntity.KnowledgeManagement
                If iStrType = EntityStringType.TableName Then
                    Return "KMAttachment"
                Else
                    Return "KnowledgeManagement"
                End If
            Case CPEntity.Opportunity
                Return "Opportunity"
            Case CPEntity.Portfolio
                Return "Portfolio"
            Case CPEntity.Product
                Return "Product"
            Case CPEntity.Project
                Return "Project"
            Case CPEntity.Request
                Return "Request"
            Case CPEntity.RequestDemand
                Return "RequestDemand"
            Case CPEntity.RequestTime
                Return "RequestTime"
            Case CPEntity.Resource
                If iStrType = EntityStringType.TableName Then
                    Return "Resources"
                Else
                    Return "Resource"
                End If
            Case CPEntity.ResourceAddress
                Return "ResourceAddress"
            Case CPEntity.ResourceRate
                Return "ResourceRate"
            Case CPEntity.ResourcePayroll
                Return "ResourcePayroll"
            Case CPEntity.ResourceRequest
                If iStrType = EntityStringType.TableName Then
                    Return "ProjectedResources"
                Else
                    Return "ResourceRequest"
                End If
            Case CPEntity.Requisition
                Return "Requisition"
            Case CPEntity.SupportDesk
                If iStrType = EntityStringType.TableName Then
                    Return "HelpDesk"
                Else
                    Return "SupportDesk"
                End If
            Case CPEntity.Task
                If iStrType = EntityStringType.TableName Then
                    Return "Tasks"
                Else
                    Return "Task"
                End If
            Case CPEntity.TaskAssignment
                Return "TaskAssignment"
            Case CPEntity.Time
                Return "Time"
            Case CPEntity.OPPFROMPR
                Return "OPPFROMPR"
            Case Else
                Return ""
        End Select

    End Function

    Public Shared Function EntityName2Byte(ByVal sEntityName As String) As CPEntity

        Try
            ' Parsing ignores case and also accepts numeric text, returning that number even when
            ' no member has it. Nothing or an unmatched name gives UnKnown.
            Return [Enum].Parse(GetType(CPEntity), sEntityName, True)
        Catch ex As Exception
            Return CPEntity.UnKnown
        End Try

    End Function

    Public Overloads Shared Function FormatGuid(ByVal id As Guid, Optional ByVal returnLower As Boolean = False) As String

        Dim strGuid As String = String.Empty

        Try
            If returnLower Then
                strGuid = id.ToString
            Else
                ' The two modes differ in braces as well as case: the default gives upper case in
                ' braces, returnLower gives lower case without braces.
                strGuid = id.ToString("B").ToUpper
            End If
            Return strGuid
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Overloads Shared Function FormatGuid(ByVal id As String, Optional ByVal returnLower As Boolean = False) As String
        Dim strGuid As String = String.Empty

        Try
            If Not id Is Nothing Then
                ' Only the 36-character "D" form and 38-character braced forms are parsed. The
                ' 32-digit "N" form and any invalid text give String.Empty.
                If id.Length = 36 OrElse id.Length = 38 Then
                    strGuid = FormatGuid(New Guid(id), returnLower)
                End If
            End If
            Return strGuid
        Catch ex As Exception
            Return String.Empty
        End Try

    End Function

    Public Overloads Shared Function GetAppURLHead(ByVal Uri As System.Uri, ByVal AppPath As String) As String

        Dim strUrl As String = String.Empty
        Dim iIndex As Integer

        Dim sUri As String = Uri.ToString
        iIndex = sUri.IndexOf("//")
        strUrl = sUri.Substring(0, iIndex + 2) 'get the http string
        sUri = sUri.Substring(iIndex + 2, sUri.Length - iIndex - 2)
        iIndex = sUri.IndexOf("/")
        strUrl = strUrl + sUri.Substring(0, iIndex)
        If AppPath = "/" Then
            Return strUrl
        Else
            Return strUrl + AppPath
        End If
    End Function

    ''' <summary>
    ''' Returns the server's (SQL) current datetime, or local datetime if a sql connection cannot be established.
    ''' </summary>
    ''' <returns>Current datetime</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDbTimeStamp() As DateTime

        Try

            Using db As New DBAccess
                Return Convert.ToDateTime(db.ExecuteScalar("SELECT GETDATE()", Nothing, CommandType.Text, 0))
            End Using
        Catch ex As Exception
            ' On any failure the web server's local time is returned instead of the database time.
            Return DateTime.Now
        End Try

    End Function

    Public Shared Function GetGUID(ByVal sGUID As String) As Guid

        Dim guidTempResId As Guid = Nothing

        ' Unparsable or Nothing input returns Guid.Empty.
        Guid.TryParse(sGUID, guidTempResId)

        GetGUID = guidTempResId

    End Function

    ''' <summary>
    ''' Gets the main frame name depending on the Session ID.
    ''' </summary>
    ''' <param name="sessionId">current session id.</param>
    ''' <returns>Main content frame name for the Albezo application.</returns>
    Public Shared Function GetMainContentFrameName(ByVal sessionId As String) As String
        'The reason why you need to remove the "{" and "}" character is because it can 
        'cause error with the javacode:
        'eval("document.frames('contentA3AD6BDF-D9A2-4142-85D1-1F3736B980B1').document.frames['DataForm0'].document.forms[0]");
        'current solution is to remove it
        'other option is to replace them with character that is allowed like "$lp$"..ect
        Return "content" & Regex.Replace(sessionId, "^\{*|\}*$|\-", "")
    End Function

    Public Shared Function GetParaArray(ByVal oName As Object, ByVal oType As Object, ByVal oDir As Object, ByVal oVal As Object) As System.Array
        ' Element order is name, type, direction, value.
        Return New Object() {oName, oType, oDir, oVal}
    End Function

    ''' <summary>
    ''' through app href + referencefile specified, gives you a relative path (with ../'s)
    ''' </summary>
    ''' <param name="oRequest"></param>
    ''' <param name="ReferenceFile"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetRelativePathByRootPath(ByRef oRequest As HttpRequest, ByVal ReferenceFile As String) As String

        Dim AppPath As String = oRequest.ApplicationPath
        Dim CurrentFile As String = oRequest.Url.AbsolutePath
        Dim Rindex As Integer = 0

        ' For these XML endpoints the depth is taken from the referring page, so UrlReferrer must
        ' be set. The comparison is exact and case-sensitive on the full path.
        If CurrentFile = "/UDF/UDFDataPresentationSrv.aspx" _
            OrElse CurrentFile = "/SystemManager/SystemManagerXML.aspx" _
            OrElse CurrentFile = "/SystemManager/EmbeddedTreeviewXML.aspx" _
            OrElse CurrentFile = "/EmbeddedTreeviewXML.aspx" _
            OrElse CurrentFile = "/EmbeddedRefreshTreeviewXML.aspx" Then
            CurrentFile = oRequest.UrlReferrer.AbsolutePath
        End If

        ' A root application path "/" has length 1 and is not stripped.
        If AppPath.Length > 1 Then
            CurrentFile = CurrentFile.Substring(AppPath.Length)
        End If

        Dim tmpStr As String() = CurrentFile.Split("/"c)
        CurrentFile = String.Empty

        ' One "../" is added per folder level: "/sub/page.aspx" splits into three parts and gives
        ' "../", while "/page.aspx" splits into two and gives none.
        For Rindex = 0 To tmpStr.Length - 3
            CurrentFile = CurrentFile & "../"
        Next

        If ReferenceFile.StartsWith("/") OrElse ReferenceFile.StartsWith("\") Then
            ReferenceFile = ReferenceFile.Substring(1)
        End If
        Return CurrentFile & ReferenceFile

    End Function

    Public Shared Function GetRelativePathByRootPath(ByVal AppPath As String, ByVal CurrentFile As String, ByVal ReferenceFile As String) As String
        Dim Rindex As Integer = 0

        If AppPath.Length > 1 Then
            CurrentFile = CurrentFile.Substring(AppPath.Length)
        End If

        Dim tmpStr As String() = CurrentFile.Split("/"c)
        CurrentFile = String.Empty

        For Rindex = 0 To tmpStr.Length - 3
            CurrentFile = CurrentFile & "../"
        Next

        If ReferenceFile.StartsWith("/") Or ReferenceFile.StartsWith("\") Then
            ReferenceFile = ReferenceFile.Substring(1)
        End If
        Return CurrentFile & ReferenceFile
    End Function

    ''' <summary> 
    ''' The function will get supported tablet browser list from server configuration and put them into a string.
    ''' </summary>
    ''' <returns>A String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSupportedTabletDevice() As String
        If ConfigurationManager.AppSettings(Supported_Tablet_Device) Is Nothing Then
            Return String.Empty
        Else
            Dim supportedDevices = ConfigurationManager.AppSettings(Supported_Tablet_Device).ToString()
            ' Config entries separated by ";" are returned separated by "|".
            If supportedDevices.Length > 0 Then supportedDevices = supportedDevices.Replace(";", "|")
            Return supportedDevices
        End If
    End Function

    Public Shared Function GetworkGroupName(ByVal qryStrWkGrpId As String) As String

        Dim strWorkGroup As String
        strWorkGroup = String.Empty

        Try
            If Len(qryStrWkGrpId) > 0 Then

                Using objDB As New DBAccess
                    Dim objParams As New ArrayList

                    ' An invalid ID throws in New Guid, and the Catch rethrows a plain Exception
                    ' carrying only the message.
                    objParams.Add(New CPDBParameter("@rid", DbType.Guid, New Guid(qryStrWkGrpId)))

                    Using drAllItems As IDataReader = objDB.ExecuteReader("SELECT Name, AlternateName From Workgroup WHERE Deleted = 0 AND WorkgroupId= ?", objParams, CommandType.Text, CommandBehavior.CloseConnection, 0)

                        If drAllItems.Read Then
                            ' The two columns are joined with no separator, and DBNull contributes
                            ' nothing.
                            strWorkGroup = String.Concat(drAllItems("Name"), drAllItems("AlternateName"))
                        End If

                    End Using

                End Using

            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return strWorkGroup
    End Function

    Public Shared Function GetXmlNodeBooleanValue(ByRef oNode As XmlElement) As Boolean
        ' Texts longer than two characters go through CBool, e.g. "True" or "False". Shorter ones
        ' are true only for "1", so "0", "" and "-1" are false.
        If oNode.InnerText.Length > 2 Then
            Return CBool(oNode.InnerText)
        Else
            If oNode.InnerText = "1" Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Variable supplies only the enum type and must not be Nothing. The match is case-sensitive,
    ''' and numeric text is accepted.
    ''' </summary>
    Public Shared Function GetXmlNodeEnumValue(ByVal Variable As Object, ByRef oNode As XmlElement) As Object
        '' Clients send back decimal values and enums are strings now
        Return System.Enum.Parse(Variable.GetType, oNode.InnerText)
    End Function

    Public Shared Function GetXmlNodeEnumValue(ByVal Variable As Object, ByVal sValue As String) As Object
        '' Clients send back decimal values and enums are strings now
        Return System.Enum.Parse(Variable.GetType, sValue)
    End Function

    Public Shared Function GetXmlNodeInt16Value(ByRef oNode As XmlElement) As Int16
        Dim iValue As Short = 0
        If oNode.InnerText.Length > 0 Then
            ' Empty text gives 0. CShort rounds fractions to even, so "2.5" gives 2, and
            ' out-of-range text throws OverflowException.
            iValue = CShort(oNode.InnerText)
        End If
        Return iValue
    End Function

    Public Shared Function GetXmlNodeInt32Value(ByRef oNode As XmlElement) As Int32
        Dim iValue As Integer = 0
        If oNode.InnerText.Length > 0 Then
            iValue = CInt(oNode.InnerText)
        End If
        Return iValue
    End Function

    Public Overloads Shared Function GuidTos(ByVal g As Guid) As String
        Return g.ToString("D")
    End Function
    ''' <summary>
    '''  Transform Guid to string if it is valid Guid. State: D
    '''         returnValue = Guid.ToString("D")
    ''' </summary>
    ''' <param name="g"></param>
    ''' <returns>validated string</returns>
    Public Overloads Shared Function GuidTos(ByVal g As String) As String
        '' Validate g and return same string if it's not Guid.
        Dim tmp As Guid
        ' Valid IDs are normalised to lower-case "D" form without braces; anything else, including
        ' Nothing, is returned unchanged.
        If Guid.TryParse(g, tmp) Then
            Return tmp.ToString("D")
        Else
            Return g
        End If
    End Function
    ''' <summary>
    '''  Transform Guid to string. state: Surrounded by Curly Braces {}
    '''         returnValue = "{" & Guid.ToString.ToUpper & "}"
    ''' </summary>
    ''' <param name="sGuid"></param>
    ''' <returns></returns>
    Public Overloads Shared Function GuidToString(ByVal sGuid As String) As String
        Try
            Return GuidToString(New Guid(sGuid))
        Catch ex As Exception
            ' The original exception is replaced, so the caller sees only this message.
            Throw New Exception("The parameter sGuid is not GUID format.")
        End Try
    End Function

    ''' <summary>
    '''  Transform Guid to string. 
    ''' </summary>
    ''' <param name="Guid"></param>
    ''' <returns></returns>
    Public Overloads Shared Function GuidToString(ByVal Guid As Guid) As String

        ' This is the same text as FormatGuid's default upper-case braced form.
        Return "{" & Guid.ToString.ToUpper & "}"

    End Function

    Public Shared Function IsEmptyGuid(ByVal sGuid As String) As Boolean
        ' Exact string comparison: it matches the all-zero ID with or without braces, but not the
        ' 32-digit form or text with surrounding spaces.
        Return sGuid = Guid.Empty.ToString OrElse sGuid = Guid.Empty.ToString("B")
    End Function

    Public Shared Function IsMobile(ByVal sUserAgent As String) As Boolean
        Dim bIsMobile As Boolean = False

        If ConfigurationManager.AppSettings(SUPPORTED_MOBILE_DEVICE) Is Nothing Then
            Return False
        End If
        Dim list As String() = ConfigurationManager.AppSettings(SUPPORTED_MOBILE_DEVICE).Split(";"c)

        For Each item In list
            ' An empty list entry, for example from a trailing ";", matches every user agent
            ' because IndexOf("") is 0. sUserAgent must not be Nothing.
            If sUserAgent.ToLower.IndexOf(item.ToLower) > -1 Then
                bIsMobile = True
                Exit For
            End If
        Next
        Return bIsMobile
    End Function

    ''' <summary>
    ''' Check if the user is using a supported Tablet device. 
    ''' </summary>
    ''' <param name="UserAgent">User agent string</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsTablet(ByVal UserAgent As String) As Boolean
        If ConfigurationManager.AppSettings(Supported_Tablet_Device) Is Nothing Then
            Return False
        End If
        Dim bIsTablet As Boolean = False
        Dim deviceList As String() = ConfigurationManager.AppSettings(Supported_Tablet_Device).Split(";"c)
        For Each d In deviceList
            ' The same rules as IsMobile apply: an empty entry matches everything, and UserAgent
            ' must not be Nothing.
            If UserAgent.ToLower.IndexOf(d.ToLower) > -1 Then
                bIsTablet = True
                Exit For
            End If
        Next
        Return bIsTablet
    End Function

    Public Shared Function IsValidId(ByRef sId As String, Optional ByVal allowNullId As Boolean = False) As Boolean

        Dim SOfGuid As Guid
        Dim bolIsValidId As Boolean = False

        If Not sId Is Nothing Then
            If sId.Length = 36 OrElse sId.Length = 38 Then
                Try
                    SOfGuid = New Guid(sId)
                    ' sId is rewritten to upper-case braced form only on success; on failure it is
                    ' left as passed. Guid.Empty counts as valid only with allowNullId.
                    If allowNullId Or (SOfGuid <> Guid.Empty) Then
                        'To convert the given sId to "{GUID}" format
                        sId = "{" & SOfGuid.ToString.ToUpper & "}"
                        bolIsValidId = True
                    End If
                Catch ex As Exception
                    bolIsValidId = False
                End Try
            End If
        End If
        Return (bolIsValidId)
    End Function

    ''' <summary>
    ''' Convert Nothing to String.Empty so it can be used
    ''' Returns String.Empty If Nothing, otherwise returns the String.
    ''' </summary>
    ''' <param name="str">String to check</param>
    ''' <returns>String.Empty or the original string</returns>
    ''' <remarks></remarks>
    Public Shared Function Nothing2Empty(ByVal str As String) As String
        If IsNothing(str) Then
            Return String.Empty
        End If
        Return str
    End Function

    Public Shared Sub RaiseErrorToEventLog(ByVal iSource As CPEventSource, ByVal iEventLogEntryType As EventLogEntryType, _
                        ByVal oException As System.Exception)

        Dim sLogName As String = "Albezo"
        Dim sSource As String = String.Empty
        Dim strProblem As New StringBuilder("")
        Select Case iSource
            Case CPEventSource.Albezo
                sSource = "Albezo"
            Case CPEventSource.ReportDesigner
                sSource = "Report Designer"
            Case CPEventSource.SystemManager
                sSource = "System Manager"
            Case CPEventSource.LegacyInterface
                sSource = "Legacy Interface"
            Case CPEventSource.CPSQLDependency
                sSource = "CPSQLDepenency"
            Case CPEventSource.AlbezoMail
                sSource = "CP Mail"
            Case CPEventSource.CPGuestLicenses
                sSource = "CPGuestLicenses"
            Case CPEventSource.AldaNo
                sSource = "AldaNo"
            Case CPEventSource.CPExportPublishing
                sSource = "CPExportPublishing"
            Case CPEventSource.CPControls
                sSource = "CPControls"
            Case CPEventSource.WorkflowEscalation
                sSource = "WorkflowEscalation"
            Case Else
                sSource = "Albezo"
        End Select

        Try
            strProblem.AppendLine("Source: " + oException.Source)
            strProblem.AppendLine("Description: " + oException.Message)
            ' Environment.StackTrace is the stack at the logging call, not oException.StackTrace.
            strProblem.AppendLine("StackTrace: " + Environment.StackTrace)
            If oException.InnerException Is Nothing Then
            Else
                strProblem.AppendLine("Inner Exception: " + oException.InnerException.ToString)
            End If

            ' Creating a source needs administrative rights, and SourceExists can throw without
            ' them. Such failures fall into the Catch and nothing is logged. Entries longer than
            ' the event log limit also throw and are dropped.
            If Not EventLog.SourceExists(sSource) Then
                EventLog.CreateEventSource(sSource, sLogName)
            End If

            EventLog.WriteEntry(sSource, strProblem.ToString, iEventLogEntryType)
        Catch ex As Exception
            'It is very rare that the write event log failed.  In case,
            'we don't want to have program crashed.
            Return
        Finally
            strProblem = Nothing
        End Try

    End Sub

    Public Shared Sub RaiseMessageToEventLog(ByVal iSource As CPEventSource, ByVal iEventLogEntryType As EventLogEntryType, _
                        ByVal sMessage As String)

        Dim sLogName As String = "Albezo"
        Dim sSource As String = String.Empty

        Select Case iSource
            Case CPEventSource.Albezo
                sSource = "Albezo"
            Case CPEventSource.ReportDesigner
                sSource = "Report Designer"
            Case CPEventSource.SystemManager
                sSource = "System Manager"
            Case CPEventSource.LegacyInterface
                sSource = "Legacy Interface"
            Case CPEventSource.CPSQLDependency
                sSource = "CPSQLDepenency"
            Case CPEventSource.AlbezoMail
                sSource = "CP Mail"
            Case CPEventSource.CPGuestLicenses
                sSource = "CPGuestLicenses"
            Case CPEventSource.AldaNo
                sSource = "AldaNo"
            Case CPEventSource.CPExportPublishing
                sSource = "CPExportPublishing"
            Case CPEventSource.CPControls
                sSource = "CPControls"
            ' WorkflowEscalation has no case here, so those messages go under the Albezo source.
            Case Else
                sSource = "Albezo"
        End Select

        Try

            If Not System.Diagnostics.EventLog.SourceExists(sSource) Then
                System.Diagnostics.EventLog.CreateEventSource(sSource, sLogName)
            End If

            System.Diagnostics.EventLog.WriteEntry(sSource, sMessage.ToString(), iEventLogEntryType)
        Catch ex As Exception
            'It is very rare that the write event log failed.  In case,
            'we don't want to have program crashed.
            Return
        Finally
            sMessage = Nothing
        End Try

    End Sub

    ''' <summary>
    '''  Remove last 4 char from the string - "' or '" from e.g. "'{10000001-0000-0000-0000-000000000001}' or '"  
    '''  (directly comes from function RemoveLast4CharFromString in Albezo.asp.common.vbs)
    ''' </summary>
    ''' <param name="s">string from which you wants to remove last 4 chars</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RemoveLast4CharFromString(ByVal s As String) As String
        If s.Length > 0 Then
            ' Strings of one to three characters throw ArgumentOutOfRangeException, and Nothing
            ' throws as well.
            s = s.Substring(0, s.Length - 4)
        End If
        Return s
    End Function

    ''' <summary>
    '''  Remove last char from the string - "," from e.g. "'{10000001-0000-0000-0000-000000000001}', "  
    '''  (directly comes from function RemoveLastCharFromString in Albezo.asp.common.vbs)
    ''' </summary>
    ''' <param name="s">string from which you wants to remove last char</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RemoveLastCharFromString(ByVal s As String) As String
        If s.Length > 0 Then
            s = s.Substring(0, s.Length - 1)
        End If
        Return s
    End Function

    Public Shared Function RenderDivforProfile(ByVal id As String, ByVal label As String, _
       ByVal value As String, ByVal URL As String, Optional ByVal extralString As String = "", _
       Optional ByVal bolShowlink As Boolean = True) As String

        Dim sbDiv As New StringBuilder(1024)

        ' id, URL and extralString are written as given. Only label and value pass through
        ' ConvToHTML, and the plain-text value skips sanitizing.
        sbDiv.Append("<div id=""" & id & """ class=""profileRow"">")
        sbDiv.Append("<label class=""txt"">" & ConvToHTML(label) & "</label>")
        ' In VB a Nothing URL equals String.Empty, so it also gives the plain span.
        If URL = String.Empty Or Not bolShowlink Then
            sbDiv.Append("<span class=""profileText"">" & ConvToHTML(value, False) & "</span>")
        Else
            sbDiv.Append("<a href=""" & URL & """>" & ConvToHTML(value) & "</a>")
        End If
        If Not String.IsNullOrEmpty(extralString) Then
            sbDiv.Append(extralString)
        End If
        sbDiv.AppendLine("</div>")
        Return sbDiv.ToString

    End Function

    Public Shared Function RenderDivforProfileRaw(ByVal id As String, ByVal label As String, _
           ByVal value As String, Optional ByVal style As String = "") As String

        Dim sbDiv As New StringBuilder(1024)

        sbDiv.Append("<div class=""profileRow"" id=""" & id & """>")
        sbDiv.Append("<label class=""txt"">" & label & "</label>")
        ' Nothing here is encoded, and style is appended after display:inline-block inside the
        ' attribute.
        sbDiv.Append("<span style=""display:inline-block;" & style & """>" & value & "</span>")
        sbDiv.AppendLine("</div>")

        Return sbDiv.ToString

    End Function

    Public Shared Function RenderDivforSystemManager(ByVal id As String, ByVal label As String, _
       ByVal value As String, ByVal URL As String, Optional ByVal extralString As String = "", _
       Optional ByVal bolShowlink As Boolean = True) As String

        Dim sbDiv As New StringBuilder(1024)

        sbDiv.Append("<div id=""" & id & """ >")
        sbDiv.Append("<label class=""txt"">" & ConvToHTML(label) & "</label>")
        If URL = "" Or Not bolShowlink Then
            sbDiv.Append("<span id=""" & id & "_span"" " + "style=""padding-left:4px;""" & ">" & ConvToHTML(value, False) & "</span>")
        Else
            sbDiv.Append("<a id=""" & id & "_a"" href=""" & URL & """ " + "style=""padding-left:4px;""" & ">" & ConvToHTML(value) & "</a>")
        End If
        If extralString <> "" Then
            sbDiv.Append(extralString)
        End If
        sbDiv.AppendLine("</div>")

        Return sbDiv.ToString

    End Function

    Public Shared Function ResManagerOfWorkgroups(ByVal UserId As String, ByVal ResId As String) As Boolean

        ResManagerOfWorkgroups = Nothing

        Try
            Using objDB As New DBAccess
                Dim objParams As New ArrayList

                objParams.Add(New CPDBParameter("@ResourceID", DbType.Guid, New Guid(UserId)))
                objParams.Add(New CPDBParameter("@ViewResourceID", DbType.Guid, New Guid(ResId)))

                Using drAllItems As IDataReader = objDB.ExecuteReader("GetResManagerWorkgroups", objParams, CommandType.StoredProcedure, CommandBehavior.CloseConnection, 0)
                    ' True when the procedure returns at least one row; the Nothing assigned above
                    ' reads as False.
                    If drAllItems.Read Then
                        ResManagerOfWorkgroups = True
                    End If
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>Removes any unsafe characters from a string. </summary>
    ''' <remarks> 
    ''' A broken string that can be used for malicious attempts at url
    ''' javascript exploit or cross-site scripting. http://www.owasp.org/index.php/XSS 
    ''' </remarks>
    ''' <param name="value">Dirty string containing potential unsafe characters.</param>
    ''' <param name="textArea">boolean indicating if needing to process TextArea specific input</param>
    ''' <returns>A clean string.</returns>
    Public Shared Function Sanitize(value As String, Optional ByVal textArea As Boolean = False) As String
        ' Nothing and empty come back as passed, so Nothing stays Nothing.
        If String.IsNullOrEmpty(value) Then
            Return value
        End If

        Dim isClean As Boolean = True
        Dim scrubbed As New StringBuilder(value.Length)
        For Each c As Char In value
            If isClean Then
                If c.Equals("<"c) OrElse c.Equals("&"c) Then
                    isClean = False
                End If
            End If
            ' Control characters are dropped unless they are whitespace, so tab, CR and LF survive
            ' while NUL or BEL are removed. This filtering runs for every input, whether or not it
            ' holds "<" or "&".
            If Char.IsControl(c) Then
                If Char.IsWhiteSpace(c) Then
                    scrubbed.Append(c)
                End If
            Else
                scrubbed.Append(c)
            End If
        Next

        ' Text with no "<" or "&" only gets the control-character filtering.
        If isClean Then
            Return scrubbed.ToString()
        Else
            If textArea Then
                ' Need to convert the whitelist entities to the placeholder delimited tags
                For Each wlEntity As KeyValuePair(Of String, String) In _htmlPublicWhiteList
                    ' In text-area mode each raw whitelist value is swapped for its encoded key
                    ' wrapped in pipes before the pattern runs, and swapped back afterwards, so
                    ' whitelisted text passes unchanged. This path needs _htmlPublicWhiteList to
                    ' be loaded; without text-area mode the list is not read.
                    scrubbed.Replace(wlEntity.Value, String.Format("{0}{1}{0}", "|", wlEntity.Key))
                Next
            End If

            If (scrubbed.ToString().IndexOf("<"c) <> -1 OrElse scrubbed.ToString().IndexOf("&"c) <> -1) Then
                ' A space is inserted after "<" or "&" in each hit, so "<script>" becomes "<
                ' script>" and "&#60;" becomes "& #60;". The pattern only matches "<" followed by
                ' a letter, "!", "/" or "?", and "&#", so "a < b" and "a&b" are left as they are.
                scrubbed = New StringBuilder(_regExDangerousString.Replace(scrubbed.ToString(), Function(m As Match) If(m.Value(0) = "|", m.Value.Replace("&", "& "), m.Value.Replace("<", "< ").Replace("&", "& "))))
            End If
            ' Restoring only runs when a pipe is present, since every wrapped value carries one.
            If (textArea AndAlso scrubbed.ToString().IndexOf("|"c) <> -1) Then
                For Each wlEntity As KeyValuePair(Of String, String) In _htmlPublicWhiteList
                    scrubbed.Replace(String.Format("{0}{1}{0}", "|", wlEntity.Key), wlEntity.Value)
                Next
            End If
            Return scrubbed.ToString()
        End If

    End Function

    Public Overloads Shared Function String2Guid(ByVal sId As String, Optional ByVal bRetDBNull As Boolean = False) As Object

        Try

            If bRetDBNull Then
                ' Empty input gives DBNull or Guid.Empty according to bRetDBNull, but text that
                ' fails to parse always gives Guid.Empty.
                String2Guid = DBNull.Value
            Else
                String2Guid = Guid.Empty
            End If

            If Len(sId) > 0 Then
                String2Guid = New Guid(sId)
            End If

        Catch ex As Exception
            String2Guid = Guid.Empty
        End Try

    End Function

    Public Shared Function StripBrackets(ByVal s As String, ByVal bEncoded As Boolean) As String

        Dim sb As New StringBuilder(s)

        sb.Replace("<", "")
        sb.Replace(">", "")

        If bEncoded Then
            sb.Replace("&lt;", "")
            sb.Replace("&gt;", "")
        End If

        Return sb.ToString

    End Function

    Public Shared Function StripCharacter(ByVal sValue As String, _
                    ByVal sCharacter As String) As String

        sValue = sValue.Trim
        ' Every occurrence is removed, case-sensitively, after trimming.
        sValue = sValue.Replace(sCharacter, String.Empty)

        Return sValue
    End Function

    Public Shared Function StripCharacter(ByVal sValue As String, _
                        ByVal sCharacter As String, ByVal bStripLastOnly As Boolean) As String

        sValue = sValue.Trim

        If bStripLastOnly Then
            ' The end check ignores case, but only one character is cut, so sCharacter is taken as
            ' a single character. Without bStripLastOnly the value is only trimmed.
            If sValue.ToUpper.EndsWith(sCharacter.ToUpper) Then
                sValue = sValue.Substring(0, sValue.Length - 1)
            End If
        End If

        Return sValue

    End Function

    Public Shared Function StripInvalidCharFileName(ByVal sValue As String) As String

        ' Removes the nine characters Windows forbids in file names. Trim runs first, so "a /"
        ' ends as "a " with the space kept.
        Dim tmpValue As New StringBuilder(sValue.Trim)

        tmpValue.Replace("\", String.Empty)
        tmpValue.Replace("/", String.Empty)
        tmpValue.Replace(":", String.Empty)
        tmpValue.Replace("*", String.Empty)
        tmpValue.Replace("?", String.Empty)
        tmpValue.Replace("""", String.Empty)
        tmpValue.Replace("<", String.Empty)
        tmpValue.Replace(">", String.Empty)
        tmpValue.Replace("|", String.Empty)

        Return tmpValue.ToString

    End Function

    Public Shared Function TruncateString(ByVal sValue As String, ByVal iNumber As Integer) As String

        Dim sTmp As String = String.Empty

        ' Length is counted after Trim, and the cut text is not trimmed again.
        sTmp = sValue.Trim
        If sTmp.Length > iNumber Then
            sTmp = sTmp.Substring(0, iNumber)
        End If
        Return sTmp

    End Function
    ''' <Summary>
    ''' Validate if a value is Numeric and within the range -dRange to dRange
    ''' </Summary>
    ''' <param name=" vData"></param>
    ''' <param name=" dRange"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function ValidateNumeric(ByVal vData As Object, ByVal dRange As Decimal) As Boolean

        ValidateNumeric = False

        If IsNumeric(vData) Then
            ' Both bounds are inclusive. Numeric text beyond the Decimal range, such as "1E+30",
            ' passes IsNumeric and then throws in CDec.
            If CDec(vData) <= dRange And CDec(vData) >= -dRange Then
                Return True
            End If
        End If

    End Function

    ''' <summary>
    ''' Validate if a string contains can be considered as valid
    ''' </summary>
    ''' <param name="s">string to validate</param>
    ''' <param name="iMinLen">minimum length of string</param>
    ''' <param name="iMaxLen">maximum length of the string</param>
    ''' <param name="permittedChars">characters permitted, this param can be empty to denote no restriction</param>
    ''' <param name="possibleValues">possible values of the string (can be nothing if not applicable)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function ValidateString(ByVal s As String, _
      ByVal iMinLen As Short, ByVal iMaxLen As Short, _
      Optional ByVal permittedChars As String = "", Optional ByRef possibleValues As List(Of String) = Nothing) As Boolean

        ' Nothing passes only when iMinLen is 0, and "" with iMinLen 0 falls through to True.
        If s Is Nothing And iMinLen = 0 Then
            Return True
        ElseIf (s Is Nothing And iMinLen > 0) OrElse (s.Length < iMinLen Or s.Length > iMaxLen) Then
            Return False
        ElseIf s.Length > 0 Then
            ' A case-insensitive match against possibleValues decides the result alone, and the
            ' character check is skipped.
            If possibleValues IsNot Nothing AndAlso possibleValues.Count > 0 Then
                For Each item In possibleValues
                    If String.Compare(item.ToLowerInvariant(), s.ToLowerInvariant()) = 0 Then
                        Return True
                    End If
                Next
                Return False
            End If
            '' Remove characters Not permitted
            If permittedChars IsNot Nothing AndAlso permittedChars.Length > 0 Then
                ' Permitted characters are removed before the test, so they are allowed on top of
                ' ASCII letters and digits. With "-_" the text "ab-c" becomes "abc" and passes;
                ' text made only of permitted characters becomes "" and fails.
                s = String.Join("", s.Select(Function(myChar) If(permittedChars.Contains(myChar), "".ToString(), myChar.ToString())).ToArray())
            End If
            Dim rgx As New Regex("^([a-zA-Z0-9])+$") ''This regex will allow no symbols
            Return rgx.Match(s).Success()
        End If

        Return True

    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Finds the first case-insensitive match of the pattern, then replaces every copy of that
    ''' exact text with an ordinal, case-sensitive String.Replace. For "M/d/yyyy" with "d+" and
    ''' "\d{1,2}" the result is "M/\d{1,2}/yyyy". A pattern with no match returns strFormat
    ''' unchanged.
    ''' </summary>
    Private Shared Function JsValidateRegEx(ByVal strFormat As String, ByVal strRegExPatter As String, ByVal strReplace As String) As String


        If Regex.IsMatch(strFormat, strRegExPatter, RegexOptions.IgnoreCase) Then
            strFormat = strFormat.Replace(Regex.Match(strFormat, strRegExPatter, RegexOptions.IgnoreCase).Value, strReplace)
        End If

        Return strFormat

    End Function

    ''' <summary>
    ''' The designator goes before or after the time depending on whether the "t" run starts the
    ''' long time pattern. For "h:mm:ss tt" and "AM" the text ends sSec + " AM"; for a pattern
    ''' starting with "tt" it begins "AM " +. A pattern without "t" is returned unchanged.
    ''' strDesignator is only read.
    ''' </summary>
    Private Shared Function SetTimeDesignator(ByVal oCultureInfo As CultureInfo, ByVal strtemp As String, ByRef strDesignator As String) As String

        If Regex.IsMatch(oCultureInfo.DateTimeFormat.LongTimePattern, "t+") Then
            If Regex.Match(oCultureInfo.DateTimeFormat.LongTimePattern, "t+").Index = 0 Then
                strtemp = strtemp.Replace("sDesg", """" & strDesignator & " """ & "+ ")
            Else
                strtemp = strtemp.Replace("sDesg", "+ """ & " " & strDesignator & """")
            End If
        End If

        Return strtemp

    End Function
#End Region

#Region "Tracking referral"


    Public Shared Function GetURLReferrerCode(url As String) As Integer
        Try

            ' Loaded once per AppDomain on first use, so later changes to ReferrerCodes are not
            ' seen until restart. The query keeps the lowest code for each URL.
            If _referrerCodeList Is Nothing Then
                Dim codes As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

                Using db As New DBAccess
                    Using reader As IDataReader = db.ExecuteReader("SELECT RequestUrl, Min(ReferrerCode) as ReferrerCode FROM dbo.ReferrerCodes WITH (NOLOCK) Group By RequestUrl Order By ReferrerCode", Nothing, CommandType.Text, CommandBehavior.CloseConnection, 0)
                        While reader.Read()
                            codes.Add(reader.Item(0).ToString(), CInt(reader.Item(1)))
                        End While
                    End Using
                End Using
                _referrerCodeList = codes
            End If
            Dim code As Integer

            ' Matching is case-insensitive on the whole URL, and an unknown URL gives 0.
            _referrerCodeList.TryGetValue(url, code)

            Return code
        Catch
            Return 0
        End Try
    End Function

#End Region

#Region "ENUMS & STRUCTS"
    Public Enum EntityStringType As Byte
        EntityName = 0
        TableName = 1
    End Enum

#End Region

    'to identify the event source for call the Utility.raiserrortoeventlog and Utility.RaiseMessageToEventLog
    Public Enum CPEventSource As Integer
        Albezo = 0
        ReportDesigner = 1
        SystemManager = 2
        LegacyInterface = 3
        CPSQLDependency = 4
        AlbezoMail = 5
        CPGuestLicenses = 6
        AldaNo = 7
        CPExportPublishing = 8
        CPControls = 9
        WorkflowEscalation = 10
        AllComponents = 11
        Server = 12
        None = 13
        SYSTEM = 14
        COMMON_SERVICES = 15
        RalteTra = 16
        WFRules = 17
        BusinessServices = 18
        Application = 19
        Unspecified = 20
        Controls = 21
        CPGrid = 22
        CommonServices = 23
        Tbl = 24
        TSR = 25
        Text = 26
        eTbl = 27
        Manager = 28
        PlanningInDays = 29
        WebService = 30
        WorkforcePlanning = 31
    End Enum

    Public Enum CPReturnType As Integer
        ReturnNothing = 0
        ReturnDBNull = 1
        ReturnForXMLNode = 2
    End Enum

    ''' <summary>
    ''' Selects what Empty2DataTypeMini returns for an empty Guid value.
    ''' </summary>
    Public Enum CPEmptyGuidType As Integer
        ReturnEmptyString = 0
        ReturnNullIdString = 1
        ReturnNullIdGuid = 2
        ReturnDBNull = 3
        ReturnNothing = 4
    End Enum


End Class
