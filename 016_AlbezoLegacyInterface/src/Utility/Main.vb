Imports System.Web
Imports System.Text
Imports System.IO
Imports System.Xml
Imports system.Text.RegularExpressions
Imports Albezo.LegacyInterface.FenbeLia
Imports System.Web.Security
Imports System.Web.Security.AntiXss

Namespace Utility
	''' <summary>
	''' Exposed to COM under the ProgId CPUtility.Main with a fixed Guid, and AutoDual publishes a
	''' class interface usable by both early- and late-bound COM clients, so adding or reordering
	''' public members changes the interface those clients see.
	''' </summary>
	<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
	<System.Runtime.InteropServices.ComVisible(True)>
	<System.Runtime.InteropServices.Guid("94181832-4699-4aba-a48a-3f120e7bfe86")>
	<System.Runtime.InteropServices.ProgId("CPUtility.Main")>
	Public Class Main
        Inherits Executor

#Region "Private constants"
        Private Const msOBJECT_NAME As String = "Albezo.Utility.Main"
#End Region

#Region "Private members"
        ''' <summary>
        ''' Filled lazily by GetHtmlWhiteList from the HtmlWhiteList setting and shared by all
        ''' instances: each key is the AntiXss-encoded form of one comma-separated entry and each
        ''' value is the raw entry. It stays Nothing while the setting is blank, so each ConvToHTML
        ''' call queries the database again until a value exists.
        ''' </summary>
        Private Shared _htmlPublicWhiteList As Dictionary(Of String, String)
        ''' <summary>
        ''' Pipe-wrapped encoded tokens mapped back to raw markup; a key only matches text that also
        ''' carries the pipes, the same marker form Sanitize builds around whitelisted entries. The
        ''' closing-anchor entry supplies its own '&gt;'.
        ''' </summary>
        Private Shared ReadOnly _htmlIternalWhiteList As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
                {"|&amp;|", "&"},
                {"|&quot;|", """"},
                {"|&#39;|", "'"},
                {"|&lt;a |", "<a "},
                {"|&lt;/a|", "</a>"},
                {"|&gt;|", ">"}
            }

        ''' <summary>
        ''' Built from the two-character text backslash-n: JavaScriptStringEncode doubles the
        ''' backslash, so the key is the escaped form and the value the original, which lets
        ''' ConvToJs turn that escaped sequence back into a JavaScript newline escape.
        ''' </summary>
        Private Shared ReadOnly _javascriptWhiteList As Dictionary(Of String, String) = New String() {"\n"}.ToDictionary(Function(x) HttpUtility.JavaScriptStringEncode(x), Function(x) x)

        ''' <summary>
        ''' Matches an optional leading character followed by '&lt;' and a letter, '!', '/' or '?',
        ''' or any '&amp;#'. The optional character lets Sanitize check whether a match begins with
        ''' a '|' marker; at the very start of the text the match begins with '&lt;' itself.
        ''' </summary>
        Private Shared _regExDangerousString As Regex = New Regex("(?:.?\<[a-zA-Z\!\/\?])|(?:\&\#)", RegexOptions.Compiled)

        ''' <summary>
        ''' Connection value read from the session property datadsn when the instance is created;
        ''' only ExecuteDataShape uses it, while the other data methods use msConnectionString.
        ''' </summary>
        Private msConnectionStringDataShape As String
#End Region

#Region "Overridden methods"
        ''' <summary>
        ''' The session property is read once here, so an instance keeps the value it saw at
        ''' construction even if the session changes later.
        ''' </summary>
        Public Sub New()
            MyBase.New
            'Connection set up..
            msConnectionStringDataShape = ApplicationSettings.GetSessionProperty("datadsn")
        End Sub
#End Region

#Region "Public functions"

        'Function to build basic validate object for JS validation..
        Public Function BuildCultrueInfoJsValidate(ByVal intLCID As Integer, Optional ByVal oASPGlobStrings As Object = Nothing) As String
            ' Generates JavaScript that declares the culture's number separators, date format,
            ' date regex and date part indexes, and defines CP_formatDate and CP_formatTime for
            ' the given LCID. The text is built once per cache key and kept in HttpRuntime.Cache.
            ' The generated functions call CP_PadZero, which the page has to provide.
            Const sFORMAT As String = "{0}{1}"
            Dim sbJsCode As StringBuilder

            Dim sDateFormat As String = String.Empty
            Dim sTimeFormat As String = String.Empty

            Dim iGroupIndex As Integer
            Dim oCultureInfo As System.Globalization.CultureInfo
            Dim oHashTable As Hashtable = Nothing
            Dim oItem As String

            ' oASPGlobStrings is late bound: it is enumerated for keys and indexed by each key,
            ' and the values are copied into a Hashtable; a repeated key makes Hashtable.Add
            ' throw.
            If oASPGlobStrings IsNot Nothing Then
                oHashTable = New Hashtable
                For Each oItem In oASPGlobStrings
                    oHashTable.Add(oItem, oASPGlobStrings(CStr(oItem)).ToString())
                Next
            End If
            ' The cache key is the LCID followed by the Hashtable's hash code, or the LCID alone
            ' when no strings are passed; LCID 1033 with no strings gives the key 1033.
            Dim sKey = String.Format(sFORMAT, intLCID.ToString, If(oHashTable IsNot Nothing, oHashTable.GetHashCode.ToString, String.Empty))
            Dim sResult As String = System.Web.HttpRuntime.Cache.Get(sKey)

            ' On a cache hit all generation is skipped and the stored script is returned as is.
            If sResult Is Nothing Then

                sbJsCode = New StringBuilder(2500)
                oCultureInfo = New System.Globalization.CultureInfo(intLCID)

                sDateFormat = String.Empty
                With sbJsCode

                    '---- First of all build integer and decimal parts ----
                    .Append("var jvusrGroupDelimiter = """ & oCultureInfo.NumberFormat.NumberGroupSeparator & """;" & vbCrLf)
                    .Append("var jvusrPoint = """ & oCultureInfo.NumberFormat.NumberDecimalSeparator & """;" & vbCrLf)
                    ' Group length is the first entry of NumberGroupSizes, emitted as a quoted
                    ' string; for en-US the three lines declare ",", "." and "3".
                    .Append("var jvusrGroupLen = """ & oCultureInfo.NumberFormat.NumberGroupSizes(0).ToString() & """;" & vbCrLf)

                    '----- Date format and substitution strings -------

                    sDateFormat = oCultureInfo.DateTimeFormat.ShortDatePattern

                    ' With a strings table, each run of d, m and y in the short date pattern is
                    ' swapped for the text stored under the matching key. Matching ignores case,
                    ' so the M of M/d/yyyy is found by m+. Without a table jvusrDateFormat is the
                    ' raw pattern.
                    If Not oHashTable Is Nothing Then
                        sDateFormat = JsValidateRegEx(sDateFormat, "d+", CStr(oHashTable("91247")))
                        sDateFormat = JsValidateRegEx(sDateFormat, "m+", CStr(oHashTable("91246")))
                        sDateFormat = JsValidateRegEx(sDateFormat, "y+", CStr(oHashTable("91245")))
                    End If

                    .Append("var jvusrDateFormat = """ & sDateFormat & """;" & vbCrLf)
                    .Append("var jvusrInvariantDateFormat = """ & oCultureInfo.DateTimeFormat.ShortDatePattern & """;" & vbCrLf)
                    .Append("var jvusrDateSeparator = """ & oCultureInfo.DateTimeFormat.DateSeparator & """;" & vbCrLf)
                    .Append("var jvusrTimeSeparator = """ & oCultureInfo.DateTimeFormat.TimeSeparator & """;" & vbCrLf)

                    ' The pattern is reloaded before each rewrite because the previous step
                    ' changed sDateFormat.
                    sDateFormat = oCultureInfo.DateTimeFormat.ShortDatePattern

                    ' Each date part becomes a digit class and each separator is backslash-escaped
                    ' for a JavaScript regex literal; en-US M/d/yyyy yields
                    ' /\d{1,2}\/\d{1,2}\/\d{2,4}/.
                    sDateFormat = JsValidateRegEx(sDateFormat, "d+", "\d{1,2}")
                    sDateFormat = JsValidateRegEx(sDateFormat, "m+", "\d{1,2}")
                    sDateFormat = JsValidateRegEx(sDateFormat, "y+", "\d{2,4}")
                    sDateFormat = sDateFormat.Replace(oCultureInfo.DateTimeFormat.DateSeparator, "\" & oCultureInfo.DateTimeFormat.DateSeparator)

                    .AppendLine(String.Format("var jvusrRegExDateFormat = /{0}/;", sDateFormat))

                    ' 22 December 1999 is formatted with the culture so day, month and year
                    ' produce distinct texts (22, 12, and 1999 or 99), which the loop below uses
                    ' to tell the groups apart.
                    Dim sTmpString As String = New System.DateTime(1999, 12, 22).ToString("d", oCultureInfo.DateTimeFormat)

                    sDateFormat = oCultureInfo.DateTimeFormat.ShortDatePattern

                    ' Named groups capture each part of the sample date; the separator is escaped
                    ' as before.
                    sDateFormat = JsValidateRegEx(sDateFormat, "d+", "(?<D>\d{1,2})")
                    sDateFormat = JsValidateRegEx(sDateFormat, "m+", "(?<M>\d{1,2})")
                    sDateFormat = JsValidateRegEx(sDateFormat, "y+", "(?<Y>\d{2,4})")
                    sDateFormat = sDateFormat.Replace(oCultureInfo.DateTimeFormat.DateSeparator, "\" & oCultureInfo.DateTimeFormat.DateSeparator)

                    Dim oRegEx As New Regex(sDateFormat, RegexOptions.IgnoreCase)

                    Dim sTmpValud As String
                    ' Groups.Count includes group 0, the whole match, and the loop runs to Count
                    ' inclusive; an index past the end yields an empty group that matches no Case.
                    ' Named groups are numbered left to right, so for M/d/yyyy the month is group
                    ' 1 and is emitted as jvusrMonthIndex 0, the day as index 1 and the year as
                    ' index 2, while group 0's full text matches no Case.
                    Dim iMatchedCount As Integer = oRegEx.Match(sTmpString).Groups.Count
                    Dim iTmpPos As Integer = 0

                    For iGroupIndex = 0 To iMatchedCount
                        sTmpValud = oRegEx.Match(sTmpString).Groups(iGroupIndex).Value
                        Select Case sTmpValud
                            Case "12"
                                .Append("var jvusrMonthIndex = " & (iGroupIndex - 1).ToString() & ";" & vbCrLf)
                            Case "22"
                                .Append("var jvusrDayIndex = " & (iGroupIndex - 1).ToString() & ";" & vbCrLf)
                            Case "1999", "99"
                                .Append("var jvusrYearIndex = " & (iGroupIndex - 1).ToString() & ";" & ControlChars.CrLf)
                        End Select
                    Next

                    sDateFormat = oCultureInfo.DateTimeFormat.ShortDatePattern

                    'Backward compatibility implemented.
                    sDateFormat = JsValidateRegEx(sDateFormat, "d+", "sDate")
                    ' Date parts become the variable names used in CP_formatDate and separators
                    ' become quoted concatenations, so M/d/yyyy turns into sMonth + "/" + sDate +
                    ' "/" + sYear. The d, m, y order keeps each inserted name from being matched
                    ' by a later pattern.
                    sDateFormat = JsValidateRegEx(sDateFormat, "m+", "sMonth")
                    sDateFormat = JsValidateRegEx(sDateFormat, "y+", "sYear")
                    sDateFormat = sDateFormat.Replace(oCultureInfo.DateTimeFormat.DateSeparator, " + """ & oCultureInfo.DateTimeFormat.DateSeparator & """ + ")

                    .AppendLine("function CP_formatDate(oDate, bFullYear) {")
                    .AppendLine("   if (isNaN(oDate.valueOf()))" & vbTab & "return """";")
                    .AppendLine("   var orgDate = new Date(oDate);")
                    ' Pad width is the length of the first day run in the pattern (2 for
                    ' dd.MM.yyyy, 1 for M/d/yyyy); the month width on the next line is found the
                    ' same way.
                    .AppendLine(String.Format("   var sDate = CP_PadZero(orgDate.getDate(), {0});", System.Text.RegularExpressions.Regex.Match(oCultureInfo.DateTimeFormat.ShortDatePattern, "d+", RegexOptions.IgnoreCase).Length.ToString()))
                    .AppendLine(String.Format("   var sMonth = CP_PadZero(orgDate.getMonth() + 1, {0});", System.Text.RegularExpressions.Regex.Match(oCultureInfo.DateTimeFormat.ShortDatePattern, "m+", RegexOptions.IgnoreCase).Length.ToString()))
                    .AppendLine("   var sYear = orgDate.getFullYear().toString();")
                    ' An omitted second argument means a four-digit year; passing false keeps
                    ' characters 2 and 3 of the year text, so 1999 becomes 99.
                    .AppendLine("   if (CP_formatDate.arguments.length < 2) bFullYear = true;")
                    .AppendLine("   if (!bFullYear) sYear = sYear.substr(2,2);")
                    .AppendLine(String.Format("   return ({0});", sDateFormat))
                    .AppendLine("}")

                    '------ CP_formatTime function -----------------------------------
                    sTimeFormat = oCultureInfo.DateTimeFormat.LongTimePattern

                    'Backward compatibility implemented.
                    sTimeFormat = JsValidateRegEx(sTimeFormat, "s+", "sSec")
                    ' Time parts are replaced in the order s, t, h, m so no inserted name is hit
                    ' by a later pattern: sSec and sDesg contain no t, h or m, and sHour contains
                    ' no m, whereas running s+ last would match the s of every name. For h:mm:ss
                    ' tt the text becomes sHour:sMin:sSec sDesg.
                    sTimeFormat = JsValidateRegEx(sTimeFormat, "t+", "sDesg")
                    sTimeFormat = JsValidateRegEx(sTimeFormat, "h+", "sHour")
                    sTimeFormat = JsValidateRegEx(sTimeFormat, "m+", "sMin")

                    ' Separators become quoted concatenations, giving sHour + ":" + sMin + ":" +
                    ' sSec sDesg in the example; SetTimeDesignator resolves the remaining
                    ' placeholder.
                    sTimeFormat = sTimeFormat.Replace(oCultureInfo.DateTimeFormat.TimeSeparator, " + """ & oCultureInfo.DateTimeFormat.TimeSeparator & """ + ")

                    .Append("function CP_formatTime( oDate )" & vbCrLf)
                    .Append("{" & vbCrLf)
                    .Append("   if ( isNaN(oDate.valueOf()) ) return """";" & vbCrLf)
                    .Append("   var orgDate = new Date(oDate); " & vbCrLf)
                    .Append("   var sHour = orgDate.getHours(); " & vbCrLf)
                    .Append("   var sMin = orgDate.getMinutes(); " & vbCrLf)
                    .Append("   var sSec = orgDate.getSeconds(); " & vbCrLf)
                    ' Minutes and seconds are always padded to two digits, whatever the pattern
                    ' says.
                    .Append("   if (sMin < 10) sMin = CP_PadZero(sMin,2); " & vbCrLf)
                    .Append("   if (sSec < 10) sSec = CP_PadZero(sSec,2); " & vbCrLf)
                    ' A capital H, matched case-sensitively, marks a 24-hour pattern, and HH adds
                    ' hour padding. Otherwise the hour is folded to 12-hour form: 0 becomes 12 and
                    ' 13 to 23 become 1 to 11. The AM designator is written into one branch and
                    ' the PM designator into the other.
                    If Regex.IsMatch(oCultureInfo.DateTimeFormat.LongTimePattern, "H+") Then
                        If Regex.IsMatch(oCultureInfo.DateTimeFormat.LongTimePattern, "HH+") Then
                            .Append("   if (sHour < 10) sHour = CP_PadZero(sHour,2); " & vbCrLf)
                        End If
                        .Append("       sTemp = " & sTimeFormat & ";" & vbCrLf)
                    Else
                        .Append("   if (sHour < 12) " & vbCrLf)
                        .Append("   {" & vbCrLf)
                        .Append("       if (sHour == 0) sHour = sHour + 12; " & vbCrLf)
                        .Append("       sTemp = " & SetTimeDesignator(oCultureInfo, sTimeFormat, oCultureInfo.DateTimeFormat.AMDesignator) & ";" & vbCrLf)
                        .Append("   }" & vbCrLf)
                        .Append("   else" & vbCrLf)
                        .Append("   {" & vbCrLf)
                        .Append("       if (sHour > 12) sHour = sHour - 12;" & vbCrLf)
                        .Append("       sTemp = " & SetTimeDesignator(oCultureInfo, sTimeFormat, oCultureInfo.DateTimeFormat.PMDesignator) & ";" & vbCrLf)
                        .Append("   }" & vbCrLf)
                    End If
                    .Append("   return sTemp;" & vbCrLf)

                    .Append("}" & vbCrLf)

                End With

                ' The script is cached without expiry, so later calls with the same key reuse it
                ' until the runtime cache drops it.
                sResult = sbJsCode.ToString()
                System.Web.HttpRuntime.Cache.Insert(sKey, sResult)
            End If

            Return sResult.ToString
        End Function

        ''' <summary>
        ''' Loads the public whitelist if needed, which may query the database, then HTML-encodes
        ''' the whole input and replaces each whitelisted encoded token with its raw text. If the
        ''' setting lists &lt;b&gt;,&lt;/b&gt;, the input &lt;b&gt;x&lt;/b&gt; is encoded to
        ''' &amp;lt;b&amp;gt;x&amp;lt;/b&amp;gt; and restored to &lt;b&gt;x&lt;/b&gt;, while any
        ''' unlisted markup stays encoded.
        ''' </summary>
        Public Function ConvToHTML(ch1sStr As String) As String
            GetHtmlWhiteList()
            Dim u As New StringBuilder(AntiXssEncoder.HtmlEncode(ch1sStr, False))

            ' Internal pairs are applied before the public list. When no public list has been
            ' loaded, an empty dictionary stands in, so only the internal tokens are restored.
            For Each pair As KeyValuePair(Of String, String) In _htmlIternalWhiteList.Union(If(_htmlPublicWhiteList, New Dictionary(Of String, String)))
                u.Replace(pair.Key, pair.Value)
            Next

            Return u.ToString()
        End Function

        Public Function ConvToJs(ByVal ch1sStr As String) As String
            ' Nothing becomes an empty string.
            If (ch1sStr Is Nothing) Then Return String.Empty

            ' The two-character text sequences \r\n and \r (backslash text, not control
            ' characters) are first normalized to \n, with the pair handled first so it does not
            ' turn into two escapes. Encoding then doubles the backslash and the whitelist loop
            ' undoes that: input a\r\nb comes out as a\nb, which a JavaScript string literal reads
            ' as a line break.
            Dim u As New StringBuilder(HttpUtility.JavaScriptStringEncode(ch1sStr.Replace("\r\n", "\n").Replace("\r", "\n")))
            For Each pair As KeyValuePair(Of String, String) In _javascriptWhiteList
                u.Replace(pair.Key, pair.Value)
            Next
            Return u.ToString()
        End Function

        'Executes DataShape Recordset
        Public Function ExecuteDataShape(ByVal oDBConnection As Object, ByVal sSQL As String, ByVal ParamArray avParameters() As Object) As ADODB.Recordset
            ' Runs the SQL through COMUtils.MainExecute with the connection value read from
            ' datadsn, and forwards parameters only when some were passed. Empty SQL returns
            ' Nothing, and when the error handler returns the result is also Nothing.
            On Error GoTo OnError
            If Len(sSQL) = 0 Then Return Nothing

            ' An empty ParamArray has UBound -1, so the overload without a parameter array is used
            ' then.
            If UBound(avParameters) > -1 Then
                Return COMUtils.MainExecute(oDBConnection, msConnectionStringDataShape, True, sSQL, avParameters)
            Else
                Return COMUtils.MainExecute(oDBConnection, msConnectionStringDataShape, True, sSQL)
            End If

            ' Exit Function keeps the success path from falling into the handler.
            Exit Function
OnError:
            COMUtils.RaiseErrorToEventLog(True)
        End Function

        'Executes SP with by default no XSLT transformation and returns result as XML..
        Public Function ExecuteSPXML(ByVal oDBConnection As Object, ByVal sStoredProcedure As String, ParamArray avParam() As Object) As String

            ' Runs a stored procedure and returns its streamed text output as XML with a root
            ' element. The connection is the passed value or msConnectionString, decrypted either
            ' way. Parameter descriptors become ADODB parameters by the size rules below, and any
            ' error yields <root></root>.
            On Error GoTo err
            Dim sXML As String
            Dim iCnt As Short
            Dim cmd As ADODB.Command
            Dim oTmpStream As ADODB.Stream
            Dim comVT As Object
            Dim sOneConnStr As String
            Dim avOneParam() As Object
            Dim vCmdParam As Object
            sXML = String.Empty
            ReDim avOneParam(-1)

            If Len(sStoredProcedure) = 0 Then
                Return Nothing
            End If

            ' Without a passed connection, msConnectionString is routed through GetDatabaseType by
            ' way of comVT, and whatever comes back is stored into msConnectionString before it is
            ' decrypted; a passed connection goes through the same two calls directly.
            If oDBConnection = Nothing Then
                comVT = msConnectionString
                Call COMUtils.GetDatabaseType(comVT)
                msConnectionString = comVT

                sOneConnStr = COMUtils.DecryptString(msConnectionString)
            Else
                Call COMUtils.GetDatabaseType(oDBConnection)
                sOneConnStr = COMUtils.DecryptString(oDBConnection)
            End If
            cmd = New ADODB.Command

            With cmd
                .ActiveConnection = sOneConnStr
                ' COMUtils.lTimeout is a one-shot override: a nonzero value is used for this
                ' command and then reset to 0, so the next command falls back to 120 seconds.
                If COMUtils.lTimeout = 0 Then
                    .CommandTimeout = 120

                Else
                    .CommandTimeout = COMUtils.lTimeout
                    COMUtils.lTimeout = 0
                End If

                .CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                .CommandText = sStoredProcedure

                ' Descriptors may arrive as one array passed as the first argument, detected
                ' because its first element is itself an array, or as separate arguments. Either
                ' way each is {name, type, direction, size, value} handed to CreateParameter.
                If UBound(avParam) > -1 Then
                    If IsArray(avParam(0)(0)) Then
                        avOneParam = CType(avParam(0), Object())
                    Else
                        avOneParam = avParam
                    End If
                    For iCnt = CType(LBound(avOneParam), Short) To CType(UBound(avOneParam), Short) Step 1
                        ' A positive size is used as given. Otherwise types with ADO values of 200
                        ' or more, the variable-length character and binary types, get size 1 and
                        ' all other types 0. {"Id", adGUID, 1, Nothing, id} has no size and adGUID
                        ' is below 200, so size 0 is used. A descriptor with fewer than five
                        ' elements creates a parameter without a value.
                        If UBound(avOneParam(iCnt)) >= 4 Then
                                vCmdParam = avOneParam(iCnt)(4)

                                If Not IsNothing(avOneParam(iCnt)(3)) Then
                                    If Not IsDBNull(avOneParam(iCnt)(3)) Then
                                        If CInt(avOneParam(iCnt)(3)) > 0 Then
                                            .Parameters.Append(.CreateParameter(avOneParam(iCnt)(0), avOneParam(iCnt)(1), avOneParam(iCnt)(2), avOneParam(iCnt)(3), vCmdParam))
                                        ElseIf avOneParam(iCnt)(1) >= 200 Then
                                            .Parameters.Append(.CreateParameter(avOneParam(iCnt)(0), avOneParam(iCnt)(1), avOneParam(iCnt)(2), 1, vCmdParam))
                                        Else
                                            .Parameters.Append(.CreateParameter(avOneParam(iCnt)(0), avOneParam(iCnt)(1), avOneParam(iCnt)(2), 0, vCmdParam))
                                        End If
                                    Else
                                        If avOneParam(iCnt)(1) >= 200 Then
                                            .Parameters.Append(.CreateParameter(avOneParam(iCnt)(0), avOneParam(iCnt)(1), avOneParam(iCnt)(2), 1, vCmdParam))
                                        Else
                                            .Parameters.Append(.CreateParameter(avOneParam(iCnt)(0), avOneParam(iCnt)(1), avOneParam(iCnt)(2), 0, vCmdParam))
                                        End If
                                    End If
                                ElseIf avOneParam(iCnt)(1) >= 200 Then
                                    .Parameters.Append(.CreateParameter(avOneParam(iCnt)(0), avOneParam(iCnt)(1), avOneParam(iCnt)(2), 1, vCmdParam))
                                Else
                                    .Parameters.Append(.CreateParameter(avOneParam(iCnt)(0), avOneParam(iCnt)(1), avOneParam(iCnt)(2), 0, vCmdParam))
                                End If
                            Else
                                .Parameters.Append(.CreateParameter(avOneParam(iCnt)(0), avOneParam(iCnt)(1), avOneParam(iCnt)(2), 0))
                            End If
                    Next
                End If

                ' A text stream is attached as the command's Output Stream property, and
                ' adExecuteStream makes the provider write the results into it instead of
                ' returning a recordset.
                oTmpStream = New ADODB.Stream
                oTmpStream.Type = ADODB.StreamTypeEnum.adTypeText
                oTmpStream.Open()

                .Properties("Output Stream").Value = oTmpStream

                .Execute(, , ADODB.ExecuteOptionEnum.adExecuteStream)

                If Not oTmpStream.EOS Then

                    ' Large output is read in chunks of 50000 until EOS; smaller output is read
                    ' with one ReadText call.
                    If oTmpStream.Size > 50000 Then
                        Do Until oTmpStream.EOS
                            sXML = sXML & oTmpStream.ReadText(50000)
                        Loop
                    Else
                        sXML = oTmpStream.ReadText()
                    End If
                    oTmpStream.Close()
                End If
            End With

            COMUtils.ClearCmdParam(cmd)

            ' The result always has a root element. Empty output becomes <root></root>, and output
            ' with no <root> text anywhere is wrapped, so <row a='1'/> becomes <root><row
            ' a='1'/></root>.
            If Len(sXML) = 0 Then
                sXML = "<root></root>"
            Else
                If InStr(sXML, "<root>") <= 0 Then
                    sXML = "<root>" & sXML & "</root>"
                End If
            End If

' Reached on success and after errors: the result is set, a stream that is still open is closed,
' and the command is detached from its connection.
ExitOn:
            ExecuteSPXML = sXML

            If Not oTmpStream Is Nothing AndAlso oTmpStream.State = ADODB.ObjectStateEnum.adStateOpen Then
                oTmpStream.Close()
            End If

            If Not cmd Is Nothing Then
                cmd.ActiveConnection = Nothing
            End If
            cmd = Nothing

            Exit Function
err:
            ' Any error replaces partial output with an empty root document.
            sXML = "<root></root>"

            GoTo ExitOn

        End Function

        Public Function GetGUID() As String

            Dim x As String

            x = COMUtils.GetUniqueId
            GetGUID = x

        End Function

        Public Function ParseGuid(ByVal value As String) As String
            ' Guid.Parse throws on null or malformed text. Valid input in any accepted form, such
            ' as with braces or without hyphens, comes back in the lowercase hyphenated form.
            Return Guid.Parse(value).ToString()
        End Function

        Public Function TryParseGuid(ByVal value As String) As String
            Dim result As Guid
            ' Failure is not reported separately: result keeps the default Guid value, which is
            ' then formatted and returned.
            Guid.TryParse(value, result)
            Return result.ToString()
        End Function

        ''' <summary>
        ''' Reads a request of the form /root/param, with an id attribute, tblname, details, a
        ''' target element carrying name and value attributes, and optional trace elements, and
        ''' inserts one audit row into the named table. Returns 0 on success and 9 when a required
        ''' piece is missing or an identifier is rejected. After a runtime error the handler logs it
        ''' and 9 remains, because the result is set before any work.
        ''' </summary>
        Public Function InsertTrace(ByRef oDBConnection As Object, ByVal strXML As String) As Integer

            Dim rc As Integer
            Dim xmlDoc As XmlDocument
            Dim xmlNodeList As XmlNodeList
            Dim xmlNode As XmlElement
            Dim sTable, sColumn, sID, _
                sSQL, _
                sResourceId, _
                strDetails, strTrace, strGUID As String
            Dim j As Short
            Dim av(4) As Object

            On Error GoTo OnError

            InsertTrace = 9

            xmlDoc = New XmlDocument
            xmlDoc.LoadXml(strXML)

            xmlNode = CType(xmlDoc.DocumentElement.SelectSingleNode("/root/param"), XmlElement)
            If xmlNode Is Nothing Then Exit Function

            ' A param element with no child nodes is treated as an empty request.
            If xmlNode.ChildNodes().Count <= 0 Then
                Exit Function
            End If

            sResourceId = xmlNode.GetAttribute("id")
            sTable = getNodeValue(xmlDoc, "/root/param/tblname")
            strDetails = getNodeValue(xmlDoc, "/root/param/details")

            xmlNode = CType(xmlDoc.DocumentElement.SelectSingleNode("/root/param/target"), XmlElement)
            If xmlNode Is Nothing Then Exit Function

            sColumn = xmlNode.GetAttribute("name")
            sID = xmlNode.GetAttribute("value")

            strTrace = ""
            ' The outer XML of every trace element is concatenated in document order for the Trace
            ' column; when there is none, the details text is stored there instead.
            xmlNodeList = xmlDoc.DocumentElement.SelectNodes("/root/param/trace")
            If xmlNodeList.Count > 0 Then
                For j = 0 To xmlNodeList.Count - 1 Step 1
                    strTrace = strTrace & xmlNodeList.Item(j).OuterXml
                Next
            End If

            If Len(strTrace) = 0 Then
                strTrace = strDetails
            End If

            ' Details, table and resource id must be non-empty. The column is checked only by the
            ' identifier pattern below, whose + already rejects an empty name.
            If Len(sTable) = 0 Or Len(strDetails) = 0 Or Len(sResourceId) = 0 Then Exit Function

            'Table and column names cannot be passed as parameters, so only plain identifiers are accepted.
            If Not Regex.IsMatch(sTable, "^[\w.]+$") Or Not Regex.IsMatch(sColumn, "^[\w.]+$") Then Exit Function

            'Unique Id.
            strGUID = COMUtils.GetUniqueId()

            ' The key column is named after the table plus Id, so table Tasks with target column
            ' TaskId gives INSERT INTO Tasks (TasksId,TaskId,Trace,Details,CreatedBy,CreatedOn)
            ' VALUES(?,?,?,?,?,GETDATE()).
            sSQL = "INSERT INTO " & sTable & _
            " (" & sTable & "Id," & sColumn & ",Trace,Details,CreatedBy,CreatedOn) VALUES(?,?,?,?,?,GETDATE())"

            ' Descriptors are bound by position, so their order must match the column list: new
            ' audit id, target id, trace, details, then the resource id as CreatedBy. Both text
            ' sizes are at least 1 here, because details was required above and the trace falls
            ' back to it.
            av(0) = New Object() {"AuditId", ADODB.DataTypeEnum.adGUID, 1, Nothing, strGUID}
            av(1) = New Object() {"Id", ADODB.DataTypeEnum.adGUID, 1, Nothing, sID}
            av(2) = New Object() {"xmlInput", ADODB.DataTypeEnum.adLongVarWChar, 1, Len(strTrace), strTrace}
            av(3) = New Object() {"Details", ADODB.DataTypeEnum.adVarWChar, 1, Len(strDetails), strDetails}
            av(4) = New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, 1, Nothing, sResourceId}

            COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, av)

            InsertTrace = 0

            Exit Function
