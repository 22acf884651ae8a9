' Renders a table control to HTML and client script, and exposes the settings that drive that
' rendering (cookie persistence, subtables, cross-tab headers, and the View & Filter section).
' RenderTbl first settles options that conflict with each other and builds the optional View &
' Filter header. It then hands off to the table-style or grid-style renderer, appends extra
' elements, menus and a client object definition, and finally drops its header and split-table
' references. RenderTableStyle reads layout from Style, prepares and splits the columns, and
' captures the header, body and footer markup as strings. It then strips their outer table tags
' and joins them into one table wrapped in event-handling divs.
Imports Albezo.CommonServices
Imports Albezo.CommonServices.MetaDataV2
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Text
Imports System.Xml

Partial Public Class Tbl
    Inherits Table

    ' CrossTabtable
    ' CrossTabtable

    ' view and filter

    Public WriteOnly Property OnBeforeSaveCookie As String
        Set(ByVal value As String)
            ' Write-only: the value is only stored here for other rendering code to read.
            _strOnBeforeSaveCookie = value
        End Set
    End Property

    Public WriteOnly Property EnableCookies As Boolean
        Set(ByVal value As Boolean)
            _bolEnableCookies = value
        End Set
    End Property

    Public WriteOnly Property PersistColumnOrder As Boolean
        Set(ByVal value As Boolean)
            _bolPersistColumnOrder = value
        End Set
    End Property

    Public WriteOnly Property PersistColumnWidth As Boolean
        Set(ByVal value As Boolean)
            _bolPersistColumnWidth = value
        End Set
    End Property

    Public WriteOnly Property PersistHideColumn As Boolean
        Set(ByVal value As Boolean)
            _bolPersistHideColumn = value
        End Set
    End Property

    Public WriteOnly Property PersistSortOrder As Boolean
        Set(ByVal value As Boolean)
            _bolPersistSortOrder = value
        End Set
    End Property

    Public Property SaveUserData As Boolean
        Get
            Return _bolSaveUserData
        End Get
        Set(ByVal value As Boolean)
            _bolSaveUserData = value
        End Set
    End Property
    Public Property CookieName As String
        Get
            Return _strCookieName
        End Get
        Set(ByVal value As String)
            _strCookieName = value
        End Set
    End Property
    Public Property ResizeCK As String
        Get
            Return _strResizeCK
        End Get
        Set(ByVal value As String)
            _strResizeCK = value
        End Set
    End Property
    Public Property HideCK As String
        Get
            Return _strHideCK
        End Get
        Set(ByVal value As String)
            _strHideCK = value
        End Set
    End Property
    Public Property SortCK As String
        Get
            Return _strSortCK
        End Get
        Set(ByVal value As String)
            _strSortCK = value
        End Set
    End Property
    Public Property ReorderCK As String
        Get
            Return _strReorderCK
        End Get
        Set(ByVal value As String)
            _strReorderCK = value
        End Set
    End Property

    Public Property SubtableLevelNum As Int16
        Get
            Return m_intStLevNum
        End Get
        Set(ByVal value As Int16)
            m_intStLevNum = value
        End Set
    End Property

    Public Property SubtableLevelType As String
        Get
            Return m_strStLevType
        End Get
        Set(ByVal value As String)
            m_strStLevType = value
        End Set
    End Property

    Public Property SubtableExpandable As Boolean
        Get
            Return m_bolStExpandable
        End Get
        Set(ByVal value As Boolean)
            m_bolStExpandable = value
        End Set
    End Property

    Public Property SubtableIndentStyle As IndentStyle
        Get
            Return m_intStIndentStyle
        End Get
        Set(ByVal value As IndentStyle)
            m_intStIndentStyle = value
        End Set
    End Property

    Public Property SubtableSingleHeader As Boolean
        Get
            Return m_bolStSingleHeader
        End Get
        Set(ByVal value As Boolean)
            m_bolStSingleHeader = value
        End Set
    End Property

    Public Property SubtableSourceFile As String
        Get
            Return m_strStSourceFile
        End Get
        Set(ByVal value As String)
            m_strStSourceFile = value
        End Set
    End Property

    Public Property SubtableLoadData As Boolean
        Get
            Return m_bolStLoadData
        End Get
        Set(ByVal value As Boolean)
            m_bolStLoadData = value
        End Set
    End Property

    Public Property ParentId As String
        Get
            Return _strParentId
        End Get
        Set(ByVal value As String)
            _strParentId = value
        End Set
    End Property

    Public Property InitalLevel As Int16
        Get
            Return m_intLevelStart
        End Get
        Set(ByVal value As Int16)
            m_intLevelStart = value
        End Set
    End Property

    Public ReadOnly Property EmptyColHTML As String
        Get
            Return _strEmptyColHTML
        End Get
    End Property

    Public Property MultiSelCelOnOneRowOnly As Boolean
        Get
            Return m_bolmultiSelCelOnOneRowOnly
        End Get
        Set(ByVal value As Boolean)
            m_bolmultiSelCelOnOneRowOnly = value
        End Set
    End Property
    Public Property HighlightClass As String
        Get
            Return _strHighlightClass
        End Get
        Set(ByVal value As String)
            _strHighlightClass = value
        End Set
    End Property

    Public Property IsUsingCustomControlTag As Boolean
        Get
            Return m_blnManualInitialControl
        End Get
        Set(ByVal value As Boolean)
            m_blnManualInitialControl = value
        End Set
    End Property
    Public Property CrossTabTable As Boolean
        Get
            Return _bCrossTabTable
        End Get
        Set(ByVal value As Boolean)
            _bCrossTabTable = value
        End Set
    End Property
    Public Property CrossTabTableheader As CrossTabTableHeader
        Get
            Return _oCrossTabTableheader
        End Get
        Set(ByVal value As CrossTabTableHeader)
            _oCrossTabTableheader = value
            ' The setter reads the value straight away, so it must not be Nothing. The connection
            ' string is copied at assignment time, so m_strConnectionString has to be set before
            ' this property or the header keeps the older value.
            _oCrossTabTableheader.ConnectionString = m_strConnectionString
        End Set
    End Property
    Public WriteOnly Property ReportRuntimeFilter As XmlDocument
        Set(ByVal value As XmlDocument)
            ' Passing Nothing leaves any earlier filter in place. Only the OuterXml string is
            ' kept, so later edits to the XmlDocument are not seen.
            If value IsNot Nothing Then
                oReportRuntimeFilter = value.OuterXml
            End If
        End Set
    End Property

    Public ReadOnly Property EQ_TimeStamp As DateTime
        Get
            Return m_EQ_TimeStamp
        End Get
    End Property
    Public ReadOnly Property GH_TimeStamp As DateTime
        Get
            Return m_GH_TimeStamp
        End Get
    End Property

    Public Property IsNewEntity As Boolean
        Get
            Return _bolIsNewEntity
        End Get
        Set(ByVal value As Boolean)
            _bolIsNewEntity = value
        End Set
    End Property
    Public Property MetadataList As MetaDataEntityList
        Get
            Return _listMetadata
        End Get
        Set(ByVal value As MetaDataEntityList)
            _listMetadata = value
        End Set
    End Property
    Public Property Entity As AlbezoEntity
        Get
            Return _strEntity
        End Get
        Set(ByVal value As AlbezoEntity)
            _strEntity = value
        End Set
    End Property
    Public Property ViewId As String
        Get
            Return _strViewId
        End Get
        Set(ByVal value As String)
            _strViewId = value
        End Set
    End Property
    Public Property ViewList As String
        Get
            Return _sViewList
        End Get
        Set(ByVal value As String)
            _sViewList = value
        End Set
    End Property
    Public Property FilterId As String
        Get
            Return _strFilterId
        End Get
        Set(ByVal value As String)
            _strFilterId = value
        End Set
    End Property
    Public Property FilterList As String
        Get
            Return _sFilterList
        End Get
        Set(ByVal value As String)
            _sFilterList = value
        End Set
    End Property

    Public Property loadViewSection As Boolean
        Get
            Return _bolLoadViewSection
        End Get
        Set(ByVal value As Boolean)
            _bolLoadViewSection = value
        End Set
    End Property

    Public Property ViewAndFilterSourceFile As String
        Get
            Return _strViewAndFilterSourceFile
        End Get
        Set(ByVal value As String)
            _strViewAndFilterSourceFile = value
        End Set
    End Property

    Private Function RenderTbl() As StringBuilder
        Dim sb As StringBuilder

        ' A large starting capacity keeps the builder from growing over and over while the whole
        ' control's markup is appended.
        sb = New StringBuilder(32767)

        ' These checks turn off options that cannot work together before any rendering reads them.
        ' Running them first matters because the renderers and setDefaultProperties read the
        ' resulting flags.
        If MainTableSize = MainTableStyle.Proportional Then
            AllowColResize = False
        End If

        ' When row columns are used, saving user data is off. If header rows also exist, column
        ' reorder is off, and in table style the hide-column menu is off too.
        If m_bolUsedRowColumns Then
            SaveUserData = False

            If Header.Rows.Count > 0 Then
                If TableUIMode = TableUIStyle.TableStyle Then
                    ShowHideColMenu = False
                End If
                AllowColReorder = False
            End If

        ElseIf FixedHeaderRowCount > 1 Then
            If TableUIMode = TableUIStyle.TableStyle Then
                ShowHideColMenu = False
            End If
            AllowColReorder = False
        End If

        If Not m_bolUsedRowColumns Then
            AllowSummaryLine = False
        End If

        ' Non-list modes lose the summary line and the expandable subtable. Export survives only
        ' in Paging_Stack mode or when OnExportToExcel names a handler: for example, Paging_Stack
        ' with an empty handler keeps export, while another non-list mode with an empty handler
        ' loses it.
        If DisplayMode <> DisplayStyle.List Then
            AllowSummaryLine = False
            If DisplayMode <> DisplayStyle.Paging_Stack And String.IsNullOrEmpty(OnExportToExcel) Then
                AllowExportToExcel = False
            End If
            SubtableExpandable = False
        End If

        ' Expandable subtables cannot be reordered or offer the row-select menu, and they are
        ' pinned to list mode.
        If SubtableExpandable = True Then
            AllowColReorder = False
            ShowSelectRowMenu = False 'Story 66765: disable right-clicking on a subtable row
            DisplayMode = DisplayStyle.List
        End If

        ' Runs after the option checks, so a profile preset overrides whatever the page set for
        ' tooltips and mouse colours.
        setDefaultProperties()

        ' An empty ViewId (the default) turns the View & Filter section off.
        If _strViewId.Length > 0 Then
            ' View & Filter needs a real entity; if Entity still holds the value 20, rendering
            ' stops with an exception.
            If _strEntity = 20 Then
                Throw New Exception("RenderTbl>Entity is not specified to enable View & Filter")
            End If

            ' The fiscal-date picker takes its ID from the control ID. Its markup is produced with
            ' Calendar.RenderToString, and element 0 of the result is placed in the fiscal div.
            Dim oFiscalDate As New Calendar
            oFiscalDate.ID = Me.ID & "_fpCal"
            oFiscalDate.DateWidth = "65px"
            oFiscalDate.OnDateChange = "onFpCalChange"

            ' The builder is created whenever ViewId is set, even if loadViewSection is off. In
            ' that case it stays empty and RenderTableStyle appends nothing from it.
            _strViewANdFitlerHeader = New StringBuilder
            If loadViewSection Then
                _strViewANdFitlerHeader.Append("<div class='divViewSection'>")
                ' Label texts come from _hColStrings by key and are HTML-converted. Element IDs
                ' are prefixed with the control ID so several tables can share one page.
                _strViewANdFitlerHeader.AppendFormat("<div class='divView'><label for='{0}_selView'>{2}</label> <select style='width:150px' id='{0}_selView'></select> <img src='{1}' id='{0}_imgView' /></div>", Me.ID, constImgView, Utility.ConvToHTML(_hColStrings.Item("50398"), True, False))
                _strViewANdFitlerHeader.AppendFormat("<div class='divFilter'><label for='{0}_selFilter'>{2}</label> <select style='width:150px' id='{0}_selFilter'></select> <img src='{1}' id='{0}_imgFilter' /></div>", Me.ID, constImgFilter, Utility.ConvToHTML(_hColStrings.Item("51018"), True, False))
                _strViewANdFitlerHeader.AppendFormat("<div class='divFiscal' id='{0}_divFiscal'><label for='{0}_txtFiscal'>{2}</label> {1}", Me.ID, Calendar.RenderToString(oFiscalDate, True)(0), Utility.ConvToHTML(_hColStrings.Item("52275"), True, False))
                _strViewANdFitlerHeader.AppendFormat("<a href='javascript:void(0)' class='aLeft'><span class='glyph spanLeft'>&#xf0d9;</span></a> <select class='selShiftSize' id='{0}_selShiftSize'></select><a href='javascript:void(0)' class='aRight'><span class='glyph spanRight'>&#xf0da;</span></a></div>", Me.ID)
                _strViewANdFitlerHeader.Append("</div>")
                ' This opens the content div. RenderTableStyle closes it only when both ViewId and
                ' loadViewSection are set, matching this branch.
                _strViewANdFitlerHeader.AppendFormat("<div id='{0}_divViewContent'>", Me.ID)
            End If

        End If

        ' Any other TableUIMode value renders no table markup, but the extras, menus and script
        ' below are still added.
        Select Case TableUIMode
            Case TableUIStyle.TableStyle
                ' ordinary table style
                RenderTableStyle(sb)
            Case TableUIStyle.GridStyle, TableUIStyle.GridStyle2
                ' grid style (Excel style)
                RenderGridStyle(sb)
        End Select

        AddExtraElements(sb)

        AddMenuItems(sb)

        With sb
            ' When _bolCalledLoad is set, the client code goes into a script tag that runs
            ' directly. Otherwise it sits inside an HTML comment within the divCls div, so the
            ' browser does not run it as the page loads. The menu class strings are added only in
            ' that second case.
            If _bolCalledLoad Then
                .Append("<script type='text/javascript'>")
            Else
                .AppendFormat("<div id='divCls{0}'><root><!--[CDATA[", m_strId)
            End If
            ' The doubled brace is AppendFormat's escape for a literal one. For m_strId "tbl1"
            ' this writes "tbl1={", so the class definition becomes a client object named after
            ' the control, ended by "};".
            .AppendFormat("{0}={{", m_strId)
            AddClientClass(sb)        ' add class def ( 2-5 ms)
            .Append("};")
            AddInitFunctions(sb)      ' add init functions to call (1-2 ms)
            If _bolCalledLoad Then
                .Append("</script>")
            Else
                .Append(MenuHeaderRow.ClassStr)
                .Append(MenuMainRow.ClassStr)
                .Append("]]--></root></div>")
            End If
        End With

        ' The header and split tables are released once their markup is in the builder.
        Header = Nothing
        _tblFixedCol = Nothing
        _tblCorner = Nothing

        Return sb
    End Function
    Private Sub setDefaultProperties()
        ' Prototype leaves every property as set. profile turns tooltips off and clears both mouse
        ' text colours.
        Select Case DefaultProperties
            Case PropertiesSetting.Prototype

            Case PropertiesSetting.profile
                ShowTooltip = False
                MouseOverTextColor = String.Empty
                MouseOutTextColor = String.Empty
        End Select
    End Sub
    Private Sub RenderTableStyle(ByRef sbTbl As StringBuilder)
        Dim strHeaderHTML As String
        Dim strStyleStrings As String
        Dim strColGroupString As String
        Dim sb As StringBuilder
        Dim sw As StringWriter
        Dim hTmlWriter As HtmlTextWriter
        Dim strFooterHTML As String = String.Empty
        Dim sHeaderWidth As String = String.Empty
        Dim sHeaderHeight As String = String.Empty
        Dim strStyle As String = String.Empty
        Dim strFooterTblHTML As String = String.Empty
        Dim strInnerHeaderTblHTML As String = String.Empty
        Dim strInnerMainTblHTML As String = String.Empty
        Dim strSubtableTblHTML As String

        strStyleStrings = String.Empty

        ' The width and height start from the control's properties, but a width or height entry in
        ' Style wins. Every other Style entry is passed on to the outer div. For example, Style
        ' width:300px and color:red give sHeaderWidth "300px" and strStyleStrings "color:red;".
        sHeaderWidth = Me.Width.ToString()
        sHeaderHeight = Me.Height.ToString()

        ' style properties will be copied to outer div
        For Each strStyle In Me.Style.Keys
            ' Keys are lower-cased, so "Width" and "width" are both recognised.
            Select Case strStyle.ToLower
                Case "width"
                    sHeaderWidth = Me.Style(strStyle).ToString()
                Case "height"
                    sHeaderHeight = Me.Style(strStyle).ToString()
                Case Else
                    strStyleStrings = strStyleStrings & strStyle & ":" & Me.Style(strStyle).ToString & ";"
            End Select
        Next

        ' The base Table output is captured into this buffer so it can be edited as a string
        ' instead of being written straight to the response.
        sb = New StringBuilder(32767)
        sw = New StringWriter(sb)
        hTmlWriter = New HtmlTextWriter(sw)

        ' do rendering to get column widths
        AssignNameToColumn()        ' assign names to non setup columns (owned by app code). Must call first before doing column width
        RestoreTblAppearance()      ' setup column widths (0-2 ms)
        SplitFixedHeaderTable()     ' (9-27 ms) - make copy of header table
        SplitMainTable()            ' (5-8 ms)
        FormatTable(Me)             ' (2-6 ms) (3 ms) 'formatTable DOES NOT modify inside of m_tblMain
        ' The column group is built from the header row at m_intColRowIdx. It keeps an [ID]
        ' placeholder that each caller replaces with its own ID.
        strColGroupString = BuildColGroup(Header.Rows(m_intColRowIdx), _intHeaderWidth)

        ' If neither Width nor Style gave a width, the table uses _intHeaderWidth as it stands
        ' after building the column group.
        If String.Compare(sHeaderWidth, String.Empty) = 0 Then sHeaderWidth = _intHeaderWidth.ToString()

        strHeaderHTML = RenderTable(Header) ' render the header and make _intHeaderWidth = width (1-3 ms)

        strSubtableTblHTML = String.Empty
        ' Subtable rows are built from the row tree, starting at InitalLevel, using a column group
        ' with the placeholder removed. Me.Rows is then cleared so the base render below does not
        ' output the same rows a second time.
        If SubtableExpandable = True Then
            subTblBuildRowHashTable()
            strSubtableTblHTML = subTblRenderRows(m_htRowTree, Me, strColGroupString.Replace("[ID]", String.Empty), False, True, InitalLevel)
            Me.Rows.Clear()
        End If

        ' This renders the control's own rows into sb through the writer chain.
        MyBase.Render(hTmlWriter)

        ' code for rendering header and main tables
        _strMainHTML = sb.ToString
        sb = Nothing
        ' The writers are disposed only after the buffer has been copied out to _strMainHTML.
        sw.Dispose()
        hTmlWriter.Dispose()

        ' This must run while _strMainHTML still holds the rendered body, before the tag stripping
        ' below and before the field is cleared.
        RemoveContentIdFromMainTable()

        ' The outer table tags are removed so the header, body and footer rows can sit inside one
        ' shared table's thead, tbody and tfoot.
        strInnerHeaderTblHTML = RemoveTableTag(strHeaderHTML)
        strInnerMainTblHTML = RemoveTableTag(_strMainHTML)
        _strMainHTML = Nothing

        ' The footer gets a fixed ID suffix before rendering. Its rows then go into the tfoot of
        ' the same table so its columns line up with the main table.
        If AllowSummaryLine Then
            Footer.ID = m_strId & "_tblMainFt"
            strFooterHTML = RenderTable(Footer)
            strFooterTblHTML = RemoveTableTag(strFooterHTML)
        End If

        With sbTbl
            If DisplayTitle Then
                .AppendFormat("<div class='TblTitle'><nobr>{0}</nobr></div>", Utility.ConvToHTML(TableTitle, True, False))
            End If
            ' The View & Filter header is placed above divTop. This is the only place the header
            ' built in RenderTbl is written out.
            If _strViewId.Length > 0 Then
                .Append(_strViewANdFitlerHeader.ToString)
            End If
            .AppendFormat("<div id=""{0}_divTop"" style='{1}'>", m_strId, strStyleStrings)
            ' For example, "wide" yields class="Tbl wide", and an empty value (the default)
            ' yields class="Tbl".
            .AppendFormat("<div id=""{0}_divRoot"" class=""Tbl{1}""", m_strId, IIf(AddDivClass.Length > 0, " " & AddDivClass, String.Empty))
            ' Every handler receives the control ID as a string, so one set of global script
            ' functions can serve any number of tables on a page.
            .AppendFormat(" onclick='Tbl_OnClick(""{0}"", event)' ", m_strId)
            .AppendFormat(" ondblClick='Tbl_OnDblClick(""{0}"", event)' ", m_strId)
            ' Unlike the other handlers, this one passes the literal text "[EVENT]" instead of the
            ' event object.
            .AppendFormat(" onrightclick='Tbl_ShowMenu(""{0}"", ""[EVENT]"")' ", m_strId)
            .AppendFormat(" onmousemove='Tbl_OnMouseMove(""{0}"", event)' ", m_strId)
            .AppendFormat(" onmousedown='Tbl_OnMouseDown(""{0}"", event)' ", m_strId)
            .AppendFormat(" onmouseup='Tbl_OnMouseUp(""{0}"", event)' ", m_strId)
            .AppendFormat(" onmouseover='Tbl_OnMouseOver(""{0}"", event)' ", m_strId)
            .AppendFormat(" onmouseout='Tbl_OnMouseOut(""{0}"", event)' ", m_strId)
            .Append(" >")
            ' The inner table uses Me.ID, while the surrounding divs use m_strId. The width and
            ' height come from the values worked out above.
            .AppendFormat("<table id='{0}' cellspacing='0' cellpadding='0' style='width:{1};height:{2};' >", Me.ID, sHeaderWidth, sHeaderHeight)
            ' Replacing the placeholder gives the main column group the ID m_strId plus "_cgMn".
            .Append(strColGroupString.Replace("[ID]", m_strId & "_cgMn"))
            .AppendFormat("<thead id='{0}_TH' ", m_strId)
            If HideHeader Then .Append("style='display:none;' ")
            .AppendFormat(">{0}</thead>", strInnerHeaderTblHTML)
            ' Subtable markup is appended as returned, with no tbody added around it. The plain
            ' body, by contrast, is wrapped in a tbody.
            If SubtableExpandable Then
                .Append(strSubtableTblHTML)
            Else
                .AppendFormat("<tbody>{0}</tbody>", strInnerMainTblHTML)
            End If
            If AllowSummaryLine Then
                ' output just like it is in main table
                .AppendFormat("<tfoot id='{0}_TF'>{1}</tfoot>", m_strId, strFooterTblHTML)
            End If
            .Append("</table>")
            ' This closes the divViewContent div that RenderTbl opened, under the same two
            ' conditions.
            If _strViewId.Length > 0 AndAlso loadViewSection Then
                .Append("</div>")
            End If
        End With

    End Sub
End Class
