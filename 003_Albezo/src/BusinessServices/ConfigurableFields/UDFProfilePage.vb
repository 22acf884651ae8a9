Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Xml
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.[Shared].CommandObjects
Imports System.Globalization
Imports Albezo.Core

Namespace BusinessServices.ConfigurableFields
''' <summary>
''' Renders the user-defined field (UDF) values of one entity as HTML table markup, grouped into
''' collapsible sections, and registers the client script that toggles those sections and lazily
''' loads their contents. RenderUDFSection registers the script and then builds the section list.
''' Each section link row either embeds PrintExpandedUDFSection output or leaves an empty div that
''' the browser fills later through a callback. PrintColumnField and PrintNewRow emit the individual
''' field cells and share the lCtr and rCtr cursors as mutable instance state. EntityID, EntityType,
''' Section, ResourceID, UI and oPage are expected to be set before rendering starts.
''' </summary>
Public Class UDFProfilePage
    Inherits BusinessBase

#Region " Private members "

    ''' <summary>
    ''' Default language id, overwritten in the constructor by the value that oGlobal resolves from
    ''' the Accept-Language header.
    ''' </summary>
    Private _strLangId As String = "E"
    ''' <summary>
    ''' Default code id, likewise overwritten in the constructor; it is passed together with the
    ''' language id to every localized string lookup.
    ''' </summary>
    Private _strCodeId As String = "USA"
    ''' <summary>
    ''' Raw Accept-Language header of the current request, captured in the constructor and handed to
    ''' CP_SetLocale.
    ''' </summary>
    Private m_strAcceptLanguage As String
    Private m_strEntityID As String = String.Empty
    Private m_strEntityType As String = String.Empty
    Private m_strSection As String = String.Empty
    Private _strResourceID As String = String.Empty
    Private m_strUI As String = "W"
    Private _strSessionID As String = String.Empty
    ''' <summary>
    ''' Controls whether AddHyperLink and SetHeaderLinks emit anchors. It is also passed through the
    ''' callback URL so that lazily loaded sections honour the same setting.
    ''' </summary>
    Private _showEntityLinks As Boolean = True
    ''' <summary>
    ''' Page whose ClientScript manager receives the script blocks in AddScripts; that method
    ''' dereferences it without checking.
    ''' </summary>
    Private m_oPage As Page = Nothing
    ''' <summary>
    ''' Stored without a trailing slash so that AddRootPath can append paths that start with "/".
    ''' </summary>
    Private m_strRootPath As String = String.Empty
    ''' <summary>
    ''' Script snippets that AddJavaScriptNodes emits as evalJS nodes for the client ExecuteUDFJS
    ''' function to evaluate.
    ''' </summary>
    Private m_strJSEval As New ArrayList()
    Private _tbl As Table

    Private oUtility As Utility
    ''' <summary>
    ''' Localized strings, keyed by string id, loaded once in the constructor and used for the
    ''' section-name fallback, caption titles, the placeholder text and the tooltip of the header
    ''' toggle.
    ''' </summary>
    Private hColStrings As Hashtable
    Private m_IsITD As Boolean = False
    Private m_GetMandatory As Boolean = True
    Private m_StrUDFGrpId As String = String.Empty
    Private bExitFor As Boolean = False
    ''' <summary>
    ''' Cursor into the left (or single) column row array. PrintColumnField reads it and writes it
    ''' back, and PrintExpandedUDFSection resets it for each section.
    ''' </summary>
    Private lCtr As Integer = 0
    ''' <summary>
    ''' Cursor into the right column row array, used only in two-column layouts.
    ''' </summary>
    Private rCtr As Integer = 0
    ''' <summary>
    ''' Loop variable of the two-column row loop; it is held as a field but is only read inside that
    ''' loop.
    ''' </summary>
    Private iMaxRowCtr As Integer = 0

    Private oGlobal As New Albezo.CommonServices.Globalization

#End Region

