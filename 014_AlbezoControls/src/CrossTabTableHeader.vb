Imports System.Collections.Generic
Imports System.Xml
Imports System.Globalization
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Utility
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Enumerations
''' <summary>
''' This class defines the row and column information deined a CrossTab table.
''' </summary>
''' <remarks></remarks>
Public Class CrossTabTableHeader
    Implements ICrossTabTableHeader

    Private m_oConvertedColumns As Hashtable = Nothing
    Private m_oColumns As Hashtable = Nothing
    Private m_iNextColumnId As Integer = 0
    Private m_oColumnGroupTemplate As Object = Nothing
    Private m_oColumnGroups As Hashtable = Nothing
    Private m_oColumnGroupOrderMap As Hashtable = Nothing
    Private m_iColumnGroupOrderMapId As Integer = 0
    Private m_oParameters As Hashtable = Nothing
    Private m_iNextParameterId As Integer = 0
    Private m_oHeaderDatasetInfor As DataSet
    Private m_sHeaderSql As String
    Private m_oHeaderSqlParameter As Hashtable = Nothing
    Private m_iHeaderSqlParameter As Integer = 0
    Private m_HeaderPassDataInforBy As ICrossTabTableHeader.PassDataInfor = ICrossTabTableHeader.PassDataInfor.BySQL

    Private m_sDataSql As String
    Private m_oDataSqlParameter As Hashtable = Nothing
    Private m_iDataSqlParameter As Integer = 0
    Private m_DataPassDataInforBy As ICrossTabTableHeader.PassDataInfor = ICrossTabTableHeader.PassDataInfor.BySQL
    Private m_oDataSetInfor As DataSet
    Private m_iDataColumnAmount As Integer = 0
    Private m_iHeaderGroupColumnIndex As Integer = -1
    Private m_iHeaderGroupColumnTitleIndex As Integer = -1
    Private m_iHeaderLookupColumnIndex As Integer
    Private m_iHeaderLookUpColumnTitleIndex As Integer
    Private m_iDataLookupColumnIndex As Integer = -1
    Private m_iDataGroupColumnIndex As Integer = -1
    Private m_iDataColumnTotal As Integer = 1
    Private m_iRowIdColumnIndex As Integer
    Private m_iRowColumnLength As Integer
    Private m_iDataValueStartIndex As Integer
    Private m_sConnectionString As String = System.Configuration.ConfigurationManager.AppSettings("SQLSettings")
    Private m_bUseZeroIfNull As Boolean = False
    Private m_bExcludeNoDataColumn As Boolean = False
    Private m_iLastSqlIndex As Integer = 0
    Private m_iBaseDataColumnCount As Integer
    Private m_sRowTotalGroupTitle As String = "X-Summary"
    Private m_sTotalString As String = " (X-Total)"
    Private m_sAverageString As String = " (X-Average)"
    Private m_oColumnHasData As New Hashtable
    Private m_oColumnNameList As New ArrayList
    Private m_iColumnAmount As Integer = 0
    Private m_iRowAmount As Integer = -1
    Private m_bLoadingSubTable As Boolean = False
    Private m_iColumnCount As Integer
    Private m_oTableObj As Object
    Private m_bHasConditionColumn As Boolean = False
    Private m_EQ_TimeStamp As DateTime
    Private m_GH_TimeStamp As DateTime


    ''' <summary>
    ''' This class is used to store the properties of a sql parameter.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SqlParameter
        Public Name As String
        Public Type As DbType
        Public Value As Object

        Public Sub New()
        End Sub
        ''' <summary>
        ''' This is the constructor for the SqlParameter class.
        ''' The constructor is used to set all the properties specific to a parameter.
        ''' </summary>
        ''' <param name="Name"></param>
        ''' <param name="Type"></param>
        ''' <param name="Value"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal Name As String, ByVal Type As DbType, ByVal Value As Object)
            Me.Name = Name
            Me.Type = Type
            Me.Value = Value
        End Sub
        ''' <summary>
        ''' This method is used to serialize a sql parameter.
        ''' </summary>
        ''' <returns>an XML document with the parameter in serialized form</returns>
        ''' <remarks></remarks>
        Public Function Serialize() As XmlDocument
            Dim oNode As XmlElement
            Dim doc As New XmlDocument

            doc.LoadXml("<sqlParameter/>")
            oNode = doc.DocumentElement
            AddANode(doc, oNode, "name", Me.Name)
            AddANode(doc, oNode, "type", Me.Type.ToString)
            If Me.Value IsNot Nothing Then
                If Me.Value.Equals(System.DBNull.Value) Then
                    AddANode(doc, oNode, "value").SetAttribute("NULL", "1")
                Else
                    Select Case Me.Type
                        Case DbType.Guid
                            AddANode(doc, oNode, "value", "{" & Me.Value.ToString().ToUpper() & "}")
                        Case Else
                            AddANode(doc, oNode, "value", Me.Value.ToString)
                    End Select
                End If
            Else
                AddANode(doc, oNode, "value").SetAttribute("NULL", "1")
            End If

            Return doc
        End Function
        ''' <summary>
        ''' This method is used to deserialize a sql parameter.
        ''' </summary>
        ''' <returns>an SQL parameter object</returns>
        ''' <remarks></remarks>
        Public Shared Function DeSerialize(ByRef oNode As XmlElement) As SqlParameter
            Dim oParameter As New SqlParameter
            Dim sTemp As String

            With oParameter
                .Name = oNode.SelectSingleNode("name").InnerText
                .Type = CType(GetXmlNodeEnumValue(.Type, CType(oNode.SelectSingleNode("type"), XmlElement)), DbType)
                If oNode.SelectSingleNode("value").InnerText = "" Then
                    .Value = System.DBNull.Value
                Else
                    Select Case oParameter.Type
                        Case DbType.Boolean
                            .Value = GetXmlNodeBooleanValue(CType(oNode.SelectSingleNode("value"), XmlElement))
                        Case DbType.Date, DbType.DateTime
                            sTemp = oNode.SelectSingleNode("value").InnerText
                            sTemp = sTemp.Split(" "c)(0)
                            .Value = CDate(sTemp)
                        Case DbType.Guid
                            .Value = Utility.GetGUID(oNode.SelectSingleNode("value").InnerText)
                        Case DbType.Int16 'short
                            .Value = CType(oNode.SelectSingleNode("value").InnerText, Short)
                        Case DbType.Int32
                            .Value = CInt(oNode.SelectSingleNode("value").InnerText)
                        Case DbType.Int64
                            .Value = CLng(oNode.SelectSingleNode("value").InnerText)
                        Case DbType.String
                            .Value = oNode.SelectSingleNode("value").InnerText
                        Case DbType.Decimal, DbType.Currency
                            .Value = CDec(oNode.SelectSingleNode("value").InnerText)
                        Case DbType.Double
                            .Value = CDbl(oNode.SelectSingleNode("value").InnerText)
                        Case DbType.Single
                            .Value = CSng(oNode.SelectSingleNode("value").InnerText)
                    End Select
                End If
            End With

            Return oParameter
        End Function
    End Class

    ''' <summary>
    ''' This is the public constructor of the Cross Tab Table Header class.
    ''' It takes X objects and Y objects:
    ''' X objects map to columns
    ''' Y objects provide the group functionality aka parent column headers
    ''' Y objects also provide the ability to have a massive number of columns in the table.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Options to have zero returned from DB if a value is null
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property UseZeroIfNull() As Boolean Implements ICrossTabTableHeader.UseZeroIfNull
        Set(ByVal value As Boolean)
            Me.m_bUseZeroIfNull = value
        End Set
    End Property
    ''' <summary>
    ''' Options to exclude the columns with no data
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property ExcludeNoDataColumn() As Boolean Implements ICrossTabTableHeader.ExcludeNoDataColumn
        Set(ByVal value As Boolean)
            Me.m_bExcludeNoDataColumn = value
        End Set
    End Property
    ''' <summary>
    ''' SQL statement used to contruct the table's column header information.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property HeaderSQL() As String Implements ICrossTabTableHeader.HeaderSQL
        Set(ByVal Value As String)
            Me.m_sHeaderSql = Value
        End Set
    End Property
    ''' <summary>
    ''' The section defines how the data information is passed to the component.
    ''' It has two possible value.
    ''' 1. By Data Reader
    ''' 2. By Datase
    ''' </summary>
    ''' <remarks></remarks>
    Public WriteOnly Property HeaderPassDataInforBy() As ICrossTabTableHeader.PassDataInfor Implements ICrossTabTableHeader.HeaderPassDataInforBy
        Set(ByVal value As ICrossTabTableHeader.PassDataInfor)
            m_HeaderPassDataInforBy = value
        End Set
    End Property
    ''' <summary>
    ''' SQL statement used to build the table's row and cell information.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property DataSQL() As String Implements ICrossTabTableHeader.DataSQL
        Get
            Return Me.m_sDataSql
        End Get
        Set(ByVal Value As String)
            Me.m_sDataSql = Value
        End Set
    End Property
    ''' <summary>
    ''' The property sets the method used by the component to pass data information. 
    ''' It has two possible value.
    ''' 1. By Data Reader
    ''' 2. By Dataset
    ''' </summary>
    ''' <remarks></remarks>
    Public WriteOnly Property DataPassDataInforBy() As ICrossTabTableHeader.PassDataInfor Implements ICrossTabTableHeader.DataPassDataInforBy
        Set(ByVal value As ICrossTabTableHeader.PassDataInfor)
            m_DataPassDataInforBy = value
        End Set
    End Property
    ''' <summary>
    ''' This property is return an column table shared by the parent column.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Columns() As Hashtable Implements ICrossTabTableHeader.Columns
        Get
            Return GetColumns()
        End Get
    End Property
    ''' <summary>
    ''' This method return an column table shared by the parent column.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ColumnGroups() As Hashtable Implements ICrossTabTableHeader.ColumnGroups
        Get
            Return Me.m_oColumnGroups
        End Get
    End Property
    ''' <summary>
    ''' This property is provided so that the inherited class can takeover the default lookup function to 
    ''' set the column information. 
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property HeaderDataSetInfor() As DataSet Implements ICrossTabTableHeader.HeaderDataSetInfor
        Set(ByVal value As DataSet)
            m_oHeaderDatasetInfor = value
        End Set
    End Property
    ''' <summary>
    ''' This property sets a template to set the parent group header. 
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property ColumnGroupTemplate() As Object Implements ICrossTabTableHeader.ColumnGroupTemplate
        Set(ByVal value As Object)
            Me.m_oColumnGroupTemplate = value
        End Set
    End Property
    ''' <summary>
    ''' This property value is provided so that the inherited class cna takeover the default lookup function to set the row and cell data.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property DataSetInfor() As DataSet Implements ICrossTabTableHeader.DataSetInfor
        Set(ByVal value As DataSet)
            m_oDataSetInfor = value
        End Set
    End Property
    ''' <summary>
    ''' This property sets which SQL output column is used to generate the parent column key.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property HeaderGroupColumnIndex() As Integer Implements ICrossTabTableHeader.HeaderGroupColumnIndex
        Set(ByVal value As Integer)
            Me.m_iHeaderGroupColumnIndex = value
        End Set
    End Property
    ''' <summary>
    ''' This property sets which SQL output column is used to generate the parent column title.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property HeaderGroupColumnTitleIndex() As Integer Implements ICrossTabTableHeader.HeaderGroupColumnTitleIndex
        Set(ByVal value As Integer)
            Me.m_iHeaderGroupColumnTitleIndex = value
        End Set
    End Property
    ''' <summary>
    ''' This property sets which SQL output column is used to generate the sub-column key.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property HeaderLookupColumnIndex() As Integer Implements ICrossTabTableHeader.HeaderLookupColumnIndex
        Set(ByVal value As Integer)
            Me.m_iHeaderLookupColumnIndex = value
        End Set
    End Property
    ''' <summary>
    ''' This property sets which SQL output column is used to generate the sub-column title.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property HeaderLookUpColumnTitleIndex() As Integer Implements ICrossTabTableHeader.HeaderLookUpColumnTitleIndex
        Set(ByVal value As Integer)
            Me.m_iHeaderLookUpColumnTitleIndex = value
        End Set
    End Property
    ''' <summary>
    ''' This property sets which SQL output column is used to generate the sub-column key.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property DataLookupColumnIndex() As Integer Implements ICrossTabTableHeader.DataLookupColumnIndex
        Set(ByVal value As Integer)
            Me.m_iDataLookupColumnIndex = value
        End Set
    End Property
    ''' <summary>
    ''' This property sets which SQL output column is used to generate the parent column key.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property DataGroupColumnIndex() As Integer Implements ICrossTabTableHeader.DataGroupColumnIndex
        Set(ByVal value As Integer)
            Me.m_iDataGroupColumnIndex = value
        End Set
    End Property

    Public WriteOnly Property DataColumnTotal() As Integer Implements ICrossTabTableHeader.DataColumnTotal
        Set(ByVal value As Integer)
            Me.m_iDataColumnTotal = value
        End Set
    End Property

    ''' <summary>
    ''' This property sets which SQL output column is used to generate the row key.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property RowIdColumnIndex() As Integer Implements ICrossTabTableHeader.RowIdColumnIndex
        Set(ByVal value As Integer)
            Me.m_iRowIdColumnIndex = value
        End Set
    End Property
    ''' <summary>
    ''' This property tells how many SQL output columns are used to identify a row. .
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property RowColumnLength() As Integer Implements ICrossTabTableHeader.RowColumnLength
        Set(ByVal value As Integer)
            Me.m_iRowColumnLength = value
        End Set
    End Property
    ''' <summary>
    ''' This property tells the SQL output column index from which the cell data values begin.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property DataValueStartIndex() As Integer Implements ICrossTabTableHeader.DataValueStartIndex
        Set(ByVal value As Integer)
            Me.m_iDataValueStartIndex = value
        End Set
    End Property
    ''' <summary>
    ''' This property set the connection string used to access the database.
    ''' The property is needed because there are constraints with calling a 
    ''' .NET component from a stored procedure/stored function. It was 
    ''' documented that you cannot make downstream calls in the .NET 
    ''' component to the caller database.  
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property ConnectionString() As String Implements ICrossTabTableHeader.ConnectionString
        Set(ByVal Value As String)
            Me.m_sConnectionString = Value
        End Set
    End Property
    ''' <summary>
    ''' This property sets the column header information for row total column. 
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property RowTotalGroupTitle() As String
        Set(ByVal Value As String)
            Me.m_sRowTotalGroupTitle = Value
        End Set
    End Property
    ''' <summary>
    ''' This property sets a suffix that makes up the sum type row total column header. 
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property TotalString() As String
        Set(ByVal Value As String)
            Me.m_sTotalString = Value
        End Set
    End Property
    ''' <summary>
    ''' This property sets suffix that makes up the average type row total column header. 
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property AverageString() As String
        Set(ByVal Value As String)
            Me.m_sAverageString = Value
        End Set
    End Property

    Public ReadOnly Property ColumnAmount() As Integer Implements ICrossTabTableHeader.ColumnAmount
        Get
            Return m_iColumnAmount
        End Get
    End Property
    ''' <summary>
    ''' This property sets how many rows need to be created. 
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property RowAmount() As Integer Implements ICrossTabTableHeader.RowAmount
        Set(ByVal value As Integer)
            m_iRowAmount = value
        End Set
    End Property

    Public Property LoadingSubTable() As Boolean
        Set(ByVal value As Boolean)
            m_bLoadingSubTable = value
        End Set
        Get
            Return m_bLoadingSubTable
        End Get
    End Property
    ''' <summary>
    ''' This property creates a reference to the owning table object to allow interaction.
    ''' It sents the input object to the member variable in the commmon class. It also 
    ''' takes the input that comes from a constructor of the object that inherits from
    ''' this base class.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property TableObj() As Object
        Set(ByVal value As Object)
            m_oTableObj = value
        End Set
    End Property
    ''' <summary>
    ''' This option tells if the table has condition column. 
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property HasConditionColumn() As Boolean
        Get
            Return m_bHasConditionColumn
        End Get
        Set(ByVal value As Boolean)
            m_bHasConditionColumn = value
        End Set
    End Property
    ''' <summary>
    ''' This property returns the column templates used to generate the parent and sub columns.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property ColumnTemplate() As Hashtable
        Get
            Return m_oColumns
        End Get
    End Property
    ''' <summary>
    ''' This property returns the time at which the data query was started.
    ''' </summary>
    ''' <value>DateTime</value>
    ''' <returns>Start Timestamp</returns>
    Public ReadOnly Property EQ_TimeStamp() As DateTime
        Get
            Return m_EQ_TimeStamp
        End Get
    End Property
    ''' <summary>
    ''' This property returns the time at which the data query returned.
    ''' </summary>
    ''' <value>DateTime</value>
    ''' <returns>End Timestamp</returns>
    Public ReadOnly Property GH_TimeStamp() As DateTime
        Get
            Return m_GH_TimeStamp
        End Get
    End Property
    ''' <summary>
    ''' This property returns the number of data sql parameters.
    ''' </summary>
    ''' <value>Integer</value>
    ''' <returns>Number of data sql parameters</returns>
    Public ReadOnly Property DataSqlParameterAmount() As Integer
        Get
            Return m_iDataSqlParameter
        End Get
    End Property
