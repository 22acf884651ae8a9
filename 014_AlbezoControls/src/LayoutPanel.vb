Imports System.Xml
Imports System.Text
Imports System.Resources
Imports Albezo.CommonServices

''' <summary>
''' Server control that draws a diagram of shapes and connections. SetXML then ParseXML, or AddShape
''' and AddConnection, fill two server-side tables. RenderHTML turns the tables into markup plus
''' inline script and stores the result in ShapeDiv. OnPreRender registers the shared client script,
''' and Render writes a resource template with ShapeDiv and the localized text substituted. The page
''' must call RenderHTML before Render; otherwise [SHAPE_DIVS] is replaced by nothing. Edits made in
''' the browser are serialized into the hidden field hidXMLLayout, which GetXML reads on the next
''' postback.
''' </summary>
<System.Web.UI.ToolboxData("<{0}:LayoutPanel runat=server></{0}:LayoutPanel>")> _
Public Class LayoutPanel
    Inherits System.Web.UI.WebControls.WebControl

    ''' <summary>
    ''' Shapes keyed by their ID string; AddShape keeps the first object stored under an ID.
    ''' RenderHTML enumerates this table for the markup and for the client arrShape script, and
    ''' RenderConnectionHtml looks up each connection's endpoint shapes here by FromID and ToID. The
    ''' 53 is only the initial capacity passed to the Hashtable constructor.
    ''' </summary>
    Private shapeCollection As New Hashtable(53)
    ''' <summary>
    ''' Connections keyed by connection ID, filled by AddConnection and reduced entry by entry by
    ''' removeConnection. RenderHTML enumerates it only after the shape markup is built, and every
    ''' connection's endpoints are resolved against shapeCollection, so both endpoint shapes must
    ''' already be present.
    ''' </summary>
    Private connectionCollection As New Hashtable(53)
    ''' <summary>
    ''' Layout XML handed over by SetXML and read only by ParseXML, which loads it as-is. Nothing
    ''' parses it earlier, so SetXML has to come first. Only shape and connection elements under the
    ''' /layout root are read.
    ''' </summary>
    Private strXML As String = String.Empty
    ''' <summary>
    ''' Localized strings loaded once in OnInit. BuildHTML reads four of them by key to fill the
    ''' [Filter], [Cancel], [Select All] and [Unselect All] placeholders, so OnInit must have run
    ''' before Render.
    ''' </summary>
    Private m_hColStrings As Hashtable
    ''' <summary>
    ''' Request captured in OnInit. GetXML reads the posted hidden field from it, and
    ''' Utility.GetRelativePathByRootPath uses it to resolve the root-relative script and image
    ''' paths. It stays Nothing until OnInit has run.
    ''' </summary>
    Private _oReq As System.Web.HttpRequest
    ''' <summary>
    ''' Legend text supplied by SetLegendStr. BuildHTML inserts it into the legend template only
    ''' when LegendOn is True and blanks the placeholder otherwise.
    ''' </summary>
    Private LegendStr As String = String.Empty

    ''' <summary>
    ''' Resource manager over this control's own assembly. BuildHTML takes the Layout-Template,
    ''' Layout-Legend and OnLoadDiagram-Script strings from it and concatenates them in that order.
    ''' </summary>
    Private _oRes As Resources.ResourceManager

    ''' <summary>
    ''' Root-relative paths. BuildHTML resolves both against the current request before placing them
    ''' into the [SCROLLUP_IMG] and [SCROLLDOWN_IMG] placeholders.
    ''' </summary>
    Const CONSTSCROLLUPIMGPATH As String = "/images/scrollUp.gif"
    Const CONSTSCROLLDOWNIMGPATH As String = "/images/scrollDown.gif"


    ''' <summary>
    ''' Name prefix for shapes created by a drop in the browser. LoadJavaScript writes it into the
    ''' drop handler followed by the running counter iShape. With the default and four shapes
    ''' already rendered, the next dropped shape is labelled untitled4. Like the other text
    ''' properties it lives in ViewState, so a value set once survives postbacks, and a missing
    ''' entry falls back to the literal default.
    ''' </summary>
    Public Property UntitledText() As String
        Get
            If Me.ViewState("UntitledText") Is Nothing Then
                Return "untitled"
            End If
            Return CType(Me.ViewState("UntitledText"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("UntitledText") = Value
        End Set
    End Property

    ''' <summary>
    ''' Text for the [Portrait] placeholder in the resource template, substituted by BuildHTML.
    ''' </summary>
    Public Property PortraitText() As String
        Get
            If Me.ViewState("PortraitText") Is Nothing Then
                Return "Portrait"
            End If
            Return CType(Me.ViewState("PortraitText"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("PortraitText") = Value
        End Set
    End Property

    ''' <summary>
    ''' Text for the [Landscape] placeholder in the resource template, substituted by BuildHTML.
    ''' </summary>
    Public Property LandscapeText() As String
        Get
            If Me.ViewState("LandscapeText") Is Nothing Then
                Return "Landscape"
            End If
            Return CType(Me.ViewState("LandscapeText"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("LandscapeText") = Value
        End Set
    End Property

    ''' <summary>
    ''' Text for the [None] placeholder in the resource template, substituted by BuildHTML.
    ''' </summary>
    Public Property NoneText() As String
        Get
            If Me.ViewState("NoneText") Is Nothing Then
                Return "None"
            End If
            Return CType(Me.ViewState("NoneText"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("NoneText") = Value
        End Set
    End Property

    ''' <summary>
    ''' Height text for the [PanelHeight] placeholder. It is inserted verbatim, so it must be a
    ''' valid CSS length such as 100% or 500px.
    ''' </summary>
    Public Property PanelHeight() As String
        Get
            If Me.ViewState("PanelHeight") Is Nothing Then
                Return "100%"
            End If
            Return CType(Me.ViewState("PanelHeight"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("PanelHeight") = Value
        End Set
    End Property

    ''' <summary>
    ''' Text for the [Enable] placeholder in the resource template, substituted by BuildHTML.
    ''' </summary>
    Public Property EnableText() As String
        Get
            If Me.ViewState("EnableText") Is Nothing Then
                Return "Enable"
            End If
            Return CType(Me.ViewState("EnableText"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("EnableText") = Value
        End Set
    End Property


    ''' <summary>
    ''' Markup and inline scripts for every shape and connection, built by RenderHTML and placed at
    ''' [SHAPE_DIVS] by BuildHTML. It has no default. Until RenderHTML runs it is Nothing, and
    ''' String.Replace with Nothing removes the placeholder, so no shapes appear.
    ''' </summary>
    Public Property ShapeDiv() As String
        Get
            Return CType(Me.ViewState("ShapeDiv"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("ShapeDiv") = Value
        End Set
    End Property

    ''' <summary>
    ''' Client script that replaces [ONLOAD_SCRIPT] in the OnLoadDiagram-Script resource. Left unset
    ''' it is Nothing, and the placeholder is simply removed.
    ''' </summary>
    Public Property OnLoadScript() As String
        Get
            Return CType(Me.ViewState("OnLoadScript"), String)
        End Get
        Set(ByVal Value As String)
            Me.ViewState("OnLoadScript") = Value
        End Set
    End Property

    ''' <summary>
    ''' When False, LoadJavaScript emits startDrag, endDrag, enterDrag and overDrag with empty
    ''' bodies, and a drop handler that only refreshes hidXMLLayout, so nothing can be added or
    ''' moved. The script block is registered once per page type. With several panels on one page,
    ''' the Editable value of the first panel to reach PreRender therefore decides for all of them.
    ''' </summary>
    Public Property Editable() As Boolean
        Get
            If Me.ViewState("Editable") Is Nothing Then
                Return True
            End If
            Return CType(Me.ViewState("Editable"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("Editable") = Value
        End Set
    End Property

    ''' <summary>
    ''' Default False. It controls only whether LegendStr is inserted; BuildHTML always writes the
    ''' legend template itself.
    ''' </summary>
    Public Property LegendOn() As Boolean
        Get
            If Me.ViewState("LegendOn") Is Nothing Then
                Return False
            End If
            Return CType(Me.ViewState("LegendOn"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("LegendOn") = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the layout as serialized in the browser by getLayoutXML. The drop handler,
    ''' AddConnection and RenderHTML's startup script all write that serialization into the hidden
    ''' field hidXMLLayout, so on a postback the result reflects moves and drops made on the client.
    ''' The format holds only id, type, posX and posY per shape, and id, fromID, toID and type per
    ''' connection. If the form has no such field, the result is Nothing.
    ''' </summary>
    Public Function GetXML() As String
        Return _oReq.Form("hidXMLLayout")
    End Function

    ''' <summary>
    ''' When True, RenderHTML appends a script that sets the grid image as the vec_canvas background
    ''' at load. ShowHideGrid can still toggle it afterwards.
    ''' </summary>
    Public Property GridOn() As Boolean
        Get
            If Me.ViewState("GridOn") Is Nothing Then
                Return False
            End If
            Return CType(Me.ViewState("GridOn"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("GridOn") = Value
        End Set
    End Property


    ''' <summary>
    ''' Chooses how connection lines are drawn. True (the default) uses VML v:line elements. False
    ''' uses a DIV painted by drawLink with jsGraphics, and only in that case are wz_jsgraphics.js
    ''' referenced and drawLink emitted. Self-connections are drawn as a VML v:oval in both modes.
    ''' </summary>
    Public Property ShowInSM() As Boolean
        Get
            If Me.ViewState("ShowInSM") Is Nothing Then
                Return True
            End If
            Return CType(Me.ViewState("ShowInSM"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("ShowInSM") = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds the static markup for one shape: a div sDiv+ID holding the 32x32 image sImg+ID, a
    ''' label div sDivLbl+ID holding sText+ID, and optionally an overlay div sDiv+ID+_ol. The client
    ''' functions (drop, layoutControl_redrawShapes, layoutControl_ChangeShapeText,
    ''' layoutControl_ChangeShapeImage) look these id prefixes up. They must therefore stay in step
    ''' with createShape, which builds the same structure for shapes dropped in the browser.
    ''' </summary>
    Private Function RenderShapeHtml(ByVal objShape As LayoutShape) As String

        Dim sb As New Text.StringBuilder(1000)
        ' Border style shared by the main image and the overlay. VB's <> treats Nothing like an
        ' empty string, so a shape with no BorderColor gets no border. BorderColor red with
        ' BorderWidth 2 gives border:2px solid red;.
        Dim borderStyle As String = String.Empty

        If objShape.BorderColor <> "" Then
            borderStyle = "border:" & objShape.BorderWidth.ToString & "px solid " & objShape.BorderColor & ";"
        End If

        ' z-index 1100 keeps shape images above connection icons (1000) and all labels (100). PosX
        ' and PosY are written as given, without a unit. The mousedown handler engage records the
        ' pressed element as selectedObj, which the drop handler needs before it will move a
        ' shape.
        sb.AppendFormat("<div id=""sDiv{0}"" style=""z-index:1100;display:block;left:{1};top:{2};position:absolute"" onmousedown=""engage(event)"">{3}", Utility.ConvToHTML(objShape.ID, True, False), objShape.PosX, objShape.PosY, vbCrLf)
        ' The shapeType attribute and both handlers carry the shape's Type; the handlers pass ID
        ' and Type to layoutControl_OnRightClick and layoutControl_OnDblClick. Every value goes
        ' through Utility.ConvToHTML before being placed in an attribute. The tag is left open so
        ' the custom attributes can follow.
        sb.AppendFormat("<img width=""32"" height=""32"" style=""{0}"" id=""sImg{1}"" src=""{2}"" shapeType=""{3}"" onmousedown=""layoutControl_OnRightClick('{1}', '{3}')"" ondblclick=""layoutControl_OnDblClick('{1}','{3}' )"" ", borderStyle, Utility.ConvToHTML(objShape.ID, True, False), Utility.ConvToHTML(objShape.Img, True, False), Utility.ConvToHTML(objShape.Type, True, False))
        ' Each customAttribute entry becomes one extra name="value" attribute on the image tag, in
        ' the order the dictionary's enumerator yields them.
        Dim idxEnum As System.Collections.IDictionaryEnumerator = objShape.customAttribute.GetEnumerator
        While idxEnum.MoveNext
            sb.AppendFormat(" {0}=""{1}"" ", Utility.ConvToHTML(CType(idxEnum.Key, String), True, False), Utility.ConvToHTML(CType(idxEnum.Value, String), True, False))
        End While
        sb.AppendFormat(" />{0}", vbCrLf)
        sb.AppendFormat("</div>{0}", vbCrLf)
        ' The label sits 35 pixels below the shape, the same offset createShape and the drop
        ' handler use; with PosY 120 the label top is 155. CInt requires PosY to be numeric,
        ' otherwise rendering throws. Here {0} is the line break and the ID is {1}, unlike in the
        ' first div.
        sb.AppendFormat("<div id=""sDivLbl{1}"" style=""z-index:100;display:block;left:{2};top:{3};position:absolute""> {0}", vbCrLf, Utility.ConvToHTML(objShape.ID, True, False), objShape.PosX, (CInt(objShape.PosY) + 35).ToString)
        sb.AppendFormat("<div id=""sText{1}"">{2}</div>{0}", vbCrLf, Utility.ConvToHTML(objShape.ID, True, False), Utility.ConvToHTML(objShape.Name, True, False))
        sb.AppendFormat("</div>{0}", vbCrLf)

        ' Only Nothing suppresses the overlay; an empty string still emits it. The overlay div
        ' uses the same left and top as the shape div, so its image is drawn over the shape. It
        ' reuses the border and has a mousedown handler but no double-click handler.
        If Not objShape.OverLayImg Is Nothing Then
            sb.AppendFormat("<div id=""sDiv{1}_ol"" style=""z-index:1100;display:block;left:{2};top:{3};position:absolute"" onmousedown=""engage(event)""> {0}", vbCrLf, Utility.ConvToHTML(objShape.ID, True, False), objShape.PosX, objShape.PosY)
            sb.AppendFormat("<img style=""{1}"" id=""sImg{2}_ol"" src=""{3}"" shapeType=""{4}"" onmousedown=""layoutControl_OnRightClick('{2}','{4}')"" />{0}", vbCrLf, borderStyle, Utility.ConvToHTML(objShape.ID, True, False), Utility.ConvToHTML(objShape.OverLayImg, True, False), Utility.ConvToHTML(objShape.Type, True, False))
            sb.AppendFormat("</div>{0}", vbCrLf)
        End If

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Produces the output for one connection: first the line or loop (VML markup, or a
    ''' script-built DIV when ShowInSM is False), then a script that creates the icon div c+ID with
    ''' image cImg+ID and the label div cLbl+ID inside vec_canvas. Positions are computed here from
    ''' the endpoint shapes, so FromID and ToID must both already be keys in shapeCollection. A
    ''' missing key makes the lookup return Nothing, and the PosX access then throws.
    ''' </summary>
    Private Function RenderConnectionHtml(ByVal objConnection As LayoutConnection) As String


        Dim sb As New Text.StringBuilder(2000)

        ' This may be expensive, but cheaper than going to the objects every time, retrieving the PosX, PosY values.
        ' The net effect is that we have to setup some variables and do a mass of calculations to get the connection
        ' v:line from/to attribute set correctly.
        Dim objFromShape As LayoutShape = CType(shapeCollection.Item(objConnection.FromID), LayoutShape)
        Dim objToShape As LayoutShape = CType(shapeCollection.Item(objConnection.ToID), LayoutShape)

        ' Integer anchor points. CInt rounds to the nearest whole number, with halves going to the
        ' even neighbour, so PosX 100.5 plus 15 becomes 116.
        Dim fromShapePosTop, toShapePosTop, fromShapePosleft, toShapePosleft As Integer


        ' A connection from a shape to itself is drawn as a loop: a 75 by 75 unfilled oval whose
        ' corner is 8 pixels in from the shape's corner. A shape at (100, 200) gets an oval at
        ' left 108, top 208. The to-values are computed but the oval uses only the from-values.
        If objConnection.FromID = objConnection.ToID Then

            fromShapePosleft = CInt(CType(objFromShape.PosX, Double) + 8)
            fromShapePosTop = CInt(CType(objFromShape.PosY, Double) + 8)
            toShapePosleft = CInt(CType(objToShape.PosX, Double) + 8)
            toShapePosTop = CInt(CType(objToShape.PosY, Double) + 8)

            ' The oval is emitted in both ShowInSM modes and carries the id v+ID, which
            ' layoutControl_redrawAllLink later finds and checks for tagName oval. z-index 0 puts
            ' it beneath shapes, icons and labels.
            sb.AppendFormat("{0}<v:oval id=""v{1}"" style=""position:absolute; top:{2}; left: {3}; width:75; height:75; z-index:0"" strokecolor=""#C0C0C0"" strokeweight=""1px"" filled=""f""></v:oval>{0}", vbCrLf, Utility.ConvToJs(objConnection.ID, True, False), fromShapePosTop.ToString, fromShapePosleft.ToString)

        Else

            ' Distinct endpoints are joined at a point 15 pixels in from each shape's corner. From
            ' (100, 200) to (300, 400) gives from="115,215" and to="315,415".
            fromShapePosleft = CInt(CType(objFromShape.PosX, Double) + 15)
            fromShapePosTop = CInt(CType(objFromShape.PosY, Double) + 15)
            toShapePosleft = CInt(CType(objToShape.PosX, Double) + 15)
            toShapePosTop = CInt(CType(objToShape.PosY, Double) + 15)

            ' Only the VML mode writes the line as markup here; the other mode builds it in the
            ' script that follows.
            If ShowInSM Then
                sb.Append(vbCrLf + "<v:line id=""v" + Utility.ConvToJs(objConnection.ID, True, False) + """ from=""" + fromShapePosleft.ToString + "," + fromShapePosTop.ToString + """ to=""" + toShapePosleft.ToString + "," + toShapePosTop.ToString + """ strokecolor=""#C0C0C0"" strokeweight=""1px""/>" + vbCrLf)
            End If

        End If

        sb.AppendFormat("{0}<script language=""javascript"">{0}", vbCrLf)


        ' In the non-VML mode the line is a DIV with id v+ID, painted by drawLink. The coordinates
        ' are emitted as script variables, and the same block later appends f to vec_canvas before
        ' the icon and the label.
        If Not ShowInSM Then
            sb.AppendFormat("     var f = document.createElement(""DIV"");{0}", vbCrLf)
            sb.AppendFormat("     f.setAttribute(""id"",""v" & Utility.ConvToJs(objConnection.ID, True, False) & """);{0}", vbCrLf)
            sb.AppendFormat("     f.style.position = ""absolute"";{0}", vbCrLf)

            sb.AppendFormat("     var fromShapePosTop = {1};{0}", vbCrLf, fromShapePosTop.ToString)
            sb.AppendFormat("     var toShapePosTop = {1};{0}", vbCrLf, toShapePosTop.ToString)
            sb.AppendFormat("     var fromShapeposLeft = {1};{0}", vbCrLf, fromShapePosleft.ToString)
            sb.AppendFormat("     var toShapeposLeft = {1};{0}", vbCrLf, toShapePosleft.ToString)
            ' drawLink names its parameters x1, x2, y1, y2 but passes them to drawLine in the same
            ' order. The call therefore amounts to drawLine(fromLeft, fromTop, toLeft, toTop).
            sb.AppendFormat("     drawLink(f, fromShapeposLeft, fromShapePosTop,toShapeposLeft, toShapePosTop);{0}", vbCrLf)
        End If

        sb.AppendFormat("var d=document.createElement(""DIV"");{0}", vbCrLf)
        sb.AppendFormat("d.style.display = ""block"";{0}", vbCrLf)
        ' For distinct endpoints the icon sits 80% of the way from the source shape to the target,
        ' using the raw positions without the 15-pixel offset: from X 100 to X 300 gives 100 + 200
        ' * 8 / 10 = 260. For a loop it is fromShapePosleft + 49, that is PosX + 57. IIf evaluates
        ' both expressions every time, so both must be computable even when only one is used. The
        ' Double result can carry decimals.
        sb.AppendFormat("d.style.left = {1}; {0}", vbCrLf, IIf(objConnection.FromID = objConnection.ToID, (fromShapePosleft + 49).ToString, ((CType(objFromShape.PosX, Double) + ((CType(objToShape.PosX, Double) - CType(objFromShape.PosX, Double)) * 8) / 10)).ToString))
        ' Same rule vertically: from Y 200 to Y 400 gives 360, and a loop at PosY 200 gives 208 +
        ' 49 = 257.
        sb.AppendFormat("d.style.top = {1}; {0}", vbCrLf, IIf(objConnection.FromID = objConnection.ToID, (fromShapePosTop + 49).ToString, ((CType(objFromShape.PosY, Double) + ((CType(objToShape.PosY, Double) - CType(objFromShape.PosY, Double)) * 8) / 10)).ToString))
        sb.AppendFormat("d.style.position = ""absolute"";{0}", vbCrLf)
        ' The c+ID id lets toogleShowConnection and toogleConnectedLink find the icon. It also
        ' tells layoutControl_redrawAllLink that this connection already has visuals, so it
        ' repositions them instead of creating a second set.
        sb.AppendFormat("d.setAttribute(""id"", ""c{1}"");{0}", vbCrLf, Utility.ConvToJs(objConnection.ID, True, False))
        ' engage makes the pressed icon element selectedObj. The drop handler moves only elements
        ' whose id starts with sImg, so connection icons cannot be dragged to a new place.
        sb.AppendFormat("d.onmousedown = function (event) {{engage(event)}};{0}", vbCrLf)
        sb.AppendFormat("d.style.zIndex = 1000;{0}", vbCrLf)

        ' img is assigned without var, so it is a page-level global reused by every connection
        ' block and by layoutControl_redrawAllLink. Each block uses it immediately after creating
        ' it.
        sb.AppendFormat("img=document.createElement(""IMG"");{0}", vbCrLf)
        sb.AppendFormat("var strImg = ""{1}"";{0}", vbCrLf, Utility.ConvToJs(objConnection.Img, True, False))
        sb.AppendFormat("img.setAttribute(""src"", strImg);{0}", vbCrLf)
        sb.AppendFormat("img.setAttribute(""id"", ""cImg{1}"");{0}", vbCrLf, Utility.ConvToJs(objConnection.ID, True, False))
        ' Every server-rendered connection icon reports shapeType Connection, while the click
        ' handlers below pass the connection's own Type.
        sb.AppendFormat("img.setAttribute(""shapeType"", ""Connection"");{0}", vbCrLf)

        ' 124101 smart Connection 
        Dim idxEnum As System.Collections.IDictionaryEnumerator = objConnection.customAttribute.GetEnumerator
        ' Each customAttribute entry becomes a setAttribute call on the icon image. Key and value
        ' pass through Utility.ConvToJs, like every other value placed inside these script
        ' strings.
        While idxEnum.MoveNext
            sb.AppendFormat("img.setAttribute(""{1}"", ""{2}"");{0}", vbCrLf, Utility.ConvToJs(CType(idxEnum.Key, String), True, False), Utility.ConvToJs(CType(idxEnum.Value, String), True, False))
        End While
        ' Doubled braces are literal braces for AppendFormat. Here the ID is {0}, the Type is {1}
        ' and the line break is {2}.
        sb.AppendFormat("img.onmousedown = function rcm() {{layoutControl_OnRightClick('{0}','{1}') }};{2}", Utility.ConvToJs(objConnection.ID, True, False), Utility.ConvToJs(objConnection.Type, True, False), vbCrLf)
        sb.AppendFormat("img.ondblclick = function dcm() {{layoutControl_OnDblClick('{0}', '{1}') }};{2}", Utility.ConvToJs(objConnection.ID, True, False), Utility.ConvToJs(objConnection.Type, True, False), vbCrLf)

        ' Same border rule as for shapes: nothing when BorderColor is empty or Nothing, otherwise,
        ' for example, 1px solid blue, applied to the icon image only.
        If objConnection.BorderColor <> "" Then
            sb.AppendFormat("img.style.border = ""{1}px solid {2}"";{0}", vbCrLf, objConnection.BorderWidth.ToString, Utility.ConvToJs(objConnection.BorderColor, True, False))
        End If

        sb.AppendFormat("d.appendChild(img);{0}", vbCrLf)
        ' For distinct endpoints the label div dLbl shares the icon's left and sits 25 pixels
        ' lower: from (100, 200) to (300, 400) gives the icon (260, 360) and the label (260, 385).
        ' For a loop the label goes to PosX + 59 and PosY + 84, so a loop on a shape at (100, 200)
        ' is labelled at (159, 284).
        sb.AppendFormat("var dLbl=document.createElement(""DIV"");{0}", vbCrLf)
        sb.AppendFormat("dLbl.style.display = ""block"";{0}", vbCrLf)
        sb.AppendFormat("dLbl.style.left = {1}; {0}", vbCrLf, IIf(objConnection.FromID = objConnection.ToID, (fromShapePosleft + 51).ToString, ((CType(objFromShape.PosX, Double) + ((CType(objToShape.PosX, Double) - CType(objFromShape.PosX, Double)) * 8) / 10)).ToString))
        sb.AppendFormat("dLbl.style.top = {1}; {0}", vbCrLf, IIf(objConnection.FromID = objConnection.ToID, (fromShapePosTop + 76).ToString, ((CType(objFromShape.PosY, Double) + 25 + ((CType(objToShape.PosY, Double) - CType(objFromShape.PosY, Double)) * 8) / 10)).ToString))
        sb.AppendFormat("dLbl.style.position = ""absolute"";{0}", vbCrLf)
        sb.AppendFormat("dLbl.setAttribute(""id"", ""cLbl{1}"");{0}", vbCrLf, Utility.ConvToJs(objConnection.ID, True, False))
        sb.AppendFormat("dLbl.style.zIndex = 100;{0}", vbCrLf)

        sb.AppendFormat("var b = document.createElement(""DIV"");{0}", vbCrLf)
        ' innerText shows the name as plain text. The id reuses the sText prefix of shape labels,
        ' so layoutControl_ChangeShapeText renames connections as well as shapes.
        sb.AppendFormat("b.innerText = ""{1}"";{0}", vbCrLf, Utility.ConvToJs(objConnection.Name, True, False))
        sb.AppendFormat("b.setAttribute(""id"", ""sText{1}"");{0}", vbCrLf, Utility.ConvToJs(objConnection.ID, True, False))
        sb.AppendFormat("dLbl.appendChild(b);{0}", vbCrLf)
        ' f exists only in the non-VML mode; in VML mode the line was already written as markup
        ' above.
        If Not ShowInSM Then
            sb.AppendFormat("document.getElementById(""vec_canvas"").appendChild(f);{0}", vbCrLf)
        End If
        ' vec_canvas must already be in the document when this inline script runs. Otherwise
        ' getElementById returns null and appendChild throws.
        sb.AppendFormat("document.getElementById(""vec_canvas"").appendChild(d);{0}", vbCrLf)
        sb.AppendFormat("document.getElementById(""vec_canvas"").appendChild(dLbl);{0}", vbCrLf)

        sb.AppendFormat("</script>{0}", vbCrLf)

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Builds the one shared client script: references to external files, a context-menu
    ''' suppressor, then one inline block. That block defines the global state (arrShape,
    ''' arrConnection, iShape, zoompect, selectedObj) and every function the rendered markup and the
    ''' RenderHTML scripts call. Editable and ShowInSM take effect at generation time, by leaving
    ''' out or swapping script text rather than by runtime checks. The script expects elements with
    ''' ids vec_canvas, divTmp, divTmp1, zoomSel, portrait, landscape, hidXMLLayout and divFilter on
    ''' the page.
    ''' </summary>
    Private Sub LoadJavaScript()

        Dim strTemp As New StringBuilder(30000)

        ' The key is per page type, so only the first LayoutPanel to reach PreRender registers the
        ' script, with its own property values baked in. Later panels on the same page reuse it
        ' unchanged.
        If Not Page.ClientScript.IsClientScriptBlockRegistered(Page.GetType, "Layout-Script") Then

            ' Each root-relative path is turned by Utility.GetRelativePathByRootPath into one
            ' usable from the current request.
            strTemp.AppendFormat("<script language=""javascript"" src=""{1}""></script>{0}", vbCrLf, Utility.GetRelativePathByRootPath(_oReq, "/JS/inJsuiFunctions.js"))
            strTemp.AppendFormat("<script language=""javascript"" src=""{1}""></script>{0}", vbCrLf, Utility.GetRelativePathByRootPath(_oReq, "/JS/inStringBuilder.js"))
            strTemp.AppendFormat("<script language=""javascript"" src=""{1}""></script>{0}", vbCrLf, Utility.GetRelativePathByRootPath(_oReq, "/JS/CPLayoutPanel.js"))
            ' wz_jsgraphics.js supplies jsGraphics. Only drawLink uses it, and drawLink is emitted
            ' only in this mode.
            If Not ShowInSM Then
                strTemp.AppendFormat("<script language=""javascript"" src=""{1}""></script>{0}", vbCrLf, Utility.GetRelativePathByRootPath(_oReq, "/JS/wz_jsgraphics.js"))
            End If
            ' Returning event.ctrlKey cancels the browser's own context menu unless Ctrl is held.
            strTemp.AppendFormat("<script for=""document"" event=""oncontextmenu"">{0}", vbCrLf)
            strTemp.AppendFormat("   return event.ctrlKey{0}", vbCrLf)
            strTemp.AppendFormat("</script>{0}", vbCrLf)
            strTemp.AppendFormat("<script language=""javascript"">{0}", vbCrLf)

            ' text holds the drag payload captured by enterDrag, which drop reads later.
            strTemp.AppendFormat("   var text;{0}", vbCrLf)
            ' arrShape and arrConnection serve as a list and a map at once: each record is stored
            ' under a numeric index and again under its ID. length counts only the numeric
            ' entries, so loops up to length see each record once.
            strTemp.AppendFormat("   var arrShape = new Array();{0}", vbCrLf)
            strTemp.AppendFormat("   var arrConnection = new Array();{0}", vbCrLf)
            ' iShape numbers the labels of new shapes; RenderHTML resets it to the server shape
            ' count.
            strTemp.AppendFormat("   var iShape = 0, iNumConnection = 0;{0}", vbCrLf)
            ' selectedObj is the element last pressed through engage. drop moves it only if it is
            ' a shape image.
            strTemp.AppendFormat("   var curShapeID, selectedObj;{0}", vbCrLf)
            ' Zoom in percent. drop multiplies by 100 / zoompect to turn screen offsets into
            ' unzoomed canvas coordinates, so stored positions mean the same at every zoom.
            strTemp.AppendFormat("   var zoompect = 100;{0}", vbCrLf)
            ' changeZoom applies the value chosen in zoomSel. The portrait and landscape boxes are
            ' sized by 100 / zoompect from base sizes of 760 x 625 and 543 x 850 (height x width);
            ' at 50% the portrait box becomes 1520 x 1250 px. vec_canvas then gets the CSS zoom
            ' and, together with divTmp, is resized to divTmp1's scroll size.
            strTemp.AppendFormat("function changeZoom(){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   zoompect = document.getElementById(""zoomSel"").options[document.getElementById(""zoomSel"").selectedIndex].value{0}", vbCrLf)
            strTemp.AppendFormat("   document.getElementById(""portrait"").style.height = parseInt(760 * (100 / zoompect), 10) + ""px"";{0}", vbCrLf)
            strTemp.AppendFormat("   document.getElementById(""portrait"").style.width = parseInt(625 * (100 / zoompect), 10) + ""px"";{0}", vbCrLf)
            strTemp.AppendFormat("   document.getElementById(""landscape"").style.height = parseInt(543 * (100 / zoompect), 10) + ""px"";{0}", vbCrLf)
            strTemp.AppendFormat("   document.getElementById(""landscape"").style.width = parseInt(850 * (100 / zoompect), 10) + ""px"";{0}", vbCrLf)
            strTemp.AppendFormat("   document.getElementById(""vec_canvas"").style.zoom = zoompect + ""%"";{0}", vbCrLf)

            strTemp.AppendFormat("   document.getElementById(""divTmp"").style.pixelWidth = document.getElementById(""divTmp1"").scrollWidth;{0}", vbCrLf)
            strTemp.AppendFormat("   document.getElementById(""divTmp"").style.pixelHeight = document.getElementById(""divTmp1"").scrollHeight;{0}", vbCrLf)

            strTemp.AppendFormat("   document.getElementById(""vec_canvas"").style.pixelWidth = document.getElementById(""divTmp1"").scrollWidth;{0}", vbCrLf)
            strTemp.AppendFormat("   document.getElementById(""vec_canvas"").style.pixelHeight = document.getElementById(""divTmp1"").scrollHeight;{0}", vbCrLf)

            strTemp.AppendFormat("}} {0}", vbCrLf)
            ' zoom adds 10 points with no upper limit and resizes the boxes as changeZoom does.
            ' Going from 100 to 110 makes the portrait height parseInt(760 * 100 / 110) = 690 px.
            ' It does not resize divTmp or vec_canvas.
            strTemp.AppendFormat("function zoom(){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   zoompect = zoompect + 10;{0}", vbCrLf)
            strTemp.AppendFormat("   document.getElementById(""portrait"").style.height = parseInt(760 * (100 / zoompect), 10) + ""px"";{0}", vbCrLf)
            strTemp.AppendFormat("   document.getElementById(""portrait"").style.width = parseInt(625 * (100 / zoompect), 10) + ""px"";{0}", vbCrLf)
            strTemp.AppendFormat("   document.getElementById(""landscape"").style.height = parseInt(543 * (100 / zoompect), 10) + ""px"";{0}", vbCrLf)
            strTemp.AppendFormat("   document.getElementById(""landscape"").style.width = parseInt(850 * (100 / zoompect), 10) + ""px"";{0}", vbCrLf)
            strTemp.AppendFormat("   document.getElementById(""vec_canvas"").style.zoom = zoompect + ""%"";{0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)
            ' zoomout lowers the zoom by 10 only while the result stays above 0, so the smallest
            ' zoom is 10%. Sizes here are not truncated by parseInt; at 30% the portrait height
            ' becomes about 2533.33px.
            strTemp.AppendFormat("function zoomout(){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   if ((zoompect - 10) > 0) {0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("       zoompect = zoompect - 10;{0}", vbCrLf)
            strTemp.AppendFormat("       document.getElementById(""portrait"").style.height = (760 * (100 / zoompect)) + ""px"";{0}", vbCrLf)
            strTemp.AppendFormat("       document.getElementById(""portrait"").style.width = (625 * (100 / zoompect)) + ""px"";{0}", vbCrLf)
            strTemp.AppendFormat("       document.getElementById(""landscape"").style.height = (543 * (100 / zoompect)) + ""px"";{0}", vbCrLf)
            strTemp.AppendFormat("       document.getElementById(""landscape"").style.width = (850 * (100 / zoompect)) + ""px"";{0}", vbCrLf)
            strTemp.AppendFormat("       document.getElementById(""vec_canvas"").style.zoom = zoompect + ""%"";{0}", vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)

            ' ShowHideGrid treats an empty or none background as grid off and turns the grid on
            ' through ChangeGridImage(true); otherwise it sets the background to none.
            strTemp.AppendFormat("function ShowHideGrid(){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   if (document.getElementById(""vec_canvas"").style.backgroundImage == ""none"" || document.getElementById(""vec_canvas"").style.backgroundImage == """"){0}", vbCrLf)
            strTemp.AppendFormat("       ChangeGridImage(true);{0}", vbCrLf)
            strTemp.AppendFormat("   else{0}", vbCrLf)
            strTemp.AppendFormat("       document.getElementById(""vec_canvas"").style.backgroundImage = ""none"";{0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)

            ' ChangeGridImage only ever switches the grid on; a false or missing argument does
            ' nothing. The image path is resolved on the server and written into the script.
            strTemp.AppendFormat("function ChangeGridImage(bShowGrid){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   if ((bShowGrid != null) && (bShowGrid)){0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("       document.getElementById(""vec_canvas"").style.backgroundImage = ""url('{0}')"";{1}", Utility.GetRelativePathByRootPath(_oReq, "/images/grid_pixel.gif"), vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)

            ' The drag functions use the window.event drag model. With Editable on, startDrag puts
            ' the dragged element's shape property into the drag data as text, endDrag clears it,
            ' and enterDrag copies it into text.
            strTemp.AppendFormat("function startDrag(){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            If Editable Then
                strTemp.AppendFormat("       var dragData = window.event.dataTransfer;{0}", vbCrLf)
                strTemp.AppendFormat("       dragData.setData(""Text"", window.event.srcElement.shape);{0}", vbCrLf)
                strTemp.AppendFormat("       dragData.effectAllowed = ""linkMove"";{0}", vbCrLf)
                strTemp.AppendFormat("       dragData.dropEffect = ""move"";{0}", vbCrLf)
            End If
            strTemp.AppendFormat("}} {0}", vbCrLf)

            strTemp.AppendFormat("function endDrag(){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            If Editable Then
                strTemp.AppendFormat("       window.event.dataTransfer.clearData();{0}", vbCrLf)
            End If
            strTemp.AppendFormat("}} {0}", vbCrLf)

            strTemp.AppendFormat("function enterDrag(){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            If Editable Then
                strTemp.AppendFormat("       text = window.event.dataTransfer.getData(""text"");{0}", vbCrLf)
            End If
            strTemp.AppendFormat("}} {0}", vbCrLf)

            strTemp.AppendFormat("function overDrag(){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            If Editable Then
                ' Cancelling the default dragover action is what lets the element accept a drop.
                ' With Editable off it is not cancelled, so no drop occurs there.
                strTemp.AppendFormat("       window.event.returnValue = false;{0}", vbCrLf)
            End If
            strTemp.AppendFormat("}} {0}", vbCrLf)

            ' These globals keep the last dropped item's image, subtype and dialog URL between
            ' calls. AddConnection falls back to curShapeImage and shapeSubType when given an
            ' empty image or subtype. strGUID holds the id generated for the last creation drop.
            strTemp.AppendFormat("var curShapeImage = """";{0}", vbCrLf)
            strTemp.AppendFormat("var shapeSubType = """";{0}", vbCrLf)
            strTemp.AppendFormat("var curDialogURL = """";{0}", vbCrLf)
            strTemp.AppendFormat("var strGUID = """";{0}", vbCrLf)
            ' drop handles two cases. A payload starting with < creates a new item; anything else
            ' moves the shape image last pressed. Either way it then repositions all connection
            ' visuals and rewrites hidXMLLayout. shapeType is assigned without var, so it is a
            ' global.
            strTemp.AppendFormat("function drop(){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("  shapeType = """";{0}", vbCrLf)
            strTemp.AppendFormat("  shapeSubType = """";{0}", vbCrLf)
            strTemp.AppendFormat("  curDialogURL = """";{0}", vbCrLf)
            strTemp.AppendFormat("  var dialogURL = """";{0}", vbCrLf)
            If Editable Then
                strTemp.AppendFormat("  var dragData = window.event.dataTransfer;{0}", vbCrLf)
                strTemp.AppendFormat("  curShapeID = iShape;{0}", vbCrLf)
                ' _CPLayoutPanel_fGetXY gives the page position of divTmp1 as x and y. The mouse
                ' offset from that point plus the scroll offset, scaled by 100 / zoompect, is the
                ' position in unzoomed canvas units. With clientX 300, oP.x 100, scrollLeft 50 and
                ' zoom 50: (200 * 2) + (50 * 2) = 500.
                strTemp.AppendFormat("  var oP = _CPLayoutPanel_fGetXY(document.getElementById(""divTmp1""));{0}", vbCrLf)
                strTemp.AppendFormat("  var orgXPos = parseInt( ( (event.clientX - oP.x) * ( 100 / zoompect ) ) + document.getElementById(""divTmp1"").scrollLeft* (100 / zoompect), 10 );{0}", vbCrLf)
                strTemp.AppendFormat("  var orgYPos = parseInt( ( (event.clientY - oP.y) * ( 100 / zoompect ) ) + document.getElementById(""divTmp1"").scrollTop* (100 / zoompect), 10 );{0}", vbCrLf)

                ' Drops left of or above the canvas origin are clamped to 0, so no stored position
                ' is negative.
                strTemp.AppendFormat("  if (orgXPos < 0) orgXPos=0;{0}", vbCrLf)
                strTemp.AppendFormat("  if (orgYPos < 0) orgYPos=0;{0}", vbCrLf)


                ' dropXPos and dropYPos are the same point back in zoomed units; 500 at 50% gives
                ' 250. The move branch multiplies them by 100 / zoompect again, which returns the
                ' unzoomed value up to parseInt truncation.
                strTemp.AppendFormat("  var dropXPos = parseInt(orgXPos * (zoompect / 100), 10);{0}", vbCrLf)
                strTemp.AppendFormat("  var dropYPos = parseInt(orgYPos * (zoompect / 100), 10);{0}", vbCrLf)

                ' The guard turns a null payload into an empty string so that substring works.
                ' Only payloads beginning with < take the creation branch.
                strTemp.AppendFormat("  if (dragData.getData(""Text"", window.event.srcElement.id) != null && ((text == null) ? """" : text).substring(0,1) == ""<"" ){0}", vbCrLf)
                strTemp.AppendFormat("  {{ {0}", vbCrLf)
                strTemp.AppendFormat(" if (window.console) console.log(""A"");{0}", vbCrLf)

                ' XMLDOM parses the payload. type, subType, shapeImage and dialogURL are read from
                ' the first element of each name. An absent one keeps the empty value set at the
                ' top of drop, except curShapeImage, which drop does not reset and so keeps its
                ' previous value.
                strTemp.AppendFormat("      var xmlDoc = XMLDOM(text, false);{0}", vbCrLf)
                strTemp.AppendFormat("      var element = xmlDoc.getElementsByTagName(""type"");{0}", vbCrLf)
                strTemp.AppendFormat("      if (element[0] != null) shapeType = element[0].firstChild.nodeValue;{0}", vbCrLf)
                strTemp.AppendFormat("      element = xmlDoc.getElementsByTagName(""subType"");{0}", vbCrLf)
                strTemp.AppendFormat("      if (element[0] != null) shapeSubType = element[0].firstChild.nodeValue;{0}", vbCrLf)
                strTemp.AppendFormat("      element = xmlDoc.getElementsByTagName(""shapeImage"");{0}", vbCrLf)
                strTemp.AppendFormat("      if (element[0] != null) curShapeImage = element[0].firstChild.nodeValue;{0}", vbCrLf)
                strTemp.AppendFormat("      var element = xmlDoc.getElementsByTagName(""dialogURL"");{0}", vbCrLf)
                strTemp.AppendFormat("      if (element[0] != null) dialogURL = element[0].text;{0}", vbCrLf)
                strTemp.AppendFormat("      curDialogURL = dialogURL;{0}", vbCrLf)
                ' A new id comes from layoutControl_getNewShapeID on every creation drop,
                ' including Link drops, for which no shape is made here.
                strTemp.AppendFormat("      strGUID = layoutControl_getNewShapeID();{0}", vbCrLf)
                ' Every type except Link becomes a shape at the unzoomed drop point, labelled
                ' UntitledText plus iShape. Its record goes into arrShape twice, under the next
                ' index and under the new id, with top before left as workflowObj expects. Link
                ' drops reach only layoutControl_OnDrop, which receives the type, subtype and id
                ' in both cases.
                strTemp.AppendFormat("      if (shapeType != ""Link""){0}", vbCrLf)
                strTemp.AppendFormat("      {{ {0}", vbCrLf)
                strTemp.AppendFormat("          window.event.returnValue = false;{0}", vbCrLf)
                ' createShape appends the label div itself and returns the shape div, which is
                ' appended on the next line.
                strTemp.AppendFormat("          var objShape = createShape(orgXPos, orgYPos, strGUID, curShapeImage, """ + UntitledText + """ + iShape, shapeSubType, dialogURL);{0}", vbCrLf)
                strTemp.AppendFormat("          document.getElementById(""vec_canvas"").appendChild(objShape);{0}", vbCrLf)
                strTemp.AppendFormat("          var numElement = arrShape.length;{0}", vbCrLf)
                strTemp.AppendFormat("          arrShape[numElement] = new workflowObj(strGUID, shapeSubType, orgYPos, orgXPos, dialogURL);{0}", vbCrLf)
                strTemp.AppendFormat("          arrShape[strGUID] = arrShape[numElement];{0}", vbCrLf)
                ' Clearing selectedObj stops a later plain drop from moving whatever element was
                ' pressed before this creation.
                strTemp.AppendFormat("          selectedObj = null;{0}", vbCrLf)
                strTemp.AppendFormat("          iShape++;{0}", vbCrLf)
                strTemp.AppendFormat("      }} {0}", vbCrLf)
                strTemp.AppendFormat("      layoutControl_OnDrop(shapeType, shapeSubType, strGUID);{0}", vbCrLf)
                strTemp.AppendFormat("  }} {0}", vbCrLf)
                strTemp.AppendFormat("  else{0}", vbCrLf)
                strTemp.AppendFormat("  {{ {0}", vbCrLf)
                strTemp.AppendFormat(" if (window.console) console.log('B');{0}", vbCrLf)
                ' The move branch needs selectedObj from an earlier mousedown and acts only on IMG
                ' elements whose id starts with sImg. The characters after that prefix are the
                ' shape ID; sImgabc gives abc.
                strTemp.AppendFormat("      if (selectedObj != null){0}", vbCrLf)
                strTemp.AppendFormat("      {{ {0}", vbCrLf)
                strTemp.AppendFormat(" if (window.console) console.log('C');{0}", vbCrLf)
                strTemp.AppendFormat("          if (selectedObj.tagName == ""IMG"" && selectedObj.id.substring(0, 4) == ""sImg"" ){0}", vbCrLf)
                strTemp.AppendFormat("          {{ // only images that are not ""link"" {0}", vbCrLf)
                strTemp.AppendFormat(" if (window.console) console.log('D');{0}", vbCrLf)
                strTemp.AppendFormat("              var strID = selectedObj.id.substring(4, selectedObj.id.length);{0}", vbCrLf)
                strTemp.AppendFormat("              var curDiv =  document.getElementById(""sDiv"" + strID);{0}", vbCrLf)
                ' The shape div and its label are set back to unzoomed coordinates, the label 35
                ' pixels lower as in RenderShapeHtml. The same values go into the arrShape record,
                ' so getLayoutXML serializes the new position. selectedObj is then cleared, so
                ' every move needs a fresh mousedown, and layoutControl_OnMove receives the ID.
                strTemp.AppendFormat("              curDiv.style.left = parseInt(dropXPos * (100 / zoompect), 10);{0}", vbCrLf)
                strTemp.AppendFormat("              curDiv.style.top = parseInt(dropYPos * (100 / zoompect), 10);{0}", vbCrLf)
                strTemp.AppendFormat("              var curLbl =  document.getElementById(""sDivLbl"" + strID);{0}", vbCrLf)
                strTemp.AppendFormat("              curLbl.style.left = (dropXPos  * (100 / zoompect)) ;{0}", vbCrLf)
                strTemp.AppendFormat("              curLbl.style.top = (dropYPos  * (100 / zoompect)) + 35;{0}", vbCrLf)
                strTemp.AppendFormat("              arrShape[strID].posLeft = parseInt(dropXPos * (100 / zoompect), 10);{0}", vbCrLf)
                strTemp.AppendFormat("              arrShape[strID].posTop = parseInt(dropYPos * (100 / zoompect), 10);{0}", vbCrLf)
                strTemp.AppendFormat("              selectedObj = null;{0}", vbCrLf)
                strTemp.AppendFormat("              layoutControl_OnMove(strID);{0}", vbCrLf)
                strTemp.AppendFormat("          }} {0}", vbCrLf)
                strTemp.AppendFormat("      }} {0}", vbCrLf)
                strTemp.AppendFormat("  }} {0}", vbCrLf)
                ' Runs after both branches, so lines, loops, icons and labels follow moved shapes,
                ' and connections added on the client through AddConnection get their visuals
                ' created.
                strTemp.AppendFormat("  layoutControl_redrawAllLink();{0}", vbCrLf)
            End If
            ' Runs even when Editable is False, so hidXMLLayout always holds the current
            ' serialization of the arrays for GetXML after a postback.
            strTemp.AppendFormat("   document.getElementById(""hidXMLLayout"").value = getLayoutXML();{0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)

            '------------------------------------------------
            'feature 116505
            'change shape text after created
            '-------------------------------------------------
            strTemp.AppendFormat("function layoutControl_ChangeShapeText(shapeID, strText){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            ' Sets the label as plain text. It touches only the page elements, not arrShape, and
            ' getLayoutXML writes no names in any case.
            strTemp.AppendFormat("   document.getElementById(""sText"" + shapeID).innerText = strText;{0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)
            '------------------------------------------------

            '------------------------------------------------
            ' 117632 change shape image after created
            '-------------------------------------------------
            strTemp.AppendFormat("function layoutControl_ChangeShapeImage(shapeID, strImage){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            ' Tries the connection image id and then the shape image id, so one function serves
            ' both; an id that matches neither is ignored.
            strTemp.AppendFormat("   if (document.getElementById(""cImg"" + shapeID) != null) document.getElementById(""cImg"" + shapeID).src = strImage;{0}", vbCrLf)
            strTemp.AppendFormat("   if (document.getElementById(""sImg"" + shapeID) != null) document.getElementById(""sImg"" + shapeID).src = strImage;{0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)
            '------------------------------------------------

            strTemp.AppendFormat("function setSelectedElem(evt){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   var target = (evt.target) ? evt.target : evt.srcElement;{0}", vbCrLf)
            strTemp.AppendFormat("   var divID =  target.id;{0}", vbCrLf)
            strTemp.AppendFormat("   if (divID) {0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("       selectedObj = document.getElementById(divID); {0}", vbCrLf)
            strTemp.AppendFormat("       return;{0}", vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)

            ' When no argument is passed, engage falls back to the global event object.
            strTemp.AppendFormat("function engage(evt){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   setSelectedElem(((evt == null) ? event : evt));{0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)

            ' Serializes the live records. Walking indices 0 to length - 1 visits each record once
            ' despite the ID aliases, and records flagged deleted are left out. A single shape
            ' gives <layout><shapes><shape id="a" type="t" posX="10" posY="20"
            ' /></shapes><connections></connections></layout>.
            strTemp.AppendFormat("function getLayoutXML(){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   var currObj, ctr, strXML;{0}", vbCrLf)
            strTemp.AppendFormat("   var sb = new StringBuilder();{0}", vbCrLf)
            strTemp.AppendFormat("   sb.append(""<layout>"");{0}", vbCrLf)
            strTemp.AppendFormat("   sb.append(""<shapes>"");{0}", vbCrLf)
            strTemp.AppendFormat("   for (ctr = 0; ctr < arrShape.length; ctr++){0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("       currObj = arrShape[ctr];{0}", vbCrLf)
            strTemp.AppendFormat("       if (currObj.deleted == false){0}", vbCrLf)
            strTemp.AppendFormat("       {{ {0}", vbCrLf)
            strTemp.AppendFormat("           sb.append(""<shape id=\"""" + currObj.ID + ""\"" type=\"""" + currObj.strType + ""\"" posX=\"""" + currObj.posLeft + ""\"" posY=\"""" + currObj.posTop + ""\"" />"");{0}", vbCrLf)
            strTemp.AppendFormat("       }} {0}", vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("   sb.append(""</shapes>"");{0}", vbCrLf)
            strTemp.AppendFormat("   sb.append(""<connections>"");{0}", vbCrLf)
            strTemp.AppendFormat("   for (ctr = 0; ctr < arrConnection.length; ctr++){0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("       currObj = arrConnection[ctr];{0}", vbCrLf)
            strTemp.AppendFormat("       if (currObj.deleted == false){0}", vbCrLf)
            strTemp.AppendFormat("       {{ {0}", vbCrLf)
            strTemp.AppendFormat("           sb.append(""<connection id=\"""" + currObj.ID + ""\"" fromID=\"""" + currObj.FromID + ""\"" toID=\"""" + currObj.ToID + ""\"" type=\"""" + currObj.ConnType + ""\""  />"");{0}", vbCrLf)
            strTemp.AppendFormat("       }} {0}", vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("   sb.append(""</connections>"");{0}", vbCrLf)
            strTemp.AppendFormat("   sb.append(""</layout>"");{0}", vbCrLf)
            strTemp.AppendFormat("   strXML = sb.toString();{0}", vbCrLf)
            strTemp.AppendFormat("   sb = null;{0}", vbCrLf)
            strTemp.AppendFormat("   return strXML;{0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)

            ' Client-side shape record: ID, type, posTop and posLeft (top comes before left in the
            ' arguments), show for the filter, and deleted for removal. Records are never spliced
            ' out of the arrays, only flagged. The tab inside this.posTop is just whitespace in
            ' the emitted script.
            strTemp.AppendFormat("function workflowObj(strID, strType, strTop, strLeft, strDialogURL){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   this.ID = strID;{0}", vbCrLf)
            strTemp.AppendFormat("   this.strType = strType;{0}", vbCrLf)
            strTemp.AppendFormat("   this.posTop" & vbTab & " = strTop;{0}", vbCrLf)
            strTemp.AppendFormat("   this.posLeft = strLeft;{0}", vbCrLf)
            strTemp.AppendFormat("   this.show = true;{0}", vbCrLf)
            strTemp.AppendFormat("   this.deleted = false;{0}", vbCrLf)
            strTemp.AppendFormat("   this.dialogURL = strDialogURL;{0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)

            ' Both lookups go through the ID alias and return an empty string for an unknown ID.
            strTemp.AppendFormat("function getShapeDialogURL(ID){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   return (arrShape[ID] != null) ? arrShape[ID].dialogURL : """";{0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)
            strTemp.AppendFormat("function getConnectionDialogURL(ID){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   return (arrConnection[ID] != null) ? arrConnection[ID].dialogURL : """";{0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)

            ' toggleShape assumes the ID exists and only sets show; layoutControl_redrawShapes and
            ' toogleConnectedLink act on that flag.
            strTemp.AppendFormat("function toggleShape(strID, strShow){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   arrShape[strID].show = strShow;{0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)
            ' Removal is a soft delete. The record keeps its place, so indices stay stable, and
            ' getLayoutXML, the filter list and the redraw functions skip it. Unknown IDs are
            ' ignored. The page elements are left as they are here.
            strTemp.AppendFormat("function layoutControl_removeShape(ID){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   if (arrShape[ID] == null) return;{0}", vbCrLf)
            strTemp.AppendFormat("   arrShape[ID].deleted = true;{0}", vbCrLf)
            strTemp.AppendFormat("   arrShape[ID].show = false;{0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)
            strTemp.AppendFormat("function layoutControl_removeConnection(ID){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   if (arrConnection[ID] == null) return;{0}", vbCrLf)
            strTemp.AppendFormat("   arrConnection[ID].deleted = true;{0}", vbCrLf)
            strTemp.AppendFormat("   arrConnection[ID].show = false;{0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)
            ' Client-side connection record, created only through AddConnection, with the same
            ' show and deleted flags as workflowObj.
            strTemp.AppendFormat("function workflowConn(ID, FromID, ToID, ConnName, ConnImage, ConnType, strDialogURL){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   this.ID = ID;{0}", vbCrLf)
            strTemp.AppendFormat("   this.FromID = FromID;{0}", vbCrLf)
            strTemp.AppendFormat("   this.ToID = ToID;{0}", vbCrLf)
            strTemp.AppendFormat("   this.ConnName = ConnName;{0}", vbCrLf)
            strTemp.AppendFormat("   this.ConnImage = ConnImage;{0}", vbCrLf)
            strTemp.AppendFormat("   this.ConnType = ConnType;{0}", vbCrLf)
            strTemp.AppendFormat("   this.dialogURL = strDialogURL;{0}", vbCrLf)
            strTemp.AppendFormat("   this.show = true;{0}", vbCrLf)
            strTemp.AppendFormat("   this.deleted = false;{0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)

            strTemp.AppendFormat("function toggleConnection(strID, strShow){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   arrConnection[strID].show = strShow;{0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)
            ' Appends a record, aliases it by ID and refreshes hidXMLLayout. It creates no page
            ' elements; layoutControl_redrawAllLink does that later. If either strImg or
            ' strSubType is empty, the record takes both image and subtype from curShapeImage and
            ' shapeSubType instead. Calling it twice with one ID adds two indexed records, both
            ' serialized, while the alias points to the second.
            strTemp.AppendFormat("function AddConnection(ID, FromID, ToID, strName, strImg, strSubType, strDialogURL){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   var numElement = arrConnection.length;{0}", vbCrLf)
            strTemp.AppendFormat("   if (strImg != """" && strSubType != """"){0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("       arrConnection[numElement] = new workflowConn(ID, FromID, ToID, strName, strImg, strSubType, strDialogURL);{0}", vbCrLf)
            strTemp.AppendFormat("       arrConnection[ID] = arrConnection[numElement];{0}", vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("   else{0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("       arrConnection[numElement] = new workflowConn(ID, FromID, ToID, strName, curShapeImage, shapeSubType, strDialogURL);{0}", vbCrLf)
            strTemp.AppendFormat("       arrConnection[ID] = arrConnection[numElement];{0}", vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("   document.getElementById(""hidXMLLayout"").value = getLayoutXML();{0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)

            ' Compares two records by the HTML of their sText labels as plain strings, so the
            ' order is by character code and case-sensitive: B sorts before a.
            strTemp.AppendFormat("function Sortfn(a, b){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   if ((document.getElementById(""sText"" + a.ID).innerHTML)<(document.getElementById(""sText"" + b.ID).innerHTML)) return -1;{0}", vbCrLf)
            strTemp.AppendFormat("   if ((document.getElementById(""sText"" + a.ID).innerHTML)>(document.getElementById(""sText"" + b.ID).innerHTML)) return 1;{0}", vbCrLf)
            strTemp.AppendFormat("   return 0;}}{0}", vbCrLf)

            ' Hides the filter panel and toggles the print-area panel. Either panel may be
            ' missing, hence the null checks.
            strTemp.AppendFormat("function togglePrintAreaDiv(){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   if (document.getElementById(""divFilter"") != null){0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("      document.getElementById(""divFilter"").style.visibility = ""hidden"";{0}", vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("   if (document.getElementById(""divPrintArea"") != null){0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("      if (document.getElementById(""divPrintArea"").style.visibility == ""visible""){0}", vbCrLf)
            strTemp.AppendFormat("      {{ {0}", vbCrLf)
            strTemp.AppendFormat("          document.getElementById(""divPrintArea"").style.visibility = ""hidden"";{0}", vbCrLf)
            strTemp.AppendFormat("      }} {0}", vbCrLf)
            strTemp.AppendFormat("      else{0}", vbCrLf)
            strTemp.AppendFormat("      {{ {0}", vbCrLf)
            strTemp.AppendFormat("          document.getElementById(""divPrintArea"").style.visibility = ""visible"";{0}", vbCrLf)
            strTemp.AppendFormat("      }} {0}", vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)

            ' Reads the checked radio in the printArea group. p shows the portrait box, l shows
            ' the landscape box, and n, any other value or no selection hides both. Sizes are
            ' recomputed from the current zoom, for example 760 * 2 at 50%. It finishes with
            ' togglePrintAreaDiv, which hides the panel if it is visible.
            strTemp.AppendFormat("function selectPrintArea(){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   var strArea;{0}", vbCrLf)
            strTemp.AppendFormat("   var objRadioGroup = document.getElementsByName(""printArea"");{0}", vbCrLf)
            strTemp.AppendFormat("   for (var ictr = 0; ictr < objRadioGroup.length; ictr++){0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("       if(objRadioGroup[ictr].checked == true){0}", vbCrLf)
            strTemp.AppendFormat("       {{ {0}", vbCrLf)
            strTemp.AppendFormat("           strArea = objRadioGroup[ictr].value;{0}", vbCrLf)
            strTemp.AppendFormat("       }} {0}", vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("   switch(strArea){0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("       case ""p"":{0}", vbCrLf)
            strTemp.AppendFormat("           document.getElementById(""portrait"").height = (760 * (100 / zoompect)) + ""px"";{0}", vbCrLf)
            strTemp.AppendFormat("           document.getElementById(""portrait"").width = (625 * (100 / zoompect)) + ""px"";{0}", vbCrLf)
            strTemp.AppendFormat("           document.getElementById(""portrait"").style.visibility = ""visible"";{0}", vbCrLf)
            strTemp.AppendFormat("           document.getElementById(""landscape"").style.visibility = ""hidden"";{0}", vbCrLf)
            strTemp.AppendFormat("           break;{0}", vbCrLf)
            strTemp.AppendFormat("       case ""l"":{0}", vbCrLf)
            strTemp.AppendFormat("           document.getElementById(""landscape"").height = (543 * (100 / zoompect)) + ""px"";{0}", vbCrLf)
            strTemp.AppendFormat("           document.getElementById(""landscape"").width = (850 * (100 / zoompect)) + ""px"";{0}", vbCrLf)
            strTemp.AppendFormat("           document.getElementById(""portrait"").style.visibility = ""hidden"";{0}", vbCrLf)
            strTemp.AppendFormat("           document.getElementById(""landscape"").style.visibility = ""visible"";{0}", vbCrLf)
            strTemp.AppendFormat("           break;{0}", vbCrLf)
            strTemp.AppendFormat("       case ""n"":{0}", vbCrLf)
            strTemp.AppendFormat("           document.getElementById(""portrait"").style.visibility = ""hidden"";{0}", vbCrLf)
            strTemp.AppendFormat("           document.getElementById(""landscape"").style.visibility = ""hidden"";{0}", vbCrLf)
            strTemp.AppendFormat("           break;{0}", vbCrLf)
            strTemp.AppendFormat("       default:{0}", vbCrLf)
            strTemp.AppendFormat("           document.getElementById(""portrait"").style.visibility = ""hidden"";{0}", vbCrLf)
            strTemp.AppendFormat("           document.getElementById(""landscape"").style.visibility = ""hidden"";{0}", vbCrLf)
            strTemp.AppendFormat("           break;{0}", vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("   togglePrintAreaDiv();{0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)

            ' Opens or closes the filter panel. On opening it sorts arrShape by label with Sortfn;
            ' only the numeric entries move, so the ID aliases stay valid. It then clears any old
            ' rows and builds one checkbox row grDiv+ID per non-deleted shape, ticked when its
            ' show flag is true. divFilter has no null check here and must exist.
            strTemp.AppendFormat("function openFilterDiv(){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   if (document.getElementById(""divPrintArea"") != null){0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("       document.getElementById(""divPrintArea"").style.visibility = ""hidden"";{0}", vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("   if (document.getElementById(""divFilter"").style.visibility == ""hidden""){0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("       arrShape.sort(Sortfn);{0}", vbCrLf)
            strTemp.AppendFormat("       for (i = 0; i < arrShape.length; i++){0}", vbCrLf)
            strTemp.AppendFormat("       {{ {0}", vbCrLf)
            strTemp.AppendFormat("           var curNode = document.getElementById(""grDiv"" + arrShape[i].ID);{0}", vbCrLf)
            strTemp.AppendFormat("           if (curNode != null){0}", vbCrLf)
            strTemp.AppendFormat("           {{ {0}", vbCrLf)
            strTemp.AppendFormat("               document.getElementById(""divFilter"").removeChild(curNode);{0}", vbCrLf)
            strTemp.AppendFormat("           }} {0}", vbCrLf)
            strTemp.AppendFormat("       }} {0}", vbCrLf)
            strTemp.AppendFormat("       document.getElementById(""divFilter"").style.visibility = ""visible"";{0}", vbCrLf)
            strTemp.AppendFormat("       for (i = 0; i < arrShape.length; i++){0}", vbCrLf)
            strTemp.AppendFormat("       {{ {0}", vbCrLf)
            strTemp.AppendFormat("           if (arrShape[i].deleted == false){0}", vbCrLf)
            strTemp.AppendFormat("           {{ {0}", vbCrLf)
            strTemp.AppendFormat("               var chkBox = document.createElement(""INPUT"");{0}", vbCrLf)
            strTemp.AppendFormat("               chkBox.type = ""checkbox"";{0}", vbCrLf)
            strTemp.AppendFormat("               chkBox.id = ""ck"" + arrShape[i].ID;{0}", vbCrLf)
            strTemp.AppendFormat("               chkBox.name = ""ck"" + arrShape[i].ID;{0}", vbCrLf)
            strTemp.AppendFormat("               var strDiv = document.createElement(""DIV"");{0}", vbCrLf)
            strTemp.AppendFormat("               var oGroupDiv = document.createElement(""DIV"");{0}", vbCrLf)
            strTemp.AppendFormat("               strDiv.appendChild(chkBox);{0}", vbCrLf)
            ' Appending the label HTML through innerHTML rebuilds the row, so chkBox no longer
            ' refers to the checkbox in the page. That is why the checked state is set below by
            ' looking the box up by id.
            strTemp.AppendFormat("               strDiv.innerHTML = strDiv.innerHTML + document.getElementById(""sText"" + arrShape[i].ID).innerHTML;{0}", vbCrLf)
            strTemp.AppendFormat("               oGroupDiv.id = ""grDiv"" + arrShape[i].ID;{0}", vbCrLf)
            strTemp.AppendFormat("               oGroupDiv.appendChild(strDiv);{0}", vbCrLf)
            strTemp.AppendFormat("               document.getElementById(""divFilter"").appendChild(oGroupDiv);{0}", vbCrLf)
            strTemp.AppendFormat("               if (arrShape[i].show == true){0}", vbCrLf)
            strTemp.AppendFormat("               {{ {0}", vbCrLf)
            strTemp.AppendFormat("                   document.getElementById(""ck"" + arrShape[i].ID).checked = true;{0}", vbCrLf)
            strTemp.AppendFormat("               }} {0}", vbCrLf)
            strTemp.AppendFormat("               else{0}", vbCrLf)
            strTemp.AppendFormat("               {{ {0}", vbCrLf)
            strTemp.AppendFormat("                   document.getElementById(""ck"" + arrShape[i].ID).checked = false;{0}", vbCrLf)
            strTemp.AppendFormat("               }} {0}", vbCrLf)
            strTemp.AppendFormat("           }} {0}", vbCrLf)
            strTemp.AppendFormat("       }} {0}", vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("   else{0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("       closeFilterDiv();{0}", vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)

            ' selectAll and unselectAll only tick or clear the rows that exist; nothing changes on
            ' the canvas until filterShape runs.
            strTemp.AppendFormat("function selectAll(){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   for (i = 0; i < arrShape.length; i++){0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("       if (document.getElementById(""ck"" + arrShape[i].ID) != null){0}", vbCrLf)
            strTemp.AppendFormat("       {{ {0}", vbCrLf)
            strTemp.AppendFormat("           document.getElementById(""ck"" + arrShape[i].ID).checked = true;{0}", vbCrLf)
            strTemp.AppendFormat("       }} {0}", vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)

            strTemp.AppendFormat("function unselectAll(){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   for (i = 0; i < arrShape.length; i++){0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("       if (document.getElementById(""ck"" + arrShape[i].ID) != null){0}", vbCrLf)
            strTemp.AppendFormat("       {{ {0}", vbCrLf)
            strTemp.AppendFormat("           document.getElementById(""ck"" + arrShape[i].ID).checked = false;{0}", vbCrLf)
            strTemp.AppendFormat("       }} {0}", vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)

            ' Applies the filter. Every checkbox in the first form, except those named checkAll
            ' and clearAll, is taken as a filter row. Characters 2 to 37 of its id, after the ck
            ' prefix, are the shape ID, so IDs of up to 36 characters come back whole. Any other
            ' checkbox in that form would reach toggleShape with an unknown ID. Connections are
            ' then shown or hidden to match, shapes are redrawn and the panel is closed.
            strTemp.AppendFormat("function filterShape(){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   for (var i=0; i<document.forms[0].elements.length; i++){0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("       if (document.forms[0].elements[i].type == ""checkbox"" && document.forms[0].elements[i].name != ""checkAll"" && document.forms[0].elements[i].name != ""clearAll""){0}", vbCrLf)
            strTemp.AppendFormat("       {{ {0}", vbCrLf)
            strTemp.AppendFormat("           toggleShape(document.forms[0].elements[i].id.substring(2,38), document.forms[0].elements[i].checked);{0}", vbCrLf)
            strTemp.AppendFormat("       }} {0}", vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("   toogleConnectedLink();{0}", vbCrLf)
            strTemp.AppendFormat("   layoutControl_redrawShapes();{0}", vbCrLf)
            strTemp.AppendFormat("   closeFilterDiv();{0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)
            ' Hides the panel and removes its rows, so the next openFilterDiv rebuilds the list
            ' from the current state.
            strTemp.AppendFormat("function closeFilterDiv(){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   document.getElementById(""divFilter"").style.visibility = ""hidden"";{0}", vbCrLf)
            strTemp.AppendFormat("   for (i = 0; i < arrShape.length; i++){0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("       var curNode = document.getElementById(""grDiv"" + arrShape[i].ID);{0}", vbCrLf)
            strTemp.AppendFormat("       if (curNode != null){0}", vbCrLf)
            strTemp.AppendFormat("       {{ {0}", vbCrLf)
            strTemp.AppendFormat("           document.getElementById(""divFilter"").removeChild(curNode);{0}", vbCrLf)
            strTemp.AppendFormat("       }} {0}", vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)

            ' A shape shows only when show is true and deleted is false. visibility hides the
            ' elements while they keep their place. Every record must have its sDiv and sDivLbl
            ' elements.
            strTemp.AppendFormat("function layoutControl_redrawShapes(){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   for (i = 0; i < arrShape.length; i++){0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("       var d = document.getElementById(""sDiv"" + arrShape[i].ID);{0}", vbCrLf)
            strTemp.AppendFormat("       var dLbl = document.getElementById(""sDivLbl"" + arrShape[i].ID);{0}", vbCrLf)
            strTemp.AppendFormat("       if (arrShape[i].show == true && arrShape[i].deleted == false){0}", vbCrLf)
            strTemp.AppendFormat("       {{ {0}", vbCrLf)
            strTemp.AppendFormat("           d.style.visibility = ""visible"";{0}", vbCrLf)
            strTemp.AppendFormat("           dLbl.style.visibility = ""visible"";{0}", vbCrLf)
            strTemp.AppendFormat("       }} {0}", vbCrLf)
            strTemp.AppendFormat("       else{0}", vbCrLf)
            strTemp.AppendFormat("       {{ {0}", vbCrLf)
            strTemp.AppendFormat("           d.style.visibility = ""hidden"";{0}", vbCrLf)
            strTemp.AppendFormat("           dLbl.style.visibility = ""hidden"";{0}", vbCrLf)
            strTemp.AppendFormat("       }} {0}", vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)

            ' blnShowConnection is the global connection switch. toogleShowConnection flips it and
            ' applies it only to connections whose two end shapes both have show set; connections
            ' with a hidden end keep their current display. Deleted flags are not consulted here.
            strTemp.AppendFormat("var blnShowConnection = true;{0}", vbCrLf)
            strTemp.AppendFormat("function toogleShowConnection(){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   if (blnShowConnection == true){0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("       blnShowConnection = false;{0}", vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("   else{0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("       blnShowConnection = true;{0}", vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("   for (i = 0; i < arrConnection.length; i++){0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("       var ID = arrConnection[i].ID;{0}", vbCrLf)
            strTemp.AppendFormat("       var fromID = arrConnection[i].FromID;{0}", vbCrLf)
            strTemp.AppendFormat("       var toID = arrConnection[i].ToID;{0}", vbCrLf)
            strTemp.AppendFormat("       var oFromShape = arrShape[fromID];{0}", vbCrLf)
            strTemp.AppendFormat("       var oToShape = arrShape[toID];{0}", vbCrLf)
            strTemp.AppendFormat("       var curConnection = document.getElementById(""c"" + arrConnection[i].ID);{0}", vbCrLf)
            strTemp.AppendFormat("       var curConnectionLbl = document.getElementById(""cLbl"" + arrConnection[i].ID);{0}", vbCrLf)
            strTemp.AppendFormat("       var curConnectionImg = document.getElementById(""cImg"" + arrConnection[i].ID);{0}", vbCrLf)
            strTemp.AppendFormat("       var curConnectionVML = document.getElementById(""v"" + arrConnection[i].ID);{0}", vbCrLf)
            strTemp.AppendFormat("       if (oFromShape.show == true && oToShape.show == true){0}", vbCrLf)
            strTemp.AppendFormat("       {{ {0}", vbCrLf)
            strTemp.AppendFormat("           if (blnShowConnection == true){0}", vbCrLf)
            strTemp.AppendFormat("           {{ {0}", vbCrLf)
            strTemp.AppendFormat("               curConnection.style.display = ""block"";{0}", vbCrLf)
            strTemp.AppendFormat("               curConnectionLbl.style.display = ""block"";{0}", vbCrLf)
            strTemp.AppendFormat("               curConnectionImg.style.display = ""block"";{0}", vbCrLf)
            strTemp.AppendFormat("               curConnectionVML.style.display = ""block"";{0}", vbCrLf)
            strTemp.AppendFormat("           }} {0}", vbCrLf)
            strTemp.AppendFormat("           else{0}", vbCrLf)
            strTemp.AppendFormat("           {{ {0}", vbCrLf)
            strTemp.AppendFormat("               curConnection.style.display = ""none"";{0}", vbCrLf)
            strTemp.AppendFormat("               curConnectionLbl.style.display = ""none"";{0}", vbCrLf)
            strTemp.AppendFormat("               curConnectionImg.style.display = ""none"";{0}", vbCrLf)
            strTemp.AppendFormat("               curConnectionVML.style.display = ""none"";{0}", vbCrLf)
            strTemp.AppendFormat("           }} {0}", vbCrLf)
            strTemp.AppendFormat("       }} {0}", vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)

            ' Shows a connection's icon div, label, image and line only when both end shapes are
            ' shown and not deleted and the global switch is on; otherwise it hides them with
            ' display none. Both end IDs must be present in arrShape.
            strTemp.AppendFormat("function toogleConnectedLink(){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   for (i = 0; i < arrConnection.length; i++){0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("       var ID = arrConnection[i].ID;{0}", vbCrLf)
            strTemp.AppendFormat("       var fromID = arrConnection[i].FromID;{0}", vbCrLf)
            strTemp.AppendFormat("       var toID = arrConnection[i].ToID;{0}", vbCrLf)
            strTemp.AppendFormat("       var oFromShape = arrShape[fromID];{0}", vbCrLf)
            strTemp.AppendFormat("       var oToShape = arrShape[toID];{0}", vbCrLf)
            strTemp.AppendFormat("       var curConnection = document.getElementById(""c"" + arrConnection[i].ID);{0}", vbCrLf)
            strTemp.AppendFormat("       var curConnectionLbl = document.getElementById(""cLbl"" + arrConnection[i].ID);{0}", vbCrLf)
            strTemp.AppendFormat("       var curConnectionImg = document.getElementById(""cImg"" + arrConnection[i].ID);{0}", vbCrLf)
            strTemp.AppendFormat("       var curConnectionVML = document.getElementById(""v"" + arrConnection[i].ID);{0}", vbCrLf)
            strTemp.AppendFormat("       if (oFromShape.show == true && oFromShape.deleted == false && oToShape.show == true && oToShape.deleted == false && blnShowConnection == true){0}", vbCrLf)
            strTemp.AppendFormat("       {{ {0}", vbCrLf)
            strTemp.AppendFormat("           curConnection.style.display = ""block"";{0}", vbCrLf)
            strTemp.AppendFormat("           curConnectionLbl.style.display = ""block"";{0}", vbCrLf)
            strTemp.AppendFormat("           curConnectionImg.style.display = ""block"";{0}", vbCrLf)
            strTemp.AppendFormat("           curConnectionVML.style.display = ""block"";{0}", vbCrLf)
            strTemp.AppendFormat("       }} {0}", vbCrLf)
            strTemp.AppendFormat("       else{0}", vbCrLf)
            strTemp.AppendFormat("       {{ {0}", vbCrLf)
            strTemp.AppendFormat("           curConnection.style.display = ""none"";{0}", vbCrLf)
            strTemp.AppendFormat("           curConnectionLbl.style.display = ""none"";{0}", vbCrLf)
            strTemp.AppendFormat("           curConnectionImg.style.display = ""none"";{0}", vbCrLf)
            strTemp.AppendFormat("           curConnectionVML.style.display = ""none"";{0}", vbCrLf)
            strTemp.AppendFormat("       }} {0}", vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)

            ' Client counterpart of RenderShapeHtml for dropped shapes. It uses the same ids,
            ' z-indexes and 35-pixel label offset, but adds no custom attributes, border or
            ' overlay. It appends the label to vec_canvas itself and returns the shape div for the
            ' caller to append. x and y must be numbers so that y + 35 adds rather than
            ' concatenates.
            strTemp.AppendFormat("function createShape(x, y, id, strImg, strText, strShapeType){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   var" & vbTab & "d = document.createElement(""DIV"");{0}", vbCrLf)
            strTemp.AppendFormat("   d.style.display = ""block"";{0}", vbCrLf)
            strTemp.AppendFormat("   d.style.left = x;{0}", vbCrLf)
            strTemp.AppendFormat("   d.style.top = y;{0}", vbCrLf)
            strTemp.AppendFormat("   d.style.position = ""absolute"";{0}", vbCrLf)
            strTemp.AppendFormat("   d.style.zIndex = 1100;{0}", vbCrLf)
            strTemp.AppendFormat("   d.setAttribute(""id"", ""sDiv"" + id);{0}", vbCrLf)
            strTemp.AppendFormat("   d.onmousedown = function (event) {{ engage(event) }};{0}", vbCrLf)
            strTemp.AppendFormat("   var img = document.createElement(""IMG"");{0}", vbCrLf)
            strTemp.AppendFormat("   img.setAttribute(""src"", strImg);{0}", vbCrLf)
            strTemp.AppendFormat("   img.setAttribute(""id"", ""sImg"" + id);{0}", vbCrLf)
            strTemp.AppendFormat("   img.setAttribute(""shapeType"", strShapeType);{0}", vbCrLf)
            strTemp.AppendFormat("   img.onmousedown = function rcm() {{layoutControl_OnRightClick(id, strShapeType)}};{0}", vbCrLf)
            strTemp.AppendFormat("   img.ondblclick = function dcm() {{layoutControl_OnDblClick(id, strShapeType)}};{0}", vbCrLf)
            strTemp.AppendFormat("   d.appendChild(img);{0}", vbCrLf)
            strTemp.AppendFormat("   var" & vbTab & "dLbl = document.createElement(""DIV"");{0}", vbCrLf)
            strTemp.AppendFormat("   dLbl.style.display = ""block"";{0}", vbCrLf)
            strTemp.AppendFormat("   dLbl.style.left = x;{0}", vbCrLf)
            strTemp.AppendFormat("   dLbl.style.top = y + 35;{0}", vbCrLf)
            strTemp.AppendFormat("   dLbl.style.position = ""absolute"";{0}", vbCrLf)
            strTemp.AppendFormat("   dLbl.style.zIndex = 100;{0}", vbCrLf)
            strTemp.AppendFormat("   dLbl.setAttribute(""id"", ""sDivLbl"" + id);{0}", vbCrLf)
            strTemp.AppendFormat("   var label = document.createElement(""DIV"");{0}", vbCrLf)
            strTemp.AppendFormat("   label.innerText = strText{0}", vbCrLf)
            strTemp.AppendFormat("   label.setAttribute(""id"", ""sText"" + id);{0}", vbCrLf)
            strTemp.AppendFormat("   dLbl.appendChild(label);{0}", vbCrLf)
            strTemp.AppendFormat("   document.getElementById(""vec_canvas"").appendChild(dLbl);{0}", vbCrLf)
            strTemp.AppendFormat("   return d;{0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)

            If Not ShowInSM Then
                strTemp.AppendFormat("function drawLink(cnv, x1, x2, y1, y2) {{ {0}", vbCrLf)
                strTemp.AppendFormat("    var jg = new jsGraphics(cnv); {0}", vbCrLf)
                strTemp.AppendFormat("    jg.setColor(""#C0C0C0"");  {0}", vbCrLf)
                ' drawLine receives the four values in the order given, and paint then renders the
                ' line into cnv.
                strTemp.AppendFormat("    jg.drawLine(x1, x2, y1, y2); {0}", vbCrLf)
                strTemp.AppendFormat("    jg.paint();{0}", vbCrLf)
                strTemp.AppendFormat("}} {0}", vbCrLf)
            End If

            ' For every connection, either creates its visuals when no c+ID element exists yet, or
            ' moves the existing ones to the current arrShape positions and hides them when the
            ' record is deleted or hidden. Positions must be numbers for the arithmetic here:
            ' RenderHTML writes them unquoted, and drop stores parsed integers. Both end IDs must
            ' be present in arrShape.
            strTemp.AppendFormat("function layoutControl_redrawAllLink(){0}", vbCrLf)
            strTemp.AppendFormat("{{ {0}", vbCrLf)
            strTemp.AppendFormat("   for (var j = 0; j < arrConnection.length; j++){0}", vbCrLf)
            strTemp.AppendFormat("   {{ {0}", vbCrLf)
            strTemp.AppendFormat("       var ID = arrConnection[j].ID;{0}", vbCrLf)
            strTemp.AppendFormat("       var fromID = arrConnection[j].FromID;{0}", vbCrLf)
            strTemp.AppendFormat("       var toID = arrConnection[j].ToID;{0}", vbCrLf)
            strTemp.AppendFormat("       var strConnName = arrConnection[j].ConnName;{0}", vbCrLf)
            strTemp.AppendFormat("       var strConnType =  arrConnection[j].ConnType;{0}", vbCrLf)
            strTemp.AppendFormat("       var oFromShape = arrShape[fromID];{0}", vbCrLf)
            strTemp.AppendFormat("       var oToShape = arrShape[toID];{0}", vbCrLf)
            strTemp.AppendFormat("       if (document.getElementById(""c"" + ID) == null){0}", vbCrLf)
            strTemp.AppendFormat("       {{ {0}", vbCrLf)
            strTemp.AppendFormat("           d=document.createElement(""DIV"");{0}", vbCrLf)
            strTemp.AppendFormat("           d.style.position = ""absolute"";{0}", vbCrLf)
            strTemp.AppendFormat("           d.style.display = ""block"";{0}", vbCrLf)
            ' New visuals for distinct endpoints put the icon 8 pixels in plus 80% of the
            ' distance, and the label 25 pixels lower. From (100, 200) to (300, 400), the icon
            ' goes to (268, 368) and the label to (268, 393). A loop puts the icon at +57, +57 and
            ' the label at +57, +82.
            strTemp.AppendFormat("           if (fromID != toID){0}", vbCrLf)
            strTemp.AppendFormat("           {{ {0}", vbCrLf)
            strTemp.AppendFormat("               d.style.left = oFromShape.posLeft + 8 + (((oToShape.posLeft - oFromShape.posLeft) * 8) / 10);{0}", vbCrLf)
            strTemp.AppendFormat("               d.style.top = oFromShape.posTop + 8 + (((oToShape.posTop - oFromShape.posTop) * 8) / 10);{0}", vbCrLf)
            strTemp.AppendFormat("           }} {0}", vbCrLf)
            strTemp.AppendFormat("           else{0}", vbCrLf)
            strTemp.AppendFormat("           {{ {0}", vbCrLf)
            strTemp.AppendFormat("               d.style.left = oFromShape.posLeft + 57;{0}", vbCrLf)
            strTemp.AppendFormat("               d.style.top = oFromShape.posTop + 57;{0}", vbCrLf)
            strTemp.AppendFormat("           }} {0}", vbCrLf)
            strTemp.AppendFormat("           d.setAttribute(""id"", ""c"" + ID);{0}", vbCrLf)
            strTemp.AppendFormat("           d.onmousedown = function (event) {{engage(event)}};{0}", vbCrLf)
            strTemp.AppendFormat("           d.style.zIndex = 1000;{0}", vbCrLf)
            strTemp.AppendFormat("           document.getElementById(""vec_canvas"").appendChild(d);{0}", vbCrLf)
            strTemp.AppendFormat("           img=document.createElement(""IMG"");{0}", vbCrLf)
            strTemp.AppendFormat("           var strImg = arrConnection[j].ConnImage;{0}", vbCrLf)
            strTemp.AppendFormat("           img.setAttribute(""src"", strImg);{0}", vbCrLf)
            strTemp.AppendFormat("           img.setAttribute(""id"", ""cImg"" + ID);{0}", vbCrLf)
            strTemp.AppendFormat("           img.setAttribute(""shapeType"", strConnType);{0}", vbCrLf)
            strTemp.AppendFormat("           img.onmousedown = function rcm() {{layoutControl_OnRightClick(ID, strConnType)}};{0}", vbCrLf)
            strTemp.AppendFormat("           img.ondblclick = function dcm() {{layoutControl_OnDblClick(ID, strConnType)}};{0}", vbCrLf)
            strTemp.AppendFormat("           d.appendChild(img);{0}", vbCrLf)
            strTemp.AppendFormat("           dLbl=document.createElement(""DIV"");{0}", vbCrLf)
            strTemp.AppendFormat("           dLbl.style.position = ""absolute"";{0}", vbCrLf)
            strTemp.AppendFormat("           dLbl.style.display = ""block"";{0}", vbCrLf)
            strTemp.AppendFormat("           if (fromID != toID){0}", vbCrLf)
            strTemp.AppendFormat("           {{ {0}", vbCrLf)
            strTemp.AppendFormat("               dLbl.style.left = oFromShape.posLeft + 8 + (((oToShape.posLeft - oFromShape.posLeft) * 8) / 10);{0}", vbCrLf)
            strTemp.AppendFormat("               dLbl.style.top = oFromShape.posTop + 8 + 25 +(((oToShape.posTop - oFromShape.posTop) * 8) / 10);{0}", vbCrLf)
            strTemp.AppendFormat("           }} {0}", vbCrLf)
            strTemp.AppendFormat("           else{0}", vbCrLf)
            strTemp.AppendFormat("           {{ {0}", vbCrLf)
            strTemp.AppendFormat("               dLbl.style.left = oFromShape.posLeft + 57;{0}", vbCrLf)
            strTemp.AppendFormat("               dLbl.style.top = oFromShape.posTop + 82;{0}", vbCrLf)
            strTemp.AppendFormat("           }} {0}", vbCrLf)
            strTemp.AppendFormat("           dLbl.setAttribute(""id"", ""cLbl"" + ID);{0}", vbCrLf)
            strTemp.AppendFormat("           dLbl.style.zIndex = 100;{0}", vbCrLf)
            strTemp.AppendFormat("           document.getElementById(""vec_canvas"").appendChild(dLbl);{0}", vbCrLf)
            strTemp.AppendFormat("           var b = document.createElement(""DIV"");{0}", vbCrLf)
            strTemp.AppendFormat("           b.innerText = strConnName;{0}", vbCrLf)
            strTemp.AppendFormat("           b.setAttribute(""id"", ""sText"" + ID);{0}", vbCrLf)
            strTemp.AppendFormat("           dLbl.appendChild(b);{0}", vbCrLf)
            ' The new line joins points 16 pixels in from each shape's corner: (116, 216) to (316,
            ' 416) for the shapes above.
            strTemp.AppendFormat("           if (fromID != toID){0}", vbCrLf)
            strTemp.AppendFormat("           {{ {0}", vbCrLf)
            strTemp.AppendFormat("               var fromShapePosTop = parseInt(oFromShape.posTop, 10) + 16;{0}", vbCrLf)
            strTemp.AppendFormat("               var toShapePosTop = parseInt(oToShape.posTop, 10) + 16;{0}", vbCrLf)
            strTemp.AppendFormat("               var fromShapeposLeft = parseInt(oFromShape.posLeft, 10) + 16;{0}", vbCrLf)
            strTemp.AppendFormat("               var toShapeposLeft = parseInt(oToShape.posLeft, 10) + 16;{0}", vbCrLf)

            ' Chosen on the server: in VML mode a v:line element is created with from and to;
            ' otherwise a DIV is painted by drawLink.
            If ShowInSM Then
                strTemp.AppendFormat("           var f=document.createElement(""v:line"");{0}", vbCrLf)
                strTemp.AppendFormat("           f.id=""v"" + ID;{0}", vbCrLf)
                strTemp.AppendFormat("           f.strokecolor = ""#C0C0C0"";{0}", vbCrLf)
                strTemp.AppendFormat("           f.from = fromShapeposLeft + "","" + fromShapePosTop;{0}", vbCrLf)
                strTemp.AppendFormat("           f.to = toShapeposLeft + "","" + toShapePosTop;{0}", vbCrLf)
            Else
                strTemp.AppendFormat("           var f=document.createElement(""DIV"");{0}", vbCrLf)
                strTemp.AppendFormat("           f.id=""v"" + ID;{0}", vbCrLf)
                strTemp.AppendFormat("           drawLink(f, fromShapeposLeft, fromShapePosTop,toShapeposLeft, toShapePosTop); {0}", vbCrLf)
            End If

            strTemp.AppendFormat("           }} {0}", vbCrLf)
            strTemp.AppendFormat("           else{0}", vbCrLf)
            strTemp.AppendFormat("           {{ {0}", vbCrLf)
            ' A new loop gets a 75 by 75 unfilled oval placed 16 pixels in from the shape's
            ' corner.
            strTemp.AppendFormat("               var f=document.createElement(""v:oval"");{0}", vbCrLf)
            strTemp.AppendFormat("               f.id=""v"" + ID;{0}", vbCrLf)
            strTemp.AppendFormat("               f.strokecolor = ""#C0C0C0"";{0}", vbCrLf)
            strTemp.AppendFormat("               f.style.top = parseInt(oFromShape.posTop, 10) + 16;{0}", vbCrLf)
            strTemp.AppendFormat("               f.style.left = parseInt(oFromShape.posLeft, 10) + 16;{0}", vbCrLf)
            strTemp.AppendFormat("               f.style.width = 75;{0}", vbCrLf)
            strTemp.AppendFormat("               f.style.height = 75;{0}", vbCrLf)
            strTemp.AppendFormat("               f.filled = ""f"";{0}", vbCrLf)
            strTemp.AppendFormat("           }} {0}", vbCrLf)
            strTemp.AppendFormat("           f.style.zindex = 10;" & vbCrLf)
            strTemp.AppendFormat("           f.style.position = ""absolute"";" & vbCrLf)
            strTemp.AppendFormat("           document.getElementById(""vec_canvas"").appendChild(f);" & vbCr)
            strTemp.AppendFormat("       }} {0}", vbCrLf)
            ' Existing visuals are updated. For distinct endpoints, an element v+ID whose tagName
            ' is not line is removed with removeNode and replaced by a fresh v:line.
            strTemp.AppendFormat("       else{0}", vbCrLf)
            strTemp.AppendFormat("       {{ {0}", vbCrLf)
            strTemp.AppendFormat("           if (fromID != toID){0}", vbCrLf)
            strTemp.AppendFormat("           {{ {0}", vbCrLf)
            strTemp.AppendFormat("               var vLine = document.getElementById(""v"" + ID);{0}", vbCrLf)
            strTemp.AppendFormat("               if (vLine.tagName != ""line""){0}", vbCrLf)
            strTemp.AppendFormat("               {{ {0}", vbCrLf)
            strTemp.AppendFormat("                   vLine.removeNode();{0}", vbCrLf)
            strTemp.AppendFormat("                   vLine = document.createElement(""v:line"");{0}", vbCrLf)
            strTemp.AppendFormat("                   vLine.id=""v"" + ID;{0}", vbCrLf)
            strTemp.AppendFormat("                   vLine.strokecolor = ""#C0C0C0"";{0}", vbCrLf)
            strTemp.AppendFormat("                   vLine.style.position = ""absolute"";{0}", vbCrLf)
            strTemp.AppendFormat("                   document.getElementById(""vec_canvas"").appendChild(vLine);{0}", vbCrLf)
            strTemp.AppendFormat("               }} {0}", vbCrLf)
            ' The icon goes 80% of the way with no offset and the label 25 pixels below. From
            ' (100, 200) to (300, 400) this gives the icon (260, 360) and the label (260, 385),
            ' matching RenderConnectionHtml. The line ends get the 16-pixel offset.
            strTemp.AppendFormat("               var curDiv =  document.getElementById(""c"" + ID);{0}", vbCrLf)
            strTemp.AppendFormat("               curDiv.style.left = oFromShape.posLeft + (((oToShape.posLeft - oFromShape.posLeft) * 8) / 10);{0}", vbCrLf)
            strTemp.AppendFormat("               curDiv.style.top = oFromShape.posTop + (((oToShape.posTop - oFromShape.posTop) * 8) / 10);{0}", vbCrLf)
            strTemp.AppendFormat("               var curDivLbl =  document.getElementById(""cLbl"" + ID);{0}", vbCrLf)
            strTemp.AppendFormat("               curDivLbl.style.left = oFromShape.posLeft + (((oToShape.posLeft - oFromShape.posLeft) * 8) / 10);{0}", vbCrLf)
            strTemp.AppendFormat("               curDivLbl.style.top = oFromShape.posTop + 25 + (((oToShape.posTop - oFromShape.posTop) * 8) / 10);{0}", vbCrLf)
            strTemp.AppendFormat("               var fromShapePosTop = parseInt(oFromShape.posTop, 10) + 16;{0}", vbCrLf)
            strTemp.AppendFormat("               var toShapePosTop = parseInt(oToShape.posTop, 10) + 16;{0}", vbCrLf)
            strTemp.AppendFormat("               var fromShapeposLeft = parseInt(oFromShape.posLeft, 10) + 16;{0}", vbCrLf)
            strTemp.AppendFormat("               var toShapeposLeft = parseInt(oToShape.posLeft, 10) + 16;{0}", vbCrLf)
            strTemp.AppendFormat("               vLine.from = fromShapeposLeft + "","" + fromShapePosTop;{0}", vbCrLf)
            strTemp.AppendFormat("               vLine.to = toShapeposLeft + "","" + toShapePosTop;{0}", vbCrLf)
            ' This path only ever hides; showing the visuals again is left to toogleConnectedLink
            ' and toogleShowConnection.
            strTemp.AppendFormat("               if (arrConnection[j].deleted == true || arrConnection[j].show == false){0}", vbCrLf)
            strTemp.AppendFormat("               {{ {0}", vbCrLf)
            strTemp.AppendFormat("                   curDiv.style.display = ""none"";{0}", vbCrLf)
            strTemp.AppendFormat("                   curDivLbl.style.display = ""none"";{0}", vbCrLf)
            strTemp.AppendFormat("                   vLine.style.display = ""none"";{0}", vbCrLf)
            strTemp.AppendFormat("               }} {0}", vbCrLf)
            strTemp.AppendFormat("           }} {0}", vbCrLf)
            strTemp.AppendFormat("           else{0}", vbCrLf)
            ' For loops, the element must be an oval. The icon goes to +57, +57, the label to +59,
            ' +84 and the oval to +8, +8. A loop on a shape at (100, 200) gives the icon (157,
            ' 257), the label (159, 284) and the oval (108, 208), matching the server-side loop
            ' layout.
            strTemp.AppendFormat("           {{ {0}", vbCrLf)
            strTemp.AppendFormat("               var vLine = document.getElementById(""v"" + ID);{0}", vbCrLf)
            strTemp.AppendFormat("               if (vLine.tagName != ""oval""){0}", vbCrLf)
            strTemp.AppendFormat("               {{ {0}", vbCrLf)
            strTemp.AppendFormat("                   vLine.removeNode();{0}", vbCrLf)
            strTemp.AppendFormat("                   vLine = document.createElement(""v:oval"");{0}", vbCrLf)
            strTemp.AppendFormat("                   vLine.id=""v"" + ID;{0}", vbCrLf)
            strTemp.AppendFormat("                   vLine.strokecolor = ""#C0C0C0"";{0}", vbCrLf)
            strTemp.AppendFormat("                   vLine.style.position = ""absolute"";{0}", vbCrLf)
            strTemp.AppendFormat("                   vLine.style.width = 75;{0}", vbCrLf)
            strTemp.AppendFormat("                   vLine.style.height = 75;{0}", vbCrLf)
            strTemp.AppendFormat("                   vLine.filled = ""f"";{0}", vbCrLf)
            strTemp.AppendFormat("                   document.getElementById(""vec_canvas"").appendChild(vLine);{0}", vbCrLf)
            strTemp.AppendFormat("               }} {0}", vbCrLf)
            strTemp.AppendFormat("               var curDiv =  document.getElementById(""c"" + ID);{0}", vbCrLf)
            strTemp.AppendFormat("               curDiv.style.left = oFromShape.posLeft + 57;{0}", vbCrLf)
            strTemp.AppendFormat("               curDiv.style.top = oFromShape.posTop + 57;{0}", vbCrLf)
            strTemp.AppendFormat("               var curDivLbl =  document.getElementById(""cLbl"" + ID);{0}", vbCrLf)
            strTemp.AppendFormat("               curDivLbl.style.left = oFromShape.posLeft + 59;{0}", vbCrLf)
            strTemp.AppendFormat("               curDivLbl.style.top = oFromShape.posTop + 84;{0}", vbCrLf)
            strTemp.AppendFormat("               var fromShapePosTop = parseInt(oFromShape.posTop, 10);{0}", vbCrLf)
            strTemp.AppendFormat("               var fromShapeposLeft = parseInt(oFromShape.posLeft, 10);{0}", vbCrLf)
            strTemp.AppendFormat("               vLine.style.top = parseInt(oFromShape.posTop, 10) + 8;{0}", vbCrLf)
            strTemp.AppendFormat("               vLine.style.left = parseInt(oFromShape.posLeft, 10) + 8;{0}", vbCrLf)
            strTemp.AppendFormat("               if (arrConnection[j].deleted == true || arrConnection[j].show == false){0}", vbCrLf)
            strTemp.AppendFormat("               {{ {0}", vbCrLf)
            strTemp.AppendFormat("                   curDiv.style.display = ""none"";{0}", vbCrLf)
            strTemp.AppendFormat("                   curDivLbl.style.display = ""none"";{0}", vbCrLf)
            strTemp.AppendFormat("                   vLine.style.display = ""none"";{0}", vbCrLf)
            strTemp.AppendFormat("               }} {0}", vbCrLf)
            strTemp.AppendFormat("           }} {0}", vbCrLf)
            strTemp.AppendFormat("       }} {0}", vbCrLf)
            strTemp.AppendFormat("   }} {0}", vbCrLf)
            strTemp.AppendFormat("}} {0}", vbCrLf)

            strTemp.AppendFormat("</script>{0}", vbCrLf)
            ' Registered under the page type and the key Layout-Script, matching the check at the
            ' top, so the block is emitted once per page.
            Page.ClientScript.RegisterClientScriptBlock(Page.GetType, "Layout-Script", strTemp.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Only stores the text. ParseXML must be called afterwards to build the shape and connection
    ''' tables.
    ''' </summary>
    Public Sub SetXML(ByVal xtrXML As String)
        strXML = xtrXML
    End Sub

    ''' <summary>
    ''' Stored for BuildHTML; it is shown only when LegendOn is True.
    ''' </summary>
    Public Sub SetLegendStr(ByVal str As String)
        LegendStr = str
    End Sub

    ''' <summary>
    ''' Turns the server tables into ShapeDiv, in this order: shape markup, a script resetting
    ''' iShape, the connection output, a script resetting iNumConnection, and a script that rebuilds
    ''' arrShape and arrConnection and fills hidXMLLayout. Call it after all shapes and connections
    ''' are added and before Render. The emitted calls to workflowObj, AddConnection and
    ''' getLayoutXML rely on the block LoadJavaScript registers, so that block has to appear earlier
    ''' in the page than ShapeDiv.
    ''' </summary>
    Public Sub RenderHTML()
        Dim strTemp As New Text.StringBuilder()
        Dim enumShape As IDictionaryEnumerator = shapeCollection.GetEnumerator()

        While (enumShape.MoveNext())
            strTemp.Append(RenderShapeHtml(CType(enumShape.Value, LayoutShape)))
        End While

        ' Overwrites any earlier value, so a second call replaces the output of the first instead
        ' of appending to it.
        ShapeDiv = strTemp.ToString

        strTemp = Nothing

        strTemp = New Text.StringBuilder

        ' re-hydrate client-side version of shape count.
        strTemp.AppendFormat("{0}<script language=""javascript"">{0} iShape= {1};</script>{0}", vbCrLf, shapeCollection.Count.ToString)

        ' After the iShape reset above, every connection is rendered; with 5 server shapes, the
        ' next shape dropped in the browser is labelled with 5. Each connection needs both
        ' endpoint shapes in shapeCollection.
        Dim enumConnection As IDictionaryEnumerator = connectionCollection.GetEnumerator()
        While (enumConnection.MoveNext())
            strTemp.Append(RenderConnectionHtml(CType(enumConnection.Value, LayoutConnection)))
        End While

        ' re-hydrate client-side version of connection count
        strTemp.AppendFormat("{0}<script language=""javascript"">{0} iNumConnection= {1};</script>{0}", vbCrLf, connectionCollection.Count.ToString)

        ' With no shapes, Count - 1 is -1 and VB creates an empty array, so the loop below is
        ' skipped without error; the same holds for connections further down.
        Dim arrShapeKey(shapeCollection.Count - 1) As String

        shapeCollection.Keys.CopyTo(arrShapeKey, 0)
        strTemp.AppendFormat("<script language=""javascript"">{0}", vbCrLf)
        strTemp.AppendFormat("var numElement;{0}", vbCrLf)
        Dim strCurKey As String
        Dim curShape As LayoutShape
        ' Each shape is registered under the next index and under its ID. PosY is passed before
        ' PosX to match workflowObj(strID, strType, strTop, strLeft). Positions are written
        ' unquoted, so they become script numbers and must be numeric text.
        For Each strCurKey In arrShapeKey
            curShape = CType(shapeCollection.Item(strCurKey), LayoutShape)
            strTemp.AppendFormat("numElement = arrShape.length;{0}", vbCrLf)
            strTemp.AppendFormat("arrShape[numElement] = new workflowObj(""{0}"" , ""{1}"" , {2} , {3} , ""{4}"");{5} arrShape[""{0}""] = arrShape[numElement];{5} ", Utility.ConvToJs(curShape.ID, True, False), Utility.ConvToJs(curShape.Type, True, False), curShape.PosY, curShape.PosX, Utility.ConvToJs(curShape.DialogURL, True, False), vbCrLf)
        Next

        Dim arrConnectionKey(connectionCollection.Count - 1) As String
        connectionCollection.Keys.CopyTo(arrConnectionKey, 0)
        ' Server connections go through the client AddConnection with their own image and Type. If
        ' either is empty, the client falls back to curShapeImage and shapeSubType, which are
        ' still empty strings at page load.
        For Each strCurKey In arrConnectionKey
            Dim objConnection As LayoutConnection = CType(connectionCollection.Item(strCurKey), LayoutConnection)
            strTemp.AppendFormat("AddConnection(""{0}"", ""{1}"", ""{2}"", ""{3}"" , ""{4}"", ""{5}"", ""{6}"");{7}", Utility.ConvToJs(objConnection.ID, True, False), Utility.ConvToJs(objConnection.FromID, True, False), Utility.ConvToJs(objConnection.ToID, True, False), Utility.ConvToJs(objConnection.Name, True, False), Utility.ConvToJs(objConnection.Img, True, False), Utility.ConvToJs(objConnection.Type, True, False), Utility.ConvToJs(objConnection.DialogURL, True, False), vbCrLf)
        Next

        ' This refresh also covers a layout with no connections, where AddConnection never runs.
        strTemp.Append("document.getElementById(""hidXMLLayout"").value = getLayoutXML();" + vbCrLf)

        ' Switches the grid on at load; the image path is resolved on the server.
        If GridOn Then
            strTemp.AppendFormat("var initGrid = ""url('{0}')"";{1}", Utility.GetRelativePathByRootPath(_oReq, "/images/grid_pixel.gif"), vbCrLf)
            strTemp.AppendFormat("document.getElementById(""vec_canvas"").style.backgroundImage = initGrid;{0}", vbCrLf)
        End If

        strTemp.AppendFormat("</script>{0}", vbCrLf)

        ' The scripts go after the markup, with the shape part before the connection part, all in
        ' one string for [SHAPE_DIVS].
        ShapeDiv = ShapeDiv + strTemp.ToString

    End Sub

    ''' <summary>
    ''' Returns False and keeps the existing object when the ID is already present, so the first
    ''' shape added under an ID wins. ParseXML ignores the result, so later duplicates are dropped
    ''' silently. A Nothing ID makes Hashtable throw.
    ''' </summary>
    Public Function AddShape(ByVal objShape As LayoutShape) As Boolean
        If Not shapeCollection.ContainsKey(objShape.ID) Then
            shapeCollection.Add(objShape.ID, objShape)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same rule for connections. An added connection can only be rendered if both its FromID and
    ''' ToID name shapes that are present when RenderHTML runs.
    ''' </summary>
    Public Function AddConnection(ByVal objConnection As LayoutConnection) As Boolean
        If Not connectionCollection.ContainsKey(objConnection.ID) Then
            connectionCollection.Add(objConnection.ID, objConnection)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Removes the entry only from the server table; the page changes on the next RenderHTML.
    ''' Returns False for an unknown ID.
    ''' </summary>
    Public Function removeConnection(ByVal connectionID As String) As Boolean
        If connectionCollection.ContainsKey(connectionID) Then
            connectionCollection.Remove(connectionID)
            Return True
        Else
            Return False
        End If
    End Function

    Public Function removeShape(ByVal shapeID As String) As Boolean
        Return False
    End Function


    ''' <summary>
    ''' Fills the tables from strXML: every /layout/shapes/shape first, then every
    ''' /layout/connections/connection. Required attributes are read without checks. A missing one
    ''' (for shapes id, name, type, posX, posY, img, dialogURL; for connections ID, fromID, toID,
    ''' type, name, img, dialogURL) throws NullReferenceException. overImg, borderColor and
    ''' borderWidth are optional. Calling it again adds to the existing tables.
    ''' </summary>
    Public Sub ParseXML()

        Dim xmlDoc As New System.Xml.XmlDocument
        Dim strCmd As New StringBuilder
        ' LoadXml throws XmlException for malformed text, before any shape is added.
        xmlDoc.LoadXml(strXML)


        Dim xmlNodeList As XmlNodeList = xmlDoc.SelectNodes("/layout/shapes/shape")
        Dim oNode As XmlNode
        Dim objShape As LayoutShape

        For Each oNode In xmlNodeList
            objShape = New LayoutShape
            objShape.ID = oNode.Attributes("id").Value
            objShape.Name = oNode.Attributes("name").Value
            objShape.Type = oNode.Attributes("type").Value
            ' Positions stay strings here. They are converted to numbers only during rendering,
            ' where non-numeric text fails.
            objShape.PosX = oNode.Attributes("posX").Value
            objShape.PosY = oNode.Attributes("posY").Value
            objShape.Img = oNode.Attributes("img").Value
            objShape.DialogURL = oNode.Attributes("dialogURL").Value
            If Not IsNothing(oNode.Attributes("overImg")) Then
                objShape.OverLayImg = oNode.Attributes("overImg").Value
            End If
            If Not IsNothing(oNode.Attributes("borderColor")) Then
                objShape.BorderColor = oNode.Attributes("borderColor").Value
            End If

            If Not IsNothing(oNode.Attributes("borderWidth")) Then
                ' borderWidth must be an integer string: "2" gives 2, while "2px" throws
                ' InvalidCastException.
                objShape.BorderWidth = CType(oNode.Attributes("borderWidth").Value, Integer)
            End If

            ' Only child elements named customAttribute are used, and each needs name and value
            ' attributes; other children are ignored.
            If oNode.HasChildNodes Then
                Dim oChildList As XmlNodeList = oNode.ChildNodes()
                Dim oChildNode As XmlNode
                For Each oChildNode In oChildList

                    If oChildNode.Name = "customAttribute" Then

                        Dim newKey As String = String.Empty
                        Dim newValue As String = String.Empty
                        newKey = oChildNode.Attributes("name").Value
                        newValue = oChildNode.Attributes("value").Value
                        objShape.customAttribute.Add(newKey, newValue)
                    End If
                Next

            End If

            AddShape(objShape)
        Next

        xmlNodeList = xmlDoc.SelectNodes("/layout/connections/connection")
        Dim objConnection As LayoutConnection

        For Each oNode In xmlNodeList
            objConnection = New LayoutConnection
            ' XML attribute names are case-sensitive, so connection ids are read from an attribute
            ' spelled ID, unlike the id attribute on shapes.
            objConnection.ID = oNode.Attributes("ID").Value
            objConnection.FromID = oNode.Attributes("fromID").Value
            objConnection.ToID = oNode.Attributes("toID").Value
            objConnection.Type = oNode.Attributes("type").Value
            objConnection.Name = oNode.Attributes("name").Value
            objConnection.Img = oNode.Attributes("img").Value
            objConnection.DialogURL = oNode.Attributes("dialogURL").Value
            If Not IsNothing(oNode.Attributes("borderColor")) Then
                objConnection.BorderColor = oNode.Attributes("borderColor").Value
            End If

            If Not IsNothing(oNode.Attributes("borderWidth")) Then
                objConnection.BorderWidth = CType(oNode.Attributes("borderWidth").Value, Integer)
            End If

            If oNode.HasChildNodes Then
                Dim oChildList As XmlNodeList = oNode.ChildNodes()
                Dim oChildNode As XmlNode
                For Each oChildNode In oChildList
                    If oChildNode.Name = "customAttribute" Then
                        Dim newKey As String = String.Empty
                        Dim newValue As String = String.Empty
                        newKey = oChildNode.Attributes("name").Value
                        newValue = oChildNode.Attributes("value").Value
                        objConnection.customAttribute.Add(newKey, newValue)
                    End If
                Next
            End If
            ' The result is ignored, so for a duplicate ID the first connection is kept.
            AddConnection(objConnection)
        Next

    End Sub

    ''' <summary>
    ''' Registration happens here, late in the page lifecycle, so property values set during Load
    ''' still shape the generated script. Any exception is rethrown wrapped, with the original kept
    ''' as the inner exception.
    ''' </summary>
    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        Try
            LoadJavaScript()
        Catch exp As Exception
            Throw New Exception(exp.Message, exp)
        End Try
    End Sub

    ''' <summary>
    ''' Captures the request, opens the resource manager, sets the locale from the Accept-Language
    ''' header and loads four strings for the session. It relies on HttpContext.Current and its
    ''' Session.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As System.EventArgs)

        Dim oGlobal As New Globalization
        _oReq = System.Web.HttpContext.Current.Request
        _oRes = New ResourceManager("Albezo.Controls.Layout_Template", GetType(LayoutPanel).Assembly)

        With oGlobal
            .CP_SetLocale(_oReq.ServerVariables("HTTP_ACCEPT_LANGUAGE"))
            ' The four keys requested here are exactly the ones BuildHTML looks up.
            m_hColStrings = .GetStrings(.LangId, .CodeId, System.Web.HttpContext.Current.Session, _
                New String() {"42297", "40011", "42298", "42299"})
        End With

    End Sub

    ''' <summary>
    ''' Writes BuildHTML's output in place of the standard WebControl rendering, so no outer tag and
    ''' none of the WebControl style properties are emitted.
    ''' </summary>
    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
        Try
            output.Write(BuildHTML)
        Catch exp As Exception
            Throw New Exception(exp.Message, exp)
        End Try

    End Sub

    ''' <summary>
    ''' Concatenates three resource strings: the layout template with shapes, localized labels and
    ''' sizes substituted, then the legend, then the on-load script. Replace changes every
    ''' occurrence of a placeholder. If a resource is missing, GetString returns Nothing and Trim
    ''' throws.
    ''' </summary>
    Private Function BuildHTML() As String
        Dim strScript As String = String.Empty
        Dim strLegendHTML As String = String.Empty
        Dim strTemp As String = String.Empty

        strTemp = _oRes.GetString("Layout-Template").Trim()

        ' [SHAPE_DIVS] goes in first, so the replacements after it also act on the inserted shape
        ' markup; a shape named [None] would be rewritten too.
        strTemp = strTemp.Replace("[SHAPE_DIVS]", ShapeDiv)
        ' A missing key gives Nothing, which makes Replace remove the placeholder.
        strTemp = strTemp.Replace("[Filter]", CType(m_hColStrings.Item("42297"), String))
        strTemp = strTemp.Replace("[Cancel]", CType(m_hColStrings.Item("40011"), String))
        strTemp = strTemp.Replace("[Select All]", CType(m_hColStrings.Item("42298"), String))
        strTemp = strTemp.Replace("[Unselect All]", CType(m_hColStrings.Item("42299"), String))
        strTemp = strTemp.Replace("[Portrait]", PortraitText)
        strTemp = strTemp.Replace("[Landscape]", LandscapeText)
        strTemp = strTemp.Replace("[None]", NoneText)
        strTemp = strTemp.Replace("[Enable]", EnableText)
        strTemp = strTemp.Replace("[PanelHeight]", PanelHeight)
        strTemp = strTemp.Replace("[SCROLLUP_IMG]", Utility.GetRelativePathByRootPath(_oReq, CONSTSCROLLUPIMGPATH))
        strTemp = strTemp.Replace("[SCROLLDOWN_IMG]", Utility.GetRelativePathByRootPath(_oReq, CONSTSCROLLDOWNIMGPATH))

        strLegendHTML = _oRes.GetString("Layout-Legend")
        strLegendHTML = strLegendHTML.Trim()

        If LegendOn Then
            strLegendHTML = strLegendHTML.Replace("[Layout_Legend]", LegendStr)
        Else
            ' With the legend off, the placeholder is blanked but the rest of the legend template
            ' is still written.
            strLegendHTML = strLegendHTML.Replace("[Layout_Legend]", String.Empty)
        End If

        strScript = _oRes.GetString("OnLoadDiagram-Script")
        strScript = strScript.Trim()

        'replace the placeholders with the real values from the UserControl
        strScript = strScript.Replace("[ONLOAD_SCRIPT]", OnLoadScript)

        ' The on-load script comes last, after both the template and the legend.
        Return strTemp + strLegendHTML + strScript
    End Function
End Class