#Region " Properties "

    Public Property RootPath() As String
        Get
            Return m_strRootPath
        End Get
        Set(ByVal Value As String)
            ' A value of "/app/" becomes "/app", so AddRootPath("/JS/x.js") yields "/app/JS/x.js"
            ' instead of a doubled slash. Assigning Nothing throws, because TrimEnd is called on
            ' the value.
            m_strRootPath = Value.TrimEnd("/"c)
        End Set
    End Property

    Public Property IsITD() As Boolean
        Get
            Return m_IsITD
        End Get
        Set(ByVal Value As Boolean)
            m_IsITD = Value
        End Set
    End Property

    Public Property GetMandatory() As Boolean
        Get
            Return m_GetMandatory
        End Get
        Set(ByVal Value As Boolean)
            m_GetMandatory = Value
        End Set
    End Property

    Public Property EntityID() As String
        Get
            Return m_strEntityID
        End Get
        Set(ByVal value As String)
            m_strEntityID = value
        End Set
    End Property

    Public Property EntityType() As String
        Get
            Return m_strEntityType
        End Get
        Set(ByVal value As String)
            m_strEntityType = value
        End Set
    End Property
    Public Property Section() As String
        Get
            Return m_strSection
        End Get
        Set(ByVal value As String)
            m_strSection = value
        End Set
    End Property

    Public Property ResourceID() As String
        Get
            Return _strResourceID
        End Get
        Set(ByVal value As String)
            _strResourceID = value
        End Set
    End Property

    Public Property UI() As String
        Get
            Return m_strUI
        End Get
        Set(ByVal value As String)
            m_strUI = value
        End Set
    End Property

    Public Property SessionID() As String
        Get
            Return _strSessionID
        End Get
        Set(ByVal value As String)
            _strSessionID = value
        End Set
    End Property

    ''' <summary>
    ''' The property name keeps its spelling; callers must use it exactly as written.
    ''' </summary>
    Public Property AcceptLangauge() As String
        Get
            Return m_strAcceptLanguage
        End Get
        Set(ByVal Value As String)
            m_strAcceptLanguage = Value
        End Set
    End Property

    Public Property oPage() As Page
        Get
            Return m_oPage
        End Get
        Set(ByVal value As Page)
            m_oPage = value
        End Set
    End Property

    Public Property ShowEntityLinks() As Boolean
        Get
            Return _showEntityLinks
        End Get
        Set(ByVal value As Boolean)
            _showEntityLinks = value
        End Set
    End Property

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Requires an active HTTP request, since HttpContext.Current is Nothing outside one and
    ''' reading its Request would throw.
    ''' </summary>
    Public Sub New()
        Me.m_strAcceptLanguage = HttpContext.Current.Request.ServerVariables("HTTP_ACCEPT_LANGUAGE")
        ' The locale must be set before LangId and CodeId are read, because those values come from
        ' it.
        oGlobal.CP_SetLocale(Me.AcceptLangauge)
        Me._strLangId = oGlobal.LangId
        Me._strCodeId = oGlobal.CodeId
        ' All strings this class needs are fetched in one batch, so a new string id used elsewhere
        ' in the class must also be added to this array.
        hColStrings = oGlobal.GetStrings(Me._strLangId, Me._strCodeId, New String() {"98733", "90898", "95259", "92175", "43406"})
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Scripts are registered first, so oPage must be set before this call. The returned HTML
    ''' references toggleLink and showHideHeaderDesc, which only exist once AddScripts has run.
    ''' </summary>
    Public Function RenderUDFSection() As String

        AddScripts()

        Return PrintTextCodeInfo()

    End Function

    ''' <summary>
    ''' Renders the fields of one section, either in two columns (LayoutStyle 1, split by LeftR) or
    ''' in one column (LayoutStyle 0), after the section's header. An empty id or the all-zero GUID
    ''' instead renders single-column fields whose SectionId equals the given text. It is called by
    ''' PrintNewLinkRow for sections that were expanded last time.
    ''' </summary>
    Public Function PrintExpandedUDFSection(ByVal sUDFGroupId As String) As String

        Dim strOut As New StringBuilder
        Dim oRows() As DataRow
        Dim oNewRows() As DataRow
        ' The full field set is queried again on every call, so each expanded section costs one
        ' more stored procedure call.
        Dim oDS As DataSet = GetUDFTextandCodes()
        Dim oGroupDS As New DataSet
        Dim drEach As DataRow
        Dim arrSectionIDs As New ArrayList
        Dim iCappedCtr As Integer = 0
        Dim iRowSpan As Integer = 0
        Dim strCaption As String = String.Empty
        Dim strTableHeader As String = "<table border=""0"" width=""100%"" cellpadding=""2"" cellspacing=""0"" style=""margin-left:0px"">"
        Dim bIsEndColumn As Boolean = False


        ' Braces are removed so the value matches the bare-GUID form used in the comparison below
        ' and in the Select filter text.
        sUDFGroupId = sUDFGroupId.Replace("{", String.Empty).Replace("}", String.Empty)
        If sUDFGroupId <> "00000000-0000-0000-0000-000000000000" AndAlso sUDFGroupId.Length > 0 Then

            ' The group query confirms that the section belongs to this entity's layout. If there
            ' is no group row or no field row, an empty string is returned instead of an empty
            ' table.
            oGroupDS = GetUDFGroup(sUDFGroupId, Me.m_strUI)
            If oGroupDS.Tables(0).Rows.Count = 0 OrElse oDS.Tables(0).Rows.Count = 0 Then
                Return String.Empty
            End If

            With strOut
                .Append(strTableHeader + _
                        vbCrLf)
                For Each drEach In oGroupDS.Tables(0).Rows

                    Dim strSectionID As String = String.Empty
                    Dim iCond As Integer = 0

                    ' A DBNull SectionId becomes an empty string, and that row is then skipped by
                    ' the length check below.
                    strSectionID = IIf(IsDBNull(drEach("SectionId")), String.Empty, drEach("SectionId").ToString())
                    strSectionID = strSectionID.Replace("{", String.Empty).Replace("}", String.Empty)
                    If strSectionID.Length > 0 Then
                        ' LeftR 0 marks the left column and LeftR 1 the right column. Sorting by
                        ' ItemOrder and then ItemName keeps the values of one multi-select item
                        ' adjacent, which PrintColumnField relies on to merge them into one cell.
                        oNewRows = oDS.Tables(0).Select("SectionId = '" + strSectionID + "' And LeftR = 0 And LayoutStyle = 1", "ItemOrder, ItemName, CodeDescription ASC")
                        oRows = oDS.Tables(0).Select("SectionId = '" + strSectionID + "' And LeftR = 1 And LayoutStyle = 1", "ItemOrder, ItemName, CodeDescription ASC")

                        If oNewRows.Count > 0 OrElse oRows.Count > 0 Then
                            ' Both cursors restart at zero for each section, because they are
                            ' shared with PrintColumnField across calls.
                            Me.lCtr = 0
                            Me.rCtr = 0
                            .Append(PrintSectionHeader(strSectionID, CStr(1)))
                            ' The loop runs as many times as the longer column has rows. For
                            ' example, 3 left rows and 1 right row give 3 iterations, and the
                            ' right side prints empty filler cells once its single row is used.
                            iCond = CInt(IIf(oNewRows.Count > oRows.Count, oNewRows.Count, oRows.Count))

                            If iCond > 0 Then

                                For Me.iMaxRowCtr = 0 To iCond - 1
                                    ' The left call opens the table row and the right call closes
                                    ' it, so the two calls must stay in this order. bPrintEmpty
                                    ' becomes true once the column's cursor has passed its last
                                    ' row.
                                    .Append(Me.PrintColumnField(oNewRows, False, True, (Me.lCtr >= oNewRows.Count AndAlso Me.lCtr <= iCond)))
                                    .Append(Me.PrintColumnField(oRows, True, True, (Me.rCtr >= oRows.Count AndAlso Me.rCtr <= iCond)))

                                    ' Multi-select items can move a cursor forward by several rows
                                    ' in one call, so this guard stops the loop once a cursor has
                                    ' gone past the iteration count.
                                    If (Me.lCtr > iCond Or Me.rCtr > iCond) Then
                                        Exit For
                                    End If
                                Next
                            End If
                        Else
                            Me.lCtr = 0
                            ' Fallback for sections with no two-column rows: the same section is
                            ' queried again for single-column rows.
                            oNewRows = oDS.Tables(0).Select("SectionId = '" + strSectionID + "' And LayoutStyle = 0", "ItemOrder, ItemName, CodeDescription ASC")
                            If oNewRows.Count <= 0 Then
                                ' A section with no rows in either layout gets no header at all.
                                Continue For
                            End If

                            .Append(Me.PrintSectionHeader(strSectionID, CStr(0)))
                            ' This loop ends because PrintColumnField moves lCtr forward by at
                            ' least one whenever rows remain.
                            While Me.lCtr < oNewRows.Count
                                .Append(Me.PrintColumnField(oNewRows, False, False, False))
                            End While
                        End If
                    End If

                    If bIsEndColumn Then
                        Exit For
                    End If
                Next
                .Append("</table>")
            End With
            bIsEndColumn = False
        Else
            With strOut
                .Append(strTableHeader + _
                        vbCrLf)
                ' sUDFGroupId is empty or the all-zero GUID here, so only fields stored under that
                ' same SectionId text are matched.
                oNewRows = oDS.Tables(0).Select("SectionId = '" + sUDFGroupId + "' And LayoutStyle = 0", "ItemOrder, ItemName, CodeDescription ASC")
                Me.lCtr = 0
                While Me.lCtr < oNewRows.Count
                    .Append(Me.PrintColumnField(oNewRows, False, False, False))
                End While
                .Append("</table>")

            End With
        End If

        Return strOut.ToString

    End Function

    ''' <summary>
    ''' Builds the top-level list. Rows without a real section are printed flat, and the first row
    ''' of each distinct section becomes a collapsible link row, expanded or not depending on a
    ''' stored UDF cookie. intCount numbers the link rows and is part of each container id, so the
    ''' cookie key written by the client script matches the id rendered here. For example, flat rows
    ''' A and B followed by two rows of section S1 and one of S2 give S1 index 2 and S2 index 3.
    ''' </summary>
    Private Function PrintTextCodeInfo() As String

        Dim oDS As DataSet
        Dim oRow As DataRow
        Dim intCount As Integer = 0
        Dim blnPrintLink As Boolean = False
        Dim arrSectionIds As New ArrayList
        Dim strOut As New StringBuilder
        Dim strPrevItemName As String = String.Empty
        Dim blnHasUDFCookie As Boolean = True

        oDS = GetUDFTextandCodes()
        ' Cookies are loaded before the emptiness check, so this query runs even when no fields
        ' exist.
        Dim oUDFCookies As DataSet = GetUDFCookies()

        If oDS.Tables.Count = 0 OrElse oDS.Tables(0).Rows.Count = 0 Then Return String.Empty

        ' Without any UDF cookie, every section is rendered collapsed.
        If oUDFCookies.Tables.Count = 0 OrElse oUDFCookies.Tables(0).Rows.Count = 0 Then blnHasUDFCookie = False

        With strOut
            .Append("<table border=""0"" width=""100%"" cellpadding=""2"" cellspacing=""0"" style=""margin-left:0px"">" & vbCrLf)

            For Each oRow In oDS.Tables(0).Rows
                'Print all rows where col is SectionID
                If Not oRow.IsNull("SectionId") AndAlso String.Compare(oRow("SectionId").ToString, String.Empty) <> 0 AndAlso String.Compare(oRow("SectionId").ToString.Replace("{", String.Empty).Replace("}", String.Empty), "00000000-0000-0000-0000-000000000000") <> 0 Then
                    If Not arrSectionIds.Contains(oRow("SectionId").ToString) Then
                        arrSectionIds.Add(oRow("SectionId").ToString)
                        If blnHasUDFCookie Then
                            ' A matching cookie exists when the user last left this section
                            ' expanded, because toggleLink saves the cookie on expand and deletes
                            ' it on collapse. The section is then rendered open, with its contents
                            ' filled in on the server.
                            If oUDFCookies.Tables(0).Select("ObjId2 = 'UDFLayout" & Section & intCount.ToString & "'").Length > 0 Then
                                .Append(PrintNewLinkRow(oRow, intCount, True))
                            Else
                                .Append(PrintNewLinkRow(oRow, intCount, False))
                            End If
                        Else
                            .Append(PrintNewLinkRow(oRow, intCount, False))
                        End If
                        blnPrintLink = True
                    Else
                        ' A repeated row of an already listed section cancels the increment at the
                        ' end of the loop, so intCount advances only for distinct sections and for
                        ' flat rows.
                        intCount -= 1
                    End If

                Else
                    ' Once a section link has been printed, the next row without a section
                    ' produces one more link row and ends the walk.
                    If blnPrintLink Then
                        If blnHasUDFCookie Then
                            If oUDFCookies.Tables(0).Select("ObjId2='UDFLayout" & Section & intCount.ToString & "'").Length > 0 Then
                                .Append(PrintNewLinkRow(oRow, intCount, True))
                            Else
                                .Append(PrintNewLinkRow(oRow, intCount, False))
                            End If
                        Else
                            .Append(PrintNewLinkRow(oRow, intCount, False))
                        End If
                        Exit For
                    End If

                    ' Passing the previous ItemName lets PrintNewRow close the prior item's row
                    ' and start a new caption cell only when the item changes, so consecutive
                    ' values of one item share a cell.
                    .Append(PrintNewRow(oRow, strPrevItemName, False))
                    strPrevItemName = CStr(oRow("ItemName"))
                End If
                intCount += 1
            Next
            .Append("</table>" & vbCrLf)

            If intCount = 0 Then
                strOut.Replace(strOut.ToString, String.Empty)
            End If

            ' Both data sets are disposed before returning, since nothing after this point uses
            ' them.
            oDS.Dispose()
            oDS = Nothing
            oUDFCookies.Dispose()
            oUDFCookies = Nothing

            Return strOut.ToString()
        End With
    End Function

    ''' <summary>
    ''' Emits the header row of one section, with a plus or minus image and a title link that both
    ''' call toggleLink, followed by a container div with the id UDFLayout + Section + intCount.
    ''' When expanded, the div is visible, marked load="1" and filled now. When collapsed, it is
    ''' hidden, empty and marked load="0" until the client fetches its contents.
    ''' </summary>
    Private Function PrintNewLinkRow(ByVal oRow As DataRow, ByVal intCount As Integer, ByVal blnHasUDFCookie As Boolean) As String

        Dim strOut As New StringBuilder

        ' LayoutStyle is compared as a boolean and passed to toggleLink as "1" or "0", which
        ' reaches the callback URL as the layoutstyle parameter.
        Dim strLayoutStyle As String = IIf(oRow("LayoutStyle") = True, "1", "0")
        ' A section with an empty name shows a localized fallback caption.
        Dim strSectionName As String = IIf(String.Compare(oRow("SectionName").ToString(), String.Empty) = 0, hColStrings("95259"), oRow("SectionName").ToString())
        Dim sGUIDSecID As String = oRow("SectionId").ToString.Replace("{", String.Empty).Replace("}", String.Empty)
        ' These values sit inside JavaScript string literals within HTML attributes, so
        ' ToJsArgument applies both layers of encoding.
        Dim sEntityTypeArg As String = ToJsArgument(EntityType)
        Dim sEntityIDArg As String = ToJsArgument(EntityID)
        Dim sSectionArg As String = ToJsArgument(Section)
        ' The attribute-encoded Section forms part of the img and div ids. toggleLink rebuilds
        ' those ids from the decoded string, so they match as long as the encoding leaves Section
        ' unchanged.
        Dim sSectionAttr As String = HttpUtility.HtmlAttributeEncode(Section)
        With strOut
            .Append("<tr>" + vbCrLf)
            .Append("   <td class=""TableRow"" colspan=""3"">" + vbCrLf)
            If blnHasUDFCookie Then
                ' The third argument is EntityType + "_" + GUID. toggleLink removes the
                ' "EntityType_" prefix with a regex to recover the bare section GUID for the
                ' callback.
                .Append("       <img src=""/images/treeview/minus.gif"" name=""" & sSectionAttr & """ id=""imgUDFLayout" & sSectionAttr + intCount.ToString & """ onclick=""javascript:toggleLink('" + sEntityTypeArg + "','" + sEntityIDArg + "','" + sEntityTypeArg + "_" + sGUIDSecID + "','" + strLayoutStyle + "', '" + sSectionArg + "', '" + intCount.ToString + "')""/>&nbsp;" + vbCrLf)
                .Append("       <a title=""" + Utility.ConvToHTML(strSectionName, True, False) + """ style=""text-decoration:none"" href=""javascript:toggleLink('" + sEntityTypeArg + "','" + sEntityIDArg + "','" + sEntityTypeArg + "_" + sGUIDSecID + "','" + strLayoutStyle + "', '" + sSectionArg + "', '" + intCount.ToString + "')"" > " + Utility.ConvToHTML(TruncateTitle(strSectionName), True, False) + "</a>" + vbCrLf)
                .Append("   </td>" + vbCrLf)
                .Append("</tr>" + vbCrLf)
                .Append("<tr>" + vbCrLf)
                .Append("   <td colspan=""3"">" + vbCrLf)
                .Append("       <div id=""UDFLayout" + sSectionAttr + intCount.ToString + """ style=""display:block"" load=""1"">")
                ' The expanded contents are rendered synchronously within the same request, which
                ' adds one stored procedure call per open section.
                .Append(PrintExpandedUDFSection(sGUIDSecID))
                .Append("</div>" + vbCrLf)
                .Append("   </td>" + vbCrLf)
                .Append("</tr>" + vbCrLf)
            Else
                .Append("       <img src=""/images/treeview/plus.gif"" name=""" & sSectionAttr & """ id=""imgUDFLayout" & sSectionAttr + intCount.ToString & """ onclick=""javascript:toggleLink('" + sEntityTypeArg + "','" + sEntityIDArg + "','" + sEntityTypeArg + "_" + sGUIDSecID + "','" + strLayoutStyle + "', '" + sSectionArg + "', '" + intCount.ToString + "')""/>&nbsp;" + vbCrLf)
                .Append("       <a title=""" + Utility.ConvToHTML(strSectionName, True, False) + """ style=""text-decoration:none"" href=""javascript:toggleLink('" + sEntityTypeArg + "','" + sEntityIDArg + "','" + sEntityTypeArg + "_" + sGUIDSecID + "','" + strLayoutStyle + "', '" + sSectionArg + "', '" + intCount.ToString + "')"" > " + Utility.ConvToHTML(TruncateTitle(strSectionName), True, False) + "</a>" + vbCrLf)
                .Append("   </td>" + vbCrLf)
                .Append("</tr>" + vbCrLf)
                .Append("<tr>" + vbCrLf)
                .Append("   <td colspan=""3"">" + vbCrLf)
                .Append("       <div id=""UDFLayout" + sSectionAttr + intCount.ToString + """ style=""display:none"" load=""0""></div>" + vbCrLf)
                .Append("   </td>" + vbCrLf)
                .Append("</tr>" + vbCrLf)
            End If
            ' Marker comment in the output that labels where this block ends.
            .Append("<!-- PrintNewLinkRow -->")

        End With

        PrintNewLinkRow = strOut.ToString


    End Function

    ''' <summary>
    ''' Renders one field value. A new ItemName starts a caption cell and a value cell, while a
    ''' repeated ItemName appends to the already open value cell. Multi-select values are separated
    ''' by "; " and the cell stays open until PrintColumnField closes it. blnNewCol is true in
    ''' two-column layouts and keeps the previous row from being closed here.
    ''' </summary>
    Public Function PrintNewRow(ByVal oRow As DataRow, ByVal strPrevItemName As String, ByVal blnNewCol As Boolean) As String

        ' The full caption description goes into the title attribute, and the shortened form from
        ' TruncateCaption is the visible text.
        Dim strCaptionDesc As String = GetDescriptionCommand.GetCaptionDescription(CStr(oRow("ElemName")), CStr(oRow("ItemName"))).Description
        Dim strCaption As String = TruncateCaption(strCaptionDesc)

        Dim strOut As New StringBuilder
        Dim strDesc As String = String.Empty
        Dim strEndTag As String = String.Empty
        ' This local variable hides the UI property inside this method, so Me.UI keeps its value.
        Dim UI As String = String.Empty

        ' UDFType selects the value source: 1 code description, 2 free text, 3 number, 4 date.
        Select Case CInt(oRow("UDFType"))
            Case 1 ' Text codes
                strDesc = Utility.ConvToHTML(oRow("CodeDescription").ToString, True, False)
                If oRow("AssociatedEntity").ToString.Length > 0 Then
                    ' A code that points to another entity becomes a link to that entity. The code
                    ' GUID, formatted by Utility.FormatGuid, serves as that entity's id.
                    strDesc = AddHyperLink(oRow("AssociatedEntity").ToString, Utility.FormatGuid(oRow("UDFCode")), strDesc)
                End If
                UI = IIf(blnNewCol, "width=""45%""", String.Empty)

            Case 2 'Text
                UI = IIf(blnNewCol, "width=""45%""", String.Empty)
                ' The text is HTML-encoded and its line breaks converted before WrapWithLink runs.
                ' Text that contains "<BR>" after this conversion is therefore left unlinked.
                strDesc = WrapWithLink(Utility.ConvCRtoBR(Utility.ConvToHTML(oRow("UDFText").ToString, True, False)))

            Case 3 'Number
                UI = IIf(blnNewCol, "width=""20%""", String.Empty)
                ' The stored value is read with the invariant culture and shown with four
                ' decimals. For example, 1234.5 shows as "1,234.5000" under a culture whose group
                ' separator is a comma.
                strDesc = FormatNumber(Convert.ToDecimal(oRow("UDFNumber"), CultureInfo.InvariantCulture), 4)
                If strDesc.Length > 0 Then
                    If blnNewCol Then
                        strEndTag = "</td><td class=""rowUnderline"" colspan=""1"" valign=""top"" width=""20%"" title=""" + Utility.ConvToHTML(CStr(hColStrings("98733")), True, False) + """>"
                    Else
                        strEndTag = "</td><td class=""rowUnderline"" colspan=""1"" valign=""top"" title=""" + Utility.ConvToHTML(CStr(hColStrings("98733")), True, False) + """>"
                    End If
                Else
                    If blnNewCol Then
                        strEndTag = "</td><td class=""rowUnderline"" colspan=""1"" valign=""top"" width=""20%"" >&nbsp;"
                    Else
                        strEndTag = "</td><td class=""rowUnderline"" colspan=""1"" valign=""top"" >&nbsp;"
                    End If
                End If
                ' In single-column mode the extra cell is closed at once, because no neighbouring
                ' column will close it.
                If Not blnNewCol Then
                    strEndTag = strEndTag + "</td>"
                End If
            Case 4 'Date
                ' The value is shown with the short date pattern of the current culture.
                Dim dtm As Date = Convert.ToDateTime(CDate(oRow("UDFDate")), CultureInfo.InvariantCulture)
                strDesc = dtm.ToShortDateString()
                UI = IIf(blnNewCol, "width=""25%""", String.Empty)
        End Select

        With strOut
            ' A change of ItemName starts a new field. The previous field's row is closed here
            ' only in single-column mode and only when a previous field exists.
            If String.Compare(strPrevItemName, CStr(oRow("ItemName"))) <> 0 Then
                If String.Compare(strPrevItemName, String.Empty) <> 0 AndAlso Not blnNewCol Then
                    .Append("</td></tr>" + vbCrLf)
                End If

                ' Spaces in the title become &nbsp; so the tooltip text stays on one line, and the
                ' nowrap caption cell holds the shortened caption.
                .Append("<td colspan=""1"" nowrap class=""titleUnderline"" width=""5%"" valign=""top"" title=""" + Replace(Utility.ConvToHTML(strCaptionDesc, True, False), " ", "&nbsp;") + """>" + Utility.ConvToHTML(strCaption, True, False) + "&nbsp;</td>")
                ' The value cell spans two columns, and its width depends on the type: 45% for
                ' codes and text, 20% for numbers, 25% for dates.
                Select Case CInt(oRow("UDFType"))
                    Case 1, 2
                        .Append("<td class=""rowUnderline"" colspan=""2"" valign=""top"" width=""45%"" >")
                    Case 3
                        .Append("<td class=""rowUnderline"" colspan=""2"" valign=""top"" width=""20%"" >")
                    Case 4
                        .Append("<td class=""rowUnderline"" colspan=""2"" valign=""top"" width=""25%"" >")
                End Select
                If strDesc.Length > 0 Then
                    .Append(strDesc)
                    ' For multi-select items the cell stays open with a "; " separator so the next
                    ' value of the same item is appended; single-value items close the cell. When
                    ' MultiSelect is null, neither is appended.
                    If Not oRow.IsNull("MultiSelect") Then
                        If oRow("MultiSelect") = True Then
                            .Append("; ")
                        Else
                            .Append("</td>")
                        End If
                    End If
                Else
                    .Append("&nbsp;</td>")

                End If
            ElseIf strDesc.Length > 0 Then
                .Append(strDesc)
                If Not oRow.IsNull("MultiSelect") Then
                    If oRow("MultiSelect") = True Then
                        .Append("; ")
                    Else
                        .Append("</td>")
                    End If
                End If
            Else
                ' An empty value still closes its cell, with a non-breaking space so the cell
                ' keeps its height.
                .Append("&nbsp;</td>")
            End If

            'Print end column tag for DateUDF type
            If CInt(oRow("UDFType")) = 4 Then
                .Append(strEndTag)
            End If
        End With
        PrintNewRow = strOut.ToString()
    End Function

    ''' <summary>
    ''' Prints the next field of one column from the shared cursor (rCtr for the right column in
    ''' two-column mode, otherwise lCtr) and writes the advanced cursor back at the end. The left or
    ''' single call opens &lt;tr&gt; and the right call closes it, so one left and one right call
    ''' make one table row. All consecutive multi-select values of an item are used up in one call.
    ''' An exhausted column prints empty filler cells when bPrintEmpty is set.
    ''' </summary>
    Private Function PrintColumnField(ByVal oColData() As DataRow, ByVal bRCol As Boolean, ByVal bDualCol As Boolean, ByVal bPrintEmpty As Boolean) As String

        Dim strOut As New StringBuilder

        Dim iColCtr As Integer = 0
        If bDualCol Then
            If bRCol Then
                iColCtr = Me.rCtr
            Else
                iColCtr = Me.lCtr
            End If
        Else
            iColCtr = Me.lCtr
        End If

        With strOut
            If oColData.Count > 0 Then
                ' Only the left or single column opens the row; the right column continues the row
                ' the left call opened.
                If Not bRCol Then
                    .Append("<tr>")
                End If
                If iColCtr < oColData.Count Then
                    ' The first unprinted row is multi-select, so the loop below keeps taking rows
                    ' while they stay multi-select.
                    If Not oColData(iColCtr).IsNull("MultiSelect") AndAlso oColData(iColCtr)("MultiSelect") = True Then

                        'Process multival udf

                        While iColCtr < oColData.Count AndAlso Not oColData(iColCtr).IsNull("MultiSelect") AndAlso Not oColData(iColCtr)("MultiSelect") = False
                            ' Passing the previous row's ItemName lets PrintNewRow decide whether
                            ' this value starts a new caption or continues the open cell.
                            If iColCtr > 0 Then

                                ' call method to print new row

                                .Append(PrintNewRow(oColData(iColCtr), oColData(iColCtr - 1)("ItemName").ToString, True))

                                ' The loop stops as soon as the next row belongs to another item,
                                ' leaving the cursor on that item for the next call. For rows
                                ' [Colour:Red, Colour:Blue, Size:L] with the cursor at 1, Blue is
                                ' appended, the cursor moves to 2, the cell is closed and the loop
                                ' exits.
                                If iColCtr < oColData.Length - 1 Then
                                    If oColData(iColCtr + 1)("ItemName").ToString <> oColData(iColCtr)("ItemName").ToString Then
                                        iColCtr += 1
                                        .Append("</td>")
                                        Exit While
                                    Else
                                        iColCtr += 1
                                    End If
                                ElseIf iColCtr = (oColData.Length - 1) Then
                                    ' if last row is multiselect then append td
                                    .Append("</td>")
                                    iColCtr += 1
                                End If
                            Else
                                ' Index 0 has no predecessor, so an empty previous name forces a
                                ' caption cell. The next-item check then starts from index 1.
                                .Append(PrintNewRow(oColData(iColCtr), "", False))
                                If oColData.Length = 1 Then
                                    iColCtr += 1
                                    Exit While
                                Else
                                    iColCtr += 1
                                End If
                            End If
                        End While

                        ' In two-column mode the right column closes the table row after its
                        ' multi-select cell.
                        If bRCol And bDualCol Then
                            .Append("</tr>")
                        End If
                    Else

                        ' Non-multi-select row: exactly one row is printed, and the cursor moves
                        ' forward by one.
                        If iColCtr > 0 AndAlso iColCtr < oColData.Count Then
                            .Append(PrintNewRow(oColData(iColCtr), oColData(iColCtr - 1)("ItemName").ToString, bDualCol))
                            iColCtr += 1

                        Else
                            .Append(PrintNewRow(oColData(iColCtr), "", bDualCol))
                            iColCtr += 1
                        End If
                        ' This condition reduces to bRCol, so only the right column closes the
                        ' row.
                        If bRCol OrElse (bRCol And bDualCol) Then
                            .Append("</tr>")
                        End If
                    End If

                ElseIf bDualCol Then
                    ' Print Empty Row
                    If bPrintEmpty Then
                        If Not bRCol Then
                            .Append("<td colspan=""1"" nowrap class=""titleUnderline"" width=""5%"" valign=""top"" title="""")>&nbsp;</td>")
                            .Append("<td class=""rowUnderline"" colspan=""2"" valign=""top"" width=""45%"" >&nbsp;</td>")
                        Else
                            ' The right filler starts with </td> and ends the row it shares with
                            ' the left column.
                            .Append("</td><td colspan=""1"" nowrap class=""titleUnderline"" width=""5%"" valign=""top"" title="""")>&nbsp;</td>")
                            .Append("<td class=""rowUnderline"" colspan=""2"" valign=""top"" width=""45%"" >&nbsp;</td></tr>")
                            .Append("<!-- PrintNewRow -->")
                        End If
                        ' The cursor moves past the end so the caller's bounds check can stop the
                        ' loop.
                        iColCtr += 1
                    End If
                End If
            ElseIf bDualCol Then
                If bPrintEmpty Then
                    If Not bRCol Then
                        .Append("<tr><td colspan=""1"" nowrap class=""titleUnderline"" width=""5%"" valign=""top"" title="""")>&nbsp;</td>")
                        .Append("<td class=""rowUnderline"" colspan=""2"" valign=""top"" width=""45%"" >&nbsp;</td>")
                    Else
                        .Append("<td colspan=""1"" nowrap class=""titleUnderline"" width=""5%"" valign=""top"" title="""")>&nbsp;</td>")
                        .Append("<td class=""rowUnderline"" colspan=""2"" valign=""top"" width=""45%"" >&nbsp;</td></tr>")
                        .Append("<!-- PrintNewRow -->")
                    End If
                    iColCtr += 1
                End If

            End If

        End With
        ' The advanced cursor is written back to the same field it was read from, which is what
        ' lets successive calls continue where the previous one ended.
        If bDualCol Then
            If bRCol Then
                Me.rCtr = iColCtr
            Else
                Me.lCtr = iColCtr
            End If
        Else
            Me.lCtr = iColCtr
        End If

        PrintColumnField = strOut.ToString

    End Function

    ''' <summary>
    ''' Looks up the section's group row. In "G" mode the lookup is restricted to the Profile UI
    ''' format and also returns the UI section order. Otherwise it is restricted to the internal
    ''' section reference given by Section. The placeholders are positional, so the parameters must
    ''' be added in the same order as the ? marks appear in the SQL.
    ''' </summary>
    Private Function GetUDFGroup(ByVal strGrpId As String, Optional ByVal sWin As String = "W") As DataSet

        Dim oDS As New DataSet
        Dim db As New DBAccess
        Dim alParams As New ArrayList
        Dim strSQL As String = String.Empty

        Try
            If sWin = "G" Then
                strSQL = "SELECT DISTINCT us.SectionId, us.SectionName, us.SectionOrder, uf.uisectionorder " & _
                        "FROM UDFSection us INNER JOIN UDFLayout ul ON us.SectionId = ul.SectionId " & _
                        "INNER JOIN UDFUISection uf ON us.UDFUISectionId = uf.UDFUISectionId " & _
                        "INNER JOIN UDFUIFormat ut ON ut.udfuiformatid = uf.udfuiformatid " & _
                        "WHERE us.SectionId = ? " & _
                        "AND us.Entity = ul.Entity " & _
                        "AND ut.UIFormatName = 'Profile' " & _
                        "ORDER BY uf.uisectionorder, us.SectionOrder ASC"
                alParams.Add(New DataAccess.CPDBParameter("@SectionId", DbType.Guid, Utility.GetGUID(strGrpId)))
            Else
                strSQL = "SELECT DISTINCT us.SectionId, us.SectionName, us.SectionOrder " & _
                        "FROM UDFSection us INNER JOIN UDFUISection uf ON us.UDFUISectionId = uf.UDFUISectionId " & _
                        "INNER JOIN UDFLayout ul ON us.SectionId = ul.SectionId WHERE uf.InternalSectRef = ? " & _
                        "AND us.SectionId = ? " & _
                        "AND us.Entity = ul.Entity " & _
                        "ORDER BY us.SectionOrder ASC"
                With alParams
                    .Add(New DataAccess.CPDBParameter("@InternalSectRef", DbType.String, m_strSection))
                    .Add(New DataAccess.CPDBParameter("@SectionId", DbType.Guid, Utility.GetGUID(strGrpId)))
                End With
            End If


            oDS = db.ExecuteDataSet(strSQL, alParams, CommandType.Text, MissingSchemaAction.Add, 0)

            ' The parameter list is cleared once the query has run, since it is not reused.
            alParams.Clear()

        Catch objExp As Exception
            ' Callers receive a plain Exception that carries only the original message.
            Throw New Exception(objExp.Message)
        Finally
            ' The data access object is released in Finally, on success as well as on failure.
            If Not db Is Nothing Then
                db.ReleaseObjects()
                db = Nothing
            End If
        End Try


        Return oDS

    End Function

    ''' <summary>
    ''' Runs the stored procedure that returns every UDF value of the entity for this resource,
    ''' language and section. Later code reads these columns: SectionId, SectionName, LayoutStyle,
    ''' LeftR, ItemName, ItemOrder, ElemName, UDFType, CodeDescription, UDFText, UDFNumber, UDFDate,
    ''' UDFCode, AssociatedEntity and MultiSelect. It is called once by PrintTextCodeInfo and once
    ''' more by each PrintExpandedUDFSection.
    ''' </summary>
    Public Function GetUDFTextandCodes() As DataSet

        Dim dsGetUDFTextandCodes As New DataSet
        Dim oDBO As New DBAccess
        Dim oList As New ArrayList
        Try

            'Calling Stored Procedure"UDF_GetTextAndCodes"
            With oList
                .Add(New DataAccess.CPDBParameter("@EntityID", DbType.Guid, Utility.GetGUID(EntityID)))
                .Add(New DataAccess.CPDBParameter("@Entity", DbType.String, EntityType))
                .Add(New DataAccess.CPDBParameter("@ResourceID", DbType.Guid, Utility.GetGUID(_strResourceID)))
                .Add(New DataAccess.CPDBParameter("@ITDFlag", DbType.Boolean, m_IsITD))
                ' The client-portal flag is true when UI equals "G", ignoring case.
                .Add(New DataAccess.CPDBParameter("@bClientPortal", DbType.Boolean, String.Compare("G", UI, True) = 0))
                .Add(New DataAccess.CPDBParameter("@Language", DbType.String, _strLangId))
                .Add(New DataAccess.CPDBParameter("@SectionRef", DbType.String, m_strSection))
                .Add(New DataAccess.CPDBParameter("@GetMandatory", DbType.Boolean, m_GetMandatory))
            End With

            dsGetUDFTextandCodes = oDBO.ExecuteDataSet("UDF_GetTextAndCodes", oList, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)

            oList.Clear()

        Catch excError As Exception
            Throw New Exception(excError.Message)
        Finally
            'Always deallocate objects in a finally block
            If Not oDBO Is Nothing Then
                oDBO.ReleaseObjects()
                oDBO = Nothing
            End If
        End Try

        Return dsGetUDFTextandCodes
    End Function

    ''' <summary>
    ''' Returns the ObjId2 values of this resource's UDF cookies. These hold names of the form
    ''' UDFLayout + Section + index, written by toggleLink when a section is expanded, and
    ''' PrintTextCodeInfo uses them to decide which sections start open. The NOLOCK hint reads
    ''' without waiting on locks.
    ''' </summary>
    Private Function GetUDFCookies() As DataSet
        Dim oDS As New DataSet
        Dim db As New DBAccess
        Dim alParams As New ArrayList
        Dim strSQL As String = String.Empty
        Try
            With alParams
                .Add(New DataAccess.CPDBParameter("@Rid", DbType.Guid, Utility.GetGUID(_strResourceID)))
                .Add(New DataAccess.CPDBParameter("@ObjId", DbType.String, "UDF"))
            End With
            strSQL = "SELECT c.ObjId2 FROM Cookies c WITH (NOLOCK) WHERE c.Rid = @Rid AND c.[ObjId] = @ObjId"

            oDS = db.ExecuteDataSet(strSQL, alParams, CommandType.Text, MissingSchemaAction.Add, 0)

            alParams.Clear()

        Catch objExp As Exception
            Throw New Exception(objExp.Message)
        Finally
            If Not db Is Nothing Then
                db.ReleaseObjects()
                db = Nothing
            End If
        End Try
        Return oDS
    End Function

    ''' <summary>
    ''' Wraps each stored snippet in an evalJS element under one javascript element, the structure
    ''' that the client function ExecuteUDFJS looks for with //javascript/evalJS. The returned node
    ''' is created by the given document but not attached; the caller must append it.
    ''' </summary>
    Public Function AddJavaScriptNodes(ByVal oXMLDoc As XmlDocument) As XmlNode

        Dim JSNode As XmlNode = oXMLDoc.CreateElement("javascript")
        Dim oEvalNode As XmlNode
        Dim strEval As String = String.Empty


        For Each strEval In m_strJSEval
            oEvalNode = oXMLDoc.CreateElement("evalJS")
            oEvalNode.InnerText = strEval
            JSNode.AppendChild(oEvalNode)
        Next

        Return JSNode
    End Function

    ''' <summary>
    ''' Shortens text longer than 55 characters to its first 55 characters plus "...". For example,
    ''' a 60-character name becomes 58 characters, and text of 55 characters or fewer is returned
    ''' unchanged.
    ''' </summary>
    Private Function TruncateTitle(ByVal str As String) As String
        TruncateTitle = String.Empty
        If Len(str) > 55 Then
            TruncateTitle = Mid(str, 1, 55) & "..."
        Else
            TruncateTitle = str
        End If
    End Function

    ''' <summary>
    ''' Applies the localized format string with id 90898 to the caption, shortened first when it is
    ''' longer than 55 characters.
    ''' </summary>
    Public Function TruncateCaption(ByVal str As String) As String
        TruncateCaption = String.Empty
        If Len(str) > 55 Then
            TruncateCaption = oGlobal.GetDString(Me._strLangId, Me._strCodeId, "90898", New String() {TruncateTitle(str), String.Empty})
        Else
            TruncateCaption = oGlobal.GetDString(Me._strLangId, Me._strCodeId, "90898", New String() {str, String.Empty})
        End If
    End Function

    ''' <summary>
    ''' Turns a code description into a link to its associated entity. Nothing is linked in "G" mode
    ''' or when ShowEntityLinks is off. The first Select handles entity types gated only by a
    ''' feature flag and returns right away. The remaining types need a database access check, and
    ''' only a true result lets the second Select build a link. Any entity type not listed stays
    ''' plain text.
    ''' </summary>
    Public Function AddHyperLink(ByVal strEntity As String, ByVal strEntityID As String, ByVal strDesc As String) As String
        Dim strOut As String = String.Empty
        Dim UI As String = String.Empty
        Dim strtmp As String = String.Empty

        If String.Compare(Me.UI, "G", True) = 0 Or Not ShowEntityLinks Then
            strOut = strDesc
            Return strOut
        End If

        strOut = strDesc
        ' The query string carries the resource, session and UI values as HTML-attribute-encoded
        ' text. The entity id is appended to it unchanged by each link below.
        UI = "?rid=" + HttpUtility.HtmlAttributeEncode(ResourceID) + "&sno=" + HttpUtility.HtmlAttributeEncode(SessionID) + "&ui=" + HttpUtility.HtmlAttributeEncode(Me.UI)
        Dim blnAccess As Object = Nothing
        Dim oDBO As New DBAccess
        Dim arrList As New ArrayList

        Try

            Select Case strEntity
                ' When the resource lacks the feature, strOut keeps the unlinked description.
                Case "ACT" '{SharedEntity("Entity.Activity")}
                    If CPFeatures.CheckFeature(_strResourceID, "ACM") Then
                        strOut = "<a href=""/core/sales/vwActivityInfo.asp" + UI + "&sActId=" + strEntityID + """>" + strDesc + "</a>"
                    Else
                        ' don't allow link
                    End If
                    Return strOut
                Case "AST" '{SharedEntity("Entity.Asset")}
                    strOut = strDesc
                    Return strOut
                Case "CAM" '{SharedEntity("Entity.Campaign")}
                    If CPFeatures.CheckFeature(_strResourceID, "VCP") Then
                        strOut = "<a href=""/Core/Campaigns/frCampaignInfo.aspx" + UI + "&CampaignId=" + strEntityID + """>" + strDesc + "</a>"
                    Else
                        ' don't allow link
                    End If
                    Return strOut
                Case "COM" '{SharedEntity("Entity.Competitor")}
                    If CPFeatures.CheckFeature(_strResourceID, "CV") Then
                        strOut = "<a href=""/Applications/Competitors/frCompetitorInfo.aspx" + UI + "&comp=" + strEntityID + """>" + strDesc + "</a>"
                    Else
                        ' don't allow link
                    End If
                    Return strOut
                Case "WKG" '{SharedEntity("Entity.Workgroup")}
                    strOut = "<a href=""/Core/Views/vwWorkgroupDesc.asp" + UI + "&sWorkgroupId=" + strEntityID + """>" + strDesc + "</a>"
                Case "POR" '{SharedEntity("Entity.Portfolio")}
                    If CPFeatures.CheckFeature(_strResourceID, "PFV") Then
                        strOut = "<a href=""/portfolio/frportfolioinfo.asp" + UI + "&PortfolioId=" + strEntityID + """>" + strDesc + "</a>"
                    Else
                        ' don't allow link
                    End If
                    Return strOut
            End Select

            'Check Feature Access
            If String.Compare(strEntity, "POR") = 0 Then
                ' The access-check function is given "PRT" where the profile code is "POR".
                strEntity = "PRT"
            End If

            With arrList
                .Add(New DataAccess.CPDBParameter("@ResourceID", DbType.Guid, Utility.GetGUID(_strResourceID)))
                .Add(New DataAccess.CPDBParameter("@EntityID", DbType.Guid, Utility.GetGUID(strEntityID)))
                .Add(New DataAccess.CPDBParameter("@Entity", DbType.String, strEntity))
            End With


            ' The scalar result comes back as an Object and is compared to False with late
            ' binding. A null or DBNull result is handled first and leaves the description
            ' unlinked.
            blnAccess = oDBO.ExecuteScalar("Select dbo.F_AccessCheck (?, ?, ?, 0)", arrList, CommandType.Text, 0)

            arrList.Clear()

            If blnAccess Is Nothing OrElse IsDBNull(blnAccess) Then
                Return strOut
            End If

            If blnAccess = False Then
                'Exit if no cview access
                Return strOut
            End If

            Select Case strEntity
                Case "CON" '{SharedEntity("Entity.Contact")}
                    strOut = "<a href=""/core/contact/frContactInfo.aspx" + UI + "&sContactId=" + strEntityID + """>" + strDesc + "</a>"
                ' These entity types navigate through the client function navigateToProfile,
                ' called with the entity code and id, rather than through a page URL.
                Case "CUS", "OPP", "PRJ", "RES", "REQ" '{SharedEntity("Entity.Client")}, {SharedEntity("Entity.Opportunity")}, {SharedEntity("Entity.Project")}, {SharedEntity("Entity.Resource")}, {SharedEntity("Entity.Request")}
                    strOut = String.Format("<a href=""javascript:navigateToProfile('{0}', '{1}'); "">" + _
                                            " {2} </a>", strEntity, strEntityID, strDesc)
                Case "ENG" '{SharedEntity("Entity.Engagement")}
                    If CPFeatures.CheckFeature(_strResourceID, "VE") Then
                        strOut = String.Format("<a href=""javascript:navigateToProfile('{0}', '{1}'); "">" + _
                                            " {2} </a>", "ENG", strEntityID, strDesc)
                    Else
                        ' don't allow link
                    End If
                Case "PRD" '{SharedEntity("Entity.Product")}
                    strOut = "<a href=""/core/products/frProductInfo.aspx" + UI + "&ProductId=" + strEntityID + """>" + strDesc + "</a>"
                Case "TSK" '{SharedEntity("Entity.Task")}
                    strOut = "<a href=""/Core/Views/vwTaskDetail.asp" + UI + "&sTaskId=" + strEntityID + """>" + strDesc + "</a>"
                Case "PRT" '{SharedEntity("Entity.Portfolio")}
                    If CPFeatures.CheckFeature(_strResourceID, "PFV") Then
                        strOut = "<a href=""/portfolio/frportfolioinfo.asp" + UI + "&PortfolioId=" + strEntityID + """>" + strDesc + "</a>"
                    Else
                        ' don't allow link
                    End If
                Case "INV" '{SharedEntity("Entity.Invoice")}
                    If CPFeatures.CheckFeature(_strResourceID, "VI") Then
                        strOut = "<a href=""/Core/Report/rpInvoiceGeneral.asp" + UI + "&iNum=1&sFormat=/Core/Report/uiInvoiceGeneral.asp&sInvoiceId=" + strEntityID + """>" + strDesc + "</a>"
                    Else
                        ' don't allow link
                    End If
                Case "TMF" '{SharedEntity("Entity.TeamSpace")}
                    strOut = "<a href=""/Applications/TeamSpace/Views/vwTeamSpaceAll.aspx" + UI + "&teamf=" + strEntityID + "&nodeid=&type=TF&view=date"">" + strDesc + "</a>"
            End Select
        Catch excError As Exception
            Throw New Exception(excError.Message)
            'Always release objects in a finally block
        Finally
            If Not oDBO Is Nothing Then
                oDBO.ReleaseObjects()
                oDBO = Nothing
            End If
        End Try

        Return strOut

    End Function

    Public Function WrapWithLink(ByVal sUDFTextValue As String) As String
        Dim strOutput As String = sUDFTextValue
        Select Case True
            Case System.Text.RegularExpressions.Regex.IsMatch(sUDFTextValue, "<BR>")
                strOutput = sUDFTextValue
            Case System.Text.RegularExpressions.Regex.IsMatch(sUDFTextValue, "^http\:\/\/*|^http\:\\\\*|^https\:\/\/*|^https\:\\\\*|^ftp\:\/\/*|^ftp\:\\\\*|^\\\\")
                strOutput = "<a href=""" + sUDFTextValue + """ target=""_blank"">" + sUDFTextValue + "</a>"
            Case System.Text.RegularExpressions.Regex.IsMatch(sUDFTextValue, "^ftp\.*")
                strOutput = "<a href=""ftp://" + sUDFTextValue + """ target=""_blank"">" + sUDFTextValue + "</a>"
            Case System.Text.RegularExpressions.Regex.IsMatch(sUDFTextValue, "^www\.*")
                strOutput = "<a href=""http://" + sUDFTextValue + """ target=""_blank"">" + sUDFTextValue + "</a>"
            Case System.Text.RegularExpressions.Regex.IsMatch(sUDFTextValue, "^\w+((-\w+)|(\.\w+))*\@[A-Za-z0-9]+((\.|-)[A-Za-z0-9]+)*\.[A-Za-z0-9]{2,3}$")
                strOutput = "<a href=""mailto:" + sUDFTextValue + """>" + sUDFTextValue + "</a>"
        End Select
        Return strOutput
    End Function

    ''' <summary>
    ''' Registers the shared external scripts and one inline block with toggleLink, DoCallback,
    ''' showHideHeaderDesc, jscss, the cookie helpers and ExecuteUDFJS. Resource, session, UI and
    ''' section values are JavaScript-string-encoded before being embedded. Each block is registered
    ''' once per page type and key, so a second instance on the same page does not re-register
    ''' anything.
    ''' </summary>
    Public Sub AddScripts()
        Dim scriptsStr As New StringBuilder()
        Dim sResourceIDJs As String = HttpUtility.JavaScriptStringEncode(ResourceID)
        Dim sSessionIDJs As String = HttpUtility.JavaScriptStringEncode(SessionID)
        Dim sUIJs As String = HttpUtility.JavaScriptStringEncode(UI)
        Dim sSectionJs As String = HttpUtility.JavaScriptStringEncode(Section)

        Dim oType As Type = oPage.GetType
        ' Both inXMLW3C.js and inW3CErrorHandling.js are registered under the single check for the
        ' first key.
        If Not oPage.ClientScript.IsClientScriptBlockRegistered(oType, "inXMLW3C.js") Then
            'This is global page. So use the main js in JS folder.
            oPage.ClientScript.RegisterClientScriptBlock(oType, "inXMLW3C.js", "<script type=""text/javascript"" language=""javascript"" src=""" + AddRootPath("/JS/inXMLW3C.js") + """></script>" + vbCrLf)
            oPage.ClientScript.RegisterClientScriptBlock(oType, "inW3CErrorHandling.js", "<script type=""text/javascript"" language=""javascript"" src=""" + AddRootPath("/JS/inW3CErrorHandling.js") + """></script>" + vbCrLf)
        End If
        If Not oPage.ClientScript.IsClientScriptBlockRegistered(oType, "inCookieHandling.js") Then
            'This is global page. So use the main js in JS folder.
            oPage.ClientScript.RegisterClientScriptBlock(oType, "inCookieHandling.js", "<script type=""text/javascript"" language=""javascript"" src=""" + AddRootPath("/JS/inCookieHandling.js") + """></script>" + vbCrLf)

        End If

        With scriptsStr
            .Append("<script language=""javascript"" type=""text/javascript"" >" + vbCrLf)
            ' The base URI from the DataServicesBaseURI app setting is used by
            ' GetUDFSessionCookies to read cookies on the client.
            .Append("var sDtaServicesBaseURI = '" + System.Configuration.ConfigurationManager.AppSettings("DataServicesBaseURI") + "';" + vbCrLf)
            ' toggleLink flips the UDFLayout div between shown and hidden and swaps the plus and
            ' minus images. On collapse it deletes the server cookie; on expand it saves the
            ' cookie and reloads the div synchronously from EntityProfiles.aspx through
            ' DoCallback, which sets load to 1. The load=='0' check runs after either branch, so a
            ' never-loaded div that is collapsed gets the localized placeholder text.
            .Append("   function toggleLink( entity, entityId, sSectionId, layoutstyle, strSection, iOrder ) " + vbCrLf + _
                    "   { " + vbCrLf + _
                    "       try " + vbCrLf + _
                    "       { " + vbCrLf + _
                    "           var rx = new RegExp('^(' + entity + '_)(.+)$','gi');" + vbCrLf + _
                    "           var udfGroupId = sSectionId.replace(rx,'$2');" + vbCrLf + _
                    "           var sSectionOrder =  strSection + iOrder; " + vbCrLf + _
                    "           if ( document.getElementById('UDFLayout'+ sSectionOrder).style.display=='block') " + vbCrLf + _
                    "           {" + vbCrLf + _
                    "               document.getElementById('UDFLayout'+ sSectionOrder).style.display='none'; " + vbCrLf + _
                    "               document.getElementById('imgUDFLayout' + sSectionOrder).src = '/images/treeview/plus.gif'; " + vbCrLf + _
                    "               oServerCookie.deleteCookie('/DataServices/', '" & sResourceIDJs & "', 'UDF', 'UDFLayout'+ sSectionOrder);" & _
                    "           }" + vbCrLf + _
                    "           else" + vbCrLf + _
                    "           {" + vbCrLf + _
                    "               document.getElementById('UDFLayout'+ sSectionOrder).style.display='block'; " + vbCrLf + _
                    "               document.getElementById('imgUDFLayout'+ sSectionOrder).src = '/images/treeview/minus.gif'; " + vbCrLf + _
                    "               oServerCookie.saveCookie('/DataServices/', '" & sResourceIDJs & "', 'UDF', 'UDFLayout'+ sSectionOrder, '<cookie><displaycolumns>collapsed</displaycolumns></cookie>');" + vbCrLf + _
                    "               DoCallback('UDFLayout'+ sSectionOrder, '/UDF/EntityProfiles.aspx?rid=" & sResourceIDJs & "&sno=" & sSessionIDJs & "&ui=" & sUIJs & "&showEntityLinks=" & ShowEntityLinks & "&entityID=' + entityId + '&entity=' + entity + '&hideDiv=UDFLayout'+ sSectionOrder + '&section=' + strSection + '&layoutstyle=' + layoutstyle + '&sectionId=' + udfGroupId);" + vbCrLf + _
                    "           }" + vbCrLf + _
                    "           if ( document.getElementById('UDFLayout'+ sSectionOrder).getAttribute('load') == '0' ) " + vbCrLf + _
                    "           {" + vbCrLf + _
                    "               document.getElementById('UDFLayout'+ sSectionOrder).innerHTML = """ + Utility.ConvToHTML(hColStrings("92175").ToString, True, False) + """; " + vbCrLf + _
                    "               document.getElementById('UDFLayout'+ sSectionOrder).setAttribute('load','1'); " + vbCrLf + _
                    "           }" + vbCrLf + _
                    "       }" + vbCrLf + _
                    "       catch(e) {alert(e.message);} " + vbCrLf + _
                    "   }" + vbCrLf + _
                    "   function DoCallback( oDiv, sURL ) " + vbCrLf + _
                    "   { " & vbCrLf & _
                    "       var xmlHTTP = CreateXMLHTTP(); " + vbCrLf + _
                    "       xmlHTTP.open('POST', sURL, false); " + vbCrLf + _
                    "       xmlHTTP.send(""""); " + vbCrLf + _
                    "       document.getElementById( oDiv ).setAttribute('load', '1'); " + vbCrLf + _
                    "       document.getElementById( oDiv ).innerHTML = xmlHTTP.responseText; " + vbCrLf + _
                    "   } " + vbCrLf + _
                    "   function showHideHeaderDesc(sIdPart, slineNum) " + vbCrLf + _
                    "   { " + vbCrLf + _
                    "    if ($(""#UDF_DV_"" + sIdPart)[0].style.display == ""block"") " + vbCrLf + _
                    "    { " + vbCrLf + _
                    "       $(""#UDF_DV_"" + sIdPart)[0].style.display = ""none""; " + vbCrLf + _
                    "       $(""#UDF_DV_"" + sIdPart)[0].style.height = ""0em""; " + vbCrLf + _
                    "    } " + vbCrLf + _
                    "    else " + vbCrLf + _
                    "    { " + vbCrLf + _
                    "       $(""#UDF_DV_"" + sIdPart)[0].style.display = ""block""; " + vbCrLf)

            ' showHideHeaderDesc sets the header height to the line count times a factor in em:
            ' 1.29 in "G" mode, 1.25 for languages E, J and K, and 1.3 otherwise. For example, 4
            ' lines under E give 5em.
            If String.Compare(Me.UI, "G", True) = 0 Then
                .Append("       $(""#UDF_DV_"" + sIdPart)[0].style.height = (slineNum * 1.29) + ""em""; " & vbCrLf)
            Else
                Select Case Me._strLangId
                    Case "E"
                        .Append("       $(""#UDF_DV_"" + sIdPart)[0].style.height = (slineNum * 1.25) + ""em""; " & vbCrLf)
                    Case "J"
                        .Append("       $(""#UDF_DV_"" + sIdPart)[0].style.height = (slineNum * 1.25) + ""em""; " & vbCrLf)
                    Case "K"
                        .Append("       $(""#UDF_DV_"" + sIdPart)[0].style.height = (slineNum * 1.25) + ""em""; " & vbCrLf)
                    Case Else
                        .Append("       $(""#UDF_DV_"" + sIdPart)[0].style.height = (slineNum * 1.3) + ""em""; " & vbCrLf)
                End Select
            End If

            ' GetUDFSessionCookies reads a stored cookie and simulates a click on the matching
            ' image to reopen its section. CheckUDFSessionCookies does this for every element
            ' whose tag name equals the Section value. ExecuteUDFJS evaluates the evalJS nodes
            ' produced by AddJavaScriptNodes.
            .Append("    } " + vbCrLf + _
                    "   } " + vbCrLf + _
                    "" + vbCrLf + _
                    "function jscss(a,o,c1,c2) " + vbCrLf + _
                    "{ " + vbCrLf + _
                    "   switch (a){ " + vbCrLf + _
                    "       case 'swap': " + vbCrLf + _
                    "           o.className=!jscss('check',o,c1)?o.className.replace(c2,c1): o.className.replace(c1,c2); " + vbCrLf + _
                    "           break;" + vbCrLf + _
                    "       case 'add': " + vbCrLf + _
                    "           if(!jscss('check',o,c1)){o.className+=o.className?' '+c1:c1;} " + vbCrLf + _
                    "           break; " + vbCrLf + _
                    "       case 'remove': " + vbCrLf + _
                    "           var rep=o.className.match(' '+c1)?' '+c1:c1; " + vbCrLf + _
                    "           o.className=o.className.replace(rep,''); " + vbCrLf + _
                    "           break; " + vbCrLf + _
                    "       case 'check': " + vbCrLf + _
                    "           return new RegExp('\\b'+c1+'\\b').test(o.className)" + vbCrLf + _
                    "           break; " + vbCrLf + _
                    "   } " + vbCrLf + _
                    "} " + vbCrLf + _
                    "function GetUDFSessionCookies(sResID, sSection)" + vbCrLf + _
                    "{" + vbCrLf + _
                    "   var oCookie = oServerCookie.getCookie(sDtaServicesBaseURI, sResID, ""UDF"", sSection); " + vbCrLf + _
                    "   if (oCookie == null) return;" + vbCrLf + _
                    "   var mImg = document.getElementById(""img"" + oCookie.ObjId2); " + vbCrLf + _
                    "   if(mImg) eventFired( mImg, ""onclick"", ""click"" ); " + vbCrLf + _
                    "}" + vbCrLf + _
                    "function ExecuteUDFJS( oXML )" + vbCrLf + _
                    "{" + vbCrLf + _
                    "   for (var x = 0; x <= getXMLNodes(oXML, ""//javascript/evalJS"").length - 1; x++)" + vbCrLf + _
                    "   {" + vbCrLf + _
                    "       eval(getNodeText(getXMLNodes(oXML, ""//javascript/evalJS"")[x])); " + vbCrLf + _
                    "   }" + vbCrLf + _
                    "}" + vbCrLf + _
                    "function CheckUDFSessionCookies() " + vbCrLf + _
                    "{ " + vbCrLf + _
                    "   var fs = document.getElementsByTagName(""" & sSectionJs & """); " + vbCrLf + _
                    "   for (var i = 0; i < fs.length; i++) " + vbCrLf + _
                    "   { " + vbCrLf + _
                    "       GetUDFSessionCookies(""" & sResourceIDJs & """, fs[i].id); " + vbCrLf + _
                    "   } " + vbCrLf + _
                    "} " + vbCrLf + _
                    "</script> " + vbCrLf)
        End With

        ' The first block registered under the "toggle" key stays in effect, so values embedded by
        ' a later instance on the same page are not used.
        If Not oPage.ClientScript.IsClientScriptBlockRegistered(oType, "toggle") Then
            oPage.ClientScript.RegisterClientScriptBlock(oType, "toggle", scriptsStr.ToString)
        End If
    End Sub

    Private Function AddRootPath(ByVal strPath As String) As String

        ' RootPath has no trailing slash, so strPath is expected to start with "/".
        Return RootPath + strPath

    End Function

    ''' <summary>
    ''' The value is JavaScript-escaped first and then HTML-attribute-encoded. The browser decodes
    ''' attribute entities before the JavaScript runs, so the string reaches toggleLink with only
    ''' its JavaScript escaping left.
    ''' </summary>
    Private Shared Function ToJsArgument(ByVal value As String) As String
        Return HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(value))
    End Function

    ''' <summary>
    ''' Builds an optional descriptive header for a section from three queries: section order,
    ''' header text with display settings, and header links. It returns an empty string unless the
    ''' header text is non-empty. Templates with placeholders are filled in at the end: '^' and '#'
    ''' in the toggle link, and '#', '*' and '?' in the div. Two-column sections span 5 columns and
    ''' single-column sections span 3.
    ''' </summary>
    Private Function PrintSectionHeader(ByVal sSectionId As String, ByVal sLayoutStyle As String) As String

        Dim sHeaderText As String = String.Empty
        Dim sSecName As String = String.Empty
        Dim sColHeader As String = String.Empty
        Dim sFinalSectEndRow As String = String.Empty
        Dim sToggleLink As String = String.Empty
        Dim sGreyBar As String = String.Empty
        Dim sDivId As String = String.Empty
        Dim sDivEndTag As String = String.Empty
        Dim iSectionOrder As Integer
        Dim DBO As New DBAccess
        Dim arr As New ArrayList
        Dim SQL As String = String.Empty
        Dim SecOrder As DataSet
        Dim strDiv As String = String.Empty
        Dim bShowHeader As Boolean
        Dim iHdrDispLines As Integer = 1
        Dim strReturn As String = String.Empty

        iSectionOrder = 0

        strDiv = ""
        strReturn = ""
        If sLayoutStyle = "1" Then
            sColHeader = "<tr><td style=""width:98%;"" colspan=5>"
        Else
            sColHeader = "<tr><td style=""width:98%;"" colspan=3>"
        End If
        sFinalSectEndRow = "</td></tr>"
        ' '^' becomes the id part and '#' the line count passed to showHideHeaderDesc.
        sToggleLink = "<a class=""linkUI"" href=""Javascript:showHideHeaderDesc('^','#')""><img alt="""" title=""" & Utility.ConvToHTML(CStr(hColStrings("43406")), True, False) & """ src=""/images/profile/moreInfo.gif"" align=""middle"" border=""0"" /></a>"

        'Check Section Order. 
        SQL = "SELECT SectionOrder FROM UDFSection WHERE SectionId = ?"
        arr.Add(New CPDBParameter("@SectionId", DbType.Guid, Utility.GetGUID(sSectionId)))
        SecOrder = DBO.ExecuteDataSet(SQL, arr, CommandType.Text, MissingSchemaAction.Add, 0)


        If SecOrder.Tables.Count = 1 AndAlso SecOrder.Tables(0).Rows.Count > 0 Then
            ' A missing or null section order becomes 0 and is used as the suffix of the header
            ' div id.
            iSectionOrder = IIf(IsDBNull(SecOrder.Tables(0).Rows(0)("SectionOrder")), 0, CInt(SecOrder.Tables(0).Rows(0)("SectionOrder")))
        End If

        ' The div id becomes UDF_DV_ + the last 12 characters of the GUID + "_" + the section
        ' order, which is the id showHideHeaderDesc builds from its first argument.
        sDivId = "<div id=UDF_DV_#_" + CStr(iSectionOrder) + " class=""tooltip"" style=""width: 98%; height: *; border-right: 0px; border-top: 0px; border-left: 0px; border-bottom: 0px; overflow:auto; display:? "">"
        sDivEndTag = "</div>"


        Dim strHeaderTxt As String = String.Empty
        Dim strSectionId As String = String.Empty
        Dim iLinkOrder As Integer = 0
        Dim sSectName As String = String.Empty
        Dim ShowHeader As Boolean = False
        iHdrDispLines = 1
        arr.Clear()
        SecOrder.Clear()


        ' An empty section id ends the method here, after the order query has already run.
        If Len(sSectionId) = 0 Then Return String.Empty

        'Now get the enhance Description
        SQL = "SELECT HeaderTxt, bShowHeader, HdrDispLines From UDFSection WHERE SectionId = ?"
        arr.Add(New CPDBParameter("@SectionId", DbType.Guid, Utility.GetGUID(sSectionId)))
        SecOrder = DBO.ExecuteDataSet(SQL, arr, CommandType.Text, MissingSchemaAction.Add, 0)
        SQL = ""
        ' Header settings are read only when exactly one row comes back. Otherwise the header text
        ' stays empty and no header is produced.
        If SecOrder.Tables.Count = 1 AndAlso SecOrder.Tables(0).Rows.Count = 1 Then
            If IsDBNull(SecOrder.Tables(0).Rows(0)("HeaderTxt")) Then
                strHeaderTxt = ""
            Else
                strHeaderTxt = SecOrder.Tables(0).Rows(0)("HeaderTxt").ToString
            End If

            ShowHeader = IIf(IsDBNull(SecOrder.Tables(0).Rows(0)("bShowHeader")), False, CBool(SecOrder.Tables(0).Rows(0)("bShowHeader")))
            ' A null display line count defaults to 1.
            iHdrDispLines = IIf(IsDBNull(SecOrder.Tables(0).Rows(0)("HdrDispLines")), 1, SecOrder.Tables(0).Rows(0)("HdrDispLines"))
        End If
        SecOrder = Nothing : arr.Clear()

        If Len(strHeaderTxt) > 0 Then
            SQL = "SELECT ul.SectionLinkId, ul.LinkURL, ul.LinkOrder, ul.LinkName " & _
            "FROM UDFSectionLinks ul WHERE ul.SectionId=? " & _
            "ORDER BY ul.LinkOrder ASC"
            arr.Add(New CPDBParameter("@SectionId", DbType.Guid, Utility.GetGUID(sSectionId)))
            SecOrder = DBO.ExecuteDataSet(SQL, arr, CommandType.Text, MissingSchemaAction.Add, 0)
            If SecOrder.Tables.Count = 1 AndAlso SecOrder.Tables(0).Rows.Count > 0 Then
                For Each drEach As DataRow In SecOrder.Tables(0).Rows
                    ' Each stored link replaces its marker in the header text, in LinkOrder order.
                    strHeaderTxt = SetHeaderLinks(strHeaderTxt, CStr(drEach("LinkName")), CStr(drEach("LinkURL")), CInt(drEach("LinkOrder")))
                Next
            End If

            ' Carriage returns in the stored header text become HTML line breaks.
            strHeaderTxt = Replace(strHeaderTxt, vbCr, "<br>")
            Dim strResSectID As String = String.Empty
            Dim strSectGUID As String = String.Empty
            ' For a braced GUID, the first Mid removes "{" and the second removes "}", so Right
            ' takes the last 12 hex digits either way. Both forms give the same div id part.
            If InStr(sSectionId, "{") > 0 And InStr(sSectionId, "}") > 0 Then
                strResSectID = Mid(sSectionId, 2, Len(sSectionId) - 1)
                sSectName = Microsoft.VisualBasic.Right(Mid(strResSectID, 1, Len(strResSectID) - 1), 12)
            Else
                sSectName = Microsoft.VisualBasic.Right(sSectionId, 12)
            End If

            If ShowHeader Then 'Check ShowHeader
                ' Headers taller than 2 lines use the same factors as showHideHeaderDesc: 1.35 in
                ' "G" mode here, 1.25 for E, J and K, and 1.3 otherwise. Up to 2 lines always use
                ' 1.3, so 2 lines give "2.6em". The invariant format keeps a dot as the decimal
                ' separator, which CSS requires.
                If iHdrDispLines > 2 Then
                    If String.Compare(Me.UI, "G", True) = 0 Then
                        sDivId = Replace(sDivId, "height: *", "height: " + (iHdrDispLines * 1.35).ToString(System.Globalization.NumberFormatInfo.InvariantInfo) + "em")
                    Else
                        Select Case Me._strLangId
                            Case "E"
                                sDivId = Replace(sDivId, "height: *", "height: " + (iHdrDispLines * 1.25).ToString(System.Globalization.NumberFormatInfo.InvariantInfo) + "em")
                            Case "J"
                                sDivId = Replace(sDivId, "height: *", "height: " + (iHdrDispLines * 1.25).ToString(System.Globalization.NumberFormatInfo.InvariantInfo) + "em")
                            Case "K"
                                sDivId = Replace(sDivId, "height: *", "height: " + (iHdrDispLines * 1.25).ToString(System.Globalization.NumberFormatInfo.InvariantInfo) + "em")
                            Case Else
                                sDivId = Replace(sDivId, "height: *", "height: " + (iHdrDispLines * 1.3).ToString(System.Globalization.NumberFormatInfo.InvariantInfo) + "em")
                        End Select
                    End If
                Else
                    sDivId = Replace(sDivId, "height: *", "height: " + (iHdrDispLines * 1.3).ToString(System.Globalization.NumberFormatInfo.InvariantInfo) + "em")
                End If

                sDivId = Replace(sDivId, "?", "block")
            Else
                ' A hidden header starts collapsed at zero height; the toggle link can later
                ' expand it.
                sDivId = Replace(sDivId, "height: *", "height: 0em")
                sDivId = Replace(sDivId, "?", "none")
            End If
            sDivId = Replace(sDivId, "#", sSectName) 'Uniquely ID the DIV tag
            ' The toggle arguments (12-character id part + "_" + order, and the line count) must
            ' match the div id and the height that showHideHeaderDesc computes.
            sToggleLink = Replace(sToggleLink, "^", sSectName + "_" + CStr(iSectionOrder))
            sToggleLink = Replace(sToggleLink, "#", CStr(iHdrDispLines))
            strReturn = sColHeader + sToggleLink + sDivId + sSecName + strHeaderTxt + sGreyBar + sDivEndTag + sFinalSectEndRow
        End If
        Return strReturn
    End Function

    ''' <summary>
    ''' Stored header text marks each link as character 255 + name + "=" + URL + character 255. This
    ''' replaces every occurrence of that exact marker with a styled span, which contains an anchor
    ''' opening in a new window only when ShowEntityLinks is on. Markers whose name or URL differ
    ''' from the link row are left in place.
    ''' </summary>
    Private Function SetHeaderLinks(ByVal sHeader As String, _
                                    ByVal slinkName As String, _
                                    ByVal sLinkURL As String, _
                                    ByVal iLinkOrder As Integer) As String
        Dim strLinkHTML As String
        If ShowEntityLinks = False Then
            strLinkHTML = "<span class=""linkUI"">" & slinkName & "</span>"
        Else
            strLinkHTML = "<span class=""linkUI""><a class=""linkUI"" href=""" & sLinkURL & """ target=_blank>" & slinkName & "</a></span>"
        End If

        Dim strLinkFound As String = ChrW(255) & slinkName & "=" & sLinkURL & ChrW(255)
        SetHeaderLinks = Replace(sHeader, strLinkFound, strLinkHTML)
    End Function
#End Region

End Class
End Namespace
