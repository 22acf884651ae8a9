' Abstract base for table columns: it holds the settings a table reads through IPlugInColumn, and
' it keeps running totals for a summary line. A derived class supplies the two ToHTML overloads,
' which take a data reader or a DataRow. Within them, CreateCellFrontHTML and CreateCellEndHTML
' wrap the cell markup, and AddToSum adds each value to the total. Sum and Avg read those totals,
' so they only show values after the rows have been rendered through the same instance. The copy
' constructor carries settings from another IPlugInColumn, but the totals start from zero.
Imports Albezo.CommonServices

Namespace CPTable
Public MustInherit Class CPTableColumn
    Implements IPlugInColumn

    ''' <summary>
    ''' Leaves every setting at its field initializer, such as body Left, title Center, CheckedOn1
    ''' True and NumDigitsAfterDecimal -1.
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' Settings come from the source column's interface properties, and running totals are not
    ''' carried over.
    ''' </summary>
    Sub New(ByVal oColumn As IPlugInColumn)
        CreateNewInstance(oColumn)
    End Sub

    ''' <summary>
    ''' Copies the display, filter and summary settings. Id, ColumnType, the three row-total
    ''' settings and SqlIndex are not copied, so a caller that needs them must set them afterwards.
    ''' </summary>
    Protected Sub CreateNewInstance(ByVal oColumn As IPlugInColumn)
        With oColumn
            AllowFilter = .AllowFilter
            BodyAlign = .BodyAlign
            CheckedOn1 = .CheckedOn1
            ColumnSortable = .ColumnSortable
            DisplayCheckAllMenu = .DisplayCheckAllMenu
            DisplayType = .DisplayType
            FilterType = .FilterType
            Hidden = .Hidden
            NumbericFormatName = .NumbericFormatName
            NumDigitsAfterDecimal = .NumDigitsAfterDecimal
            PresentCheckedIdOnClient = .PresentCheckedIdOnClient
            SqlIndexes = .SqlIndexes
            SummaryLineType = .SummaryLineType
            SummaryString = .SummaryString
            Suppressible = .Suppressible
            Title = .Title
            TitleAlign = .TitleAlign
            TotalCalcuType = .TotalCalcuType
            Width = .Width
            ColumnWrap = .ColumnWrap
            TitleWrap = .TitleWrap
        End With
    End Sub

    ''' <summary>
    ''' Returns the same fixed text for every column, whatever its Title or Id.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "PlugInColumn"
    End Function

    ''' <summary>
    ''' Width unit of a cell, the WidthUnit of ToHTML: Table passes its ColumnWidthUnitType
    ''' (Percentage = 0, Pixel = 1).
    ''' </summary>
    Public Enum UnitType As Integer
        Percent = 0
        Pixel = 1
        ''' <summary>
        ''' None makes CreateCellFrontHTML write no width attribute. Any other unmatched value does
        ''' the same, including the ToHTML default of -1.
        ''' </summary>
        None = 2
    End Enum


#Region "Private member variables"
    Private m_sId As String
    Protected m_bAllowFilter As Boolean = False
    Protected m_bColumnSortable As Boolean = False
    Protected m_bHidden As Boolean = False
    Protected m_bSuppressible As Boolean = False
    Protected m_BodyAlign As IPlugInColumn.AlignType = IPlugInColumn.AlignType.Left
    Protected m_TitleAlign As IPlugInColumn.AlignType = IPlugInColumn.AlignType.Center
    ''' <summary>
    ''' Read as percent or pixels, depending on the WidthUnit that the caller passes to
    ''' CreateCellFrontHTML.
    ''' </summary>
    Protected m_iWidth As Short
    Protected m_sTitle As String
    Protected m_TotalCalcuType As IPlugInColumn.ColumnTotalCalcuType
    Protected m_SummaryLineType As IPlugInColumn.SummaryType = IPlugInColumn.SummaryType.NONE
    Protected m_sSummaryString As String
    ''' <summary>
    ''' Separate accumulators for each numeric type. The latest AddToSum call chooses which of them
    ''' Sum and Avg read, while the others keep whatever they held.
    ''' </summary>
    Protected m_iSumInt64 As Int64 = 0
    Protected m_dSumDouble As Double = 0
    Protected m_dSumDecimal As Decimal = 0
    Protected m_sSumSingle As Single = 0
    ''' <summary>
    ''' Type code of the last value added: -1 none yet, 0 Int64, 1 Double, 2 Decimal, 3 Single. Sum
    ''' and Avg switch on it.
    ''' </summary>
    Protected m_SummaryDataType As Short = -1
    ''' <summary>
    ''' -1 means format by m_sNumbericFormatName. Zero or more means format with that many decimal
    ''' places, and the format name is ignored.
    ''' </summary>
    Protected m_iNumDigitsAfterDecimal As Short = -1
    ''' <summary>
    ''' Counts every AddToSum call, whatever its type. It is the divisor for Avg.
    ''' </summary>
    Protected m_iColumnAmount As Integer = 0
    Protected m_sNumbericFormatName As String = String.Empty
    Protected m_ColumnType As IPlugInColumn.ColumnDataType
    Protected m_DisplayType As IPlugInColumn.ColumnDisplayType
    Protected m_sSqlIndexes As String
    Protected m_FilterType As IPlugInColumn.ColumnFilterType
    Protected m_bDisplayCheckAllMenu As Boolean = False
    Protected m_bCheckedOn1 As Boolean = True
    Protected m_PresentCheckedIdOnClient As Boolean = False
    Protected m_ColumnWrap As IPlugInColumn.ColumnWrapType = IPlugInColumn.ColumnWrapType.NoWrap
    Protected m_TitleWrap As IPlugInColumn.ColumnWrapType = IPlugInColumn.ColumnWrapType.Default
    Protected m_RowLevelTotalCalculation As ICrossTabTableHeader.RowLevelTotalCalculationType = ICrossTabTableHeader.RowLevelTotalCalculationType.None
    Protected m_RowTotalSummaryType As IPlugInColumn.SummaryType = IPlugInColumn.SummaryType.NONE
    Protected m_RowTotal2SummaryType As IPlugInColumn.SummaryType = IPlugInColumn.SummaryType.NONE

    ' index to the column within a recordset. this is not saved to the database. only used to improve performance within CPTable.
    Protected m_iSqlIndex As Short = -1

