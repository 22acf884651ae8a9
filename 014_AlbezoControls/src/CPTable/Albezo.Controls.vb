' Holds the nested subTable and Column types of the CPTable Table web control. subTable turns its
' settings, row parameters, columns, SQL parameters, column groups and cross-tab header into an
' XML document. Column holds per-column display, link and summary settings, and it keeps running
' totals that its AddToSum overloads feed and its Sum and Avg properties format. Serialize builds
' a <subtables> root with one <subtable> element per table; when sub tables are enabled it
' recurses and lifts each child's <subtable> elements up to the same root, so nesting is flattened
' into siblings. Several Column setters keep related state consistent: a checkbox display turns
' suppression off, and a progress bar or status dot type creates the matching helper object and
' drops the other.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpUtility
Imports System.Web
Imports Albezo.CommonServices

Namespace CPTable
Partial Public Class Table
    Inherits WebControl
    Implements IWebControl

    Partial Public Class subTable


        ''' <summary>
        ''' Returns a new document whose &lt;subtables&gt; root holds this table's &lt;subtable&gt;
        ''' element followed by the elements of every enabled descendant. AppPath and CurrentFile
        ''' are used only to rewrite the chart and icon URLs. oXmlCrossTabHeaderColumns, when given,
        ''' is copied into this table's element and passed unchanged into each recursive call.
        ''' </summary>
        Public Function Serialize(ByVal AppPath As String, ByVal CurrentFile As String, Optional ByVal oXmlCrossTabHeaderColumns As System.Xml.XmlDocument = Nothing) As System.Xml.XmlDocument
            Dim oXml As New System.Xml.XmlDocument

            ' Every <subtable> element, this table's and those of nested sub tables, ends up
            ' directly under this root.
            oXml.LoadXml("<subtables/>")


            Dim oRoot, oNode, oChildNode As System.Xml.XmlElement


            oRoot = oXml.DocumentElement
            ' AddANode's result is used as the parent for every later setting, so all settings
            ' below are child elements of this one <subtable>. Booleans and strings are passed as
            ' they are, and enum fields go through ToString so their member names are written.
            oNode = Utility.AddANode(oXml, oRoot, "subtable")
            Utility.AddANode(oXml, oNode, "HighlightRow", _bHighlightRow)

            Utility.AddANode(oXml, oNode, "HeadType", _iHeadType.ToString)

            Utility.AddANode(oXml, oNode, "AllowChart", _bAllowChart)
            Utility.AddANode(oXml, oNode, "AllowExportToExcel", Me.m_bAllowExportToExcel)
            ' The three URL settings are passed through GetRelativePathByRootPath with AppPath and
            ' CurrentFile before being written. The other string settings are written as stored.
            Utility.AddANode(oXml, oNode, "ChartURL", GetRelativePathByRootPath(AppPath, CurrentFile, _sChartURL))

            Utility.AddANode(oXml, oNode, "PlusIconURL", GetRelativePathByRootPath(AppPath, CurrentFile, _sPlusIconURL))

            Utility.AddANode(oXml, oNode, "MinusIconURL", GetRelativePathByRootPath(AppPath, CurrentFile, _sMinusIconURL))

            Utility.AddANode(oXml, oNode, "AllowSumLine", _bAllowSumLine)
            Utility.AddANode(oXml, oNode, "ColumnWidthUnit", _iColumnWidthUnit.ToString)
            Utility.AddANode(oXml, oNode, "DisplayTitle", _bDisplayTitle)

            Utility.AddANode(oXml, oNode, "ColumnSortable", _bColumnSortable)
            Utility.AddANode(oXml, oNode, "ColumnResizable", _bColumnResizable)
            Utility.AddANode(oXml, oNode, "ColumnReorderable", _bColumnReorderable)
            Utility.AddANode(oXml, oNode, "TableTitle", _sTableTitle)
            Utility.AddANode(oXml, oNode, "TableAction", _sTableAction)
            Utility.AddANode(oXml, oNode, "DisplayRightMenu", _bDisplayRightMenu)
            Utility.AddANode(oXml, oNode, "ControlId", _sControlId)
            Utility.AddANode(oXml, oNode, "MouseOverStyle", _sMouseOverStyle.ToString)
            Utility.AddANode(oXml, oNode, "DisplayHeader", _bDisplayHeader)
            Utility.AddANode(oXml, oNode, "DifferentSubTableForEachRow", _bDifferentSubTableForEachRow)
            Utility.AddANode(oXml, oNode, "ParentId", _sParentId)
            Utility.AddANode(oXml, oNode, "SQL", _sSQL)
            Utility.AddANode(oXml, oNode, "ConnectionString", _sConnectionString)
            Utility.AddANode(oXml, oNode, "AllowColumnHeaderGroup", _bAllowColumnHeaderGroup)


            ' One Int16 counter is shared by all the loops below, so every count they iterate over
            ' must stay within the Int16 range.
            Dim iCount As Int16



            ' The rowParams element is written even when there are no row parameters, so readers
            ' always find it, possibly empty.
            oChildNode = Utility.AddANode(oXml, oNode, "rowParams")

            ' The bound is the _iRowParamOrder counter, not the collection's size. Entries 0
            ' through _iRowParamOrder - 1 must exist in RowParams and be RowParam instances, or
            ' DirectCast throws InvalidCastException. A count of zero leaves the element empty.
            For iCount = 0 To _iRowParamOrder - 1
                Dim oRowParam As RowParam = DirectCast(RowParams(iCount), RowParam)
                ' Each pass reassigns InnerXml to the old markup plus the new child's OuterXml, so
                ' the accumulated children are reparsed every time. The children keep index order.
                oChildNode.InnerXml = oChildNode.InnerXml & oRowParam.Serialize.OuterXml
            Next
            ' The same rule applies here: the element is always written, and its children are the
            ' first _iColumnParamOrder entries of Columns in index order.
            oChildNode = Utility.AddANode(oXml, oNode, "columns")

            Dim oColumn As Column
            ' The bound is _iColumnParamOrder, so every index below it must hold a Column instance
            ' for the cast to succeed.
            For iCount = 0 To _iColumnParamOrder - 1
                oColumn = DirectCast(Columns(iCount), Column)
                ' Each Column serializes itself. Only its OuterXml text is spliced in, so the
                ' Column's own document is not attached to this one.
                oChildNode.InnerXml = oChildNode.InnerXml & oColumn.Serialize.OuterXml
            Next

            oChildNode = Utility.AddANode(oXml, oNode, "sqlParameters")
            ' The sqlParameters element is written unconditionally; the guard only skips the loop
            ' when the counter is zero or negative.
            If _iSqlParameter > 0 Then
                Dim oSqlParameter As CPTSqlParameter
                For iCount = 0 To _iSqlParameter - 1
                    ' Parameters are read from the _oSqlParameter store by index, and each must be
                    ' a CPTSqlParameter.
                    oSqlParameter = DirectCast(_oSqlParameter(iCount), CPTSqlParameter)
                    oChildNode.InnerXml = oChildNode.InnerXml & oSqlParameter.Serialize.OuterXml
                Next
            End If

            oChildNode = Utility.AddANode(oXml, oNode, "ColumnGroups")
            ' When ColumnGroups is Nothing, the ColumnGroups element stays empty instead of the
            ' loop failing.
            If Not ColumnGroups Is Nothing Then
                For iCount = 0 To ColumnGroups.Count - 1
                    oChildNode.InnerXml += ColumnGroups(iCount).Serialize().OuterXml
                Next

            End If

            ' The CrossTabTable element carries the flag as its value. When the flag is set, the
            ' header goes into a separate sibling element, not inside this one.
            oChildNode = Utility.AddANode(oXml, oNode, "CrossTabTable", _bCrossTabTable)
            If _bCrossTabTable Then
                oChildNode = Utility.AddANode(oXml, oNode, "CrossTabTableHeader")
                ' Only the inner markup of the header document's root is copied. Its root element
                ' is dropped, and its children become children of CrossTabTableHeader.
                oChildNode.InnerXml = _oCrossTabTableheader.Serialize().DocumentElement.InnerXml
            End If

            ' This step does not depend on _bCrossTabTable. Any caller-supplied header columns are
            ' written into this table's element, and the recursion below passes the same document
            ' down to every nested sub table.
            If Not oXmlCrossTabHeaderColumns Is Nothing Then
                oChildNode = Utility.AddANode(oXml, oNode, "CrossTabTableParentHeader")
                oChildNode.InnerXml = oXmlCrossTabHeaderColumns.DocumentElement.InnerXml
            End If

            Utility.AddANode(oXml, oNode, "EnableSubTable", _bEnableSubTable)
            ' EnableSubTable is always written. Children are serialized only when it is true, and
            ' then only the first _iSubTable entries of _oSubTable.
            If _bEnableSubTable Then
                For iCount = 0 To _iSubTable - 1
                    Dim oSubTable As subTable = DirectCast(_oSubTable(iCount), subTable)
                    ' The child's root InnerXml holds its own <subtable> plus its already
                    ' flattened descendants, and all of it is appended under this root. Example:
                    ' table A with child B, where B has child C, yields <subtables> containing the
                    ' A, B and C elements in that depth-first order.
                    oXml.DocumentElement.InnerXml = oXml.DocumentElement.InnerXml & oSubTable.Serialize(AppPath, CurrentFile, oXmlCrossTabHeaderColumns).DocumentElement.InnerXml
                Next

            End If
            Return oXml
        End Function

