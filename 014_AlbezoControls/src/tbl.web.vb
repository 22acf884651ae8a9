Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Collections
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Collections.Generic
Imports System.Text
Imports System.IO
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Extensions
Imports System.Web.Script.Serialization
Imports System.Web.Caching
Imports Albezo.CommonServices.MemCache
Imports Albezo.CommonServices.Enumerations
Imports Albezo.Controls.Search
Imports Albezo.CommonServices.ExtendField

Partial Public Class Tbl
    Inherits Table

#Region "Methods"
    '****************************************************************************************************************
    ' PRIVATE - methods
    '****************************************************************************************************************
#Region "MAIN - Methods (Public methods are declared before any others)"



#End Region

#Region "Rendering and components generation"

#Region "Events"


    ''' <summary>
    ''' Convert the Non-CP Tbl into CP Tbl by using the filled CrossTabTableHeader object
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ConvertCrossTabTableToCPTable()

        Dim iCounter As Integer
        Dim iColumnAmount As Integer
        Dim oCol As TblColumn
        Dim oColumns As Hashtable
        Dim oColumnGroups As Hashtable
        Dim oColumnGroup As ColumnGroup
        Dim shColWidth As Short


        DataSourceBy = DataSourceByType.BySQL
        ' A zero or negative record amount leaves the header's own RowAmount unchanged.
        If m_iRecordAmount > 0 Then
            CrossTabTableheader.RowAmount = m_iRecordAmount
        End If
        DataSource = CrossTabTableheader.GetDataSet()

        m_EQ_TimeStamp = CrossTabTableheader.EQ_TimeStamp
        m_GH_TimeStamp = CrossTabTableheader.GH_TimeStamp

        oColumns = CrossTabTableheader.Columns

        iColumnAmount = CrossTabTableheader.ColumnAmount
        'Construct the column
        If Not oColumns Is Nothing Then

            ' Walking by index adds columns in key order 0..n-1. Hashtable enumeration order is
            ' not defined.
            For iCounter = 0 To iColumnAmount - 1
                If oColumns.ContainsKey(iCounter) Then
                    oCol = oColumns(iCounter)
                    AddColumn(oCol)
                End If
            Next

            ' Width is split over the cells now in RowColumns. This is not the header's
            ' ColumnAmount, because indices missing from the Hashtable add nothing.
            iColumnAmount = RowColumns.Cells.Count
            ' CShort rounds the quotient. For example, 3 columns give 33 (99 total) and 6 columns
            ' give 17, which totals 102, so the next step drops it to 16. With zero cells there is
            ' nothing to share.
            If iColumnAmount > 0 Then shColWidth = CShort(100 / iColumnAmount)
            If shColWidth * iColumnAmount > 100 Then
                shColWidth = shColWidth - 1
            End If

            ' With many columns the width can reach 0. For example, 200 columns give 0.5, which
            ' rounds to 0, so it is clamped to 1.
            If shColWidth < 1 Then shColWidth = 1

            'assign width to col based on shColWidth
            For iCounter = 0 To iColumnAmount - 1
                CType(RowColumns.Cells(iCounter), TblColumn).Width = New Unit(shColWidth, UnitType.Percentage)
            Next

        End If


        oColumnGroups = CrossTabTableheader.ColumnGroups

        If Not oColumnGroups Is Nothing Then
            ' Keys must be boxed Integers 0..Count-1. A missing key yields Nothing, which is
            ' passed to AddColumnGroup.
            For iCounter = 0 To oColumnGroups.Count - 1
                oColumnGroup = oColumnGroups(CType(iCounter, Object))
                AddColumnGroup(oColumnGroup)
                oColumnGroups(CType(iCounter, Object)) = oColumnGroup
            Next
        End If


    End Sub

#End Region



