' Describes a plug-in table column. Its enums fix the allowed data types, display modes,
' alignment, filter, total, summary and wrap choices, and its properties carry the column's
' settings. Two ToHTML overloads render one cell from either a data reader or a DataRow. Nothing
' here holds state or logic, so implementers decide how the settings shape the HTML.
Namespace CPTable
    Public Interface IPlugInColumn

#Region " Enums "
        ''' <summary>
        ''' Mixes storage types with rendering kinds: the last five values, ColumnProgressBar to
        ''' ColumnFormatedCell, name cell widgets rather than CLR types.
        ''' </summary>
        Enum ColumnDataType
            ColumnTypeBoolean
            ColumnTypeByte
            ColumnTypeChar
            ColumnTypeDateTime
            ColumnTypeDecimal
            ColumnTypeDouble
            ColumnTypeFloat
            ColumnTypeGuid
            ColumnTypeInt16
            ColumnTypeInt32
            ColumnTypeInt64
            ColumnTypeString
            ColumnProgressBar
            ColumnStatusDot
            ColumnVml
            ColumnTextWithImg
            ColumnFormatedCell
        End Enum

        Enum ColumnDisplayType
            Normal
            CheckBox
            YesNo
            TrueFalse
            CheckBoxIcon
            CurrencyFormat
            CheckBoxIconForChecked
        End Enum

        Enum AlignType
            Center
            Left
            Right
        End Enum

        Enum ColumnFilterType
            FilterString
            FilterNumber
            FilterBoolean
            FilterDate
            FilterNone
        End Enum

        Enum ColumnTotalCalcuType
            AutoCalcu
            Customize
            ''' <summary>
            ''' Calculated shares the value 0 with AutoCalcu, so the two can't be told apart at run
            ''' time; Customize is 1.
            ''' </summary>
            Calculated = AutoCalcu
        End Enum

        Enum SummaryType
            None
            FixedString
            Sum
            Avg
        End Enum

        Enum ColumnWrapType
            [Default]
            NoWrap
            WordBreak
        End Enum
#End Region

#Region " Properties "
        Property Id() As String
        Property AllowFilter() As Boolean
        Property ColumnSortable() As Boolean
        Property Hidden() As Boolean
        Property Suppressible() As Boolean
        Property BodyAlign() As AlignType
        Property TitleAlign() As AlignType

        Property Width() As Short
        Property Title() As String
        Property FilterType() As ColumnFilterType

        Property TitleWrap() As ColumnWrapType
        Property ColumnWrap() As ColumnWrapType

        Property TotalCalcuType() As ColumnTotalCalcuType
        Property SummaryLineType() As SummaryType
        Property SummaryString() As String
        ReadOnly Property Sum() As String
        ReadOnly Property Avg() As String

        Property NumDigitsAfterDecimal() As Short
        Property NumbericFormatName() As String

        Property ColumnType() As ColumnDataType
        Property DisplayType() As ColumnDisplayType

        Property SqlIndexes() As String
        Property DisplayCheckAllMenu() As Boolean
        Property CheckedOn1() As Boolean
        Property PresentCheckedIdOnClient() As Boolean

        ''' <summary>
        ''' Inside Namespace CPTable this name resolves to CPTable.ICrossTabTableHeader, not the
        ''' root interface of the same name, so this enum is the CPTable type.
        ''' </summary>
        Property RowLevelTotalCalculation() As ICrossTabTableHeader.RowLevelTotalCalculationType
        Property RowTotalSummaryType() As SummaryType
        Property RowTotal2SummaryType() As SummaryType
#End Region

#Region " Methods "
        ''' <summary>
        ''' Both parameters are ByRef, so an implementation may replace the caller's reader or row
        ''' variable. WidthUnit is -1 when the caller omits it.
        ''' </summary>
        Overloads Function ToHTML(ByRef oReader As IDataReader, Optional WidthUnit As Integer = -1) As String
        Overloads Function ToHTML(ByRef oRow As DataRow, Optional WidthUnit As Integer = -1) As String
#End Region

    End Interface
End Namespace
