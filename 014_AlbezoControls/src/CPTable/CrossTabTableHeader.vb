Option Strict Off
Option Explicit On

Imports System.Globalization
Imports System.Configuration
Imports Microsoft.VisualBasic
Imports System.Collections
Imports System.Collections.Generic

Imports Albezo.CommonServices
Imports Albezo.CommonServices.Utility


Namespace CPTable
Public Class CrossTabTableHeader
    Implements ICrossTabTableHeader
    ''' <summary>
    ''' When True, every new output row has all its data and total cells preset to 0, and null
    ''' values are written as 0.
    ''' </summary>
    Private m_bUseZeroIfNull As Boolean = False
    ''' <summary>
    ''' Only honoured on a first load; RemoveColumnWithNoData returns at once while a sub-table is
    ''' loading.
    ''' </summary>
    Private m_bExcludeNoDataColumn As Boolean = False
    Private m_sHeaderSql As String
    ''' <summary>
    ''' Chooses GetColumnsFromDataReader or GetColumnsFromDataset in GetColumns; any other value
    ''' makes GetColumns throw ArgumentException.
    ''' </summary>
    Private m_HeaderPassDataInforBy As ICrossTabTableHeader.PassDataInfor = ICrossTabTableHeader.PassDataInfor.BySQL
    Private m_sDataSql As String
    Private m_DataPassDataInforBy As ICrossTabTableHeader.PassDataInfor = ICrossTabTableHeader.PassDataInfor.BySQL
    ''' <summary>
    ''' Generated columns, keyed by Integer position. Stays Nothing until the header step runs or
    ''' SetCrossTabParentHeaderXML restores it. Once it is set, GetColumns returns it without
    ''' querying again.
    ''' </summary>
    Private m_oConvertedColumns As Hashtable = Nothing
    ''' <summary>
    ''' Column templates keyed 0, 1, 2 in AddColumns order. Many loops read keys 0 to Count-1, so
    ''' the keys must stay consecutive, and a template's position j is also treated as the matching
    ''' value-column index j.
    ''' </summary>
    Private m_oColumns As Hashtable = Nothing
    ''' <summary>
    ''' Next template key. The value 0 doubles as the signal to create m_oColumns.
    ''' </summary>
    Private m_iNextColumnId As Integer = 0
    ''' <summary>
    ''' Prototype that AddColumnGroup copies for each new group. It must be set before any path that
    ''' calls AddColumnGroup.
    ''' </summary>
    Private m_oColumnGroupTemplate As Object = Nothing
    ''' <summary>
    ''' Groups keyed by order number 0, 1, 2; m_oColumnGroupOrderMap maps a group Id to that number.
    ''' </summary>
    Private m_oColumnGroups As Hashtable = Nothing
    Private m_oColumnGroupOrderMap As Hashtable = Nothing
    Private m_iColumnGroupOrderMapId As Integer = 0
    Private m_oParameters As Hashtable = Nothing
    Private m_iNextParameterId As Integer = 0
    Private m_oHeaderDatasetInfor As DataSet
    Private m_oDataSetInfor As DataSet
    Private m_iDataColumnAmount As Integer = 0
    ''' <summary>
    ''' -1 means there is no header grouping field. When it is 0 or more, each column Id is the
    ''' group value followed by the lookup value.
    ''' </summary>
    Private m_iHeaderGroupColumnIndex As Integer = -1
    Private m_iHeaderGroupColumnTitleIndex As Integer = -1
    Private m_iHeaderLookupColumnIndex As Integer
    Private m_iHeaderLookUpColumnTitleIndex As Integer
    Private m_iDataLookupColumnIndex As Integer = -1
    Private m_iDataGroupColumnIndex As Integer = -1
    ''' <summary>
    ''' Number of value fields per data record and per header entry. The value 1 is the only one
    ''' allowed without a header group.
    ''' </summary>
    Private m_iDataColumnTotal As Integer = 1
    Private m_iRowIdColumnIndex As Integer
    ''' <summary>
    ''' Count of leading data-query fields that are copied unchanged into each output row before any
    ''' pivot columns.
    ''' </summary>
    Private m_iRowColumnLength As Integer
    ''' <summary>
    ''' Ordinal of the first value field in the data query. SQL index remapping subtracts it to get
    ''' a value's offset.
    ''' </summary>
    Private m_iDataValueStartIndex As Integer
    ''' <summary>
    ''' Defaults to the SQLSettings application setting. The ConnectionString property replaces it.
    ''' </summary>
    Private m_sConnectionString As String = System.Configuration.ConfigurationManager.AppSettings("SQLSettings")
    ''' <summary>
    ''' Highest output ordinal given to a data column during the header step. Row-total SQL indexes
    ''' are numbered after it, and CalculateRowTotal recomputes it from m_iColumnCount.
    ''' </summary>
    Private m_iLastSqlIndex As Integer = 0
    ''' <summary>
    ''' Number of generated columns without the row-total columns. The table-layout builders walk
    ''' only this many.
    ''' </summary>
    Private m_iBaseDataColumnCount As Integer
    Private m_sRowTotalGroupTitle As String = "X-Summary"
    Private m_sTotalString As String = " (X-Total)"
    Private m_sAverageString As String = " (X-Average)"
    ''' <summary>
    ''' Maps each pivot column name to True once a non-null value arrives for it. The key existing
    ''' at all is what marks a lookup as a known column during the data pass.
    ''' </summary>
    Private m_oColumnHasData As New Hashtable
    ''' <summary>
    ''' Pivot column names in table order. RemoveColumnWithNoData matches group spans and
    ''' converted-column keys to positions in this list.
    ''' </summary>
    Private m_oColumnNameList As New ArrayList
    ''' <summary>
    ''' Number of generated columns including totals. It bounds AdjustSQLIndex and
    ''' GetCrossTabParentHeaderXML.
    ''' </summary>
    Private m_iColumnAmount As Integer = 0
    ''' <summary>
    ''' Only a positive value limits how many distinct row ids are read; the default -1 reads them
    ''' all.
    ''' </summary>
    Private m_iRowAmount As Integer = -1
    Private m_bLoadingSubTable As Boolean = False
    ''' <summary>
    ''' Number of header entries (column blocks) that remain in the data table. It is the divisor
    ''' for averages and the basis of m_iLastSqlIndex in CalculateRowTotal.
    ''' </summary>
    Private m_iColumnCount As Integer
    Private m_iHeaderSqlParameter As Integer = 0
    ''' <summary>
    ''' Header query parameters keyed by insertion order, with m_iHeaderSqlParameter as the next
    ''' key. The data parameters below follow the same scheme.
    ''' </summary>
    Private m_oHeaderSqlParameter As Hashtable = Nothing
    Private m_iDataSqlParameter As Integer = 0
    Private m_oDataSqlParameter As Hashtable = Nothing
    ''' <summary>
    ''' Object whose late-bound Columns table supplies style indexes for the condition table.
    ''' </summary>
    Private m_oTableObj As Object
    ''' <summary>
    ''' When True, a second Int32 table shaped like the data table is built and filled with style
    ''' values.
    ''' </summary>
    Private m_bHasConditionColumn As Boolean = False
    ''' <summary>
    ''' Set immediately before the data query runs; m_GH_TimeStamp is set as soon as the reader
    ''' returns.
    ''' </summary>
    Private m_EQ_TimeStamp As Date
    Private m_GH_TimeStamp As Date

