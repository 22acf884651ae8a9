Option Explicit On

Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Xml
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Utility

''' <summary>
''' Table's group column definition
''' </summary>
Public Class ColumnGroup
    ''' <summary>
    ''' Used as the cell's ColumnSpan. The setter does not validate, so zero or negative values
    ''' pass through.
    ''' </summary>
    Private m_iColumns As Integer = 1

    ''' <summary>
    ''' Get or set the column span
    ''' </summary>
    Public Property Columns() As Integer
        Get
            Return m_iColumns
        End Get
        Set(ByVal iValue As Integer)
            m_iColumns = iValue
        End Set
    End Property

    Private m_sTitle As String = String.Empty

    ''' <summary>
    ''' Get or set the group column title
    ''' </summary>
    Public Property Title() As String
        Get
            Return m_sTitle
        End Get
        Set(ByVal value As String)
            m_sTitle = value
        End Set
    End Property
    Private m_iTitleAlign As HorizontalAlign = HorizontalAlign.Center

    ''' <summary>
    ''' Get or set the title's horizontal alignment.
    ''' </summary>
    Public Property TitleAlign() As HorizontalAlign
        Get
            Return m_iTitleAlign
        End Get
        Set(ByVal value As HorizontalAlign)
            m_iTitleAlign = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True only for the parameterless constructor. The other constructors take
    ''' HasBorderBottom, which defaults to False.
    ''' </summary>
    Private m_bBorderBottom As Boolean = True

    Public Property BorderBottom() As Boolean
        Get
            Return m_bBorderBottom
        End Get
        Set(ByVal bBorderBottom As Boolean)
            m_bBorderBottom = bBorderBottom
        End Set
    End Property


    Private m_strToolTip As String = String.Empty

    ''' <summary>
    ''' Get or set tooltip
    ''' </summary>
    Public Property ToolTip() As String
        Get
            Return m_strToolTip
        End Get
        Set(ByVal value As String)
            m_strToolTip = value
        End Set
    End Property

    Private m_NoTitle As Boolean
    Public Property NoTitle() As Boolean
        Get
            Return m_NoTitle
        End Get
        Set(ByVal value As Boolean)
            m_NoTitle = value
        End Set
    End Property

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copy constructor
    ''' </summary>
    Public Sub New(ByVal oColumnGroup As ColumnGroup)
        With oColumnGroup
            Me.BorderBottom = .BorderBottom
            Me.Columns = .Columns
            Me.Title = .Title
            Me.TitleAlign = .TitleAlign
            Me.NoTitle = .NoTitle
            Me.ToolTip = .ToolTip
        End With
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal columns As Integer, Optional HasBorderBottom As Boolean = False)
        Me.Columns = columns
        Me.BorderBottom = HasBorderBottom
    End Sub
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="title"> the title to display</param>
    ''' <param name="columns">the number of columns</param>
    Public Sub New(ByVal title As String, ByVal columns As Integer, Optional HasBorderBottom As Boolean = False)
        Me.Title = title
        Me.Columns = columns
        Me.BorderBottom = HasBorderBottom
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="title"> the title to display</param>
    ''' <param name="columns">the number of columns</param>
    ''' <param name="align">alignment for text</param>
    Public Sub New(ByVal title As String, ByVal columns As Integer, ByVal align As HorizontalAlign, Optional HasBorderBottom As Boolean = False)
        Me.Title = title
        Me.Columns = columns
        Me.TitleAlign = align
        Me.BorderBottom = HasBorderBottom
    End Sub

    ''' <summary>
    ''' Serialize this object's state
    ''' </summary>
    ''' <returns>An XmlDocument that contains this instance's state</returns>
    Public Function Serialize() As XmlDocument
        Dim oXmlDoc As New XmlDocument
        oXmlDoc.LoadXml("<ColumnGroup/>")

        Dim oRootNode As XmlElement = oXmlDoc.DocumentElement

        AddANode(oXmlDoc, oRootNode, "Columns", Me.Columns)
        AddANode(oXmlDoc, oRootNode, "Title", Me.Title)
        AddANode(oXmlDoc, oRootNode, "TitleAlign", Me.TitleAlign.ToString())
        AddANode(oXmlDoc, oRootNode, "BorderBottom", Me.BorderBottom)
        AddANode(oXmlDoc, oRootNode, "Tooltip", Me.ToolTip)
        ' NoTitle is written as "1" or "0", and DeSerialize compares against "1", so any other
        ' text reads back as False.
        AddANode(oXmlDoc, oRootNode, "NoTitle", If(Me.NoTitle, "1", "0"))
        Return oXmlDoc
    End Function

    ''' <summary>
    ''' Restore this object's state to that of the given node.
    ''' </summary>
    ''' <param name="oNode">Reference to an XmlElement that contains a serialized ColumnGroup object.</param>
    Public Sub DeSerialize(ByRef oNode As XmlElement)
        ' Each child element must be present. SelectSingleNode returns Nothing for a missing
        ' element, and reading InnerText then throws NullReferenceException.
        Me.Columns = CType(oNode.SelectSingleNode("Columns").InnerText, Integer)
        Me.Title = oNode.SelectSingleNode("Title").InnerText
        Me.TitleAlign = CType(GetXmlNodeEnumValue(Me.TitleAlign, oNode.SelectSingleNode("TitleAlign")), HorizontalAlign)
        Me.BorderBottom = GetXmlNodeBooleanValue(oNode.SelectSingleNode("BorderBottom"))
        ' The element is named "Tooltip", not "ToolTip". XPath matching is case sensitive, so
        ' this name must match the one written in Serialize.
        Me.ToolTip = oNode.SelectSingleNode("Tooltip").InnerText
        Me.NoTitle = oNode.SelectSingleNode("NoTitle").InnerText = "1"

    End Sub

    ''' <summary>
    ''' Builds a header cell from this group. The "notitle" attribute is added only when NoTitle
    ''' is True, and is absent otherwise.
    ''' </summary>
    Public Function ConvertToTblCell() As TblCell
        Dim cell As New TblCell
        With cell
            .ColumnSpan = Columns
            .Text = Me.Title
            .HorizontalAlign = Me.TitleAlign
            .BorderBottom = Me.BorderBottom
            .ToolTip = Me.ToolTip

            If Me.NoTitle Then
                .Attributes.Add("notitle", "1")
            End If
        End With
        Return cell

    End Function

End Class

''' <summary>
''' common method for tbl and CPGlobalSearchControl
''' </summary>
Public Class CPTableUtility

    ''' <summary>
    ''' check if the data value in the provided object array is null or not, output parameter can be either an object array or dataset
    ''' </summary>
    ''' <param name="oData">the object array or dataset whose data value to be checked</param>
    ''' <param name="bFromDataset">true if oData is a dataset; otherwise, false</param>
    ''' <param name="Index">index of the data in an object to be checked</param>
    ''' <returns>true if the value is null, otherwise false</returns>
    Public Shared Function IsDbNull(ByRef oData As Object, ByVal bFromDataset As Boolean, ByVal Index As Integer) As Boolean
        ' oData is late bound, so IsNull or IsDbNull is resolved at run time. An object
        ' without that member throws MissingMemberException.
        If bFromDataset Then
            Return CType(oData.IsNull(Index), Boolean)
        Else
            Return CType(oData.IsDbNull(Index), Boolean)
        End If
    End Function

    ''' <summary>
    ''' get the value of the given index for the provided object array, output parameter can be either an object array or dataset
    ''' </summary>
    ''' <param name="oData">the object array or dataset whose data value to be obtained</param>
    ''' <param name="bFromDataset">true if oData is a dataset; otherwise, false</param>
    ''' <param name="Index">index of the data in an object to be checked</param>
    ''' <returns>the data value at given index</returns>
    Public Shared Function GetDataValue(ByRef oData As Object, ByVal bFromDataset As Boolean, ByVal Index As Integer) As Object
        If bFromDataset Then
            Return oData.Item(Index)
        Else
            Return oData.GetValue(Index)
        End If
    End Function

    ''' <summary>
    ''' Maps a database column type name to a DbType. Names are matched exactly as given, and
    ''' any name not listed, such as "varchar", maps to DbType.String.
    ''' </summary>
    Public Shared Function GetDBType(ByVal MyType As String) As DbType

        Select Case MyType

            Case "uniqueidentifier"
                Return DbType.Guid
            Case "datetime", "smalldatetime"
                Return DbType.DateTime
            Case "boolean", "bit"
                Return DbType.Boolean
            Case "int"
                Return DbType.Int32
            ' tinyint is widened to Int16 rather than mapped to Byte.
            Case "smallint", "tinyint"
                Return DbType.Int16
            Case "money", "smallmoney"
                Return DbType.Decimal
            Case "float", "real"
                Return DbType.Double
            Case "numeric", "decimal"
                Return DbType.Decimal
            Case "bigint"
                Return DbType.Int64
            Case Else
                Return DbType.String
        End Select

    End Function

    ''' <summary>
    ''' Maps a table column type to the System.Type used for that column. Integer columns map to
    ''' Int64 and unspecified columns map to String.
    ''' </summary>
    Public Shared Function TableColumnTypeToSystemType(ByVal TableColumnType As Tbl.ColumnDataType) As System.Type

        Select Case TableColumnType

            Case Tbl.ColumnDataType.colBoolean
                Return System.Type.GetType("System.Boolean")
            Case Tbl.ColumnDataType.colDate
                Return System.Type.GetType("System.DateTime")
            Case Tbl.ColumnDataType.colInteger
                Return System.Type.GetType("System.Int64")
            Case Tbl.ColumnDataType.colNotSpecified
                Return System.Type.GetType("System.String")
            Case Tbl.ColumnDataType.colNumber
                Return System.Type.GetType("System.Double")
            Case Tbl.ColumnDataType.colString
                Return System.Type.GetType("System.String")

            ' The error is logged before the exception is thrown, so the event log holds the
            ' entry even if a caller catches the exception.
            Case Else
                RaiseMessageToEventLog(CPEventSource.Controls, EventLogEntryType.Error, "Unknown table control column type.")
                Throw New ArgumentException("Unknown table control column type.")
        End Select

    End Function

    ''' <summary>
    ''' Modifies the passed strings in place. Title and action must not be Nothing, because Trim
    ''' would throw. A blank value is replaced with a non-breaking space so its HTML cell still
    ''' renders.
    ''' </summary>
    Public Shared Sub SetTableTitleDisplay(ByRef _sTableTitle As String, ByRef _bDisplayTitle As Boolean, ByRef _sTableAction As String, ByRef _sTableTitleStyle As String)
        'Remove blank string.
        If _sTableTitle.Trim = "" Then _sTableTitle = "&nbsp;"
        If _sTableAction.Trim = "" Then _sTableAction = "&nbsp;"

        ' The style is appended, not replaced. Calling this twice leaves both display rules,
        ' and CSS applies the last one.
        If _bDisplayTitle Then _sTableTitleStyle &= "display:block;" Else _sTableTitleStyle &= "display:none;"
    End Sub

    ''' <summary>
    ''' The year and day are placeholders; day 1 exists in every month. iMonth must be 1 to 12,
    ''' otherwise DateTime throws ArgumentOutOfRangeException. The name follows the current
    ''' culture, so 3 gives "March" under English.
    ''' </summary>
    Public Shared Function GetMonthString(ByVal iMonth As Integer) As String
        Dim dt As New DateTime(2000, iMonth, 1)
        Return dt.ToString("MMMM")
    End Function
