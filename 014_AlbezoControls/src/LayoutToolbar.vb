' Renders the HTML toolbar for a layout editor. The toolbar is one table row: first the built-in
' command buttons, each switched on or off by a view-state flag, then any draggable icons the
' caller supplies. ToolbarShape builds a single img tag from an image URL and the attributes added
' to it. LayoutToolbar collects those shapes through AddIcon and writes each one into its own cell
' during Render. The request is captured in OnInit and used later to resolve image paths, so
' Render relies on OnInit having run first. The markup calls client functions by name; of these,
' only CPPrintPanel is defined here.
Imports Albezo.CommonServices
Imports System.Web
Imports System.Web.UI


''' <summary>
''' Defines a shape of the layout
''' </summary>
''' <remarks></remarks>
Public Class LayoutShape
    ''' <summary>
    ''' Plain public fields with no behaviour; positions and images are held as strings, so any
    ''' numeric parsing happens in whatever code reads them.
    ''' </summary>
    Public ID As String
    Public Name As String
    Public Type As String
    Public PosX As String
    Public PosY As String
    Public Img As String
    Public OverLayImg As String
    Public BorderColor As String
    Public BorderWidth As Integer
    Public DialogURL As String
    ''' <summary>
    ''' The 53 passed to the Hashtable is only an initial capacity hint, not a limit on how many
    ''' custom attributes can be stored.
    ''' </summary>
    Public customAttribute As New Hashtable(53)
End Class