#Region "Sub Table Property"

        'Make the subTable slim
#End Region


    End Class

    Partial Public Class Column

#Region "Public Property"
        ''' <summary>
        ''' Public field with no setup logic here; CleanUpHoverParam resets it to Nothing.
        ''' </summary>
        Public HoverParam As ColumnHoverParam

        ''' <summary>
        ''' Managed by the ColumnType setter. After that setter runs, at most one of
        ''' ColumnProgressBar and ColumnStatusDot is non-Nothing.
        ''' </summary>
        Public ColumnProgressBar As ProgressBar

        Public ColumnStatusDot As StatusDot

#Region "basic property"
        Private _sId As String
        Private _sCrossTabColumnId As String
        Private _sTitle As String
        Private _iType As Albezo.Controls.CPTable.Table.ColumnDataType
        ''' <summary>
        ''' Stored as Int16 and exposed as Int16 by Order.
        ''' </summary>
        Private _iOrder As Int16
        ''' <summary>
        ''' Stored as Int16 although the SqlIndex property takes and returns Integer.
        ''' </summary>
        Private _iSqlIndex As Int16
        Private _iWidth As Int16
        Private _iTitleAlign As Albezo.Controls.CPTable.Table.AlignType
        Private _iBodyAlign As Albezo.Controls.CPTable.Table.AlignType
        Private _iDisplayType As Albezo.Controls.CPTable.Table.ColumnDisplayType
        Private _bCheckedOn1 As Boolean
        Private _bPresentCheckedIdOnClient As Boolean
        Private _iFilterType As Albezo.Controls.CPTable.Table.ColumnFilterType
        Private _bAllowFilter As Boolean
        ''' <summary>
        ''' Exposed through ColumnDateFormat; no code in this class reads it.
        ''' </summary>
        Private _dFormat As DateFormat
        ''' <summary>
        ''' Sum and Avg read this only when DisplayFormat is empty. Zero or more selects the
        ''' digit-count overload of CPFormatNumber, and -1 or below selects the NumbericFormatName
        ''' overload. A new column holds 0, so the digit overload with zero digits is used until it
        ''' is set.
        ''' </summary>
        Private _iNumDigitsAfterDecimal As Int16
        Private _sNumericFormatName As String
        Private _bDisplayFormatCulturalAware As Boolean
        ''' <summary>
        ''' A non-empty value takes precedence over both the digit count and the named format when
        ''' Sum and Avg format a total.
        ''' </summary>
        Private _sDisplayFormat As String

        Private _sMouseOverStyle As Albezo.Controls.CPTable.Table.CPTableMouseOverStyle
        Private _bSuppressible As Boolean
        Private _bHidden As Boolean
        Private _bLockCheckbox As Boolean
        Private _iLockCheckboxLookupColumn As Integer
        Private _bDisplayCheckAllMenu As Boolean
        ''' <summary>
        ''' Gates Avg: only SummaryLineType.Avg produces a value, and every other type returns a
        ''' non-breaking space.
        ''' </summary>
        Private _iSummaryLineType As Table.SummaryLineType

        ' _sSummaryString is used as portion of a line of JavaScript -- the client-side script
        ' build the SUM property based on row level summary property.
        Private _sSummaryString As String

        'column calc
        Private _iSumType As Integer 'see _iSumType note below
        ''' <summary>
        ''' Four separate accumulators, one per numeric kind. Sum and Avg read only the one named by
        ''' _iSumType, which the last AddToSum call sets.
        ''' </summary>
        Private _iSumInt64 As Int64
        Private _dSumDouble As Double
        Private _dSumDecimal As Decimal
        Private _sSumSingle As Single

        'Note: _iSumType is an indicator of the type of summation that will take place
        'tied to when then column types changes.
        'The value 0 -> long
        'The value 1 -> double
        'The value 2 -> decimal
        'The value 3 -> single
        Private _iColumnAmount As Int32

        ''' <summary>
        ''' Gates Sum: only ColumnTotalCalcuType.SUM produces a formatted total.
        ''' </summary>
        Private _iTotalCalcuType As Table.ColumnTotalCalcuType
        Protected m_ColumnWrap As IPlugInColumn.ColumnWrapType
        Protected m_TitleWrap As IPlugInColumn.ColumnWrapType

        Private _bColumnSortable As Boolean

        Private m_iCrossTabIndex As Integer
        Private _sReportColumnId As String
        Private _sReportLinkIdName As String
        Private m_RowLevelTotalCalculation As ICrossTabTableHeader.RowLevelTotalCalculationType
        ''' <summary>
        ''' Both fields are declared in one statement and have the same type; each has its own
        ''' property.
        ''' </summary>
        Private m_RowTotalSummaryType, m_RowTotal2SummaryType As CPTable.Table.SummaryLineType


        Private m_ColumnLinkType As Table.LinkType
        Private m_sLinkToReportId As String
        Private m_sLinkReportParameterColumnIds As String
        Private m_sLinkReportRuntimeFilterIds As String
        Private m_sLinkReportParametersRuntimeFilterIds As String
        Private m_sLinkReportParameterDRuntimeFilterIds As String
        ''' <summary>
        ''' Exposed through CrossTabSqlIndex, separate from the Int16 SqlIndex field.
        ''' </summary>
        Private m_iCrossTabSqlIndex As Integer
