' Builds the client-side state of the table as JavaScript object-literal members, written into a
' StringBuilder. AddClientClass emits, in order: debug and identity flags, references to the
' control's DOM elements by id, layout, feature and buffering settings, image and text resources,
' cookie persistence settings, and method wrappers that forward to global Tbl_ script functions
' with the object itself as first argument. It then hands the same builder to AddClientEvents.
' Element lookups use m_strId as an id prefix, so the rendered markup must use the same suffixes.
' FormatEvent turns a pipe-separated list of handler names into one format string of calls.
Imports System
Imports System.Collections
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Albezo.CommonServices
Imports System.Reflection
Imports System.Text
Imports System.Configuration
Partial Public Class Tbl
    Inherits Table

    ''' <summary>
    ''' Writes the members only, each ending with a comma, so the next appended text, including what
    ''' AddClientEvents writes, continues the same literal. String values are placed between double
    ''' quotes exactly as they come, and Boolean values are lower-cased to give JavaScript
    ''' true/false.
    ''' </summary>
    Private Sub AddClientClass(ByRef sbTbl As StringBuilder)

        With sbTbl
            'Debug table
            If Not oReq Is Nothing Then
                ' Debug is "1" when DebugTbl equals "1". Otherwise it is "1" when the query string
                ' has a non-empty "debug" value. Only emptiness is tested, so "?debug=0" also
                ' yields "1".
                .AppendFormat("iDebug:{0},", IIf((Not DebugTbl Is Nothing AndAlso DebugTbl.Equals("1")), "1", _
                                        IIf(String.IsNullOrEmpty(oReq.QueryString("debug")), "0", "1")))
            Else
                ' With no request available, only DebugTbl can switch debugging on.
                .AppendFormat("iDebug:{0},", IIf(Not DebugTbl Is Nothing AndAlso DebugTbl.Equals("1"), "1", "0"))
            End If
            .AppendFormat("id:""{0}"",", m_strId)

            .AppendFormat("iType:{0},", m_intType.ToString())
            .AppendFormat("sFName:""{0}"",", GetFileName())
            .AppendFormat("sEntity:""{0}"",", _strEntity.ToString())
            ' Emitted unquoted, so the client gets the string's hash code as a number alongside
            ' the entity text itself.
            .AppendFormat("iEntity:{0},", _strEntity.GetHashCode())

            ' These members start as fixed initial values and are changed only by client script.
            .Append("sUserData:"""",")
            .Append("bTblLoaded: false,")
            .Append("bOnCalSize: false,")

            .AppendFormat("bSUD:{0},", SaveUserData.ToString().ToLower())

            ' For an Int32-based enum, GetHashCode returns its numeric value, so the client
            ' receives the enum as a plain number. The same pattern is used for the other enum
            ' settings below.
            .AppendFormat("iTableUIMode:{0},", (TableUIMode).GetHashCode().ToString())
            .AppendFormat("bFixedTableWidth:{0},", FixedTableWidth.ToString().ToLower())
            .AppendFormat("iMainTableSize:{0},", (MainTableSize).GetHashCode().ToString())

            'Elements property
            .AppendFormat("divTop:document.getElementById(""{0}_divTop""),", m_strId)
            ' Each lookup runs when the literal is evaluated, so these elements must already exist
            ' in the page by then, or the member is null.
            .AppendFormat("divRoot:document.getElementById(""{0}_divRoot""),", m_strId)
            .AppendFormat("divCorner:document.getElementById(""{0}_divCorner""),", m_strId)
            .AppendFormat("divHeader:document.getElementById(""{0}_divHeader""),", m_strId)
            .AppendFormat("divFixedCol:document.getElementById(""{0}_divFixedCol""),", m_strId)
            .AppendFormat("divMain:document.getElementById(""{0}_divMain""),", m_strId)
            .AppendFormat("divFloater:document.getElementById(""{0}_divFloater""),", m_strId)
            .AppendFormat("divEditCtrl:document.getElementById(""{0}_divEditCtrl""),", m_strId)
            .AppendFormat("tblCorner:document.getElementById(""{0}_tblCorner""),", m_strId)
            .AppendFormat("tblFixedCol:document.getElementById(""{0}_tblFixedCol""),", m_strId)
            .AppendFormat("tblMain:document.getElementById(""{0}_tblMain""),", m_strId)

            ' The header table and its column group differ by layout. If TableUIMode matches none
            ' of these cases, no tblHeader, colgroupHeader, tblCornerTb or tblHeaderTb members are
            ' written at all.
            Select Case TableUIMode
                ' These layouts have a separate header table, and row access goes through its
                ' first tBody.
                Case TableUIStyle.Albezo3TableUIstyle, TableUIStyle.ColumnBandTableUIstyle
                    .AppendFormat("tblHeader:document.getElementById(""{0}_tblHeader""),", m_strId)
                    .AppendFormat("colgroupHeader:document.getElementById(""{0}_cgHd""),", m_strId)

                    .AppendFormat("tblCornerTb:document.getElementById(""{0}_tblCorner"").tBodies[0],", m_strId)
                    .AppendFormat("tblHeaderTb:document.getElementById(""{0}_tblHeader"").tBodies[0],", m_strId)

                ' The default layout has no corner body, and it reuses the main column group
                ' (_cgMn) for the header.
                Case TableUIStyle.DefaultTableUIstyle
                    .AppendFormat("tblHeader:document.getElementById(""{0}_TH""),", m_strId)
                    .AppendFormat("colgroupHeader:document.getElementById(""{0}_cgMn""),", m_strId)

                    .Append("tblCornerTb:null,")
                    .AppendFormat("tblHeaderTb:document.getElementById(""{0}_TH""),", m_strId)
            End Select

            .AppendFormat("tblDelFixedCol:document.getElementById(""{0}_tblDFC""),", m_strId)
            .AppendFormat("tblDelMain:document.getElementById(""{0}_tblDMN""),", m_strId)
            .AppendFormat("divDisabled:document.getElementById(""{0}_divDISABLED""),", m_strId)
            .AppendFormat("colgroupCorner:document.getElementById(""{0}_cgCn""),", m_strId)
            .AppendFormat("colgroupFixedCol:document.getElementById(""{0}_cgFc""),", m_strId)
            .AppendFormat("colgroupMain:document.getElementById(""{0}_cgMn""),", m_strId)

            .AppendFormat("sOffsetParent:""{0}"",", OffsetParent)
            ' Width and height are emitted inside quotes, so the client receives them as strings
            ' despite the i prefix.
            .AppendFormat("iContainerW:""{0}"",", ContainerWidth.ToString())
            .AppendFormat("iContainerH:""{0}"",", ContainerHeight.ToString())

            .AppendFormat("iFixedColCount:{0},", FixedColCount.ToString())
            .AppendFormat("iTableType:{0},", _intTableType.GetHashCode().ToString())

            'USE FIRST ROW IN ORDER TO CALCULATE NO OF COLUMNS
            If (Rows.Count > 0) Then
                ' The column count comes from the first body row. With no body rows it falls back
                ' to the first header row, so Header must then contain at least one row or the
                ' index fails.
                .AppendFormat("iMainColCount:{0},", Rows(0).Cells.Count.ToString())
            Else
                .AppendFormat("iMainColCount:{0},", Header.Rows(0).Cells.Count.ToString())
            End If

            .AppendFormat("iFixedHeaderRowCount:{0},", FixedHeaderRowCount.ToString())

            ' A single header row is counted when MainHeading is set, otherwise none.
            .AppendFormat("iMainHeaderCount:{0},", IIf(MainHeading, "1", "0"))

            ' Measured live on each call, so it reflects the header's current rendered height.
            .Append("GetHeaderHeight:function(){return this.tblHeader.offsetHeight;},")

            .AppendFormat("bAllowHighlightRow:{0},", AllowHighlightRow.ToString().ToLower())
            .AppendFormat("bAllowFixedColResize:{0},", AllowFixedColResize.ToString().ToLower())
            .AppendFormat("bAllowColResize:{0},", AllowColResize.ToString().ToLower())
            .AppendFormat("bAllowColSort:{0},", AllowColSort.ToString().ToLower())
            .AppendFormat("bAllowScrolling:{0},", AllowScrolling.ToString().ToLower())
            .AppendFormat("bAllowFilter:{0},", AllowFilter.ToString().ToLower())
            .AppendFormat("bAllowSuppress:{0},", AllowSuppress.ToString().ToLower())
            .AppendFormat("iEditMode:{0},", (m_intEditMode).GetHashCode().ToString())
            .AppendFormat("iSelectionMode:{0},", (SelectionMode).GetHashCode().ToString())
            .AppendFormat("bAllowEditOnFixedCol:{0},", AllowEditOnFixedCol.ToString().ToLower())
            .AppendFormat("bEnableErrorHandle:{0},", EnableErrorHandle.ToString().ToLower())
            .AppendFormat("sSyncPath:""{0}"",", SyncPath)
            ' Selection, hidden-row and object slots start empty or null and are filled by client
            ' script as the user interacts.
            .Append("oWH:null,")
            .Append("bTblDisabled:false,")
            .Append("oSelectedCell:null,")
            .Append("oSelectedRow:null,")
            .Append("oSelectShiftStart:null,")
            .Append("sSelectedRowIdList: """",")
            .Append("sSelectedRowPIdList: """",")
            .Append("sHiddenRowIdList: """",")
            .Append("sS: """",")
            ' These identity and calendar values are written verbatim as strings for client calls
            ' to use.
            .AppendFormat("sRid:""{0}"",", Rid)
            .AppendFormat("sSno:""{0}"",", Sno)
            .AppendFormat("sUi:""{0}"",", Ui)
            .AppendFormat("sResourceId:""{0}"",", ResourceId)
            .AppendFormat("sSessionId:""{0}"",", SessionId)
            .AppendFormat("sUc:""{0}"",", UserCalendarName)
            .AppendFormat("sUcDiv:""{0}"",", UserCalendarDivName)
            .AppendFormat("sUcFrPath:""{0}"",", UserCalendarFramePath)
            .AppendFormat("sUcParPath:""{0}"",", UserCalendarParentPath)
            .AppendFormat("sUcGetTblPos:""{0}"",", UserCalendarGetTblPos)
            .Append("oRightClickElement:null,")
            .AppendFormat("sRootPath:""{0}"",", RootPath)
            'SETTING IN LOOK AND FEEL MENU ITEM
            .AppendFormat("bShowHideColMenu:{0},", ShowHideColMenu.ToString().ToLower())
            .AppendFormat("bShowSelectRowMenu:{0},", ShowSelectRowMenu.ToString().ToLower())
            .AppendFormat("bShowHideRowMenu:{0},", ShowHideRowMenu.ToString().ToLower())
            .AppendFormat("bShowEditMenu:{0},", ShowEditMenu.ToString().ToLower())

            .Append("sSortedColList: """",")

            .AppendFormat("iDisplayMode:{0},", (DisplayMode).GetHashCode().ToString())
            ' DisplaySize, buffer size and limit, row counts and the start/end window let client
            ' code load rows into the split buffer. Per the comment above, only the client moves
            ' iStart and iEnd after this.
            .AppendFormat("iDisplaySize:{0},", DisplaySize.ToString())
            ' START AND END ROW SHOULD BE MODIFIED IN CLIENT ONLY - USE WITHIN SPLITTED BUFFER
            .AppendFormat("iBufferSize:{0},", BufferSize.ToString())
            .AppendFormat("iBufferLimit:{0},", (BufferLimit).GetHashCode().ToString())
            .AppendFormat("iTotalRow:{0},", TotalRow.ToString())
            .AppendFormat("iDisplayRow:{0},", DisplayRow.ToString())
            .AppendFormat("iFixedRowHeight:{0},", FixedRowHeight.ToString())
            .AppendFormat("iStart:{0},", StartRow.ToString())
            .AppendFormat("iEnd:{0},", EndRow.ToString())
            ' ADD 6 DIVS WHICH ARE ACTUAL SPLITTED ELEMENTS WITHIN CURRENT DIV ELEMENTS
            .AppendFormat("divELR:document.getElementById(""{0}_divMLR""),", m_strId)
            .AppendFormat("divFLR:document.getElementById(""{0}_divFLR""),", m_strId)
            .AppendFormat("divMLR:document.getElementById(""{0}_divMLR""),", m_strId)
            .AppendFormat("divT1:document.getElementById(""{0}_divT1""),", m_strId)
            .AppendFormat("divT2:document.getElementById(""{0}_divT2""),", m_strId)
            .AppendFormat("divT3:document.getElementById(""{0}_divT3""),", m_strId)
            ' RootPath and SourceFile are joined with no separator, so RootPath must carry any
            ' trailing slash itself.
            .AppendFormat("sSourceFile:""{0}{1}"",", RootPath, SourceFile)

            ' ADD VARIABLES WHICH ARE USED WITHIN UNBUFFERED LAYER'S FUNCTIONS
            .Append("iIntervalId:null,")
            .Append("iScrollTop:null,")
            .Append("iLastScrollTop:null,")
            .Append("iMoveAway:null,")
            .Append("iDirection:null,")
            .Append("iScrollDirection:null,")
            .Append("bLoading:false,")
            .Append("iStackS:null,")
            .Append("iStackE:null,")
            .Append("oXmlHttp:null,")
            .Append("inputParams:new Array(),")
            ' ADD 1 BOX AND 1 IMG WHICH AS INPUT CELLS NEED TBL_BOX - NOT NULL FOR TABLE EVENTS SAKE
            .AppendFormat("TblBox:document.getElementById(""{0}_Tblbox""),", m_strId)
            ' The calendar element ids are m_strId followed directly by txtDate, calImg and
            ' popCal, with no underscore, unlike the other lookups.
            .AppendFormat("CalendarBox:document.getElementById(""{0}txtDate""),", m_strId)
            .AppendFormat("CalendarImg:document.getElementById(""{0}calImg""),", m_strId)
            .AppendFormat("PopCalendar:document.getElementById(""{0}popCal""),", m_strId)
            .AppendFormat("IfrPopCalendar:document.getElementById(""{0}_ifrPopCal""),", m_strId)

            .AppendFormat("bHideHeader:{0},", HideHeader.ToString().ToLower())
            ' Image paths come from class constants and give the client the on/off and read-only
            ' variants of yes/no and check-box images.
            .AppendFormat("sYesImg:""{0}"",", constYes)
            .AppendFormat("sYesBwImg:""{0}"",", constYesReadOnly)
            .AppendFormat("sNoImg:""{0}"",", constNo)
            .AppendFormat("sNoBwImg:""{0}"",", constNOReadOnly)
            .AppendFormat("sChkOnImg:""{0}"",", constChkOnRBG)
            .AppendFormat("sChkOnBwImg:""{0}"",", constChkOnBW)
            .AppendFormat("sChkOffImg:""{0}"",", constChkOffRBG)
            .AppendFormat("sChkOffBwImg:""{0}"",", constChkOffBW)
            .AppendFormat("sSpacerImg:""{0}"",", constSpacer)
            .AppendFormat("sUpImg:""{0}"",", constImgUp)
            .AppendFormat("sDownImg:""{0}"",", constImgDown)
            .AppendFormat("sPlusImg:""{0}"",", constImgPlus)
            .AppendFormat("sMinusImg:""{0}"",", constImgMinus)
            .AppendFormat("imgWait:document.getElementById(""{0}_imgWait""),", m_strId)
            ' Localized texts are read from _hColStrings by fixed keys. A missing key yields
            ' whatever the collection returns for it, written into the quotes.
            .AppendFormat("sYes:""{0}"",", _hColStrings.Item("70490"))
            .AppendFormat("sNo:""{0}"",", _hColStrings.Item("75075"))
            .AppendFormat("sMouseOverColor:""{0}"",", MouseOverTextColor)
            .AppendFormat("sMouseOutColor:""{0}"",", MouseOutTextColor)
            .AppendFormat("bShowTooltip:{0},", ShowTooltip.ToString().ToLower())

            'ADD SHOW INVALID FILTER DDL VALUES INTO LCID STRING ARRAY - NOT AT HTML FRAGMENT RESPONSE SCRIPT - FASTER
            .AppendFormat("sShowInvRows:""{0}"",", _hColStrings.Item("56431"))
            .AppendFormat("sShowAllRows:""{0}"",", _hColStrings.Item("56432"))
            .AppendFormat("sNoInvRows:""{0}"",", _hColStrings.Item("56433"))
            'BACK COMPATIBLE ROW/COLUMN STYLE SUPPORT
            .AppendFormat("bRowColumn:{0},", m_bolUsedRowColumns.ToString().ToLower())
            .AppendFormat("iColRowIdx:{0},", m_intColRowIdx.ToString())

            .AppendFormat("sEC:""{0}"",", EditableColor)
            .AppendFormat("sNEC:""{0}"",", NoneditableColor)
            .AppendFormat("bAllowColReorder:{0},", AllowColReorder.ToString().ToLower())
            ' Drag-reorder state and fixed styling values used while a column is dragged.
            ' iArrayHit starts at -1 to mean no hit-test entry is selected.
            .Append("bDragMode:false,")
            .Append("objDragItem:null,")
            .Append("arrCornerHitTest:new Array(),")
            .Append("arrHeaderHitTest:new Array(),")
            .Append("iArrayHit:-1,")
            .Append("sDefaultTitleColor:"""",")
            .Append("sDefaultBorderLeft:""#FFFFFF solid 1px"",")
            .Append("sDefaultBorderRight:""#ffffff solid 1px"",")
            .Append("sDefaultBorder:""1.8px solid black"",")
            .Append("sDragColor:""#aaaaaa"",")

            'ADD SUMMARY VARIABLES
            .AppendFormat("bAllowSummaryLine:{0},", AllowSummaryLine.ToString().ToLower())

            ' Footer elements, for the summary line, follow the same layout split as the header.
            ' The default layout uses _TF and again reuses _cgMn.
            .AppendFormat("tblFixedColFt:document.getElementById(""{0}_tblFixedColFt""),", m_strId)
            .AppendFormat("colgroupFixedColFt:document.getElementById(""{0}_cgFcFt""),", m_strId)
            Select Case TableUIMode
                Case TableUIStyle.Albezo3TableUIstyle, TableUIStyle.ColumnBandTableUIstyle
                    .AppendFormat("tblMainFt:document.getElementById(""{0}_tblMainFt""),", m_strId)
                    .AppendFormat("colgroupMainFt:document.getElementById(""{0}_cgMnFt""),", m_strId)

                Case TableUIStyle.DefaultTableUIstyle
                    .AppendFormat("tblMainFt:document.getElementById(""{0}_TF""),", m_strId)
                    .AppendFormat("colgroupMainFt:document.getElementById(""{0}_cgMn""),", m_strId)
            End Select

            .AppendFormat("divFixedColFt:document.getElementById(""{0}_divFixedColFt""),", m_strId)
            .AppendFormat("divMainFt:document.getElementById(""{0}_divMainFt""),", m_strId)
            .AppendFormat("divMainFtFMR:document.getElementById(""{0}_divMainFtFMR""),", m_strId)

            ' Timer slots start as empty strings, not null.
            .Append("iTimer1:"""",")
            .Append("iTimer2:"""",")
            .AppendFormat("sCookieName:""{0}"",", CookieName)

            .AppendFormat("bEnableCookies:{0},", _bolEnableCookies.ToString().ToLower())
            .AppendFormat("bPerColumnWidth:{0},", _bolPersistColumnWidth.ToString().ToLower())
            .AppendFormat("bPerHideColumn:{0},", _bolPersistHideColumn.ToString().ToLower())
            .AppendFormat("bPersistSortOrder:{0},", _bolPersistSortOrder.ToString().ToLower())
            .AppendFormat("bPersistColumnOrder:{0},", _bolPersistColumnOrder.ToString().ToLower())

            ' Builds a function that returns the result of the configured before-save-cookie
            ' function called with the table. When none is configured it returns an empty string.
            ' For example, "MyCheck" gives function(oTbl){return MyCheck(oTbl);}.
            .Append("OnB4SaveCookies:function(oTbl){return ")
            If String.Compare(_strOnBeforeSaveCookie, String.Empty) = 0 Then
                .Append(" """" ")
            Else
                .AppendFormat("{0}(oTbl)", _strOnBeforeSaveCookie.ToString())
            End If
            .Append(";},")

            .AppendFormat("sCKXml:""{0}"",", _strCookiesXml)

            ' Saved cookie values for resize, hide, sort and reorder are passed as strings. The
            ' matching arrays start empty for client code to fill.
            .AppendFormat("sResizeCK:""{0}"",", ResizeCK)
            .AppendFormat("sHideCK:""{0}"",", HideCK)
            .AppendFormat("sSortCK:""{0}"",", SortCK)
            .AppendFormat("sReorderCK:""{0}"",", ReorderCK)

            .Append("arrResizeCK:new Array(),")
            .Append("arrHideCK:new Array(),")
            .Append("arrSortCK:new Array(),")
            .Append("arrReorderCK:new Array(),")
            .AppendFormat("iResetCK:""{0}"",", ResetCK)

            'Add subtable/sub table/level table into the client side
            .AppendFormat("iStLev:{0},", SubtableLevelNum.ToString())
            .AppendFormat("sLevType:""{0}"",", SubtableLevelType)
            .AppendFormat("bStExp:{0},", SubtableExpandable.ToString.ToLower())
            .AppendFormat("iStIdentStyle:{0},", SubtableIndentStyle.GetHashCode().ToString)
            .AppendFormat("bStSingleHeader:{0},", SubtableSingleHeader.ToString.ToLower())
            .AppendFormat("sStSourceFile:""{0}"",", SubtableSourceFile)

            ' The column definition XML is placed inside double quotes as is, so it must not
            ' contain unescaped double quotes or line breaks.
            .AppendFormat("sColDef:""{0}"",", m_strColumnXML)
            .AppendFormat("sLang:""{0}"",", AcceptLanguage)

            ' Elements and width used when the table has no data rows.
            .AppendFormat("tblEmptyCorner:document.getElementById(""{0}_tblEmptyCorner""),", m_strId)
            .AppendFormat("divEmptyCol:document.getElementById(""{0}_divEmptyCol""),", m_strId)
            .AppendFormat("tblEmptyCol:document.getElementById(""{0}_tblEmptyCol""),", m_strId)
            .AppendFormat("tblEmptyFooter:document.getElementById(""{0}_tblEmptyFooter""),", m_strId)
            .AppendFormat("iEmptyTblWidth:{0},", m_intEmptyTblWidth.ToString())

            'Ad Multiple selection cell on same rows only property
            .AppendFormat("bMultiSelCelOnOneRowOnly:{0},", MultiSelCelOnOneRowOnly.ToString.ToLower())

            .AppendFormat("sHighlightClass:""{0}"",", HighlightClass)

            'Whether the table is being embeded in other control
            .Append("bCallFromParent:false,")

            'Required field message
            .AppendFormat("sMsgRequried:""{0}"",", Utility.ConvToJs(CStr(_hColStrings("62565")), True, False))

            ' View and filter members exist only when a view id is set, so client code must check
            ' for them. arrViews and arrFilters are inserted without quotes, so _sViewList and
            ' _sFilterList must already be JavaScript array text.
            If _strViewId.Length > 0 Then
                .AppendFormat("sViewId:""{0}"",", _strViewId)
                .AppendFormat("arrViews:{0},", _sViewList)
                .AppendFormat("sFilterId:""{0}"",", _strFilterId)
                .AppendFormat("arrFilters:{0},", _sFilterList)
                .AppendFormat("sViewSourceFile:""{0}"",", ViewAndFilterSourceFile)

            End If

            ' Any extra properties in JsProperties are appended in the dictionary's enumeration
            ' order. Keys are written unquoted, so they must be valid JavaScript names, and every
            ' value becomes a string.
            Dim de As IDictionaryEnumerator
            de = JsProperties.GetEnumerator

            While de.MoveNext
                .AppendFormat("{0}:""{1}"",", de.Key, de.Value)
            End While

            ' Plain Append is used here, so the braces need no escaping. Each wrapper forwards to
            ' a global Tbl_ function with this as the table argument.
            .Append("Scroll:function(){Tbl_Scroll(this);},")
            .Append("OnResize:function(oEvent){Tbl_CalSize(this, oEvent, false);},")
            .Append("Resize:function(iWidth, iHeight){Tbl_ResizeTbl(this, iWidth, iHeight);},")
            ' Callers give section, column and width; the wrapper fixes the remaining arguments to
            ' null, false and "px".
            .Append("ResizeColumn:function(iSection, iColIdx, iWidth){Tbl_ResizeColumn(this, iSection, iColIdx, iWidth, null, false, ""px"");},")
            ' The argument order is rearranged: the wrapper takes column first, but Tbl_SortColumn
            ' receives section before column, plus an empty trailing string.
            .Append("SortColumn:function(iColIdx, bDescend, iSection){Tbl_SortColumn(this,iSection,iColIdx,bDescend,"""");},")
            .Append("ScrollColumnTo:function(iColIdx){Tbl_ScrollColumnTo(this, iColIdx);},")
            .Append("ScrollRowTo:function(iRowIdx){Tbl_ScrollRowTo(this, iRowIdx);},")
            .Append("ShowMenu:function(oMenu, oEvent){Tbl_ShowMenu(this, oMenu, oEvent);},")
            .Append("HeaderClick:function(iSection, oEvent){Tbl_OnHeaderCellClick(this, iSection, oEvent);},")
            .Append("FixedColClick:function(oEvent){Tbl_OnFixedColCellClick(this, oEvent);},")
            .Append("Click: function(oEvent){Tbl_OnClick(this, oEvent);},")
            .Append("ClickOnRoot:function(oEvent){Tbl_ClickOnRoot(this, oEvent);},")
            .Append("Blur:function(oEvent){Tbl_HideBox(this, oEvent, false);},")
            .Append("IsHideRow:function(iRowIdx){return Tbl_IsHideRow(this, iRowIdx);},")
            .Append("ShowRow:function(iRowIdx){Tbl_ShowRow(this, iRowIdx);},")
            .Append("HideRow:function(iRowIdx){Tbl_HideRow(this, iRowIdx);},")
            .Append("IsHideColumn:function(iSection, iColIdx){return Tbl_IsHideColumn(this, iSection, iColIdx);},")
            .Append("HideColumn:function(iSection, iColIdx){Tbl_HideColumn(this, iSection, iColIdx);},")
            .Append("ShowAllHidedColumns:function(){Tbl_ShowAllHidedColumns(this);},")

            'Functions which are also used in unbuffered version
            .Append("HighlightRow:function(iRowIdx){Tbl_HighlightRow(this, iRowIdx);},")
            .Append("ClearHighlightedRow:function(iRowIdx){Tbl_ClearHighlightRow(this, iRowIdx);},")
            .Append("InsertRow:function(){return Tbl_InsertRow(this);},")
            .Append("CopyRow:function(iSourceRowIdx, iTargetRowIdx){return Tbl_CopyRow(this, iSourceRowIdx, iTargetRowIdx);},")

            ' Both trailing flags are fixed to false for calls through this wrapper.
            .Append("DeleteRow:function(iRowIdx){Tbl_DeleteRow(this, iRowIdx, false, false);},")

            .Append("GetData:function(oParameters){return Tbl_GetData(this, oParameters);},")

            ' Write the new ExportToExcel for the new Export formats
            .Append("ExportToExcel:function(){Tbl_ExportToExcel(this, """");},")
            .Append("SetCellEditable:function(sEditable, iRowIdx, iCellIdx){Tbl_SetCellEditable(this, sEditable, iRowIdx, iCellIdx);},")

            ' Gives the main table's top offset less the header div's inner height.
            .Append("CalMainTop:function(){return this.tblMain.offsetTop-this.divHeader.clientHeight;},")
            ' AppendFormat is used here, so literal braces are doubled. With m_intColRowIdx = 2
            ' this produces rows[2]. The corner version returns null when there is no corner
            ' table.
            .AppendFormat("GetCornerColRow:function(){{return (this.tblCorner) ? this.tblCornerTb.rows[{0}] : null;}},", m_intColRowIdx.ToString())
            .AppendFormat("GetHeaderColRow:function(){{return this.tblHeaderTb.rows[{0}];}},", m_intColRowIdx.ToString())

            ' Tries the oW3C helper for a passed event first, then window.event, then
            ' window.G_Event. Any exception yields null rather than breaking the handler.
            .Append("GetEvent:function(oEvent){ try{ if (oEvent) return oW3C.getEvent(oEvent); else if (window.event) return window.event; else return window.G_Event;}catch(e){return null;} },")
            .Append("GetEventTarget:function(oEvent){ try{ if (oEvent) return oW3C.getSrcElement(oEvent); else if (window.event) return window.event.srcElement; else return window.G_Event.target;}catch(e){return null;} },")

            'Add client events
            AddClientEvents(sbTbl)

        End With
    End Sub

    ''' <summary>
    ''' Produces a format string with a {0} placeholder after each handler name, for a caller to
    ''' fill with the argument through String.Format. When boolReturn is True, calls are joined with
    ''' " &amp;&amp; ", so the result is false as soon as any handler returns falsy. Otherwise they
    ''' are joined with "; ".
    ''' </summary>
    Private Shared Function FormatEvent(eventPropertyValue As String, Optional boolReturn As Boolean = True) As String

        Dim strReturn As String
        Dim strBetweenSeparator As String

        If boolReturn Then
            strBetweenSeparator = " && "
        Else
            strBetweenSeparator = "; "
        End If

        ' With a pipe, each non-blank segment is trimmed and given the placeholder. For example,
        ' "a| b" with boolReturn True becomes "a({0}) && b({0})".
        If eventPropertyValue.IndexOf("|") > -1 Then
            Dim eventHandlers As New StringBuilder
            Dim eventCollection() As String
            eventCollection = eventPropertyValue.Split("|"c)

            For Each evetHandler As String In eventCollection
                If Not String.IsNullOrWhiteSpace(evetHandler) Then
                    eventHandlers.Append(evetHandler.Trim & "({0})" & strBetweenSeparator)
                End If
            Next

            ' Drops the separator added after the last handler. If every segment was blank, as
            ' with "|", nothing was appended and the result is an empty string.
            If eventHandlers.Length > 0 Then eventHandlers.Remove(eventHandlers.Length - strBetweenSeparator.Length, strBetweenSeparator.Length)
            strReturn = eventHandlers.ToString

        Else
            ' With no pipe, the whole value is used as one handler name without trimming. An empty
            ' value gives just "({0})".
            strReturn = eventPropertyValue & "({0})"
        End If

        Return strReturn
    End Function
End Class
