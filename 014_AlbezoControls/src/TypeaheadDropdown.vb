' Renders a typeahead dropdown web control as HTML plus a shared script block. OnLoad fills locale
' fields and resource strings from the request's Accept-Language header, and OnPreRender registers
' the cached initialization script once per page. Render then writes hidden value and text fields,
' a text input carrying the client handler strings as attributes, and a hidden dropdown panel
' driven by the client script. Settings live in ViewState, while Value and Text round-trip through
' the posted hidden fields that TrackViewState reads back. RenderInitializationCode builds the
' same script without a page.
Option Explicit On
Option Infer On

Imports System.Text
Imports System.ComponentModel
Imports System.Reflection
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Collections.Generic
Imports Albezo.CommonServices
Imports Albezo.CommonServices.CPCache

''' <summary>
''' Typeahead control
''' </summary>
<ToolboxData("<{0}:TypeaheadDropdown runat=server></{0}:TypeaheadDropdown>")> _
Public Class TypeaheadDropdown
    Inherits WebControl
    Implements IAlbezoControls
#Region " Private - Constant "
    ''' <summary>
    ''' Path from the site root; Render turns it into a request-relative URL.
    ''' </summary>
    Private Const constDropDownPath As String = _
                    "/Images/dropdown.gif"
    ''' <summary>
    ''' Appended to the colour id, so colour id "2" gives the stylesheet /CSS/2_ThDD.css.
    ''' </summary>
    Private Const constCssFile As String = _
                    "_ThDD.css"
    Private Const constJsPath As String = _
                    "/JS/ThDD.js"
#End Region

#Region " Private - Members "
    ''' <summary>
    ''' Captured in the constructor from HttpContext.Current, so an instance can only be created
    ''' during a request.
    ''' </summary>
    Private _oReq As HttpRequest
    Private _sCodeId As String
    Private _sLangId As String
    Private _sLCID As String
    Private _sColorId As String
    Private _sTypeSize As String
    ''' <summary>
    ''' Resource strings keyed by resource id. InitializeInternalFields fills it and
    ''' BuildInitializationCode reads it; it is Nothing until then.
    ''' </summary>
    Private _hColStrings As Hashtable
    ''' <summary>
    ''' Extra input attributes from AddAttribute; a repeated name overwrites the earlier value.
    ''' </summary>
    Private _htAttribute As New Hashtable
    Dim _strRid As String = String.Empty
    Dim _strSno As String = String.Empty
    Dim _strUi As String = String.Empty
#End Region

#Region " Property "

#Region " Private - Properties "
#End Region