OnError:
            COMUtils.RaiseErrorToEventLog(True)
        End Function

        Public Function LegacyCacheGet(ByVal key As String) As String
            Dim value As String = Albezo.LegacyInterface.FenbeLia.MemCache(Of String).CacheGet(key, Albezo.LegacyInterface.FenbeLia.CacheRegion.Captions, False, Albezo.LegacyInterface.FenbeLia.CacheSerializer.NetDataContractSerializer)
            ' A missing entry and a stored empty string both come back as an empty string, because
            ' comparing a String with Nothing treats the two alike.
            If value = Nothing Then
                value = String.Empty
            End If
            Return value
        End Function

        Public Sub LegacyCachePut(ByVal key As String, ByVal value As String)
            ' Uses the same Captions region and serializer as LegacyCacheGet, so values written
            ' here can be read back there.
            Albezo.LegacyInterface.FenbeLia.MemCache(Of String).CachePut(key, value, Albezo.LegacyInterface.FenbeLia.CacheRegion.Captions, Nothing, False, False, Albezo.LegacyInterface.FenbeLia.CacheSerializer.NetDataContractSerializer)
        End Sub

        ''' <summary>
        ''' Returns 0 and replaces strXML with a root holding one history element per audit row,
        ''' newest first; returns 1 when no rows match. It returns 9 when the request is incomplete,
        ''' an identifier is rejected, or the handler logs an error.
        ''' </summary>
        Public Function LoadTrace(ByRef oDBConnection As Object, ByRef strXML As String) As Integer

            Dim rs As ADODB.Recordset
            Dim av(0) As Object
            Dim xmlDoc As XmlDocument, xmlNewDoc As XmlDocument
            Dim xmlNode As XmlElement
            Dim strDetails, sResourceId, sSQL, sTable, sColumn, sID As String

            On Error GoTo OnError

            LoadTrace = 9

            xmlDoc = New XmlDocument
            xmlDoc.LoadXml(strXML)

            sTable = getNodeValue(xmlDoc, "/root/param/tblname")

            xmlNode = CType(xmlDoc.DocumentElement.SelectSingleNode("/root/param/target"), XmlElement)
            If xmlNode Is Nothing Then Exit Function

            sColumn = xmlNode.GetAttribute("name")
            sID = xmlNode.GetAttribute("value")

            ' Table, target column and target value are all required here; unlike InsertTrace, no
            ' resource id or details are read.
            If Len(sTable) = 0 Or Len(sColumn) = 0 Or Len(sID) = 0 Then Exit Function

            'Table and column names cannot be passed as parameters, so only plain identifiers are accepted.
            If Not Regex.IsMatch(sTable, "^[\w.]+$") Or Not Regex.IsMatch(sColumn, "^[\w.]+$") Then Exit Function

            ' The audit table is aliased TAudit and joined to Resources on CreatedBy to fetch the
            ' author's name; the target value is the only bound parameter.
            sSQL = _
            "SELECT TAudit.Trace, TAudit.Details, TAudit.CreatedOn, R.Name " & _
            "FROM " & sTable & " TAudit  WITH (NOLOCK) INNER JOIN Resources R WITH (NOLOCK)  ON R.ResourceId = TAudit.CreatedBy WHERE " & sColumn & " = ? ORDER BY TAudit.CreatedOn DESC"

            av(0) = New Object() {"Id", ADODB.DataTypeEnum.adGUID, 1, Nothing, sID}

            strDetails = ""

            rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, av)

            If Not rs.EOF Then

                xmlNewDoc = New XmlDocument
                ' xmlNewDoc is reloaded for each row, so its OuterXml captures one history element
                ' before the next row overwrites it.
                While Not rs.EOF

                    LoadHistoryXml(xmlNewDoc, rs.Fields("Trace").Value)
                    ' //date finds the placeholder LoadHistoryXml puts first, even when the trace
                    ' itself contains date, resource or details elements, because SelectSingleNode
                    ' returns the first match in document order.
                    xmlNode = CType(xmlNewDoc.DocumentElement.SelectSingleNode("//date"), XmlElement)
                    If Not xmlNode Is Nothing Then
                        xmlNode.InnerText = CStr(rs.Fields("CreatedOn").Value)
                    End If

                    xmlNode = CType(xmlNewDoc.DocumentElement.SelectSingleNode("//resource"), XmlElement)
                    If Not xmlNode Is Nothing Then
                        xmlNode.InnerText = CStr(rs.Fields("Name").Value)
                    End If

                    xmlNode = CType(xmlNewDoc.DocumentElement.SelectSingleNode("//details"), XmlElement)
                    If Not xmlNode Is Nothing Then
                        xmlNode.InnerText = CStr(rs.Fields("Details").Value)
                    End If

                    strDetails = strDetails & xmlNewDoc.OuterXml

                    rs.MoveNext()
                End While
                ' Only this path changes the caller's strXML.
                strXML = "<root>" & strDetails & "</root>"
                LoadTrace = 0
            Else
                LoadTrace = 1
            End If

            rs.Close()
            rs = Nothing

            Exit Function
OnError:
            ' The recordset is closed only if it is open; then the error is logged and the preset
            ' 9 is returned.
            If Not rs Is Nothing Then
                If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                    rs.Close()
                End If
                rs = Nothing
            End If
            COMUtils.RaiseErrorToEventLog(True)
        End Function

        '<summary>
        'This function provides a way for each application to define what licenses it
        'will use. It should be called before using any third-party licensed controls.
        'Use your specific license key being the second parameter of each call to SetSavedLicenseKey
        'as that string was generated for your application.
        '</summary>
        Public Sub ProvideCustomLicenseContext()
            ' Each of the six ADODB types gets a saved key in a new context. Assigning
            ' LicenseManager.CurrentContext then applies it process-wide and replaces any context
            ' set before.
            Dim licenseContext As New CustomLicenseContext()
            licenseContext.SetSavedLicenseKey(GetType(ADODB.Connection), "Connection")
            licenseContext.SetSavedLicenseKey(GetType(ADODB.Command), "Command")
            licenseContext.SetSavedLicenseKey(GetType(ADODB.Recordset), "Recordset")
            licenseContext.SetSavedLicenseKey(GetType(ADODB.Record), "Record")
            licenseContext.SetSavedLicenseKey(GetType(ADODB.Parameter), "Parameter")
            licenseContext.SetSavedLicenseKey(GetType(ADODB.Stream), "Stream")
            System.ComponentModel.LicenseManager.CurrentContext = licenseContext
        End Sub

        ''' <summary>
        ''' Writes the message as an Error entry and always returns "0". If the source does not
        ''' exist yet, the value in sEventLogName is registered as the event source, under the log
        ''' named by sSourceName.
        ''' </summary>
        Public Function RaiseErrorToEventLogXXS(ByVal sMessage As String) As String

            Dim sSourceName As String
            Dim sEventLogName As String

            sSourceName = "Albezo"
            sEventLogName = "Legacy Interface"

            If Not EventLog.SourceExists(sEventLogName) Then
                EventLog.CreateEventSource(sEventLogName, sSourceName)
            End If
            EventLog.WriteEntry(sEventLogName, sMessage.ToString, EventLogEntryType.Error)
            sMessage = Nothing

            Return CStr(0)

        End Function


        ''' <summary>
        ''' Reads spname, xslfile and noreturn from the request XML and runs the named procedure,
        ''' returning its integer code. -1 means empty input or a caught exception, and 9 stays when
        ''' spname is empty.
        ''' </summary>
        Public Function SPXML(ByRef oDBConnection As Object, ByRef sXML As String) As Integer

            Dim sProcName, sXslfile As String
            Dim bNoReturn As Boolean

            sProcName = String.Empty
            sXslfile = String.Empty
            bNoReturn = False

            SPXML = 9

            Try
                ' A Nothing input throws here, and the Catch also turns that into -1.
                If sXML.Length = 0 Then
                    SPXML = -1 'invalid parameter
                    Exit Function
                End If

                Using sReader As XmlReader = XmlReader.Create(New StringReader(sXML))

                    Do While sReader.Read

                        ' MoveToContent skips whitespace and comments. Matching elements are read
                        ' wherever they sit in the document, and a later element of the same name
                        ' overrides an earlier one. An empty spname ends the call with the preset
                        ' 9.
                        If sReader.MoveToContent() = XmlNodeType.Element And sReader.Name = "spname" Then
                            sProcName = sReader.ReadString()
                            If sProcName.Length = 0 Then
                                Exit Function
                            End If
                        End If

                        If sReader.MoveToContent() = XmlNodeType.Element And sReader.Name = "xslfile" Then
                            sXslfile = sReader.ReadString()
                        End If

                        If sReader.MoveToContent() = XmlNodeType.Element And sReader.Name = "noreturn" Then
                            ' Only the exact text 1 sets the no-return flag.
                            If sReader.ReadString() = "1" Then
                                bNoReturn = True
                            End If
                        End If

                    Loop
                End Using

                ' Dispatch ignores case. The two approval procedures take their own paths. Every
                ' other name goes to COMXMLUtils.MainExecuteSPXML with the xslfile value and the
                ' full request XML, including the empty name left when no spname element exists.
                Select Case sProcName.ToLower
                    Case "xml_approverejecttime"
                        SPXML = ApprTime(sXML)
                    Case "xml_approverejectexprpt"
                        SPXML = ApprExpenses(sXML)
                    Case Else
                        SPXML = COMXMLUtils.MainExecuteSPXML(oDBConnection, msConnectionString, sProcName, sXslfile, sXML)
                End Select

                ' With noreturn set, a result of 1 is reported as 0; other results pass through.
                If bNoReturn And SPXML = 1 Then
                    SPXML = 0
                End If

            Catch ex As Exception
                SPXML = -1
                Call COMUtils.RaiseErrorToEventLog(True)
            End Try
        End Function

#End Region

#Region "Private methods"
        ''' <summary>
        ''' Loads the whitelist only while the shared field is Nothing. A ;TIMEOUT= marker, found
        ''' case-insensitively in the raw DSN value before decryption, is cut off with everything
        ''' after it: for abc;Timeout=30 the marker starts at 4, i is 13, and Left keeps 3
        ''' characters, abc.
        ''' </summary>
        Private Shared Sub GetHtmlWhiteList()
            If _htmlPublicWhiteList Is Nothing Then
                Dim rawHtmlWhiteList As String = String.Empty
                Dim sdbConnPool As String = ApplicationSettings.GetSessionProperty("DSN")

                Dim i As Integer = 0
                If InStr(1, UCase(sdbConnPool), ";TIMEOUT=", CompareMethod.Text) Then
                    i = InStr(1, UCase(sdbConnPool), ";TIMEOUT=", CompareMethod.Text) + 9
                    sdbConnPool = Left(sdbConnPool, i - 10)
                End If

                Using sdbConn As New SqlClient.SqlConnection(ApplicationSettings.GetPartialConnectionStr(COMUtils.DecryptString(sdbConnPool)))
                    sdbConn.Open()

                    Using sdbCmd As New SqlClient.SqlCommand("SELECT HtmlWhiteList FROM dbo.ServerSettings WITH (NOLOCK)", sdbConn)
                        ' A NULL setting converts to an empty string and leaves the list Nothing.
                        rawHtmlWhiteList = sdbCmd.ExecuteScalar().ToString()
                    End Using
                End Using

                If Not String.IsNullOrWhiteSpace(rawHtmlWhiteList) Then
                    ' Entries are split on commas without trimming, so surrounding spaces stay
                    ' part of an entry. A repeated entry makes ToDictionary throw, because two
                    ' keys would be equal.
                    _htmlPublicWhiteList = rawHtmlWhiteList.Split(CChar(",")).ToDictionary(Function(x) AntiXssEncoder.HtmlEncode(x, False), Function(x) x)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Finds the first case-insensitive match, then replaces every exact, case-sensitive
        ''' occurrence of that matched text. For dd/MM/yyyy with m+ the match is MM and every MM run
        ''' is swapped, while a run in different case is left alone. Text with no match is returned
        ''' unchanged.
        ''' </summary>
        Private Shared Function JsValidateRegEx(ByVal strFormat As String, ByVal strRegExPatter As String, ByVal strReplace As String) As String

            If Regex.IsMatch(strFormat, strRegExPatter, RegexOptions.IgnoreCase) Then
                strFormat = strFormat.Replace(Regex.Match(strFormat, strRegExPatter, RegexOptions.IgnoreCase).Value, strReplace)
            End If

            Return strFormat
        End Function

        ''' <summary>
        ''' Resolves the sDesg placeholder only when the long time pattern has a lowercase t run. At
        ''' the start it becomes a quoted designator followed by a concatenation, as in "AM "+
        ''' sHour; anywhere else a concatenation comes first, so sSec sDesg becomes sSec + " PM".
        ''' Without a t run the text comes back unchanged.
        ''' </summary>
        Private Shared Function SetTimeDesignator(ByVal oCultureInfo As System.Globalization.CultureInfo, ByVal strtemp As String, ByRef strDesignator As String) As String
            If Regex.IsMatch(oCultureInfo.DateTimeFormat.LongTimePattern, "t+") Then
                If Regex.Match(oCultureInfo.DateTimeFormat.LongTimePattern, "t+").Index = 0 Then
                    strtemp = strtemp.Replace("sDesg", """" & strDesignator & " ""+ ")
                Else
                    strtemp = strtemp.Replace("sDesg", "+ "" " & strDesignator & """")
                End If
            End If
            Return strtemp
        End Function

        ''' <summary>
        ''' Sends the request XML to XML_ApproveRejectExpRpt with two boolean outputs and encodes
        ''' them in the result: 2 for a closed period, plus 20 when expense reports remain to
        ''' approve, giving 0, 2, 20 or 22. The outputs are read by position, entry 0 for the
        ''' closed-period flag and entry 1 for the pending flag, with element 1 of each holding the
        ''' value. After a logged error the preset -1 is returned.
        ''' </summary>
        Private Function ApprExpenses(ByVal strXML As String) As Integer

            Dim avParam(2) As Object
            Dim vOutputParams As Object = Nothing

            On Error GoTo OnError

            ApprExpenses = -1

            avParam(0) = New Object() {"InClosedPeriod", ADODB.DataTypeEnum.adBoolean, ADODB.ParameterDirectionEnum.adParamOutput, 0, 0}                      'in closed period flag
            avParam(1) = New Object() {"XMLString", ADODB.DataTypeEnum.adLongVarChar, ADODB.ParameterDirectionEnum.adParamInput, strXML.Length, strXML}           'input XML string
            avParam(2) = New Object() {"HasExpenseReportToApprove", ADODB.DataTypeEnum.adBoolean, ADODB.ParameterDirectionEnum.adParamOutput, 0, 0}         'Has expense report to approve flag


            COMUtils.MainExecuteSPParams(Nothing, msConnectionString, True, "XML_ApproveRejectExpRpt", vOutputParams, avParam)

            ApprExpenses = 0
            If vOutputParams(0)(1) = True Then
                ApprExpenses = 2
            End If

            If Not vOutputParams(1)(1) = True Then
                Return ApprExpenses
            End If

            ApprExpenses = ApprExpenses + 20
            Exit Function