#Region "Column Add-Ons (ICrossTableHeader Implementation)"

    ''' <summary>
    ''' This method adds a column to the CrossTabColumns list
    ''' </summary>
    ''' <param name="oColumn">TblColumn object</param>
    ''' <returns>True or False</returns>
    ''' <remarks></remarks>
    Public Function AddColumns(ByVal oColumn As TblColumn) As Boolean Implements ICrossTabTableHeader.AddColumns
        Dim bReturn As Boolean

        If Me.m_iNextColumnId = 0 Then
            Me.m_oColumns = New Hashtable
        End If
        Me.m_oColumns.Add(Me.m_iNextColumnId, oColumn)
        Me.m_iNextColumnId += 1

        Return bReturn
    End Function
    ''' <summary>
    ''' This method adds a sql parameter to the CrossTabColumns sql parameters list
    ''' </summary>
    ''' <param name="oParameter">SqlParameter object</param>
    ''' <returns>True or False</returns>
    ''' <remarks></remarks>
    Public Function AddSqlParameter(ByVal oParameter As IDataParameter) As Boolean Implements ICrossTabTableHeader.AddSqlParameter
        Dim bReturn As Boolean

        If Me.m_iNextParameterId = 0 Then
            Me.m_oParameters = New Hashtable
        End If
        Me.m_oParameters.Add(Me.m_iNextParameterId, oParameter)
        Me.m_iNextParameterId += 1

        Return bReturn
    End Function

    ''' <summary>
    ''' This method is used to generate CP data as a dataset.
    ''' </summary>
    ''' <returns>Return a dataset object with all Crosstab data</returns>
    ''' <remarks></remarks>
    Public Function GetDataSet() As DataSet Implements ICrossTabTableHeader.GetDataSet
        Return ConvertToDataSet()
    End Function
#End Region

#Region "Sql Parameters mgmt(ICrossTableHeader Implementation)"
    ''' <summary>
    ''' This method adds the sql parameter to the datasource header sql.
    ''' </summary>
    ''' <param name="ParameterName"></param>
    ''' <param name="Type"></param>
    ''' <param name="Value"></param>
    ''' <remarks></remarks>
    Public Sub AddHeaderSqlParameter(ByVal ParameterName As String, ByVal Type As System.Data.DbType, ByVal Value As Object) Implements ICrossTabTableHeader.AddHeaderSqlParameter
        Dim oParameter As New SqlParameter(ParameterName, Type, Value)

        If m_oHeaderSqlParameter Is Nothing Then
            m_oHeaderSqlParameter = New Hashtable
        End If

        m_oHeaderSqlParameter.Add(m_iHeaderSqlParameter, oParameter)
        Me.m_iHeaderSqlParameter += 1
    End Sub
    ''' <summary>
    ''' This method adds the sql parameter to the datasource row and cell sql.
    ''' </summary>
    ''' <param name="ParameterName"></param>
    ''' <param name="Type"></param>
    ''' <param name="Value"></param>
    ''' <remarks></remarks>
    Public Sub AddDataSqlParameter(ByVal ParameterName As String, ByVal Type As System.Data.DbType, ByVal Value As Object) Implements ICrossTabTableHeader.AddDataSqlParameter
        Dim oParameter As New SqlParameter(ParameterName, Type, Value)

        If Me.m_oDataSqlParameter Is Nothing Then
            Me.m_oDataSqlParameter = New Hashtable
        End If

        Me.m_oDataSqlParameter.Add(m_iDataSqlParameter, oParameter)
        Me.m_iDataSqlParameter += 1
    End Sub
#End Region

#Region "Serialization / Deserialzation (ICrossTableHeader Implementation)"
    ''' <summary>
    ''' This method is used to serialize the MCP design objects so that they can be
    ''' transported between page loads.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Serialize() As XmlDocument Implements ICrossTabTableHeader.Serialize
        Dim doc As New XmlDocument
        Dim oNode As XmlElement
        Dim oSubNode As XmlElement
        Dim IDataParameter As SqlParameter
        Dim iCount As Integer

        doc.LoadXml("<CrossTabTableHeader/>")
        oNode = doc.DocumentElement
        AddANode(doc, oNode, "UseZeroIfNull", m_bUseZeroIfNull)
        AddANode(doc, oNode, "ExcludeNoDataColumn", m_bExcludeNoDataColumn)
        AddANode(doc, oNode, "HeaderSQL", m_sHeaderSql)
        AddANode(doc, oNode, "HeaderPassDataInforBy", Me.m_HeaderPassDataInforBy.ToString)
        AddANode(doc, oNode, "DataSQL", Me.m_sDataSql)
        AddANode(doc, oNode, "DataPassDataInforBy", Me.m_DataPassDataInforBy.ToString)
        AddANode(doc, oNode, "HeaderGroupColumnIndex", m_iHeaderGroupColumnIndex)
        AddANode(doc, oNode, "HeaderGroupColumnTitleIndex", m_iHeaderGroupColumnTitleIndex)
        AddANode(doc, oNode, "HeaderLookupColumnIndex", Me.m_iHeaderLookupColumnIndex)
        AddANode(doc, oNode, "HeaderLookUpColumnTitleIndex", m_iHeaderLookUpColumnTitleIndex)
        AddANode(doc, oNode, "DataLookupColumnIndex", Me.m_iDataLookupColumnIndex)
        AddANode(doc, oNode, "DataGroupColumnIndex", Me.m_iDataGroupColumnIndex)
        AddANode(doc, oNode, "DataColumnTotal", Me.m_iDataColumnTotal)
        AddANode(doc, oNode, "RowIdColumnIndex", m_iRowIdColumnIndex)
        AddANode(doc, oNode, "RowColumnLength", m_iRowColumnLength)
        AddANode(doc, oNode, "DataValueStartIndex", m_iDataValueStartIndex)
        AddANode(doc, oNode, "ConnectionString", m_sConnectionString)
        AddANode(doc, oNode, "RowTotalGroupTitle", m_sRowTotalGroupTitle)
        AddANode(doc, oNode, "TotalString", m_sTotalString)
        AddANode(doc, oNode, "AverageString", m_sAverageString)
        AddANode(doc, oNode, "RowAmount", m_iRowAmount)
        AddANode(doc, oNode, "HasConditionColumn", m_bHasConditionColumn)
        'Serialize sql parameters
        oSubNode = AddANode(doc, oNode, "DataSqlParameters")
        If Me.m_oDataSqlParameter IsNot Nothing Then
            For iCount = 0 To Me.m_oDataSqlParameter.Count - 1
                IDataParameter = CType(Me.m_oDataSqlParameter.Item(iCount), SqlParameter)
                oSubNode.InnerXml = oSubNode.InnerXml & IDataParameter.Serialize.OuterXml
            Next
        End If
        'Serialize columns
        oSubNode = AddANode(doc, oNode, "Columns")
        If Me.m_oColumns IsNot Nothing Then
            For iCount = 0 To Me.m_oColumns.Count - 1
                oSubNode.InnerXml = oSubNode.InnerXml + Me.m_oColumns(iCount).Serialize.OuterXml
            Next
        End If

        Return doc
    End Function

    Public Shared Function DeSerialize(ByRef oNode As System.Xml.XmlElement, ByRef oColumnType As Object) As ICrossTabTableHeader
        Dim oTable As New CrossTabTableHeader
        Dim oSubNode As XmlElement
        Dim iCount As Integer
        Dim oTemp As SqlParameter
        Dim oColumn As TblColumn

        With oTable
            .UseZeroIfNull = GetXmlNodeBooleanValue(CType(oNode.SelectSingleNode("UseZeroIfNull"), XmlElement))
            .ExcludeNoDataColumn = GetXmlNodeBooleanValue(CType(oNode.SelectSingleNode("ExcludeNoDataColumn"), XmlElement))
            .HeaderSQL = oNode.SelectSingleNode("HeaderSQL").InnerText
            .m_HeaderPassDataInforBy = CType(GetXmlNodeEnumValue(.m_HeaderPassDataInforBy, CType(oNode.SelectSingleNode("HeaderPassDataInforBy"), XmlElement)), ICrossTabTableHeader.PassDataInfor)
            .DataSQL = oNode.SelectSingleNode("DataSQL").InnerText.Replace("= ?", "=?")
            .m_DataPassDataInforBy = CType(GetXmlNodeEnumValue(.m_DataPassDataInforBy, CType(oNode.SelectSingleNode("DataPassDataInforBy"), XmlElement)), ICrossTabTableHeader.PassDataInfor)

            .HeaderGroupColumnIndex = GetXmlNodeInt32Value(CType(oNode.SelectSingleNode("HeaderGroupColumnIndex"), XmlElement))
            .HeaderGroupColumnTitleIndex = GetXmlNodeInt32Value(CType(oNode.SelectSingleNode("HeaderGroupColumnTitleIndex"), XmlElement))
            .HeaderLookupColumnIndex = GetXmlNodeInt32Value(CType(oNode.SelectSingleNode("HeaderLookupColumnIndex"), XmlElement))
            .HeaderLookUpColumnTitleIndex = GetXmlNodeInt32Value(CType(oNode.SelectSingleNode("HeaderLookUpColumnTitleIndex"), XmlElement))
            .DataLookupColumnIndex = GetXmlNodeInt32Value(CType(oNode.SelectSingleNode("DataLookupColumnIndex"), XmlElement))
            .DataGroupColumnIndex = GetXmlNodeInt32Value(CType(oNode.SelectSingleNode("DataGroupColumnIndex"), XmlElement))
            .DataColumnTotal = GetXmlNodeInt32Value(CType(oNode.SelectSingleNode("DataColumnTotal"), XmlElement))

            .RowIdColumnIndex = GetXmlNodeInt32Value(CType(oNode.SelectSingleNode("RowIdColumnIndex"), XmlElement))
            .RowColumnLength = GetXmlNodeInt32Value(CType(oNode.SelectSingleNode("RowColumnLength"), XmlElement))
            .DataValueStartIndex = GetXmlNodeInt32Value(CType(oNode.SelectSingleNode("DataValueStartIndex"), XmlElement))
            .RowTotalGroupTitle = oNode.SelectSingleNode("RowTotalGroupTitle").InnerText
            .TotalString = oNode.SelectSingleNode("TotalString").InnerText
            .AverageString = oNode.SelectSingleNode("AverageString").InnerText
            .RowAmount = GetXmlNodeInt32Value(CType(oNode.SelectSingleNode("RowAmount"), XmlElement))
            .HasConditionColumn = GetXmlNodeBooleanValue(CType(oNode.SelectSingleNode("HasConditionColumn"), XmlElement))
            'deserialize all sql parameters
            oSubNode = CType(oNode.SelectSingleNode("DataSqlParameters"), XmlElement)
            For iCount = 0 To oSubNode.ChildNodes.Count - 1
                oTemp = SqlParameter.DeSerialize(CType(oSubNode.ChildNodes(iCount), XmlElement))
                .AddDataSqlParameter(oTemp.Name, oTemp.Type, oTemp.Value)
            Next
            'deserialize all column definitions
            oSubNode = CType(oNode.SelectSingleNode("Columns"), XmlElement)
            oColumn = Nothing
            For iCount = 0 To oSubNode.ChildNodes.Count - 1
                oColumn = New TblColumn
                oColumn.DeSerialize(CType(oSubNode.ChildNodes(iCount), XmlElement))
                .AddColumns(oColumn)
            Next
        End With

        Return oTable
    End Function
