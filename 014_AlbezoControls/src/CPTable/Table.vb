' Builds a table widget as one HTML string rather than through the normal render pipeline. The
' many write-only properties only store settings in private fields, and the Add methods collect
' columns, row parameters, SQL parameters and sub tables in Hashtables keyed by consecutive Short
' counters. Display reads that state in a fixed order and fills the fields ToHTML needs: the body
' markup, the checked ids, the title style and the serialized sub table XML. ToHTML calls Display
' and then wraps the body in script includes, hidden data divs, an iframe for sub tables and a
' generated client-side right-click menu handler. Set ControlId, ConnectionString and
' EnableSubTable before adding sub tables or a cross-tab header, because those members copy the
' values current at call time.
#Region "Imports statements"

Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.Xml.Serialization

Imports Albezo.CommonServices
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.Extensions

#End Region

Namespace CPTable

    <ToolboxData("<{0}:Table runat=server></{0}:Table>")>
    Partial Public Class Table
        Inherits WebControls.WebControl
        Implements IWebControl

#Region "Data members"

#Region "Properties and Shared Data Members to be exposed to developers"

        ' Control ID
        Protected m_sControlId As String = ""
        ''' <summary>
        ''' The id is the prefix of every element id and JavaScript name that ToHTML emits, and
        ''' AddSubTable builds child ids from it, so it must be set before sub tables are added.
        ''' </summary>
        Public Property ControlId() As String
            Get
                Return m_sControlId
            End Get
            Set(ByVal Value As String)
                m_sControlId = Value
            End Set
        End Property

        ' JS files to be used in Table object
        Protected m_sJsFileName As String = "/JS/CPTable.js"
        ''' <summary>
        ''' The scripts are emitted as includes in ToHTML in this order: inCPDecimal.js, then
        ''' CPTable.js, then inStringBuilder.js.
        ''' </summary>
        Protected m_sJsFileStringBuilder As String = "/JS/inStringBuilder.js"
        Protected m_sJsSortBehavior As String = "/Behavior/CPTableSort.htc"
        Protected m_sJsDragDropBehavior As String = "/Behavior/dragdrop.htc"

        ''' <summary>
        ''' This is the source of the iframe that ToHTML writes only when Display has set
        ''' m_bDisplaySubTableIframe.
        ''' </summary>
        Protected m_sIfrSubTablePath As String = "/UserControl/CPTable/CPTableLoadSubTable.aspx"
        ''' <summary>
        ''' This file is included first, ahead of the main table script.
        ''' </summary>
        Protected m_sInCPDecimalPath As String = "/JS/inCPDecimal.js"

        ' HTML string
        Protected m_sHTML As String

        ' Mouseover style
        Protected m_sMouseOverStyle As CPTableMouseOverStyle = CPTableMouseOverStyle.AutoStyle

        ' Right Menu
        Protected m_bDisplayRightMenu As String = "1"

        Protected hColStrings As Hashtable
        Protected m_sMouseOverStyleString As String = ""

        ' Title information
        Protected m_sTableTitle As String = ""
        ''' <summary>
        ''' Display passes this text to CPTableUtility.SetTableTitleDisplay together with the title,
        ''' the display flag and the title style.
        ''' </summary>
        Protected m_sTableAction As String = "Actions"
        ''' <summary>
        ''' ToHTML writes this as the inline style of the title div, after Display has passed it
        ''' through SetTableTitleDisplay.
        ''' </summary>
        Protected m_sTableTitleStyle As String = "WIDTH: 100%;"
        Protected m_sTotalWidth As String = ""
        ''' <summary>
        ''' Only Display sets this, and only when sub tables are enabled and at least one has been
        ''' added.
        ''' </summary>
        Protected m_bDisplaySubTableIframe As Boolean = False

        ' Table type: normal/group (normal table/subtable group in group control)
        Protected m_iTableType As TableType = TableType.Normal

        ' Collections hold information of Table object
        Public Columns As New Hashtable

        ''' <summary>
        ''' Keys are the Short values 0, 1, 2 and so on, assigned by AddRowParam.
        ''' </summary>
        Public RowParams As New Hashtable

        ''' <summary>
        ''' For a cross-tab table with sub tables enabled, Display replaces this collection with the
        ''' result of CPTableUtility.AddOneColumnToGroupHeader.
        ''' </summary>
        Public ColumnGroups As New Hashtable

        ' Checked id
        Private CPTableChecked As String
#End Region


#Region "RightClick Menu"

        ''' <summary>
        ''' The AppPath and CurrentFile setters pass their values on to this menu. ToHTML inserts
        ''' its markup right after the oncontextmenu script block.
        ''' </summary>
        Private RCM As New TableRightClickMenu
#End Region

#Region "Global string"

#Region "Table"
        ''' <summary>
        ''' Written into the hidden "&lt;ControlId&gt;_CPTable_GS" div as the text of a child div
        ''' whose id is gsNoResultForFilter, so client script can read it by id.
        ''' </summary>
        Private gsNoResultForFilter As String
        Private gsChartCount As String
#End Region

#End Region

#Region "Sub table data members"
        ' Xml point to sub table data, used in CPTableSerialize subroutine in subTable object & 
        ' for Table.GetSubTableString subroutine
        Private xmlSubTable As String

#End Region

#Region "Report Preview data members"
        ' Used to point to property _oReportRuntimeFilter
        Private oReportRuntimeFilter As String
#End Region