#End Region

#Region "Abstract ToHTML functions"

    ''' <summary>
    ''' Each derived column turns the current reader record or DataRow into cell markup. WidthUnit
    ''' follows the UnitType codes used by CreateCellFrontHTML.
    ''' </summary>
    Public MustOverride Function ToHTML(ByRef oReader As System.Data.IDataReader, Optional ByVal WidthUnit As Integer = -1) As String Implements IPlugInColumn.ToHTML

    Public MustOverride Function ToHTML(ByRef oRow As System.Data.DataRow, Optional ByVal WidthUnit As Integer = -1) As String Implements IPlugInColumn.ToHTML

#End Region

#Region "Properties"
#Region "Updatable Properties"
    Public Property Id() As String Implements IPlugInColumn.Id
        Get
            Return m_sId
        End Get
        Set(ByVal Value As String)
            m_sId = Value
        End Set
    End Property

    Public Property AllowFilter() As Boolean Implements IPlugInColumn.AllowFilter
        Get
            Return m_bAllowFilter
        End Get
        Set(ByVal Value As Boolean)
            m_bAllowFilter = Value
        End Set
    End Property

    Public Property ColumnSortable() As Boolean Implements IPlugInColumn.ColumnSortable
        Get
            Return m_bColumnSortable
        End Get
        Set(ByVal Value As Boolean)
            m_bColumnSortable = Value
        End Set
    End Property

    Public Property Hidden() As Boolean Implements IPlugInColumn.Hidden
        Get
            Return m_bHidden
        End Get
        Set(ByVal Value As Boolean)
            m_bHidden = Value
        End Set
    End Property

    Public Property Suppressible() As Boolean Implements IPlugInColumn.Suppressible
        Get
            Return m_bSuppressible
        End Get
        Set(ByVal Value As Boolean)
            m_bSuppressible = Value
        End Set
    End Property

    Public Property BodyAlign() As IPlugInColumn.AlignType Implements IPlugInColumn.BodyAlign
        Get
            Return m_BodyAlign
        End Get
        Set(ByVal Value As IPlugInColumn.AlignType)
            m_BodyAlign = Value
        End Set
    End Property

    Public Property TitleAlign() As IPlugInColumn.AlignType Implements IPlugInColumn.TitleAlign
        Get
            Return m_TitleAlign
        End Get
        Set(ByVal Value As IPlugInColumn.AlignType)
            m_TitleAlign = Value
        End Set
    End Property

    Public Property Width() As Short Implements IPlugInColumn.Width
        Get
            Return m_iWidth
        End Get
        Set(ByVal Value As Short)
            m_iWidth = Value
        End Set
    End Property

    Public Property Title() As String Implements IPlugInColumn.Title
        Get
            Return m_sTitle
        End Get
        Set(ByVal Value As String)
            m_sTitle = Value
        End Set
    End Property

    Public Property TotalCalcuType() As IPlugInColumn.ColumnTotalCalcuType Implements IPlugInColumn.TotalCalcuType
        Get
            Return m_TotalCalcuType
        End Get
        Set(ByVal Value As IPlugInColumn.ColumnTotalCalcuType)
            m_TotalCalcuType = Value
        End Set
    End Property

    Public Property SummaryLineType() As IPlugInColumn.SummaryType Implements IPlugInColumn.SummaryLineType
        Get
            Return m_SummaryLineType
        End Get
        Set(ByVal Value As IPlugInColumn.SummaryType)
            m_SummaryLineType = Value
        End Set
    End Property

    Public Property SummaryString() As String Implements IPlugInColumn.SummaryString
        Get
            Return m_sSummaryString
        End Get
        Set(ByVal Value As String)
            m_sSummaryString = Value
        End Set
    End Property

    ''' <summary>
    ''' Gated by TotalCalcuType, not by SummaryLineType. A non-Calculated column always shows a
    ''' non-breaking space, and a Calculated column with nothing added shows "0".
    ''' </summary>
    Public ReadOnly Property [Sum]() As String Implements IPlugInColumn.Sum
        Get
            If m_TotalCalcuType = IPlugInColumn.ColumnTotalCalcuType.Calculated Then
                Select Case m_SummaryDataType
                    Case -1
                        Return "0"
                    Case 0
                        ' Example: with NumDigitsAfterDecimal 2, a sum of 1234 goes through the
                        ' digit-count overload. With -1, it goes through the format-name overload.
                        If m_iNumDigitsAfterDecimal > -1 Then
                            Return Utility.CPFormatNumber(m_iSumInt64, m_iNumDigitsAfterDecimal)
                        Else
                            Return Utility.CPFormatNumber(m_iSumInt64, m_sNumbericFormatName)
                        End If
                    Case 1
                        If m_iNumDigitsAfterDecimal > -1 Then
                            Return Utility.CPFormatNumber(m_dSumDouble, m_iNumDigitsAfterDecimal)
                        Else
                            Return Utility.CPFormatNumber(m_dSumDouble, m_sNumbericFormatName)
                        End If
                    Case 2
                        If m_iNumDigitsAfterDecimal > -1 Then
                            Return Utility.CPFormatNumber(m_dSumDecimal, m_iNumDigitsAfterDecimal)
                        Else
                            Return Utility.CPFormatNumber(m_dSumDecimal, m_sNumbericFormatName)
                        End If
                    Case 3
                        If m_iNumDigitsAfterDecimal > -1 Then
                            Return Utility.CPFormatNumber(m_sSumSingle, m_iNumDigitsAfterDecimal)
                        Else
                            Return Utility.CPFormatNumber(m_sSumSingle, m_sNumbericFormatName)
                        End If
                End Select
            Else
                Return "&nbsp;"
            End If

            ' Reached only when m_SummaryDataType holds a code outside -1 to 3, which falls
            ' through the Select.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Gated by SummaryLineType being Avg. It returns a non-breaking space when that is off, when
    ''' nothing was added, or when the count is zero, so the divisions below never divide by zero.
    ''' </summary>
    Public ReadOnly Property Avg() As String Implements IPlugInColumn.Avg
        Get
            If m_SummaryLineType = IPlugInColumn.SummaryType.Avg Then
                If m_iColumnAmount = 0 Then
                    Return "&nbsp;"
                End If
                Select Case m_SummaryDataType
                    Case -1
                        Return "&nbsp;"
                    Case 0      ' INT64 Type
                        If m_iNumDigitsAfterDecimal > -1 Then
                            ' Converting to Decimal keeps the fraction. Example: a sum of 7 over 2
                            ' rows gives 3.5, which is then formatted.
                            Return Utility.CPFormatNumber((CDec(m_iSumInt64) / m_iColumnAmount), m_iNumDigitsAfterDecimal)
                        Else
                            Return Utility.CPFormatNumber((CDec(m_iSumInt64) / m_iColumnAmount), m_sNumbericFormatName)
                        End If
                    Case 1
                        If m_iNumDigitsAfterDecimal > -1 Then
                            ' When one column mixes types, the count includes every row but the
                            ' total comes from one accumulator only. Example: AddToSum(3) then
                            ' AddToSum(2.5R) gives 2.5 / 2 = 1.25.
                            Return Utility.CPFormatNumber(m_dSumDouble / m_iColumnAmount, m_iNumDigitsAfterDecimal)
                        Else
                            Return Utility.CPFormatNumber(m_dSumDouble / m_iColumnAmount, m_sNumbericFormatName)
                        End If
                    Case 2      ' DECIMAL and Money Type
                        If m_iNumDigitsAfterDecimal > -1 Then
                            Return Utility.CPFormatNumber(m_dSumDecimal / m_iColumnAmount, m_iNumDigitsAfterDecimal)
                        Else
                            Return Utility.CPFormatNumber(m_dSumDecimal / m_iColumnAmount, m_sNumbericFormatName)
                        End If
                    Case 3      ' Real Type
                        If m_iNumDigitsAfterDecimal > -1 Then
                            Return Utility.CPFormatNumber(m_sSumSingle / m_iColumnAmount, m_iNumDigitsAfterDecimal)
                        Else
                            Return Utility.CPFormatNumber(m_sSumSingle / m_iColumnAmount, m_sNumbericFormatName)
                        End If
                    Case Else
                        Return Nothing
                End Select
            End If

            Return "&nbsp;"
        End Get
    End Property

    Public Property NumDigitsAfterDecimal() As Short Implements IPlugInColumn.NumDigitsAfterDecimal
        Get
            Return m_iNumDigitsAfterDecimal
        End Get
        Set(ByVal Value As Short)
            m_iNumDigitsAfterDecimal = Value
        End Set
    End Property


    Public Property NumbericFormatName() As String Implements IPlugInColumn.NumbericFormatName
        Get
            Return m_sNumbericFormatName
        End Get
        Set(ByVal Value As String)
            m_sNumbericFormatName = Value
        End Set
    End Property

    Public Property ColumnType() As IPlugInColumn.ColumnDataType Implements IPlugInColumn.ColumnType
        Get
            Return m_ColumnType
        End Get
        Set(ByVal Value As IPlugInColumn.ColumnDataType)
            m_ColumnType = Value
        End Set
    End Property

    Public Property DisplayType() As IPlugInColumn.ColumnDisplayType Implements IPlugInColumn.DisplayType
        Get
            Return m_DisplayType
        End Get
        Set(ByVal Value As IPlugInColumn.ColumnDisplayType)
            m_DisplayType = Value
        End Set
    End Property

    Public Property SqlIndexes() As String Implements IPlugInColumn.SqlIndexes
        Get
            Return m_sSqlIndexes
        End Get
        Set(ByVal Value As String)
            m_sSqlIndexes = Value
        End Set
    End Property

    Public Property FilterType() As IPlugInColumn.ColumnFilterType Implements IPlugInColumn.FilterType
        Get
            Return m_FilterType
        End Get
        Set(ByVal Value As IPlugInColumn.ColumnFilterType)
            m_FilterType = Value
        End Set
    End Property

    Public Property DisplayCheckAllMenu() As Boolean Implements IPlugInColumn.DisplayCheckAllMenu
        Get
            Return m_bDisplayCheckAllMenu
        End Get
        Set(ByVal Value As Boolean)
            m_bDisplayCheckAllMenu = Value
        End Set
    End Property

    Public Property CheckedOn1() As Boolean Implements IPlugInColumn.CheckedOn1
        Get
            Return m_bCheckedOn1
        End Get
        Set(ByVal Value As Boolean)
            m_bCheckedOn1 = Value
        End Set
    End Property

    Public Property PresentCheckedIdOnClient() As Boolean Implements IPlugInColumn.PresentCheckedIdOnClient
        Get
            Return m_PresentCheckedIdOnClient
        End Get
        Set(ByVal Value As Boolean)
            m_PresentCheckedIdOnClient = Value
        End Set
    End Property

    Public Property ColumnWrap() As IPlugInColumn.ColumnWrapType Implements IPlugInColumn.ColumnWrap
        Get
            Return m_ColumnWrap
        End Get
        Set(ByVal Value As IPlugInColumn.ColumnWrapType)
            m_ColumnWrap = Value
        End Set
    End Property

    Public Property TitleWrap() As IPlugInColumn.ColumnWrapType Implements IPlugInColumn.TitleWrap
        Get
            Return m_TitleWrap
        End Get
        Set(ByVal Value As IPlugInColumn.ColumnWrapType)
            m_TitleWrap = Value
        End Set
    End Property

    Public Property RowLevelTotalCalculation() As ICrossTabTableHeader.RowLevelTotalCalculationType Implements IPlugInColumn.RowLevelTotalCalculation
        Get
            Return (m_RowLevelTotalCalculation)
        End Get
        Set(ByVal value As ICrossTabTableHeader.RowLevelTotalCalculationType)
            m_RowLevelTotalCalculation = value
        End Set
    End Property

    Public Property RowTotalSummaryType() As IPlugInColumn.SummaryType Implements IPlugInColumn.RowTotalSummaryType
        Get
            Return (m_RowTotalSummaryType)
        End Get
        Set(ByVal value As IPlugInColumn.SummaryType)
            m_RowTotalSummaryType = value
        End Set
    End Property

    Public Property RowTotal2SummaryType() As IPlugInColumn.SummaryType Implements IPlugInColumn.RowTotal2SummaryType
        Get
            Return (m_RowTotal2SummaryType)
        End Get
        Set(ByVal value As IPlugInColumn.SummaryType)
            m_RowTotal2SummaryType = value
        End Set
    End Property

    ''' <summary>
    ''' Exposed as Integer but stored as Short. CShort throws OverflowException for values outside
    ''' -32768 to 32767.
    ''' </summary>
    Public Property SqlIndex As Integer
        Get
            Return (m_iSqlIndex)
        End Get
        Set(ByVal value As Integer)
            m_iSqlIndex = CShort(value)
        End Set
    End Property