#End Region

#Region "External Load - Multi-Level Column Header"
    ''' <summary>
    ''' This method is used to serialize parent column header information mainly for dynamica rowload.
    ''' It can be overridden by inherited class to attach extra information.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCrossTabParentHeaderXML() As XmlDocument
        Dim doc As New XmlDocument
        Dim oRoot As XmlElement
        Dim oNode As XmlElement
        Dim iCount As Integer
        Dim oColumn As TblColumn
        Dim oParentColumn As Object
        Dim oColumns As Hashtable = GetColumns()

        doc.LoadXml("<root/>")
        oRoot = doc.DocumentElement
        oNode = AddANode(doc, oRoot, "ColumnCount", Me.m_iColumnCount)

        oNode = AddANode(doc, oRoot, "Columns")
        For iCount = 0 To m_iColumnAmount - 1
            If oColumns.ContainsKey(iCount) Then
                oColumn = CType(oColumns(iCount), TblColumn)
                oNode.InnerXml += oColumn.Serialize().OuterXml

            End If
        Next

        If Me.m_oColumnGroups IsNot Nothing Then
            oNode = AddANode(doc, oRoot, "ColumnGroups")
            For iCount = 0 To Me.m_oColumnGroups.Count - 1
                oParentColumn = Me.m_oColumnGroups(iCount)
                oNode.InnerXml += oParentColumn.Serialize().OuterXml
            Next
        End If

        Return doc
    End Function
    ''' <summary>
    ''' This method is used to deserialize parent column header information for dynamica rowload.
    ''' It can be overridden by inherited class to extract extra information.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Sub SetCrossTabParentHeaderXML(ByRef RNode As System.Xml.XmlElement)
        Dim iCount As Integer
        Dim oNodeList As XmlNodeList
        Dim oColumnGroup As ColumnGroup
        Dim oColumn As TblColumn

        Me.m_iColumnCount = GetXmlNodeInt32Value(CType(RNode.SelectSingleNode("ColumnCount"), XmlElement))
        If RNode.SelectSingleNode("Columns") IsNot Nothing Then
            m_oConvertedColumns = New Hashtable()
            oNodeList = RNode.SelectSingleNode("Columns").SelectNodes("cell")
            For iCount = 0 To oNodeList.Count - 1
                oColumn = New TblColumn()
                oColumn.DeSerialize(CType(oNodeList(iCount), XmlElement))
                Me.m_oConvertedColumns.Add(iCount, oColumn)
            Next

            m_iColumnAmount = m_oConvertedColumns.Count
        End If

        If RNode.SelectSingleNode("ColumnGroups") IsNot Nothing Then
            m_oColumnGroups = New Hashtable()
            oNodeList = RNode.SelectSingleNode("ColumnGroups").SelectNodes("ColumnGroup")
            For iCount = 0 To oNodeList.Count - 1
                oColumnGroup = New ColumnGroup
                oColumnGroup.DeSerialize(CType(oNodeList(iCount), XmlElement))
                Me.m_oColumnGroups.Add(iCount, oColumnGroup)
            Next
        End If
    End Sub

