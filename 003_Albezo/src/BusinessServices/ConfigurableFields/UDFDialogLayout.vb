' Builds the server-side control tree for a dialog of configurable fields. BuildUILayout reads the
' field-attribute rows and groups the used fields by section into UDFSection records that hold row
' and column slots. It also gathers unused fields that appear in the default values into one
' hidden section. CreateLayoutPanel turns each group into a panel with an optional collapsible
' fieldset, an optional header table of description text with links, and a table of empty cells
' whose "title_" and "item_" IDs mark where labels and inputs go. Header text and links come from
' the database through GetSectionHeader and GetAllLinks, and SetHeaderLinks turns link markers
' into anchors when IsAllowedLinkUrl accepts the URL. The public fields must be set before
' BuildUILayout runs, and sToolTip must be filled by BuildUILayout before CreateLayoutPanel reads
' it.
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports Albezo.BusinessServices.ConfigurableFields
Imports System.Collections.Specialized
Imports Albezo.CommonServices
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Web
Imports System.Globalization

Namespace BusinessServices.ConfigurableFields
''' <summary>
''' Holds its inputs in public fields set by the constructor. BuildUILayout appends its output to
''' msPanel, so each call adds another container table.
''' </summary>
Public Class UDFDialogLayout

    ''' <summary>
    ''' Section id handled like an empty one: such sections get no fieldset heading and no header
    ''' table, and the hidden section is keyed by it.
    ''' </summary>
    Private Const NullId As String = "00000000-0000-0000-0000-000000000000"
    ''' <summary>
    ''' Tooltip for the header info icon. It is filled at the start of BuildUILayout and read by
    ''' CreateLayoutPanel, so CreateLayoutPanel depends on BuildUILayout having run first.
    ''' </summary>
    Private sToolTip As String


    ''' <summary>
    ''' One section to render. nRows is the highest zero-based row index (row count minus one), and
    ''' CreateLayoutPanel loops up to it inclusively.
    ''' </summary>
    Structure UDFSection
        Dim SectionName As String
        Dim bGroupHeading As Boolean
        Dim bLayoutStyle As Boolean
        Dim arrFields As ArrayList
        Dim nRows As Integer
    End Structure
    ''' <summary>
    ''' A field slot: the field name plus a zero-based row and column; the column is 1 only in
    ''' two-column sections.
    ''' </summary>
    Structure UDFLayout

        Dim ItemName As String
        Dim iRows As Integer
        Dim iCols As Integer
    End Structure

    ''' <summary>
    ''' Table 0 supplies the UnUsed, SectionId, SectionName, LayoutStyle, Field, Item,
    ''' InternalSectRef, ContentTabSectionId, TabSectionId and order columns.
    ''' </summary>
    Public msFieldAttrib As DataSet
    Public msPanel As Panel
    ''' <summary>
    ''' Optional. When Nothing, no hidden section is built or rendered; otherwise its table 0
    ''' supplies the ItemName values that select which unused fields become hidden slots.
    ''' </summary>
    Public msDefaultValues As DataSet
    ''' <summary>
    ''' When non-empty, header and link queries match every UI section whose InternalSectRef starts
    ''' with its first four characters, instead of one exact section.
    ''' </summary>
    Public sForcedSection As String
    ''' <summary>
    ''' Each element is indexed as a pair: element 0 is compared with a row's TabSectionId and
    ''' element 1 with its ContentTabSectionId.
    ''' </summary>
    Public arrSections As ArrayList


#Region "Method : Public Layout"
    ''' <summary>
    ''' Public Layout  constructor
    ''' </summary>
    ''' <remarks>
    ''' This constructor sets up the layout class
    ''' </remarks>

    Public Sub New(ByVal panel As Panel, ByVal fieldAttrib As DataSet, ByVal defaultValues As DataSet, ByVal sForcedSect As String, ByVal arrSectns As ArrayList)
        ' Only stores the references; nothing is checked here, so a missing input surfaces when
        ' BuildUILayout or CreateLayoutPanel uses it.
        msFieldAttrib = fieldAttrib
        msPanel = panel
        msDefaultValues = defaultValues
        sForcedSection = sForcedSect
        arrSections = arrSectns

    End Sub

#End Region

