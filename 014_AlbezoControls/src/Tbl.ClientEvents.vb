' Builds JavaScript text for the client-side table object in a StringBuilder passed by reference.
' AddClientEvents writes a list of object-literal members, one per client callback, each
' forwarding to a page-supplied handler name or falling back to a default. AddInitFunctions writes
' load, resize and beforeunload functions named after m_strId, and calls HideClientMenuItems so
' that the menu hiding runs inside the load function. AddMenuItems fills the header and main
' context menus and appends their rendered HTML. m_strId is used both as the client variable name
' and as the prefix of every menu item id, so the suffixes hidden in HideClientMenuItems must
' match the ones AddMenuItems creates.
Imports Albezo.CommonServices
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls


Partial Public Class Tbl
    Inherits System.Web.UI.WebControls.Table

#Region "Client Export"
    ''' <summary>
    ''' Writes comma-separated "Name:function(args){return handler(args);}" members. The argument
    ''' names in each signature are the ones the client table passes, and they are forwarded to the
    ''' configured handler unchanged. Each handler property is tested with .Length, so it must hold
    ''' a string, which is empty when no handler is set. For example, with BeforeRowOnUpdate = "chk"
    ''' the text is "BeforeRowOnUpdate:function(oTbl, oRow){return chk(oTbl, oRow);},". The list
    ''' ends with emptyfunc so that the last member carries no trailing comma.
    ''' </summary>
    Private Sub AddClientEvents(ByRef sbTbl As StringBuilder)

        With sbTbl
            .Append("BeforeTblResize:function(oTbl){")
            .Append("return ")
            If OnBeforeTblResize.Length > 0 Then
                .AppendFormat("{0}(oTbl)", OnBeforeTblResize)
            Else
                ' Unlike the other callbacks, an unset before-resize handler makes the member
                ' return null rather than true.
                .Append("null")
            End If
            .Append(";},")

            .Append("AfterTblResize:function(oTbl){")
            .Append("return ")
            If OnAfterTblResize.Length > 0 Then
                .AppendFormat("{0}(oTbl)", OnAfterTblResize)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("BeforeRowOnClick:function(oTbl, oRow){")
            .Append("return ")
            If BeforeRowOnClick.Length > 0 Then
                ' Here the string returned by FormatEvent becomes the composite format, and the
                ' argument list "oTbl, oRow" is the value substituted at its {0}, rather than the
                ' handler name being placed into a fixed "{0}(...)" pattern.
                .AppendFormat(FormatEvent(BeforeRowOnClick, True), "oTbl, oRow")
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("BeforeRowOnUpdate:function(oTbl, oRow){")
            .Append("return ")
            If BeforeRowOnUpdate.Length > 0 Then
                .AppendFormat("{0}(oTbl, oRow)", BeforeRowOnUpdate)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("AfterRowOnUpdate:function(oTbl, oRow){")
            .Append("return ")
            If AfterRowOnUpdate.Length > 0 Then
                .AppendFormat("{0}(oTbl, oRow)", AfterRowOnUpdate)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("OnRowBlur:function(oTbl, oRow){")
            .Append("return ")
            If OnRowBlur.Length > 0 Then
                .AppendFormat("{0}(oTbl, oRow)", OnRowBlur)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("BeforeCellOnClick:function(oTbl, oCell, oEvent){")
            .Append("return ")
            If BeforeCellOnClick.Length > 0 Then
                .AppendFormat(FormatEvent(BeforeCellOnClick, True), "oTbl, oCell, oEvent")
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("BeforeCellOnUpdate:function(oTbl, oCell, bPass, oControl){")
            .Append("return ")
            If BeforeCellOnUpdate.Length > 0 Then
                .AppendFormat(FormatEvent(BeforeCellOnUpdate, True), "oTbl, oCell, bPass, oControl")
            Else
                ' With no handler, the member returns the bPass flag it received, so the client's
                ' own pass/fail verdict for the cell update stands instead of being forced to
                ' true.
                .Append("bPass")
            End If
            .Append(";},")

            .Append("AfterCellOnUpdate:function(oTbl, oCell){")
            .Append("return ")
            If AfterCellOnUpdate.Length > 0 Then
                .AppendFormat("{0}(oTbl, oCell)", AfterCellOnUpdate)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("BeforeShowMenu:function(oTbl, oMenu){")
            .Append("return ")
            If BeforeShowMenu.Length > 0 Then
                .AppendFormat("{0}(oTbl, oMenu)", BeforeShowMenu)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("OnShowMenu:function(oTbl, oMenu){")
            .Append("return ")
            If OnShowMenu.Length > 0 Then
                .AppendFormat("{0}(oTbl, oMenu)", OnShowMenu)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("AfterShowMenu:function(oTbl, sMenuId){")
            .Append("return ")
            If AfterShowMenu.Length > 0 Then
                .AppendFormat("{0}(oTbl, sMenuId)", AfterShowMenu)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("OnCellClick:function(oTbl, iSection, oCell, oEvent){")
            .Append("return ")
            If OnCellClick.Length > 0 Then
                .AppendFormat("{0}(oTbl, iSection, oCell, oEvent)", OnCellClick)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("OnFixedColClick:function(oTbl, oRow){")
            .Append("return ")
            If OnFixedColClick.Length > 0 Then
                .AppendFormat("{0}(oTbl, oRow)", OnFixedColClick)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("OnInsertRow:function(oTbl){")
            .Append("return ")
            If OnInsertRow.Length > 0 Then
                .AppendFormat("{0}(oTbl)", OnInsertRow)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("OnAfterInsertRow:function(oTbl, oRow, oParam){")
            .Append("return ")
            If OnAfterInsertRow.Length > 0 Then
                .AppendFormat("{0}(oTbl, oRow, oParam)", OnAfterInsertRow)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("OnBeforeDeleteRow:function(oTbl, oRow){")
            .Append("return ")
            If OnBeforeDeleteRow.Length > 0 Then
                .AppendFormat(FormatEvent(OnBeforeDeleteRow, True), "oTbl, oRow")
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("OnAfterDeleteRow:function(oTbl){")
            .Append("return ")
            If OnAfterDeleteRow.Length > 0 Then
                .AppendFormat("{0}(oTbl)", OnAfterDeleteRow)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("OnRowDblClick:function(oTbl, iSection, oRow){")
            .Append("return ")
            If OnRowDblClick.Length > 0 Then
                .AppendFormat("{0}(oTbl, iSection, oRow)", OnRowDblClick)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("OnEmptySpaceClick:function(oTbl){")
            .Append("return ")
            If OnEmptySpaceClick.Length > 0 Then
                .AppendFormat("{0}(oTbl)", OnEmptySpaceClick)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("OnBeforeRowSelected:function(oTbl, oRow){")
            .Append("return ")
            If OnBeforeRowSelected.Length > 0 Then
                .AppendFormat("{0}(oTbl, oRow)", OnBeforeRowSelected)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("OnBeforeRowExpandAll:function(oTbl){")
            .Append("return ")
            If OnBeforeExpandAll.Length > 0 Then
                .AppendFormat("{0}(oTbl)", OnBeforeExpandAll)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("OnBeforeRowExpand:function(oTbl, oRowObj, bExpAll){")
            .Append("return ")
            If OnBeforeExpand.Length > 0 Then
                .AppendFormat("{0}(oTbl, oRowObj, bExpAll)", OnBeforeExpand)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("OnRowExpand:function(oTbl, oRowObj, oSubLevTd, bExpAll){")
            .Append("return ")
            If OnExpand.Length > 0 Then
                .AppendFormat("{0}(oTbl, oRowObj,  oSubLevTd, bExpAll)", OnExpand)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("OnAfterRowExpandAll:function(oTbl){")
            ' This member has no "return", so its body is either the bare handler call or just
            ' ";", and it returns undefined in both cases.
            If OnAfterExpandAll.Length > 0 Then
                .AppendFormat("{0}(oTbl)", OnAfterExpandAll)
            End If
            .Append(";},")

            .Append("OnAfterRowExpand:function(oTbl, oRowObj, bExpAll){")
            .Append("return ")
            If OnAfterExpand.Length > 0 Then
                .AppendFormat("{0}(oTbl, oRowObj, bExpAll)", OnAfterExpand)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("OnBeforeCollapseAll:function(oTbl){")
            .Append("return ")
            If OnBeforeCollapseAll.Length > 0 Then
                .AppendFormat("{0}(oTbl)", OnBeforeCollapseAll)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("OnBeforeRowCollapse:function(oTbl, oRowObj){")
            .Append("return ")
            If OnBeforeCollapse.Length > 0 Then
                .AppendFormat("{0}(oTbl, oRowObj)", OnBeforeCollapse)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("OnAfterRowCollapse:function(oTbl, oRowObj){")
            .Append("return ")
            If OnAfterCollapse.Length > 0 Then
                .AppendFormat("{0}(oTbl, oRowObj)", OnAfterCollapse)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("BeforeCellOnSelected:function(oTbl, oCell){")
            .Append("return ")
            If BeforeCellOnSelected.Length > 0 Then
                .AppendFormat("{0}(oTbl, oCell)", BeforeCellOnSelected)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("OnExportToExcel:function(oTbl){")
            .Append("return ")
            If OnExportToExcel.Length > 0 Then
                .AppendFormat("{0}(oTbl)", OnExportToExcel)
            Else
                ' With no handler, export falls back to the built-in Tbl_ExportToExcel. The
                ' doubled quotes in VB emit "" in the JavaScript, so the second argument is an
                ' empty string. The _mMExp menu item calls this member, so this default is what
                ' that item runs.
                .Append("Tbl_ExportToExcel(oTbl, """")")
            End If
            .Append(";},")

            .Append("BeforeColOnResize:function(oTbl, oParam){")
            .Append("return ")
            If BeforeColOnResize.Length > 0 Then
                .AppendFormat("{0}(oTbl, oParam)", BeforeColOnResize)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("OnKeyNavigation:function(oTbl, iKey){")
            .Append("return ")
            If OnKeyNavigation.Length > 0 Then
                .AppendFormat("{0}(oTbl, iKey)", OnKeyNavigation)
            Else
                .Append("true")
            End If
            .Append(";},")

            .Append("OnBeforeReloadView:function(oTbl, oParam){")
            .Append("return ")
            If OnBeforeReloadView.Length > 0 Then
                .AppendFormat(FormatEvent(OnBeforeReloadView, True), "oTbl, oParam")
            Else
                .Append("true")
            End If
            .Append(";},")

            ' Like OnAfterRowExpandAll, this member returns nothing; FormatEvent is called with
            ' False here instead of True.
            .Append("OnAfterReloadView:function(oTbl){ ")
            If OnAfterReloadView.Length > 0 Then
                .AppendFormat(FormatEvent(OnAfterReloadView, False), "oTbl")
            End If
            .Append(";},")

            .Append("OnBeforePaging:function(oTbl){")
            .Append("return ")
            If OnBeforePaging.Length > 0 Then
                .AppendFormat(FormatEvent(OnBeforePaging, True), "oTbl")
            Else
                .Append("true")
            End If
            .Append(";},")

            ' OnPagingRowRender and OnByPassSorting are written only when a handler is set, so
            ' otherwise the client object has no such member at all rather than a default.
            If OnPagingRowRender.Length > 0 Then
                .Append("OnPagingRowRender:function(sPid, iRN, oRowObj){")
                .AppendFormat("{0}(sPid, iRN, oRowObj)", OnPagingRowRender)
                .Append(";},")
            End If

            If OnByPassSorting.Length > 0 Then
                .Append("OnByPassSorting:function(sColName, bAsc, iDataType){")
                .AppendFormat("{0}(sColName, bAsc, iDataType)", OnByPassSorting)
                .Append(";},")
            End If
            .Append("emptyfunc:function(){}")

        End With
    End Sub

    ''' <summary>
    ''' Emits Menu_HideMenuItem calls for menu items that the current settings disallow; each id is
    ''' m_strId plus a suffix that AddMenuItems also uses. For example, with id "grid1" and
    ''' ShowHideColMenu off, the output starts with "Menu_HideMenuItem('grid1_mHH');". Because the
    ''' call sits inside the _AL load function, the items are created and then hidden on the client
    ''' when that function runs.
    ''' </summary>
    Private Sub HideClientMenuItems(ByRef sbTbl As StringBuilder)
        With sbTbl
            If Not ShowHideColMenu Then
                .AppendFormat("Menu_HideMenuItem('{0}_mHH');", m_strId)
                .AppendFormat("Menu_HideMenuItem('{0}_mHS');", m_strId)
            End If

            ' In both paging display modes the select, deselect, hide-selected and show-all row
            ' items are hidden whatever the row menu flags say. Otherwise each pair depends on its
            ' own flag and on the selection mode.
            If DisplayMode = DisplayStyle.Paging_Stack OrElse DisplayMode = DisplayStyle.Paging_Redraw Then
                .AppendFormat("Menu_HideMenuItem('{0}_mMSel');", m_strId)
                .AppendFormat("Menu_HideMenuItem('{0}_mMDSel');", m_strId)
                .AppendFormat("Menu_HideMenuItem('{0}_mMHSel');", m_strId)
                .AppendFormat("Menu_HideMenuItem('{0}_mMShw');", m_strId)
            Else
                ' Select-all and deselect-all stay visible only when ShowSelectRowMenu is on and
                ' the selection mode is MultipleRow.
                If Not ShowSelectRowMenu OrElse SelectionMode <> SelectionStyle.MultipleRow Then
                    .AppendFormat("Menu_HideMenuItem('{0}_mMSel');", m_strId)
                    .AppendFormat("Menu_HideMenuItem('{0}_mMDSel');", m_strId)
                End If

                ' Hide-selected and show-all stay visible when ShowHideRowMenu is on and any
                ' selection mode other than NoSelection is in use.
                If Not ShowHideRowMenu OrElse SelectionMode = SelectionStyle.NoSelection Then
                    .AppendFormat("Menu_HideMenuItem('{0}_mMHSel');", m_strId)
                    .AppendFormat("Menu_HideMenuItem('{0}_mMShw');", m_strId)
                End If
            End If

            ' This matches AddMenuItems, which adds the check-all and uncheck-all items only when
            ' m_intType is 1.
            If m_intType <> 1 Then
                .AppendFormat("Menu_HideMenuItem('{0}_mMCA');", m_strId)
                .AppendFormat("Menu_HideMenuItem('{0}_mMUCA');", m_strId)
            End If

            ' The filter heading and its items are always added by AddMenuItems, so this
            ' client-side hiding is the only thing that removes them when filtering is off.
            If Not AllowFilter Then
                .AppendFormat("Menu_HideMenuItem('{0}_mMHF');", m_strId)
                .AppendFormat("Menu_HideMenuItem('{0}_mMFE');", m_strId)
                .AppendFormat("Menu_HideMenuItem('{0}_mMFNE');", m_strId)
                .AppendFormat("Menu_HideMenuItem('{0}_mMFG');", m_strId)
                .AppendFormat("Menu_HideMenuItem('{0}_mMFGE');", m_strId)
                .AppendFormat("Menu_HideMenuItem('{0}_mMFL');", m_strId)
                .AppendFormat("Menu_HideMenuItem('{0}_mMFLE');", m_strId)
                .AppendFormat("Menu_HideMenuItem('{0}_mMFDF');", m_strId)
            End If

            If Not AllowSuppress Then
                .AppendFormat("Menu_HideMenuItem('{0}_mMHR');", m_strId)
                .AppendFormat("Menu_HideMenuItem('{0}_mMSC');", m_strId)
                .AppendFormat("Menu_HideMenuItem('{0}_mMSUAC');", m_strId)
                .AppendFormat("Menu_HideMenuItem('{0}_mMSHC');", m_strId)
                .AppendFormat("Menu_HideMenuItem('{0}_mMSAC');", m_strId)
            End If

            ' The edit items (insert, delete, cancel and their heading id) are hidden when
            ' m_intType is 0 or ShowEditMenu is off, even though AddMenuItems always adds insert,
            ' delete and cancel.
            If m_intType = 0 OrElse Not ShowEditMenu Then
                .AppendFormat("Menu_HideMenuItem('{0}_mMHE');", m_strId)
                .AppendFormat("Menu_HideMenuItem('{0}_mMCan');", m_strId)
                .AppendFormat("Menu_HideMenuItem('{0}_mMDel');", m_strId)
                .AppendFormat("Menu_HideMenuItem('{0}_mMIns');", m_strId)
            End If

        End With
    End Sub

    ''' <summary>
    ''' Writes three global functions named &lt;id&gt;_AL, &lt;id&gt;_AR and &lt;id&gt;_AUL. m_strId
    ''' is written unquoted, as the JavaScript identifier of the client table object. In the format
    ''' strings "{{" and "}}" produce literal braces. For example, id "grid1" gives "function
    ''' grid1_AL(oEvent){ Tbl_OnLoad(grid1, oEvent);".
    ''' </summary>
    Private Sub AddInitFunctions(ByRef sbTbl As StringBuilder)

        With sbTbl

            .AppendFormat("function {0}_AL(oEvent){{ Tbl_OnLoad({1}, oEvent);", m_strId, m_strId)
            ' Each input parameter becomes a Tbl_AddInputParam call. The key and the value's
            ' ToString are passed through Utility.ConvToJs and wrapped in single quotes.
            For Each key As String In _htInputParam.Keys
                .AppendFormat("Tbl_AddInputParam({0},'{1}','{2}');", m_strId, Utility.ConvToJs(key, True, False), Utility.ConvToJs(_htInputParam(key).ToString, True, False))
            Next
            ' The menu-hiding calls are written into the open _AL body, so they run at load after
            ' Tbl_OnLoad and the input parameters.
            HideClientMenuItems(sbTbl)

            ' A value of 0 or less writes no scroll call, leaving the initial column position
            ' alone; the same holds for rows below.
            If InitShowedCol > 0 Then
                .AppendFormat("Tbl_ScrollColumnTo({0}, {1});", m_strId, InitShowedCol.ToString)
            End If

            If InitShowedRow > 0 Then
                .AppendFormat("Tbl_ScrollRowTo({0}, {1});", m_strId, InitShowedRow.ToString)
            End If

            If AllowColReorder Then
                .AppendFormat("Tbl_InitReorderCol({0});", m_strId)
            End If

            ' The page's load handler is called with no arguments, as the last statement of _AL,
            ' after all built-in setup.
            If OnTblLoad.Length > 0 Then
                .AppendFormat("{0}();", OnTblLoad)
            End If
            ' Closes the _AL body opened by the "{{" in the first format string.
            .Append("}")

            ' Only when IsUsingCustomControlTag is true is _AL attached to the window load event
            ' here.
            If IsUsingCustomControlTag Then
                .AppendFormat("oW3C.attachEvent(window, 'onload', 'load', {0}_AL, true);", m_strId)
            End If


            ' oW3C.attachEvent is given both the "on"-prefixed and the bare event name. Resize is
            ' forwarded to the client object's own OnResize method, and beforeunload calls
            ' Tbl_SaveCK with the table object.
            .AppendFormat("function {0}_AR(oEvent){{ {1}.OnResize(oEvent); }}", m_strId, m_strId)
            .AppendFormat("oW3C.attachEvent(window, 'onresize', 'resize', {0}_AR, true);", m_strId)

            .AppendFormat("function {0}_AUL(){{ Tbl_SaveCK({1});}}", m_strId, m_strId)
            .AppendFormat("oW3C.attachEvent(window, 'onbeforeunload', 'beforeunload', {0}_AUL, true);", m_strId)
        End With

    End Sub

    ''' <summary>
    ''' Adds items to MenuHeaderRow and MenuMainRow, then renders both menus as HTML into sbTbl.
    ''' Each item's script runs its action and then calls
    ''' &lt;id&gt;.AfterShowMenu(&lt;id&gt;,'&lt;itemId&gt;'), so the AfterShowMenu callback written
    ''' by AddClientEvents receives the clicked item's id as sMenuId. Captions are looked up in
    ''' _hColStrings by string key.
    ''' </summary>
    Private Sub AddMenuItems(ByRef sbTbl As StringBuilder)
        With sbTbl

            ' The menu element ids end in _mHd and _mMn, and every item id is also prefixed with
            ' m_strId, so several tables on one page do not collide. Z-INDEX 10000 is set on both
            ' menus.
            MenuHeaderRow.ID = m_strId & "_mHd"
            MenuHeaderRow.Style.Item("Z-INDEX") = "10000"

            MenuHeaderRow.AddMenu(m_strId & "_mHH", _hColStrings("94944"), "Tbl_HideColumn(" & m_strId & ");" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mHH');", "", "", False)
            MenuHeaderRow.AddMenu(m_strId & "_mHS", _hColStrings("94945"), "Tbl_ShowAllHidedColumns(" & m_strId & ");" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mHS');", "", "", False)
            ' The header's show-all-rows item is added when rows can be hidden through selection
            ' or when filtering is allowed, since both leave rows hidden.
            If (ShowHideRowMenu AndAlso SelectionMode <> SelectionStyle.NoSelection) OrElse AllowFilter Then
                MenuHeaderRow.AddMenu(m_strId & "_mHShw", _hColStrings("94952"), "Tbl_ShowAllRows(" & m_strId & ");" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mHShw');", "", "", False)
            End If

            ' The export heading and item are added before the row move below, so they end up
            ' after the built-in items.
            If AllowExportToExcel Then
                MenuMainRow.AddMenuHead(m_strId & "_mMHEX", _hColStrings("41836"), False)
                MenuMainRow.AddMenu(m_strId & "_mMExp", _hColStrings("94954"), m_strId & ".OnExportToExcel(" & m_strId & ");" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mMExp');", "", "", False)
            End If

            ' Moves every row already in the main menu, including the export rows just added, into
            ' a temporary table. Adding a row to another table detaches it from its old parent, so
            ' Rows(0) changes on each pass and the loop ends once the source is empty.
            Dim Re As New Table
            While MenuMainRow.table.Rows.Count > 0
                Re.Rows.Add(MenuMainRow.table.Rows(0))
            End While

            MenuMainRow.ID = m_strId & "_mMn"
            MenuMainRow.Style.Item("Z-INDEX") = "10000"

            ' Insert, delete and cancel are always added; HideClientMenuItems hides them on the
            ' client for type 0 or when ShowEditMenu is off.
            MenuMainRow.AddMenu(m_strId & "_mMIns", _hColStrings("94953"), m_strId & ".OnInsertRow(" & m_strId & ");" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mMIns');", "", "", False)
            MenuMainRow.AddMenu(m_strId & "_mMDel", _hColStrings("93617"), "Tbl_DeleteSelectedRows(" & m_strId & ");" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mMDel');", "", "", False)
            MenuMainRow.AddMenu(m_strId & "_mMCan", _hColStrings("97232"), "Tbl_Cancel(" & m_strId & ");" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mMCan');", "", "", False)


            MenuMainRow.AddMenu(m_strId & "_mMSel", _hColStrings("94946"), "Tbl_SelectAllRows(" & m_strId & ");" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mMSel');", "", "", False)
            MenuMainRow.AddMenu(m_strId & "_mMDSel", _hColStrings("94947"), "Tbl_DeselectAllRows(" & m_strId & ");" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mMDSel');", "", "", False)
            MenuMainRow.AddMenu(m_strId & "_mMHSel", _hColStrings("94948"), "Tbl_HideSelectedRows(" & m_strId & ");" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mMHSel');", "", "", False)
            MenuMainRow.AddMenu(m_strId & "_mMShw", _hColStrings("94952"), "Tbl_ShowAllRows(" & m_strId & ");" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mMShw');", "", "", False)

            If m_intType = 1 Then
                MenuMainRow.AddMenu(m_strId & "_mMCA", _hColStrings("40170"), "Tbl_CheckAll(" & m_strId & ", true);" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mMCA');", "", "", False)
                MenuMainRow.AddMenu(m_strId & "_mMUCA", _hColStrings("40171"), "Tbl_CheckAll(" & m_strId & ", false);" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mMUCA');", "", "", False)
            End If

            ' Each filter item passes a distinct mode number from 0 to 5 to Tbl_FilterTable, and
            ' the last filter item reuses Tbl_ShowAllRows.
            MenuMainRow.AddMenuHead(m_strId & "_mMHF", _hColStrings("40781"), False)
            MenuMainRow.AddMenu(m_strId & "_mMFE", _hColStrings("40415"), "Tbl_FilterTable(" & m_strId & ", 0);" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mMFE');", "", "", False)
            MenuMainRow.AddMenu(m_strId & "_mMFNE", _hColStrings("40416"), "Tbl_FilterTable(" & m_strId & ", 1);" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mMFNE');", "", "", False)
            MenuMainRow.AddMenu(m_strId & "_mMFG", _hColStrings("40417"), "Tbl_FilterTable(" & m_strId & ", 2);" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mMFG');", "", "", False)
            MenuMainRow.AddMenu(m_strId & "_mMFGE", _hColStrings("40418"), "Tbl_FilterTable(" & m_strId & ", 3);" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mMFGE');", "", "", False)
            MenuMainRow.AddMenu(m_strId & "_mMFL", _hColStrings("40419"), "Tbl_FilterTable(" & m_strId & ", 4);" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mMFL');", "", "", False)
            MenuMainRow.AddMenu(m_strId & "_mMFLE", _hColStrings("40420"), "Tbl_FilterTable(" & m_strId & ", 5);" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mMFLE');", "", "", False)
            MenuMainRow.AddMenu(m_strId & "_mMFDF", _hColStrings("40421"), "Tbl_ShowAllRows(" & m_strId & ");" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mMFDF');", "", "", False)

            If AllowSuppress Then
                MenuMainRow.AddMenuHead(m_strId & "_mMHR", _hColStrings("40775"), False)
                MenuMainRow.AddMenu(m_strId & "_mMSC", _hColStrings("40776"), "Tbl_SuppressColumn(" & m_strId & ");" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mMSC');", "", "", False)
                MenuMainRow.AddMenu(m_strId & "_mMSUAC", _hColStrings("40777"), "Tbl_SuppressAllColumn(" & m_strId & ");" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mMSUAC');", "", "", False)
                MenuMainRow.AddMenu(m_strId & "_mMSHC", _hColStrings("40778"), "Tbl_UnsuppressColumn(" & m_strId & ");" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mMSHC');", "", "", False)
                MenuMainRow.AddMenu(m_strId & "_mMSAC", _hColStrings("40779"), "Tbl_UnsuppressAllColumn(" & m_strId & ");" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mMSAC');", "", "", False)
            End If

            ' The subtable expand-all and collapse-all items call Tbl_StExpandAll and
            ' Tbl_StCollapseAll on the object's tblMain. They are added only when subtables are
            ' expandable and ShowExpandAll is set; HideClientMenuItems has no matching hide for
            ' them.
            If SubtableExpandable AndAlso ShowExpandAll Then
                MenuMainRow.AddMenuHead(m_strId & "_mMHST", _hColStrings("81233"), False)
                MenuMainRow.AddMenu(m_strId & "_mMSTEA", _hColStrings("81234"), "Tbl_StExpandAll(" & m_strId & "," & m_strId & ".tblMain, true);" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mMSTEA');", "", "", False)
                MenuMainRow.AddMenu(m_strId & "_mMSTCA", _hColStrings("51020"), "Tbl_StCollapseAll(" & m_strId & "," & m_strId & ".tblMain, true);" & m_strId & ".AfterShowMenu(" & m_strId & ",'" & m_strId & "_mMSTCA');", "", "", False)
            End If

            ' Puts the saved rows back after the built-in items, keeping their original relative
            ' order because Rows(0) is taken each time.
            While Re.Rows.Count > 0
                MenuMainRow.table.Rows.Add(Re.Rows(0))
            End While


            ' Both menus are rendered into one writer, header first and then main, and the
            ' combined markup is appended to sbTbl as a single block. 32767 is only the starting
            ' capacity; the builder grows as needed.
            Dim sbM As New StringBuilder(32767)
            Dim wM As New System.IO.StringWriter(sbM)
            Dim hM As New HtmlTextWriter(wM)

            ' The menus are rendered directly here, so each one is given the page, root path,
            ' accept-language and IE flag it would otherwise lack before RenderControl is called.
            With MenuHeaderRow
                .oPage = oPage
                .RootPath = RootPath
                .AcceptLanguage = AcceptLanguage
                .IsIE = IsIE
                .RenderControl(hM)
            End With

            With MenuMainRow
                .oPage = oPage
                .RootPath = RootPath
                .AcceptLanguage = AcceptLanguage
                .IsIE = IsIE
                .RenderControl(hM)
            End With

            .Append(sbM.ToString)
            sbM = Nothing
            wM = Nothing
            hM = Nothing
        End With
    End Sub

#End Region

End Class
