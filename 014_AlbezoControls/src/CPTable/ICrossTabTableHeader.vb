' Declares the contract a cross-tab table header implements. Callers point it at header and data
' sources, either SQL text with a connection string and parameters or ready DataSets, and give the
' column positions used for grouping, lookup and values. They then add columns and ask for the
' resulting DataSet or an XML serialization. Almost every setting is write-only, so only DataSQL,
' the two Hashtables and ColumnAmount can be read back.
Namespace CPTable
    ''' <summary>
    ''' Same members as Albezo.Controls.ICrossTabTableHeader, but its enums are separate types and
    ''' AddColumns takes Object.
    ''' </summary>
    Public Interface ICrossTabTableHeader
#Region "Enums"
        ''' <summary>
        ''' Chooses where header or data come from. BySQL is 0, so it is also the value of an unset
        ''' field of this type, and ByDataSet is 1.
        ''' </summary>
        Enum PassDataInfor
            BySQL
            ByDataSet
        End Enum
        ''' <summary>
        ''' Read back through IPlugInColumn.RowLevelTotalCalculation. Both (3) is its own value, not
        ''' a flag combination of Sum (1) and Average (2).
        ''' </summary>
        Enum RowLevelTotalCalculationType
            None
            Sum
            Average
            Both
        End Enum
#End Region
        WriteOnly Property HeaderSQL() As String
        ''' <summary>
        ''' Refers to this interface's own nested enum, a distinct type from the one in
        ''' Albezo.Controls.
        ''' </summary>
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

        ''' <summary>
        ''' Taking Object lets any column object compile against this member, so checking the
        ''' column's type, if done at all, falls to the implementer.
        ''' </summary>
        Function AddColumns(ByVal oColumn As Object) As Boolean
        Function AddSqlParameter(ByVal oParameter As IDataParameter) As Boolean
        Function GetDataSet() As DataSet
        Function Serialize() As System.Xml.XmlDocument

        ''' <summary>
        ''' Each call takes a name, DbType and value, as an alternative to building an
        ''' IDataParameter for AddSqlParameter.
        ''' </summary>
        Overloads Sub AddHeaderSqlParameter(ByVal ParameterName As String, ByVal Type As System.Data.DbType, ByVal Value As Object)
        Overloads Sub AddDataSqlParameter(ByVal ParameterName As String, ByVal Type As System.Data.DbType, ByVal Value As Object)

    End Interface
End Namespace