#Region "Method : Public BuildUILayout"
    ''' <summary>
    ''' Method : Public BuildUILayout
    ''' This method gets the udf dialog layout
    ''' </summary>
    ''' <remarks>
    ''' Gets the UDF dialog layout,inclusive of the layout style
    ''' </remarks>
    ''' <param></param>
    ''' <returns>boolean value</returns>
    Public Function BuildUILayout(ByVal oColTbl As Hashtable, ByVal strLang As String) As Boolean
        Dim iNumRows, Counter As Integer
        Dim sColName As String = String.Empty
        Dim lstUDFSection, lstHiddenSection As ListDictionary
        lstUDFSection = New ListDictionary()
        lstHiddenSection = New ListDictionary()
        Dim udfSect As UDFSection
        Dim udfItem As UDFLayout
        Dim iFieldCount As Integer = 0
        Dim drWork(), drCol(), drRow() As DataRow
        Dim sDefSect As String = String.Empty
        Dim sInSectRef As String = String.Empty
        Dim sContentSectId As String = String.Empty
        Dim sTabSectId As String = String.Empty
        Dim bIfContent As Boolean = False
        ' Used fields sorted by category, then section, then item order. This order decides which
        ' section is added to the ListDictionary first, and therefore the order in which sections
        ' render.
        Dim drSortFld = msFieldAttrib.Tables(0).Select("UnUsed=0 ", "CategoryOrder, SectionOrder, ItemOrder, Item, ContentTabSectionId, TabSectionId")
        ' Resource key from the caller's table. If the key is absent, the lookup returns Nothing
        ' and ToString throws.
        sToolTip = oColTbl("43406").ToString()
        For Each dr As DataRow In drSortFld
            ' The first sorted row's InternalSectRef becomes the reference for the visible panel's
            ' link lookup and fieldset IDs.
            If sDefSect.Length = 0 Then
                sDefSect = dr("InternalSectRef").ToString()
            End If

            sContentSectId = CType(dr("ContentTabSectionId"), String)
            sTabSectId = CType(dr("TabSectionId"), String)

            sColName = dr("SectionId").ToString
            ' Sets bIfContent to True only when some entry matches this row's tab or content
            ' section. With an empty arrSections the loop does not run, and the previous row's
            ' value carries over.
            For Each ArS As Object In arrSections

                If ArS(0) = sTabSectId Or ArS(1) = sContentSectId Then
                    bIfContent = True
                    Exit For
                Else
                    bIfContent = False
                End If
            Next


            ' Each SectionId is built once, from its first qualifying row, and later rows of that
            ' section are skipped. That first row's LayoutStyle also picks the layout.
            If Not lstUDFSection.Contains(sColName) And bIfContent = True Then
                If Not CType(dr("LayoutStyle"), Boolean) Then
                    ' Flat layout: every used field of the section, one per row in column 0, in
                    ' the same order as the outer sort.
                    drCol = msFieldAttrib.Tables(0).Select("UnUsed=0 And ISNULL(SectionId,'')='" & sColName & "'", "CategoryOrder, SectionOrder, ItemOrder, Item")
                    '... dialog layout is flat only
                    If drCol.Length > 0 Then
                        udfSect = New UDFSection
                        udfSect.SectionName = dr("SectionName").ToString
                        ' Fields with no section render without a fieldset heading.
                        If (sColName.Length = 0 OrElse sColName = NullId) Then
                            udfSect.bGroupHeading = False
                        Else
                            udfSect.bGroupHeading = True
                        End If

                        udfSect.bLayoutStyle = False
                        udfSect.arrFields = New ArrayList

                        Counter = 0
                        For Each Item As DataRow In drCol
                            udfItem = New UDFLayout
                            udfItem.ItemName = CType(Item("Field"), String)
                            udfItem.iRows = Counter
                            udfItem.iCols = 0
                            udfSect.arrFields.Add(udfItem)
                            Counter += 1
                        Next
                        ' Example: 4 fields give rows 0 to 3 and nRows 3.
                        udfSect.nRows = drCol.Length - 1
                        lstUDFSection.Add(sColName, udfSect)
                    End If
                Else
                    ' Two-column layout: fields with even ItemOrder fill column 0 and odd ones
                    ' fill column 1. Each column is numbered from row 0 in ItemOrder sequence, so
                    ' the columns pair by position, not by ItemOrder value.
                    drCol = msFieldAttrib.Tables(0).Select("UnUsed=0 And ISNULL(SectionId,'')='" & sColName & "' AND ItemOrder%2=0", "ItemOrder, Item")
                    drRow = msFieldAttrib.Tables(0).Select("UnUsed=0 And ISNULL(SectionId,'')='" & sColName & "' AND ItemOrder%2=1", "ItemOrder, Item")
                    ' The row count is the longer column. Example: ItemOrder 0, 1, 2, 4 puts 0, 2
                    ' and 4 at rows 0 to 2 of column 0 and 1 at row 0 of column 1, so iNumRows is
                    ' 3 and nRows is 2.
                    iNumRows = drCol.Length
                    If drRow.Length > iNumRows Then
                        iNumRows = drRow.Length
                    End If
                    If iNumRows > 0 Then
                        udfSect = New UDFSection
                        udfSect.SectionName = dr("SectionName").ToString
                        ' This layout always gets a fieldset heading, even for a section without
                        ' an id.
                        udfSect.bGroupHeading = True    ' AlwaysTrue
                        udfSect.bLayoutStyle = True
                        udfSect.arrFields = New ArrayList

                        Counter = 0
                        For Each Item As DataRow In drCol
                            udfItem = New UDFLayout
                            udfItem.ItemName = CType(Item("Field"), String)
                            udfItem.iRows = Counter
                            udfItem.iCols = 0
                            udfSect.arrFields.Add(udfItem)
                            Counter += 1
                        Next

                        Counter = 0
                        For Each Item As DataRow In drRow
                            udfItem = New UDFLayout
                            udfItem.ItemName = CType(Item("Field"), String)
                            udfItem.iRows = Counter
                            udfItem.iCols = 1
                            udfSect.arrFields.Add(udfItem)
                            Counter += 1
                        Next
                        udfSect.nRows = iNumRows - 1
                        lstUDFSection.Add(sColName, udfSect)
                    End If
                End If
            End If
        Next

        'Processing hidden fields
        If Not msDefaultValues Is Nothing AndAlso msDefaultValues.Tables.Count > 0 Then
            ' Upper-cased names with duplicates dropped, so the match against unused fields below
            ' ignores case.
            Dim ht As New ArrayList
            Dim sTmp As String = String.Empty

            For Each drVal As DataRow In msDefaultValues.Tables(0).Rows
                sTmp = CType(drVal("ItemName"), String)
                If Not ht.Contains(sTmp.ToUpper) Then
                    ht.Add(sTmp.ToUpper)
                End If
            Next

            ' Unused fields are candidates for the hidden section. Only those whose Item appears
            ' in the default values are kept, and the section is added only if at least one
            ' matches.
            drWork = msFieldAttrib.Tables(0).Select("UnUsed=1")

            If drWork.Length > 0 Then
                ' The hidden section is keyed by NullId, so CreateLayoutPanel gives it no header
                ' table.
                sColName = NullId
                udfSect = New UDFSection
                udfSect.SectionName = ""                ' Always null for hidden section.
                udfSect.bGroupHeading = False          ' Always false
                udfSect.bLayoutStyle = False
                udfSect.arrFields = New ArrayList

                Counter = 0
                For Each Item As DataRow In drWork
                    sTmp = CType(Item("Item"), String)
                    If ht.Contains(sTmp.ToUpper) Then
                        udfItem = New UDFLayout
                        udfItem.ItemName = CType(Item("Field"), String)
                        udfItem.iRows = Counter
                        udfItem.iCols = 0
                        udfSect.arrFields.Add(udfItem)
                        Counter += 1
                    End If
                Next
                If (Counter > 0) Then
                    udfSect.nRows = Counter - 1
                    lstHiddenSection.Add(sColName, udfSect)
                End If
            End If
        End If

        ' Visible sections render first, then the hidden section, each into its own container
        ' table appended to msPanel. The hidden call passes an empty section reference, so its
        ' link query matches an empty InternalSectRef unless sForcedSection is set.
        Call CreateLayoutPanel(lstUDFSection, False, sDefSect, strLang)

        If Not msDefaultValues Is Nothing Then
            Call CreateLayoutPanel(lstHiddenSection, True, String.Empty, strLang)
        End If

        ' Always returns True; failures surface as exceptions.
        Return True
    End Function
#End Region

#Region "Method : Public CreateLayoutPanel "
    ''' <summary>
    ''' Method : Public CreateLayoutPanel 
    ''' This method generates the main process
    ''' </summary>
    ''' <remarks>
    '''This method is the MAIN method which directly calls two methods : 1) To get all links related to a udf section header for display 2)Append all the links related to the udf section
    ''' </remarks>
    ''' <param>bHiddenPanel as boolean,InternalSectRef as string</param>
    ''' <returns>Nothing</returns>
    Private Sub CreateLayoutPanel(ByVal lstfieldAttrib As ListDictionary, ByVal bHiddenPanel As Boolean, ByVal InternalSectRef As String, ByVal strLang As String)
        Dim tblContainer As Table
        Dim RowContainer As TableRow
        Dim CellContainer As TableCell
        Dim idSection As String = String.Empty
        Dim udfSect As UDFSection
        Dim pnlSect As Panel
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim dsHeader As New DataSet
        ' One container table per call, with one row per section in the ListDictionary's insertion
        ' order.
        tblContainer = New Table()
        tblContainer.Attributes.CssStyle.Add("width", "100%")
        tblContainer.Attributes.Add("dCol", "0")

        Dim iTemp As Integer = 0
        Dim ienum As IDictionaryEnumerator = lstfieldAttrib.GetEnumerator
        Dim dsAllLink As New DataSet()
        ' All links for the section reference are fetched once per call and filtered per section
        ' below.
        dsAllLink = GetAllLinks(InternalSectRef, sForcedSection)

        ' With a forced section, headers for all matching sections are fetched once here, while
        ' idSection is still empty. Otherwise they are fetched per section inside the loop.
        If (lstfieldAttrib.Count > 0 AndAlso sForcedSection.Length > 0) Then
            dsHeader = GetSectionHeader(idSection, sForcedSection)
        End If
        While (ienum.MoveNext)
            RowContainer = New TableRow()
            CellContainer = New TableCell()
            idSection = CType(ienum.Key, String)
            udfSect = CType(ienum.Value, UDFSection)
            pnlSect = New Panel()
            pnlSect.BorderStyle = BorderStyle.None
            pnlSect.BorderWidth = Unit.Pixel(0)
            pnlSect.Attributes.CssStyle.Add("height", "100%")
            pnlSect.Attributes.CssStyle.Add("width", "100%")
            pnlSect.Attributes.Add("visfldcount", "0")
            ' The hidden panel is not displayed and gets no ID; each visible panel takes its
            ' section id as ID.
            If bHiddenPanel Then          'No special formatting for hidden items panel
                pnlSect.Style.Add("display", "none")
            Else
                pnlSect.ID = idSection
            End If


            If (udfSect.bGroupHeading) Then
                ' Names over 55 characters after trimming are cut to the first 55 characters of
                ' the untrimmed name plus an ellipsis, and the legend's title keeps the full name.
                ' The fieldset id joins the section id and InternalSectRef.
                If (udfSect.SectionName.Trim().Length > 55) Then
                    pnlSect.Controls.Add(New LiteralControl("<fieldset class=""collapsible aspfieldset"" id=""" & idSection & InternalSectRef & """><legend onclick=""Javascript:toggleFieldSet(this.parentNode)"" title=""" & Utility.ConvToHTML(udfSect.SectionName, True, False) & """>" & Utility.ConvToHTML(udfSect.SectionName.Substring(0, 55), True, False) & "...</legend>"))
                Else
                    pnlSect.Controls.Add(New LiteralControl("<fieldset class=""collapsible aspfieldset"" id=""" & idSection & InternalSectRef & """><legend onclick=""Javascript:toggleFieldSet(this.parentNode)"" title=""" & Utility.ConvToHTML(udfSect.SectionName, True, False) & """>" & Utility.ConvToHTML(udfSect.SectionName, True, False) & "</legend>"))
                End If
            End If
            Dim tblHeader As New Table()
            ' Header table only for sections with a real id; the hidden section and sectionless
            ' fields skip it.
            If idSection.Length > 0 AndAlso Not idSection.Contains(NullId) Then
                Dim cCellHeaderLinks As New TableCell()
                Dim cRowHeaderLinks As New TableRow()
                ' Templates completed below. The special placeholder character becomes the section
                ' id. In the icon, "#" becomes a computed height value, and in the div "#" becomes
                ' the section id. "*;" becomes the CSS height and "?" becomes the display value.
                Dim HeaderImg As String = "<div><a class=""linkUI"" href=""Javascript:showHideDesc('ÿ','#');""><img alt="""" title=""" + sToolTip + """ src=""../images/profile/moreInfo.gif"" align=""middle"" border=""0"" /></a></div>"
                Dim udfsectdiv As String = "<DIV id=CPUDF1_DV_# class=""tooltip"" style=""WIDTH: 98%; HEIGHT: *; BORDER-RIGHT: 0px; BORDER-TOP: 0px; BORDER-LEFT: 0px; BORDER-BOTTOM: 0px; overflow:auto; display:?"">"
                tblHeader.Attributes.CssStyle.Add("width", "98%")
                tblHeader.Attributes.CssStyle.Add("height", "100%")
                tblHeader.ID = "tblhdr_" & idSection
                Dim Headertext As String = String.Empty
                Dim bShowHeader As Boolean
                Dim nHeaderLines As Integer = 1
                Dim drheader As DataRow()
                If sForcedSection.Length = 0 Then
                    dsHeader = GetSectionHeader(idSection, sForcedSection)
                End If
                If dsHeader.Tables.Count > 0 Then
                    If dsHeader.Tables(0).Rows.Count > 0 Then
                        ' Header values come from the row whose SectionId equals this section. If
                        ' no row or more than one row matches, the header stays empty.
                        drheader = dsHeader.Tables(0).Select("SectionId = '" & idSection & "'")
                    Else
                        drheader = Nothing
                    End If
                    If Not drheader Is Nothing Then
                        If drheader.Length = 1 Then
                            Headertext = CType(IIf(IsDBNull(drheader(0).Item("HeaderTxt")), "", drheader(0).Item("HeaderTxt")), String)
                            bShowHeader = CType(drheader(0).Item("bShowHeader"), Boolean)
                            nHeaderLines = CType(drheader(0).Item("HdrDispLines"), Integer)
                            ' Clamps the line count: negatives become 1 and values above 20 become
                            ' 20, while 0 is kept.
                            If nHeaderLines < 0 Then
                                nHeaderLines = 1
                            End If
                            If nHeaderLines > 20 Then
                                nHeaderLines = 20
                            End If

                            ' Needs a live HTTP request; outside one, HttpContext.Current is
                            ' Nothing. Firefox is given two lines when one is configured.
                            Dim getBrowser As HttpBrowserCapabilities = HttpContext.Current.Request.Browser

                            If nHeaderLines = 1 AndAlso getBrowser IsNot Nothing AndAlso getBrowser.Browser.Equals("Firefox", StringComparison.OrdinalIgnoreCase) Then
                                nHeaderLines = 2
                            End If

                            If Headertext.Length > 0 Then
                                ' The text is HTML-encoded before the link markers are replaced,
                                ' which is why SetHeaderLinks searches for the encoded form of
                                ' each marker.
                                Headertext = HttpUtility.HtmlEncode(Headertext)
                                nHeaderLines = 1 * nHeaderLines

                                Dim expression As String = "SectionId = '" & idSection & "'"
                                Dim SortOrder As String = "LinkOrder asc"
                                ' This section's links in LinkOrder; each one replaces its own
                                ' marker in the text.
                                Dim foundRows As DataRow() = dsAllLink.Tables(0).Select(expression, SortOrder)
                                For Each row As DataRow In foundRows
                                    Headertext = SetHeaderLinks(Headertext, row.Item("LinkName").ToString(), row.Item("LinkURL").ToString(), CType(row.Item("LinkOrder"), Integer))
                                Next

                                ' Newlines become <br /> after encoding, so the inserted tags are
                                ' not escaped.
                                Dim rgx As New Regex("\n", RegexOptions.Multiline)
                                Headertext = rgx.Replace(Headertext, "<br />")
                                ' An id containing "{" loses its first and last characters, so
                                ' "{ABC}" becomes "ABC". The shortened id is then used for the
                                ' client IDs below, the tbludf_ table ID and the later id check.
                                If idSection.Contains("{") Then
                                    idSection = idSection.Remove(0, 1)
                                    idSection = idSection.Remove(idSection.Length - 1, 1)
                                End If
                                If bShowHeader Then
                                    ' Height in em: above two lines it is lines times 1.25 for E,
                                    ' J and K and times 1.3 otherwise. At two or fewer it is lines
                                    ' times 1.5 in Firefox and lines plus 0.3 elsewhere. Example:
                                    ' 4 lines in E give 5em, and 2 lines outside Firefox give
                                    ' 2.3em. Invariant formatting keeps the decimal separator a
                                    ' dot.
                                    If (nHeaderLines > 2) Then
                                        Select Case strLang
                                            Case "E"

                                                udfsectdiv = udfsectdiv.Replace("*;", (nHeaderLines * 1.25).ToString(NumberFormatInfo.InvariantInfo) + "em;")
                                            Case "J"

                                                udfsectdiv = udfsectdiv.Replace("*;", (nHeaderLines * 1.25).ToString(NumberFormatInfo.InvariantInfo) + "em;")
                                            Case "K"

                                                udfsectdiv = udfsectdiv.Replace("*;", (nHeaderLines * 1.25).ToString(NumberFormatInfo.InvariantInfo) + "em;")
                                            Case Else

                                                udfsectdiv = udfsectdiv.Replace("*;", (nHeaderLines * 1.3).ToString(NumberFormatInfo.InvariantInfo) + "em;")
                                        End Select
                                    Else
                                        If getBrowser.Browser.Equals("Firefox", StringComparison.OrdinalIgnoreCase) Then
                                            udfsectdiv = udfsectdiv.Replace("*;", (nHeaderLines * 1.5).ToString(NumberFormatInfo.InvariantInfo) + "em;")
                                        Else
                                            udfsectdiv = udfsectdiv.Replace("*;", (nHeaderLines + 0.3).ToString(NumberFormatInfo.InvariantInfo) + "em;")
                                        End If
                                    End If
                                    udfsectdiv = udfsectdiv.Replace("?", "block")
                                Else
                                    ' When bShowHeader is false, the description starts collapsed
                                    ' at 1em with display none, while the icon link is still
                                    ' rendered.
                                    udfsectdiv = udfsectdiv.Replace("HEIGHT: *;", "HEIGHT: 1em;")
                                    udfsectdiv = udfsectdiv.Replace("?", "none")
                                End If
                                udfsectdiv = udfsectdiv.Replace("#", idSection)
                                Dim strUdfDiv As New StringBuilder()

                                HeaderImg = HeaderImg.Replace("ÿ", idSection)

                                ' The value passed in the icon link follows the same rule above
                                ' two lines. At two or fewer it is lines plus 1.3, so 2 lines give
                                ' 3.3.
                                If (nHeaderLines > 2) Then
                                    Select Case strLang
                                        Case "E"
                                            HeaderImg = HeaderImg.Replace("#", (nHeaderLines * 1.25).ToString(NumberFormatInfo.InvariantInfo))
                                        Case "J"
                                            HeaderImg = HeaderImg.Replace("#", (nHeaderLines * 1.25).ToString(NumberFormatInfo.InvariantInfo))
                                        Case "K"
                                            HeaderImg = HeaderImg.Replace("#", (nHeaderLines * 1.25).ToString(NumberFormatInfo.InvariantInfo))
                                        Case Else
                                            HeaderImg = HeaderImg.Replace("#", (nHeaderLines * 1.3).ToString(NumberFormatInfo.InvariantInfo))
                                    End Select
                                Else
                                    HeaderImg = HeaderImg.Replace("#", (nHeaderLines + 1.3).ToString(NumberFormatInfo.InvariantInfo))
                                End If

                                strUdfDiv.Append(HeaderImg)
                                strUdfDiv.Append(udfsectdiv)
                                strUdfDiv.Append(Headertext)
                                strUdfDiv.Append("</DIV>")
                                ' Icon, div and text go into the cell's raw Text, so the built
                                ' markup is emitted as is.
                                cCellHeaderLinks.Text = strUdfDiv.ToString()

                                cCellHeaderLinks.Attributes.CssStyle.Add("width", "90%")
                                cCellHeaderLinks.ColumnSpan = 3
                                cRowHeaderLinks.Cells.Add(cCellHeaderLinks)
                                tblHeader.Rows.Add(cRowHeaderLinks)

                                iTemp = iTemp + iTemp
                            End If
                        End If
                    End If
                End If

            End If

            Dim rowUDFTable As TableRow = New TableRow()
            Dim cellUDF As TableCell

            Dim tblUDF As Table = New Table()
            tblUDF.Attributes.CssStyle.Add("width", "98%")
            tblUDF.Attributes.CssStyle.Add("height", "100%")
            tblUDF.Attributes.CssStyle.Add("position", "relative")
            tblUDF.BorderWidth = Unit.Pixel(0)
            If Not bHiddenPanel Then
                tblUDF.ID = "tbludf_" + idSection
            End If

            ' The dCol attribute marks the layout for client code: 1 for two-column and 0 for
            ' flat.
            If udfSect.bLayoutStyle Then  'In the case of select rows / Multiple columns
                tblUDF.Attributes.Add("dCol", "1")
            Else
                tblUDF.Attributes.Add("dCol", "0")
            End If

            If udfSect.bLayoutStyle Then  'In the case of select rows / Multiple columns
                ' Each logical row i yields two table rows, a title row at index 2i and an item
                ' row at 2i+1, each with two 50% cells. The slots of row i then name the cells in
                ' their column. Example: a slot at row 1, column 1 names Controls(2).Controls(1)
                ' as title_ and Controls(3).Controls(1) as item_.
                While i <= udfSect.nRows
                    j = 0
                    While j <= 1
                        rowUDFTable = New TableRow()
                        cellUDF = New TableCell()
                        cellUDF.Attributes.CssStyle.Add("width", "50%")
                        rowUDFTable.Cells.Add(cellUDF)

                        cellUDF = New TableCell()
                        cellUDF.Attributes.CssStyle.Add("width", "50%")
                        rowUDFTable.Cells.Add(cellUDF)
                        tblUDF.Rows.Add(rowUDFTable)
                        j = j + 1
                    End While


                    For Each udfItem As UDFLayout In udfSect.arrFields
                        If udfItem.iRows = i Then
                            tblUDF.Controls(2 * i).Controls(udfItem.iCols).ID = "title_" & udfItem.ItemName
                            tblUDF.Controls((2 * i) + 1).Controls(udfItem.iCols).ID = "item_" & udfItem.ItemName
                        End If
                    Next
                    i = i + 1
                End While

            Else
                ' Flat layout: one table row per field, a title cell followed by a 65% item cell.
                ' arrFields is indexed by i directly, which relies on the slots being stored in
                ' row order.
                While i <= udfSect.nRows
                    rowUDFTable = New TableRow()
                    cellUDF = New TableCell()
                    cellUDF.ID = "title_" & udfSect.arrFields(i).ItemName
                    cellUDF.Attributes.Add("class", "udfTxt")
                    rowUDFTable.Cells.Add(cellUDF)

                    cellUDF = New TableCell()
                    cellUDF.Attributes.CssStyle.Add("width", "65%")
                    cellUDF.ID = "item_" & udfSect.arrFields(i).ItemName
                    rowUDFTable.Cells.Add(cellUDF)
                    tblUDF.Rows.Add(rowUDFTable)
                    i = i + 1
                End While

            End If

            If idSection.Length > 0 AndAlso Not idSection.Contains(NullId) Then  'Checking to see if the udfsect is null 
                ' The header table goes before the fields table inside the fieldset.
                pnlSect.Controls.Add(tblHeader)
            End If
            pnlSect.Controls.Add(tblUDF)
            If udfSect.bGroupHeading Then
                pnlSect.Controls.Add(New LiteralControl("</fieldset>"))
            End If
            CellContainer.Controls.Add(pnlSect)
            RowContainer.Cells.Add(CellContainer)
            tblContainer.Rows.Add(RowContainer)
            ' i is shared across sections, so it is reset for the next one.
            i = 0
        End While

        ' Appends rather than replaces, so repeated calls add more tables to msPanel.
        msPanel.Controls.Add(tblContainer)
    End Sub

#End Region

#Region "Method : Private SetHeaderLinks"
    ''' <summary>
    ''' Replaces every HTML-encoded marker made of the placeholder character, the name, "=", the URL
    ''' and the placeholder character again with a link span. URLs accepted by IsAllowedLinkUrl
    ''' become anchors that open in a new window; others show only the encoded name. Text without
    ''' the marker is returned unchanged.
    ''' </summary>
    Private Function SetHeaderLinks(ByVal sHeader As String, ByVal slinkName As String, ByVal sLinkURL As String, ByVal iLinkOrder As Integer) As String
        Try
            Dim sLink As String
            If IsAllowedLinkUrl(sLinkURL) Then
                sLink = "<SPAN class=""linkUI""><A href=""" & HttpUtility.HtmlAttributeEncode(sLinkURL) & """ target=_blank>" & HttpUtility.HtmlEncode(slinkName) & "</A></SPAN>"
            Else
                sLink = "<SPAN class=""linkUI"">" & HttpUtility.HtmlEncode(slinkName) & "</SPAN>"
            End If
            sHeader = sHeader.Replace(HttpUtility.HtmlEncode("ÿ" & slinkName & "=" & sLinkURL & "ÿ"), sLink)
        Catch ex As Exception
            ' Rewraps any failure with the same message and keeps the original as the inner
            ' exception.
            Throw New Exception(ex.Message, ex)
        End Try
        Return sHeader
    End Function

    ''' <summary>
    ''' A colon before the first "/", "?" or "#" counts as a scheme; without one, the URL is
    ''' accepted. Example: "page.aspx?a=b:c" has the lead "page.aspx" and is accepted.
    ''' "javascript:x" has a colon in its lead, parses with a scheme other than http, https or
    ''' mailto, and is refused.
    ''' </summary>
    Private Shared Function IsAllowedLinkUrl(ByVal sUrl As String) As Boolean
        Dim sTrim As String = sUrl.Trim()
        Dim iEnd As Integer = sTrim.IndexOfAny(New Char() {"/"c, "?"c, "#"c})
        Dim sLead As String = If(iEnd >= 0, sTrim.Substring(0, iEnd), sTrim)
        If Not sLead.Contains(":") Then
            Return True
        End If
        Dim oUri As Uri = Nothing
        Return Uri.TryCreate(sTrim, UriKind.Absolute, oUri) AndAlso (oUri.Scheme = Uri.UriSchemeHttp OrElse oUri.Scheme = Uri.UriSchemeHttps OrElse oUri.Scheme = Uri.UriSchemeMailto)
    End Function
#End Region
#Region "Method : Private GetSectionHeader"
    ''' <summary>
    ''' Forced mode returns the headers of all sections whose UI section's InternalSectRef starts
    ''' with the first four characters of sForcedSect, and SectionId is ignored. sForcedSect needs
    ''' at least four characters, or Remove throws. Otherwise it returns the one section matching
    ''' SectionId, converted by Utility.GetGUID.
    ''' </summary>
    Private Function GetSectionHeader(ByVal SectionId As String, ByVal sForcedSect As String) As DataSet

        Dim dbAccess As New Albezo.CommonServices.DataAccess.DBAccess
        Dim sqlAdoParameters As ArrayList = Nothing
        Dim SqlSecHeader As String = String.Empty
        Dim IdSect As String = String.Empty
        Dim dsForcedSect As New DataSet
        Try
            sqlAdoParameters = New ArrayList()
            If (SectionId.Length > 0) Then
                IdSect = SectionId
            End If
            If sForcedSect.Length > 0 Then
                SqlSecHeader = "SELECT uf.SectionId, uf.HeaderTxt, uf.bShowHeader, uf.HdrDispLines From UDFSection uf INNER JOIN UDFUISection ud ON uf.UDFUISectionID = ud.UDFUISectionId WHERE ud.InternalSectRef Like ? ORDER By uf.SectionId"
                sqlAdoParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@P1", DbType.String, sForcedSect.Remove(4, sForcedSect.Length - 4) & "%"))
            Else
                SqlSecHeader = "SELECT SectionId, HeaderTxt, bShowHeader, HdrDispLines From UDFSection WHERE SectionId = ?"
                sqlAdoParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@SectionId", DbType.Guid, Utility.GetGUID(IdSect)))
            End If
            ' Parameters bind to the positional "?" markers in list order.
            Return dbAccess.ExecuteDataSet(SqlSecHeader, sqlAdoParameters, CommandType.Text, MissingSchemaAction.Add, 0)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            If dbAccess IsNot Nothing Then
                ' Releases the data-access objects whether the query succeeds or fails.
                dbAccess.ReleaseObjects()
            End If
            SqlSecHeader = String.Empty
        End Try
    End Function

#End Region

#Region "Method : Private GetAllLinks"
    ''' <summary>
    ''' Uses the same four-character prefix rule as GetSectionHeader when sForcedSec is set;
    ''' otherwise it matches IntSectRef exactly. A copy is returned because the fetched DataSet is
    ''' disposed in Finally.
    ''' </summary>
    Private Function GetAllLinks(ByVal IntSectRef As String, ByVal sForcedSec As String) As DataSet

        Dim dsSectionHeader As DataSet
        Dim dbAccess As New Albezo.CommonServices.DataAccess.DBAccess
        dsSectionHeader = New DataSet
        Dim sqlAdoParameters As ArrayList = Nothing
        Dim SqlSecHeader As String = String.Empty
        Try
            sqlAdoParameters = New ArrayList()
            If sForcedSec.Length > 0 Then
                ' In prefix mode, rows are grouped by SectionId first, since several UI sections
                ' can match.
                SqlSecHeader = "SELECT ul.SectionId, ul.SectionLinkId, ul.LinkURL, ul.LinkOrder, ul.LinkName, us.SectionOrder FROM UDFSectionLinks ul INNER JOIN UDFSection us ON ul.SectionId = us.SectionId INNER JOIN UDFUISection ui ON us.UDFUISectionId = ui.UDFUISectionId WHERE ui.InternalSectRef like ? ORDER BY ul.SectionId, us.SectionOrder,ul.LinkOrder"
                sqlAdoParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@InternalSectRef", DbType.String, sForcedSec.Remove(4, sForcedSec.Length - 4) & "%"))
            Else
                SqlSecHeader = "SELECT ul.SectionId, ul.SectionLinkId, ul.LinkURL, ul.LinkOrder, ul.LinkName, us.SectionOrder FROM UDFSectionLinks ul INNER JOIN UDFSection us ON ul.SectionId = us.SectionId INNER JOIN UDFUISection ui ON us.UDFUISectionId = ui.UDFUISectionId WHERE ui.InternalSectRef = ? ORDER BY us.SectionOrder,ul.LinkOrder"
                sqlAdoParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@InternalSectRef", DbType.String, IntSectRef))
            End If

            dsSectionHeader = dbAccess.ExecuteDataSet(SqlSecHeader, sqlAdoParameters, CommandType.Text, MissingSchemaAction.Add, 0)

            sqlAdoParameters = Nothing
            Return dsSectionHeader.Copy()
        Catch ex As Exception
            If dsSectionHeader IsNot Nothing Then
                dsSectionHeader.Dispose()
            End If
            Throw New Exception(ex.Message, ex)
        Finally
            If dsSectionHeader IsNot Nothing Then
                dsSectionHeader.Dispose()
            End If
            If dbAccess IsNot Nothing Then
                dbAccess.ReleaseObjects()
            End If
            SqlSecHeader = String.Empty
        End Try
    End Function

#End Region
End Class

End Namespace