#Region " Public - Properties "
    ''' <summary>
    ''' Display text of Typeahead control
    ''' </summary>
    Public Property Text() As String
        Get
            Return CStr(ViewState.Item("Text"))
        End Get
        Set(ByVal Value As String)
            ViewState.Item("Text") = Value
        End Set
    End Property

    ''' <summary>
    ''' Vaule of typeahead control
    ''' </summary>
    Public Property Value() As String
        Get
            Return CStr(ViewState.Item("Value"))
        End Get
        Set(ByVal Value As String)
            ' Stored upper-cased, so "abc" comes back as "ABC". Nothing can't be assigned, because
            ' ToUpper is called on the value.
            ViewState.Item("Value") = Value.ToUpper
        End Set
    End Property

    ''' <summary>
    '''     Width of control cell. 
    ''' </summary>
    <DefaultValue("100%")> _
    Public Property ControlWidth() As String
        Get
            ' When unset, this falls back to 100%, matching the DefaultValue attribute.
            If ViewState.Item("ControlWidth") Is Nothing Then
                Return "100%"
            Else
                Return CStr(ViewState.Item("ControlWidth"))
            End If
        End Get
        Set(ByVal Value As String)
            ViewState.Item("ControlWidth") = Value
        End Set
    End Property

    ''' <summary>
    '''     Width of drop down table. 
    '''     It is "0" by default. 
    ''' </summary>
    <DefaultValue("0")> _
    Public Property DropdownWidth() As String
        Get
            If ViewState.Item("DropdownWidth") Is Nothing Then
                ' The Integer 0 is converted to the string "0" on return.
                Return 0
            Else
                Return CStr(ViewState.Item("DropdownWidth"))
            End If
        End Get
        Set(ByVal Value As String)
            ViewState.Item("DropdownWidth") = Value
        End Set
    End Property

    ''' <summary>
    '''     Height of dropdown table 
    ''' </summary>
    <DefaultValue(150)> _
    Public Property DropdownHeight() As Integer
        Get
            If ViewState.Item("DropdownHeight") Is Nothing Then
                Return 150
            Else
                Return CInt(ViewState.Item("DropdownHeight"))
            End If
        End Get
        Set(ByVal Value As Integer)
            ViewState.Item("DropdownHeight") = Value
        End Set
    End Property

    ''' <summary>
    '''     Is control disable. 
    '''     It is "False" by default.
    ''' </summary>
    <DefaultValue(False)> _
    Public Property Disabled() As Boolean
        Get
            If ViewState.Item("Disabled") Is Nothing Then
                Return False
            Else
                Return CBool(ViewState.Item("Disabled"))
            End If
        End Get
        Set(ByVal Value As Boolean)
            ViewState.Item("Disabled") = Value
        End Set
    End Property

    ''' <summary>
    '''     Is control visible. 
    '''     It is "True" by default
    ''' </summary>
    <DefaultValue(True)> _
    Public Property ControlVisible() As Boolean
        Get
            If ViewState.Item("ControlVisible") Is Nothing Then
                Return True
            Else
                Return CBool(ViewState.Item("ControlVisible"))
            End If
        End Get
        Set(ByVal Value As Boolean)
            ViewState.Item("ControlVisible") = Value
        End Set
    End Property

#End Region
#End Region