''' <summary>
''' Defines a shape on the toolbar
''' </summary>
''' <remarks></remarks>
Public Class ToolbarShape
    ' Private member varibles 
    Private strImageURL As String
    ''' <summary>
    ''' Attributes are keyed by name, and a Hashtable enumerates in hash order rather than insertion
    ''' order, so Render may emit them in any order.
    ''' </summary>
    Private htAttribute As New Hashtable
    ''' <summary>
    ''' Initialize the toolbar shape with a image url
    ''' </summary>
    ''' <param name="strURL">The URL to the image used to the representh the shape</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal strURL As String)
        ' The URL is stored exactly as given and later placed directly into the src attribute.
        strImageURL = strURL
    End Sub
    ''' <summary>
    ''' Adds attribute to the toolbar shape.
    ''' </summary>
    ''' <param name="strAttributeName">The attribute name</param>
    ''' <param name="strAttributeValue">The attribute value</param>
    ''' <remarks></remarks>
    Public Sub AddAttribute(ByVal strAttributeName As String, ByVal strAttributeValue As String)
        ' Hashtable.Add throws ArgumentException when the same name is added twice and
        ' ArgumentNullException for a Nothing name, so each attribute can be set only once per
        ' shape.
        htAttribute.Add(strAttributeName, strAttributeValue)
    End Sub
    ''' <summary>
    ''' Render the toolbar shape.
    ''' </summary>
    ''' <returns>String containing HTML for the toolbar shape.</returns>
    ''' <remarks></remarks>
    Public Function Render() As String
        ' 500 is only the starting buffer size; the builder grows if the attributes need more
        ' room.
        Dim sb As New System.Text.StringBuilder(500)
        Dim strKey As String = String.Empty

        sb.AppendFormat("<img src=""{0}"" ", strImageURL)
        ' Each entry becomes name = "value". A value added as Nothing is accepted by the Hashtable
        ' but makes ToString throw here, during Render. Example: New ToolbarShape("a.gif") with
        ' AddAttribute("id","s1") yields <img src="a.gif"  id = "s1"  ondragstart=... />.
        For Each strKey In htAttribute.Keys
            sb.AppendFormat(" {0} = ""{1}"" ", strKey, htAttribute(strKey).ToString)
        Next
        ' The drag and mouse handlers are appended after the caller's attributes for every shape.
        ' If the caller adds an attribute with one of these names, both copies appear in the tag.
        sb.Append(" ondragstart=""startDrag();"" ondragend=""endDrag();"" ")
        sb.Append(" align=""absmiddle"" onmouseover=""onOverShape(this);"" onMouseOut=""onOutShape(this);"" ")
        sb.Append(" onmousedown=""onDownShape(this);"" onmouseup=""onOverShape(this);"" ")
        sb.Append(" />")
        Return sb.ToString
    End Function
End Class


''' <summary>
''' Toolbar control for Layout
''' </summary>
''' <remarks></remarks>
<ToolboxData("<{0}:LayoutToolbar runat=server></{0}:LayoutToolbar>")> Public Class LayoutToolbar
    Inherits System.Web.UI.WebControls.WebControl

    ''' <summary>
    ''' Set only in OnInit. Render passes it to Utility.GetRelativePathByRootPath for every built-in
    ''' button image, so rendering before OnInit would pass Nothing.
    ''' </summary>
    Private _oReq As HttpRequest
    ''' <summary>
    ''' Holds ToolbarShape objects in AddIcon order. The list is not kept in view state, so icons
    ''' must be added again on each request before Render.
    ''' </summary>
    Protected iconList As New ArrayList

    ''' <summary>
    ''' Adds a shape to the toolbar
    ''' </summary>
    ''' <param name="newIcon"></param>
    ''' <remarks></remarks>
    Public Sub AddIcon(ByVal newIcon As ToolbarShape)
        iconList.Add(newIcon)
    End Sub

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        ' Takes the current request once, so path resolution in Render does not need HttpContext
        ' again.
        _oReq = HttpContext.Current.Request
        MyBase.OnInit(e)
    End Sub

    Public Property ShowGrid() As Boolean
        Get
            If ViewState("ShowGrid") Is Nothing Then
                Return True
            Else
                Return CBool(ViewState("ShowGrid"))
            End If
        End Get
        Set(ByVal Value As Boolean)
            ViewState("ShowGrid") = Value
        End Set
    End Property

    Public Property ShowPrint() As Boolean
        Get
            If ViewState("ShowPrint") Is Nothing Then
                Return True
            Else
                Return CBool(ViewState("ShowPrint"))
            End If
        End Get
        Set(ByVal Value As Boolean)
            ViewState("ShowPrint") = Value
        End Set
    End Property


    Public Property ShowFilter() As Boolean
        Get
            If ViewState("ShowFilter") Is Nothing Then
                Return True
            Else
                Return CBool(ViewState("ShowFilter"))
            End If
        End Get
        Set(ByVal Value As Boolean)
            ViewState("ShowFilter") = Value
        End Set
    End Property

    Public Property ShowConnection() As Boolean
        Get
            If ViewState("ShowConnection") Is Nothing Then
                Return True
            Else
                Return CBool(ViewState("ShowConnection"))
            End If
        End Get
        Set(ByVal Value As Boolean)
            ViewState("ShowConnection") = Value
        End Set
    End Property

    ''' <summary>
    ''' Controls the save button, whose click calls layoutControl_OnSave; like the other flags it
    ''' defaults to True.
    ''' </summary>
    Public Property EnableSaveHook() As Boolean
        Get
            If ViewState("EnableSaveHook") Is Nothing Then
                Return True
            Else
                Return CBool(ViewState("EnableSaveHook"))
            End If
        End Get
        Set(ByVal Value As Boolean)
            ViewState("EnableSaveHook") = Value
        End Set
    End Property

    ''' <summary>
    ''' Button captions are written into each image's alt attribute as they are.
    ''' </summary>
    Public Property SaveText() As String
        Get
            If ViewState("SaveText") Is Nothing Then
                Return "Save"
            Else
                Return CStr(ViewState("SaveText"))
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("SaveText") = Value
        End Set
    End Property

    Public Property ShowGridText() As String
        Get
            If ViewState("ShowGridText") Is Nothing Then
                Return "Show Grid"
            Else
                Return CStr(ViewState("ShowGridText"))
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("ShowGridText") = Value
        End Set
    End Property

    Public Property PrintText() As String
        Get
            If ViewState("PrintText") Is Nothing Then
                Return "Print"
            Else
                Return CStr(ViewState("PrintText"))
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("PrintText") = Value
        End Set
    End Property

    Public Property FilterText() As String
        Get
            If ViewState("FilterText") Is Nothing Then
                Return "Filter"
            Else
                Return CStr(ViewState("FilterText"))
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("FilterText") = Value
        End Set
    End Property

    Public Property ShowConnectionText() As String
        Get
            If ViewState("ShowConnectionText") Is Nothing Then
                Return "Show Connection"
            Else
                Return CStr(ViewState("ShowConnectionText"))
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("ShowConnectionText") = Value
        End Set
    End Property

    ''' <summary>
    ''' Gates the print-area toggle button independently of ShowPrint.
    ''' </summary>
    Public Property ShowPrintArea() As Boolean
        Get
            If ViewState("ShowPrintArea") Is Nothing Then
                Return True
            Else
                Return CBool(ViewState("ShowPrintArea"))
            End If
        End Get
        Set(ByVal Value As Boolean)
            ViewState("ShowPrintArea") = Value
        End Set
    End Property

    Public Property ShowPrintAreaText() As String
        Get
            If ViewState("ShowPrintAreaText") Is Nothing Then
                Return "Show Print Area"
            Else
                Return CStr(ViewState("ShowPrintAreaText"))
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("ShowPrintAreaText") = Value
        End Set
    End Property

    ''' <summary>
    ''' Gates the zoom drop-down.
    ''' </summary>
    Public Property ShowZooming() As Boolean
        Get
            If ViewState("ShowZooming") Is Nothing Then
                Return True
            Else
                Return CBool(ViewState("ShowZooming"))
            End If
        End Get
        Set(ByVal Value As Boolean)
            ViewState("ShowZooming") = Value
        End Set
    End Property


    ''' <summary>
    ''' Renders the toolbar
    ''' </summary>
    ''' <param name="output"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub Render(ByVal output As HtmlTextWriter)
        Dim shape As ToolbarShape
        Dim result As New System.Text.StringBuilder(5000)

        ' ShowPrint gates both this CPPrintPanel script and the print button further down, so
        ' switching it off removes both together.
        If ShowPrint Then
            ' Print 
            result.AppendFormat("<script language=""javascript"">{0}", vbNewLine)
            result.AppendFormat("function CPPrintPanel(){0}", vbNewLine)
            result.AppendFormat("{{ {0}", vbNewLine)
            result.AppendFormat("   window.print();{0}", vbNewLine)
            result.AppendFormat("}} {0}", vbNewLine)
            result.AppendFormat("</script>{0}", vbNewLine)
        End If

        ' These before/after print scripts are written whatever the flags are; they hide the table
        ' by its id toolbarTable while the page prints and show it again afterwards.
        result.AppendFormat("<script event=""onbeforeprint"" for=""window"">{0}", vbNewLine)
        result.AppendFormat("   toolbarTable.style.display = ""none"";{0}", vbNewLine)
        result.AppendFormat("</script>{0}", vbNewLine)
        result.AppendFormat("<script event=""onafterprint"" for=""window"">{0}", vbNewLine)
        result.AppendFormat("   toolbarTable.style.display = ""block"";{0}", vbNewLine)
        result.AppendFormat("</script>{0}", vbNewLine)

        ' The id toolbarTable here is the name the print scripts above refer to.
        result.AppendFormat("<table id=""toolbarTable"" border=""0"" cellspacing=""0"" cellpadding=""0"" class=""shapetable"">{0}", vbNewLine)
        result.Append("<tr>")
        ' Built-in buttons always appear in this order: save, grid, print, filter, connection,
        ' print area, zoom. Each gets its own 20-pixel cell.
        If EnableSaveHook Then
            result.AppendFormat("<td width=""20"" class=""ShapeDefault"">{0}", vbNewLine)
            ' Image paths are given from the site root and converted relative to the current
            ' request, so they resolve from any page depth.
            result.AppendFormat("<img style=""cursor:pointer"" src=""{0}"" alt=""{1}"" onclick=""javascript:layoutControl_OnSave();"" align=absmiddle />{2}", Utility.GetRelativePathByRootPath(_oReq, "/Images/Workflow/save.gif"), SaveText, vbNewLine)
            result.AppendFormat("</td>{0}", vbNewLine)
        End If
        If ShowGrid Then
            result.AppendFormat("<td width=""20"" class=""ShapeDefault"">{0}", vbNewLine)
            result.AppendFormat("<img style=""cursor:pointer"" src=""{0}"" alt=""{1}"" onclick=""javascript:ShowHideGrid()"" align=absmiddle />{2}", Utility.GetRelativePathByRootPath(_oReq, "/Images/Workflow/grid.gif"), ShowGridText, vbNewLine)
            result.AppendFormat("</td>{0}", vbNewLine)
        End If
        If ShowPrint Then
            result.AppendFormat("<td width=""20"" class=""ShapeDefault"">{0}", vbNewLine)
            ' Calls CPPrintPanel, which is only emitted when ShowPrint is True — the same
            ' condition that guards this button.
            result.AppendFormat("<img style=""cursor:pointer"" src=""{0}"" alt=""{1}"" onclick=""CPPrintPanel();"" align=absmiddle />{2}", Utility.GetRelativePathByRootPath(_oReq, "/Images/ToolBar/Print.gif"), PrintText, vbNewLine)
            result.AppendFormat("</td>{0}", vbNewLine)
        End If
        If ShowFilter Then
            result.AppendFormat("<td width=""20"" class=""ShapeDefault"">{0}", vbNewLine)
            result.AppendFormat("<img style=""cursor:pointer"" src=""{0}"" alt=""{1}"" onclick=""javascript:openFilterDiv()"" align=absmiddle />{2}", Utility.GetRelativePathByRootPath(_oReq, "/Images/Workflow/filter.gif"), FilterText, vbNewLine)
            result.AppendFormat("</td>{0}", vbNewLine)
        End If
        If ShowConnection Then
            result.AppendFormat("<td width=""20"" class=""ShapeDefault"">{0}", vbNewLine)
            result.AppendFormat("<img style=""cursor:pointer"" src=""{0}"" alt=""{1}"" onclick=""javascript:toogleShowConnection()"" align=absmiddle />{2}", Utility.GetRelativePathByRootPath(_oReq, "/Images/Workflow/connectionToggle.gif"), ShowConnectionText, vbNewLine)
            result.AppendFormat("</td>{0}", vbNewLine)
        End If
        If ShowPrintArea Then
            result.AppendFormat("<td width=""20"" class=""ShapeDefault"">{0}", vbNewLine)
            result.AppendFormat("<img style=""cursor:pointer"" src=""{0}"" alt=""{1}"" onclick=""javascript:togglePrintAreaDiv()"" align=absmiddle />{2}", Utility.GetRelativePathByRootPath(_oReq, "/Images/Workflow/PrintArea.gif"), ShowPrintAreaText, vbNewLine)
            result.AppendFormat("</td>{0}", vbNewLine)
        End If
        ' The select's id and name are both zoomSel.
        If ShowZooming Then
            result.AppendFormat("<td width=""20"" class=""ShapeDefault"">{0}", vbNewLine)
            ' Offers 400 down to 50 percent, with 100 selected on every render; the choice is not
            ' posted back into any property here.
            result.AppendFormat("   <select id=""zoomSel"" name=""zoomSel"" onchange=""changeZoom()"" >{0}", vbNewLine)
            result.AppendFormat("       <option value=""400"">400%</option>{0}", vbNewLine)
            result.AppendFormat("       <option value=""300"">300%</option>{0}", vbNewLine)
            result.AppendFormat("       <option value=""200"">200%</option>{0}", vbNewLine)
            result.AppendFormat("       <option value=""150"">150%</option>{0}", vbNewLine)
            result.AppendFormat("       <option value=""100"" selected>100%</option>{0}", vbNewLine)
            result.AppendFormat("       <option value=""75"">75%</option>{0}", vbNewLine)
            result.AppendFormat("       <option value=""50"">50%</option>{0}", vbNewLine)
            result.AppendFormat("   </select>{0}", vbNewLine)
            result.AppendFormat("</td>{0}", vbNewLine)
        End If
        ' The separator cell is always written, even when no built-in buttons or icons are shown.
        result.Append("<td width=""5""><div class=""verticalLine""></div></td>")

        ' Right side - the added icons 
        For Each shape In iconList
            ' Each added icon gets its own cell, in the order AddIcon was called.
            result.AppendFormat("<td width=""20"" class=""ShapeDefault"">{0}", vbNewLine)
            result.Append(shape.Render)
            result.AppendFormat("</td>{0}", vbNewLine)
        Next
        ' A trailing cell with no fixed width, written even when iconList is empty.
        result.Append("<td class=""shapedefault"">&nbsp;</td>")

        result.Append("</tr>")
        result.Append("</table>")
        ' The whole toolbar is built in memory and written in one call. Because MyBase.Render is
        ' not called, WebControl's own outer tag and its style attributes are not emitted.
        output.Write(result.ToString())

    End Sub

End Class