#Region " Parameter exposed by Interface "
    Public WriteOnly Property UseZeroIfNull() As Boolean Implements ICrossTabTableHeader.UseZeroIfNull
        Set(ByVal Value As Boolean)
            m_bUseZeroIfNull = Value
        End Set
    End Property

    Public WriteOnly Property ExcludeNoDataColumn() As Boolean Implements ICrossTabTableHeader.ExcludeNoDataColumn
        Set(ByVal Value As Boolean)
            m_bExcludeNoDataColumn = Value
        End Set
    End Property

    Public WriteOnly Property HeaderSQL() As String Implements ICrossTabTableHeader.HeaderSQL
        Set(ByVal Value As String)
            m_sHeaderSql = Value
        End Set
    End Property

    Public WriteOnly Property HeaderPassDataInforBy() As ICrossTabTableHeader.PassDataInfor Implements ICrossTabTableHeader.HeaderPassDataInforBy
        Set(ByVal Value As ICrossTabTableHeader.PassDataInfor)
            m_HeaderPassDataInforBy = Value
        End Set
    End Property

    Public Property DataSQL() As String Implements ICrossTabTableHeader.DataSQL
        Get
            Return m_sDataSql
        End Get
        Set(ByVal Value As String)
            m_sDataSql = Value
        End Set
    End Property

    Public WriteOnly Property DataPassDataInforBy() As ICrossTabTableHeader.PassDataInfor Implements ICrossTabTableHeader.DataPassDataInforBy
        Set(ByVal Value As ICrossTabTableHeader.PassDataInfor)
            m_DataPassDataInforBy = Value
        End Set
    End Property

    ''' <summary>
    ''' The first read runs the header step, so every index property and template must already be
    ''' set.
    ''' </summary>
    Public ReadOnly Property Columns() As Hashtable Implements ICrossTabTableHeader.Columns
        Get
            Return GetColumns()
        End Get
    End Property

    Public ReadOnly Property ColumnGroups() As Hashtable Implements ICrossTabTableHeader.ColumnGroups
        Get
            Return m_oColumnGroups
        End Get
    End Property

    Public WriteOnly Property HeaderDataSetInfor() As DataSet Implements ICrossTabTableHeader.HeaderDataSetInfor
        Set(ByVal Value As DataSet)
            m_oHeaderDatasetInfor = Value
        End Set
    End Property

    Public WriteOnly Property ColumnGroupTemplate() As Object Implements ICrossTabTableHeader.ColumnGroupTemplate
        Set(ByVal Value As Object)
            m_oColumnGroupTemplate = Value
        End Set
    End Property

    Public WriteOnly Property DataSetInfor() As DataSet Implements ICrossTabTableHeader.DataSetInfor
        Set(ByVal Value As DataSet)
            m_oDataSetInfor = Value
        End Set
    End Property

    Public WriteOnly Property HeaderGroupColumnIndex() As Integer Implements ICrossTabTableHeader.HeaderGroupColumnIndex
        Set(ByVal Value As Integer)
            m_iHeaderGroupColumnIndex = Value
        End Set
    End Property

    Public WriteOnly Property HeaderGroupColumnTitleIndex() As Integer Implements ICrossTabTableHeader.HeaderGroupColumnTitleIndex
        Set(ByVal Value As Integer)
            m_iHeaderGroupColumnTitleIndex = Value
        End Set
    End Property

    Public WriteOnly Property HeaderLookupColumnIndex() As Integer Implements ICrossTabTableHeader.HeaderLookupColumnIndex
        Set(ByVal Value As Integer)
            m_iHeaderLookupColumnIndex = Value
        End Set
    End Property

    Public WriteOnly Property HeaderLookUpColumnTitleIndex() As Integer Implements ICrossTabTableHeader.HeaderLookUpColumnTitleIndex
        Set(ByVal Value As Integer)
            m_iHeaderLookUpColumnTitleIndex = Value
        End Set
    End Property

    Public WriteOnly Property DataLookupColumnIndex() As Integer Implements ICrossTabTableHeader.DataLookupColumnIndex
        Set(ByVal Value As Integer)
            m_iDataLookupColumnIndex = Value
        End Set
    End Property

    Public WriteOnly Property DataGroupColumnIndex() As Integer Implements ICrossTabTableHeader.DataGroupColumnIndex
        Set(ByVal Value As Integer)
            m_iDataGroupColumnIndex = Value
        End Set
    End Property

    Public WriteOnly Property DataColumnTotal() As Integer Implements ICrossTabTableHeader.DataColumnTotal
        Set(ByVal Value As Integer)
            m_iDataColumnTotal = Value
        End Set
    End Property

    Public WriteOnly Property RowIdColumnIndex() As Integer Implements ICrossTabTableHeader.RowIdColumnIndex
        Set(ByVal Value As Integer)
            m_iRowIdColumnIndex = Value
        End Set
    End Property

    Public WriteOnly Property RowColumnLength() As Integer Implements ICrossTabTableHeader.RowColumnLength
        Set(ByVal Value As Integer)
            m_iRowColumnLength = Value
        End Set
    End Property

    Public WriteOnly Property DataValueStartIndex() As Integer Implements ICrossTabTableHeader.DataValueStartIndex
        Set(ByVal Value As Integer)
            m_iDataValueStartIndex = Value
        End Set
    End Property

    Public WriteOnly Property ConnectionString() As String Implements ICrossTabTableHeader.ConnectionString
        Set(ByVal Value As String)
            m_sConnectionString = Value
        End Set
    End Property

    Public WriteOnly Property RowTotalGroupTitle() As String
        Set(ByVal Value As String)
            m_sRowTotalGroupTitle = Value
        End Set
    End Property

    Public WriteOnly Property TotalString() As String
        Set(ByVal Value As String)
            m_sTotalString = Value
        End Set
    End Property

    Public WriteOnly Property AverageString() As String
        Set(ByVal Value As String)
            m_sAverageString = Value
        End Set
    End Property

    Public ReadOnly Property ColumnAmount() As Integer Implements ICrossTabTableHeader.ColumnAmount
        Get
            Return m_iColumnAmount
        End Get
    End Property

    Public WriteOnly Property RowAmount() As Integer Implements ICrossTabTableHeader.RowAmount
        Set(ByVal Value As Integer)
            m_iRowAmount = Value
        End Set
    End Property

    ''' <summary>
    ''' When True, the data table layout comes from the restored generated columns instead of the
    ''' header step, and columns without data are not removed.
    ''' </summary>
    Public Property LoadingSubTable() As Boolean
        Get
            Return m_bLoadingSubTable
        End Get
        Set(ByVal Value As Boolean)
            m_bLoadingSubTable = Value
        End Set
    End Property

    Public WriteOnly Property TableObj() As Object
        Set(ByVal Value As Object)
            m_oTableObj = Value
        End Set
    End Property

    Public Property HasConditionColumn() As Boolean
        Get
            Return m_bHasConditionColumn
        End Get
        Set(ByVal Value As Boolean)
            m_bHasConditionColumn = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the templates themselves, not the generated columns.
    ''' </summary>
    Public ReadOnly Property ColumnTemplate() As Hashtable
        Get
            Return m_oColumns
        End Get
    End Property

    Public ReadOnly Property EQ_TimeStamp() As Date
        Get
            Return m_EQ_TimeStamp
        End Get
    End Property

    Public ReadOnly Property GH_TimeStamp() As Date
        Get
            Return m_GH_TimeStamp
        End Get
    End Property

    Public ReadOnly Property DataSqlParameterAmount() As Integer
        Get
            Return m_iDataSqlParameter
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The first call creates the table. Keys follow insertion order with no gaps, which Serialize
    ''' and the header builders rely on.
    ''' </summary>
    Public Function AddColumns(ByVal oColumn As Object) As Boolean Implements ICrossTabTableHeader.AddColumns
        If m_iNextColumnId = 0 Then
            m_oColumns = New Hashtable
        End If
        m_oColumns.Add(m_iNextColumnId, oColumn)
        m_iNextColumnId += 1
    End Function

    ''' <summary>
    ''' Stores generic parameters in a separate table keyed by order. The header and data queries
    ''' read the tables filled by AddHeaderSqlParameter and AddDataSqlParameter.
    ''' </summary>
    Public Function AddSqlParameter(ByVal oParameter As IDataParameter) As Boolean Implements ICrossTabTableHeader.AddSqlParameter
        If m_iNextParameterId = 0 Then
            m_oParameters = New Hashtable
        End If

        m_oParameters.Add(m_iNextParameterId, oParameter)
        m_iNextParameterId += 1

    End Function

    Public Function GetDataSet() As DataSet Implements ICrossTabTableHeader.GetDataSet
        Return ConvertToDataSet()
    End Function

    ''' <summary>
    ''' Wraps the values in the nested SqlParameter and keys it by count. GetColumnsFromDataReader
    ''' attaches header parameters to the command in key order.
    ''' </summary>
    Public Sub AddHeaderSqlParameter(ByVal ParameterName As String, ByVal Type As DbType, ByVal Value As Object) Implements ICrossTabTableHeader.AddHeaderSqlParameter
        Dim oParameter As New SqlParameter(ParameterName, Type, Value)
        If m_oHeaderSqlParameter Is Nothing Then
            m_oHeaderSqlParameter = New Hashtable
        End If
        m_oHeaderSqlParameter.Add(m_iHeaderSqlParameter, oParameter)
        m_iHeaderSqlParameter += 1
    End Sub

    ''' <summary>
    ''' Same scheme as the header parameters. DeSerialize also restores data parameters through this
    ''' method.
    ''' </summary>
    Public Sub AddDataSqlParameter(ByVal ParameterName As String, ByVal Type As DbType, ByVal Value As Object) Implements ICrossTabTableHeader.AddDataSqlParameter
        Dim oParameter As New SqlParameter(ParameterName, Type, Value)
        If m_oDataSqlParameter Is Nothing Then
            m_oDataSqlParameter = New Hashtable
        End If
        m_oDataSqlParameter.Add(m_iDataSqlParameter, oParameter)
        m_iDataSqlParameter += 1
    End Sub

    ''' <summary>
    ''' Writes one child element per setting under a CrossTabTableHeader root, then the data
    ''' parameters and the column templates, each as its own serialized XML.
    ''' </summary>
    Public Function Serialize() As System.Xml.XmlDocument Implements ICrossTabTableHeader.Serialize
        Dim xmlDocument As New Xml.XmlDocument()
        xmlDocument.LoadXml("<CrossTabTableHeader/>")
        Dim RootNode As Xml.XmlElement = xmlDocument.DocumentElement
        Dim tmpNode As Xml.XmlElement

        AddANode(xmlDocument, RootNode, "UseZeroIfNull", m_bUseZeroIfNull)
        AddANode(xmlDocument, RootNode, "ExcludeNoDataColumn", m_bExcludeNoDataColumn)
        AddANode(xmlDocument, RootNode, "HeaderSQL", m_sHeaderSql)
        AddANode(xmlDocument, RootNode, "HeaderPassDataInforBy", m_HeaderPassDataInforBy.ToString())
        AddANode(xmlDocument, RootNode, "DataSQL", m_sDataSql)
        AddANode(xmlDocument, RootNode, "DataPassDataInforBy", m_DataPassDataInforBy.ToString())
        AddANode(xmlDocument, RootNode, "HeaderGroupColumnIndex", m_iHeaderGroupColumnIndex)
        AddANode(xmlDocument, RootNode, "HeaderGroupColumnTitleIndex", m_iHeaderGroupColumnTitleIndex)
        AddANode(xmlDocument, RootNode, "HeaderLookupColumnIndex", m_iHeaderLookupColumnIndex)
        AddANode(xmlDocument, RootNode, "HeaderLookUpColumnTitleIndex", m_iHeaderLookUpColumnTitleIndex)
        AddANode(xmlDocument, RootNode, "DataLookupColumnIndex", m_iDataLookupColumnIndex)
        AddANode(xmlDocument, RootNode, "DataGroupColumnIndex", m_iDataGroupColumnIndex)
        AddANode(xmlDocument, RootNode, "DataColumnTotal", m_iDataColumnTotal)
        AddANode(xmlDocument, RootNode, "RowIdColumnIndex", m_iRowIdColumnIndex)
        AddANode(xmlDocument, RootNode, "RowColumnLength", m_iRowColumnLength)
        AddANode(xmlDocument, RootNode, "DataValueStartIndex", m_iDataValueStartIndex)
        AddANode(xmlDocument, RootNode, "ConnectionString", m_sConnectionString)
        AddANode(xmlDocument, RootNode, "RowTotalGroupTitle", m_sRowTotalGroupTitle)
        AddANode(xmlDocument, RootNode, "TotalString", m_sTotalString)
        AddANode(xmlDocument, RootNode, "AverageString", m_sAverageString)
        AddANode(xmlDocument, RootNode, "RowAmount", m_iRowAmount)
        AddANode(xmlDocument, RootNode, "HasConditionColumn", m_bHasConditionColumn)

        ' Each parameter's XML is appended by concatenating InnerXml, so the node's contents are
        ' reparsed on every pass.
        tmpNode = AddANode(xmlDocument, RootNode, "DataSqlParameters")
        Dim i As Integer
        If Not m_oDataSqlParameter Is Nothing Then
            For i = 0 To m_oDataSqlParameter.Count - 1
                Dim oSQLParameter As SqlParameter = CType(m_oDataSqlParameter.Item(i), SqlParameter)
                tmpNode.InnerXml += oSQLParameter.Serialize().OuterXml
            Next
        End If

        ' Templates are read by keys 0 to Count-1, which match the order AddColumns assigned, and
        ' each one is serialized through a late-bound call.
        tmpNode = AddANode(xmlDocument, RootNode, "Columns")
        If Not m_oColumns Is Nothing Then
            For i = 0 To m_oColumns.Count - 1
                tmpNode.InnerXml += m_oColumns.Item(i).Serialize.OuterXml
            Next
        End If

        Return xmlDocument
    End Function

    ''' <summary>
    ''' Creates a new instance and fills it from an element in the Serialize layout. HeaderSQL,
    ''' DataSQL, the three title strings, DataSqlParameters and Columns must be present, because
    ''' their nodes are dereferenced without a check.
    ''' </summary>
    Public Shared Function DeSerialize(ByRef oNode As Xml.XmlElement, ByRef oColumnType As Object) As ICrossTabTableHeader
        Dim oInstance As New CrossTabTableHeader
        With oInstance
            .UseZeroIfNull = GetXmlNodeBooleanValue(oNode.SelectSingleNode("UseZeroIfNull"))
            .ExcludeNoDataColumn = GetXmlNodeBooleanValue(oNode.SelectSingleNode("ExcludeNoDataColumn"))
            .HeaderSQL = oNode.SelectSingleNode("HeaderSQL").InnerText
            ' The mode fields are set directly, passing their current default to
            ' GetXmlNodeEnumValue together with the node.
            .m_HeaderPassDataInforBy = CType(GetXmlNodeEnumValue(.m_HeaderPassDataInforBy, oNode.SelectSingleNode("HeaderPassDataInforBy")), ICrossTabTableHeader.PassDataInfor)
            ' Collapses "= ?" to "=?", so placeholders are stored in one spelling whichever way
            ' they were written.
            .DataSQL = oNode.SelectSingleNode("DataSQL").InnerText.Replace("= ?", "=?")
            .m_DataPassDataInforBy = CType(GetXmlNodeEnumValue(.m_DataPassDataInforBy, oNode.SelectSingleNode("DataPassDataInforBy")), ICrossTabTableHeader.PassDataInfor)
            .HeaderGroupColumnIndex = GetXmlNodeInt32Value(oNode.SelectSingleNode("HeaderGroupColumnIndex"))
            .HeaderGroupColumnTitleIndex = GetXmlNodeInt32Value(oNode.SelectSingleNode("HeaderGroupColumnTitleIndex"))
            .HeaderLookupColumnIndex = GetXmlNodeInt32Value(oNode.SelectSingleNode("HeaderLookupColumnIndex"))
            .HeaderLookUpColumnTitleIndex = GetXmlNodeInt32Value(oNode.SelectSingleNode("HeaderLookUpColumnTitleIndex"))
            .DataLookupColumnIndex = GetXmlNodeInt32Value(oNode.SelectSingleNode("DataLookupColumnIndex"))
            .DataGroupColumnIndex = GetXmlNodeInt32Value(oNode.SelectSingleNode("DataGroupColumnIndex"))
            .DataColumnTotal = GetXmlNodeInt32Value(oNode.SelectSingleNode("DataColumnTotal"))
            .RowIdColumnIndex = GetXmlNodeInt32Value(oNode.SelectSingleNode("RowIdColumnIndex"))
            .RowColumnLength = GetXmlNodeInt32Value(oNode.SelectSingleNode("RowColumnLength"))
            .DataValueStartIndex = GetXmlNodeInt32Value(oNode.SelectSingleNode("DataValueStartIndex"))
            .RowTotalGroupTitle = oNode.SelectSingleNode("RowTotalGroupTitle").InnerText
            .TotalString = oNode.SelectSingleNode("TotalString").InnerText
            .AverageString = oNode.SelectSingleNode("AverageString").InnerText
            .RowAmount = GetXmlNodeInt32Value(oNode.SelectSingleNode("RowAmount"))
            .HasConditionColumn = GetXmlNodeBooleanValue(oNode.SelectSingleNode("HasConditionColumn"))

            Dim SqlParameterNode As Xml.XmlElement = oNode.SelectSingleNode("DataSqlParameters")
            ' Parameters are added back through AddDataSqlParameter, so their keys restart at 0 in
            ' document order.
            For i As Integer = 0 To SqlParameterNode.ChildNodes.Count - 1
                Dim oSQLParameter As SqlParameter
                oSQLParameter = SqlParameter.DeSerialize(SqlParameterNode.ChildNodes(i))
                .AddDataSqlParameter(oSQLParameter.Name, oSQLParameter.Type, oSQLParameter.Value)
            Next


            Dim ColumnNode As Xml.XmlElement = oNode.SelectSingleNode("Columns")
            Dim oColumn As TblColumn = Nothing
            ' Each child becomes a new TblColumn that reads its own settings and is registered as
            ' a template in document order.
            For i As Integer = 0 To ColumnNode.ChildNodes.Count - 1
                oColumn = New TblColumn
                oColumn.DeSerialize(ColumnNode.ChildNodes(i))
                .AddColumns(oColumn)
            Next

        End With
        Return oInstance
    End Function

    ''' <summary>
    ''' Writes the generated columns and groups to XML for SetCrossTabParentHeaderXML. Calling it
    ''' runs the header step first if that has not happened yet.
    ''' </summary>
    Public Function GetCrossTabParentHeaderXML() As System.Xml.XmlDocument
        Dim xmlDocument As New System.Xml.XmlDocument
        Dim rootNode As System.Xml.XmlElement
        Dim dataNode As System.Xml.XmlElement
        Dim Column As Object
        Dim ColumnGroup As Object
        Dim i As Integer
        Dim vColumns As Hashtable = GetColumns()
        xmlDocument.LoadXml("<root/>")
        rootNode = xmlDocument.DocumentElement
        ' Saves the block count so a restored instance can size sub-table loads and averages.
        dataNode = AddANode(xmlDocument, rootNode, "ColumnCount", m_iColumnCount)
        dataNode = AddANode(xmlDocument, rootNode, "Columns")
        ' Keys removed by RemoveColumnWithNoData_RemoveColumn leave gaps, and ContainsKey skips
        ' them.
        For i = 0 To m_iColumnAmount - 1
            If vColumns.ContainsKey(i) Then
                Column = vColumns.Item(i)
                dataNode.InnerXml += Column.Serialize.OuterXml
            End If
        Next

        ' Groups exist only if AddColumnGroup was ever called; otherwise the node is left out.
        If Not m_oColumnGroups Is Nothing Then
            dataNode = AddANode(xmlDocument, rootNode, "ColumnGroups")
            For i = 0 To m_oColumnGroups.Count - 1
                ColumnGroup = m_oColumnGroups.Item(i)
                dataNode.InnerXml = dataNode.InnerXml + ColumnGroup.Serialize.OuterXml
            Next
        End If

        Return xmlDocument
    End Function

    ''' <summary>
    ''' Restores state written by GetCrossTabParentHeaderXML. oColumnObj and oColumnGroupObj supply
    ''' the late-bound DeSerialize methods. Because m_oConvertedColumns is set afterwards, later
    ''' reads of Columns skip the header query.
    ''' </summary>
    Public Sub SetCrossTabParentHeaderXML(ByRef RNode As Xml.XmlElement, ByRef oColumnObj As Object, ByRef oColumnGroupObj As Object)
        Dim Column, ColumnGroup As Object
        m_iColumnCount = GetXmlNodeInt32Value(RNode.SelectSingleNode("ColumnCount"))

        Dim cNode As System.Xml.XmlNodeList
        Dim i As Integer
        If Not RNode.SelectSingleNode("Columns") Is Nothing Then
            ' Restored columns are keyed again from 0, so gaps left by removed columns close up.
            m_oConvertedColumns = New Hashtable
            cNode = RNode.SelectSingleNode("Columns").SelectNodes("column")
            For i = 0 To cNode.Count - 1
                Column = oColumnObj.DeSerialize(cNode.Item(i))
                m_oConvertedColumns.Add(i, Column)
                If Not Column.HoverParam Is Nothing Then
                    ' A hover field number above 0 is rebuilt from position. With
                    ' DataValueStartIndex 3, the column at position 2 gets field 3 + 2 - 1 = 4.
                    ' DataValueStartIndex must therefore be set before this call.
                    If Column.HoverParam.FieldNumber > 0 Then
                        Column.HoverParam.FieldNumber = m_iDataValueStartIndex + i - 1
                    End If
                End If
            Next
            m_iColumnAmount = m_oConvertedColumns.Count
        End If
        If Not RNode.SelectSingleNode("ColumnGroups") Is Nothing Then
            m_oColumnGroups = New Hashtable
            cNode = RNode.SelectSingleNode("ColumnGroups").SelectNodes("ColumnGroup")
            For i = 0 To cNode.Count - 1
                ColumnGroup = oColumnGroupObj.DeSerialize(cNode.Item(i))
                m_oColumnGroups.Add(i, ColumnGroup)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the cached columns, or builds them once from the header source chosen by
    ''' m_HeaderPassDataInforBy and records the total in m_iColumnAmount.
    ''' </summary>
    Private Function GetColumns() As Hashtable
        'This is replacing the m_oConvertedColumn setup when the crosstab is saved in the column choooser.
        If Not m_oConvertedColumns Is Nothing Then
            Return m_oConvertedColumns
        End If

        Select Case m_HeaderPassDataInforBy
            Case ICrossTabTableHeader.PassDataInfor.BySQL
                GetColumnsFromDataReader()
            Case ICrossTabTableHeader.PassDataInfor.ByDataSet
                GetColumnsFromDataset()
            Case Else
                Throw New ArgumentException("The value of HeaderPassDataInforBy property is not correct.")
        End Select
        m_iColumnAmount = m_oConvertedColumns.Count
        Return m_oConvertedColumns

    End Function

    ''' <summary>
    ''' Reads the header query and, for every header record, clones each template into a generated
    ''' column with shifted SQL indexes, an Id and a title. Row-total columns are added after all
    ''' records.
    ''' </summary>
    Private Sub GetColumnsFromDataReader()
        ' The provider name comes from the Provider application setting, and the connection uses
        ' m_sConnectionString.
        Dim oProviderFactory As New CommonServices.DataAccess.CPProviderFactory(ConfigurationManager.AppSettings("Provider"))
        Dim oConnection As IDbConnection = Nothing
        Dim oDbCommand As IDbCommand = Nothing
        Dim oDataReader As IDataReader = Nothing
        Dim iConvertedIndex As Integer
        Dim iSqlIndex As Integer
        Dim oCurrentObject As Object
        Dim oRow As Object()
        Dim i As Integer

        ReDim oRow(0)

        Try
            oConnection = oProviderFactory.CreateConnection(m_sConnectionString)
            oConnection.Open()

            'Get data
            oDbCommand = oProviderFactory.CreateCommand(m_sHeaderSql, oConnection)
            Dim oParameter As SqlParameter
            ' The counter rather than the table is checked first, because the table stays Nothing
            ' until a header parameter is added.
            If m_iHeaderSqlParameter > 0 Then
                For i = 0 To m_oHeaderSqlParameter.Count - 1
                    oParameter = m_oHeaderSqlParameter.Item(i)
                    oProviderFactory.AddParameter(oDbCommand, oParameter.Name, oParameter.Type, oParameter.Value)
                Next
            End If

            ' CloseConnection makes closing the reader also close the connection.
            oDataReader = oDbCommand.ExecuteReader(CommandBehavior.CloseConnection)

            ' The header record number is the block number passed to the SQL index remapping as
            ' Point.
            iSqlIndex = 0
            m_oConvertedColumns = New Hashtable

            While oDataReader.Read
                ' First case: a header grouping field, or no grouping field and a single value
                ' column. Each template becomes one column titled from the record. The second case
                ' needs more than one value column, and then each record becomes a column group.
                If (m_iHeaderGroupColumnIndex < 0 And m_iDataColumnTotal.Equals(1)) Or m_iHeaderGroupColumnIndex >= 0 Then
                    For i = 0 To m_oColumns.Count - 1
                        oRow(0) = m_oColumns.Item(i)
                        ' Passes the template to its own type's constructor, so each generated
                        ' column starts as a copy of its template.
                        oCurrentObject = Activator.CreateInstance(m_oColumns.Item(i).GetType, oRow)

                        ' Plug-in columns carry a comma list of indexes; other columns carry one
                        ' SqlIndex, and only those get a CrossTabIndex and cloned style and hover
                        ' settings.
                        If oCurrentObject.PlugInColumn Then
                            SetExternalColumnSqlIndexes(iSqlIndex, oCurrentObject)
                        Else
                            SetInternalColumnSqlIndexes(iSqlIndex, oCurrentObject)
                            oCurrentObject.CrossTabIndex = iSqlIndex
                            ' Runs after the remap because CloneColumn copies the new SqlIndex
                            ' into the hover field number.
                            CloneColumn(oCurrentObject, oRow(0))
                        End If

                        ' With no grouping field the Id is the lookup value. Otherwise it is the
                        ' group value followed by the lookup value, matching the keys the data
                        ' pass builds.
                        If m_iHeaderGroupColumnIndex.Equals(-1) Then
                            oCurrentObject.Id = oDataReader.GetValue(m_iHeaderLookupColumnIndex).ToString()
                            oCurrentObject.Title = oDataReader.GetValue(m_iHeaderLookUpColumnTitleIndex).ToString()
                        Else
                            oCurrentObject.Id = oDataReader.GetValue(m_iHeaderGroupColumnIndex).ToString() & oDataReader.GetValue(m_iHeaderLookupColumnIndex).ToString()

                            'The group title is shown only once when a group template is used.
                            If m_oColumnGroupTemplate Is Nothing Then
                                ' With no group template, the group title is repeated inside every
                                ' column title, because no separate group header will be shown.
                                oCurrentObject.Title = oDataReader.GetValue(m_iHeaderGroupColumnTitleIndex).ToString() & oDataReader.GetValue(m_iHeaderLookUpColumnTitleIndex).ToString()
                            Else
                                oCurrentObject.Title = oDataReader.GetValue(m_iHeaderLookUpColumnTitleIndex).ToString()
                                ' Counts this column into its group, creating the group the first
                                ' time the group value appears.
                                AddColumnGroup(oDataReader.GetValue(m_iHeaderGroupColumnIndex).ToString(), oDataReader.GetValue(m_iHeaderGroupColumnTitleIndex).ToString())
                            End If
                        End If
                        ' The template position is appended to the Id. For example, Id "17" and
                        ' template 1 give "171", the same name the data pass builds for lookup 17
                        ' and value index 1.
                        oCurrentObject.CrossTabColumnId = oCurrentObject.Id + i.ToString(NumberFormatInfo.InvariantInfo)

                        m_oConvertedColumns.Add(iConvertedIndex, oCurrentObject)
                        iConvertedIndex += 1
                    Next
                ElseIf m_iHeaderGroupColumnIndex < 0 And m_iDataColumnTotal > 1 Then
                    ' Each header record becomes a group whose columns keep their template titles.
                    ' All templates of one record share the lookup value as Id.
                    For i = 0 To m_oColumns.Count - 1
                        oRow(0) = m_oColumns.Item(i)
                        oCurrentObject = Activator.CreateInstance(m_oColumns.Item(i).GetType, oRow)
                        If oCurrentObject.PlugInColumn Then
                            SetExternalColumnSqlIndexes(iSqlIndex, oCurrentObject)
                        Else
                            SetInternalColumnSqlIndexes(iSqlIndex, oCurrentObject)
                            oCurrentObject.CrossTabIndex = iSqlIndex
                            CloneColumn(oCurrentObject, oRow(0))
                        End If

                        oCurrentObject.Id = oDataReader.GetValue(m_iHeaderLookupColumnIndex).ToString()
                        oCurrentObject.CrossTabColumnId = oCurrentObject.Id + i.ToString(NumberFormatInfo.InvariantInfo)

                        m_oConvertedColumns.Add(iConvertedIndex, oCurrentObject)
                        iConvertedIndex += 1
                        ' Uses the column Id as the group key, so the group gains one column per
                        ' template and is titled with the lookup title.
                        AddColumnGroup(oCurrentObject.Id, oDataReader.GetValue(m_iHeaderLookUpColumnTitleIndex).ToString())
                    Next
                Else
                    ' Reached only with no grouping field and DataColumnTotal below 1.
                    Throw New ArgumentException("Please check the value of HeaderGroupColumnIndex and DataColumnTotal properties.")
                End If
                iSqlIndex += 1
            End While
            ' Recorded before the totals are appended, so the layout builders walk data columns
            ' only.
            m_iBaseDataColumnCount = m_oConvertedColumns.Count

            CreateRowTotalColumns(iConvertedIndex)
        Catch ex As Exception
            ' Failures come out as a plain Exception that carries only the original message.
            Throw New Exception(ex.Message)
        Finally
            ' Runs whether or not the header read succeeded; closing the reader also closes the
            ' connection because of CloseConnection.
            If Not oDataReader Is Nothing Then
                oDataReader.Close()
            End If
            If Not oDbCommand Is Nothing Then
                oDbCommand.Dispose()
            End If
            If Not oConnection Is Nothing Then
                oConnection.Close()
            End If
            oDbCommand = Nothing
            oConnection = Nothing
            oDataReader = Nothing
            oProviderFactory = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Appends one total column for each template whose row-level calculation is not None, or two
    ''' for Both (sum, then average). SQL indexes continue from m_iLastSqlIndex. For example, with
    ''' last index 10, template 0 set to Sum and template 1 set to Both, the new columns get 11, 12
    ''' and 13. Keys continue from iNextId.
    ''' </summary>
    Public Sub CreateRowTotalColumns(ByVal iNextId As Integer)
        Dim i As Integer
        Dim iCounter As Integer = 1
        For i = 0 To m_oColumns.Count - 1
            If Not m_oColumns.Item(i).RowLevelTotalCalculation = ICrossTabTableHeader.RowLevelTotalCalculationType.None Then
                If m_oColumns.Item(i).RowLevelTotalCalculation = ICrossTabTableHeader.RowLevelTotalCalculationType.Both Then
                    ' The sum uses RowTotalSummaryType and the suffix "t"; the average uses
                    ' RowTotal2SummaryType and the suffix "a".
                    m_oConvertedColumns.Add(iNextId, CreateRowTotalColumn(m_oColumns.Item(i), ICrossTabTableHeader.RowLevelTotalCalculationType.Sum, m_iLastSqlIndex + iCounter, m_oColumns.Item(i).RowTotalSummaryType, i, "t"))
                    iNextId += 1
                    iCounter += 1
                    m_oConvertedColumns.Add(iNextId, CreateRowTotalColumn(m_oColumns.Item(i), ICrossTabTableHeader.RowLevelTotalCalculationType.Average, m_iLastSqlIndex + iCounter, m_oColumns.Item(i).RowTotal2SummaryType, i, "a"))
                Else
                    m_oConvertedColumns.Add(iNextId, CreateRowTotalColumn(m_oColumns.Item(i), m_oColumns.Item(i).RowLevelTotalCalculation, m_iLastSqlIndex + iCounter, m_oColumns.Item(i).RowTotalSummaryType, i, ""))
                End If
                iNextId += 1
                iCounter += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies the template into a decimal column with 2 decimal places that reads SQL index index.
    ''' Its CrossTabColumnId is "TotalColumn", then the template position, then the suffix, matching
    ''' the names SetDatasetStructure_AddRowTotal gives the table columns.
    ''' </summary>
    Private Function CreateRowTotalColumn(ByRef oColumnTemplate As Object, ByVal RowTotalType As ICrossTabTableHeader.RowLevelTotalCalculationType, ByVal index As Integer, ByVal oSummaryLineType As Object, ByVal iSubTitleIndex As Integer, ByVal sSubTitle As String) As Object
        Dim aTemplate(0) As Object
        Dim oColumn As Object
        aTemplate(0) = oColumnTemplate

        oColumn = Activator.CreateInstance(oColumnTemplate.GetType, aTemplate)

        ' Only Sum and Average add a suffix, so any other value keeps the template title
        ' unchanged.
        Select Case RowTotalType
            Case ICrossTabTableHeader.RowLevelTotalCalculationType.Sum
                oColumn.Title = oColumnTemplate.Title + m_sTotalString
            Case ICrossTabTableHeader.RowLevelTotalCalculationType.Average
                oColumn.Title = oColumnTemplate.Title + m_sAverageString
        End Select

        If oColumn.PlugInColumn Then
            With oColumn
                .SqlIndexes = index.ToString(NumberFormatInfo.InvariantInfo)
                .ColumnType = IPlugInColumn.ColumnDataType.ColumnTypeDecimal
            End With
        Else
            With oColumn
                .SqlIndex = index
                .ColumnType = IPlugInColumn.ColumnDataType.ColumnTypeDecimal
                ' Ordinary total columns lose their link and hover settings; plug-in total columns
                ' only get a single index string.
                .SetNonLink()
                .CleanUpHoverParam()
            End With
        End If
        oColumn.NumDigitsAfterDecimal = 2
        ' Id uses the SQL index, while CrossTabColumnId uses the template position. Only
        ' CrossTabColumnId matches a table column name.
        oColumn.Id = "TotalColumn" & index.ToString(NumberFormatInfo.InvariantInfo)
        oColumn.SummaryLineType = oSummaryLineType

        oColumn.CrossTabColumnId = "TotalColumn" & iSubTitleIndex.ToString(NumberFormatInfo.InvariantInfo) & sSubTitle

        ' In the per-record group layout, all total columns share one trailing group titled
        ' m_sRowTotalGroupTitle.
        If m_iHeaderGroupColumnIndex < 0 And m_iDataColumnTotal > 1 Then
            AddColumnGroup("TotalColumn", m_sRowTotalGroupTitle)
        End If

        Return oColumn
    End Function

    ''' <summary>
    ''' Same column generation as GetColumnsFromDataReader, but reads the rows of table 0 in
    ''' m_oHeaderDatasetInfor. The row index is the block number, and keys are row * templates +
    ''' template.
    ''' </summary>
    Private Sub GetColumnsFromDataset()
        Dim i, j As Integer
        Dim oCurrentObject As Object
        Dim oRow(0) As Object
        Dim oDt As DataTable = m_oHeaderDatasetInfor.Tables(0)
        Dim oDr As DataRow

        For i = 0 To oDt.Rows.Count - 1
            ' The table is created only once the first row is read.
            If i = 0 Then
                m_oConvertedColumns = New Hashtable
            End If
            oDr = oDt.Rows(i)
            If (m_iHeaderGroupColumnIndex < 0 And m_iDataColumnTotal.Equals(1)) Or m_iHeaderGroupColumnIndex >= 0 Then
                For j = 0 To m_oColumns.Count - 1
                    oRow(0) = m_oColumns.Item(j)
                    oCurrentObject = Activator.CreateInstance(m_oColumns.Item(j).GetType, oRow)

                    If oCurrentObject.PlugInColumn Then
                        SetExternalColumnSqlIndexes(i, oCurrentObject)
                    Else
                        SetInternalColumnSqlIndexes(i, oCurrentObject)
                        oCurrentObject.CrossTabIndex = i
                        CloneColumn(oCurrentObject, oRow(0))
                    End If

                    If m_iHeaderGroupColumnIndex.Equals(-1) Then
                        oCurrentObject.Id = oDr.Item(m_iHeaderLookupColumnIndex).ToString
                        oCurrentObject.Title = oDr.Item(m_iHeaderLookUpColumnTitleIndex).ToString
                    Else
                        oCurrentObject.Id = oDr.Item(m_iHeaderGroupColumnIndex).ToString() & oDr.Item(m_iHeaderLookupColumnIndex).ToString()

                        'The group title is shown only once when a group template is used.
                        If m_oColumnGroupTemplate Is Nothing Then
                            oCurrentObject.Title = oDr.Item(m_iHeaderGroupColumnTitleIndex).ToString() & oDr.Item(m_iHeaderLookUpColumnTitleIndex).ToString()
                        Else
                            oCurrentObject.Title = oDr.Item(m_iHeaderLookUpColumnTitleIndex).ToString()
                            AddColumnGroup(oDr.Item(m_iHeaderGroupColumnIndex).ToString(), oDr.Item(m_iHeaderGroupColumnTitleIndex).ToString())
                        End If
                    End If
                    oCurrentObject.CrossTabColumnId = oCurrentObject.Id + j.ToString(NumberFormatInfo.InvariantInfo)

                    ' Key example: with 3 templates, row 2 and template 1 use key 7.
                    m_oConvertedColumns.Add((i * m_oColumns.Count) + j, oCurrentObject)
                Next
            ElseIf m_iHeaderGroupColumnIndex < 0 And m_iDataColumnTotal > 1 Then
                For j = 0 To m_oColumns.Count - 1
                    oRow(0) = m_oColumns.Item(j)
                    oCurrentObject = Activator.CreateInstance(m_oColumns.Item(j).GetType, oRow)

                    If oCurrentObject.PlugInColumn Then
                        SetExternalColumnSqlIndexes(i, oCurrentObject)
                    Else
                        SetInternalColumnSqlIndexes(i, oCurrentObject)
                        oCurrentObject.CrossTabIndex = i
                        CloneColumn(oCurrentObject, oRow(0))
                    End If

                    oCurrentObject.Id = oDr.Item(m_iHeaderLookupColumnIndex).ToString()
                    oCurrentObject.CrossTabColumnId = oCurrentObject.Id + j.ToString(NumberFormatInfo.InvariantInfo)
                    m_oConvertedColumns.Add((i * m_oColumns.Count) + j, oCurrentObject)
                    AddColumnGroup(oCurrentObject.Id, oDr.Item(m_iHeaderLookUpColumnTitleIndex).ToString)
                Next
            Else
                Throw New ArgumentException("Please check the value of HeaderGroupColumnIndex and DataColumnTotal properties.")
            End If
        Next
        m_iBaseDataColumnCount = m_oConvertedColumns.Count

        ' After the loop i equals the row count, so rows * templates is the first key after the
        ' last generated column.
        Dim iNextId As Integer = i * m_oColumns.Count
        CreateRowTotalColumns(iNextId)
    End Sub

    ''' <summary>
    ''' Copies style settings from template sColumn onto generated column dColumn. The hover
    ''' settings go into a new object of the same type, so later changes to the generated column's
    ''' hover field number leave the template alone.
    ''' </summary>
    Private Sub CloneColumn(ByRef dColumn As Object, ByRef sColumn As Object)
        dColumn.StyleColumnIndex = sColumn.StyleColumnIndex
        If Not sColumn.StyleItem Is Nothing Then
            dColumn.StyleItem = sColumn.StyleItem
        End If
        If Not sColumn.HoverParam Is Nothing Then
            Dim oHoverParam As Object = Activator.CreateInstance(sColumn.HoverParam.GetType)

            oHoverParam.DataType = sColumn.HoverParam.DataType
            oHoverParam.DisplayType = sColumn.HoverParam.DisplayType
            oHoverParam.HoverDateFormat = sColumn.HoverParam.HoverDateFormat
            oHoverParam.HoverString = sColumn.HoverParam.HoverString
            oHoverParam.HoverStringType = sColumn.HoverParam.HoverStringType
            oHoverParam.NumDigitsAfterDecimal = sColumn.HoverParam.NumDigitsAfterDecimal
            ' Generated hover settings always follow the column's own format.
            oHoverParam.UseColumnFormat = True
            dColumn.HoverParam = oHoverParam
            ' Points the hover field at the column's remapped SqlIndex unless the field number is
            ' below 0.
            If dColumn.HoverParam.FieldNumber > -1 Then
                dColumn.HoverParam.FieldNumber = dColumn.SqlIndex
            End If
        End If
    End Sub

    ''' <summary>
    ''' Chooses the data source by m_DataPassDataInforBy and returns Nothing for any other value.
    ''' </summary>
    Private Function ConvertToDataSet() As DataSet
        Select Case m_DataPassDataInforBy
            Case ICrossTabTableHeader.PassDataInfor.BySQL
                Return ConvertToDataSet_ByDatareader()
            Case ICrossTabTableHeader.PassDataInfor.ByDataSet
                Return ConvertToDataSet_ByDataset()
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Runs the data query and pivots its records into table 0, one row per row id, with an
    ''' optional Int32 condition table 1. It then removes empty columns and fills the row totals.
    ''' </summary>
    Private Function ConvertToDataSet_ByDatareader() As DataSet
        Dim oDataset As New DataSet
        Dim DBAccess As CommonServices.DataAccess.DBAccess = Nothing
        Dim colParameters As New ArrayList
        Dim dr As IDataReader = Nothing
        Dim aRowTemplate(0) As Object
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim oDt As DataTable
        Dim oDr As DataRow
        Dim oConditionDr As DataRow = Nothing
        Dim sPk As String = String.Empty
        Dim sKey As String = String.Empty
        Dim oSqlParameter As SqlParameter
        Dim iRowId As Integer = 0
        Dim oSelectedDataItemHT As New Hashtable
        Dim oSelectedDataItemKey As Object
        Dim oDataItemIndex As New ArrayList

        Try
            ' Data access here is fixed to SqlClient, while the header query uses the configured
            ' provider.
            DBAccess = New CommonServices.DataAccess.DBAccess(m_sConnectionString, "SqlClient") 'dbtype = SqlClient

            ' add parameters
            If m_iDataSqlParameter > 0 Then
                ' Data parameters become CPDBParameter objects in key order.
                For i = 0 To m_oDataSqlParameter.Count - 1
                    oSqlParameter = m_oDataSqlParameter.Item(i)
                    colParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter(oSqlParameter.Name, oSqlParameter.Type, oSqlParameter.Value))
                Next

            End If

            ' Pass in 'TEXT' command type along with a CloseConnection command behavior
            ' The latter ensures that when the DataReader is closed,
            ' so too is the database connection

            m_EQ_TimeStamp = Now()
            dr = DBAccess.ExecuteReader(m_sDataSql, colParameters, CommandType.Text, CommandBehavior.CloseConnection, 0)
            m_GH_TimeStamp = Now()

            If m_bHasConditionColumn Then
                ' The table object's Columns are read through late binding and must be a
                ' Hashtable.
                oSelectedDataItemHT = CType(m_oTableObj.Columns, Hashtable)

                For i = 0 To m_oColumns.Count - 1
                    ' Style index of each template in position order. Value index j later reads
                    ' the style field of template j.
                    oDataItemIndex.Add(m_oColumns.Item(i).StyleColumnIndex)
                Next

            End If
            ' Building the layout reads Columns, so the header step runs here if it has not
            ' already run.
            SetDatasetStructure(dr, oDataset)

            oDt = oDataset.Tables(0)
            Dim iSchemaColumnCount As Integer = dr.GetSchemaTable().Columns.Count
            ' A new output row starts only when the row id changes, so records must arrive grouped
            ' by row id. Values are copied only from the first record of each run, and later
            ' records with the same row id are skipped.
            While dr.Read()

                If Not sPk.Equals(dr.GetValue(m_iRowIdColumnIndex).ToString) Then
                    iRowId += 1
                    ' iRowId counts distinct row ids. With RowAmount 50, the 51st id stops the
                    ' read.
                    If m_iRowAmount > 0 Then
                        If iRowId > m_iRowAmount Then
                            Exit While
                        End If
                    End If
                    oDr = oDt.NewRow
                    ' The key is the name of value column 0 for this record's lookup (and group)
                    ' value. It decides whether the new row is added to the table at all.
                    If m_iDataGroupColumnIndex.Equals(-1) Then
                        sKey = dr.GetValue(m_iDataLookupColumnIndex).ToString & "0"
                    Else
                        sKey = dr.GetValue(m_iDataGroupColumnIndex).ToString & dr.GetValue(m_iDataLookupColumnIndex).ToString & "0"
                    End If

                    If m_oColumnHasData.ContainsKey(sKey) Then ' Ignore the construction of the new row here if it is empty.
                        'Pls make sure Row added has no other Datarow added after it, since when add child datarow, the parent row can not be edited.
                        oDt.Rows.Add(oDr)
                    End If
                    ' Zeroes everything after the copied row fields, including the total columns.
                    If m_bUseZeroIfNull Then
                        SetZeroForADataRow(oDr, oDt.Columns.Count)
                    End If
                    sPk = dr.GetValue(m_iRowIdColumnIndex).ToString
                    ' The leading fields are copied by field name, which matches the names
                    ' SetDatasetStructure took from the same reader.
                    For i = 0 To m_iRowColumnLength - 1
                        oDr.Item(dr.GetName(i)) = dr.GetValue(i)
                    Next
                    'Create the new DataRow for Condition Table
                    If (m_bHasConditionColumn) Then
                        ' One condition row per output row, starting at -1 in every cell.
                        oConditionDr = CreateNewConditonRow(oDataset)
                        For k = 0 To oSelectedDataItemHT.Count - 1
                            ' The table object's columns are looked up by Short keys 0 to Count-1.
                            ' Only entries with a positive style index write a value, at their
                            ' CrossTabSqlIndex column.
                            oSelectedDataItemKey = oSelectedDataItemHT.Item(CShort(k))
                            If oSelectedDataItemKey.StyleColumnIndex > 0 Then
                                oConditionDr.Item(oSelectedDataItemKey.CrossTabSqlIndex) = dr.GetInt32(CType(oSelectedDataItemKey.StyleColumnIndex, Integer))
                            End If
                        Next

                    End If

                    For j = 0 To m_iDataColumnTotal - 1
                        If m_iDataGroupColumnIndex.Equals(-1) Then
                            ' A lookup value that the header did not produce has no key here, so
                            ' its values are ignored.
                            sKey = dr.GetValue(m_iDataLookupColumnIndex).ToString & j.ToString
                            If m_oColumnHasData.ContainsKey(sKey) Then
                                ' A null value never marks the column as having data. With
                                ' UseZeroIfNull it is written as 0, which matches the preset.
                                If dr.IsDBNull(m_iDataValueStartIndex + j) Then
                                    If m_bUseZeroIfNull Then
                                        oDr.Item(sKey) = 0
                                    End If
                                Else
                                    m_oColumnHasData.Item(sKey) = True
                                    oDr.Item(sKey) = dr.GetValue(m_iDataValueStartIndex + j)
                                    If (m_bHasConditionColumn) Then
                                        ' A style field is read only when template j has a
                                        ' positive style index.
                                        If oDataItemIndex.Item(j) > 0 Then
                                            oConditionDr.Item(sKey) = dr.GetInt32(CType(oDataItemIndex.Item(j), Integer)) 'Style Col Index 
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            ' With a data grouping field the key is group, lookup and value index
                            ' joined together, matching the Ids from a header grouping field.
                            sKey = dr.GetValue(m_iDataGroupColumnIndex).ToString & dr.GetValue(m_iDataLookupColumnIndex).ToString & j.ToString
                            If m_oColumnHasData.ContainsKey(sKey) Then
                                If m_bUseZeroIfNull AndAlso dr.IsDBNull(m_iDataValueStartIndex + j) Then
                                    oDr.Item(sKey) = 0
                                Else
                                    ' The value is copied even when it is null. Only a non-null
                                    ' value marks the column as having data.
                                    If Not dr.IsDBNull(m_iDataValueStartIndex + j) Then m_oColumnHasData.Item(sKey) = True
                                    oDr.Item(sKey) = dr.GetValue(m_iDataValueStartIndex + j)

                                    If (m_bHasConditionColumn) Then
                                        If oDataItemIndex.Item(j) > 0 Then
                                            oConditionDr.Item(sKey) = dr.GetInt32(CType(oDataItemIndex.Item(j), Integer)) 'Style Col Index 
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next

                End If
            End While

            Dim iDataColumnAmount As Integer = 0
            ' A sub-table load takes the restored block count and rebuilds m_iLastSqlIndex from
            ' it.
            If m_bLoadingSubTable Then
                iDataColumnAmount = m_iColumnCount
                m_iLastSqlIndex = iDataColumnAmount * m_oColumns.Count + m_iRowColumnLength - 1
            Else
                ' The block count is derived from the last data index. For example,
                ' RowColumnLength 2, 2 templates and last index 7 give (7 + 1 - 2) / 2 = 3. The
                ' division yields a Double that is rounded when stored.
                iDataColumnAmount = (m_iLastSqlIndex + 1 - m_iRowColumnLength) / m_oColumns.Count
                m_iColumnCount = iDataColumnAmount
            End If
            ' Empty columns are removed first, so the totals scan only the blocks that remain.
            RemoveColumnWithNoData(oDataset)
            CalculateRowTotal(oDataset)

        Catch e As Exception
            ' The rethrown exception keeps the message and the inner exception of the original.
            Throw New Exception(e.Message, e.InnerException)
        Finally
            'close the DataReader
            If Not (dr Is Nothing) Then
                ' Closing the reader also closes the connection because of CloseConnection, and
                ' ReleaseObjects frees the rest.
                dr.Close()
                dr.Dispose()
                dr = Nothing
            End If
            'close the database connection
            If Not DBAccess Is Nothing Then
                DBAccess.ReleaseObjects()
                DBAccess = Nothing
            End If
            colParameters = Nothing
        End Try
        Return oDataset
    End Function

    ''' <summary>
    ''' Pivots the rows of table 0 in m_oDataSetInfor the same way, without a row limit, a condition
    ''' table or data tracking. m_oColumnNameList is not filled on this path.
    ''' </summary>
    Private Function ConvertToDataSet_ByDataset() As DataSet
        Dim oDataset As New DataSet
        Dim aRowTemplate(0) As Object
        Dim i, j, k As Integer
        Dim oDt As DataTable = Nothing
        Dim oDr As DataRow = Nothing
        Dim sPk As String = String.Empty
        Dim oRows As DataRowCollection = m_oDataSetInfor.Tables(0).Rows
        Dim oColumns As DataColumnCollection = m_oDataSetInfor.Tables(0).Columns
        Dim oCurrentRow As DataRow
        Dim sTargetColumn As String = String.Empty

        SetDatasetStructure(m_oDataSetInfor, oDataset)
        oDt = oDataset.Tables(0)

        For j = 0 To oRows.Count - 1
            oCurrentRow = oRows.Item(j)
            ' As with the reader, only the first row of each row-id run is copied, and every new
            ' row is added to the table.
            If Not sPk.Equals(oCurrentRow.Item(m_iRowIdColumnIndex).ToString) Then
                oDr = oDt.NewRow
                oDt.Rows.Add(oDr)
                If m_bUseZeroIfNull Then
                    SetZeroForADataRow(oDr, oDt.Columns.Count)
                End If
                sPk = oCurrentRow.Item(m_iRowIdColumnIndex).ToString
                For i = 0 To m_iRowColumnLength - 1
                    oDr.Item(oColumns.Item(i).ColumnName) = oCurrentRow.Item(i)
                Next

                For k = 0 To m_iDataColumnTotal - 1
                    If m_iDataGroupColumnIndex.Equals(-1) Then
                        sTargetColumn = oCurrentRow.Item(m_iDataLookupColumnIndex).ToString & k.ToString
                        ' The target column must exist; DataRow.Item throws ArgumentException for
                        ' a lookup value that the header did not produce.
                        oDr.Item(sTargetColumn) = oCurrentRow.Item(m_iDataValueStartIndex + k)
                    Else
                        sTargetColumn = oCurrentRow.Item(m_iDataGroupColumnIndex).ToString & oCurrentRow.Item(m_iDataLookupColumnIndex).ToString & k.ToString()
                        oDr.Item(sTargetColumn) = oCurrentRow.Item(m_iDataValueStartIndex + k)
                    End If
                Next
            End If
        Next

        RemoveColumnWithNoData(oDataset)
        CalculateRowTotal(oDataset)
        Return oDataset
    End Function

    ''' <summary>
    ''' Adds a condition row with -1 in every cell. Cells that never receive a style value keep -1.
    ''' </summary>
    Private Function CreateNewConditonRow(ByRef oDs As DataSet) As DataRow
        Dim oDt As DataTable = oDs.Tables(1)
        Dim oConditionDr As DataRow = oDt.NewRow

        For jj As Integer = 0 To oDt.Columns.Count - 1
            oConditionDr.Item(jj) = -1
        Next

        oDt.Rows.Add(oConditionDr)

        Return oConditionDr
    End Function

    ''' <summary>
    ''' When exclusion is on, drops pivot columns that never received a non-null value. In the
    ''' per-record group layout it first settles each group as a whole, so the columns of one group
    ''' are kept or dropped together.
    ''' </summary>
    Private Sub RemoveColumnWithNoData(ByRef oDs As DataSet)
        Dim oDataColumns As DataColumnCollection
        Dim oConditionDataColumn As DataColumnCollection = Nothing
        If m_bExcludeNoDataColumn Then
            If m_bLoadingSubTable Then
                Return
            End If
            oDataColumns = oDs.Tables(0).Columns
            Dim oColumnGroupsWithData As New Hashtable
            If m_bHasConditionColumn Then
                oConditionDataColumn = oDs.Tables(1).Columns
            End If

            'This step group title will not be completed here, all column title checked must be loading into table before building the group title.
            If (m_iHeaderGroupColumnIndex < 0 And m_iDataColumnTotal.Equals(1)) Or m_iHeaderGroupColumnIndex >= 0 Then
                ' Without per-record groups, each column is judged alone.
                RemoveColumnWithNoData_RemoveColumn(oDataColumns, oConditionDataColumn)
            ElseIf m_iHeaderGroupColumnIndex < 0 And m_iDataColumnTotal > 1 Then
                Dim j As Integer = 0
                Dim iStart As Integer = 0
                Dim iEnd As Integer = 0
                ' Group i covers the next Columns entries of m_oColumnNameList, starting where the
                ' previous group ended. With spans 2 and 2 the groups cover positions 0-1 and 2-3.
                For i As Integer = 0 To m_oColumnGroups.Count - 1
                    Dim oColumnGroup As Object
                    oColumnGroup = m_oColumnGroups(i)
                    iStart = iEnd
                    iEnd = iEnd + m_oColumnGroups.Item(i).Columns
                    Dim bHasData As Boolean = False
                    Dim bCheckAll As Boolean = True 'When check all column inside group is false. When only check part of the commun inside the group there is data, this will not changed!!!
                    Dim j1 As Integer
                    For j1 = iStart To iEnd - 1
                        ' Positions beyond the end of the name list are skipped, so a group whose
                        ' whole span lies past it stays checked-all and is kept.
                        If j1 < m_oColumnNameList.Count Then
                            If m_oColumnHasData.ContainsKey(m_oColumnNameList.Item(j1)) Then
                                bCheckAll = False
                                If m_oColumnHasData.Item(m_oColumnNameList.Item(j1)) Then
                                    bHasData = True
                                    Exit For
                                End If
                            End If
                        End If
                    Next

                    ' When any name in the span is tracked, every name in it takes the group's
                    ' result. One column with data keeps all its siblings, and a group with none
                    ' loses all of them.
                    If Not bCheckAll Then
                        For j1 = iStart To iEnd - 1
                            If j1 < m_oColumnNameList.Count Then
                                m_oColumnHasData.Item(m_oColumnNameList.Item(j1)) = bHasData
                            End If
                        Next
                    End If

                    ' Kept groups are keyed again from 0 in their original order.
                    If bCheckAll Or bHasData Then
                        oColumnGroupsWithData.Add(j, oColumnGroup)
                        j += 1
                    End If
                Next

                m_oColumnGroups = oColumnGroupsWithData
                RemoveColumnWithNoData_RemoveColumn(oDataColumns, oConditionDataColumn)
            Else
                Throw New ArgumentException("Please check the value of HeaderGroupColumnIndex and DataColumnTotal properties.")
            End If

        End If
    End Sub

    ''' <summary>
    ''' Removes every listed column whose data flag is False from the data table and, if present,
    ''' from the condition table. It shifts later SQL indexes down, drops the converted column keyed
    ''' by the name's list position, and lowers m_iColumnCount.
    ''' </summary>
    Private Sub RemoveColumnWithNoData_RemoveColumn(ByRef oDataColumns As DataColumnCollection, ByRef oConditionDataColumns As DataColumnCollection)
        Dim i As Integer
        Dim sTargetColumn As String = String.Empty
        Dim oDc As DataColumn
        Dim oConditionDc As DataColumn = Nothing
        Dim iColumnIndex As Integer
        Dim iColumnRemoveCount As Integer = 0

        For i = 0 To m_oColumnNameList.Count - 1
            sTargetColumn = CStr(m_oColumnNameList.Item(i))
            If Not m_oColumnHasData.Item(sTargetColumn) Then
                If oDataColumns.Contains(sTargetColumn) Then
                    oDc = oDataColumns.Item(sTargetColumn)
                    If Not oConditionDataColumns Is Nothing Then
                        oConditionDc = oConditionDataColumns.Item(sTargetColumn)
                    End If
                    iColumnIndex = GetColumnIndexFromDataColumnCollection(oDataColumns, oDc)
                    ' Ordinal 0 is never removed; the column must also exist and be removable.
                    If iColumnIndex > 0 Then
                        If oDataColumns.CanRemove(oDc) Then
                            oDataColumns.Remove(oDc)
                            If Not oConditionDataColumns Is Nothing Then
                                oConditionDataColumns.Remove(oConditionDc)
                            End If

                            ' Must run for each removal, because every removed table column moves
                            ' later ordinals down by one.
                            AdjustSQLIndex(iColumnIndex)
                            ' The converted key is the name's position in the list, which matches
                            ' while each name has one generated column.
                            m_oConvertedColumns.Remove(i)
                            iColumnRemoveCount += 1
                        End If
                    End If
                End If
            End If
        Next
        ' Removals are converted back into whole blocks. For example, 4 removed with 2 templates
        ' lowers the count by 2, and CInt rounds a result that is not whole.
        m_iColumnCount = CInt(m_iColumnCount - (iColumnRemoveCount / m_oColumns.Count))
    End Sub

    ''' <summary>
    ''' Moves every generated column whose SqlIndex is above the removed ordinal down by one. For
    ''' example, removing ordinal 5 turns 7 into 6 and leaves 4 alone. Hover field numbers follow
    ''' only when the condition table is used.
    ''' </summary>
    Private Sub AdjustSQLIndex(ByVal iColumnIndex As Integer)
        For j As Integer = 0 To ColumnAmount - 1
            If m_oConvertedColumns.ContainsKey(j) Then
                Dim oColumnTemplate As Object = m_oConvertedColumns.Item(j)
                If oColumnTemplate.SqlIndex > iColumnIndex Then
                    oColumnTemplate.SqlIndex -= 1
                    If m_bHasConditionColumn Then
                        If Not oColumnTemplate.HoverParam Is Nothing Then
                            If oColumnTemplate.HoverParam.FieldNumber > -1 Then
                                oColumnTemplate.HoverParam.FieldNumber = oColumnTemplate.SqlIndex
                            End If
                        End If

                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Linear search by column name; returns -1 when the name is absent.
    ''' </summary>
    Private Function GetColumnIndexFromDataColumnCollection(ByRef oDataColumns As DataColumnCollection, ByRef oDataColumn As DataColumn) As Integer
        Dim i As Integer

        For i = 0 To oDataColumns.Count - 1
            If oDataColumns.Item(i).ColumnName.Equals(oDataColumn.ColumnName) Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' For each template with a row-level calculation, adds up every m_oColumns.Count-th cell after
    ''' the row fields and writes the sum, the average or both to the matching TotalColumn cells.
    ''' </summary>
    Private Sub CalculateRowTotal(ByRef oDs As DataSet)
        Dim oDt As DataTable = oDs.Tables(0)
        Dim oDr As DataRow
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim iCount As Integer = 1
        Dim x As Decimal
        Dim iColumnCount As Integer

        ' Both branches give the same result: the last data ordinal is rebuilt from the current
        ' block count, so columns removed earlier are not scanned.
        If m_bLoadingSubTable Then
            iColumnCount = m_iColumnCount
            m_iLastSqlIndex = iColumnCount * m_oColumns.Count + m_iRowColumnLength - 1
        Else
            iColumnCount = m_iColumnCount
            m_iLastSqlIndex = iColumnCount * m_oColumns.Count + m_iRowColumnLength - 1
        End If

        For i = 0 To m_oColumns.Count - 1
            If Not m_oColumns.Item(i).RowLevelTotalCalculation = ICrossTabTableHeader.RowLevelTotalCalculationType.None Then
                For j = 0 To oDt.Rows.Count - 1
                    oDr = oDt.Rows(j)
                    x = 0
                    ' Example: RowColumnLength 2, 2 templates and m_iColumnCount 3 give last
                    ' ordinal 7, so template 1 adds up ordinals 3, 5 and 7. Null cells are
                    ' skipped.
                    For k = m_iRowColumnLength + i To m_iLastSqlIndex Step m_oColumns.Count
                        If Not oDr.IsNull(k) Then
                            x += oDr.Item(k)
                        End If
                    Next

                    Select Case CInt(m_oColumns.Item(i).RowLevelTotalCalculation)
                        Case ICrossTabTableHeader.RowLevelTotalCalculationType.Sum
                            oDr.Item("TotalColumn" & i.ToString) = x
                        Case ICrossTabTableHeader.RowLevelTotalCalculationType.Average
                            ' The divisor is the block count, null cells included. A count of 0
                            ' makes the Decimal division throw.
                            oDr.Item("TotalColumn" & i.ToString) = x / iColumnCount
                        Case ICrossTabTableHeader.RowLevelTotalCalculationType.Both
                            oDr.Item("TotalColumn" & i.ToString & "t") = x
                            oDr.Item("TotalColumn" & i.ToString & "a") = x / iColumnCount
                    End Select

                Next
                iCount += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets every cell from the first pivot column to the end of the row to 0.
    ''' </summary>
    Private Sub SetZeroForADataRow(ByRef odr As DataRow, ByVal iCount As Integer)
        Dim i As Integer
        For i = m_iRowColumnLength To iCount - 1
            odr.Item(i) = 0
        Next
    End Sub

    ''' <summary>
    ''' Chooses the layout source: restored generated columns for a sub-table, or the header step
    ''' for a first load.
    ''' </summary>
    Private Sub SetDatasetStructure(ByRef oReader As System.Data.IDataReader, ByRef oDs As DataSet)
        If m_bLoadingSubTable Then
            SetDataSetStructureForDynamicLoad(oReader, oDs)
        Else
            SetDataSetStructureForFirstLoad(oReader, oDs)
        End If
    End Sub

    ''' <summary>
    ''' Builds table 0 from the reader's leading fields, then DataColumnTotal value columns per
    ''' header entry, then the totals, registering each pivot name as having no data yet.
    ''' </summary>
    Private Sub SetDataSetStructureForFirstLoad(ByRef oReader As IDataReader, ByRef oDs As DataSet)
        Dim oDt As New DataTable
        Dim oDc As DataColumn
        Dim i, j As Integer
        ' Reading Columns here runs the header step, which also sets m_iBaseDataColumnCount before
        ' the loop below reads it.
        Dim x As Hashtable = Me.Columns
        Dim iDataValueAmount As Integer = m_oColumns.Count
        Dim sIndex As String = String.Empty

        For i = 0 To m_iRowColumnLength - 1
            oDc = New System.Data.DataColumn(oReader.GetName(i), oReader.GetFieldType(i))
            oDt.Columns.Add(oDc)
        Next

        If Not x Is Nothing Then
            For i = 0 To m_iBaseDataColumnCount - 1
                ' Only the first column of each header entry's block adds names. For example, 2
                ' templates, a base count of 6, DataColumnTotal 2 and Ids A, B and C give A0, A1,
                ' B0, B1, C0 and C1.
                If (i Mod iDataValueAmount) = 0 Then
                    'To here, x.Item(i) is first value
                    For j = 0 To m_iDataColumnTotal - 1
                        'This j is data value column index.
                        sIndex = x.Item(i).Id + j.ToString(NumberFormatInfo.InvariantInfo)
                        oDc = New System.Data.DataColumn(sIndex, oReader.GetFieldType(m_iDataValueStartIndex + j))
                        m_oColumnNameList.Add(sIndex)
                        ' A repeated Id makes this Add throw, as does the table Add after it.
                        m_oColumnHasData.Add(sIndex, False)
                        oDt.Columns.Add(oDc)
                    Next
                End If
            Next
            SetDatasetStructure_AddRowTotal(oDt)
        End If
        oDs.Tables.Add(oDt)
        ' The condition table is built after table 0 is complete, because it copies every column
        ' name.
        If m_bHasConditionColumn Then

            SetDatasetStructure_CreateConditionTable(oDs)


        End If
    End Sub

    ''' <summary>
    ''' Builds table 0 from the restored generated columns, total columns included, naming each by
    ''' CrossTabColumnId and typing it from its ColumnType. The restored keys must run from 0 with
    ''' no gaps.
    ''' </summary>
    Private Sub SetDataSetStructureForDynamicLoad(ByRef oReader As IDataReader, ByRef oDs As DataSet)
        Dim oDt As New DataTable
        Dim oDc As DataColumn
        Dim i As Integer
        For i = 0 To m_iRowColumnLength - 1
            oDc = New System.Data.DataColumn(oReader.GetName(i), oReader.GetFieldType(i))
            oDt.Columns.Add(oDc)
        Next

        For i = 0 To m_oConvertedColumns.Count - 1
            oDc = New System.Data.DataColumn(m_oConvertedColumns.Item(i).CrossTabColumnId, CPTableUtility.TableColumnTypeToSystemType(CType(m_oConvertedColumns.Item(i).ColumnType, Table.ColumnDataType)))
            m_oColumnNameList.Add(m_oConvertedColumns.Item(i).CrossTabColumnId)
            m_oColumnHasData.Add(m_oConvertedColumns.Item(i).CrossTabColumnId, False)
            oDt.Columns.Add(oDc)
        Next
        oDs.Tables.Add(oDt)

        If m_bHasConditionColumn Then

            SetDatasetStructure_CreateConditionTable(oDs)


        End If
    End Sub

    ''' <summary>
    ''' Appends the decimal total columns, named "TotalColumn" plus the template position, with the
    ''' suffix "t" or "a" for Both, in the same order CreateRowTotalColumns creates the matching
    ''' generated columns.
    ''' </summary>
    Private Sub SetDatasetStructure_AddRowTotal(ByRef oDt As DataTable)
        Dim i As Integer
        Dim oDc As DataColumn
        For i = 0 To m_oColumns.Count - 1
            If Not m_oColumns.Item(i).RowLevelTotalCalculation = ICrossTabTableHeader.RowLevelTotalCalculationType.None Then
                If m_oColumns.Item(i).RowLevelTotalCalculation = ICrossTabTableHeader.RowLevelTotalCalculationType.Both Then
                    oDc = New System.Data.DataColumn("TotalColumn" & i.ToString & "t", GetType(System.Decimal))
                    oDt.Columns.Add(oDc)
                    oDc = New System.Data.DataColumn("TotalColumn" & i.ToString & "a", GetType(System.Decimal))
                    oDt.Columns.Add(oDc)
                Else
                    oDc = New System.Data.DataColumn("TotalColumn" & i.ToString, GetType(System.Decimal))
                    oDt.Columns.Add(oDc)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' DataSet version of the first-load layout. Names and types come from the source table's
    ''' columns, and no pivot names are registered for data tracking.
    ''' </summary>
    Private Sub SetDatasetStructure(ByRef oDataset As DataSet, ByRef oDs As DataSet)
        Dim oDt As New DataTable
        Dim oDc As DataColumn
        Dim i, j As Integer
        Dim x As Hashtable = Columns
        Dim oSourceDc As DataColumnCollection = oDataset.Tables(0).Columns
        Dim iDataValueAmount As Integer = m_oColumns.Count

        For i = 0 To m_iRowColumnLength - 1
            oDc = New DataColumn(oSourceDc.Item(i).ColumnName, oSourceDc.Item(i).DataType)
            oDt.Columns.Add(oDc)
        Next

        For i = 0 To m_iBaseDataColumnCount - 1
            If (i Mod iDataValueAmount) = 0 Then
                For j = 0 To m_iDataColumnTotal - 1
                    oDc = New System.Data.DataColumn(CStr(x.Item(i).Id() + j.ToString()), oSourceDc.Item(m_iDataValueStartIndex + j).DataType)
                    oDt.Columns.Add(oDc)
                Next
            End If
        Next

        SetDatasetStructure_AddRowTotal(oDt)

        oDs.Tables.Add(oDt)
    End Sub

    ''' <summary>
    ''' Adds table 1 with one Int32 column for every column of table 0, under the same names, so
    ''' condition cells can be addressed with the keys used for data cells.
    ''' </summary>
    Private Sub SetDatasetStructure_CreateConditionTable(ByRef oDs As DataSet)
        Dim oDt As DataTable = oDs.Tables(0)
        ' A new DataTable is created and attached to the DataSet
        Dim oConditionDt As New DataTable
        Dim x As Hashtable = Me.Columns
        Dim iDataValueAmount As Integer = m_oColumns.Count
        Dim sIndex As String = String.Empty

        oDs.Tables.Add(oConditionDt)

        For i As Integer = 0 To oDt.Columns.Count - 1
            Dim oDc1 As DataColumn = oDt.Columns(i)

            ' Copy the column structure to the new Column collection 
            Dim oSelectedItem1 As DataColumn = New DataColumn(oDc1.ColumnName, System.Type.GetType("System.Int32"))

            ' Add to the columns collection of new DataTable
            oConditionDt.Columns.Add(oSelectedItem1)
        Next

    End Sub

    ''' <summary>
    ''' Creates a group from the template the first time an Id appears, with a span of 1, and widens
    ''' that group's span on every later call with the same Id. For example, Ids A, A, B give group
    ''' 0 spanning 2 and group 1 spanning 1.
    ''' </summary>
    Private Sub AddColumnGroup(ByVal Id As String, ByVal Title As String)
        Dim oCurrentObject As Object
        Dim oRow(0) As Object

        If m_oColumnGroupOrderMap Is Nothing Then
            m_oColumnGroupOrderMap = New Hashtable
            m_oColumnGroups = New Hashtable
        End If
        If Not m_oColumnGroupOrderMap.ContainsKey(Id) Then
            m_oColumnGroupOrderMap.Add(Id, m_iColumnGroupOrderMapId)
            oRow(0) = m_oColumnGroupTemplate
            oCurrentObject = Activator.CreateInstance(m_oColumnGroupTemplate.GetType, oRow)
            oCurrentObject.Title = Title
            oCurrentObject.Columns = 1
            m_oColumnGroups.Add(m_iColumnGroupOrderMapId, oCurrentObject)
            m_iColumnGroupOrderMapId += 1
        Else
            oCurrentObject = m_oColumnGroups.Item(m_oColumnGroupOrderMap.Item(Id))
            oCurrentObject.Columns = oCurrentObject.Columns + 1
        End If
    End Sub

    ''' <summary>
    ''' A plug-in column counts as one column per comma-separated SQL index; any other column counts
    ''' as one.
    ''' </summary>
    Private Function GetColumnAmount(ByVal oColumn As Object) As Integer
        If oColumn.PlugInColumn Then
            Return CType(oColumn.SqlIndexes.Split(","), String()).Length
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Name, DbType and value of one query parameter, with its own XML form for Serialize and
    ''' DeSerialize.
    ''' </summary>
    Public Class SqlParameter
        Public Name As String
        Public Type As DbType
        Public Value As Object

        Sub New()

        End Sub

        Sub New(ByVal Name As String, ByVal Type As DbType, ByVal Value As Object)
            Me.Name = Name
            Me.Type = Type
            Me.Value = Value
        End Sub

        ''' <summary>
        ''' Writes name, type name and value. Dates and numbers are formatted by the CommonServices
        ''' utilities, and a Guid is written upper-case in braces.
        ''' </summary>
        Public Function Serialize() As Xml.XmlDocument
            Dim xmlDocument As New Xml.XmlDocument()
            Dim RootNode As Xml.XmlElement
            Dim tmpNode As Xml.XmlElement

            xmlDocument.LoadXml("<SQLParameter/>")

            RootNode = xmlDocument.DocumentElement

            AddANode(xmlDocument, RootNode, "name", Name)

            AddANode(xmlDocument, RootNode, "type", Type.ToString())

            ' Nothing and DBNull are both written as an empty value element with NULL="1", so both
            ' read back as DBNull.
            If Not Value Is Nothing Then
                If Value.Equals(DBNull.Value) Then
                    tmpNode = AddANode(xmlDocument, RootNode, "value")
                    tmpNode.SetAttribute("NULL", "1")
                Else
                    Select Case Me.Type
                        Case DbType.Date, DbType.DateTime
                            tmpNode = AddANode(xmlDocument, RootNode, "value", Albezo.CommonServices.Utility.CPFormatDatetime(CDate(Value)))
                        Case DbType.Currency, DbType.Decimal, DbType.Double, DbType.Single
                            tmpNode = AddANode(xmlDocument, RootNode, "value", Albezo.CommonServices.Utility.CPFormatNumber(CDbl(Value)))
                        Case DbType.Int16
                            tmpNode = AddANode(xmlDocument, RootNode, "value", Albezo.CommonServices.Utility.CPFormatNumber(CShort(Value)))
                        Case DbType.Int32, DbType.UInt32, DbType.UInt16
                            tmpNode = AddANode(xmlDocument, RootNode, "value", Albezo.CommonServices.Utility.CPFormatNumber(CInt(Value)))
                        Case DbType.Int64, DbType.UInt64
                            tmpNode = AddANode(xmlDocument, RootNode, "value", Albezo.CommonServices.Utility.CPFormatNumber(CLng(Value)))
                        Case DbType.Guid
                            tmpNode = AddANode(xmlDocument, RootNode, "value", "{" + Value.ToString.ToUpper + "}")
                        Case Else
                            tmpNode = AddANode(xmlDocument, RootNode, "value", Value.ToString())
                    End Select
                End If
            Else
                tmpNode = AddANode(xmlDocument, RootNode, "value")
                tmpNode.SetAttribute("NULL", "1")
            End If

            Return xmlDocument
        End Function

        ''' <summary>
        ''' Rebuilds a parameter from its XML. The name, type and value elements must all be
        ''' present.
        ''' </summary>
        Public Shared Function DeSerialize(ByRef oNode As Xml.XmlElement) As SqlParameter
            Dim oInstance As New SqlParameter

            With oInstance
                .Name = oNode.SelectSingleNode("name").InnerText
                .Type = CType(GetXmlNodeEnumValue(.Type, oNode.SelectSingleNode("type")), DbType)

                ' NULL="1" gives DBNull; otherwise the text is parsed according to the stored
                ' type.
                If Not oNode.SelectSingleNode("value").Attributes("NULL") Is Nothing AndAlso oNode.SelectSingleNode("value").Attributes("NULL").Value.Equals("1") Then
                    .Value = DBNull.Value
                Else
                    Select Case .Type
                        Case DbType.Boolean
                            .Value = GetXmlNodeBooleanValue(oNode.SelectSingleNode("value"))
                        Case DbType.Date, DbType.DateTime
                            .Value = CPUsEnDateStringToDatetime(oNode.SelectSingleNode("value").InnerText)
                        Case DbType.Guid
                            .Value = New Guid(oNode.SelectSingleNode("value").InnerText)
                        Case DbType.Int16
                            .Value = Utility.CPUsEnInt16StringToInt16(oNode.SelectSingleNode("value").InnerText)
                        Case DbType.Int32
                            .Value = Utility.CPUsEnInt32StringToInt32(oNode.SelectSingleNode("value").InnerText)
                        Case DbType.Int64
                            .Value = Utility.CPUsEnInt64StringToInt64(oNode.SelectSingleNode("value").InnerText)
                        Case DbType.String
                            .Value = oNode.SelectSingleNode("value").InnerText
                        Case DbType.Currency, DbType.Decimal
                            .Value = Utility.CPUsEnDecimalStringToDecimal(oNode.SelectSingleNode("value").InnerText)
                        Case DbType.Double
                            .Value = Utility.CPUsEnDoubleStringToDouble(oNode.SelectSingleNode("value").InnerText)
                        Case DbType.Single
                            .Value = Utility.CPUsEnSingleStringToSingle(oNode.SelectSingleNode("value").InnerText)
                        ' DbType values without a case here, such as Byte or the unsigned types,
                        ' leave Value as Nothing.
                        Case Else

                    End Select
                End If
            End With

            Return oInstance

        End Function
    End Class

    ''' <summary>
    ''' Moves each comma-separated index from its data-query position to its output position for
    ''' header block Point. With RowColumnLength 2, DataColumnTotal 3 and DataValueStartIndex 4,
    ''' block 0 turns "4,6" into "2,4". Each entry must parse as an integer.
    ''' </summary>
    Private Sub SetExternalColumnSqlIndexes(ByVal Point As Integer, ByRef oColumn As IPlugInColumn)
        Dim arrSqlIndexes() As String
        Dim i As Integer
        Dim j As Integer
        Dim sIndexes As String = ""
        arrSqlIndexes = oColumn.SqlIndexes.Split(","c)
        For i = 0 To arrSqlIndexes.Length - 1
            j = CInt(arrSqlIndexes(i))
            j = m_iRowColumnLength + Point * m_iDataColumnTotal + j - m_iDataValueStartIndex
            SetLastSqlIndex(j)
            sIndexes += j.ToString() & ","
        Next
        ' Removes the trailing comma left by the loop.
        sIndexes = sIndexes.Substring(0, sIndexes.Length - 1)
        oColumn.SqlIndexes = sIndexes
    End Sub

    ''' <summary>
    ''' Output ordinal = row fields + block * DataColumnTotal + value offset. For example,
    ''' RowColumnLength 2, DataColumnTotal 3, DataValueStartIndex 4, template index 5 and block 1
    ''' give 2 + 3 + 5 - 4 = 6.
    ''' </summary>
    Private Sub SetInternalColumnSqlIndexes(ByVal Point As Integer, ByRef oColumn As Object)
        Dim i As Integer = oColumn.SqlIndex
        i = m_iRowColumnLength + Point * m_iDataColumnTotal + i - m_iDataValueStartIndex
        oColumn.SqlIndex = i
        SetLastSqlIndex(i)
    End Sub

    ''' <summary>
    ''' Keeps the highest ordinal seen so far; row totals are numbered after it.
    ''' </summary>
    Private Sub SetLastSqlIndex(ByVal SqlIndex As Integer)
        If m_iLastSqlIndex < SqlIndex Then
            m_iLastSqlIndex = SqlIndex
        End If
    End Sub
End Class

End Namespace
