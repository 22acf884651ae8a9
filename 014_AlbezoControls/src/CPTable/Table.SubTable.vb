' Sets up a server-side web table control. It converts its configured paths relative to the
' current page, builds a localized right-click menu, caches the localized strings it displays, and
' turns a cross-tab header object into a dataset with equal-width columns and optional header
' groups. CPTSqlParameter holds one SQL parameter and can write itself to a small XML document and
' read itself back. The nested subTable class collects columns, row parameters, SQL parameters,
' column groups and child sub tables in Hashtables keyed by running Int16 counters. Its
' CrossTabTableheader setter copies the current connection string, so ConnectionString has to be
' assigned before it.
Option Strict Off
Option Explicit On
Imports System
Imports System.Data
Imports System.Configuration
Imports System.Xml
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Utility
Imports Albezo.CommonServices.Globalization
Imports System.web
Imports System.Web.UI
Imports System.web.UI.WebControls

Namespace CPTable
Partial Public Class Table
    Inherits System.Web.UI.WebControls.WebControl
    Implements IWebControl

    ' store table's header end and beginning time, actually it extracts from dataset
    ' indicate both time in cp combine ssp,or just one of ssp 
    ' or store ssp Id in column of result set.
    ''' <summary>
    ''' Rewrites each path field in place against m_sAppPath and m_sCurrentFile. m_bSkipConvertPath
    ''' only skips the chart and icon URLs. The script, sub-table frame, export, blank page and
    ''' decimal paths are always converted.
    ''' </summary>
    Private Sub SetAbsolutePath()
        If Not m_bSkipConvertPath Then

            _sChartURL = GetRelativePathByRootPath(m_sAppPath, m_sCurrentFile, _sChartURL)
            _sPlusIconURL = GetRelativePathByRootPath(m_sAppPath, m_sCurrentFile, _sPlusIconURL)
            _sMinusIconURL = GetRelativePathByRootPath(m_sAppPath, m_sCurrentFile, _sMinusIconURL)
        End If
        ' Each field is overwritten with the result of GetRelativePathByRootPath, so after this
        ' call the field holds the converted path rather than the configured one.
        m_sJsFileName = GetRelativePathByRootPath(m_sAppPath, m_sCurrentFile, m_sJsFileName)
        m_sJsFileStringBuilder = GetRelativePathByRootPath(m_sAppPath, m_sCurrentFile, m_sJsFileStringBuilder)
        m_sJsSortBehavior = GetRelativePathByRootPath(m_sAppPath, m_sCurrentFile, m_sJsSortBehavior)
        m_sJsDragDropBehavior = GetRelativePathByRootPath(m_sAppPath, m_sCurrentFile, m_sJsDragDropBehavior)
        m_sIfrSubTablePath = GetRelativePathByRootPath(m_sAppPath, m_sCurrentFile, m_sIfrSubTablePath)
        m_sExportAppPath = GetRelativePathByRootPath(m_sAppPath, m_sCurrentFile, m_sExportAppPath)
        m_sBlankPage = GetRelativePathByRootPath(m_sAppPath, m_sCurrentFile, m_sBlankPage)

        m_sInCPDecimalPath = GetRelativePathByRootPath(m_sAppPath, m_sCurrentFile, m_sInCPDecimalPath)
    End Sub
    ''' <summary>
    ''' Builds the right-click menu. The menu is organized into groups (general, sort, section,
    ''' check, sub table, chart and export), and most groups open with a "line" entry.
    ''' </summary>
    Private Sub CreateRightClickMenu()
        Dim oMenuGlobal As New Globalization
        oMenuGlobal.CP_SetLocale(m_sHttpAcceptLanguage)
        ' Every id read through hStrings below is requested here in one call. An id left out of
        ' this array makes Hashtable.Item return Nothing, and the following ToString would then
        ' throw.
        Dim hStrings As Hashtable = oMenuGlobal.GetStrings(m_sLangId, m_sCodeId, New String() {"40415", "40416", "40417", "40418", "40419", "40420", "40421",
                                                                                   "40773", "40774", "40775",
                                                                                   "40776", "40777", "40778", "40779", "40781",
                                                                                   "40170", "40171",
                                                                                   "97882", "97883",
                                                                                   "41826", "41836",
                                                                                   "81233", "81234"})

        ' Converts the string "180" to the integer 180, so the menu is 180 wide.
        RCM.Width = CType("180", System.Int32)
        ' The menu control id is the table id with "tm" appended, for example "grid1" becomes
        ' "grid1tm".
        RCM.ControlId = m_sControlId & "tm"
        ' Each entry id is the table id plus a "_CPT_RCM_" suffix, which keeps entries of several
        ' tables on one page apart. A third argument of True is passed only to the first entry of
        ' a group (n0, section1, subTable, chartWizard, Export).
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_n0", hStrings.Item("40781").ToString(), True))
        ' Entries named "line" have empty text, False as the third argument and True as the
        ' fourth. They are placed between the groups.
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_n0line", "", False, True))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_n1", hStrings.Item("40415").ToString()))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_n2", hStrings.Item("40416").ToString()))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_n3", hStrings.Item("40417").ToString()))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_n4", hStrings.Item("40418").ToString()))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_n5", hStrings.Item("40419").ToString()))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_n6", hStrings.Item("40420").ToString()))

        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_line1", "", False, True))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_r1", hStrings.Item("40421").ToString()))

        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_line4", "", False, True))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_h1", hStrings.Item("40773").ToString()))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_h2", hStrings.Item("40774").ToString()))

        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_line2", "", False, True))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_section1", hStrings.Item("40775").ToString(), True))

        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_line3", "", False, True))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_s1", hStrings.Item("40776").ToString()))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_s2", hStrings.Item("40777").ToString()))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_s3", hStrings.Item("40778").ToString()))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_s4", hStrings.Item("40779").ToString()))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_line5", "", False, True))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_checkall", hStrings.Item("40170").ToString()))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_uncheckall", hStrings.Item("40171").ToString()))

        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_subTableLine1", "", False, True))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_subTable", hStrings.Item("81233").ToString(), True))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_subTableLine2", "", False, True))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_expandAll", hStrings.Item("81234").ToString()))

        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_chartWizardLine1", "", False, True))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_chartWizard", hStrings.Item("97882").ToString(), True))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_chartWizardLine2", "", False, True))
        ' The chart and export actions pass an explicit False, False where the other action
        ' entries pass only an id and text.
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_createChart", hStrings.Item("97883").ToString(), False, False))

        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_ExportLine1", "", False, True))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_Export", hStrings.Item("41836").ToString(), True))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_ExportLine2", "", False, True))
        RCM.Menu.Add(New TableRightClickMenu.CPMenuItem(m_sControlId & "_CPT_RCM_Export2Excel", hStrings.Item("41826").ToString(), False, False))
        ' Display is called once, after every entry has been added to RCM.Menu.
        RCM.Display()
    End Sub
    ''' <summary>
    ''' Loads the Globalization object and its string table only on the first call; later calls
    ''' reuse them. The locale from m_sHttpAcceptLanguage at that first call therefore stays in
    ''' effect even if the language changes afterwards.
    ''' </summary>
    Private Sub GetGlobalString()
        If oGlobal Is Nothing Then
            oGlobal = New Globalization
            oGlobal.CP_SetLocale(m_sHttpAcceptLanguage)
            hColStrings = oGlobal.GetStrings(m_sLangId, m_sCodeId, New String() {"41602", "81101", "96488", "91476"})

        End If
        ' These four assignments run on every call, so they always reflect the cached table. The
        ' filter and chart messages are kept as read, while the yes/no labels go through
        ' ConvToHTML.
        gsNoResultForFilter = hColStrings.Item("41602").ToString()
        gsChartCount = hColStrings.Item("81101").ToString()
        m_sYes = ConvToHTML(hColStrings.Item("96488").ToString(), True, False)
        m_sNo = ConvToHTML(hColStrings.Item("91476").ToString(), True, False)
    End Sub
    ''' <summary>
    ''' Replaces the table's data source with the dataset built by the cross-tab header, then
    ''' derives the column definitions and optional header groups from that header.
    ''' </summary>
    Private Sub ConvertCrossTabTableToCPTable()
        ' Records that data is passed by dataset, which matches the _oDatasetInfor assigned below.
        _iPassDataInforBy = PassDataInfor.ByDataSet
        ' RowAmount is set only for a positive record amount; otherwise the header keeps its own
        ' value. It is set before GetDataSet so that the call sees it.
        If m_iRecordAmount > 0 Then
            _oCrossTabTableheader.RowAmount = m_iRecordAmount
        End If
        _oDatasetInfor = _oCrossTabTableheader.GetDataSet()

        ' The header timestamps are copied after GetDataSet has run.
        m_EQ_TimeStamp = _oCrossTabTableheader.EQ_TimeStamp
        m_GH_TimeStamp = _oCrossTabTableheader.GH_TimeStamp
        Dim cls As Hashtable = _oCrossTabTableheader.Columns
        Dim iColumnAmount As Integer = _oCrossTabTableheader.ColumnAmount
        If cls IsNot Nothing Then
            ' Walks integer keys 0 to ColumnAmount-1 and skips absent keys, so gaps are tolerated
            ' and keys at or above ColumnAmount are ignored. The keys must be boxed Integers: an
            ' Int16 key never equals a boxed Integer in a Hashtable, so it would not be found.
            For index As Integer = 0 To iColumnAmount - 1
                If cls.ContainsKey(index) Then
                    Me.AddColumnParam(cls(index))
                End If
            Next
            Dim oCol As Column
            ' Recounts from Me.Columns after the additions, so the width is shared among every
            ' column the table now holds.
            iColumnAmount = Me.Columns.Count
            Dim iAverageWidth As Int16 = 1
            ' CShort rounds the quotient. With 3 columns, 100/3 = 33.33 gives 33 and 33*3 = 99, so
            ' 33 stays. With 6 columns, 16.67 rounds to 17 and 17*6 = 102, so the next line lowers
            ' it to 16.
            If iColumnAmount > 0 Then iAverageWidth = CShort(100 / iColumnAmount)
            If iAverageWidth * iColumnAmount > 100 Then iAverageWidth = iAverageWidth - 1
            ' Many columns can round to 0; for example, 200 columns give 0.5, which rounds to even
            ' 0. This clamp keeps each width at least 1. With no columns the width stays 1, but
            ' the loop below does not run.
            If iAverageWidth < 1 Then iAverageWidth = 1

            For index As Integer = 0 To iColumnAmount - 1
                oCol = Columns.Item(CType(index, Int16))
                oCol.Width = iAverageWidth
            Next
        End If
        ' Groups are read by keys 0 to Count-1, so the header must key its ColumnGroups
        ' consecutively from 0 with Integer keys. A missing key yields Nothing for AddColumnGroup.
        If _bAllowColumnHeaderGroup Then

            Dim clsGroup As Hashtable = _oCrossTabTableheader.ColumnGroups
            For Index As Integer = 0 To clsGroup.Count - 1
                AddColumnGroup(clsGroup(Index))
            Next
        End If
    End Sub

    ''' <summary>
    ''' One SQL parameter for a sub table query: name, DbType and value, plus whether the value
    ''' comes from a column or from a row parameter, and from which table level.
    ''' </summary>
    Public Class CPTSqlParameter
        Public Sub New()

        End Sub
        Public Sub New(ByVal pName As String, ByVal pType As DbType, ByVal pValue As Object)
            ParamName = pName
            ParamType = pType
            ParamValue = pValue
        End Sub
        ''' <summary>
        ''' Produces an SQLParameter element holding name, type and an optional value. It then
        ''' writes either ColumnIndex or RowParamName, depending on ParamSourceDataFrom, and always
        ''' ends with ParamSourceLevel. For example, an Int32 taken from row parameter "id" writes
        ''' name, type "Int32", value, RowParamName "id" and ParamSourceLevel "0".
        ''' </summary>
        Public Function Serialize() As System.Xml.XmlDocument
            Dim oDoc As New System.Xml.XmlDocument
            oDoc.LoadXml("<SQLParameter/>")
            Dim oRoot As System.Xml.XmlElement
            oRoot = oDoc.DocumentElement
            AddANode(oDoc, oRoot, "name", Me.ParamName)
            AddANode(oDoc, oRoot, "type", Me.ParamType.ToString())
            ' A DBNull value is written as an empty value element with NULL="1". A value of
            ' Nothing writes no value element at all, and DeSerialize maps these two cases back to
            ' DBNull.Value and Nothing.
            If TypeOf ParamValue Is DBNull Then
                Dim oValue As System.Xml.XmlElement = oDoc.CreateElement("value")
                oValue.SetAttribute("NULL", "1")
                oRoot.AppendChild(oValue)
            ElseIf Not ParamValue Is Nothing Then
                Select Case Me.ParamType
                    Case DbType.Date, DbType.DateTime
                        AddANode(oDoc, oRoot, "value", CPFormatDatetime(CDate(ParamValue)))
                    Case DbType.Decimal, DbType.Double, DbType.Single, DbType.Currency
                        AddANode(oDoc, oRoot, "value", CPFormatNumber(CDbl(ParamValue)))
                    Case DbType.Int16
                        AddANode(oDoc, oRoot, "value", CPFormatNumber(CType(ParamValue, Int16)))
                    ' UInt16 and UInt32 are converted through Int32, and UInt64 below through
                    ' Int64, so an unsigned value beyond the signed range raises OverflowException
                    ' here.
                    Case DbType.Int32, DbType.UInt32, DbType.UInt16
                        AddANode(oDoc, oRoot, "value", CPFormatNumber(CType(ParamValue, Int32)))
                    Case DbType.Int64, DbType.UInt64
                        AddANode(oDoc, oRoot, "value", CPFormatNumber(CType(ParamValue, Int64)))
                    Case DbType.Guid
                        ' A Guid is written in upper case inside braces, a form the Guid
                        ' constructor in DeSerialize accepts.
                        AddANode(oDoc, oRoot, "value", "{" + ParamValue.ToString.ToUpper + "}")
                    ' Boolean, String and every other type not listed above are written with
                    ' ToString, so a Boolean becomes "True" or "False".
                    Case Else
                        AddANode(oDoc, oRoot, "value", ParamValue.ToString())
                End Select
            End If
            ' Only one source field is written: ColumnIndex for FromColumnValue, and RowParamName
            ' for every other source type.
            If (Me.ParamSourceDataFrom = SQLParameterSourceType.FromColumnValue) Then
                AddANode(oDoc, oRoot, "ColumnIndex", ParamSourceDataColumnIndex.ToString())
            Else
                AddANode(oDoc, oRoot, "RowParamName", ParamSourceDataRowParameterName)
            End If
            AddANode(oDoc, oRoot, "ParamSourceLevel", ParamSourceLevel.ToString())
            Return oDoc
        End Function
        ''' <summary>
        ''' Reads the name, type and value children of oNode. The name and type elements must exist,
        ''' because InnerText is read from them directly. ColumnIndex, RowParamName and
        ''' ParamSourceLevel are not read back, so the returned object keeps the field defaults:
        ''' FromRowParameter and level 0.
        ''' </summary>
        Public Shared Function DeSerialize(ByRef oNode As System.Xml.XmlElement) As CPTSqlParameter
            Dim oSqlParam As CPTSqlParameter
            oSqlParam = New Table.CPTSqlParameter
            With oSqlParam
                .ParamName = oNode.SelectSingleNode("name").InnerText
                ' Passes the field's current value, the DbType default, along with the type
                ' element to GetXmlNodeEnumValue.
                .ParamType = GetXmlNodeEnumValue(.ParamType, CType(oNode.SelectSingleNode("type"), XmlElement))

                ' Three cases: no value element gives Nothing, NULL="1" gives DBNull.Value, and
                ' any other value element is parsed according to ParamType.
                If oNode.SelectSingleNode("value") Is Nothing Then
                    .ParamValue = Nothing
                ElseIf Not oNode.SelectSingleNode("value").Attributes("NULL") Is Nothing AndAlso oNode.SelectSingleNode("value").Attributes("NULL").Value.Equals("1") Then
                    .ParamValue = DBNull.Value
                Else
                    ' Types not listed here, including the unsigned ones that Serialize accepts,
                    ' leave ParamValue as Nothing even when a value element is present.
                    Select Case .ParamType
                        Case DbType.Boolean
                            .ParamValue = GetXmlNodeBooleanValue(CType(oNode.SelectSingleNode("value"), XmlElement))
                        ' Dates and numbers are parsed with the US English conversion helpers.
                        Case DbType.Date, DbType.DateTime
                            .ParamValue = CPUsEnDateStringToDatetime(oNode.SelectSingleNode("value").InnerText())
                        Case DbType.Guid
                            .ParamValue = New Guid(oNode.SelectSingleNode("value").InnerText())
                        Case DbType.Int16
                            .ParamValue = CPUsEnInt16StringToInt16(oNode.SelectSingleNode("value").InnerText())
                        Case DbType.Int32
                            .ParamValue = CPUsEnInt32StringToInt32(oNode.SelectSingleNode("value").InnerText())
                        Case DbType.Int64
                            .ParamValue = CPUsEnInt64StringToInt64(oNode.SelectSingleNode("value").InnerText())
                        Case DbType.String
                            .ParamValue = (oNode.SelectSingleNode("value").InnerText())
                        Case DbType.Decimal, DbType.Currency

                            .ParamValue = CPUsEnDecimalStringToDecimal(oNode.SelectSingleNode("value").InnerText())
                        Case DbType.Double
                            .ParamValue = CPUsEnDoubleStringToDouble(oNode.SelectSingleNode("value").InnerText())
                        Case DbType.Single
                            .ParamValue = CPUsEnSingleStringToSingle(oNode.SelectSingleNode("value").InnerText())
                    End Select
                End If
            End With
            Return oSqlParam
        End Function
        Public ParamName As String
        Public ParamType As DbType
        Public ParamValue As Object

        Public ParamSourceDataFrom As SQLParameterSourceType = SQLParameterSourceType.FromRowParameter ' flag ,indicate sql param will be filled with column value or row parameter 
        Public ParamSourceDataRowParameterName As String ' because from 24 or cpt 4.x, user can store value into parameter by many times, so it is better we check where current value is stored from.
        ''' <summary>
        ''' Written only when ParamSourceDataFrom is FromColumnValue.
        ''' </summary>
        Public ParamSourceDataColumnIndex As Integer
        Public ParamSourceLevel As Int16 = 0 'indicate row param value is from root table or subtable.
    End Class
    Partial Public Class subTable
        ''' <summary>
        ''' Columns and RowParams are keyed by the Int16 order counters, and ColumnGroups by CShort
        ''' of its count, so all three start at key 0.
        ''' </summary>
        Public Columns As New Hashtable
        Public RowParams As New Hashtable
        Public ColumnGroups As New Hashtable
        Public WriteOnly Property AllowExportToExcel() As Boolean
            Set(ByVal value As Boolean)
                m_bAllowExportToExcel = value
            End Set
        End Property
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
        ''' <summary>
        ''' ParentId is the only setting that can also be read. AddSubTable reads it to pass the
        ''' same parent id down to each child.
        ''' </summary>
        Public Property ParentId() As String
            Get
                Return _sParentId
            End Get
            Set(ByVal value As String)
                _sParentId = value
            End Set
        End Property
        Public WriteOnly Property EnableSubTable() As Boolean
            Set(ByVal value As Boolean)
                _bEnableSubTable = value
            End Set
        End Property
        Public WriteOnly Property ColumnReorderable() As Boolean
            Set(ByVal value As Boolean)
                _bColumnReorderable = value    ' true by default
            End Set
        End Property
        Public WriteOnly Property ColumnResizable() As Boolean
            Set(ByVal value As Boolean)
                _bColumnResizable = value    ' true by default
            End Set
        End Property
        Public WriteOnly Property ColumnSortable() As Boolean
            Set(ByVal value As Boolean)
                _bColumnSortable = value    ' true by default
            End Set
        End Property
        Public WriteOnly Property TableAction() As String
            Set(ByVal value As String)
                _sTableAction = value    '  "Actions" by default
            End Set
        End Property
        Public WriteOnly Property TableTitle() As String
            Set(ByVal value As String)
                _sTableTitle = value    ' no titile
            End Set
        End Property
        Public WriteOnly Property DisplayTitle() As Boolean
            Set(ByVal value As Boolean)
                _bDisplayTitle = value   ' does no show tile
            End Set
        End Property
        Public WriteOnly Property ColumnWidthUnit() As ColumnWidthUnitType
            Set(ByVal value As ColumnWidthUnitType)
                _iColumnWidthUnit = value ' percentage as default
            End Set
        End Property
        Public WriteOnly Property AllowSumLine() As Boolean
            Set(ByVal value As Boolean)
                _bAllowSumLine = value  ' false as default
            End Set
        End Property
        Public WriteOnly Property AllowChart() As Boolean
            Set(ByVal value As Boolean)
                _bAllowChart = value ' false
            End Set
        End Property
        Public WriteOnly Property DisplayRightMenu() As Boolean
            Set(ByVal value As Boolean)
                _bDisplayRightMenu = value       ' alwasy show right-click menu
            End Set
        End Property
        Public WriteOnly Property MouseOverStyle() As CPTableMouseOverStyle
            Set(ByVal value As CPTableMouseOverStyle)
                _sMouseOverStyle = value
            End Set
        End Property
        Public WriteOnly Property HeadType() As TableHeadType
            Set(ByVal value As TableHeadType)
                _iHeadType = value ' falt list by default
            End Set
        End Property
        Public WriteOnly Property HightlightRow() As Boolean
            Set(ByVal value As Boolean)
                _bHighlightRow = value ' true by default
            End Set
        End Property
        Public WriteOnly Property SQL() As String
            Set(ByVal value As String)
                _sSQL = value
            End Set
        End Property
        Public WriteOnly Property ControlId() As String
            Set(ByVal value As String)
                _sControlId = value
            End Set
        End Property

        Private _bDisplayHeader As Boolean = True
        Private m_bAllowExportToExcel As Boolean = True
        Public WriteOnly Property ConnectionString() As String
            Set(ByVal value As String)
                _sConnectionString = value
            End Set
        End Property
        Public WriteOnly Property CrossTabTable() As Boolean

            Set(ByVal value As Boolean)
                _bCrossTabTable = value
            End Set
        End Property

        ''' <summary>
        ''' Copies the connection string held at assignment time into the header. ConnectionString
        ''' must therefore be set first, and a later change to it does not reach the header.
        ''' Assigning Nothing throws on the copy.
        ''' </summary>
        Public WriteOnly Property CrossTabTableheader() As ICrossTabTableHeader
            Set(ByVal value As ICrossTabTableHeader)
                _oCrossTabTableheader = value
                _oCrossTabTableheader.ConnectionString = _sConnectionString
            End Set
        End Property
        Public WriteOnly Property AllowColumnHeaderGroup() As Boolean
            Set(ByVal value As Boolean)
                _bAllowColumnHeaderGroup = value
            End Set
        End Property
        ''' <summary>
        ''' A fixed three-character marker: character 255, "x", character 255. It is shared, so it
        ''' is the same for every instance.
        ''' </summary>
        Public Shared ReadOnly Property DStringTag() As String
            Get
                Return Chr(255) & "x" & Chr(255)
            End Get
        End Property
        ''' <summary>
        ''' Gives the column the next order number and stores it under that number. The first column
        ''' gets Order 0 and key 0, the next gets 1, and so on. The counter is Int16, so the number
        ''' of additions is bounded by its range.
        ''' </summary>
        Sub AddColumnParam(ByRef cl As Column)
            cl.Order = _iColumnParamOrder
            Columns.Add(_iColumnParamOrder, cl)
            _iColumnParamOrder = _iColumnParamOrder + 1
        End Sub
        ''' <summary>
        ''' Row parameters use their own counter, independent of the columns, so the first row
        ''' parameter also gets order and key 0.
        ''' </summary>
        Sub AddRowParam(ByRef r As RowParam)
            r.Order = _iRowParamOrder
            RowParams.Add(_iRowParamOrder, r)
            _iRowParamOrder = _iRowParamOrder + 1
        End Sub
        ''' <summary>
        ''' SQL parameters are keyed by _iSqlParameter, a counter separate from those for columns
        ''' and row parameters.
        ''' </summary>
        Sub AddSqlParameter(sp As CPTSqlParameter) 'ADD sql parameters require to run sub table's sql.
            _oSqlParameter.Add(_iSqlParameter, sp)
            _iSqlParameter += 1
        End Sub
        Sub AddSqlParameter(ByVal pName As String, ByVal pType As DbType, ByVal pValue As Object)
            Dim cp As New CPTSqlParameter(pName, pType, pValue)

            _oSqlParameter.Add(_iSqlParameter, cp)
            _iSqlParameter += 1
        End Sub
        ''' <summary>
        ''' Does nothing unless EnableSubTable was set to True, so a disabled table silently drops
        ''' the child. The child's ControlId becomes this table's id plus "_" and its index, for
        ''' example "grid_0" and then "grid_1". Set ControlId and EnableSubTable on this table
        ''' before adding children. Add a child here before giving it children of its own, because
        ''' their ids are built from the child's ControlId at the moment they are added.
        ''' </summary>
        Sub AddSubTable(ByRef st As subTable)
            If _bEnableSubTable Then
                _oSubTable.Add(_iSubTable, st)
                st.ControlId = _sControlId & "_" & _iSubTable.ToString()
                ' Children receive this table's ParentId unchanged, so every level of nesting
                ' carries the same parent id.
                st.ParentId = _sParentId
                _iSubTable += 1
            End If
        End Sub
        Sub AddColumnGroup(ByRef oColumnGroup As ColumnGroup)

            ' The key and Order are both the current count, so groups get keys 0, 1, 2 as long as
            ' ColumnGroups only grows through this method. If the public table is changed directly
            ' and a key already exists, Hashtable.Add throws ArgumentException.
            oColumnGroup.Order = ColumnGroups.Count()
            ColumnGroups.Add(CShort(ColumnGroups.Count()), oColumnGroup)
        End Sub
        Private _sSQL As String
        Private _iColumnParamOrder As Int16 = 0
        Private _iRowParamOrder As Int16 = 0
        ''' <summary>
        ''' Read from the "SQLSettings" app setting when the object is constructed. It is Nothing if
        ''' that key is absent.
        ''' </summary>
        Private _sConnectionString As String = ConfigurationManager.AppSettings("SQLSettings")
        Private _bHighlightRow As Boolean = True
        Private _bCrossTabTable As Boolean = False
        Private _oCrossTabTableheader As ICrossTabTableHeader
        Private _iHeadType As TableHeadType = TableHeadType.FlatList
        Private _bAllowChart As Boolean = False
        ''' <summary>
        ''' The chart and icon defaults are site-root paths.
        ''' </summary>
        Private _sChartURL As String = "/UserControl/Chart/ChartHome.aspx"
        Private _sPlusIconURL As String = "/Images/Treeview/plus.gif"
        Private _sMinusIconURL As String = "/Images/Treeview/minus.gif"
        Private _bAllowSumLine As Boolean = False
        Private _iColumnWidthUnit As ColumnWidthUnitType = ColumnWidthUnitType.Percentage
        Private _bDisplayTitle As Boolean = False
        Private _bColumnSortable As Boolean = True
        Private _bColumnResizable As Boolean = True
        Private _bColumnReorderable As Boolean = True
        Private _oSqlParameter As New Hashtable
        ''' <summary>
        ''' Next key for _oSqlParameter; both AddSqlParameter overloads increase it after storing.
        ''' </summary>
        Private _iSqlParameter As Int16 = 0 ' index of SQL Parameters
        Private _bEnableSubTable As Boolean = False ' sub table is disabled as default,turn it on from sub table page,
        Private _oSubTable As New Hashtable
        ''' <summary>
        ''' Next index for _oSubTable. It also forms the suffix of each child's ControlId.
        ''' </summary>
        Private _iSubTable As Int16 = 0 ' index of sub table, disabed as default
        Private _bDifferentSubTableForEachRow As Boolean = False   'default is use one sub table design for all rows
        Private _sTableTitle As String = ""
        Private _sTableAction As String = "Actions"
        Private _bDisplayRightMenu As Boolean = True
        Private _sControlId As String  ' control id asssigned by user, that is not need to be unique, root table and sub table can have same id.
        Private _sMouseOverStyle As CPTableMouseOverStyle = CPTableMouseOverStyle.AutoStyle
        Private _sParentId As String ' used for decide id of sub table , it always is equal to parent table's id, so both sub table and root table are self-identity
        Private _bAllowColumnHeaderGroup As Boolean = False
    End Class
End Class
End Namespace
