#Region " Option Statements "
Option Strict Off
Option Explicit On
#End Region

#Region " Imports "

Imports System
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient

Imports Albezo.LegacyInterface.FenbeLia

#End Region

''' <summary>
''' COM callers create this class by ProgId, and the fixed Guid keeps existing registrations
''' valid.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual), _
ComVisible(True), _
Guid("f38af397-f1c4-4ed7-86c6-001b08c61b5b"), _
ProgIdAttribute("Globalization.GetString")> _
Public Class GetString

#Region " Private Constants "

    Private Const msOBJECT_NAME As String = "Globalization.GetString"

#End Region

#Region " Public methods "

    ''' <summary>
    ''' Gets a string and expects the calling code to replace the placeholders.  Each placeholder is identified by [x] for the
    ''' first item in the array and [y] for the second, and [zn] where n runs from 0 to (the size of the array - 2); z starts
    ''' in the 3rd position of the array.
    ''' Eg, "Meeting with [x] at [y]" where:
    ''' pageContenId is the pagecontentId for the database string "Meeting with [x] at [y]"
    ''' langId is the language to return the string in as defined in the FEL Language Settings page
    ''' DString is the array of replacement values.
    '''
    ''' ie, DString(0) replaces "[x]" and dString(1) replaces "[y]"
    ''' </summary>
    ''' <param name="langId">String indicating the language code to return the string in</param>
    ''' <param name="codeId">String (normally the filename minus the extension) for which code the string belongs with</param>
    ''' <param name="oPageContentID">integer value for the PageContentID of the base database string</param>
    ''' <param name="DString">String array containing the data to replace the placeholders with. Note that the placeholders must
    ''' be text in the format [x]</param>
    ''' <returns>String containing the English text, with placeholders replaced by the data passed in. </returns>
    Public Function GetDString(ByVal LangId As String, _
                               ByVal CodeId As String, _
                               ByVal oPageContentID As Object, _
                               ByVal ParamArray DString() As Object) As String
        Dim sTmp As String = CStr(oPageContentID)
        GetDString = String.Empty

        ' Any exception returns whatever text was built so far, possibly the empty string, and
        ' the error is written to the event log.
        Try

            Dim CHAR_ESCAPER As String = "["
            Dim CHAR_ESCAPER_CLOSE As String = "]"
            Dim PLACEHOLDER_1 As String = CHAR_ESCAPER & "x" & CHAR_ESCAPER_CLOSE
            Dim PLACEHOLDER_2 As String = CHAR_ESCAPER & "y" & CHAR_ESCAPER_CLOSE
            Dim i As Object

            ' At least one replacement value is required. With none, the result is Nothing
            ' even if the text has no placeholders. A Nothing id also gives length 0 here.
            If Len(LangId) = 0 Or _
                Len(CodeId) = 0 Or _
                Len(sTmp) = 0 Or _
                UBound(DString) < 0 Then

                GetDString = Nothing
                Exit Function

            End If

            'Replace the [x] placeholder
            GetDString = t(LangId, CodeId, sTmp)
            ' Replacements run in sequence. A value that itself contains "[y]" or "[zn]" is
            ' replaced again by a later step.
            GetDString = Replace(GetDString, PLACEHOLDER_1, GetStringFromObject(DString(0)))

            'Replace the [y] placeholder
            If UBound(DString) > 0 Then
                GetDString = Replace(GetDString, PLACEHOLDER_2, GetStringFromObject(DString(1)))
            End If

            'and any other placeholders
            If UBound(DString) > 1 Then
                For i = 2 To UBound(DString)
                    ' The suffix is one less than the array index, so DString(2) fills "[z1]"
                    ' and DString(3) fills "[z2]". Str gives " 1" with a leading space for
                    ' positive numbers, and Trim removes it.
                    Dim placeholder As Object = CHAR_ESCAPER & "z" & Trim(Str(i - 1)) & CHAR_ESCAPER_CLOSE
                    GetDString = Replace(GetDString, CStr(placeholder), GetStringFromObject(DString(CInt(i))))
                Next
            End If

            ' This runs after substitution, so the inserted values are escaped too when the
            ' text has link tags.
            GetDString = tRepBracket(GetDString)

        Catch ex As Exception
            Call COMUtils.RaiseErrorToEventLog(False)
        End Try

    End Function

    Public Function t(ByVal LangId As String, _
                          ByVal CodeId As String, _
                          ByVal oPageContentID As Object) As String

        ' This throws if GetStrings returned Nothing or lacks the id.
        t = GetStrings(LangId, CodeId, oPageContentID).Item(oPageContentID.ToString()).ToString()

    End Function

    ''' <summary>
    ''' Gets a collection of strings and returns them as a collection.
    ''' </summary>
    ''' <param name="LangId">language code to return the text in.</param>
    ''' <param name="CodeId">file name (minus the extension) of the calling file</param>
    ''' <param name="pageContentId">The strings to get. These MUST be identified by the individual pagecontent IDs,
    ''' NOT the actual strings themselves.</param>
    ''' <returns>collection containing the strings, in the language requested or, if the English string is requested, the string
    ''' code. Nothing otherwise.</returns>
    Public Function GetStrings(ByVal LangId As String, _
                               ByVal CodeId As String, _
                               ByVal ParamArray pageContentId As Object()) As Object

        'OPP-2385-POC-Changes
        If LangId Is Nothing OrElse LangId.Length = 0 Then Throw New ArgumentNullException()
        ' These checks sit outside the Try, so the exceptions reach the caller instead of the
        ' event log.
        If CodeId Is Nothing OrElse CodeId.Length = 0 Then Throw New ArgumentNullException()
        If pageContentId Is Nothing OrElse pageContentId.GetLength(0) = 0 Then Throw New ArgumentNullException()

        'keep this in here, as we use it if/when we revert to the original string.
        Dim e As String = String.Empty

        Dim Str As Object = Nothing
        Dim resultHash As Hashtable = Nothing

        'For applications that don't require internationalisation, we return
        'the English wording (ie we simply translate into X-text)
        If LangId.ToUpper() = "E" Then
            e = "X-"
        Else
            e = LangId.ToUpper() & "X-"
        End If

        Try

            ' Cast does not convert, so every id must already be a String. A boxed Integer
            ' throws here, and the Catch below logs the error and returns Nothing.
            Dim finds = pageContentId.Cast(Of String)().Distinct()
            ' The key depends on the order of the distinct ids as well as the set. The same
            ' ids passed in a different order give a different cache entry.
            Dim key = String.Format("{0}{1}{2}{3}", LangId, CodeId, ApplicationSettings.GetApplicationProperty("CompanyProfile"), String.Join("|", finds).GetHashCode().ToString())

            Dim Timeout = 0

            resultHash = MemCache(Of Hashtable).CacheGet(key, CacheRegion.PageContent, False, CacheSerializer.NewtonSoft)

            If resultHash Is Nothing Then

                'not cached, so get and set
                resultHash = New Hashtable

                'Create the connection string from the application variable
                Dim sDSN As String = ApplicationSettings.GetSessionProperty("DSN")

                'The DSN is stored with ;TIMEOUT=100 at the end.
                'if we find it, strip it off and save it to the variable
                If InStr(1, UCase(sDSN), ";TIMEOUT=", vbTextCompare) <> 0 Then
                    ' Timeout becomes the position just past the nine-character ";TIMEOUT="
                    ' marker, so Left keeps only the text before the semicolon. For
                    ' "ABC;TIMEOUT=100", the marker is at 4, Timeout is 13, and the result is
                    ' "ABC". The suffix is removed before decryption.
                    Timeout = InStr(1, UCase(sDSN), ";TIMEOUT=", vbTextCompare) + 9
                    sDSN = Left(sDSN, Timeout - 10)
                End If
                'Partial connection partial because we are using an encrypted string on which we want to call toupper
                Dim sConn As String = COMUtils.DecryptString(sDSN)

                Dim idNames As New List(Of String)
                For Each contentId In finds
                    ' There is one parameter per distinct id: @Id0, @Id1, and so on. They are
                    ' matched to the ids by position below.
                    idNames.Add("@Id" & idNames.Count.ToString())
                Next

                ' With the ITD profile, ContentITD is preferred, then ContentShort, then ''.
                ' The column is never NULL, so GetString(1) can read every row.
                Dim ITDContent = IIf(IsITD(), "ISNULL(ContentITD, ISNULL(ContentShort,''))", "ISNULL(ContentShort,'')")
                Dim data_querystring As String = String.Format("SELECT PageContentId, {0} AS ContentShort FROM PageContent  WITH (NOLOCK) WHERE Language = @LandId AND Code = @CodeId AND PageContentId  IN ({1})", ITDContent, String.Join(",", idNames))

                Using SqlConnection = New SqlClient.SqlConnection(ApplicationSettings.GetPartialConnectionStr(sConn))
                    SqlConnection.Open()

                    Using SqlCommand = New SqlClient.SqlCommand(data_querystring, SqlConnection)
                        SqlCommand.CommandType = CommandType.Text
                        With SqlCommand.Parameters
                            .AddWithValue("@LandId", LangId)
                            .AddWithValue("@CodeId", CodeId)
                            For n As Integer = 0 To idNames.Count - 1
                                .AddWithValue(idNames(n), finds.ElementAt(n))
                            Next
                        End With

                        Using dataReader As IDataReader = SqlCommand.ExecuteReader()
                            While dataReader.Read()
                                ' Keys are the integer id rendered as text. A requested id
                                ' such as "007" will not match the "7" returned here, so it
                                ' also gets the not-found text.
                                resultHash.Add(dataReader.GetInt32(0).ToString(), dataReader.GetString(1))
                            End While
                            ' Ids with no database row get the language prefix plus the id.
                            ' For example, "fr" and "123" give "FRX-123", and "E" gives
                            ' "X-123". These entries are cached with the rest.
                            For Each notFound In finds.Except(resultHash.Keys.Cast(Of String)())
                                resultHash.Add(notFound, String.Format("{0}{1}", e, notFound))
                            Next
                        End Using
                    End Using
                End Using

                ' Entries are cached only after missing ids are filled, so a repeat call with
                ' the same key skips the database.
                resultHash.CachePut(key, CacheRegion.PageContent, Nothing, False, False, CacheSerializer.NewtonSoft)
            End If


            ' The Hashtable is copied into a COM dictionary with string keys and values for
            ' COM callers.
            Str = CreateObject("caprock.dictionary")
            Dim o As System.Collections.IDictionaryEnumerator = resultHash.GetEnumerator

            While o.MoveNext()
                Dim de As Object = o.Current
                Str.Add(de.Key.ToString(), de.Value.ToString())
            End While

        Catch ex As Exception
            Call COMUtils.RaiseErrorToEventLog(True)
        End Try

        ' If an error occurs, this is Nothing or a partly filled dictionary.
        Return Str

    End Function
#End Region

#Region " Private methods "

    Private Function GetStringFromObject(ByVal inObj As Object) As String

        Try

            ' Option Strict Off allows late binding here. An IStringList uses its Item(), and
            ' other objects use .Value. If either call fails, the object is converted with
            ' CStr.
            If Not (TypeOf inObj Is String) Then
                If TypeName(inObj) = "IStringList" Then
                    GetStringFromObject = inObj.Item()
                Else
                    GetStringFromObject = inObj.Value
                End If
            Else
                GetStringFromObject = CStr(inObj)
            End If

        Catch ex As Exception
            GetStringFromObject = CStr(inObj)
        End Try


    End Function

    Private Function IsITD() As Boolean
        Try
            IsITD = False

            'so if the Profile se to ITD, set it to True
            If ApplicationSettings.GetApplicationProperty("CompanyProfile").ToUpper() = "ITD" Then
                IsITD = True
            End If

        Catch ex As Exception
            Call COMUtils.RaiseErrorToEventLog(True)
        End Try
    End Function

    Private Function ReplaceString(ByRef sSource As String, _
                                   ByRef sFindString As String, _
                                   ByRef sEndString As String, _
                                   ByRef sReplaceString As String)

        Dim lBegin As Integer
        Dim lEnd As Integer
        Dim toReplace As String

        ' The matched text runs from sFindString up to, but not including, sEndString. Every
        ' occurrence is replaced, ignoring case. For "a<b x>c" with "<b" and ">", "<b x" is
        ' replaced.
        lBegin = InStr(1, sSource, sFindString, vbTextCompare)
        lEnd = InStr(lBegin, sSource, sEndString, vbTextCompare)
        If lEnd > 0 Then
            toReplace = Mid(sSource, lBegin, lEnd - lBegin)
        Else
            toReplace = Mid(sSource, lBegin, lBegin)
        End If

        ReplaceString = Replace(sSource, toReplace, sReplaceString, 1, -1, vbTextCompare)

    End Function

    Private Function tRepBracket(ByVal ch1sStr As String)

        Dim ch1sTrim As String = Trim(ch1sStr)

        ' Replace brackets if this string has <a> link </a> tags
        If InStr(1, UCase(ch1sTrim), "<a ", vbTextCompare) > 0 Or _
           InStr(1, UCase(ch1sTrim), "</a>", vbTextCompare) > 0 Then

            'Added pipe character(|) to formate the anchor tag attribute(href) that contains special characters
            ch1sTrim = Replace(ch1sTrim, "<a ", "|<a |", 1, -1, vbTextCompare)
            ' The closing tag is rewritten without its ">", so the later ">" step only marks
            ' other ">" characters. <a href="x">Go</a> becomes |<a |href=|"|x|"||>|Go|</a|.
            ch1sTrim = Replace(ch1sTrim, "</a>", "|</a|", 1, -1, vbTextCompare)

            'Replace the special character that are present in anchor tag attribute(href) with pipe(|) character
            'so that it can be handled by CrossSiteScriptCheck method in HEICommon.js.
            ch1sTrim = Replace(ch1sTrim, "&", "|&|")
            ch1sTrim = Replace(ch1sTrim, """", "|""|")
            'Single quote is added to handle XSS test case SEC-109
            ch1sTrim = Replace(ch1sTrim, "'", "|'|")
            ch1sTrim = Replace(ch1sTrim, ">", "|>|")
        End If
        tRepBracket = ch1sTrim

    End Function

#End Region

End Class 'GetString

' ***************************************************************
' ** class NLSHelper
' ***************************************************************
<ClassInterface(ClassInterfaceType.AutoDual), _
ComVisible(True), _
Guid("3bfe2d21-abfe-4286-93cc-c3af67786ff9"), _
ProgIdAttribute("Globalization.NLSHelper")> _
Public Class NLSHelper

#Region " Public methods "

    Public Function StringConvert(ByVal Str_Renamed As Object, _
                                  ByVal ConvertTo As Short, _
                                  ByVal LocaleID As Integer) As Object

        On Error GoTo ErrHandler
        ' ConvertTo is taken as VbStrConv flags. Any conversion error returns "".
        StringConvert = StrConv(CStr(Str_Renamed), CType(ConvertTo, VbStrConv), LocaleID)

        Exit Function

ErrHandler:
        StringConvert = ""

    End Function

    ' Convert ascii array to string
    Public Function Dbcs2SbcsString(ByVal Str_Renamed As Object) As String

        On Error GoTo ErrHandler
        Dim ordCodes() As Byte
        Dim j As Short
        Dim CurrentChar As String
        Dim DestinationString As String

        DestinationString = String.Empty

        ' The input must be a byte array. Each byte becomes one character that is widened, and
        ' then the whole string is narrowed. Bytes 65 and 66 give "AB".
        ordCodes = CType(Str_Renamed, Byte())

        ' j is Short, so an array with more than 32767 elements raises an overflow and returns
        ' "".
        For j = LBound(ordCodes) To UBound(ordCodes)
            CurrentChar = StrConv(Chr(ordCodes(j)), VbStrConv.Wide, 1033)
            DestinationString = DestinationString & CurrentChar
        Next j

        Dbcs2SbcsString = StrConv(DestinationString, VbStrConv.Narrow, 1033)

        Exit Function
ErrHandler:
        Return ""

    End Function

    Public Function DebugString(ByVal Str_Renamed As Object) As String

        On Error GoTo ErrHandler
        Dim pi As Byte()
        Dim i As Short
        DebugString = ""

        pi = CType(Str_Renamed, Byte())

        For i = LBound(pi) To UBound(pi)
            ' Hex values are not padded, and each one is followed by ", ". Bytes 10 and 255
            ' give "A, FF, ".
            DebugString = DebugString & Hex(pi(i)) & ", "
        Next i

        Exit Function
ErrHandler:
        Return ""

    End Function

#End Region

End Class 'NLSHelper
