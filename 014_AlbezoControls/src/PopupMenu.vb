' Builds a popup menu as a server table in which each row is a clickable item, a section header or
' a separator, in the order the Add methods are called. The Init handler captures the page, the
' root path, browser detection and the Accept-Language header. Render then calls
' ChangeFileReferencePath to turn the include paths into locale-specific, root-prefixed paths. It
' renders the table inside a hidden div, followed by the script and stylesheet includes and a
' Menu_Init call keyed by the control ID.
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Albezo.CommonServices
Imports System.Web.UI.HtmlControls
Imports System.Text


<DefaultProperty("Text"), ToolboxData("<{0}:PopupMenu runat=server></{0}:PopupMenu>")> _
Public Class PopupMenu
    Inherits WebControl

    ''' <summary>
    ''' Rows accumulate here through the Add methods, and the table is exposed read-only through the
    ''' table property.
    ''' </summary>
    Private tMenu As New Table
    ''' <summary>
    ''' These path fragments are rewritten in place by ChangeFileReferencePath, which prepends to
    ''' their current values rather than rebuilding them.
    ''' </summary>
    Private m_sPath_PopupMenuJs As String = "/JS/PopupMenu.js"
    Private m_sPath_MenuCss As String = "_menu.css"
    Private m_sPath_TypeSizeCss As String
    Private m_sPath_BlankPageHtm As String = "about:blank"
    Private m_W3CJs As String = "/JS/W3C.js"
    Private _oPage As Page = Nothing
    Private _strRootPath As String = String.Empty
    Private _strAcceptLanguage As String = String.Empty
    Private _bolIsIE As Boolean = False
    Private _strClassStr As String = String.Empty

    Public Property oPage() As Page
        Get
            Return _oPage
        End Get
        Set(ByVal Value As Page)
            _oPage = Value
        End Set
    End Property

    Public Property RootPath() As String
        Get
            Return _strRootPath
        End Get
        Set(ByVal Value As String)
            ' Trailing slashes are trimmed, so "/app/" becomes "/app" and joining it with
            ' "/JS/..." leaves a single slash.
            _strRootPath = Value.TrimEnd("/")
        End Set
    End Property

    Public Property AcceptLanguage() As String
        Get
            Return _strAcceptLanguage
        End Get
        Set(ByVal Value As String)
            _strAcceptLanguage = Value
        End Set
    End Property

    Public Property IsIE() As Boolean
        Get
            Return _bolIsIE
        End Get
        Set(ByVal Value As Boolean)
            _bolIsIE = Value
        End Set
    End Property

    Public ReadOnly Property ClassStr() As String
        Get
            ' This is empty until Render sets it to the Menu_Init call text.
            Return _strClassStr
        End Get
    End Property

    Public ReadOnly Property table() As Table
        Get
            Return tMenu
        End Get
    End Property

    'Adding a menu option
    Public Sub AddMenu(ByVal MenuId As String, ByVal MenuCaption As String, ByVal MenuFunction As String, Optional ByVal MenuIcon As String = "", Optional ByVal Attribute As String = "", Optional ByVal Hide As Boolean = False)

        Dim tr As New TableRow
        Dim td As New TableCell

        td.ID = MenuId
        td.Attributes("class") = "menuOut"
        td.Attributes("onclick") = String.Format("if (document.getElementById('{0}').getAttribute(""d"")!='1') {{ {1};Menu_OnMenuOut('{0}');}}", MenuId, MenuFunction)
        td.Attributes("onmouseover") = String.Format("if (document.getElementById('{0}').getAttribute(""d"")!='1') {{ Menu_OnMenuOver('{0}')}}", MenuId)
        td.Attributes("onmouseout") = String.Format("if (document.getElementById('{0}').getAttribute(""d"")!='1') {{ Menu_OnMenuOut('{0}')}}", MenuId)
        td.Attributes("value") = Attribute

        td.Attributes("align") = "right"
        td.Attributes("height") = "18"
        ' Items start enabled with d set to "0".
        td.Attributes("d") = "0"
        ' The icon image is added only when a path is given, and the caption is inserted as raw
        ' markup.
        If MenuIcon.Length > 0 Then
            td.Controls.Add(New LiteralControl("<img align=""left"" src=""" + MenuIcon + """ width=""16"" height=""16"" vspace=""1"" />"))
        End If
        td.Controls.Add(New LiteralControl(MenuCaption))
        tr.Cells.Add(td)
        tMenu.Rows.Add(tr)
        ' Hiding sets display:none on both the cell and its row.
        If Hide Then
            td.Style.Add("display", "none")
            tr.Style.Add("display", "none")
        End If
    End Sub
    'Adding a menu header
    Public Sub AddMenuHead(ByVal HeadId As String, ByVal HeadCaption As String, Optional ByVal Hide As Boolean = False)
        Dim tr As New TableRow
        Dim td As New TableCell

        ' An empty HeadId falls back to the id "viewHead".
        td.ID = IIf(HeadId.Length > 0, HeadId, "viewHead")
        td.Attributes("class") = "sectionHead"
        td.Attributes("align") = "right"
        td.Attributes("height") = "18"
        td.Controls.Add(New LiteralControl(HeadCaption))
        tr.Cells.Add(td)
        tMenu.Rows.Add(tr)
        If Hide Then
            td.Style.Add("display", "none")
            tr.Style.Add("display", "none")
        End If
    End Sub
    Public Sub AddSeparater()
        Dim tr As New TableRow
        Dim td As New TableCell

        td.Style.Add("height", "5px")
        td.Controls.Add(New LiteralControl("<hr />"))
        tr.Cells.Add(td)
        tMenu.Rows.Add(tr)
    End Sub

    Private Sub PopupMenu_Init(inSender As Object, e As EventArgs) Handles Me.Init
        Dim oBrowser As HttpBrowserCapabilities
        Dim oRequest As HttpRequest

        oPage = Me.Page
        oRequest = oPage.Request
        RootPath = Utility.GetRelativePathByRootPath(oRequest, "")

        oBrowser = Me.Page.Request.Browser
        ' The browser counts as IE when its reported name contains "IE" in any case.
        IsIE = oBrowser.Browser.ToUpper().IndexOf("IE") >= 0
        AcceptLanguage = Me.Page.Request.ServerVariables("HTTP_ACCEPT_LANGUAGE")

        Me.Width = New Unit(150, UnitType.Pixel)
    End Sub

    Protected Overrides Sub Render(ByVal output As HtmlTextWriter)
        ' This control uses an HtmlGenericControl to automatically expand to fill the page
        Dim divControl As HtmlGenericControl = New HtmlGenericControl("div")
        Dim sb As New StringBuilder

        ChangeFileReferencePath()

        'Assign properties to the web control
        '-------------------------------------
        If Me.Width.Value = 0 Then
            Me.Width = New Unit(150, UnitType.Pixel)
        End If
        tMenu.Attributes("cellspacing") = "1"
        tMenu.Attributes("cellpadding") = "2"
        tMenu.Style.Add("width", "100%")
        tMenu.Style.Add("top", "-1000px")
        ' The table's z-index is one above the control's own Z-INDEX style value, so a value of 10
        ' gives 11.
        tMenu.Style.Add("z-index", (CType(Me.Style("Z-INDEX"), Integer) + 1).ToString)
        tMenu.ID = Me.ID + "_Tbl"

        divControl.ID = Me.ID + "_Div"
        divControl.Attributes.Add("class", "dropDown table-wrapper")
        divControl.Style.Add("display", "none")
        divControl.Style.Add("width", Me.Width.ToString())

        With sb
            ' These tags are written after the div is rendered, so Menu_Init runs once the menu
            ' markup is already in the document.
            .AppendFormat("<script type=""text/javascript"" src=""{0}""></script>", m_sPath_PopupMenuJs)
            .AppendFormat("<script type=""text/javascript"" src=""{0}""></script>", m_W3CJs)
            .AppendFormat("<link href=""{0}"" type=""text/css"" rel=""stylesheet"" />", m_sPath_TypeSizeCss)
            .AppendFormat("<link href=""{0}"" type=""text/css"" rel=""stylesheet"" />", m_sPath_MenuCss)
            .Append("<script type=""text/javascript"" >")
            _strClassStr = String.Format("Menu_Init(""{0}"");", Me.ID)
            .AppendFormat("Menu_Init(""{0}"");", Me.ID)
            .Append("</script>")
        End With

        divControl.Controls.Add(tMenu)
        divControl.RenderControl(output)
        output.Write(sb.ToString())
    End Sub

    ''' <summary>
    ''' Picks the locale from the Accept-Language value stored in Init, then uses the color id to
    ''' choose the menu stylesheet and the type size to choose the type stylesheet. For example,
    ''' with RootPath "/app" and color id "blue", the menu stylesheet becomes
    ''' "/app/CSS/blue_menu.css".
    ''' </summary>
    Private Sub ChangeFileReferencePath()
        Dim oGlobal As Globalization = New Globalization

        oGlobal.CP_SetLocale(AcceptLanguage)

        m_sPath_MenuCss = String.Format("/CSS/{0}{1}", oGlobal.ColorId, m_sPath_MenuCss)
        m_sPath_TypeSizeCss = String.Format("/CSS/type_{0}.css", oGlobal.TypeSize)
        m_sPath_PopupMenuJs = RootPath + m_sPath_PopupMenuJs
        m_W3CJs = RootPath + m_W3CJs
        m_sPath_MenuCss = RootPath + m_sPath_MenuCss
        m_sPath_TypeSizeCss = RootPath + m_sPath_TypeSizeCss
        m_sPath_BlankPageHtm = RootPath + m_sPath_BlankPageHtm
    End Sub

End Class