#End Region
#End Region

#Region "Property"


        ''' <summary>
        ''' Get or set the id of a column.
        ''' </summary>
        Public Property Id() As String
            Get
                Return _sId
            End Get
            Set(ByVal value As String)
                _sId = value
            End Set
        End Property

        ''' <summary>
        ''' The index value of the output column in the sql statement.
        ''' </summary>
        Public Property SqlIndex() As Integer
            Get
                ' The Int16 field widens to Integer on return.
                Return _iSqlIndex
            End Get
            Set(ByVal value As Integer)
                ' CType narrows to Int16 and raises OverflowException for values outside -32768 to
                ' 32767.
                _iSqlIndex = CType(value, Int16)
            End Set
        End Property

        ''' <summary>
        ''' The id used on the client side to match the ColumnSelectionDropDown and
        ''' the ColumnSelection Dialog.
        ''' </summary>
        Public Property ReportColumnId() As String
            Get
                Return _sReportColumnId
            End Get
            Set(ByVal value As String)
                _sReportColumnId = value
            End Set
        End Property

        ''' <summary>
        ''' This is used by email/excel export template to build a saved column link.
        ''' The name would include the Id_string/Id_numeric/Id_date
        ''' </summary>
        Public Property ReportLinkIdName() As String
            Get
                Return _sReportLinkIdName
            End Get
            Set(ByVal value As String)
                _sReportLinkIdName = value
            End Set
        End Property

        ''' <summary>
        ''' A constant False on this class; no field backs it.
        ''' </summary>
        Public ReadOnly Property PlugInColumn() As Boolean
            Get
                Return False
            End Get
        End Property


        ''' <summary>
        ''' Get or set a value indicating whether a column is filterable
        ''' </summary>
        Public Property AllowFilter() As Boolean
            Get
                Return _bAllowFilter
            End Get
            Set(ByVal value As Boolean)
                _bAllowFilter = value
            End Set
        End Property

        Public Property ColumnSortable() As Boolean
            Get
                Return _bColumnSortable
            End Get
            Set(ByVal value As Boolean)
                _bColumnSortable = value
            End Set
        End Property

        Public Property TotalCalcuType() As Table.ColumnTotalCalcuType
            Get
                Return _iTotalCalcuType
            End Get
            Set(ByVal value As ColumnTotalCalcuType)
                _iTotalCalcuType = value
            End Set
        End Property


        ''' <summary>
        ''' Returns format sum.
        ''' SumType = -1 -> 0
        ''' SumType = 0 -> Int64 e.g. SDK
        ''' SumType = 1 -> Double e.g. Prj
        ''' SumType = 2 -> Decimal e.g. AB
        ''' SumType = 3 -> Single
        ''' </summary>
        Public ReadOnly Property [Sum]() As String
            Get
                ' Formats the accumulator that the last AddToSum call selected, and only when the
                ' column's TotalCalcuType is SUM. Otherwise it returns the HTML entity &nbsp;,
                ' which renders as a blank cell.
                If Me._iTotalCalcuType = ColumnTotalCalcuType.SUM Then
                    Select Case Me._iSumType
                        ' The -1 code yields a literal zero without formatting.
                        Case -1
                            Return "0"
                        Case 0
                            'Int64
                            If (Me._sDisplayFormat.Length = 0) Then
                                If (Me._iNumDigitsAfterDecimal > -1) Then
                                    Return Utility.CPFormatNumber(Me._iSumInt64, Me._iNumDigitsAfterDecimal)
                                Else
                                    Return Utility.CPFormatNumber(Me._iSumInt64, Me._sNumericFormatName)
                                End If
                            Else
                                ' The third argument passes DisplayFormatCulturalAware along with
                                ' the custom format string.
                                Return Utility.CPFormatNumber(Me._iSumInt64, Me._sDisplayFormat, Me._bDisplayFormatCulturalAware)
                            End If
                        Case 1
                            'Double
                            If (Me._sDisplayFormat.Length = 0) Then
                                If (Me._iNumDigitsAfterDecimal > -1) Then
                                    Return Utility.CPFormatNumber(Me._dSumDouble, Me._iNumDigitsAfterDecimal)
                                Else
                                    Return Utility.CPFormatNumber(Me._dSumDouble, Me._sNumericFormatName)
                                End If
                            Else
                                Return Utility.CPFormatNumber(Me._dSumDouble, Me._sDisplayFormat, Me._bDisplayFormatCulturalAware)
                            End If
                        Case 2
                            'Decimal
                            If (Me._sDisplayFormat.Length = 0) Then
                                If (Me._iNumDigitsAfterDecimal > -1) Then
                                    Return Utility.CPFormatNumber(Me._dSumDecimal, Me._iNumDigitsAfterDecimal)
                                Else
                                    Return Utility.CPFormatNumber(Me._dSumDecimal, Me._sNumericFormatName)
                                End If
                            Else
                                Return Utility.CPFormatNumber(Me._dSumDecimal, Me._sDisplayFormat, Me._bDisplayFormatCulturalAware)
                            End If
                        Case 3
                            'Single
                            If (Me._sDisplayFormat.Length = 0) Then
                                If (Me._iNumDigitsAfterDecimal > -1) Then
                                    Return Utility.CPFormatNumber(Me._sSumSingle, Me._iNumDigitsAfterDecimal)
                                Else
                                    Return Utility.CPFormatNumber(Me._sSumSingle, Me._sNumericFormatName)
                                End If
                            Else
                                Return Utility.CPFormatNumber(Me._sSumSingle, Me._sDisplayFormat, Me._bDisplayFormatCulturalAware)
                            End If
                    End Select
                Else
                    Return "&nbsp;"
                End If
            End Get
        End Property

        Public ReadOnly Property Avg() As String
            Get
                ' This is gated by SummaryLineType, not by TotalCalcuType as Sum is, so a column
                ' can report an average without reporting a sum and the reverse.
                If Me._iSummaryLineType = SummaryLineType.Avg Then

                    ' The divisor check comes before the type switch, so a column that received no
                    ' AddToSum calls returns a blank. Decimal.Divide would otherwise throw
                    ' DivideByZeroException, and the Double and Single branches would produce
                    ' infinity or NaN.
                    If Me._iColumnAmount = 0 Then Return "&nbsp;"
                    Select Case Me._iSumType
                        Case -1
                            'For columns that contain no values.
                            Return "&nbsp;"
                        Case 0
                            'Int64
                            If (Me._sDisplayFormat.Length = 0) Then
                                If (Me._iNumDigitsAfterDecimal > -1) Then
                                    ' The Int64 total and the count are converted to Decimal so
                                    ' the mean keeps its fraction. Example: total 7 over 2 values
                                    ' gives 3.5, not an integer result.
                                    Return Utility.CPFormatNumber(Decimal.Divide(New Decimal(Me._iSumInt64), New Decimal(Me._iColumnAmount)), Me._iNumDigitsAfterDecimal)
                                Else
                                    Return Utility.CPFormatNumber(Decimal.Divide(New Decimal(Me._iSumInt64), New Decimal(Me._iColumnAmount)), Me._sNumericFormatName)
                                End If
                            Else
                                Return Utility.CPFormatNumber(Decimal.Divide(New Decimal(Me._iSumInt64), New Decimal(Me._iColumnAmount)), Me._sDisplayFormat, Me._bDisplayFormatCulturalAware)
                            End If
                        Case 1
                            'Double
                            If (Me._sDisplayFormat.Length = 0) Then
                                If (Me._iNumDigitsAfterDecimal > -1) Then
                                    ' Dividing a Double by the Int32 count with / gives a Double.
                                    Return Utility.CPFormatNumber(Me._dSumDouble / Me._iColumnAmount, Me._iNumDigitsAfterDecimal)
                                Else
                                    Return Utility.CPFormatNumber(Me._dSumDouble / Me._iColumnAmount, Me._sNumericFormatName)
                                End If
                            Else
                                Return Utility.CPFormatNumber(Me._dSumDouble / Me._iColumnAmount, Me._sDisplayFormat, Me._bDisplayFormatCulturalAware)
                            End If
                        Case 2
                            'Decimal
                            If (Me._sDisplayFormat.Length = 0) Then
                                If (Me._iNumDigitsAfterDecimal > -1) Then
                                    ' The Decimal total is divided by the count converted to
                                    ' Decimal, which keeps Decimal precision.
                                    Return Utility.CPFormatNumber(Decimal.Divide(Me._dSumDecimal, New Decimal(Me._iColumnAmount)), Me._iNumDigitsAfterDecimal)
                                Else
                                    Return Utility.CPFormatNumber(Decimal.Divide(Me._dSumDecimal, New Decimal(Me._iColumnAmount)), Me._sNumericFormatName)
                                End If
                            Else
                                Return Utility.CPFormatNumber(Decimal.Divide(Me._dSumDecimal, New Decimal(Me._iColumnAmount)), Me._sDisplayFormat, Me._bDisplayFormatCulturalAware)
                            End If
                        Case 3
                            'Single
                            If (Me._sDisplayFormat.Length = 0) Then
                                If (Me._iNumDigitsAfterDecimal > -1) Then
                                    ' Dividing a Single by the Int32 count with / gives a Single,
                                    ' so the mean keeps only single precision.
                                    Return Utility.CPFormatNumber(Me._sSumSingle / Me._iColumnAmount, Me._iNumDigitsAfterDecimal)
                                Else
                                    Return Utility.CPFormatNumber(Me._sSumSingle / Me._iColumnAmount, Me._sNumericFormatName)
                                End If
                            Else
                                Return Utility.CPFormatNumber(Me._sSumSingle / Me._iColumnAmount, Me._sDisplayFormat, Me._bDisplayFormatCulturalAware)
                            End If
                    End Select
                Else
                    Return "&nbsp;"
                End If
            End Get
        End Property

        ''' <summary>
        ''' The _sSummaryString is used as portion of a line of JavaScript -- the client-side script
        ''' must build the column summary line based on the summary type selected in the row level.
        ''' </summary>
        Public Property SummaryString() As String
            Get
                Return _sSummaryString

            End Get
            Set(ByVal value As String)
                _sSummaryString = value

            End Set
        End Property

        Public Property SummaryLineType() As Table.SummaryLineType
            Get
                Return _iSummaryLineType
            End Get
            Set(ByVal value As Table.SummaryLineType)
                _iSummaryLineType = value
            End Set
        End Property


        Public Property DisplayCheckAllMenu() As Boolean
            Get
                Return _bDisplayCheckAllMenu
            End Get
            Set(ByVal value As Boolean)
                _bDisplayCheckAllMenu = value
            End Set
        End Property

        Public Property NumbericFormatName() As String
            Get
                Return _sNumericFormatName
            End Get
            Set(ByVal value As String)
                _sNumericFormatName = value
            End Set
        End Property

        Public Property LockCheckboxLookupColumn() As Integer
            Get
                Return _iLockCheckboxLookupColumn
            End Get
            Set(ByVal value As Integer)
                _iLockCheckboxLookupColumn = value
            End Set
        End Property

        Public Property LockCheckbox() As Boolean
            Get
                Return _bLockCheckbox
            End Get
            Set(ByVal value As Boolean)
                _bLockCheckbox = value
            End Set
        End Property


        Public Property Hidden() As Boolean
            Get
                Return _bHidden
            End Get
            Set(ByVal value As Boolean)
                _bHidden = value
            End Set
        End Property

        Public Property Suppressible() As Boolean
            Get
                Return _bSuppressible
            End Get
            Set(ByVal value As Boolean)
                _bSuppressible = value
                ' A checkbox column can never be suppressible; setting True while the display type
                ' is CheckBox stores False.
                If _iDisplayType = ColumnDisplayType.CheckBox Then _bSuppressible = False
            End Set
        End Property


        Public Property MouseOverStyle() As Table.CPTableMouseOverStyle
            Get
                Return _sMouseOverStyle
            End Get
            Set(ByVal value As Table.CPTableMouseOverStyle)
                _sMouseOverStyle = value
            End Set
        End Property


        ''' <summary>
        ''' Get or set the number of digits after decimal of a number in the grid.
        ''' </summary>
        Public Property NumDigitsAfterDecimal() As Int16
            Get
                Return _iNumDigitsAfterDecimal
            End Get
            Set(ByVal value As Int16)
                _iNumDigitsAfterDecimal = value
            End Set
        End Property

        Public Property ColumnDateFormat() As DateFormat
            Get
                Return _dFormat
            End Get
            Set(ByVal value As DateFormat)
                _dFormat = value
            End Set
        End Property

        Public Property FilterType() As Table.ColumnFilterType
            Get
                Return _iFilterType
            End Get
            Set(ByVal value As Table.ColumnFilterType)
                _iFilterType = value
            End Set
        End Property

        Public Property PresentCheckedIdOnClient() As Boolean
            Get
                Return _bPresentCheckedIdOnClient
            End Get
            Set(ByVal value As Boolean)
                _bPresentCheckedIdOnClient = value
            End Set
        End Property

        Public Property CheckedOn1() As Boolean
            Get
                Return _bCheckedOn1
            End Get
            Set(ByVal value As Boolean)
                _bCheckedOn1 = value
            End Set
        End Property

        ''' <summary>
        ''' The display type of a column.
        ''' </summary>
        ''' <value>ColumnDisplayType</value>
        ''' <returns>ColumnDisplayType</returns>
        Public Property DisplayType() As Table.ColumnDisplayType
            Get
                Return _iDisplayType
            End Get
            Set(ByVal value As Table.ColumnDisplayType)
                _iDisplayType = value
                ' Switching to CheckBox clears suppression. Switching away later does not restore
                ' it, so Suppressible must be set again after DisplayType for non-checkbox
                ' columns.
                If value = ColumnDisplayType.CheckBox Then
                    _bSuppressible = False
                End If
            End Set
        End Property

        ''' <summary>
        ''' Row data align left, center or right
        ''' </summary>
        ''' <value>AlignType</value>
        ''' <returns>AlignType</returns>
        Public Property BodyAlign() As Table.AlignType
            Get
                Return _iBodyAlign
            End Get
            Set(ByVal value As Table.AlignType)
                _iBodyAlign = value
            End Set
        End Property


        Public Property TitleAlign() As Table.AlignType
            Get
                Return _iTitleAlign
            End Get
            Set(ByVal value As Table.AlignType)
                _iTitleAlign = value
            End Set
        End Property

        Public Property Width() As Int16
            Get
                Return _iWidth
            End Get
            Set(ByVal value As Int16)
                _iWidth = value
            End Set
        End Property

        Public Property [Order]() As Int16
            Get
                Return _iOrder
            End Get
            Set(ByVal value As Int16)
                _iOrder = value
            End Set
        End Property

        Public Property ColumnType() As Table.ColumnDataType
            Get
                Return _iType
            End Get
            Set(ByVal value As Table.ColumnDataType)
                _iType = value
                ' Each assignment builds a fresh helper for the chosen type, discarding any
                ' existing ProgressBar or StatusDot settings even when the same type is assigned
                ' again. Any other type clears both helpers.
                If value = ColumnDataType.ColumnProgressBar Then
                    ColumnProgressBar = New ProgressBar
                    ColumnStatusDot = Nothing
                ElseIf value = ColumnDataType.ColumnStatusDot Then
                    ColumnStatusDot = New StatusDot
                    ColumnProgressBar = Nothing
                Else
                    ColumnProgressBar = Nothing
                    ColumnStatusDot = Nothing
                End If
            End Set
        End Property

        ''' <summary>
        ''' Column title
        ''' </summary>
        ''' <value>String</value>
        ''' <returns>String</returns>
        Public Property Title() As String
            Get
                Return _sTitle
            End Get
            Set(ByVal value As String)
                _sTitle = value
            End Set
        End Property

        Public Property ColumnWrap() As IPlugInColumn.ColumnWrapType
            Get
                Return m_ColumnWrap
            End Get
            Set(ByVal Value As IPlugInColumn.ColumnWrapType)
                m_ColumnWrap = Value
            End Set
        End Property

        Public Property TitleWrap() As IPlugInColumn.ColumnWrapType
            Get
                Return m_TitleWrap
            End Get
            Set(ByVal Value As IPlugInColumn.ColumnWrapType)
                m_TitleWrap = Value
            End Set
        End Property

        Public Property RowLevelTotalCalculation() As ICrossTabTableHeader.RowLevelTotalCalculationType
            Get
                Return m_RowLevelTotalCalculation
            End Get
            Set(ByVal value As ICrossTabTableHeader.RowLevelTotalCalculationType)
                m_RowLevelTotalCalculation = value
            End Set
        End Property

        Public Property RowTotalSummaryType() As Table.SummaryLineType
            Get
                Return m_RowTotalSummaryType
            End Get
            Set(ByVal value As Table.SummaryLineType)
                m_RowTotalSummaryType = value
            End Set
        End Property

        Public Property RowTotal2SummaryType() As Table.SummaryLineType
            Get
                Return m_RowTotal2SummaryType
            End Get
            Set(ByVal value As Table.SummaryLineType)
                m_RowTotal2SummaryType = value
            End Set
        End Property


        ''' <summary>
        ''' Get or set the report Id of links. 
        ''' </summary>
        Public Property LinkToReportId() As String
            Get
                'LinkType is "LinkToReport" then the parameter is GUID
                'LinkType is "LinkToModule" then the parameter is module id
                'Other LinkType the parameter is URL
                Return m_sLinkToReportId
            End Get
            Set(ByVal value As String)
                ' Empty input is stored as String.Empty. Any other value is passed through
                ' Utility.GuidToString before storing.
                If value.Length < 1 Then
                    m_sLinkToReportId = String.Empty
                Else
                    m_sLinkToReportId = Utility.GuidToString(value)
                End If
            End Set
        End Property

        Public Property LinkReportParameterColumnIds() As String
            Get
                Return m_sLinkReportParameterColumnIds
            End Get
            Set(ByVal value As String)
                ' All four id-list setters pass the value through ValidateIdString before storing
                ' it.
                m_sLinkReportParameterColumnIds = ValidateIdString(value)
            End Set
        End Property

        Public Property LinkReportRuntimeFilterIds() As String
            Get
                Return m_sLinkReportRuntimeFilterIds
            End Get
            Set(ByVal value As String)
                m_sLinkReportRuntimeFilterIds = ValidateIdString(value)
            End Set
        End Property

        Public Property LinkReportParameterSRuntimeFilterIds() As String
            Get
                Return m_sLinkReportParametersRuntimeFilterIds
            End Get
            Set(ByVal value As String)
                m_sLinkReportParametersRuntimeFilterIds = ValidateIdString(value)
            End Set
        End Property

        Public Property LinkReportParameterDRuntimeFilterIds() As String
            Get
                Return m_sLinkReportParameterDRuntimeFilterIds
            End Get
            Set(ByVal value As String)
                m_sLinkReportParameterDRuntimeFilterIds = ValidateIdString(value)
            End Set
        End Property

        Public Property ColumnLinkType() As Table.LinkType
            Get
                Return m_ColumnLinkType
            End Get
            Set(ByVal value As Table.LinkType)
                m_ColumnLinkType = value
            End Set
        End Property

        Public Property CrossTabIndex() As Integer
            Get
                Return m_iCrossTabIndex
            End Get
            Set(ByVal value As Integer)
                m_iCrossTabIndex = value
            End Set
        End Property

        Public Property DisplayFormatCulturalAware() As Boolean
            Get
                Return Me._bDisplayFormatCulturalAware
            End Get
            Set(ByVal value As Boolean)
                Me._bDisplayFormatCulturalAware = value
            End Set
        End Property

        Public Property DisplayFormat() As String
            Get
                Return Me._sDisplayFormat
            End Get
            Set(ByVal value As String)
                Me._sDisplayFormat = value
            End Set
        End Property
        Public Property CrossTabColumnId() As String
            Get
                Return _sCrossTabColumnId

            End Get
            Set(ByVal value As String)
                _sCrossTabColumnId = value
            End Set
        End Property


        Public Property CrossTabSqlIndex() As Integer
            Get
                Return m_iCrossTabSqlIndex
            End Get
            Set(ByVal value As Integer)
                m_iCrossTabSqlIndex = value
            End Set
        End Property


#End Region

#Region "Sub"
        ''' <summary>
        ''' Set to non link for those columns can not be convert to link.
        ''' </summary>
        Public Sub SetNonLink()
            ' Every reset goes through the property setters, so the empty strings are also passed
            ' through ValidateIdString, and LinkToReportId takes its empty-input path.
            ColumnLinkType = LinkType.None
            LinkReportParameterColumnIds = String.Empty
            LinkReportParameterDRuntimeFilterIds = String.Empty
            LinkReportParameterSRuntimeFilterIds = String.Empty
            LinkReportRuntimeFilterIds = String.Empty
            LinkToReportId = String.Empty
            ' The report column id is cleared together with the link settings, so a non-link
            ' column no longer has that client-side id.
            ReportColumnId = String.Empty
        End Sub

        Public Sub CleanUpHoverParam()
            HoverParam = Nothing
        End Sub

        Public Sub AddLinkReportParameterColumn(ByVal ColumnId As String)
            Try
                ' The string is parsed into a Guid and then handed to the Guid overload, which
                ' does the appending.
                AddLinkReportParameterColumn(New Guid(ColumnId))
            Catch ex As Exception
                ' Any failure, including a badly formed or Nothing string, is replaced by an
                ' Exception with this fixed message, and the original exception is not attached.
                Throw New Exception("The ColumnId is not GUID format string.")
            End Try
        End Sub

        Public Sub AddLinkReportParameterColumn(ByVal ColumnId As Guid)
            ' On a new Column the field is Nothing until a setter or SetNonLink assigns it, and
            ' that is treated like an empty list. Ids are kept as one
            ' comma-separated list, and an id already present is appended again.
            If String.IsNullOrEmpty(m_sLinkReportParameterColumnIds) Then
                ' These writes go straight to the field, so unlike the
                ' LinkReportParameterColumnIds setter they skip ValidateIdString.
                m_sLinkReportParameterColumnIds = Utility.GuidToString(ColumnId)
            Else
                Me.m_sLinkReportParameterColumnIds &= "," & Utility.GuidToString(ColumnId)
            End If
        End Sub
        Public Sub SetLinkToReportId(ByVal Guid As Guid)
            ' The Guid text goes through the LinkToReportId setter, so it is run through
            ' Utility.GuidToString like any other non-empty string.
            LinkToReportId = Guid.ToString
        End Sub