#Region "Utility"

    ''' <summary>
    ''' get the script file name
    ''' </summary>
    ''' <returns>file name</returns>
    ''' <remarks></remarks>
    Private Function GetFileName() As String
        Dim strPath As String
        Dim iPos As Integer
        Dim strFileName As String

        strPath = ScriptName
        iPos = strPath.LastIndexOf("/")
        If iPos > -1 Then
            ' Text after the last slash: "a/b/c.js" gives "c.js". A trailing slash gives an empty
            ' string, and no slash returns the whole path.
            strFileName = strPath.Substring(iPos + 1)
        Else
            strFileName = strPath
        End If

        Return strFileName
    End Function

    ''' <summary>
    ''' remove the content id from main table
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RemoveContentIdFromMainTable()
        Dim iStartPos As Integer
        Dim iEndPos As Integer
        Dim strMainId As String
        Dim strTblId As String

        'remove content added by content manager
        iStartPos = _strMainHTML.IndexOf("id=""")
        iEndPos = _strMainHTML.IndexOf("_tblMain""")

        If iStartPos > -1 AndAlso iEndPos > -1 Then
            ' Takes the text from after id=" up to the end of _tblMain. Both searches use the
            ' first match, and if _tblMain" comes before id=" the length is negative and Substring
            ' throws.
            strMainId = _strMainHTML.Substring(iStartPos + 4, (iEndPos + 8) - (iStartPos + 4))
            strTblId = Me.ID

            If strMainId.Length - strTblId.Length > 0 Then
                ' Everything but the last ID.Length characters is the prefix. Replace removes
                ' every occurrence of it in the whole HTML, not only inside the id attribute.
                _strMainHTML = _strMainHTML.Replace(strMainId.Substring(0, strMainId.Length - strTblId.Length), String.Empty)
            End If

        End If
    End Sub

    ''' <summary>
    ''' get the row column object used in the javascript column object
    ''' it will return the column row if there is the column row exist otherwise it will return
    ''' the header last row
    ''' </summary>
    ''' <returns>the row column object</returns>
    ''' <remarks></remarks>
    Private Function GetColRow() As TblRow
        If m_bolUsedRowColumns Then
            Return RowColumns
        Else
            ' Without row columns, FixedHeaderRowCount must be between 1 and Rows.Count, or the
            ' index is out of range.
            Return DirectCast(Rows(FixedHeaderRowCount - 1), TblRow)
        End If
    End Function

    ''' <summary>
    ''' remove the table tag for a html string
    ''' </summary>
    ''' <param name="strHTML">strHTML The html string</param>
    ''' <returns>the html string with the table removed</returns>
    ''' <remarks></remarks>
    Private Function RemoveTableTag(ByVal strHTML As String) As String
        Dim iStartPos As Integer
        Dim iEndPos As Integer

        ' Assumes the first tag is the opening table tag. The first lowercase "</table>" ends the
        ' kept text, so an inner table closes it early. For example, "<table
        ' id=a><tr></tr></table>" gives "<tr></tr>".
        iStartPos = strHTML.IndexOf(">")
        iEndPos = strHTML.IndexOf("</table>")

        If iStartPos > -1 AndAlso iEndPos > -1 Then
            strHTML = strHTML.Substring(iStartPos + 1, (iEndPos - iStartPos) - 1)
        End If

        Return strHTML

    End Function

    ''' <summary>
    ''' create the column row cell that match the header cell
    ''' </summary>
    ''' <param name="oRow">oRow The row for the header row</param>
    ''' <remarks></remarks>
    Private Sub CreateColumnRow(ByVal oRow As TblRow)
        Dim oCell As TblCell

        For Each oCell In oRow.Cells
            'Bug#22747: The rowcolumn is the object which is used in the javascript column object. If the row column is same as the table row and the table row is updated or removed, the column object and its setting will be removed. So we need to create the new column to add into the row column
            RowColumns.Cells.Add(CreateColumn(oCell))
        Next
    End Sub

    ''' <summary>
    ''' create the column object based on the table cell
    ''' </summary>
    ''' <param name="oCell">oCell The table cell</param>
    ''' <returns>The column which is copied from the table cell</returns>
    ''' <remarks></remarks>
    Private Function CreateColumn(ByVal oCell As TblCell) As TblColumn
        ' Only the listed properties and the attributes are copied; any other cell setting is not
        ' carried to the column.
        Dim oCol As New TblColumn
        Dim oEnumrator As IEnumerator

        With oCol
            .ID = oCell.ID
            .Text = oCell.Text
            .DataType = oCell.DataType
            .CellValue = oCell.CellValue
            .ValueFrom = oCell.ValueFrom
            .Name = oCell.Name
            .DisplayMode = oCell.DisplayMode
            .DisplayColumn = oCell.DisplayColumn
            .DecimalPlace = oCell.DecimalPlace
            .bUseOriginalValueAsCellValue = oCell.bUseOriginalValueAsCellValue
            .AllowHTML = oCell.AllowHTML
            .bolNobr = oCell.bolNobr
            oEnumrator = oCell.Attributes.Keys.GetEnumerator
            Do Until oEnumrator.MoveNext = False
                .Attributes(oEnumrator.Current) = oCell.Attributes(oEnumrator.Current).ToString
            Loop
        End With

        Return oCol
    End Function

#End Region

#Region "Event handle"

    ''' <summary>
    ''' handle the load event
    ''' </summary>
    ''' <param name="e">The system event argument</param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' Set first so that Render knows TblLoad has run and does not run it again.
        _bolCalledLoad = True

        oPage = Page
        oReq = Page.Request
        IsIE = String.Compare(Page.Request.Browser.Browser, "IE", True) = 0
        AcceptLanguage = Page.Request.ServerVariables("HTTP_ACCEPT_LANGUAGE")
        Rid = oReq.QueryString("rid")
        Sno = oReq.QueryString("sno")
        Ui = oReq.QueryString("ui")
        ResourceId = oReq.QueryString("resourceid")
        SessionId = oReq.QueryString("sessionid")
        ResetCK = oReq.QueryString("resetCK")


        TblLoad()

    End Sub

    ''' <summary>
    ''' load the page content, the style sheet and register the client scripts used by the table
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub TblLoad()
        Dim strScript As String = String.Empty
        Dim oType As Type = Nothing

        ' The message lookup below reads _hColStrings, so page content must be loaded before the
        ' script string is built.
        If IsNothing(_hColStrings) Then
            LoadPageContent()
        End If

        ' A CssFile set by the caller is kept. Modes other than Table, Grid and Tree leave it
        ' empty.
        If CssFile = String.Empty Then
            Select Case TableUIMode
                Case TableUIStyle.Table
                    CssFile = String.Format("/CSS/{0}{1}{2}", _cssPrefix, oGlobal.ColorId, constTableCss)
                Case TableUIStyle.Grid, TableUIStyle.Tree
                    CssFile = String.Format("/CSS/{0}{1}{2}", _cssPrefix, oGlobal.ColorId, constGridCss)
            End Select
        End If

        ' The typeof guards keep messages already defined on the page by an earlier table.
        strScript = String.Format("<script type=""text/javascript"">if (typeof sMsgInvMsg == 'undefined') sMsgInvMsg='{0}';if (typeof sMsgOutOfRange == 'undefined') sMsgOutOfRange='{1}';</script>", HttpUtility.JavaScriptStringEncode(_strInvDateMsg), HttpUtility.JavaScriptStringEncode(Convert.ToString(_hColStrings("91489"))))

        ' With no page there is no ClientScript, so every link and script is collected in sScript
        ' and written out by Render.
        If IsNothing(oPage) Then
            sScript.AppendFormat("<link type=""text/css"" rel=""stylesheet"" href=""/CSS/type_{0}.css"">", oGlobal.TypeSize)
            sScript.AppendFormat("<link type=""text/css"" rel=""stylesheet"" href=""{0}"" >", CssFile)
            sScript.AppendFormat("<script type=""text/javascript"" src=""{0}""></script>", constTblJs)
            sScript.AppendFormat("<script type=""text/javascript"" src=""{0}""></script>", constEtblJs)
            sScript.AppendFormat("<script type=""text/javascript"" src=""{0}""></script>", constValidateJs)
            sScript.AppendFormat("<script type=""text/javascript"" src=""{0}""></script>", constCPDecimalJs)
            sScript.AppendFormat("<script type=""text/javascript"" src=""{0}""></script>", constW3CJs)
            sScript.AppendFormat("<script type=""text/javascript"" src=""{0}""></script>", constXmlW3CJs)
            sScript.AppendFormat("<script type=""text/javascript"" src=""{0}""></script>", constXMLW3CErrorJsPath)
            sScript.AppendFormat("<script type=""text/javascript"" src=""{0}""></script>", constLimitedKeypress)
            sScript.AppendFormat("<script type=""text/javascript"" src=""{0}""></script>", constmousewheel)
            sScript.Append(strScript)
            Return
        End If

        oType = oPage.GetType()
        ' Registration is keyed by page type and key, so several tables on one page emit each
        ' block once, and the first table's CssFile and TypeSize win.
        If Not oPage.ClientScript.IsClientScriptBlockRegistered(oType, "tbl") Then
            sScript.AppendFormat("<link type=""text/css"" rel=""stylesheet"" href=""/CSS/type_{0}.css"">", oGlobal.TypeSize)
            sScript.AppendFormat("<link type=""text/css"" rel=""stylesheet"" href=""{0}"" >", CssFile)
            sScript.AppendFormat("<script type=""text/javascript"" src=""{0}""></script>", constTblJs)
            sScript.AppendFormat("<script type=""text/javascript"" src=""{0}""></script>", constEtblJs)
            oPage.ClientScript.RegisterClientScriptBlock(oType, "tbl", sScript.ToString())
        End If
        If Not oPage.ClientScript.IsClientScriptBlockRegistered(oType, "inJsValidate") Then
            oPage.ClientScript.RegisterClientScriptBlock(oType, "inJsValidate", "<script type=""text/javascript"" src=""/JS/inJsValidate.js""></script>")
        End If
        If Not oPage.ClientScript.IsClientScriptBlockRegistered(oType, "inCPDecimal") Then
            oPage.ClientScript.RegisterClientScriptBlock(oType, "inCPDecimal", "<script type=""text/javascript"" src=""/JS/inCPDecimal.js""></script>")
        End If
        If Not oPage.ClientScript.IsClientScriptBlockRegistered(oType, "W3C") Then
            oPage.ClientScript.RegisterClientScriptBlock(oType, "W3C", "<script type=""text/javascript"" src=""/JS/W3C.js""></script>")
        End If
        If Not oPage.ClientScript.IsClientScriptBlockRegistered(oType, "inXmlW3C") Then
            oPage.ClientScript.RegisterClientScriptBlock(oType, "inXmlW3C", "<script type=""text/javascript"" src=""/JS/inXMLW3C.js""></script><script type=""text/javascript"" src=""/JS/inW3CErrorHandling.js""></script>")
        End If
        If Not oPage.ClientScript.IsClientScriptBlockRegistered(oType, "CalMask") Then
            ' The message script rides in the CalMask block, so it is also emitted only once per
            ' page, with the first table's messages.
            oPage.ClientScript.RegisterClientScriptBlock(oType, "CalMask", "<script type=""text/javascript"" src=""/JS/CalendarTypeDate.js""></script>" + strScript)
        End If
        If Not oPage.ClientScript.IsClientScriptBlockRegistered(oType, "LimitedKeypress") Then
            oPage.ClientScript.RegisterClientScriptBlock(oType, "LimitedKeypress", "<script type=""text/javascript"" src=""/JS/jQuery.limitkeypress.js""></script>")
        End If
        If Not oPage.ClientScript.IsClientScriptBlockRegistered(oType, "MouseWheel") Then
            oPage.ClientScript.RegisterClientScriptBlock(oType, "MouseWheel", "<script type=""text/javascript"" src=""/JS/jQuery.mousewheel.js""></script>")
        End If

        ' Reset after registering so that Render does not write the links again; the "tbl" block
        ' already carries them. Only when there is no page does sScript keep its content for
        ' Render to write.
        sScript = New StringBuilder(32767)
    End Sub

#End Region

#Region "Render sub table"


#End Region

#End Region


#Region " WebControl Component Code "

    Public Sub New()
        MyBase.New()
        TableUIMode = TableUIStyle.Table
        ' Created here so that the Cells.Count checks in Render never meet Nothing.
        RowColumns = New TblRow
    End Sub

#End Region

#End Region

#Region "Events"

    ''' <summary>
    ''' override the render event, in this function, script will be
    ''' added and also display the table with or without row column
    ''' </summary>
    ''' <param name="Output">Output The html writer</param>
    ''' <remarks></remarks>
    Protected Overrides Sub Render(ByVal Output As System.Web.UI.HtmlTextWriter)
        Dim i, iRowCount As Integer
        Dim oColumn As TblColumn

        Try
            m_strId = Me.ID

            'so the compatible with old calling structure and keep both render function
            If Not _bolCalledLoad Then
                TblLoad()
            End If

            'see if we have column checked so we will append the column row
            'if the row use specified row column then the column row information will be saved in rowColumns object
            'not attach to table
            If AutoCreateColumn AndAlso RowColumns.Cells.Count = 0 AndAlso Rows.Count > FixedHeaderRowCount - 1 Then
                CreateColumnRow(DirectCast(Rows(FixedHeaderRowCount - 1), TblRow))
                For i = 0 To FixedHeaderRowCount - 2
                    Header.Rows.Add(Rows(0))
                Next
                Rows.RemoveAt(0)
            End If

            If RowColumns.Cells.Count > 0 Then
                m_bolUsedRowColumns = True
                ' The error column is inserted at index 0 in header rows, RowColumns and every
                ' data row, so cell positions stay aligned.
                If EnableErrorHandle Then
                    For iRowCount = 0 To _tblHeader.Rows.Count - 1
                        _tblHeader.Rows(iRowCount).Cells.AddAt(0, New TblCell)
                    Next
                    oColumn = New TblColumn("", "colErr", ColumnDataType.colString, New Unit(20, UnitType.Pixel))
                    oColumn.Attributes("AE") = "0"
                    RowColumns.Cells.AddAt(0, oColumn)
                    ' The error column counts as one more fixed column, except when loading data.
                    If FixedColCount > 0 And Not LoadData Then FixedColCount += 1
                    For Each oRow As TblRow In Rows
                        oRow.Cells.AddAt(0, New TblCell)
                    Next
                End If
                ' With separate row columns, the column row follows the header rows; otherwise it
                ' is the last fixed header row.
                m_intColRowIdx = Header.Rows.Count
            Else
                m_intColRowIdx = FixedHeaderRowCount - 1
            End If

            'so first time loading page will off fixed column, but when exit will keep the setting
            If TableUIMode = TableUIStyle.Table Then FixedColCount = 0
            m_strColumnXML = DeserializeColumnRow()
            ' Serialized only for the top subtable level.
            If SubtableExpandable AndAlso SubtableLevelNum = 1 Then
                _strSerializeXML = Serialize().OuterXml.ToString
            End If

            ' In this branch nothing is written to Output. Corner, header, fixed-column, main and
            ' empty-column HTML are kept in fields instead.
            If LoadData Then
                'assign default value
                Dim oStrBldLocal As New StringBuilder(32767)
                Dim oStringWriter As New StringWriter(oStrBldLocal)
                Dim oHtmlTextWriter As New HtmlTextWriter(oStringWriter)
                m_bolUsedRowColumns = True

                _tblFixedCol = New Table
                _tblCorner = New Table

                AssignNameToColumn()

                'so the table will render according to last time looking
                RestoreTblAppearance(ResizeCK, HideCK, SortCK, ReorderCK)
                SplitFixedHeaderTable()

                SplitFixedColTable()
                SplitCornerTable()
                SplitMainTable()

                FormatTable(_tblFixedCol)
                FormatTable(Me)

                'Create the empty table
                PopulateEmptyTbl()

                _strCornerHTML = RenderTable(_tblCorner)
                _strHeaderHTML = RenderTable(_tblHeader)
                _strFixedColHTML = RenderTable(_tblFixedCol)
                ' The main table renders into the local buffer, so that _strMainHTML holds it.
                MyBase.Render(oHtmlTextWriter)

                _strMainHTML = oStrBldLocal.ToString()
                oStrBldLocal = Nothing
                oStringWriter.Dispose()
                oHtmlTextWriter.Dispose()

                _strEmptyColHTML = RenderTable(m_tblEmptyCol)
            ElseIf SubtableLoadData Then
                RenderSubTable()
            Else
                If Not m_bolUsedRowColumns Then
                    If Rows.Count = 0 Then
                        MyBase.Render(Output)
                    Else
                        Dim iHeaderRowLines As Integer
                        If MainHeading Then
                            ' A main heading needs one extra row. For example, FixedHeaderRowCount
                            ' 2 with MainHeading needs at least 3 rows.
                            iHeaderRowLines = FixedHeaderRowCount + 1
                        Else
                            iHeaderRowLines = FixedHeaderRowCount
                        End If

                        If Rows.Count < iHeaderRowLines Then
                            Utility.RaiseMessageToEventLog(Utility.CPEventSource.Tbl, EventLogEntryType.Error, "Header row count is greater than total row number")
                            Throw New Exception("Header row count is greater than total row number")
                        End If
                        ' Only the first row's cell count is checked.
                        If Rows(0).Cells.Count < FixedColCount Then
                            Utility.RaiseMessageToEventLog(Utility.CPEventSource.Tbl, EventLogEntryType.Error, "Fixed Column count is greater than total cell number")
                            Throw New Exception("Fixed Column count is greater than total cell number")
                        End If
                        Output.Write(RenderTbl().ToString)
                    End If
                Else
                    If RowColumns.Cells.Count < FixedColCount Then
                        Utility.RaiseMessageToEventLog(Utility.CPEventSource.Tbl, EventLogEntryType.Error, "Fixed Column count is greater than total cell number")
                        Throw New Exception("Fixed Column count is greater than total cell number")
                    End If
                    Output.Write(RenderTbl().ToString)
                End If
                ' Holds content only when TblLoad ran without a page; otherwise TblLoad reset it.
                Output.Write(sScript.ToString)
            End If
        Catch ex As Exception
            Utility.RaiseErrorToEventLog(Utility.CPEventSource.Tbl, EventLogEntryType.Error, ex)
            Throw New Exception("Render>" & ex.Message, ex)
        End Try
    End Sub

#End Region

End Class
