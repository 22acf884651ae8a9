' Renders a web control made of a text box, a dropdown button image and a hidden, absolutely
' positioned panel, followed by an inline script that builds a client-side MultiColsDD object to
' do the searching and listing in the browser. Settings live mostly in ViewState-backed properties
' and in three hashtables filled through the Add methods. OnLoad reads locale values and localized
' strings, OnPreRender registers the stylesheet and script includes, and Render writes the markup
' and the client object setup in that order. The selected value and text travel through two hidden
' fields named from the control ID, which TrackViewState reads back on postback.
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Collections
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text
Imports Albezo.CommonServices
Imports System.Configuration

<ToolboxData("<{0}:MultiColumnDropdown runat=server></{0}:MultiColumnDropdown>")> _
Public Class MultiColumnDropdown
    Inherits WebControl

    ''' <summary>
    ''' DropDown renders a read-only text box, while TypeAhead wires focus and keyup handlers into
    ''' it; the chosen member is also passed to the client constructor as its last argument.
    ''' </summary>
    Public Enum DropDownType
        DropDown
        TypeAhead
    End Enum

    ''' <summary>
    ''' These are root-relative paths that are resolved against the current request through
    ''' GetRelativePathByRootPath when they are written out; constCssFile is appended to the locale
    ''' color id to form a stylesheet name.
    ''' </summary>
    Const constDropDownPath As String = "/Images/dropdown.gif"
    Const constCssFile As String = "_MultiColsDD.css"
    Const constJsPath As String = "/JS/MultiColsDD.js"
    Const constBehaviorPath As String = "/Behavior/sortForMultiColDD.htc"

    ''' <summary>
    ''' The request is captured in the constructor and used for path resolution, for the query
    ''' string fallbacks of rid, sno and ui, and for the Accept-Language header.
    ''' </summary>
    Private _oReq As HttpRequest
    Private _sCodeId As String
    ''' <summary>
    ''' These locale fields are filled in OnLoad and read by LoadJavaScript during OnPreRender, so
    ''' they are Nothing if anything reads them before OnLoad has run.
    ''' </summary>
    Private _sLangId As String
    Private _sLCID As String
    Private _sColorId As String
    Private _sTypeSize As String
    ''' <summary>
    ''' This holds localized strings keyed by string ids; it is filled in OnLoad and read by Render
    ''' for the text box's message attributes.
    ''' </summary>
    Private _hColStrings As Hashtable
    ''' <summary>
    ''' Each entry is written into the client array arrAttrForSingleColumn as a name/value pair.
    ''' </summary>
    Private _htAttrForSingleColumn As New Hashtable
    ''' <summary>
    ''' Each entry becomes a string property on the client object, named by its key.
    ''' </summary>
    Private _htAttribute As New Hashtable
    ''' <summary>
    ''' Each entry becomes a client AddInputParam call at render time.
    ''' </summary>
    Private _htInputParam As New Hashtable
    ''' <summary>
    ''' For rid, sno and ui, an empty string means no override was set, and the getter falls back to
    ''' the query string.
    ''' </summary>
    Private _strRid As String = String.Empty
    Private _strSno As String = String.Empty
    Private _strUi As String = String.Empty
    Private _oPage As Page = Nothing