#Region "Other data members"
        Private m_sUrlUI As String = "W"
        Private m_sLangId As String
        Private m_sCodeId As String
        Private m_sHttpAcceptLanguage As String
        Private m_sAppPath As String
        Private m_sCurrentFile As String
        Private cmdSQL As IDbCommand
        Private _sSQL As String
        ''' <summary>
        ''' These counters are the next Hashtable key for AddColumnParam and AddRowParam. They only
        ''' grow, so the keys stay unique and run in insertion order.
        ''' </summary>
        Private _iColumnParamOrder As Short = 0
        Private _iRowParamOrder As Short = 0
        ''' <summary>
        ''' Display passes this to CPTableUtility.GetAllCheckedIds, and the result goes into the
        ''' CPTableChecked hidden input.
        ''' </summary>
        Private _ocheckedIds As New Hashtable
        Private _bHighlightRow As Boolean = True
        Private _iHeadType As TableHeadType = TableHeadType.FlatList
        Private _bHasSubQuery As Boolean = False
        Private _sSubSQL As String
        Private _iSubQueryPidPos As Short
        Private _sSubQueryRowParamName As String
        Private _sSubQueryRowParamDelimiter As String
        Private _sSubQueryParamName As String
        Private _iPassDataInforBy As PassDataInfor = PassDataInfor.BySQL
        Private _oDatasetInfor As DataSet
        Private _bAllowChart As Boolean = False
        Private _sChartURL As String = "/UserControl/Chart/ChartHome.aspx"
        Private _sPlusIconURL As String = "/Images/Treeview/plus.gif"
        Private _sMinusIconURL As String = "/Images/Treeview/minus.gif"
        Private _bAllowSumLine As Boolean = False
        Private _iColumnWidthUnit As ColumnWidthUnitType = ColumnWidthUnitType.Percentage
        Private _bDisplayTitle As Boolean = False
        Private m_iSqlType As CommandType = CommandType.Text
        Private _bColumnSortable As Boolean = True
        Private _bColumnResizable As Boolean = True
        Private _bColumnReorderable As Boolean = True
        Private _bAllowColumnHeaderGroup As Boolean = False
        Private oGlobal As Global.Albezo.CommonServices.Globalization
        Private _oSqlParameter As New Hashtable
        Private _iSqlParameter As Short = 0
        Private _bEnableSubTable As Boolean = False
        ''' <summary>
        ''' Sub tables are keyed by the Short counter _iSubTable. Display reads only key 0.
        ''' </summary>
        Private _oSubTable As New Hashtable
        Private _iSubTable As Short = 0
        Private _sParentId As String = ""
        Private _bDifferentSubTableForEachRow As Boolean = False
        Private _bLoadingSubTable As Boolean = False
        Private _bDisplayHeader As Boolean = True
        Private _bSetWidthDone As Boolean = False
        Private _bCrossTabTable As Boolean = False
        Private _oCrossTabTableheader As CrossTabTableHeader
        Private m_sResourceId As String = String.Empty
        Private m_bAllowExportToExcel As Boolean = True
        Private m_sCPTableCssPath As String = "/CSS/RD_Styles.css"
        Private m_sExportAppPath As String = "/UserControl/CPTable/CPTableExport2Excel.aspx"
        Private m_sBlankPage As String = "about:blank"
        Private m_bShowSubtableHeader As Boolean = False

        ' Connection string
        Private _sConnectionString As String = System.Configuration.ConfigurationManager.AppSettings("SQLSettings")

        ''' <summary>
        ''' Set this before CrossTabTableheader, because that setter copies the connection string
        ''' that is current at that moment.
        ''' </summary>
        Public WriteOnly Property ConnectionString() As String
            Set(ByVal value As String)
                _sConnectionString = value
            End Set
        End Property

        ''' <summary>
        ''' -1 means no amount was given. The RecordAmount setter accepts only positive values, so
        ''' the field cannot be set back to -1 or 0.
        ''' </summary>
        Private m_iRecordAmount As Integer = -1
        Private m_bSkipConvertPath As Boolean = False
        Private m_sYes As String
        Private m_sNo As String
        Private m_EQ_TimeStamp As DateTime
        Private m_GH_TimeStamp As DateTime
#End Region

#End Region

#Region "Properties/Subroutines to be exposed to the developers"

#Region "Properties"

        ''' <summary>
        ''' The path is stored here and also handed to the right-click menu. Display passes it to
        ''' subTable.Serialize.
        ''' </summary>
        Public WriteOnly Property AppPath() As String
            Set(ByVal value As String)
                m_sAppPath = value
                RCM.AppPath = value
            End Set
        End Property

        ''' <summary>
        ''' Like AppPath, the value is kept locally and copied to the menu. It is also an argument
        ''' of subTable.Serialize in Display.
        ''' </summary>
        Public WriteOnly Property CurrentFile() As String
            Set(ByVal value As String)
                m_sCurrentFile = value
                RCM.CurrentFile = value
            End Set
        End Property

        Public Property HttpAcceptLanguage() As String Implements IWebControl.HttpAcceptLanguage
            Get
                Return m_sHttpAcceptLanguage
            End Get
            Set(ByVal value As String)
                m_sHttpAcceptLanguage = value
            End Set
        End Property

        Public WriteOnly Property LangId() As String
            Set(ByVal value As String)
                m_sLangId = value
            End Set
        End Property

        Public WriteOnly Property CodeId() As String
            Set(ByVal value As String)
                m_sCodeId = value
            End Set
        End Property

        Public WriteOnly Property ResourceId() As String
            Set(ByVal value As String)
                m_sResourceId = value
            End Set
        End Property

        Public WriteOnly Property UrlUI() As String
            Set(ByVal value As String)
                m_sUrlUI = value
            End Set
        End Property

        ''' <summary>
        ''' Zero or negative values are ignored and the previous amount stays. For example, setting
        ''' 0 after 50 leaves 50.
        ''' </summary>
        Public WriteOnly Property RecordAmount() As Integer
            Set(ByVal value As Integer)
                If value > 0 Then
                    m_iRecordAmount = value
                End If
            End Set
        End Property

        Public WriteOnly Property SqlType() As CommandType
            Set(ByVal value As CommandType)
                m_iSqlType = value
            End Set
        End Property

        Public WriteOnly Property ShowSubtableHeader() As Boolean
            Set(ByVal value As Boolean)
                m_bShowSubtableHeader = value
            End Set
        End Property

        Public WriteOnly Property CPTableCssPath() As String
            Set(ByVal value As String)
                m_sCPTableCssPath = value
            End Set
        End Property

        Public WriteOnly Property AllowExportToExcel() As Boolean
            Set(ByVal value As Boolean)
                m_bAllowExportToExcel = value
            End Set
        End Property

        Public WriteOnly Property CrossTabTable() As Boolean
            Set(ByVal value As Boolean)
                _bCrossTabTable = value
            End Set
        End Property

        Public WriteOnly Property CrossTabTableheader() As ICrossTabTableHeader
            Set(ByVal value As ICrossTabTableHeader)
                ' The interface value is cast to the concrete CrossTabTableHeader, so an
                ' implementation of any other class raises InvalidCastException here. The
                ' connection string is copied at this point and is not updated by later
                ' ConnectionString changes.
                _oCrossTabTableheader = CType(CObj(value), CrossTabTableHeader)
                _oCrossTabTableheader.ConnectionString = _sConnectionString
            End Set
        End Property

        Public WriteOnly Property AllowColumnHeaderGroup() As Boolean
            Set(ByVal value As Boolean)
                _bAllowColumnHeaderGroup = value
            End Set
        End Property

        ''' <summary>
        ''' This only stores the flag. Nothing in this class reads it.
        ''' </summary>
        Public WriteOnly Property DifferentSubTableForEachRow() As Boolean
            Set(ByVal value As Boolean)
                _bDifferentSubTableForEachRow = value
            End Set
        End Property

        Public WriteOnly Property DisplayHeader() As Boolean
            Set(ByVal value As Boolean)
                _bDisplayHeader = value
            End Set
        End Property

        Public ReadOnly Property ParentId() As String
            Get
                Return _sParentId
            End Get
        End Property

        ''' <summary>
        ''' This must be true before AddSubTable is called, because AddSubTable drops sub tables
        ''' while it is false. In Display it also turns the table type to Group, turns off resizing
        ''' and reordering, and turns off filtering on every column.
        ''' </summary>
        Public WriteOnly Property EnableSubTable() As Boolean
            Set(ByVal value As Boolean)
                _bEnableSubTable = value
            End Set
        End Property

        Public WriteOnly Property ColumnReorderable() As Boolean
            Set(ByVal value As Boolean)
                _bColumnReorderable = value
            End Set
        End Property

        Public WriteOnly Property ColumnResizable() As Boolean
            Set(ByVal value As Boolean)
                _bColumnResizable = value
            End Set
        End Property

        Public WriteOnly Property ColumnSortable() As Boolean
            Set(ByVal value As Boolean)
                _bColumnSortable = value
            End Set
        End Property

        Public WriteOnly Property TableAction() As String
            Set(ByVal value As String)
                m_sTableAction = value
            End Set
        End Property

        Public WriteOnly Property TableTitle() As String
            Set(ByVal value As String)
                m_sTableTitle = value
            End Set
        End Property

        Public WriteOnly Property DisplayTitle() As Boolean
            Set(ByVal value As Boolean)
                _bDisplayTitle = value
            End Set
        End Property

        Public WriteOnly Property ColumnWidthUnit() As ColumnWidthUnitType
            Set(ByVal value As ColumnWidthUnitType)
                _iColumnWidthUnit = value
            End Set
        End Property

        Public WriteOnly Property AllowSumLine() As Boolean
            Set(ByVal value As Boolean)
                _bAllowSumLine = value
            End Set
        End Property

        Public WriteOnly Property AllowChart() As Boolean
            Set(ByVal value As Boolean)
                _bAllowChart = value
            End Set
        End Property

        ''' <summary>
        ''' The flag is kept as the text "1" or "0" because ToHTML writes it directly as the first
        ''' div in the hidden server data block.
        ''' </summary>
        Public WriteOnly Property DisplayRightMenu() As Boolean
            Set(ByVal value As Boolean)
                If value Then
                    m_bDisplayRightMenu = "1"
                Else
                    m_bDisplayRightMenu = "0"
                End If
            End Set
        End Property

        Public WriteOnly Property DataSetInfor() As DataSet
            Set(ByVal value As DataSet)
                _oDatasetInfor = value
            End Set
        End Property

        Public WriteOnly Property PassDataInforBy() As PassDataInfor
            Set(ByVal value As PassDataInfor)
                _iPassDataInforBy = value
            End Set
        End Property

        ''' <summary>
        ''' This is a shared marker string, Chr(255) &amp; "x" &amp; Chr(255), built again on each
        ''' read. No instance is needed to use it.
        ''' </summary>
        Public Shared ReadOnly Property DStringTag() As String
            Get
                Return Chr(255) & "x" & Chr(255)
            End Get
        End Property

        Public WriteOnly Property SubQueryParamName() As String
            Set(ByVal value As String)
                _sSubQueryParamName = value
            End Set
        End Property

        Public WriteOnly Property SubQueryRowParamDelimiter() As String
            Set(ByVal value As String)
                _sSubQueryRowParamDelimiter = value
            End Set
        End Property

        Public WriteOnly Property SubQueryRowParamName() As String
            Set(ByVal value As String)
                _sSubQueryRowParamName = value
            End Set
        End Property

        Public WriteOnly Property SubQueryPidPos() As Short
            Set(ByVal value As Short)
                _iSubQueryPidPos = value
            End Set
        End Property

        Public WriteOnly Property SubSQL() As String
            Set(ByVal value As String)
                _sSubSQL = value
            End Set
        End Property

        Public WriteOnly Property HasSubQuery() As Boolean
            Set(ByVal value As Boolean)
                _bHasSubQuery = value
            End Set
        End Property

        Public WriteOnly Property MouseOverStyle() As CPTableMouseOverStyle
            Set(ByVal value As CPTableMouseOverStyle)
                m_sMouseOverStyle = value
            End Set
        End Property

        Public WriteOnly Property HeadType() As TableHeadType
            Set(ByVal value As TableHeadType)
                _iHeadType = value
            End Set
        End Property

        Public WriteOnly Property HightlightRow() As Boolean
            Set(ByVal value As Boolean)
                _bHighlightRow = value
            End Set
        End Property

        Public WriteOnly Property SQL() As String
            Set(ByVal value As String)
                _sSQL = value
            End Set
        End Property

        Public WriteOnly Property CommandSQL() As IDbCommand
            Set(ByVal value As IDbCommand)
                cmdSQL = value
            End Set
        End Property

        ''' <summary>
        ''' Only the document's OuterXml text is kept. Nothing is ignored and leaves any earlier
        ''' filter in place. ToHTML escapes the text into a hidden input.
        ''' </summary>
        Public WriteOnly Property ReportRuntimeFilter() As XmlDocument
            Set(ByVal value As XmlDocument)
                If value IsNot Nothing Then
                    oReportRuntimeFilter = value.OuterXml
                End If
            End Set
        End Property

        ''' <summary>
        ''' This is the only flag here that can be both read and written. Nothing in this class
        ''' reads it internally.
        ''' </summary>
        Public Property LoadingSubTable() As Boolean
            Get
                Return _bLoadingSubTable
            End Get
            Set(ByVal value As Boolean)
                _bLoadingSubTable = value
            End Set
        End Property

        Public ReadOnly Property EQ_TimeStamp() As DateTime
            Get
                Return m_EQ_TimeStamp
            End Get
        End Property

        Public ReadOnly Property GH_TimeStamp() As DateTime
            Get
                Return m_GH_TimeStamp
            End Get
        End Property

#End Region

#Region "Rendering"

        ''' <summary>
        ''' The override is empty, so the control writes nothing when the page renders. Its markup
        ''' is only available through ToHTML.
        ''' </summary>
        Protected Overrides Sub Render(ByVal output As HtmlTextWriter)
        End Sub

        ''' <summary>
        ''' The override is empty and does not call MyBase.OnPreRender, so the control's PreRender
        ''' event is not raised.
        ''' </summary>
        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        End Sub

#End Region

#Region "Misc."

        '-------------------------------------------------------
        ' Method: ToHTML
        ' Action: translate abstract TABLE object into HTML
        ' Inp: none
        ' Out: a string represents a HTML version of TABLE
        '-------------------------------------------------------
        Public Function ToHTML() As String Implements IWebControl.ToHTML
            ' The markup is built in one StringBuilder. Every piece is followed by a line feed,
            ' ChrW(10), so the output stays readable when viewed as page source.
            Dim htmlString As New Text.StringBuilder

            ' Display table
            Display()

            ' Display runs first on every call because it sets m_sHTML, CPTableChecked,
            ' xmlSubTable, m_sTableTitleStyle and m_bDisplaySubTableIframe, and all of them are
            ' read below.
            With htmlString
                ' add client script library
                .Append("<script language=""javascript"" src=""" & m_sInCPDecimalPath & """></script>")
                .Append(ChrW(10))

                .Append("<script language=javascript src=""" & m_sJsFileName & """></script>")
                .Append(ChrW(10))

                .Append("<script language=javascript src=""" & m_sJsFileStringBuilder & """></script>")
                .Append(ChrW(10))

                ' add container
                .Append("<div id='" & m_sControlId & "_CPTabelContainer'>")
                .Append(ChrW(10))

                ' add title
                .Append("<div id='" & m_sControlId & "_CPTabelTitle' style=""" & m_sTableTitleStyle & """>")
                .Append(ChrW(10))
                .Append("<table width='100%' cellpadding='0' cellspacing='0' border='0'>")
                .Append(ChrW(10))
                .Append("<tr>")
                .Append(ChrW(10))
                .Append("<td class='cptabletitle'>" & m_sTableTitle & "</td>")
                .Append(ChrW(10))
                .Append("<td class='cptabletitle' valign='baseline' align='right'>&nbsp;</td>")
                .Append(ChrW(10))
                .Append("</tr>")
                .Append(ChrW(10))
                .Append("</table>")
                .Append(ChrW(10))
                .Append("</div>")
                .Append(ChrW(10))

                ' add table border
                .Append("<div id='" & m_sControlId & "_CPTableHeaderBorder' style=""BORDER-TOP: #3366cc 1px solid; PADDING-TOP: 1px; WIDTH: 100%; POSITION: relative;"">")
                .Append(ChrW(10))

                ' add table
                .Append("<div id='" & m_sControlId & "_CPTable' tabletype=""" & m_iTableType.ToString & """ style=""POSITION: relative;WIDTH: 100%; HEIGHT: 100%"" onclick=""_CPTable_Onclick('" & m_sControlId & "')"">")
                .Append(ChrW(10))

                ' Add CPTAbleBody
                .Append(m_sHTML)
                .Append(ChrW(10))

                .Append("</div>")
                .Append(ChrW(10))

                .Append("</div>")
                .Append(ChrW(10))

                ' Save information about checked items in a table
                .Append("<div id='" & m_sControlId & "_CPTableChecked'>")
                .Append(ChrW(10))
                ' Only double quotes are escaped here, to &quot;, so the value cannot end the
                ' value attribute early.
                .Append("<input type=hidden id=""CPTableChecked"" value=""" & CPTableChecked.Replace("""", "&quot;") & """ NAME=""CPTableChecked"">")
                .Append(ChrW(10))
                .Append("</div>")
                .Append(ChrW(10))

                ' Hidden table - This table, hidden in client, is used to save attributes. E.g. if 
                ' right click menu is forbidden then there is flag in this table. Also, this table
                ' is used to save data in page
                .Append("<div id='" & m_sControlId & "_CPTableServerData' style=""DISPLAY: none; VISIBILITY: hidden"">")
                .Append(ChrW(10))

                ' Menu data, show "1" if Right Menu is allowed & "0" if Right Menu is forbidden
                .Append("<div>" & m_bDisplayRightMenu & "</div>")
                .Append(ChrW(10))

                .Append("</div>")
                .Append(ChrW(10))

                ' Add global string
                .Append("<div id=""" & m_sControlId & "_CPTable_GS"" style=""DISPLAY: none"">")
                .Append(ChrW(10))

                .Append("<div id=""gsNoResultForFilter"">" & gsNoResultForFilter & "</div>")
                .Append(ChrW(10))

                .Append("<div id=""gsChartCount"">" & gsChartCount & "</div>")
                .Append(ChrW(10))

                .Append("</div>")
                .Append(ChrW(10))

                ' Add sub table data
                .Append("<div id=""" & m_sControlId & "_subTable"" style=""DISPLAY: none"">")
                .Append(ChrW(10))

                ' xmlSubTable stays Nothing unless Display serialized a sub table. Setting it to
                ' an empty string keeps the Replace calls below from raising
                ' NullReferenceException.
                If xmlSubTable Is Nothing Then xmlSubTable = ""
                ' "&" is escaped before the quote, because the reverse order would turn &quot;
                ' into &amp;quot;. E.g. a"b&c is written as a&quot;b&amp;c.
                .Append("<input type=""hidden"" id=""xmlSubTable"" value=""" & xmlSubTable.Replace("&", "&amp;").Replace("""", "&quot;") & """>")
                .Append(ChrW(10))

                .Append("</div>")
                .Append(ChrW(10))

                ' Add server variables
                .Append("<div id=""" & m_sControlId & "_ServerVariable"" style=""DISPLAY: none"">")
                .Append(ChrW(10))

                ' Like the sub table XML, a missing filter becomes an empty string, and "&" is
                ' escaped before the double quote so &quot; is not turned into &amp;quot;.
                If oReportRuntimeFilter Is Nothing Then oReportRuntimeFilter = ""
                .Append("<input id=""oReportRuntimeFilter"" type=""hidden"" value=""" & oReportRuntimeFilter.Replace("&", "&amp;").Replace("""", "&quot;") & """>")
                .Append(ChrW(10))

                .Append("</div>")
                .Append(ChrW(10))

                If m_bDisplaySubTableIframe Then
                    ' Add IFRAME for loading subtable. This iframe will contain a SQL script to load data of a subtable and save to xml.
                    ' Because of this, we should not use <form runat="server"> for the satellite web page. 
                    ' When inherit from a base class then we need to call
                    ' base.RegisterHiddenField() in OnInit instead 
                    .Append(ChrW(10))
                    ' The iframe wrapper starts hidden with display:none, and the iframe fills it
                    ' at 100% width and height.
                    .Append("<div id='" & m_sControlId & "_SubTableIframe' style='display:none;width:100%;height:300px'>")
                    .Append(ChrW(10))

                    ' To refer CCP Screen, we need to add appPath like "/raltetra"                   
                    .Append("<iframe src=""" & m_sIfrSubTablePath & """ width='100%' height='100%'></iframe>")
                    .Append(ChrW(10))

                    .Append("</div>")
                    .Append(ChrW(10))
                End If

                .Append(ChrW(10))
                ' Block Right Click Context menu on CPTable. This code block is moved from CPTableBody.vb 
                ' because if we put in CPTableBody.vb then CPTableBody_CPTableBody_oncontextmenu in Javascript 
                ' doesnt have corresponding function __CPTable_OnElementRightClick ==> This look
                ' 1. Block right click
                .Append("<script language=javascript for=""" & m_sControlId & "_CPTableBody"" event=oncontextmenu>")
                .Append(ChrW(10))

                ' This block code is added to allow developers open IE window by pressing Ctrl + click.
                ' This functionology is used in development environment in which developers can check
                ' properties in window open by IE.
                .Append("if (event.ctrlKey) {")
                .Append(ChrW(10))
                .Append("return true;")
                .Append(ChrW(10))
                .Append("}")
                .Append(ChrW(10))

                .Append("else {")  ' Ctrl key is not pressed
                .Append(ChrW(10))
                .Append("_CPTable_OnElementRightClick('" & m_sControlId & "', event);")
                .Append(ChrW(10))
                .Append("return false;")
                .Append(ChrW(10))
                .Append("}")
                .Append(ChrW(10))
                .Append("</script>")
                .Append(ChrW(10))

                ' The menu markup comes after the handler that calls _CPTable_OnElementRightClick
                ' and before the script that defines the menu click function.
                .Append(RCM.ToHTML())
                .Append(ChrW(10))

                .Append("<script language=""javascript"">")
                .Append(ChrW(10))

                ' Add a Object for Params
                .Append("var " & m_sControlId & "_CPTable_cParams = new Object(""CPTreeViewObj1"");")
                .Append(ChrW(10))

                ' Save all the parameters to the object
                .Append("_CPTable_loadPageParams('" & m_sControlId & "');")
                .Append(ChrW(10))

                ' Right menu click events : Following function is created here because it is easier to read and debug. In addition, it is easy for developers to change the code if they want modify the functions. 
                .Append("function " & m_sControlId & "tmCPRightMenuOnClick(cid, mid) {")
                .Append(ChrW(10))


                .Append("var tcid = '" & m_sControlId & "';")
                .Append(ChrW(10))
                .Append("cid = cid.substring(0, cid.length -2);")
                .Append(ChrW(10))
                .Append("if (cid != tcid)")
                .Append(ChrW(10))
                .Append("return;")
                .Append(ChrW(10))

                .Append("mid = mid.substring(tcid.length, mid.length);")
                .Append(ChrW(10))
                .Append("var cParams = eval(tcid + '_CPTable_cParams');")
                .Append(ChrW(10))

                .Append("switch (mid) {")
                .Append(ChrW(10))

                ' Cases n1 to n6 pass the operator codes 1 to 6 to _CPTable_filterTable, meaning
                ' =, <>, >, >=, < and <= in that order. After each filter the status is switched
                ' to 1, and r1 switches it back to 0.
                .Append("case '_CPT_RCM_n1':			// =")
                .Append(ChrW(10))
                .Append("_CPTable_filterTable(cid, 1);")
                .Append(ChrW(10))
                .Append("_CPTable_StwichToShowStatus(cid, 1);")
                .Append(ChrW(10))
                .Append("break;")
                .Append(ChrW(10))

                .Append("case '_CPT_RCM_n2':			// <>")
                .Append(ChrW(10))
                .Append("_CPTable_filterTable(cid, 2);")
                .Append(ChrW(10))
                .Append("_CPTable_StwichToShowStatus(cid, 1);")
                .Append(ChrW(10))
                .Append("break;")
                .Append(ChrW(10))

                .Append("case '_CPT_RCM_n3':			// >")
                .Append(ChrW(10))
                .Append("_CPTable_filterTable(cid, 3);")
                .Append(ChrW(10))
                .Append("_CPTable_StwichToShowStatus(cid, 1);")
                .Append(ChrW(10))
                .Append("break;")
                .Append(ChrW(10))

                .Append("case '_CPT_RCM_n4':			// >=")
                .Append(ChrW(10))
                .Append("_CPTable_filterTable(cid, 4);")
                .Append(ChrW(10))
                .Append("_CPTable_StwichToShowStatus(cid, 1);")
                .Append(ChrW(10))
                .Append("break;")
                .Append(ChrW(10))

                .Append("case '_CPT_RCM_n5':			// <")
                .Append(ChrW(10))
                .Append("_CPTable_filterTable(cid, 5);")
                .Append(ChrW(10))
                .Append("_CPTable_StwichToShowStatus(cid, 1);")
                .Append(ChrW(10))
                .Append("break;")
                .Append(ChrW(10))

                .Append("case '_CPT_RCM_n6':			// <=")
                .Append(ChrW(10))
                .Append("_CPTable_filterTable(cid, 6);")
                .Append(ChrW(10))
                .Append("_CPTable_StwichToShowStatus(cid, 1);")
                .Append(ChrW(10))
                .Append("break;")
                .Append(ChrW(10))

                ' This case undoes the filters. It copies the table back, formats the row
                ' background colours again, resets the status to 0 and then reapplies all column
                ' suppression and hiding with the flag true.
                .Append("case '_CPT_RCM_r1':			// return to normal status")
                .Append(ChrW(10))
                .Append("_CPTable_copyTableBack(cid);")
                .Append(ChrW(10))
                .Append("CPTable_reFormatRowBackgroundColor(cid);")
                .Append(ChrW(10))
                .Append("_CPTable_StwichToShowStatus(cid, 0);")
                .Append(ChrW(10))
                .Append("_CPTable_resuppressColumnAll(cid, true);")
                .Append(ChrW(10))
                .Append("_CPTable_reHideColumnAll(cid, true);")
                .Append(ChrW(10))
                .Append("break;")
                .Append(ChrW(10))

                .Append("case '_CPT_RCM_s1':			// Display This Column")
                .Append(ChrW(10))
                .Append("_CPTable_suppressColumn(cid);")
                .Append(ChrW(10))
                .Append("break;")
                .Append(ChrW(10))

                .Append("case '_CPT_RCM_s2':			// Display All Columns")
                .Append(ChrW(10))
                .Append("_CPTable_suppressColumnAll(cid);")
                .Append(ChrW(10))
                .Append("break;")
                .Append(ChrW(10))

                .Append("case '_CPT_RCM_s3':			// Do Not Display This Column")
                .Append(ChrW(10))
                .Append("_CPTable_unSuppressColumn(cid);")
                .Append(ChrW(10))
                .Append("break;")
                .Append(ChrW(10))

                .Append("case '_CPT_RCM_s4':			// Do Not Display All Columns")
                .Append(ChrW(10))
                .Append("_CPTable_unSuppressColumnAll(cid);")
                .Append(ChrW(10))
                .Append("break;")
                .Append(ChrW(10))

                .Append("case '_CPT_RCM_h1':			// Hide the column")
                .Append(ChrW(10))
                .Append("_CPTable_hideAColumn(cid);")
                .Append(ChrW(10))
                .Append("break;")
                .Append(ChrW(10))

                .Append("case '_CPT_RCM_h2':			// Display All columns")
                .Append(ChrW(10))
                .Append("_CPTable_unHideColumns(cid);")
                .Append(ChrW(10))
                .Append("break;")
                .Append(ChrW(10))

                ' Check all row
                .Append("case '_CPT_RCM_checkall':	// Check all")
                .Append(ChrW(10))
                .Append("CPTable_checkAll(cid, true);")
                .Append(ChrW(10))
                .Append("break;")
                .Append(ChrW(10))

                ' Uncheck all row
                .Append("case '_CPT_RCM_uncheckall':	// unCheck all")
                .Append(ChrW(10))
                .Append("CPTable_checkAll(cid, false);")
                .Append(ChrW(10))
                .Append("break;")
                .Append(ChrW(10))

                ' Create chart
                .Append("case '_CPT_RCM_createChart': // Create chart")
                .Append(ChrW(10))
                .Append("CPTable_createChart(cid);")
                .Append(ChrW(10))
                .Append("break;")
                .Append(ChrW(10))

                ' Expand all sub tables
                .Append("case '_CPT_RCM_expandAll':		// expand all node")
                .Append(ChrW(10))
                .Append("CPTable_method_expandAllSubTables(cid);")
                .Append(ChrW(10))
                .Append("break;")
                .Append(ChrW(10))

                .Append("case '_CPT_RCM_Export2Excel':	// export to excel")
                .Append(ChrW(10))
                .Append("_CPTable_ExportToExcel(cid);")
                .Append(ChrW(10))
                .Append("break;")
                .Append(ChrW(10))

                ' The two closing braces end the switch and then the function. Both must stay
                ' before the closing script tag.
                .Append("}")                            ' end switch
                .Append(ChrW(10))
                .Append("}")                            ' end function
                .Append(ChrW(10))
                .Append("</script>")                    ' end script        
                .Append(ChrW(10))

                ' This closes the container div opened at the start, so the hidden data divs, the
                ' optional iframe and all scripts end up inside the container.
                .Append("</div>")
                .Append(ChrW(10))
            End With

            ' Return.
            Return htmlString.ToString
        End Function

        '-----------------------------------------------------------
        ' Method: Public GetRelativePathByRootPath
        ' Action: Create relative path
        ' Inp: 
        ' AppPath: e.g. think if HTML page is rooted from mysite, the AppPath will be mysite,
        '             if HTML page is rooted from RalteTra, the AppPath will be raltetra
        ' CurrentFile: the physical path of file e.g. ~/usercontrol/cptable/cptable.aspx
        ' ReferenceFile: the file to be referenced from the current file
        ' Out: 
        ' the reference file refined to be able to find it by your HTML page. 
        ' Reference: CCP_ResourceManager.GetAbsolutePath(), the ccp_ResourceManager
        ' calculate path similarly like module-0.0.4.4
        '----------------------------------------------------------
        Public Shared Function GetRelativePathByRootPath(ByVal AppPath As String, ByVal CurrentFile As String, ByVal ReferenceFile As String) As String

            ' Strip the application path from the current file
            If AppPath.Length > 1 Then
                ' An AppPath of length 0 or 1, such as "" or "/", is not removed. Any longer
                ' AppPath is cut from the front of CurrentFile by length alone, without checking
                ' that it matches. A CurrentFile shorter than AppPath raises
                ' ArgumentOutOfRangeException.
                CurrentFile = CurrentFile.Substring(AppPath.Length)
            End If

            ' CurrentFile is split on "/" and the variable is then reused to build the "../"
            ' prefix.
            Dim m_aCurrentFile As String() = CurrentFile.Split(CType("/", Char))
            CurrentFile = ""

            ' This adds one "../" per folder below the root. E.g. AppPath "/raltetra" and CurrentFile
            ' "/raltetra/usercontrol/cptable/cptable.aspx" leave "/usercontrol/cptable/cptable.aspx".
            ' That splits into 4 parts (the first one empty), giving "../../". A file at the root
            ' splits into 2 parts and gets no prefix.
            For i As Integer = 0 To m_aCurrentFile.Length - 3
                CurrentFile += "../"
            Next

            ' One leading "/" or "\" is removed so the reference joins the prefix as a relative
            ' path. For example, "/JS/CPTable.js" with the prefix "../../" gives
            ' "../../JS/CPTable.js".
            If ReferenceFile.StartsWith("/") Or ReferenceFile.StartsWith("\") Then
                ReferenceFile = ReferenceFile.Substring(1)
            End If

            ' Now we already have the root path, the relative path and the current file. Depend on the relative path, we need to return the absolute path
            Return CurrentFile & ReferenceFile
        End Function

        ''' <summary>
        ''' This fills the state that ToHTML reads. Its steps run in order: table type, cross-tab
        ''' conversion, summary check, sub table limits, mouse-over style, global strings, paths,
        ''' menu, body HTML, title, checked ids, and last the sub table XML.
        ''' </summary>
        Public Sub Display()
            Dim oSubTableItem As subTable
            Dim iIndex As Short = 0

            ' A table with sub tables is first marked as Group. The cross-tab branch below can
            ' change that to Crosstab.
            If _bEnableSubTable Then
                m_iTableType = TableType.Group
            End If

            ' The header receives a reference back to this table before
            ' ConvertCrossTabTableToCPTable runs. Crosstab replaces Group as the type even when
            ' sub tables are on. In that case one extra ColumnGroup is added to the group header.
            If _bCrossTabTable Then
                _oCrossTabTableheader.TableObj = Me
                ConvertCrossTabTableToCPTable()
                m_iTableType = TableType.Crosstab
                If _bEnableSubTable Then
                    ColumnGroups = CPTableUtility.AddOneColumnToGroupHeader(New ColumnGroup, ColumnGroups)
                End If
            End If

            ' The summary check runs on the columns before the sub table branch changes their
            ' filter settings.
            CPTableUtility.CheckSummary(_bAllowSumLine, Columns)

            If _bEnableSubTable Then
                _bColumnResizable = False
                _bColumnReorderable = False
                ' The loop looks up keys 0 to Count-1. This matches only because AddColumnParam
                ' uses consecutive Short keys, and a Hashtable would not match an Integer key with
                ' the same value. Each entry is cast to Column here, so an entry of any other type
                ' raises InvalidCastException when sub tables are enabled. With no columns, the
                ' range 0 to -1 is empty and the loop does not run.
                For iIndex = 0 To CShort(Columns.Count - 1)
                    CType(Columns(iIndex), Column).AllowFilter = False
                Next
            End If

            ' The mouse-over style string, global strings, paths and right-click menu are set up
            ' before ControlToHTML is called.
            m_sMouseOverStyleString = CPTableUtility.GetMouseOverStyleString(m_sMouseOverStyle)
            GetGlobalString()
            SetAbsolutePath()
            CreateRightClickMenu()
            ' This result is the body that ToHTML places inside the "<ControlId>_CPTable" div.
            m_sHTML = ControlToHTML()
            CPTableUtility.SetTableTitleDisplay(m_sTableTitle, _bDisplayTitle, m_sTableAction, m_sTableTitleStyle)
            CPTableChecked = CPTableUtility.GetAllCheckedIds(_ocheckedIds)

            ' Only the sub table stored under key 0 is serialized, even when more than one was
            ' added. Having at least one sub table is also what turns on the iframe in ToHTML.
            If _bEnableSubTable And _iSubTable > 0 Then
                iIndex = 0
                m_bDisplaySubTableIframe = True
                oSubTableItem = CType(_oSubTable(iIndex), subTable)
                Dim xmlDoc As XmlDocument
                ' For a cross-tab table, the parent header XML from the cross-tab header goes to
                ' Serialize. Otherwise Nothing is passed.
                If _bCrossTabTable Then
                    xmlDoc = oSubTableItem.Serialize(m_sAppPath, m_sCurrentFile, _oCrossTabTableheader.GetCrossTabParentHeaderXML())
                Else
                    xmlDoc = oSubTableItem.Serialize(m_sAppPath, m_sCurrentFile, Nothing)
                End If
                ' The XML text is stored for ToHTML, which escapes it into the hidden xmlSubTable
                ' input.
                xmlSubTable = xmlDoc.OuterXml.ToString()
            End If
        End Sub

        ''' <summary>
        ''' The column's Order is set to the same Short value that becomes its key, so the first
        ''' column gets Order 0 under key 0. Once the counter passes 32767, CShort raises
        ''' OverflowException.
        ''' </summary>
        Public Sub AddColumnParam(ByRef cl As Column)
            cl.Order = _iColumnParamOrder
            Columns.Add(_iColumnParamOrder, cl)
            _iColumnParamOrder = CShort(_iColumnParamOrder + 1)
        End Sub

        ''' <summary>
        ''' Plug-in columns share the counter with ordinary columns, so keys stay consecutive across
        ''' both overloads. This overload does not set an Order.
        ''' </summary>
        Public Sub AddColumnParam(ByRef cl As IPlugInColumn)
            Columns.Add(_iColumnParamOrder, cl)
            _iColumnParamOrder = CShort(_iColumnParamOrder + 1)
        End Sub

        ''' <summary>
        ''' Row parameters get the same treatment: Order equals the Hashtable key, counted up from
        ''' 0.
        ''' </summary>
        Public Sub AddRowParam(ByRef r As RowParam)
            r.Order = _iRowParamOrder
            RowParams.Add(_iRowParamOrder, r)
            _iRowParamOrder = CShort(_iRowParamOrder + 1)
        End Sub

        ''' <summary>
        ''' SQL parameters are keyed 0, 1, 2 and so on in the order they are added. Because the
        ''' counter only grows, Hashtable.Add never sees a duplicate key.
        ''' </summary>
        Public Sub AddSqlParameter(ByVal sp As CPTSqlParameter)
            _oSqlParameter.Add(_iSqlParameter, sp)
            _iSqlParameter += 1S
        End Sub

        ''' <summary>
        ''' This overload builds a CPTSqlParameter from the name, type and value, then stores it
        ''' under the next key just as the other overload does.
        ''' </summary>
        Public Sub AddSqlParameter(ByVal pName As String, ByVal pType As DbType, ByVal pValue As Object)
            Dim sp As New CPTSqlParameter(pName, pType, pValue)
            _oSqlParameter.Add(_iSqlParameter, sp)
            _iSqlParameter += 1S
        End Sub

        ''' <summary>
        ''' The sub table is dropped when EnableSubTable is false at call time. Otherwise it gets
        ''' the id "&lt;ControlId&gt;_&lt;index&gt;", such as "grid_0" for the first one, and the
        ''' ParentId ControlId. Both are copied now, so later changes to ControlId do not reach it.
        ''' </summary>
        Public Sub AddSubTable(ByRef st As subTable)
            If _bEnableSubTable Then
                _oSubTable.Add(_iSubTable, st)
                st.ControlId = m_sControlId & "_" & _iSubTable.ToString()
                st.ParentId = m_sControlId
                _iSubTable += 1S
            End If
        End Sub
#End Region


#End Region

    End Class

End Namespace