#End Region ' Updatable Properties
#Region "Read only properties"
    ''' <summary>
    ''' Returns True for every instance, so it can serve as a marker that a column derives from this
    ''' base.
    ''' </summary>
    Public ReadOnly Property PlugInColumn() As Boolean
        Get
            Return (True)
        End Get
    End Property

#End Region

#End Region

#Region "Protected Methods"

    ''' <summary>
    ''' Returns only the opening of the cell, with no closing "&gt;". The caller must append that,
    ''' the cell content and CreateCellEndHTML. Example: Width 25, Percent, Left gives "&lt;td
    ''' width='25%'  align='Left'".
    ''' </summary>
    Protected Function CreateCellFrontHTML(ByVal WidthUnit As Integer) As String
        Dim oCellHTML As New System.Text.StringBuilder
        oCellHTML.Append("<td")

        ' WidthUnit is compared against the enum's numeric values, so callers may pass plain
        ' integers: 0 gives percent, 1 gives pixels, and anything else gives no width.
        Select Case WidthUnit
            Case UnitType.Percent
                oCellHTML.Append(" width='")
                oCellHTML.Append(m_iWidth.ToString())
                oCellHTML.Append("%' ")
            Case UnitType.Pixel
                oCellHTML.Append(" width='")
                oCellHTML.Append(m_iWidth.ToString())
                oCellHTML.Append("px' ")
            Case UnitType.None
                ' no sizing clause at all
        End Select

        ' The enum name itself, such as Left or Center, is written as the align value.
        oCellHTML.Append(" align='")
        oCellHTML.Append(m_BodyAlign.ToString())
        oCellHTML.Append("'")

        Return oCellHTML.ToString()
    End Function ' CreateCellFrontHTML(ByVal WidthUnit As Integer) As String

    ''' <summary>
    ''' Closes the cell opened by CreateCellFrontHTML.
    ''' </summary>
    Protected Function CreateCellEndHTML() As String
        Dim oCellHTML As New System.Text.StringBuilder
        oCellHTML.Append("</td>")

        Return oCellHTML.ToString()
    End Function 'CreateCellEndHTML() As String

    ' Splits the column SQL index string by a comma into an array of 
    ' strings, and returns the i's SQL array subscript as a long value.
    ' <param name="i">SQL array subscript index. Zero based.</param>
    Protected Function GetSQLIndex(ByVal i As Integer) As Integer
        ' Don't cache the splited string. the size is fairly small
        ' and the cost of storage will be greater than the cost of 
        ' recomputing it.
        Return CType(m_sSqlIndexes.Split(","c)(i), Integer)

    End Function


    '   Adds to the summary total, and increments the coumn amount
    '   and m_SummaryDataType
    Protected Sub AddToSum(ByVal i As Short)
        ' Each overload sets the type code, adds to its own accumulator and increments the shared
        ' count. Short and Integer widen into the Int64 total, so they share type 0 with Long.
        m_SummaryDataType = 0
        m_iSumInt64 += i
        m_iColumnAmount += 1
    End Sub

    Protected Sub AddToSum(ByVal i As Integer)
        m_SummaryDataType = 0
        m_iSumInt64 += i
        m_iColumnAmount += 1
    End Sub

    ''' <summary>
    ''' The addition is checked Long arithmetic, so a total beyond the Int64 range throws
    ''' OverflowException instead of wrapping.
    ''' </summary>
    Protected Sub AddToSum(ByVal i As Long)
        m_SummaryDataType = 0
        m_iSumInt64 += i
        m_iColumnAmount += 1
    End Sub

    ''' <summary>
    ''' A Double total does not overflow. Large magnitudes become infinity instead.
    ''' </summary>
    Protected Sub AddToSum(ByVal i As Double)
        m_SummaryDataType = 1
        m_dSumDouble = m_dSumDouble + i
        m_iColumnAmount += 1
    End Sub

    ''' <summary>
    ''' Decimal and money values use this overload. Their total throws OverflowException beyond the
    ''' Decimal range.
    ''' </summary>
    Protected Sub AddToSum(ByVal i As Decimal)
        m_SummaryDataType = 2
        m_dSumDecimal = m_dSumDecimal + i
        m_iColumnAmount += 1
    End Sub

    ''' <summary>
    ''' Single has about seven significant digits, so adding many small values to a large total can
    ''' lose the small parts.
    ''' </summary>
    Protected Sub AddToSum(ByVal i As Single)
        m_SummaryDataType = 3
        m_sSumSingle = m_sSumSingle + i
        m_iColumnAmount += 1
    End Sub

#End Region
End Class

End Namespace
