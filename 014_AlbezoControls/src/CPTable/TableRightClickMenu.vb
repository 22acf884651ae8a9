' Builds the markup for a right-click menu that script shows on the client. TableRightClickMenu
' holds layout settings and one root CPMenu. CPMenu keeps its CPMenuItem entries in the order they
' were added, and each item renders one table row, recursing into its own CPMenu when a submenu is
' attached. ToHTML runs Display first, which resolves the script and spacer paths and renders the
' item table. It then wraps that table in a hidden, absolutely positioned div, writes a hidden
' parameter block and emits the script include and loader call. The control id flows down to every
' item and names the element ids and a script variable.
Imports System
Imports System.Web
Imports System.Text

Namespace CPTable

    Public Class TableRightClickMenu
        ''' <summary>
        ''' Root menu; fill it through Add before calling ToHTML, since ToHTML renders whatever
        ''' items it holds at that moment.
        ''' </summary>
        Public Menu As New CPMenu
        Private _sMenuHTML As String
        Private _sMenuStyle As String
        Private _sOnMouseOverClassName As String = "actionMenuOver"
        ''' <summary>
        ''' Besides going into the parameter block, this class name is handed to every non-section
        ''' item div as its CSS class.
        ''' </summary>
        Private _sOnMouseOutClassName As String = "actionMenuOut"
        Private _iWidth As Integer = 200
        Private _iItems As Integer
        Private _sControlId As String
        ''' <summary>
        ''' Given relative to the application root; Display replaces it with the result of
        ''' Table.GetRelativePathByRootPath for AppPath and CurrentFile, so set those two before
        ''' rendering.
        ''' </summary>
        Private _sJsFileName As String = "/JS/CPRightClickmenu.js"
        Private _sImgSpace As String = "/Images/spacer.gif"
        Private m_sAppPath As String
        Private m_sCurrentFile As String

        Public WriteOnly Property AppPath() As String
            Set(ByVal Value As String)
                m_sAppPath = Value
            End Set
        End Property

        Public WriteOnly Property CurrentFile() As String
            Set(ByVal Value As String)
                m_sCurrentFile = Value
            End Set
        End Property

        Public WriteOnly Property JsFileName() As String
            Set(ByVal Value As String)
                _sJsFileName = Value
            End Set
        End Property

        Public WriteOnly Property ImgSpace() As String
            Set(ByVal Value As String)
                _sImgSpace = Value
            End Set
        End Property

        Public WriteOnly Property OnMouseOverClassName() As String
            Set(ByVal Value As String)
                _sOnMouseOverClassName = Value
            End Set
        End Property

        Public WriteOnly Property OnMouseOutClassName() As String
            Set(ByVal Value As String)
                _sOnMouseOutClassName = Value
            End Set
        End Property

        Public WriteOnly Property Width() As Integer
            Set(ByVal Value As Integer)
                _iWidth = Value
            End Set
        End Property

        Public WriteOnly Property ControlId() As String
            Set(ByVal Value As String)
                _sControlId = Value
                ' Pushed into the root menu at once because CPMenu.Add copies the menu's id into
                ' each item when it is added; items added before this setter runs keep the id the
                ' menu had then.
                Menu.ControlId = value
            End Set
        End Property

        ''' <summary>
        ''' Calls Display to fill _sMenuStyle and _sMenuHTML, then concatenates the outer menu div,
        ''' the hidden parameter block and the two script tags into one string.
        ''' </summary>
        Public Function ToHTML() As String
            Dim sb As New StringBuilder
            Me.Display()

            ' With ControlId "grid1" the menu div gets id "grid1_CPRCM_Menu" and cid "grid1"; its
            ' style starts with the background colour and then the hidden, absolute style from
            ' CreateMenuStyle.
            sb.Append("<div id=""" & Me._sControlId & "_CPRCM_Menu"" cid=""" & Me._sControlId & """ onblur='try {CPRCMPageOnClick(""" & Me._sControlId & """);} catch(err){}' style =""BACKGROUND-COLOR:#d6dff7;" & Me._sMenuStyle & """>")
            sb.Append(ControlChars.Lf)
            sb.Append(Me._sMenuHTML)
            sb.Append(ControlChars.Lf)
            sb.Append("</div>")

            ' With ControlId "grid1" this id is "grid1CPRCM_Params", with no underscore before
            ' CPRCM. The child divs carry no names, so only their order tells them apart: over
            ' class, out class, width, spacer path, then an empty entry.
            sb.Append("<div id='" & Me._sControlId & "CPRCM_Params' style=""DISPLAY:none"">" & ControlChars.Lf)
            sb.Append("<div>" & Me._sOnMouseOverClassName & "</div>" & ControlChars.Lf)
            sb.Append("<div>" & Me._sOnMouseOutClassName & "</div>" & ControlChars.Lf)
            sb.Append("<div>" & Me._iWidth.ToString & "</div>" & ControlChars.Lf)
            sb.Append("<div>" & Me._sImgSpace & "</div>" & ControlChars.Lf)
            sb.Append("<div></div>" & ControlChars.Lf)
            sb.Append("</div>" & ControlChars.Lf)


            sb.Append("<script language=javascript src=""" & Me._sJsFileName & """></script>" & ControlChars.Lf)

            sb.Append("<script language=""javascript"">" & ControlChars.Lf)
            ' The control id becomes part of a script identifier here, so it must be usable inside
            ' a variable name; the object is declared before the loader call that receives the
            ' same id.
            sb.Append("var " & Me._sControlId & "_CPRCM_cParams = new Object();" & ControlChars.Lf)
            sb.Append("_CPRCM_loadClientParams('" & Me._sControlId & "');" & ControlChars.Lf)
            sb.Append("</script>" & ControlChars.Lf)
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Resolves paths, syncs the control id into the root menu, builds the outer style and
        ''' renders the item table into _sMenuHTML; ToHTML calls it, so callers need not.
        ''' </summary>
        Public Sub Display()
            Dim sb As New StringBuilder
            ' Each call overwrites the stored path with the converted one, and the spacer path
            ' computed here is what the item rows use for their delimiter images.
            _sJsFileName = Table.GetRelativePathByRootPath(m_sAppPath, m_sCurrentFile, _sJsFileName)
            _sImgSpace = Table.GetRelativePathByRootPath(m_sAppPath, m_sCurrentFile, _sImgSpace)
            Menu.ControlId = _sControlId
            _sMenuStyle = CreateMenuStyle(_iWidth)

            'create menu html
            _sMenuHTML = Menu.ToHTML(_sImgSpace, _sOnMouseOutClassName)

        End Sub

        ''' <summary>
        ''' For the default width 200 this returns "position:absolute;display:none;WIDTH:200px;"
        ''' followed by gray 1px borders; display:none keeps the menu hidden until script shows it.
        ''' </summary>
        Protected Function CreateMenuStyle(ByVal width As Integer) As String
            Dim sb As New StringBuilder
            sb.Append("position:absolute;display:none;WIDTH:")
            sb.Append(width.ToString)
            sb.Append("px;")
            sb.Append("BORDER-RIGHT:1px gray solid;BORDER-TOP:1px gray solid; BORDER-LEFT:1px gray solid;BORDER-BOTTOM:1px gray solid;")
            Return sb.ToString
        End Function

        ''' <summary>
        ''' An ordered list of menu items that renders as one table; also used as the submenu
        ''' attached to an item.
        ''' </summary>
        Public Class CPMenu
            Public MenuItems As Hashtable
            Private _bHasSubMenu As Boolean = False
            Private _imcounter As Integer = 0
            Private _sControlId As String
            Private _MenuType As Short = 0
            Private _iWidth As Integer

            Public WriteOnly Property MenuType() As Short
                Set(ByVal Value As Short)
                    _MenuType = Value
                End Set
            End Property

            Public WriteOnly Property Width() As Integer
                Set(ByVal Value As Integer)
                    _iWidth = Value
                End Set
            End Property
            Public ReadOnly Property HasSubMenu() As Boolean
                Get
                    Return _bHasSubMenu
                End Get
            End Property

            Public WriteOnly Property ControlId() As String
                Set(ByVal Value As String)
                    _sControlId = Value
                End Set
            End Property

            ''' <summary>
            ''' Creates the table on first use, stores the item under the next counter value and
            ''' stamps it with the menu's current control id.
            ''' </summary>
            Public Function Add(ByRef mitem As CPMenuItem) As Boolean
                If MenuItems Is Nothing Then MenuItems = New Hashtable
                ' Hashtable does not keep insertion order, so keys 0, 1, 2 and so on let ToHTML
                ' walk the items back in the order they were added.
                MenuItems.Add(_imcounter, mitem)
                mitem.ControlId = _sControlId
                _imcounter = _imcounter + 1

            End Function

            Public Function ToHTML(ByVal ImgSpace As String, ByVal styleName As String) As String
                Dim i As Integer
                Dim sb As New StringBuilder

                ' A mouse-down anywhere in the table calls the client handler with this menu's
                ' control id.
                sb.Append("<table bgColor='#eeeeee' onmousedown='_CPRCM_onMouseClick(""" & Me._sControlId & """, null, event)' width='99%'  border='0' cellpadding='0' cellspacing='0' style='MARGIN: 2px'>")
                ' When nothing was added the counter is 0, the loop does not run and the table is
                ' empty, even though MenuItems is still Nothing.
                For i = 0 To _imcounter - 1
                    ' Hashtable returns Object, so this ToHTML call is late-bound and resolves to
                    ' CPMenuItem.ToHTML at run time.
                    sb.Append(MenuItems.Item(i).ToHTML(ImgSpace, styleName))
                Next

                sb.Append("</table>")
                Return sb.ToString
            End Function

            Public Function CreateMenuStyle() As String
                Dim sb As New StringBuilder
                ' Uses this menu's _iWidth, which stays 0 unless Width is set, giving
                ' "WIDTH:0px;"; borders use the default colour rather than gray.
                sb.Append("position:absolute;display:none;WIDTH:" + _iWidth.ToString + "px;")
                sb.Append("BORDER-RIGHT:1px solid;BORDER-TOP:1px solid; BORDER-LEFT:1px solid;BORDER-BOTTOM:1px solid;")
                Return sb.ToString
            End Function

        End Class

        ''' <summary>
        ''' One menu row: a delimiter line, a section heading or a normal entry, optionally holding
        ''' a nested CPMenu.
        ''' </summary>
        Public Class CPMenuItem
            Public Submenu As CPMenu
            Private _bCheckbox As Boolean = False
            Private _bChecked As Boolean = False
            Private _sText As String
            Private _sId As String
            Private _sImageUrl As String
            Private _bHasSubMenu As Boolean
            Private _bDelimiter As Boolean = False
            Private _bEnable As Boolean = True
            Private _bVisible As Boolean = True
            Private _sControlId As String
            Private _bSectionItem As Boolean = False

            Public WriteOnly Property SectionItem() As Boolean
                Set(ByVal Value As Boolean)
                    _bSectionItem = Value
                End Set
            End Property

            Public WriteOnly Property ControlId() As String
                Set(ByVal Value As String)
                    _sControlId = Value
                End Set
            End Property
            Public WriteOnly Property Checkbox() As Boolean
                Set(ByVal Value As Boolean)
                    _bCheckbox = Value
                End Set
            End Property

            Public WriteOnly Property Checked() As Boolean
                Set(ByVal Value As Boolean)
                    _bChecked = Value
                End Set
            End Property

            Public Property Text() As String
                Get
                    Return _sText
                End Get
                Set(ByVal Value As String)
                    _sText = Value
                End Set
            End Property

            Public Property ID() As String
                Get
                    Return _sId
                End Get
                Set(ByVal Value As String)
                    _sId = Value
                End Set
            End Property

            Public Property ImageUrl() As String
                Get
                    Return _sImageUrl
                End Get
                Set(ByVal Value As String)
                    _sImageUrl = Value
                End Set
            End Property

            Public WriteOnly Property Delimiter() As Boolean
                Set(ByVal Value As Boolean)
                    _bDelimiter = Value
                End Set
            End Property

            Public WriteOnly Property Enable() As Boolean
                Set(ByVal Value As Boolean)
                    _bEnable = Value
                End Set
            End Property

            Public WriteOnly Property Visible() As Boolean
                Set(ByVal Value As Boolean)
                    _bVisible = Value
                End Set
            End Property

            Public Sub New()

            End Sub

            ''' <summary>
            ''' Section maps to the section-heading flag and Line to the delimiter flag; both
            ''' default to False, giving a normal entry.
            ''' </summary>
            Public Sub New(ByVal Id As String, ByVal Text As String, Optional ByVal Section As Boolean = False, Optional ByVal Line As Boolean = False)
                _sId = Id
                _sText = Text
                _bSectionItem = Section
                _bDelimiter = Line
            End Sub
            ''' <summary>
            ''' Sets the flag that makes ToHTML mark the cell subm='1' and render the submenu inside
            ''' it; CleanSubMenu clears both together.
            ''' </summary>
            Public Sub SetSubMenu(ByVal m As CPMenu)

                Me.Submenu = m
                Me._bHasSubMenu = True
            End Sub

            Public Sub CleanSubMenu()
                Me.Submenu = Nothing
                Me._bHasSubMenu = False
            End Sub

            ''' <summary>
            ''' Delimiter items render only a thin line row and ignore text, submenu and enable
            ''' state; other items render a hoverable cell holding an optional submenu div and a
            ''' text div.
            ''' </summary>
            Public Function ToHTML(ByVal ImgSpace As String, ByVal styleName As String) As String
                Dim ret As String
                Dim sb As New StringBuilder
                If Me._bDelimiter Then
                    sb.Append("<tr")
                    If Not Me._bVisible Then
                        ' A hidden delimiter also gets a 1px height alongside display:none.
                        sb.Append(" style='Height:1px;display:none'")
                    End If
                    sb.Append(" id='" & _sId & "'>")
                    ' The spacer image is stretched to 99% width and 1px height with a gray
                    ' background, which draws the separator line.
                    sb.Append("<td><img src='" & ImgSpace & "' style='WIDTH: 99%;HEIGHT: 1px;MARGIN: 0px 0px 0px 0px;padding: 0px 0px 0px 0px;BACKGROUND-COLOR: #999999;' vspace=0></td>")
                    sb.Append("</tr>")
                    ret = sb.ToString
                Else
                    sb.Append("<tr")
                    If Not Me._bVisible Then
                        sb.Append(" style='display:none'")
                    End If
                    sb.Append(" id='" & _sId & "'>")
                    sb.Append("<td onmouseover='_CPRCM_onMouseOver(this)' onmouseout='_CPRCM_onMouseOut(this)' style='cursor:hand'")

                    ' The subm attribute marks cells that hold a submenu: '1' when one is set, '0'
                    ' otherwise.
                    If Me._bHasSubMenu Then
                        sb.Append(" subm='1'")
                    Else
                        sb.Append(" subm='0'")
                    End If
                    sb.Append(">")

                    If Me._bHasSubMenu Then
                        ' The submenu is nested in the same cell as an mtype='1' div, styled by
                        ' the submenu's own CreateMenuStyle and rendered with the same spacer and
                        ' class name.
                        sb.Append("<div mtype='1' cid='" & _sControlId & "' style='" & Me.Submenu.CreateMenuStyle & "'>")
                        sb.Append(Me.Submenu.ToHTML(ImgSpace, styleName))
                        sb.Append("</div>")
                    End If

                    If _bSectionItem Then
                        sb.Append("<div mtype='0' sectionitem='1' class='sectionHead'")

                    Else
                        sb.Append("<div mtype='0' sectionitem='0' class='" & styleName & "'")
                    End If

                    sb.Append(" cpen='")
                    ' cpen is '1' only for an enabled item that is not a section heading; for
                    ' example, Enable True with SectionItem True gives '0'.
                    If Me._bEnable And Not _bSectionItem Then
                        sb.Append("1")
                    Else
                        sb.Append("0")
                    End If
                    sb.Append("' ")


                    ' The text passes through Utility.ConvToHTML before it is inserted, rather
                    ' than being concatenated raw like the other attributes.
                    sb.Append(">" & Albezo.CommonServices.Utility.ConvToHTML(Me._sText, True, False) & "</div>")
                    sb.Append("</td></tr>")
                    ret = sb.ToString
                End If
                Return ret
            End Function

        End Class

    End Class

End Namespace