OnError:
            COMUtils.RaiseErrorToEventLog(True)
        End Function

        ''' <summary>
        ''' Copies the time elements into a &lt;times&gt; fragment and collects the approver id and
        ''' action attributes, the reason text and langid. These are passed with two boolean outputs
        ''' to ApproveRejectTime. The result is 2 for a closed period plus 10 when time remains to
        ''' approve (0, 2, 10 or 12), or -1 after a logged error.
        ''' </summary>
        Private Function ApprTime(ByVal sXml As String) As Integer
            Dim sApproverId As String = String.Empty
            Dim sMode As String = String.Empty
            Dim sLanguage As String = String.Empty
            Dim sReason As String = String.Empty
            Dim sbOutXml As New StringBuilder
            Dim avParams(6) As Object
            Dim oOutputs As Object = Nothing
            Dim xmlSettings As New XmlWriterSettings

            ' The fragment is sent as a parameter value, so no XML declaration is written.
            xmlSettings.OmitXmlDeclaration = True
            ApprTime = -1

            Try
                Using rdr As XmlReader = XmlReader.Create(New StringReader(sXml))
                    ' The reader jumps to the first time element, so approver, reason or langid
                    ' elements that come before it are passed over; with no time element nothing
                    ' is collected.
                    rdr.ReadToDescendant("time")

                    Using wrtr As XmlWriter = XmlWriter.Create(sbOutXml, xmlSettings)
                        wrtr.WriteStartElement("times")

                        Do
                            ' WriteNode copies the whole time element and moves the reader past
                            ' it, so consecutive time siblings are copied in one pass.
                            While rdr.MoveToContent() = XmlNodeType.Element And rdr.Name = "time"
                                If rdr.MoveToContent() = XmlNodeType.Element And rdr.Name = "time" Then
                                    wrtr.WriteNode(rdr, False)
                                End If
                            End While

                            If rdr.MoveToContent() = XmlNodeType.Element And rdr.Name = "approver" Then
                                ' Empty attribute values leave the earlier value in place. A
                                ' missing attribute returns Nothing, which VB string comparison
                                ' treats as equal to an empty string, so it changes nothing
                                ' either.
                                If rdr.GetAttribute("id") <> String.Empty Then
                                    sApproverId = rdr.GetAttribute("id")
                                End If
                                If rdr.GetAttribute("action") <> String.Empty Then
                                    sMode = rdr.GetAttribute("action") ' values: approved / rejected
                                End If
                            End If

                            If rdr.MoveToContent = XmlNodeType.Element And rdr.Name = "reason" Then
                                sReason = rdr.ReadString()
                                ' Reasons are capped at 2048 characters; a 3000-character reason
                                ' is sent as its first 2048.
                                If sReason.Length > 2048 Then
                                    sReason = sReason.Substring(0, 2048)
                                End If
                            End If

                            If rdr.MoveToContent = XmlNodeType.Element And rdr.Name = "langid" Then
                                sLanguage = rdr.ReadString()
                            End If
                        Loop While rdr.Read()
                        wrtr.WriteEndElement()
                        wrtr.Flush()
                    End Using
                End Using

                ' Sizes come from the collected strings, so an empty action, language or reason
                ' gets size 0. The two outputs are read back by position below.
                avParams(0) = New Object() {"userid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sApproverId}                              ' user id
                avParams(1) = New Object() {"action", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, sMode.Length, sMode}                    ' Approved or Rejected
                avParams(2) = New Object() {"language", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, sLanguage.Length, sLanguage}          ' language
                avParams(3) = New Object() {"reason", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, sReason.Length, sReason}              ' rejection reason
                avParams(4) = New Object() {"XMLString", ADODB.DataTypeEnum.adLongVarChar, ADODB.ParameterDirectionEnum.adParamInput, sbOutXml.Length, sbOutXml.ToString} ' input XML string
                avParams(5) = New Object() {"InClosedPeriod", ADODB.DataTypeEnum.adBoolean, ADODB.ParameterDirectionEnum.adParamOutput, 0, 0}                         ' in closed period flag
                avParams(6) = New Object() {"HasTimeToApprove", ADODB.DataTypeEnum.adBoolean, ADODB.ParameterDirectionEnum.adParamOutput, 0, 0}                       ' Has Time to approve flag

                COMUtils.MainExecuteSPParams(Nothing, msConnectionString, True, "ApproveRejectTime", oOutputs, avParams)

                ApprTime = 0
                If oOutputs(0)(1) = True Then
                    ApprTime = 2
                End If

                If oOutputs(1)(1) = True Then
                    ApprTime = ApprTime + 10
                End If
            Catch ex As Exception
                COMUtils.RaiseErrorToEventLog(True)
            End Try
        End Function

        ''' <summary>
        ''' Wraps one stored trace in a history element behind empty date, resource and details
        ''' placeholders. If the trace is not well-formed markup, the XmlException is caught and the
        ''' trace is escaped, so the text a&lt;b loads as plain text instead of failing the row.
        ''' </summary>
        Private Shared Sub LoadHistoryXml(ByVal xmlDoc As XmlDocument, ByVal vTrace As Object)
            Try
                xmlDoc.LoadXml("<history><date/><resource/><details/>" & vTrace & "</history>")
            Catch ex As XmlException
                xmlDoc.LoadXml("<history><date/><resource/><details/>" & System.Security.SecurityElement.Escape(CStr(vTrace)) & "</history>")
            End Try
        End Sub

        ''' <summary>
        ''' Evaluates the XPath against the document element and returns the node's InnerText, which
        ''' joins all descendant text; a missing node gives an empty string.
        ''' </summary>
        Private Function getNodeValue(ByVal xmlDoc As XmlDocument, ByVal sPattern As String) As String

            Dim XmlNode As XmlNode
            XmlNode = xmlDoc.DocumentElement.SelectSingleNode(sPattern)

            If XmlNode Is Nothing Then
                getNodeValue = ""
            Else
                getNodeValue = XmlNode.InnerText
            End If
            XmlNode = Nothing

        End Function

        ''' <summary>
        ''' Drops control characters except whitespace ones such as tab, CR and LF. deny stays True
        ''' while no '&lt;' or '&amp;' has been seen, and such text is returned after that step
        ''' alone. Otherwise whitelisted raw values are hidden as |encoded| markers, dangerous
        ''' sequences are broken with a space, and the markers are turned back. The shared public
        ''' whitelist is read directly here, not loaded.
        ''' </summary>
        Private Function Sanitize(ByVal value As String) As String
            If String.IsNullOrEmpty(value) Then Return value

            Dim deny As Boolean = True
            Dim sb As New StringBuilder(value.Length)

            For Each vchar As Char In value
                If deny Then
                    If vchar.Equals("<"c) OrElse vchar.Equals("&"c) Then
                        deny = False
                    End If
                End If
                If Char.IsControl(vchar) Then
                    If Char.IsWhiteSpace(vchar) Then
                        sb.Append(vchar)
                    End If
                Else
                    sb.Append(vchar)
                End If
            Next

            If deny Then Return sb.ToString

            ' Each whitelisted raw value becomes its encoded key between pipes, the same form as
            ' the internal ConvToHTML tokens.
            For Each pair As KeyValuePair(Of String, String) In _htmlPublicWhiteList
                sb.Replace(pair.Value, String.Format("{0}{1}{0}", "|", pair.Key))
            Next

            If sb.ToString.IndexOf("<"c) <> -1 OrElse sb.ToString.IndexOf("&"c) <> -1 Then
                ' Within each match a space is put after every '&', and after every '<' unless the
                ' match starts with '|'. So a<b becomes a< b, <b at the very start becomes < b,
                ' and &#60; becomes & #60;.
                sb = New StringBuilder(_regExDangerousString.Replace(sb.ToString, Function(m) If(CStr(m.Value(0)) <> "|", m.Value.Replace("<", "< ").Replace("&", "& "), m.Value.Replace("&", "& "))))
            End If

            ' Markers are restored only when a pipe is still present, turning each |key| back into
            ' its raw whitelisted value.
            If sb.ToString.IndexOf("|"c) <> -1 Then
                For Each pair As KeyValuePair(Of String, String) In _htmlPublicWhiteList
                    sb.Replace(String.Format("{0}{1}{0}", "|", pair.Key), pair.Value)
                Next
            End If

            Return sb.ToString()
        End Function
#End Region

	End Class
End Namespace