End Class


''' <summary>
''' Class which holds SqlParameter data to be used when querying for table rows.
''' </summary>
Public Class CPTSqlParameter
    ''' <summary>
    ''' Name of the SQL parameter.  If the parameter is for a stored procedure, name must begin with '@'.
    ''' </summary>
    Public ParamName As String

    ''' <summary>
    ''' Type of the SQL parameter.
    ''' </summary>
    Public ParamType As DbType

    ''' <summary>
    ''' Value of the SQL parameter.
    ''' </summary>
    Public ParamValue As Object

    ''' <summary>
    ''' Denotes where to get parameter data from;  the row's parameter 
    ''' collection, or the value of one of the row's columns.
    ''' </summary>
    Enum SQLParameterSourceType
        FromRowParameter = 0
        FromColumnValue = 1

    End Enum
    ''' <summary>
    ''' Selects which of ParamSourceDataRowParameterName or ParamSourceDataColumnIndex supplies
    ''' the value.
    ''' </summary>
    Public ParamSourceDataFrom As SQLParameterSourceType = SQLParameterSourceType.FromRowParameter

    ''' <summary>
    ''' The row parameter's name, used to get this parameters value when ParamSourceDataFrom is SQLParameterSourceType.FromRowParameter
    ''' </summary>
    Public ParamSourceDataRowParameterName As String

    ''' <summary>
    ''' The column's index whose value is used as this parm's value when ParamSourceDataFrom is SQLParameterSourceType.FromColumnValue.
    ''' </summary>
    Public ParamSourceDataColumnIndex As Integer

    ''' <summary>
    ''' For page driven tables this indicates where this paramter comes from. 0 is the main table, 1 or 2 refers to linked table depth levels.
    ''' </summary>
    ''' <remarks>Defaults to 0. Relates to ParamSourceDataRowParameterName and ParamSourceDataColumnIndex.</remarks>
    Public ParamSourceLevel As Int16 = 0

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal pName As String, ByVal pType As DbType, ByVal pValue As Object)
        ParamName = pName
        ParamType = pType
        ParamValue = pValue

    End Sub

    ''' <summary>
    ''' Serialize this object's state
    ''' </summary>
    ''' <returns>An XmlDocument that contains this instance's state</returns>
    Public Function Serialize() As XmlDocument
        Dim oXmlDoc As New XmlDocument
        oXmlDoc.LoadXml("<sqlParameter/>")

        Dim oRootNode As XmlElement = oXmlDoc.DocumentElement
        AddANode(oXmlDoc, oRootNode, "name", ParamName)
        AddANode(oXmlDoc, oRootNode, "type", ParamType.ToString)
        ' Both ColumnIndex and RowParamName are always written, and the one not used by
        ' ParamSourceDataFrom is left empty.
        If ParamSourceDataFrom = SQLParameterSourceType.FromColumnValue Then
            'Column index
            AddANode(oXmlDoc, oRootNode, "ColumnIndex", ParamSourceDataColumnIndex.ToString())
            AddANode(oXmlDoc, oRootNode, "RowParamName", "")
        Else
            'Column index empty
            AddANode(oXmlDoc, oRootNode, "ColumnIndex", "")
            AddANode(oXmlDoc, oRootNode, "RowParamName", ParamSourceDataRowParameterName)
        End If
        AddANode(oXmlDoc, oRootNode, "ParamSourceLevel", ParamSourceLevel.ToString)
        ' The value element is written only when ParamValue is not Nothing.
        If Not ParamValue Is Nothing Then
            Select Case ParamType
                Case DbType.Guid
                    ' Guids are written upper case and wrapped in braces, for example "{" &
                    ' "ABC..." & "}".
                    AddANode(oXmlDoc, oRootNode, "value", "{" & ParamValue.ToString.ToUpper() & "}")
                Case Else
                    AddANode(oXmlDoc, oRootNode, "value", ParamValue.ToString())

            End Select
        End If

        Return oXmlDoc
    End Function

    ''' <summary>
    ''' Restore this object's state to that of the given node.
    ''' </summary>
    ''' <param name="oNode">Reference to an XmlElement that contains a serialized CPTSqlParameter object.</param>
    Public Sub DeSerialize(ByRef oNode As XmlElement)
        ParamName = oNode.SelectSingleNode("name").InnerText
        ' The type is stored as the enum member name produced by ToString, for example
        ' "Int32".
        ParamType = CType(GetXmlNodeEnumValue(ParamType, oNode.SelectSingleNode("type")), DbType)

        Dim sColumnIndex As String = oNode.SelectSingleNode("ColumnIndex").InnerText
        If sColumnIndex = String.Empty Then
            ParamSourceDataFrom = SQLParameterSourceType.FromRowParameter
            ParamSourceDataRowParameterName = oNode.SelectSingleNode("RowParamName").InnerText
        Else
            ParamSourceDataFrom = SQLParameterSourceType.FromColumnValue
            ParamSourceDataColumnIndex = CType(sColumnIndex, Integer)
        End If

        ' An empty value element becomes DBNull.Value for every type except String, which
        ' keeps the empty string. Writing DBNull.Value gives empty text through ToString, so
        ' it reads back as DBNull here.
        If oNode.SelectSingleNode("value") Is Nothing Then
            ParamValue = Nothing
        ElseIf oNode.SelectSingleNode("value").InnerText = String.Empty AndAlso Not ParamType = DbType.String Then
            ParamValue = DBNull.Value
        Else

            ' Types not listed here, for example DbType.Byte, leave ParamValue unchanged.
            Select Case ParamType

                Case DbType.Boolean
                    ParamValue = GetXmlNodeBooleanValue(oNode.SelectSingleNode("value"))

                Case DbType.Date, DbType.DateTime
                    'The XMLschema stores a date with timezone data affixed
                    'Which we need to remove first.
                    Dim TempDateTime As String = oNode.SelectSingleNode("value").InnerText
                    ' The full text is parsed first so the time of day is kept. If it does not
                    ' parse, only the text before the first space is used. The text is
                    ' converted using the current culture.
                    Dim dtParsed As Date
                    If Date.TryParse(TempDateTime, dtParsed) Then
                        ParamValue = dtParsed
                    Else
                        TempDateTime = TempDateTime.Split(CType(" ", Char))(0)
                        ParamValue = CType(TempDateTime, Date)
                    End If

                Case DbType.Guid

                    If oNode.SelectSingleNode("value").InnerText = String.Empty Then
                        ParamValue = DBNull.Value
                    Else
                        ParamValue = GetGUID(oNode.SelectSingleNode("value").InnerText)

                    End If

                Case DbType.Int16
                    ParamValue = CType(oNode.SelectSingleNode("value").InnerText, Short)

                Case DbType.Int32
                    ParamValue = CType(oNode.SelectSingleNode("value").InnerText, Integer)

                Case DbType.Int64
                    ParamValue = CType(oNode.SelectSingleNode("value").InnerText, Long)

                Case DbType.String
                    ParamValue = oNode.SelectSingleNode("value").InnerText

                Case DbType.Decimal, DbType.Currency
                    ParamValue = CType(oNode.SelectSingleNode("value").InnerText, Decimal)

                Case DbType.Double
                    ParamValue = CType(oNode.SelectSingleNode("value").InnerText, Double)

                Case DbType.Single
                    ParamValue = CType(oNode.SelectSingleNode("value").InnerText, Single)

            End Select
        End If
        ' ParamSourceLevel is read last, after the value, and uses 0 for the main table and 1
        ' or 2 for linked table levels.
        Me.ParamSourceLevel = GetXmlNodeInt16Value(oNode.SelectSingleNode("ParamSourceLevel"))

    End Sub
End Class