#End Region
    ''' <summary>
    ''' The method shares column hashtable between the table dataset, parent header.
    ''' </summary>
    ''' <returns>column hashable object</returns>
    ''' <remarks></remarks>
    Private Function GetColumns() As Hashtable
        If Not (m_oConvertedColumns Is Nothing) Then
            Return m_oConvertedColumns
        Else
            Select Case m_HeaderPassDataInforBy
                Case ICrossTabTableHeader.PassDataInfor.BySQL 'bySQL
                    GetColumnsFromDataReader()
                Case ICrossTabTableHeader.PassDataInfor.ByDataSet 'byDataset
                    GetColumnsFromDataset()
                Case Else
                    RaiseMessageToEventLog(Albezo.CommonServices.Utility.CPEventSource.Controls, EventLogEntryType.Error, "The value of HeaderPassDataInforBy property is not correct.")
                    Throw New ArgumentException("The value of HeaderPassDataInforBy property is not correct.")
            End Select
            m_iColumnAmount = m_oConvertedColumns.Count

            Return m_oConvertedColumns
        End If

    End Function
    ''' <summary>
    ''' This method is to extract columns from database and assign to respective member variable.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetColumnsFromDataReader()
        Dim oProvider As New CPProviderFactory(System.Configuration.ConfigurationManager.AppSettings("Provider"))
        Dim oConnection As IDbConnection = Nothing
        Dim oCommand As IDbCommand = Nothing
        Dim oReader As IDataReader = Nothing
        Dim iCount As Integer = 0
        Dim oTemplate As TblColumn
        Dim iIndex As Integer
        Dim datacount As Integer
        Dim arrParams(0) As Object
        Dim oSqlParameter As SqlParameter

        Try
            'open connection and create command object
            oConnection = oProvider.CreateConnection(m_sConnectionString)
            oConnection.Open()
            oCommand = oProvider.CreateCommand(Me.m_sHeaderSql, oConnection)
            If m_iHeaderSqlParameter > 0 Then
                For iIndex = 0 To Me.m_oHeaderSqlParameter.Count - 1
                    oSqlParameter = CType(m_oHeaderSqlParameter.Item(iIndex), SqlParameter)
                    oProvider.AddParameter(oCommand, oSqlParameter.Name, oSqlParameter.Type, oSqlParameter.Value)
                Next
            End If
            'retrieve data
            oReader = oCommand.ExecuteReader(CommandBehavior.CloseConnection)
            datacount = 0
            Me.m_oConvertedColumns = New Hashtable
            While oReader.Read
                If (m_iHeaderGroupColumnIndex < 0 And m_iDataColumnTotal.Equals(1)) Or m_iHeaderGroupColumnIndex >= 0 Then
                    For iIndex = 0 To m_oColumns.Count - 1
                        arrParams(0) = m_oColumns(iIndex)
                        oTemplate = CType(Activator.CreateInstance(m_oColumns(iIndex).GetType, arrParams), TblColumn)
                        If oTemplate.PlugInColumn Then
                            SetExternalColumnSqlIndexes(datacount, oTemplate)
                        Else
                            SetInternalColumnSqlIndexes(datacount, oTemplate)
                            oTemplate.CrossTabIndex = datacount
                        End If
                        If m_iHeaderGroupColumnIndex.Equals(-1) Then
                            oTemplate.ID = oReader.GetValue(m_iHeaderLookupColumnIndex).ToString
                            oTemplate.Text = oReader.GetValue(m_iHeaderLookUpColumnTitleIndex).ToString
                        Else
                            oTemplate.ID = oReader.GetValue(m_iHeaderGroupColumnIndex).ToString + oReader.GetValue(m_iHeaderLookupColumnIndex).ToString
                            If m_oColumnGroupTemplate Is Nothing Then
                                oTemplate.Text = oReader.GetValue(m_iHeaderGroupColumnTitleIndex).ToString + oReader.GetValue(m_iHeaderLookUpColumnTitleIndex).ToString
                            Else
                                oTemplate.Text = oReader.GetValue(m_iHeaderLookUpColumnTitleIndex).ToString
                                AddColumnGroup(oReader.GetValue(m_iHeaderGroupColumnIndex).ToString, oReader.GetValue(m_iHeaderGroupColumnTitleIndex).ToString)
                            End If
                        End If
                        oTemplate.CrossTabColumnId = oTemplate.ID & "-" & iIndex.ToString(NumberFormatInfo.InvariantInfo)

                        Me.m_oConvertedColumns.Add(CType(iCount, Object), oTemplate)
                        iCount += 1
                    Next
                ElseIf (m_iHeaderGroupColumnIndex < 0 And m_iDataColumnTotal > 1) Then
                    For iIndex = 0 To m_oColumns.Count - 1
                        arrParams(0) = m_oColumns(iIndex)
                        oTemplate = CType(Activator.CreateInstance(m_oColumns(iIndex).GetType, arrParams), TblColumn)
                        If oTemplate.PlugInColumn Then
                            SetExternalColumnSqlIndexes(datacount, oTemplate)
                        Else
                            SetInternalColumnSqlIndexes(datacount, oTemplate)
                            oTemplate.CrossTabIndex = datacount
                        End If

                        oTemplate.ID = oReader.GetValue(m_iHeaderLookupColumnIndex).ToString
                        oTemplate.CrossTabColumnId = oTemplate.ID & "-" & iIndex.ToString(NumberFormatInfo.InvariantInfo)

                        Me.m_oConvertedColumns.Add(CType(iCount, Object), oTemplate)
                        iCount += 1
                        AddColumnGroup(oTemplate.ID, oReader.GetValue(m_iHeaderLookUpColumnTitleIndex).ToString)
                    Next
                Else
                    RaiseMessageToEventLog(Albezo.CommonServices.Utility.CPEventSource.Controls, EventLogEntryType.Error, "Please check the value of HeaderGroupColumnIndex and DataColumnTotal properties.")
                    Throw New ArgumentException("Please check the value of HeaderGroupColumnIndex and DataColumnTotal properties.")
                End If
                datacount += 1
            End While
            m_iBaseDataColumnCount = m_oConvertedColumns.Count
            'create total column
            CreateRowTotalColumns(iCount)

        Catch ex As Exception
            RaiseErrorToEventLog(Albezo.CommonServices.Utility.CPEventSource.Controls, EventLogEntryType.Error, ex)
            Throw New Exception(ex.Message)
        Finally
            'clean up
            If oReader IsNot Nothing Then
                oReader.Close()
            End If
            If oCommand IsNot Nothing Then
                oCommand.Dispose()
            End If
            If oConnection IsNot Nothing Then
                oConnection.Close()
            End If
            oCommand = Nothing
            oConnection = Nothing
            oReader = Nothing
            oProvider = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' This method is an entry point from the base and inherited class to calculate 
    ''' the total for a column.
    ''' </summary>
    ''' <param name="iNextId">the total number of columns before calculation.</param>
    ''' <remarks></remarks>
    Public Sub CreateRowTotalColumns(ByVal iNextId As Integer)
        Dim iIndex As Integer
        Dim iColumnId As Integer = 1

        For iIndex = 0 To Me.m_oColumns.Count - 1
            If Not Me.m_oColumns(iIndex).RowLevelTotalCalculation = ICrossTabTableHeader.RowLevelTotalCalculationType.None Then
                If Me.m_oColumns(iIndex).RowLevelTotalCalculation = ICrossTabTableHeader.RowLevelTotalCalculationType.Both Then
                    Me.m_oConvertedColumns.Add(iNextId, CreateRowTotalColumn(Me.m_oColumns(iIndex), ICrossTabTableHeader.RowLevelTotalCalculationType.Sum, Me.m_iLastSqlIndex + iColumnId, Me.m_oColumns(iIndex).RowTotalSummaryType, iIndex, "t"))
                    iNextId += 1
                    iColumnId += 1
                    Me.m_oConvertedColumns.Add(iNextId, CreateRowTotalColumn(Me.m_oColumns(iIndex), ICrossTabTableHeader.RowLevelTotalCalculationType.Average, Me.m_iLastSqlIndex + iColumnId, Me.m_oColumns(iIndex).RowTotal2SummaryType, iIndex, "a"))
                Else
                    Me.m_oConvertedColumns.Add(iNextId, CreateRowTotalColumn(Me.m_oColumns(iIndex), CType(Me.m_oColumns(iIndex).RowLevelTotalCalculation, ICrossTabTableHeader.RowLevelTotalCalculationType), Me.m_iLastSqlIndex + iColumnId, Me.m_oColumns(iIndex).RowTotalSummaryType, iIndex, ""))
                End If
                iNextId += 1
                iColumnId += 1
            End If
        Next
    End Sub
    ''' <summary>
    ''' This method is to create column template for row total.
    ''' </summary>
    ''' <param name="oColumnTemplate">column template reference type</param>
    ''' <param name="RowTotalType">row total calculation type</param>
    ''' <param name="index">total sql column index</param>
    ''' <param name="oSummaryLineType">the type of calculation summary type for row total column</param>
    ''' <param name="iSubTitleIndex">the index of calculating a column</param>
    ''' <param name="sSubTitle">a string indicates a sub-title for the column calculating</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateRowTotalColumn(ByRef oColumnTemplate As Object, ByVal RowTotalType As ICrossTabTableHeader.RowLevelTotalCalculationType, ByVal index As Integer, ByVal oSummaryLineType As Object, ByVal iSubTitleIndex As Integer, ByVal sSubTitle As String) As Object
        Dim oColumn As TblColumn
        Dim arrParams(0) As Object

        arrParams(0) = oColumnTemplate
        oColumn = CType(Activator.CreateInstance(oColumnTemplate.GetType, arrParams), TblColumn)
        Select Case RowTotalType
            Case ICrossTabTableHeader.RowLevelTotalCalculationType.Sum
                oColumn.Text = oColumnTemplate.text + m_sTotalString
            Case ICrossTabTableHeader.RowLevelTotalCalculationType.Average
                oColumn.Text = oColumnTemplate.text + m_sAverageString
        End Select
        If oColumn.PlugInColumn Then
            oColumn.TextSqlIndex = CInt(index.ToString(NumberFormatInfo.InvariantInfo))
        Else
            oColumn.TextSqlIndex = index
            oColumn.SetNonLink()
        End If
        oColumn.DecimalPlace = 2
        oColumn.ID = "TotalColumn" & index.ToString(NumberFormatInfo.InvariantInfo)
        oColumn.SummaryType = CType(oSummaryLineType, TblColumn.SummaryTypeStyle)
        oColumn.CrossTabColumnId = "TotalColumn" & iSubTitleIndex.ToString(NumberFormatInfo.InvariantInfo) & sSubTitle
        If (m_iHeaderGroupColumnIndex < 0 And m_iDataColumnTotal > 1) Then
            AddColumnGroup("TotalColumn", m_sRowTotalGroupTitle)
        End If

        Return oColumn
    End Function
    ''' <summary>
    ''' This method is to retrieve the column information from the header dataset.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetColumnsFromDataset()
        Dim datacount As Integer
        Dim iIndex As Integer
        Dim iColumnIndex As Integer
        Dim oTemplate As TblColumn
        Dim arrParams(0) As Object
        Dim odt As DataTable = m_oHeaderDatasetInfor.Tables(0)
        Dim odr As DataRow

        For datacount = 0 To odt.Rows.Count - 1
            If datacount = 0 Then
                Me.m_oConvertedColumns = New Hashtable
            End If
            odr = odt.Rows(datacount)
            If (m_iHeaderGroupColumnIndex < 0 And m_iDataColumnTotal.Equals(1)) Or m_iHeaderGroupColumnIndex >= 0 Then
                For iIndex = 0 To m_oColumns.Count - 1
                    arrParams(0) = m_oColumns(iIndex)
                    oTemplate = CType(Activator.CreateInstance(m_oColumns(iIndex).GetType, arrParams), TblColumn)
                    If oTemplate.PlugInColumn Then
                        SetExternalColumnSqlIndexes(datacount, oTemplate)
                    Else
                        SetInternalColumnSqlIndexes(datacount, oTemplate)
                        oTemplate.CrossTabIndex = datacount
                    End If
                    If m_iHeaderGroupColumnIndex.Equals(-1) Then
                        oTemplate.ID = odr(Me.m_iHeaderLookupColumnIndex).ToString
                        oTemplate.Text = odr(Me.m_iHeaderLookUpColumnTitleIndex).ToString
                    Else
                        oTemplate.ID = odr(m_iHeaderGroupColumnIndex).ToString + odr(m_iHeaderLookupColumnIndex).ToString
                        If m_oColumnGroupTemplate Is Nothing Then
                            oTemplate.Text = odr(m_iHeaderGroupColumnTitleIndex).ToString + odr(m_iHeaderLookUpColumnTitleIndex).ToString
                        Else
                            oTemplate.Text = odr(m_iHeaderLookUpColumnTitleIndex).ToString
                            AddColumnGroup(odr(m_iHeaderGroupColumnIndex).ToString, odr(m_iHeaderGroupColumnTitleIndex).ToString)
                        End If
                    End If
                    oTemplate.CrossTabColumnId = oTemplate.ID & "-" & iIndex.ToString(NumberFormatInfo.InvariantInfo)
                    Me.m_oConvertedColumns.Add(CType(datacount * (Me.m_oColumns.Count) + iIndex, Object), oTemplate)
                Next iIndex
            ElseIf (m_iHeaderGroupColumnIndex < 0 And m_iDataColumnTotal > 1) Then
                For iIndex = 0 To m_oColumns.Count - 1
                    arrParams(0) = m_oColumns(iIndex)
                    oTemplate = CType(Activator.CreateInstance(m_oColumns(iIndex).GetType, arrParams), TblColumn)
                    If oTemplate.PlugInColumn Then
                        SetExternalColumnSqlIndexes(datacount, oTemplate)
                    Else
                        SetInternalColumnSqlIndexes(datacount, oTemplate)
                        oTemplate.CrossTabIndex = datacount
                    End If

                    oTemplate.ID = odr(Me.m_iHeaderLookupColumnIndex).ToString
                    oTemplate.CrossTabColumnId = oTemplate.ID & "-" & iIndex.ToString(NumberFormatInfo.InvariantInfo)
                    Me.m_oConvertedColumns.Add(CType(datacount * (Me.m_oColumns.Count) + iIndex, Object), oTemplate)
                    AddColumnGroup(oTemplate.ID, odr(Me.m_iHeaderLookUpColumnTitleIndex).ToString)
                Next iIndex
            Else
                RaiseMessageToEventLog(Albezo.CommonServices.Utility.CPEventSource.Controls, EventLogEntryType.Error, "Please check the value of HeaderGroupColumnIndex and DataColumnTotal properties.")
                Throw New ArgumentException("Please check the value of HeaderGroupColumnIndex and DataColumnTotal properties.")
            End If
        Next datacount
        m_iBaseDataColumnCount = m_oConvertedColumns.Count
        iColumnIndex = datacount * m_oColumns.Count
        'Create Row Total column
        CreateRowTotalColumns(iColumnIndex)

    End Sub