#Region " Event "

    ''' <summary>
    ''' Each handler string below is JavaScript text stored in ViewState. Render HTML-encodes it
    ''' into a short attribute on the text input (ol, oc, oac, obs or obc), and an unset one renders
    ''' as an empty attribute.
    ''' </summary>
    Public Property onControlLoad() As String
        Get
            If ViewState.Item("onControlLoad") Is Nothing Then
                Return ""
            Else
                Return ViewState.Item("onControlLoad")
            End If
        End Get
        Set(ByVal Value As String)
            ViewState.Item("onControlLoad") = Value
        End Set
    End Property

    Public Property onChange() As String
        Get
            If ViewState.Item("onChange") Is Nothing Then
                Return ""
            Else
                Return ViewState.Item("onChange")
            End If
        End Get
        Set(ByVal Value As String)
            ViewState.Item("onChange") = Value
        End Set
    End Property

    Public Property onAfterChange() As String
        Get
            If ViewState.Item("onAfterChange") Is Nothing Then
                Return ""
            Else
                Return ViewState.Item("onAfterChange")
            End If
        End Get
        Set(ByVal Value As String)
            ViewState.Item("onAfterChange") = Value
        End Set
    End Property

    Public Property onBeforeSearch() As String
        Get
            If ViewState.Item("onBeforeSearch") Is Nothing Then
                Return ""
            Else
                Return ViewState.Item("onBeforeSearch")
            End If
        End Get
        Set(ByVal Value As String)
            ViewState.Item("onBeforeSearch") = Value
        End Set
    End Property

    Public Property onBeforeClear() As String
        Get
            If ViewState.Item("onBeforeClear") Is Nothing Then
                Return ""
            Else
                Return ViewState.Item("onBeforeClear")
            End If
        End Get
        Set(ByVal Value As String)
            ViewState.Item("onBeforeClear") = Value
        End Set
    End Property

#End Region

#Region " Private - Methods "

#Region " BuildInitializationCode() "
    ''' <summary>
    ''' Builds the stylesheet link, script includes and global client variables from the locale
    ''' fields and resource strings. Those fields must be initialized first; with _hColStrings still
    ''' Nothing, the resource lookups below throw.
    ''' </summary>
    Private Function BuildInitializationCode() As String
        ' The block is shared by every request with the same language, code, colour id, LCID
        ' and UI culture; its max-result setting comes from whichever request built it
        ' first.
        Dim Key As String = "TypeaheadDropdown-Control-" + _sLangId + "-" + _sCodeId + "-" + _sColorId + "-" + _sLCID + "-" + System.Threading.Thread.CurrentThread.CurrentUICulture.Name
        ' A cached StringBuilder for the key is reused as is; only a cache miss builds and stores
        ' a new one.
        Dim js As StringBuilder = CPCache.MemCache(Of StringBuilder).CacheGet(Key, CacheRegion.WebControls)
        If js Is Nothing Then
            js = New StringBuilder(650)

            With js
                ' Script sources are root paths written as is, while the drop-down image in Render
                ' goes through GetRelativePathByRootPath.
                .AppendLine("<link href='" + "/CSS/" + _sColorId + constCssFile + "' type='text/css' rel='stylesheet' />")
                .AppendLine("<script language='javascript' src='" + constJsPath + "'></script>")
                .AppendLine("<script language='javascript' src='" + "/JS/inJsValidate.js" + "'></script>")
                .AppendLine("<script>")
                ' The LCID is emitted unquoted as a number, while the language and code ids are
                ' emitted as quoted strings.
                .AppendLine("var jvusrLCID = " + _sLCID + ";")
                .AppendLine("var jvLangId = '" + _sLangId + "';")
                .AppendLine("var jvCodeId = '" + _sCodeId + "';")
                ' Define default max search result
                .AppendLine("var iMax=" & IIf(IsNothing(System.Configuration.ConfigurationManager.AppSettings("Fields.MaxSearchResult")), "500", System.Configuration.ConfigurationManager.AppSettings("Fields.MaxSearchResult")) & ";")
                .AppendLine("var sMax='-- " & Utility.ConvToJs(CStr(_hColStrings.Item("60662")), True) & " --';")    ' 60662 - no. of records
                ' Each resource text passes through ConvToJs before being placed inside single
                ' quotes.
                .AppendLine("var sMaxTT='" + Utility.ConvToJs(CStr(_hColStrings.Item("60663")), True) + "';")
                .AppendLine("var sSearchTT='" + Utility.ConvToJs(CStr(_hColStrings.Item("60664")), True) + "';")
                .AppendLine("var sMsgNoItemFound='" + Utility.ConvToJs(CStr(_hColStrings.Item("92191")), True) + "';")
                ' 92191 - [No item found.]
                .AppendLine("</script>")
            End With

            ' Stored under the same key, so later requests with matching locale and colour skip
            ' the build.
            CPCache.MemCacheExtension.CachePut(Of StringBuilder)(js, Key, CacheRegion.WebControls)
        End If

        Return js.ToString
    End Function
#End Region

#Region " Initialization Method "
    ''' <summary>
    '''     Initialize internal fields
    ''' </summary>
    Private Sub InitializeInternalFields()
        Dim oG As New CommonServices.Globalization
        ' The upper bound is 4, so the five resource ids fit in indexes 0 to 4.
        Dim ResIds(4) As String

        ' The constructor assigns an ID before calling this, so the check fails only if ID is
        ' later set to Nothing before OnLoad.
        If Me.ID Is Nothing Then
            Throw New Exception("Multi Columns Dropdown - Id is missing")
        End If

        '' Initialize all internal variables.
        With oG
            ' The locale comes from the raw Accept-Language header; the ids read below are
            ' whatever CP_SetLocale left in the Globalization object.
            .CP_SetLocale(_oReq.ServerVariables("HTTP_ACCEPT_LANGUAGE"))

            _sLangId = .LangId
            _sCodeId = .CodeId
            _sLCID = .usrLCID
            _sColorId = .ColorId
            _sTypeSize = .TypeSize

            ' Initialize all resource id.
            ResIds(0) = "92776"   ' Date
            ResIds(1) = "60662"   ' drop down info is limited.
            ResIds(2) = "60663"   ' drop down info - max records.
            ResIds(3) = "60664"   ' drop down info - search.
            ResIds(4) = "92191"   ' drop down empty.

            ' Fetched with the current session; BuildInitializationCode reads 60662, 60663, 60664
            ' and 92191 from this table.
            _hColStrings = oG.GetStrings(_sLangId, _sCodeId, System.Web.HttpContext.Current.Session, ResIds)
        End With
    End Sub
#End Region

#Region " LoadJavaScript() "
    ''' <summary>
    '''     Load JavaScript
    ''' </summary>
    Private Sub LoadJavaScript()
        ' Registered under one key per page type, so several dropdowns on a page emit the block
        ' once. With no Page, nothing is registered.
        If Page IsNot Nothing AndAlso Not Page.ClientScript.IsClientScriptBlockRegistered(Page.GetType(), "Th-Script") Then
            Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "Th-Script", BuildInitializationCode())
        End If
    End Sub
