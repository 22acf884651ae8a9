''' <summary>
''' Declares, in the root namespace, the same cross-tab header contract as
''' CPTable.ICrossTabTableHeader, but with its own nested enums and an AddColumns that accepts only
''' TblColumn. Callers set header and data sources, either SQL with a connection string and
''' parameters or DataSets chosen through PassDataInfor, along with the column index positions. They
''' then add columns and call GetDataSet or Serialize. Most settings are write-only; only DataSQL,
''' Columns, ColumnGroups and ColumnAmount can be read. Its enums match the CPTable ones value for
''' value but are distinct types.
''' </summary>
Public Interface ICrossTabTableHeader
#Region "Enums"
    Enum PassDataInfor
        BySQL
        ByDataSet
    End Enum
    Enum RowLevelTotalCalculationType
        None
        Sum
        Average
        Both
    End Enum
#End Region
    WriteOnly Property HeaderSQL() As String
    WriteOnly Property HeaderPassDataInforBy() As ICrossTabTableHeader.PassDataInfor
    WriteOnly Property HeaderDataSetInfor() As DataSet
    WriteOnly Property ColumnGroupTemplate() As Object

    Property DataSQL() As String
    WriteOnly Property DataPassDataInforBy() As ICrossTabTableHeader.PassDataInfor
    WriteOnly Property DataSetInfor() As DataSet

    ReadOnly Property Columns() As Hashtable
    ReadOnly Property ColumnGroups() As Hashtable

    WriteOnly Property HeaderGroupColumnIndex() As Integer
    WriteOnly Property HeaderGroupColumnTitleIndex() As Integer
    WriteOnly Property HeaderLookupColumnIndex() As Integer
    WriteOnly Property HeaderLookUpColumnTitleIndex() As Integer

    WriteOnly Property DataLookupColumnIndex() As Integer
    WriteOnly Property DataGroupColumnIndex() As Integer
    WriteOnly Property DataColumnTotal() As Integer
    WriteOnly Property RowIdColumnIndex() As Integer

    WriteOnly Property RowColumnLength() As Integer
    WriteOnly Property DataValueStartIndex() As Integer

    WriteOnly Property ConnectionString() As String

    WriteOnly Property UseZeroIfNull() As Boolean
    WriteOnly Property ExcludeNoDataColumn() As Boolean
    WriteOnly Property RowAmount() As Integer
    ReadOnly Property ColumnAmount() As Integer

    Function AddColumns(ByVal oColumn As TblColumn) As Boolean
    Function AddSqlParameter(ByVal oParameter As IDataParameter) As Boolean
    Function GetDataSet() As DataSet
    Function Serialize() As System.Xml.XmlDocument

    Overloads Sub AddHeaderSqlParameter(ByVal ParameterName As String, ByVal Type As System.Data.DbType, ByVal Value As Object)
    Overloads Sub AddDataSqlParameter(ByVal ParameterName As String, ByVal Type As System.Data.DbType, ByVal Value As Object)

End Interface