#Region "Converting Data To DataSet"
    ''' <summary>
    ''' This method returns a dataset object which repreents the table's row and cell information.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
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
    ''' This method converts the data read from a data reader to a dataset.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ConvertToDataSet_ByDatareader() As DataSet
        Dim dsReturn As New DataSet
        Dim oDB As Albezo.CommonServices.DataAccess.DBAccess = Nothing
        Dim oAlParameters As New ArrayList
        Dim oReader As IDataReader = Nothing
        Dim arrParams(0) As Object
        Dim dtColumn As DataTable
        Dim iIndex, index, iloop As Integer
        Dim drNew As DataRow
        Dim drNewCondtion As DataRow = Nothing
        Dim sPrevious As String = String.Empty
        Dim sColName As String = String.Empty
        Dim oSqlParameter As SqlParameter
        Dim RowCount As Integer = 0
        Dim oTblRow As TblRow = New TblRow
        Dim oCell As Object
        Dim oCondtionIndex As New ArrayList
        Dim iOrder As Integer
        Try
            oDB = New DBAccess(Me.m_sConnectionString, "SqlClient")
            'populate the parameters
            If m_iDataSqlParameter > 0 Then
                For iloop = 0 To m_oDataSqlParameter.Count - 1
                    oSqlParameter = CType(m_oDataSqlParameter.Item(iloop), SqlParameter)
                    If oSqlParameter.Type = DbType.String Then
                        oAlParameters.Add(New CPDBParameter(oSqlParameter.Name, oSqlParameter.Type, CType(oSqlParameter.Value.ToString.Replace(Chr(13), String.Empty), System.Object)))
                    Else
                        oAlParameters.Add(New CPDBParameter(oSqlParameter.Name, oSqlParameter.Type, oSqlParameter.Value))
                    End If
                Next
            End If

            m_EQ_TimeStamp = Now
            oReader = oDB.ExecuteReader(Me.m_sDataSql, oAlParameters, System.Data.CommandType.Text, CommandBehavior.CloseConnection, 0)
            m_GH_TimeStamp = Now

            If m_bHasConditionColumn Then
                oTblRow = CType(m_oTableObj.RowColumns, TblRow)
                For iloop = 0 To m_oColumns.Count - 1
                    oCondtionIndex.Add(m_oColumns(iloop).StyleColumnIndex)
                Next
            End If
            'Set and construct the table object
            SetDatasetStructure(oReader, dsReturn)

            dtColumn = dsReturn.Tables(0)
            drNew = dtColumn.NewRow()
            'populate the table with the data
            Dim cols As Integer = oReader.GetSchemaTable().Columns.Count

            While oReader.Read
                If Not (sPrevious.Equals(oReader.GetValue(Me.m_iRowIdColumnIndex).ToString())) Then
                    RowCount += 1
                    If (Me.m_iRowAmount > 0 AndAlso RowCount > Me.m_iRowAmount) Then
                        Exit While
                    End If
                    drNew = dtColumn.NewRow()
                    If Me.m_iDataGroupColumnIndex.Equals(-1) Then
                        sColName = oReader.GetValue(Me.m_iDataLookupColumnIndex).ToString + "-0"
                    Else
                        sColName = oReader.GetValue(Me.m_iDataGroupColumnIndex).ToString + oReader.GetValue(Me.m_iDataLookupColumnIndex).ToString + "-0"
                    End If
                    If m_oColumnHasData.ContainsKey(sColName) Then
                        dtColumn.Rows.Add(drNew)
                    End If
                    'adds zero if specified and if the value is null
                    If m_bUseZeroIfNull Then
                        SetZeroForADataRow(drNew, dtColumn.Columns.Count)
                    End If
                    sPrevious = oReader.GetValue(Me.m_iRowIdColumnIndex).ToString()
                    For iIndex = 0 To Me.m_iRowColumnLength - 1
                        drNew(oReader.GetName(iIndex)) = oReader.GetValue(iIndex)
                    Next

                    If m_bHasConditionColumn Then
                        drNewCondtion = CreateNewConditonRow(dsReturn)
                        For iloop = 0 To oTblRow.Cells.Count - 1
                            oCell = CType(oTblRow.Cells(CType(iloop, Int16)), Object)
                            If oCell.StyleColumnIndex > 0 Then
                                drNewCondtion(oCell.CrossTabSqlIndex) = oReader.GetInt32(oCell.StyleColumnIndex)
                            End If
                        Next
                    End If
                End If
                For index = 0 To Me.m_iDataColumnTotal - 1
                    If Me.m_iDataGroupColumnIndex.Equals(-1) Then
                        sColName = oReader.GetValue(Me.m_iDataLookupColumnIndex).ToString + "-" + index.ToString()
                        If m_oColumnHasData.ContainsKey(sColName) Then
                            If oReader.IsDBNull(Me.m_iDataValueStartIndex + index) Then
                                If m_bUseZeroIfNull Then
                                    drNew(sColName) = 0
                                End If
                            Else
                                m_oColumnHasData(sColName) = True
                                drNew(sColName) = oReader.GetValue(Me.m_iDataValueStartIndex + index)
                                If m_bHasConditionColumn Then
                                    If oCondtionIndex(index) > 0 Then
                                        drNewCondtion(sColName) = oReader.GetInt32(oCondtionIndex(index))
                                    End If
                                End If
                            End If
                        End If
                    Else
                        sColName = oReader.GetValue(Me.m_iDataGroupColumnIndex).ToString + oReader.GetValue(Me.m_iDataLookupColumnIndex).ToString + "-" + index.ToString
                        If m_oColumnHasData.ContainsKey(sColName) Then
                            If (m_bUseZeroIfNull AndAlso oReader.IsDBNull(Me.m_iDataValueStartIndex + index)) Then
                                drNew(sColName) = 0
                            Else
                                If Not oReader.IsDBNull(Me.m_iDataValueStartIndex + index) Then m_oColumnHasData(sColName) = True
                                drNew(sColName) = oReader.GetValue(Me.m_iDataValueStartIndex + index)
                                If m_bHasConditionColumn Then
                                    If oCondtionIndex(index) > 0 Then
                                        drNewCondtion(sColName) = oReader.GetInt32(oCondtionIndex(index))
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End While

            iOrder = 0
            If Me.m_bLoadingSubTable Then
                iOrder = m_iColumnCount
                m_iLastSqlIndex = iOrder * Me.m_oColumns.Count + Me.m_iRowColumnLength - 1
            Else
                iOrder = CInt((CDbl(Me.m_iLastSqlIndex + 1 - Me.m_iRowColumnLength)) / (CDbl(Me.m_oColumns.Count)))
                Me.m_iColumnCount = iOrder
            End If

            RemoveColumnWithNoData(dsReturn)
            'add a callout before return the object
            CalculateRowTotal(dsReturn)

        Catch ex As Exception
            RaiseErrorToEventLog(Albezo.CommonServices.Utility.CPEventSource.Controls, EventLogEntryType.Error, ex)
            Throw New System.Exception(ex.Message, ex.InnerException)
        Finally
            If oReader IsNot Nothing Then
                oReader.Close()
                oReader.Dispose()
                oReader = Nothing
            End If
            If oDB IsNot Nothing Then
                oDB.ReleaseObjects()
                oDB = Nothing
            End If
            oAlParameters = Nothing
        End Try

        Return dsReturn
    End Function
    ''' <summary>
    ''' This method is to convert data to dataset.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ConvertToDataSet_ByDataset() As DataSet
        Dim dsReturn As New DataSet
        Dim arrParams(0) As Object
        Dim datacount, iIndex, index As Integer
        Dim dtColumn As DataTable
        Dim drNew As DataRow
        Dim sPrevious As String = String.Empty
        Dim odrc As DataRowCollection = m_oDataSetInfor.Tables(0).Rows
        Dim odcc As DataColumnCollection = m_oDataSetInfor.Tables(0).Columns
        Dim odr As DataRow
        Dim sColName As String = String.Empty

        SetDatasetStructure(m_oDataSetInfor, dsReturn)
        dtColumn = dsReturn.Tables(0)
        For datacount = 0 To odrc.Count - 1
            odr = odrc(datacount)
            If Not (sPrevious.Equals(CType(odr(Me.m_iRowIdColumnIndex).ToString(), Object))) Then
                drNew = dtColumn.NewRow
                dtColumn.Rows.Add(drNew)
                If Me.m_bUseZeroIfNull Then
                    SetZeroForADataRow(drNew, dtColumn.Columns.Count)
                End If
                sPrevious = (odr(Me.m_iRowIdColumnIndex).ToString)

                For iIndex = 0 To Me.m_iRowColumnLength - 1
                    drNew(odcc(iIndex).ColumnName) = odr(iIndex)
                Next iIndex
                For index = 0 To Me.m_iDataColumnTotal - 1
                    If Me.m_iDataGroupColumnIndex.Equals(-1) Then
                        sColName = odr(Me.m_iDataLookupColumnIndex).ToString + "-" + index.ToString()
                        drNew(sColName) = odr((Me.m_iDataValueStartIndex + index))
                    Else
                        sColName = odr(Me.m_iDataGroupColumnIndex).ToString + odr(Me.m_iDataLookupColumnIndex) + "-" + index.ToString
                        drNew(sColName) = odr((Me.m_iDataValueStartIndex + index))
                    End If
                Next index
            End If
        Next datacount
        RemoveColumnWithNoData(dsReturn)
        'add a callout before return the object
        CalculateRowTotal(dsReturn)
        Return dsReturn
    End Function
#End Region

    ''' <summary>
    ''' This method is used to add a conditon row to handle display of standard anchor
    ''' and display of the anchor settings.
    ''' </summary>
    ''' <param name="oDs"></param>
    Private Function CreateNewConditonRow(ByRef oDs As DataSet) As DataRow
        Dim oDt As DataTable
        Dim oDr As DataRow
        Dim i As Integer

        oDt = oDs.Tables(1)
        oDr = oDt.NewRow()
        For i = 0 To oDt.Columns.Count - 1
            oDr(i) = -1
        Next

        oDt.Rows.Add(oDr)

        Return oDr
    End Function
    ''' <summary>
    ''' This method is used to remove the columns dynamically form a CrossTab table.
    ''' </summary>
    ''' <param name="oDs"></param>
    ''' <remarks></remarks>
    Private Sub RemoveColumnWithNoData(ByRef oDs As DataSet)
        If (Me.m_bExcludeNoDataColumn AndAlso Not m_bLoadingSubTable) Then
            Dim oColumns As DataColumnCollection = oDs.Tables(0).Columns
            Dim oConditionColumns As DataColumnCollection = Nothing
            Dim iLoop As Integer
            Dim sColumnName As String = String.Empty
            Dim oColumnIndex As Hashtable = New Hashtable
            Dim iColumnIndexAdd As Integer
            Dim iColumnIndex As Integer
            Dim iColumnAddIndex As Integer
            Dim iGroupIndex As Integer
            Dim iExcludeGroupTemp As Boolean
            Dim oParent1 As Object
            Dim bLocalLoop As Boolean

            If (m_bHasConditionColumn) Then
                oConditionColumns = oDs.Tables(1).Columns
            End If

            If (m_iHeaderGroupColumnIndex < 0 And m_iDataColumnTotal.Equals(1)) Or m_iHeaderGroupColumnIndex >= 0 Then

                RemoveColumnWithNoData_RemoveColumn(oColumns, oConditionColumns)

            ElseIf (m_iHeaderGroupColumnIndex < 0 And m_iDataColumnTotal > 1) Then
                iGroupIndex = 0
                iColumnAddIndex = 0
                For iLoop = 0 To Me.m_oColumnGroups.Count - 1
                    oParent1 = Me.m_oColumnGroups(iLoop)

                    iColumnIndexAdd = iColumnAddIndex
                    iColumnAddIndex += Me.m_oColumnGroups(iLoop).Columns
                    iExcludeGroupTemp = False
                    bLocalLoop = True
                    For iColumnIndex = iColumnIndexAdd To iColumnAddIndex - 1
                        If (iColumnIndex < m_oColumnNameList.Count) Then
                            sColumnName = CType(m_oColumnNameList(iColumnIndex), String)
                            If m_oColumnHasData.ContainsKey(sColumnName) Then
                                bLocalLoop = False
                                If (CType(m_oColumnHasData(sColumnName), Boolean)) Then
                                    iExcludeGroupTemp = True
                                    Exit For
                                End If

                            End If
                        End If
                    Next
                    If Not bLocalLoop Then
                        For iColumnIndex = iColumnIndexAdd To iColumnAddIndex - 1
                            If (iColumnIndex < m_oColumnNameList.Count) Then
                                sColumnName = CType(m_oColumnNameList(iColumnIndex), String)
                                m_oColumnHasData.Item(sColumnName) = (iExcludeGroupTemp)
                            End If
                        Next
                    End If
                    If (bLocalLoop Or iExcludeGroupTemp) Then
                        oColumnIndex.Add(iGroupIndex, oParent1)
                        iGroupIndex += 1
                    End If

                Next
                Me.m_oColumnGroups = oColumnIndex

                'new function for inner column remove
                RemoveColumnWithNoData_RemoveColumn(oColumns, oConditionColumns)
            Else
                RaiseMessageToEventLog(Albezo.CommonServices.Utility.CPEventSource.Controls, EventLogEntryType.Error, "Please check the value of HeaderGroupColumnIndex and DataColumnTotal properties.")
                Throw New ArgumentException("Please check the value of HeaderGroupColumnIndex and DataColumnTotal properties.")
            End If
        End If
    End Sub
    ''' <summary>
    ''' This is the function to remove column from the CrossTable
    ''' </summary>
    ''' <param name="oDataColumns">the reference of DataColumnCollection</param>
    ''' <param name="oConditionDataColumns">the reference of a DataColumnCollection for condition</param>
    ''' <remarks></remarks>
    Private Sub RemoveColumnWithNoData_RemoveColumn(ByRef oDataColumns As DataColumnCollection, ByRef oConditionDataColumns As DataColumnCollection)
        Dim i As Integer
        Dim sColumnName As String = String.Empty
        Dim iColumnIndex As Integer
        Dim oDataColumn As DataColumn
        Dim oConditionDataColumn As DataColumn = Nothing
        Dim iRemoveColumnCount As Integer

        iRemoveColumnCount = 0
        For i = 0 To m_oColumnNameList.Count - 1
            sColumnName = CStr(m_oColumnNameList(i))
            If (Not m_oColumnHasData(sColumnName) AndAlso oDataColumns.Contains(sColumnName)) Then
                'remove column
                oDataColumn = oDataColumns(sColumnName)
                If (Not oConditionDataColumns Is Nothing) Then
                    oConditionDataColumn = oConditionDataColumns.Item(sColumnName)
                End If

                iColumnIndex = GetColumnIndexFromDataColumnCollection(oDataColumns, oDataColumn)
                If (iColumnIndex > 0 AndAlso oDataColumns.CanRemove(oDataColumn)) Then
                    oDataColumns.Remove(oDataColumn)
                    If (Not oConditionDataColumns Is Nothing) Then
                        oConditionDataColumns.Remove(oConditionDataColumn)
                    End If
                    'adjust SqlIndex
                    AdjustSQLIndex(iColumnIndex)
                    'remove column form collection
                    m_oConvertedColumns.Remove(i)

                    iRemoveColumnCount += 1
                End If
            End If
        Next

        m_iColumnCount = CType(m_iColumnCount - iRemoveColumnCount / m_oColumns.Count, Integer)
    End Sub
    ''' <summary>
    ''' This function is used to adjust SqlIndex in column collection
    ''' </summary>
    ''' <param name="iColumnIndex">the index of column will remove.</param>
    ''' <remarks></remarks>
    Private Sub AdjustSQLIndex(ByVal iColumnIndex As Integer)
        Dim i As Integer
        Dim oColumn As TblColumn

        For i = 0 To Me.ColumnAmount - 1
            If Me.m_oConvertedColumns.ContainsKey(i) Then
                oColumn = CType(Me.m_oConvertedColumns(i), TblColumn)
                If oColumn.TextSqlIndex > iColumnIndex Then
                    oColumn.TextSqlIndex -= 1
                End If

            End If
        Next
    End Sub
    ''' <summary>
    ''' This function is used to find the index of a column.
    ''' </summary>
    ''' <param name="oDataColumns">the reference to DataColumnCollection</param>
    ''' <param name="oDataColumn">the reference to DataColumn</param>
    ''' <returns>the index of column</returns>
    ''' <remarks></remarks>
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
    ''' This method is an entry point to calculate total for each row
    ''' </summary>
    ''' <param name="oDs"></param>
    Private Sub CalculateRowTotal(ByRef oDs As DataSet)
        Dim oDt As DataTable = oDs.Tables(0)
        Dim oDr As DataRow
        Dim datacount, iIndex, index As Integer
        Dim TotalColumnIndex As Integer = 1
        Dim dDecimal As Decimal, iColumnAmount As Integer

        If Me.m_bLoadingSubTable Then
            iColumnAmount = Me.m_iColumnCount
            m_iLastSqlIndex = iColumnAmount * Me.m_oColumns.Count + Me.m_iRowColumnLength - 1
        Else
            iColumnAmount = Me.m_iColumnCount
            m_iLastSqlIndex = iColumnAmount * Me.m_oColumns.Count + Me.m_iRowColumnLength - 1
        End If

        For datacount = 0 To Me.m_oColumns.Count - 1
            If Not Me.m_oColumns(datacount).RowLevelTotalCalculation = ICrossTabTableHeader.RowLevelTotalCalculationType.None Then
                For iIndex = 0 To oDt.Rows.Count - 1
                    oDr = oDt.Rows(iIndex)
                    dDecimal = 0
                    For index = Me.m_iRowColumnLength + datacount To Me.m_iLastSqlIndex Step Me.m_oColumns.Count
                        If Not oDr.IsNull(index) Then
                            dDecimal += oDr(index)
                        End If
                    Next index
                    Select Case CType(Me.m_oColumns(datacount).RowLevelTotalCalculation, ICrossTabTableHeader.RowLevelTotalCalculationType)
                        Case ICrossTabTableHeader.RowLevelTotalCalculationType.Sum
                            oDr("TotalColumn" & datacount.ToString) = dDecimal
                        Case ICrossTabTableHeader.RowLevelTotalCalculationType.Average
                            oDr("TotalColumn" & datacount.ToString) = dDecimal / CDec(iColumnAmount)
                        Case ICrossTabTableHeader.RowLevelTotalCalculationType.Both
                            oDr("TotalColumn" & datacount.ToString & "t") = dDecimal
                            oDr("TotalColumn" & datacount.ToString & "a") = dDecimal / CDec(iColumnAmount)
                        Case Else
                    End Select
                Next iIndex
                TotalColumnIndex += 1

            End If
        Next datacount
    End Sub
    ''' <summary>
    ''' This method is used to replace a null values with zeros.
    ''' It is applied to every DataRow except the frist column.
    ''' </summary>
    ''' <param name="odr"></param>
    ''' <param name="iCount"></param>
    ''' <remarks></remarks>
    Private Sub SetZeroForADataRow(ByRef odr As DataRow, ByVal iCount As Integer)
        Dim i As Integer

        For i = m_iRowColumnLength To iCount - 1
            odr(i) = 0
        Next
    End Sub

#Region "Set up DataSet structure"
    ''' <summary>
    ''' This method is to delegate the right process to the right method to
    ''' set table structure.
    ''' </summary>
    ''' <param name="oReader">IDataReader</param>
    ''' <param name="oDs">DataSet</param>
    ''' <remarks></remarks>
    Private Sub SetDatasetStructure(ByRef oReader As IDataReader, ByRef oDs As DataSet)
        If m_bLoadingSubTable Then
            SetDataSetStructureForDynamicLoad(oReader, oDs)
        Else
            SetDataSetStructureForFirstLoad(oReader, oDs)
        End If
    End Sub

    ''' <summary>
    ''' This procedure is used to construst the table's structure
    ''' </summary>
    ''' <param name="oDs"></param>
    ''' <remarks></remarks>
    Private Sub SetDataSetStructureForFirstLoad(ByRef oReader As IDataReader, ByRef oDs As DataSet)
        Dim dtColumn As New DataTable
        Dim dcNew As DataColumn
        Dim datacount, index As Integer
        Dim oHt As Hashtable = Me.Columns
        Dim columnCount As Integer = Me.m_oColumns.Count
        Dim sCol As String = String.Empty

        'set up the order and crosstabdatacolumns
        For datacount = 0 To m_iRowColumnLength - 1
            dcNew = New DataColumn(oReader.GetName(datacount), oReader.GetFieldType(datacount))
            dtColumn.Columns.Add(dcNew)
        Next datacount
        If oHt IsNot Nothing Then
            For datacount = 0 To Me.m_iBaseDataColumnCount - 1

                If (datacount Mod columnCount = 0) Then
                    For index = 0 To m_iDataColumnTotal - 1
                        sCol = oHt(datacount).Id + "-" + index.ToString(NumberFormatInfo.InvariantInfo)
                        dcNew = New DataColumn(sCol, oReader.GetFieldType(Me.m_iDataValueStartIndex + index))
                        m_oColumnNameList.Add(sCol)
                        m_oColumnHasData.Add(sCol, False)
                        dtColumn.Columns.Add(dcNew)
                    Next
                End If

            Next
            'Add Row Total columns to the package columns of the table
            SetDatasetStructure_AddRowTotal(dtColumn)
        End If

        oDs.Tables.Add(dtColumn)

        If (m_bHasConditionColumn) Then
            SetDatasetStructure_CreateConditionTable(oDs)
        End If
    End Sub
    ''' <summary>
    ''' This method sets the initial table structure for the case opening document.
    ''' </summary>
    ''' <param name="oReader"></param>
    ''' <param name="oDs"></param>
    ''' <remarks></remarks>
    Private Sub SetDataSetStructureForDynamicLoad(ByRef oReader As IDataReader, ByRef oDs As DataSet)
        Dim dtColumn As New DataTable
        Dim dcNew As DataColumn
        Dim index As Integer

        'set up the order and crosstabdatacolumns
        For index = 0 To Me.m_iRowColumnLength - 1
            dcNew = New DataColumn(oReader.GetName(index), oReader.GetFieldType(index))
            dtColumn.Columns.Add(dcNew)
        Next index

        For index = 0 To Me.m_oConvertedColumns.Count - 1
            dcNew = New DataColumn(CStr(m_oConvertedColumns(index).CrossTabColumnId), CPTableUtility.TableColumnTypeToSystemType(CType(m_oConvertedColumns(index).datatype, Tbl.ColumnDataType)))
            Me.m_oColumnNameList.Add(m_oConvertedColumns(index).CrossTabColumnId)
            Me.m_oColumnHasData.Add(m_oConvertedColumns(index).CrossTabColumnId, False)
            dtColumn.Columns.Add(dcNew)
        Next index
        oDs.Tables.Add(dtColumn)

        If (m_bHasConditionColumn) Then
            SetDatasetStructure_CreateConditionTable(oDs)
        End If

    End Sub
    ''' <summary>
    ''' This method is used to add row total column to Dage dataset table
    ''' </summary>
    ''' <param name="oDt">DataTable object</param>
    ''' <remarks></remarks>
    Private Sub SetDatasetStructure_AddRowTotal(ByRef oDt As DataTable)
        Dim dcNew As DataColumn
        Dim datacount As Integer

        For datacount = 0 To Me.m_oColumns.Count - 1
            If Not Me.m_oColumns(datacount).RowLevelTotalCalculation = ICrossTabTableHeader.RowLevelTotalCalculationType.None Then
                If Me.m_oColumns(datacount).RowLevelTotalCalculation = ICrossTabTableHeader.RowLevelTotalCalculationType.Both Then
                    dcNew = New DataColumn("TotalColumn" & datacount.ToString & "t", GetType(Decimal))
                    oDt.Columns.Add(dcNew)
                    dcNew = New DataColumn("TotalColumn" & datacount.ToString & "a", GetType(Decimal))
                    oDt.Columns.Add(dcNew)
                Else
                    dcNew = New DataColumn("TotalColumn" & datacount.ToString, GetType(Decimal))
                    oDt.Columns.Add(dcNew)
                End If
            End If
        Next datacount
    End Sub
    ''' <summary>
    ''' This method is used to set up the table structure dataset by accepting data from albezo.
    ''' </summary>
    ''' <param name="oDs">DataSet object</param>
    ''' <remarks></remarks>
    Private Sub SetDatasetStructure(ByRef oDataset As DataSet, ByRef oDs As DataSet)
        Dim dtColumn As New DataTable
        Dim dcNew As DataColumn
        Dim datacount, index As Integer
        Dim oHt As Hashtable = Me.Columns
        Dim odcc As DataColumnCollection = oDataset.Tables(0).Columns
        Dim columnCount As Integer = Me.m_oColumns.Count

        'set up the order and crosstabdatacolumns
        For datacount = 0 To Me.m_iRowColumnLength - 1
            dcNew = New DataColumn(odcc(datacount).ColumnName, odcc(datacount).DataType)
            dtColumn.Columns.Add(dcNew)
        Next datacount

        For datacount = 0 To (Me.m_iBaseDataColumnCount - 1)

            If (datacount Mod columnCount = 0) Then
                For index = 0 To Me.m_iDataColumnTotal - 1
                    dcNew = New DataColumn(CStr(oHt(datacount).Id + "-" + index.ToString), odcc(Me.m_iDataValueStartIndex + index).DataType)
                    dtColumn.Columns.Add(dcNew)
                Next index
            End If

        Next datacount

        'Add Row Total columns to the package columns of the table
        SetDatasetStructure_AddRowTotal(dtColumn)

        oDs.Tables.Add(dtColumn)

    End Sub

    ''' <summary>
    ''' This method is the data table with condition column 
    ''' </summary>
    ''' <param name="oDs">DataSet object</param>
    ''' <remarks></remarks>
    Private Sub SetDatasetStructure_CreateConditionTable(ByRef oDs As DataSet)
        Dim oDt As DataTable = oDs.Tables(0)
        Dim oDtCondition As New DataTable
        Dim oDcCondition As DataColumn

        Dim oHt As Hashtable = Me.Columns
        Dim columnCount As Integer = Me.m_oColumns.Count
        Dim index As Integer
        Dim sCol As String = String.Empty

        Dim oDc As DataColumn

        oDs.Tables.Add(oDtCondition)

        For index = 0 To oDt.Columns.Count - 1
            oDc = oDt.Columns(index)
            oDcCondition = New DataColumn(oDc.ColumnName, System.Type.GetType("System.Int32"))
            oDtCondition.Columns.Add(oDcCondition)

        Next

    End Sub