#End Region

#End Region

#Region " Public - Methods "

    ''' <summary>
    ''' Builds the script for callers outside the control lifecycle; the new instance's constructor
    ''' has already filled the locale fields this needs.
    ''' </summary>
    Public Shared Function RenderInitializationCode() As String
        Dim oControl As New TypeaheadDropdown
        Return oControl.BuildInitializationCode
    End Function


    Public Sub New()
        _oReq = HttpContext.Current.Request
        ' The ID must be set before InitializeInternalFields, which throws when ID is Nothing; a
        ' page can still assign its own ID later.
        MyBase.ID = "Typeahead_InternalInstance"

        ' A newly constructed control has no parent, so Page is Nothing here and the fields are
        ' filled now. OnLoad fills them again for page-hosted instances.
        If MyBase.Page Is Nothing Then
            InitializeInternalFields()
        End If
    End Sub


    ''' <summary>
    ''' In Render, names are written raw and values HTML-encoded, after the built-in attributes;
    ''' Hashtable order decides their sequence.
    ''' </summary>
    Public Sub AddAttribute(ByVal sAttributeName As String, ByVal sAttributeValue As String)
        _htAttribute.Item(sAttributeName) = sAttributeValue
    End Sub

#End Region

#Region " Event Overrides "

    ''' <summary>
    '''    We will save value and text to view state so that value and text will be kept in post request. 
    ''' </summary>
    Protected Overrides Sub TrackViewState()
        ' Base tracking starts first, so the assignments below count as changes, which
        ' SaveViewState then clears.
        MyBase.TrackViewState()
        ' On postback, the hidden fields written by Render supply Value and Text; Value is only
        ' taken when posted, and their names must match Render.
        If Me.Parent.Page.IsPostBack Then
            Dim sPostedValue As String = HttpContext.Current.Request.Form(ID + "_HidValue")
            If sPostedValue IsNot Nothing Then
                Value = sPostedValue
            End If
            ' Unlike Value, Text is assigned even when the field is absent, which leaves it
            ' Nothing.
            Text = HttpContext.Current.Request.Form(ID + "_HidText")
        End If
    End Sub

    ' Value and Text come back in the posted hidden fields, so they stay out of the saved view
    ' state; otherwise loading it after TrackViewState would put back the old ones.
    Protected Overrides Function SaveViewState() As Object
        ViewState.SetItemDirty("Value", False)
        ViewState.SetItemDirty("Text", False)
        Return MyBase.SaveViewState()
    End Function


    ''' <summary>
    ''' Fields are refreshed on every load, so the script and resources follow the current request's
    ''' language.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        '' Initialize all internal variables.
        InitializeInternalFields()
        MyBase.OnLoad(e)
    End Sub


    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        MyBase.OnPreRender(e)
        Try
            'load all necessary CSS, JS...
            LoadJavaScript()
        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception with the same message and the original
            ' as its inner exception.
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub


    ''' <summary>
    '''    Render the control.
    ''' </summary>
    ''' <param name="output">The HtmlTextWriter object.</param>
    ''' <remarks>Here is the format of multi columns dropdown list, all instances in our application are using this format.</remarks>
    Protected Overrides Sub Render(ByVal output As HtmlTextWriter)
        Dim strHtml As New StringBuilder(2500)
        Dim sId As String = ID
        Dim strClass As String = ""

        '' First, output value and text into hidden controls.
        strHtml.AppendFormat("<span style='display:none'><input type='hidden' name='{0}_HidValue' id='{0}_HidValue' value='{1}' />", sId, Utility.ConvToHTML(Value, True))
        strHtml.AppendFormat("<input type='hidden' name='{0}_HidText' id='{0}_HidText' value='{1}'  /></span>", sId, Utility.ConvToHTML(Text, True))

        ' ControlWidth goes into the style unencoded; the default gives width:100%.
        strHtml.AppendFormat("<table border='0' cellpadding='0' cellspacing='0' id='{0}_TblDropDown' style='table-layout: fixed;width:{1};", sId, ControlWidth)
        ' visibility:hidden keeps the table's layout space, unlike display:none.
        If Not ControlVisible Then
            strHtml.Append("visibility:hidden;")
        End If

        strHtml.AppendFormat("'><tr><td style='padding-right:24px' nowrap><input type='text' id='{0}' style='width:100%;' onfocus=""Th_TextFocus('{0}')"" onkeyup=""Th_TextKeyPress('{0}', event)"" ", sId)
        ' The visible box, its tooltip and searchStr all start as the current Text.
        strHtml.AppendFormat("value='{0}' title='{0}' searchStr='{1}' ol='{2}' ", Utility.ConvToHTML(Text, True), Utility.ConvToHTML(Text, True), Utility.ConvToHTML(onControlLoad, True))
        strHtml.AppendFormat("oc='{0}' oac='{1}' obs='{2}' ", Utility.ConvToHTML(onChange, True), Utility.ConvToHTML(onAfterChange, True), Utility.ConvToHTML(onBeforeSearch, True))
        ' v carries ControlVisible to the client script as lowercase true or false.
        strHtml.AppendFormat("obc='{0}' v='{1}' ctype='Th' ", Utility.ConvToHTML(onBeforeClear, True), ControlVisible.ToString.ToLower)

        If Disabled Then strHtml.Append("disabled='disabled' ")

        For Each Attr As DictionaryEntry In _htAttribute
            strHtml.AppendFormat("{0}=""{1}"" ", Attr.Key, Utility.ConvToHTML(CStr(Attr.Value), True))
        Next

        strHtml.AppendFormat("/><img id='{0}_ImgDropDown' style='vertical-align:top;margin-top:0px;width:17px;' src='{1}' onclick=""Th_SearchText('{0}', event)"" /></td></tr></table>", sId, Utility.GetRelativePathByRootPath(_oReq, constDropDownPath))
        strHtml.AppendFormat("<div id='{0}_DivDropDown' style='display:none;visibility:hidden;position:absolute;'>", sId)
        ' divW and divH pass DropdownWidth and DropdownHeight to the client, for example divW='0'
        ' divH='150' when neither is set.
        strHtml.AppendFormat("<div id='{0}_DivOverflow' divW='{1}' divH='{2}' style='overflow:auto' ", sId, DropdownWidth, DropdownHeight)
        strHtml.AppendFormat("onfocus=""Th_SetActive('{0}')"" onkeydown=""Th_KeyPress('{0}', event)"" onmouseover=""Th_SetFocus('{0}')"" > <table id='{0}_Tbl' cellSpacing=0 cellpadding='0' class='Th_DropdownTable' ", sId)
        strHtml.AppendFormat("onmouseover='Th_MouseOver(""{0}"", event)' onmouseout='Th_MouseOut(""{0}"", event)' onclick='Th_Click(""{0}"", event)'>", sId)
        ' The list starts with a blank row whose Pid is empty, followed by one row for the current
        ' Value and Text, so the panel initially holds an empty choice and the current selection.
        strHtml.AppendFormat("<tbody id='{0}_tb'><tr Pid=''><td style='white-space: nowrap'>&nbsp;</td></tr>", sId)
        strHtml.AppendFormat("<tr Pid='{0}'><td style='white-space: nowrap' title='{1}'>{1}</td></tr></tbody></table></div></div>", Utility.ConvToHTML(Value, True), Utility.ConvToHTML(Text, True))
        ' All the markup is built in one StringBuilder and written in a single call.
        output.Write(strHtml.ToString)
    End Sub
#End Region

End Class