#Region " Properties "
    Public Property [Type]() As DropDownType
        Get
            ' When nothing is stored, the getter returns DropDown, which gives a read-only box.
            If ViewState("Type") Is Nothing Then
                Return DropDownType.DropDown
            Else
                Return CType(ViewState("Type"), DropDownType)
            End If
        End Get
        Set(ByVal value As DropDownType)
            ViewState("Type") = value
        End Set
    End Property

    Public Property [SourcePath]() As String
        Get
            If ViewState("SourcePath") Is Nothing Then
                Return ""
            Else
                Return CType(ViewState("SourcePath"), String)
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("SourcePath") = Value
        End Set
    End Property

    Public Property [SourceType]() As String
        Get
            If (ViewState("SourceType") Is Nothing) Then
                Return ""
            Else
                Return CType(ViewState("SourceType"), String)
            End If
        End Get
        Set(ByVal value As String)
            ViewState("SourceType") = value
        End Set
    End Property

    Public Property [Value]() As String
        Get
            ' The getter returns Nothing until a value has been assigned.
            Return CType(ViewState("Value"), String)
        End Get
        Set(ByVal Value As String)
            ' Null and empty values are stored as an empty string, and everything else is
            ' uppercased, so "ab12" is stored as "AB12".
            If String.IsNullOrEmpty(Value) Then
                ViewState("Value") = ""
            Else
                ViewState("Value") = Value.ToUpper()
            End If
        End Set
    End Property

    Public Property [Text]() As String
        Get
            Return CType(ViewState("Text"), String)
        End Get
        Set(ByVal Value As String)
            ViewState("Text") = Value
        End Set
    End Property

    ''' <summary>
    ''' The unit of this width decides how Render sizes the text box next to the 17px button.
    ''' </summary>
    Public Property [ControlWidth]() As String
        Get
            If (ViewState("ControlWidth") Is Nothing) Then
                Return "100%"
            Else
                Return CType(ViewState("ControlWidth"), String)
            End If
        End Get
        Set(ByVal value As String)
            ViewState("ControlWidth") = value
        End Set
    End Property

    Public Property [DropdownWidth]() As String
        Get
            If (ViewState("DropdownWidth") Is Nothing) Then
                ' With nothing stored, the getter yields 0, which Render writes out as divW='0'.
                Return 0
            Else
                Return CType(ViewState("DropdownWidth"), String)
            End If
        End Get
        Set(ByVal value As String)
            ViewState("DropdownWidth") = value
        End Set
    End Property

    Public Property [DropdownHeight]() As Integer
        Get
            If (ViewState("DropdownHeight") Is Nothing) Then
                ' This height defaults to 150 and is written to the panel as its divH attribute.
                Return 150
            Else
                Return CType(ViewState("DropdownHeight"), Integer)
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState("DropdownHeight") = value
        End Set
    End Property

    Public Property [DisplayField]() As String
        Get
            If (ViewState("DisplayField") Is Nothing) Then
                Return ""
            Else
                Return CType(ViewState("DisplayField"), String)
            End If
        End Get
        Set(ByVal value As String)
            ViewState("DisplayField") = value
        End Set
    End Property

    Public Property [Disabled]() As Boolean
        Get
            If (ViewState("Disabled") Is Nothing) Then
                Return False
            Else
                ' When this is true, Render calls MultiColsDD_Disabled on the client object right
                ' after building it.
                Return CType(ViewState("Disabled"), Boolean)
            End If
        End Get
        Set(ByVal value As Boolean)
            ViewState("Disabled") = value
        End Set
    End Property

    Public Property [ControlVisible]() As Boolean
        Get
            ' When false, Render adds visibility:hidden, which hides the table but still keeps its
            ' space in the layout.
            If (ViewState("ControlVisible") Is Nothing) Then
                Return True
            Else
                Return CType(ViewState("ControlVisible"), Boolean)
            End If
        End Get
        Set(ByVal value As Boolean)
            ViewState("ControlVisible") = value
        End Set
    End Property

    Public Property [display]() As Boolean
        Get
            ' When false, Render uses display:none, which removes the table from the layout
            ' entirely, unlike ControlVisible.
            If (ViewState("display") Is Nothing) Then
                Return True
            Else
                Return CType(ViewState("display"), Boolean)
            End If
        End Get
        Set(ByVal value As Boolean)
            ViewState("display") = value
        End Set
    End Property

    Public Property [onControlLoad]() As String
        Get
            ' This string and the other client event strings below are handed to the client object
            ' as string properties, escaped with ConvToJs.
            If (ViewState("onControlLoad") Is Nothing) Then
                Return ""
            Else
                Return CType(ViewState("onControlLoad"), String)
            End If
        End Get
        Set(ByVal value As String)
            ViewState("onControlLoad") = value
        End Set
    End Property

    Public Property rid As String
        Get
            ' When no override has been set, the value comes from the "rid" query string
            ' parameter.
            If _strRid = String.Empty Then
                Return _oReq.QueryString("rid")
            Else
                Return _strRid
            End If
        End Get
        Set(ByVal value As String)
            _strRid = value
        End Set
    End Property

    Public Property [sno]() As String
        Get
            If _strSno = String.Empty Then
                Return _oReq.QueryString("sno")
            Else
                Return _strSno
            End If
        End Get
        Set(ByVal value As String)
            _strSno = value
        End Set
    End Property

    Public Property [ui]() As String
        Get
            If _strUi = String.Empty Then
                Return _oReq.QueryString("ui")
            Else
                Return _strUi
            End If
        End Get
        Set(ByVal value As String)
            _strUi = value
        End Set
    End Property

    Public Property [onChange]() As String
        Get
            If (ViewState("onChange") Is Nothing) Then
                Return ""
            Else
                Return CType(ViewState("onChange"), String)
            End If
        End Get
        Set(ByVal value As String)
            ViewState("onChange") = value
        End Set
    End Property

    Public Property [onBeforeSearch]() As String
        Get
            If (ViewState("onBeforeSearch") Is Nothing) Then
                Return ""
            Else
                Return CType(ViewState("onBeforeSearch"), String)
            End If
        End Get
        Set(ByVal value As String)
            ViewState("onBeforeSearch") = value
        End Set
    End Property

    Public Property [onBeforeClear]() As String
        Get
            If (ViewState("onBeforeClear") Is Nothing) Then
                Return ""
            Else
                Return CType(ViewState("onBeforeClear"), String)
            End If
        End Get
        Set(ByVal value As String)
            ViewState("onBeforeClear") = value
        End Set
    End Property

    Public Property [onSwitchToSearchMode]() As String
        Get
            If (ViewState("onSwitchToSearchMode") Is Nothing) Then
                Return ""
            Else
                Return CType(ViewState("onSwitchToSearchMode"), String)
            End If
        End Get
        Set(ByVal value As String)
            ViewState("onSwitchToSearchMode") = value
        End Set
    End Property

    Public Property [IsSingleColumn]() As Boolean
        Get
            ' When true, Render fills the text box with Text and sets the client flag
            ' IsSingleColumn to true.
            If (ViewState("IsSingleColumn") Is Nothing) Then
                Return False
            Else
                Return CType(ViewState("IsSingleColumn"), Boolean)
            End If
        End Get
        Set(ByVal value As Boolean)
            ViewState("IsSingleColumn") = value
        End Set
    End Property

    Public Sub AddAttrForSingleColumn(ByVal sAttributeName As String, ByVal sAttributeValue As String)
        ' The first value given for a name wins, and later calls with the same name are ignored.
        If Not _htAttrForSingleColumn.ContainsKey(sAttributeName) Then
            _htAttrForSingleColumn.Add(sAttributeName, sAttributeValue)
        End If
    End Sub

    Public Sub AddAttribute(ByVal sAttributeName As String, ByVal sAttributeValue As String)
        If Not _htAttribute.ContainsKey(sAttributeName) Then
            _htAttribute.Add(sAttributeName, sAttributeValue)
        End If
    End Sub

    Public Sub AddInputParam(ByVal strName As String, ByVal strValue As String)
        ' There is no duplicate check here, so adding the same name twice makes Hashtable.Add
        ' throw an ArgumentException.
        _htInputParam.Add(strName, strValue)
    End Sub

#End Region

    Public Property oPage() As Page
        Get
            Return _oPage
        End Get
        Set(ByVal Value As Page)
            _oPage = Value
        End Set
    End Property

    Public Sub New()
        oPage = Me.Page
        ' The request comes from HttpContext.Current, so this constructor needs a live HTTP
        ' request.
        _oReq = HttpContext.Current.Request
    End Sub

    Public Sub New(ByVal oPageRef As Page)
        oPage = oPageRef
        ' Here the request is taken from the page that is passed in.
        _oReq = oPage.Request
    End Sub

    ''' <summary>
    ''' Emits stylesheet links, script includes and three global JavaScript variables built from the
    ''' locale fields. It registers them once per page type under a fixed key, so several dropdowns
    ''' on one page share a single block. It depends on OnLoad having filled the locale fields
    ''' first.
    ''' </summary>
    Private Sub LoadJavaScript()

        ' Check if script already registered
        If Not (Me.Page.ClientScript.IsClientScriptBlockRegistered(Me.Page.GetType(), "MultiColsDD-Script")) Then
            Dim sbScripts As New StringBuilder()
            With sbScripts
                'Append javascript
                .Append("<link href='" & CommonServices.Utility.GetRelativePathByRootPath(_oReq, "/CSS/type_" & _sTypeSize & ".css") & "' type='text/css' rel='stylesheet' />" & vbCrLf)
                .Append("<link href='" & CommonServices.Utility.GetRelativePathByRootPath(_oReq, "/CSS/" & _sColorId & constCssFile) & "' type='text/css' rel='stylesheet' />" & vbCrLf)
                .Append("<script language='javascript' src='" & CommonServices.Utility.GetRelativePathByRootPath(_oReq, constJsPath) & "'></script>" & vbCrLf)
                .Append("<script language='javascript' src='" & CommonServices.Utility.GetRelativePathByRootPath(_oReq, "/JS/inJsValidate.js") & "'></script>" & vbCrLf)
                .Append("<script>" & vbCrLf)
                ' The LCID is written unquoted as a numeric literal, while the language id and
                ' code id are written as quoted strings.
                .Append("var jvusrLCID = " & _sLCID & ";" & vbCrLf)
                .Append("var jvLangId = '" & _sLangId & "';" & vbCrLf)
                .Append("var jvCodeId = '" & _sCodeId & "';" & vbCrLf)
                .Append("</script>" & vbCrLf)
            End With
            Me.Page.ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), "MultiColsDD-Script", sbScripts.ToString())
        End If

    End Sub

    Protected Overrides Sub TrackViewState()
        MyBase.TrackViewState()
        ' This reads Parent.Page, so the control must already sit in a control tree; a missing
        ' posted field gives Nothing, which the Value setter stores as an empty string.
        If (Me.Parent.Page.IsPostBack) Then
            Value = HttpContext.Current.Request.Form(Me.ID + "_HidValue") 'assigned values for hidden field of posted page to avoid losing the value
            Text = HttpContext.Current.Request.Form(Me.ID + "_HidText")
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
    ''' The locale comes from the Accept-Language header, and the locale fields must be set here
    ''' before OnPreRender calls LoadJavaScript.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        Dim gbLocale As New Globalization()

        ' Every element id and the client variable name are built from the ID, so an ID is
        ' required.
        If Me.ID Is Nothing Then Throw New System.Exception("Multi Columns Dropdown - Id is missing")

        With gbLocale
            .CP_SetLocale(_oReq.ServerVariables("HTTP_ACCEPT_LANGUAGE"))
            _sLangId = .LangId
            _sCodeId = .CodeId
            _sLCID = .usrLCID
            _sColorId = .ColorId
            _sTypeSize = .TypeSize
            ' Four strings are requested, and Render reads three of them for the text box's
            ' message attributes.
            _hColStrings = gbLocale.GetStrings(_sLangId, _sCodeId, HttpContext.Current.Session, New String() {"92776", "60662", "60663", "60664"})
        End With

    End Sub

    ''' <summary>
    ''' The includes have to be registered here, before Render, so they are placed in the page's
    ''' script block output.
    ''' </summary>
    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)
        Try
            LoadJavaScript()
        Catch ex As Exception
            ' The exception is wrapped again with the same message, and the original is kept as
            ' the inner exception.
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the markup in order: the hidden fields, then an outer table holding the text box and
    ''' the button, then the hidden dropdown panel. It then writes a script block that constructs
    ''' the client object and assigns its properties, handlers and parameters.
    ''' </summary>
    Protected Overrides Sub Render(ByVal output As HtmlTextWriter)

        Dim sbHTML As New StringBuilder()
        Dim sPropName As String = ""
        Dim sId As String = Me.ID
        Dim sTextBoxW As String = String.Empty
        Dim bPercent As Boolean = False

        'ControlWidth includes the size of dropdown button for DropDown Control
        'TextBox width is counted in additional 21px
        If Me.ControlWidth.IndexOf("%") >= 0 Then
            sTextBoxW = "100%"
            bPercent = True
        ElseIf Me.ControlWidth.IndexOf("px") >= 0 Then
            Dim iTextboxWidth As Integer = CType(Me.ControlWidth.Replace("px", ""), Integer) - 21
            sTextBoxW = iTextboxWidth.ToString() + "px"
        Else
            sTextBoxW = Me.ControlWidth
        End If

        'Hidden fields
        sbHTML.Append("<span style='display:none'><input type='hidden' name='" & sId & "_HidValue' id='" & sId & "_HidValue' value='' />")
        sbHTML.Append("<input type='hidden' name='" & sId & "_HidText' id='" & sId & "_HidText' value='' /></span>")

        'Write HTML 
        sbHTML.Append("<table border=0 cellpadding=0 cellspacing=0 id='" & sId & "_TblDropDown' style='margin:0px;padding:0px;width:" & Me.ControlWidth & ";")
        If Me.ControlVisible = False Then sbHTML.Append("visibility:hidden;")
        If Me.display = True Then sbHTML.Append("display:inline-table;") Else sbHTML.Append("display:none;")
        sbHTML.Append("'>") 'Open Table 1
        If bPercent Then
            sbHTML.Append("<tr><td style='padding-right:24px;white-space:nowrap;'>") 'Open tr1, td1, div
        Else
            sbHTML.Append("<tr><td style='white-space:nowrap;'>") 'Open tr1, td1, div
        End If

        'Text Box
        sbHTML.Append("<input type='text' id='" & sId & "_TxtSearch' style='width:" & sTextBoxW & ";' ")
        If _
    Me.Type = DropDownType.TypeAhead Then
            sbHTML.Append("onfocus=""MultiColsDD_TextFocus('" & sId & "')"" ")
            sbHTML.Append("onkeyup=""MultiColsDD_TextKeyPress('" & sId & "', event)"" ")
        Else
            sbHTML.Append("readonly ")
        End If
        ' The iMax attribute comes from the Fields.MaxSearchResult app setting, or is "500" when
        ' that setting is absent.
        sbHTML.Append("iMax=" + IIf(IsNothing(ConfigurationManager.AppSettings("Fields.MaxSearchResult")), "500", ConfigurationManager.AppSettings("Fields.MaxSearchResult")) + " ")
        sbHTML.Append("sMax='-- " & CommonServices.Utility.ConvToJs(_hColStrings("60662"), True, False) & " --' ")
        sbHTML.Append("sMaxTT='" & CommonServices.Utility.ConvToJs(_hColStrings("60663"), True, False) & "' ")
        sbHTML.Append("sSearchTT='" & CommonServices.Utility.ConvToJs(_hColStrings("60664"), True, False) & "' ")
        ' Only single-column mode prefills the box, with Text HTML-encoded through ConvToHTML.
        If Me.IsSingleColumn Then
            sbHTML.Append("value='" & CommonServices.Utility.ConvToHTML(Me.Text, True, False) & "' ")
        End If
        ' A tabindex attribute is written only when the TabIndex is positive.
        If Me.TabIndex > 0 Then sbHTML.Append("tabindex=" & Me.TabIndex.ToString() & " ")
        sbHTML.Append("/>")

        'Button
        sbHTML.Append("<img id='" & sId & "_ImgDropDown' style='vertical-align:top;margin-top:0px;width:17px;' src='" & CommonServices.Utility.GetRelativePathByRootPath(_oReq, constDropDownPath) & "' ")
        sbHTML.Append("onclick=""MultiColsDD_SearchText('" & sId & "', event)""")
        sbHTML.Append(" />") 'Close img 
        sbHTML.Append("</td></tr></table>") 'Close td1, tr1, table 1

        'Dropdown Div 
        sbHTML.Append("<div id='" & sId & "_DivDropDown' type='MultiColsDD' style='display:none;visibility:hidden;position:absolute;'>")
        sbHTML.Append("<iframe id='" & sId & "_Ifr' frameBorder='0' style='position:absolute;top:0px;left:0px;width:0px;height:0px;' src='about:blank'></iframe>")
        sbHTML.Append("<table cellpadding=0 cellspacing=0 class='MultiColsDD_DropdownTable' onmouseover=""MultiColsDD_SetFocus('" & sId & "')"">")  'Open table 2
        sbHTML.Append("<tr>") 'Open tr1
        sbHTML.Append("<td valign='top'><div id='" & sId & "_DivOverflow' tabindex=""-1"" divW='" & Me.DropdownWidth & "' divH='" & Me.DropdownHeight & "' style='overflow:auto' onscroll=""MultiColsDD_Scroll('" & sId & "')"" ")
        sbHTML.Append("onfocus=""MultiColsDD_SetActive('" & sId & "')"" onkeydown=""MultiColsDD_KeyPress('" & sId & "', event)"">") 'Open td1, div
        sbHTML.Append("</div></td></tr></table></div>") 'Close div, td2, table 2, div

        Dim sSource = String.Empty
        ' An empty SourcePath leaves sSource empty, so the constructor receives an empty source
        ' argument.
        If Me.SourcePath.Length > 0 Then
            sSource = CommonServices.Utility.GetRelativePathByRootPath(_oReq, Me.SourcePath)
        End If

        output.Write(sbHTML.ToString())

        'Write JS
        output.Write("<script id=""" & sId & "_script"">")
        output.Write("{")
        ' The constructor arguments are, in order: the id, the resolved source path, the text, the
        ' value, the display field and the type.
        output.Write(sId & " = new MultiColsDD('" & sId & "','" & CommonServices.Utility.ConvToJs(sSource, True, False) & "','" & _
                     CommonServices.Utility.ConvToJs(Me.Text, True, False) & "','" & CommonServices.Utility.ConvToJs(Me.Value, True, False) & "','" & CommonServices.Utility.ConvToJs(Me.DisplayField, True, False) & "'," & CommonServices.Utility.ConvToJs(Me.Type, True, False) & ");")
        ' Each instance is appended to the global arrMultiColsDD array.
        output.Write("arrMultiColsDD[arrMultiColsDD.length] = " & sId & ";")

        If Me.Disabled Then
            output.Write("MultiColsDD_Disabled(" & sId & ", true);")
        End If

        output.Write(sId & ".onControlLoad = '" & CommonServices.Utility.ConvToJs(Me.onControlLoad, True, False) & "';")

        output.Write(sId & ".onChange = '" & CommonServices.Utility.ConvToJs(Me.onChange, True, False) & "';")
        output.Write(sId & ".onB4Search = '" & CommonServices.Utility.ConvToJs(Me.onBeforeSearch, True, False) & "';")
        output.Write(sId & ".onB4Clear = '" & CommonServices.Utility.ConvToJs(Me.onBeforeClear, True, False) & "';")
        output.Write(sId & ".onSwitchToSearchMode = '" & CommonServices.Utility.ConvToJs(Me.onSwitchToSearchMode, True, False) & "';")
        ' The resourceId and sessionId values always come from the query string, unlike rid, sno
        ' and ui, which can be overridden.
        output.Write(sId & ".resourceId = '" & HttpUtility.JavaScriptStringEncode(_oReq.QueryString("resourceId")) & "';")
        output.Write(sId & ".sessionId = '" & HttpUtility.JavaScriptStringEncode(_oReq.QueryString("sessionId")) & "';")

        output.Write(sId & ".rid = '" & HttpUtility.JavaScriptStringEncode(Me.rid) & "';")
        output.Write(sId & ".sno = '" & HttpUtility.JavaScriptStringEncode(Me.sno) & "';")
        output.Write(sId & ".ui = '" & HttpUtility.JavaScriptStringEncode(Me.ui) & "';")

        output.Write(sId & ".sourceType = '" & CommonServices.Utility.ConvToJs(Me.SourceType, True, False) & "';")
        output.Write(sId & ".behaviorPath = '" + CommonServices.Utility.GetRelativePathByRootPath(_oReq, constBehaviorPath) & "';")


        output.Write(sId & ".IsSingleColumn = " & Me.IsSingleColumn.ToString().ToLower() & ";") 'add this HTML attribute always
        ' Hashtable key order is not insertion order, so these property assignments can come out
        ' in any order.
        For Each sPropName In _htAttribute.Keys
            output.Write(sId & "." & sPropName & " = '" & _htAttribute(sPropName).ToString() & "';")
        Next
        ' Every pair is followed by a comma, and the array is closed with a final ['',''] entry so
        ' the list stays valid; for example, one pair gives [['a','b'],['','']].
        output.Write(sId & ".arrAttrForSingleColumn = [")
        For Each sPropName In _htAttrForSingleColumn.Keys
            output.Write("['" & sPropName & "','" & _htAttrForSingleColumn(sPropName).ToString() & "']" & ",")
        Next
        output.Write("['','']")
        output.Write("];")

        ' Both the names and the values are escaped with ConvToJs before being passed to
        ' AddInputParam.
        For Each strName As String In _htInputParam.Keys
            output.Write(sId & ".AddInputParam('" & CommonServices.Utility.ConvToJs(strName, True, False) & "','" & CommonServices.Utility.ConvToJs(_htInputParam(strName).ToString(), True, False) & "');")
        Next

        output.Write("}")
        output.Write("</script>")

    End Sub

End Class