#End Region

    ''' <summary>
    ''' For each Column add the appropriate parent column (cell value). In this example in the first pass
    ''' it will add 1997, 1998, and 1999 (cell values), then in the second pass in add the products ie; oDt, or whatever
    ''' and connects the appropriate data members to the appropriate column type (column descriptor) and
    ''' the appropriate column parent.
    ''' </summary>
    ''' <param name="Title"></param>
    ''' <remarks></remarks>
    Private Sub AddColumnGroup(ByVal Id As String, ByVal Title As String)
        Dim oColumnGroup As Object
        Dim arrParams(0) As Object

        If Me.m_oColumnGroupOrderMap Is Nothing Then
            Me.m_oColumnGroupOrderMap = New Hashtable
            Me.m_oColumnGroups = New Hashtable
        End If

        If Not Me.m_oColumnGroupOrderMap.ContainsKey(Id) Then
            Me.m_oColumnGroupOrderMap.Add(Id, Me.m_iColumnGroupOrderMapId)
            arrParams(0) = Me.m_oColumnGroupTemplate
            oColumnGroup = Activator.CreateInstance(Me.m_oColumnGroupTemplate.GetType, arrParams)
            oColumnGroup.Title = Title
            oColumnGroup.Columns = 1
            Me.m_oColumnGroups.Add(Me.m_iColumnGroupOrderMapId, oColumnGroup)
            Me.m_iColumnGroupOrderMapId += 1
        Else
            oColumnGroup = Me.m_oColumnGroups(Me.m_oColumnGroupOrderMap(Id))
            oColumnGroup.Columns += 1
        End If
    End Sub

    ''' <summary>
    ''' This method re-calculates the column amount is caused by application code that
    ''' plug in extra columns.
    ''' </summary>
    ''' <param name="oColumn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetColumnAmount(ByVal oColumn As TblColumn) As Integer
        Dim iReturn As Integer

        If oColumn.PlugInColumn Then
            iReturn = oColumn.SqlIndexes.Split(","c).Length()
        Else
            iReturn = 1
        End If

        Return iReturn
    End Function
    ''' <summary>
    ''' This method is to populate the SqlIndexes property of a column object for plug-in columns.
    ''' It returns false if a recordset does not inlclude the plug-in column information
    ''' </summary>
    ''' <param name="Point"></param>
    ''' <param name="oColumn"></param>
    ''' <remarks></remarks>
    Private Sub SetExternalColumnSqlIndexes(ByVal Point As Integer, ByRef oColumn As TblColumn)
        Dim arrTemp() As String = oColumn.SqlIndexes.Split(","c)
        Dim i As Integer
        Dim iResult As Integer
        Dim sReturn As String = ""

        For i = 0 To arrTemp.Length - 1
            iResult = CType(arrTemp(i), Integer)
            iResult = Me.m_iRowColumnLength + (Point * Me.m_iDataColumnTotal) + iResult - Me.m_iDataValueStartIndex
            SetLastSqlIndex(iResult)
            sReturn = sReturn & iResult.ToString + ","
        Next

        sReturn = sReturn.Substring(0, sReturn.Length() - 1)
        oColumn.SqlIndexes = sReturn

    End Sub
    ''' <summary>
    ''' This method is to populate the TextSqlIndex property of a column object for non extended feature columns.
    ''' </summary>
    ''' <param name="Point"></param>
    ''' <param name="oColumn"></param>
    ''' <remarks></remarks>
    Private Sub SetInternalColumnSqlIndexes(ByVal Point As Integer, ByRef oColumn As TblColumn)
        Dim idx As Integer = oColumn.TextSqlIndex

        idx = Me.m_iRowColumnLength + (Point * Me.m_iDataColumnTotal) + idx - Me.m_iDataValueStartIndex

        oColumn.TextSqlIndex = idx
        SetLastSqlIndex(idx)
    End Sub
    ''' <summary>
    ''' This method is to set the maximum index to get the next available slot to place the total columns
    ''' </summary>
    ''' <param name="textSqlIndex"></param>
    ''' <remarks></remarks>
    Private Sub SetLastSqlIndex(ByVal textSqlIndex As Integer)
        If Me.m_iLastSqlIndex < textSqlIndex Then
            Me.m_iLastSqlIndex = textSqlIndex
        End If
    End Sub
End Class
