' Decides whether the requesting browser meets a minimum version held in a BrowserSupport database
' table, and records the outcome on the visitor's Sessions row. The constructor keeps the ASP.NET
' browser capabilities and, when given a user agent, a tablet flag from Utility.IsTablet.
' getBrowserInfoRow builds a lookup key from these and a forceTablet cookie, and
' IsBrowserSupported compares the browser's version with the matching row. GetBrowserCode turns
' that result into a stored code or "X", and UpdateBrowserLevel writes the code, a display name
' and the tablet flag. Each check queries the table again, with nothing cached.
Imports Albezo.CommonServices.DataAccess
Imports System.Web.HttpBrowserCapabilities
Imports System.Text.RegularExpressions
Imports System.Web

Public Class BrowserSupport
    Private _browserCapabilities As System.Web.HttpBrowserCapabilities
    Private _IsTablet As Boolean = False
    Private _UserAgent As String = String.Empty

    ''' <summary>
    ''' An empty user agent leaves the tablet flag False and _UserAgent empty, so the Edge handling
    ''' in UpdateBrowserLevel never applies.
    ''' </summary>
    Public Sub New(browserCapabilities As System.Web.HttpBrowserCapabilities, Optional UserAgent As String = "")
        _browserCapabilities = browserCapabilities

        If UserAgent.Length > 0 Then
            _IsTablet = Utility.IsTablet(UserAgent)
            _UserAgent = UserAgent
        End If
    End Sub

    Public Function IsBrowserSupported() As Boolean
        Dim sSQL As String = String.Empty
        Dim oBrowserInfoRow As DataRow
        Dim bSupported As Boolean = False

        oBrowserInfoRow = getBrowserInfoRow()
        If Not oBrowserInfoRow Is Nothing Then
            ' Example with a row of MajorVersion 11 and MinorVersion 0: version 12.0 passes on the
            ' major number alone, 11.0 passes, and 10.9 fails.
            If (_browserCapabilities.MajorVersion > CInt(oBrowserInfoRow("MajorVersion"))) Or (_browserCapabilities.MajorVersion = CInt(oBrowserInfoRow("MajorVersion")) And _browserCapabilities.MinorVersion >= CDbl(oBrowserInfoRow("MinorVersion"))) Then
                bSupported = True
            End If
        End If

        Return bSupported
    End Function

    Public Function IsIe() As Boolean
        IsIe = False
        ' Accepts either name, the same two that getBrowserInfoRow maps to "IE".
        If _browserCapabilities.Browser.Equals("IE") Or _browserCapabilities.Browser.Equals("InternetExplorer") Then
            IsIe = True
        End If
    End Function

    Public Function GetBrowserCapabilities() As System.Web.HttpBrowserCapabilities
        Return _browserCapabilities
    End Function

    Public Sub UpdateBrowserLevel(ByVal sessionID As String)

        Dim sSQL As String, aParameters As New ArrayList

        Dim sBrowserCode As String = String.Empty
        Dim dba As New DBAccess

        'Default to unsupported
        Dim sCP_BrowserCode As String = "X"

        Dim sCP_Browser As String = String.Empty


        ' a tablet forced by cookie, otherwise detected from the user agent
        Dim bIsTablet As Boolean = IsForceTablet()


        ' "Edge*" means "Edg" followed by any number of "e", so "Edg/120.0.2210" also matches; the
        ' named groups get numbers 1 and 2.
        Dim pattern As String = "Edge*\/(?<major>\d+)\D(?<minor>\d+)"

        ' The forceTablet cookie wins; otherwise the flag detected in the constructor is used.
        If Not bIsTablet Then
            bIsTablet = _IsTablet
        End If

        'get the browser code
        sCP_BrowserCode = GetBrowserCode()

        sCP_Browser = IIf(_browserCapabilities.Browser.Equals("InternetExplorer"), "IE", _browserCapabilities.Browser)

        ' "Edg/120.0.2210" becomes "Edge 120.0". A non-matching agent falls back to plain "Edge".
        ' Every other browser gets its capabilities Version appended, as in "IE 11.0".
        If sCP_BrowserCode = "C" AndAlso _UserAgent.Contains("Edg") Then
            Dim m As Match = Regex.Match(_UserAgent, pattern)
            If m.Success Then
                sCP_Browser = String.Format(String.Format("Edge {0}.{1}", m.Groups(1).Value, m.Groups(2).Value))
            Else
                sCP_Browser = "Edge"

            End If
        Else
            sCP_Browser = String.Format(String.Format("{0} {1}", sCP_Browser, _browserCapabilities.Version))
        End If

        'Update Session info
        sSQL = "UPDATE Sessions SET BrowserCode = ?, Browser = ?, Tablet=? WHERE SessionID = ?"
        aParameters.Clear()
        aParameters.Add(New CPDBParameter("@BrowserCode", DbType.AnsiString, sCP_BrowserCode))
        aParameters.Add(New CPDBParameter("@Browser", DbType.AnsiString, sCP_Browser))
        aParameters.Add(New CPDBParameter("@Tablet", DbType.Boolean, bIsTablet))
        aParameters.Add(New CPDBParameter("@SessionID", DbType.AnsiString, sessionID))
        ' Placeholders are positional, so the Add calls above must stay in placeholder order.
        dba.ExecuteNonQuery(sSQL, aParameters, CommandType.Text, 0)

    End Sub

    Public Function GetBrowserCode() As String
        Dim dba As New DBAccess
        Dim sBrowserCode As String
        Dim oBrowserInfoRow As DataRow

        sBrowserCode = "X"
        oBrowserInfoRow = getBrowserInfoRow()
        ' The row is only indexed when IsBrowserSupported's own lookup found a row for the same
        ' key.
        If IsBrowserSupported() Then
            sBrowserCode = CStr(oBrowserInfoRow("BrowserCode"))
        Else
            sBrowserCode = "X"
        End If

        Return sBrowserCode

    End Function

    ''' <summary>
    ''' True only when a current request carries a forceTablet cookie whose value is exactly "1".
    ''' </summary>
    Private Function IsForceTablet() As Boolean
        Dim currentContext As HttpContext = HttpContext.Current
        Dim isTablet As Boolean = False

        If Not currentContext Is Nothing Then
            If currentContext.Request.Cookies.[Get]("forceTablet") IsNot Nothing Then
                If currentContext.Request.Cookies.[Get]("forceTablet").Value = "1" Then
                    isTablet = True
                End If
            End If
        End If

        Return isTablet
    End Function

    Private Function getBrowserInfoRow() As DataRow
        Dim sSQL As String = String.Empty, oBrowserInfoRow As DataRow = Nothing
        Dim aParameters As New ArrayList
        Dim dba As New DBAccess
        Dim dsBrowserInfo As New DataSet
        Dim sBrowserKey As String

        sBrowserKey = _browserCapabilities.Browser
        If sBrowserKey = "InternetExplorer" Then
            sBrowserKey = "IE"
        End If

        ' A detected tablet running Safari gives "TabletSafari". A forced tablet that was not
        ' detected gives "TabletGeneric".
        If _IsTablet Then
            sBrowserKey = "Tablet" & sBrowserKey
        ElseIf IsForceTablet() Then
            sBrowserKey = "TabletGeneric"
        End If

        'get browser information (version, browser code) from the BrowserSupport table
        sSQL = "SELECT * FROM BrowserSupport  WITH (NOLOCK) WHERE Browser = ?"
        aParameters.Clear()
        aParameters.Add(New CPDBParameter("@Browser", DbType.AnsiString, sBrowserKey))
        dsBrowserInfo = dba.ExecuteDataSet(sSQL, aParameters, CommandType.Text, MissingSchemaAction.Add, 0)

        ' With no match, the method returns Nothing, which IsBrowserSupported treats as
        ' unsupported. With several matches, only the first row is used.
        If (dsBrowserInfo.Tables(0).Rows.Count <> 0) Then
            oBrowserInfoRow = dsBrowserInfo.Tables(0).Rows(0)
        End If

        Return oBrowserInfoRow
    End Function

End Class