#End Region

#Region "Functions"
        ''' <summary>
        ''' Each AddToSum overload adds one value and counts it, and it switches _iSumType to its
        ''' own kind. Mixing kinds splits the totals: AddToSum(5) followed by AddToSum(2.5) leaves
        ''' _iSumType at 1. Sum then reports only the 2.5 in the Double accumulator, while Avg
        ''' divides it by a count of 2.
        ''' </summary>
        Public Sub AddToSum(ByVal i As Int16)
            Me._iSumType = 0
            ' The Int16 value widens into the Int64 total. With VB's default overflow checks, a
            ' total beyond Int64's range raises OverflowException.
            Me._iSumInt64 += i
            Me._iColumnAmount += 1
        End Sub

        ''' <summary>
        ''' Int32 values share the Int64 accumulator with Int16 and Int64 values, so these three
        ''' kinds add together under code 0.
        ''' </summary>
        Public Sub AddToSum(ByVal i As Int32)
            Me._iSumType = 0
            Me._iSumInt64 += i
            Me._iColumnAmount += 1
        End Sub

        ''' <summary>
        ''' This adds directly to the Int64 total, which is where overflow can first occur for very
        ''' large inputs.
        ''' </summary>
        Public Sub AddToSum(ByVal i As Int64)
            Me._iSumType = 0
            Me._iSumInt64 += i
            Me._iColumnAmount += 1
        End Sub

        ''' <summary>
        ''' Double values go to their own accumulator under code 1. Earlier integer values stay in
        ''' the Int64 total, but Sum and Avg will no longer read it.
        ''' </summary>
        Public Sub AddToSum(ByVal i As Double)
            Me._iSumType = 1
            Me._dSumDouble += i
            Me._iColumnAmount += 1
        End Sub

        ''' <summary>
        ''' Decimal values use code 2. Adding past Decimal's range raises OverflowException.
        ''' </summary>
        Public Sub AddToSum(ByVal i As Decimal)
            Me._iSumType = 2
            Me._dSumDecimal += i
            Me._iColumnAmount += 1
        End Sub

        ''' <summary>
        ''' Single values use code 3 and accumulate in single precision, so long runs of additions
        ''' lose low-order digits sooner than the Double accumulator.
        ''' </summary>
        Public Sub AddToSum(ByVal i As Single)
            Me._iSumType = 3
            Me._sSumSingle += i
            Me._iColumnAmount += 1
        End Sub
#End Region

    End Class

End Class

End Namespace
