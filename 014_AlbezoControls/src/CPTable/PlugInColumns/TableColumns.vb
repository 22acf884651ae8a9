' Renders individual table cells as HTML for plug-in column types that derive from CPTableColumn,
' each overriding ToHTML for both an IDataReader row and a DataRow. Each ToHTML reads its source
' columns through GetSQLIndex(n) and hands the values to a private CreateCell. CreateCell wraps
' the markup between CreateCellFrontHTML(WidthUnit) and CreateCellEndHTML(), and usually sets
' cpvalue/cpdisvalue attributes alongside the visible text. The two status-dot columns share
' StatusDotUtility, which builds the VML dot markup and copies IStatusDot settings between
' instances. Copy constructors first call CreateNewInstance for the base column settings, and the
' dot types then copy their own dot settings.
#Region " Imports "
Imports System.Data
Imports System.Text
Imports Albezo.Controls.CPTable
Imports Albezo.CommonServices
Imports System.Globalization
Imports Albezo.Controls.CPTable.PlugInColumns
#End Region

Namespace CPTable.PlugInColumns
#Region "FormatedCell"
    ''' <summary>
    ''' Shows a date or decimal cell formatted per row: source column 0 holds the format string, 1
    ''' the value, 2 a data-type code ("DAT" selects date handling, anything else decimal) and 3 a
    ''' culture name.
    ''' </summary>
    Public Class FormatedCell
        Inherits CPTableColumn

        ''' <summary>
        ''' When True, a non-empty format string is applied with CurrentUICulture and the row's
        ''' culture name (column 3) is ignored.
        ''' </summary>
        Private _bCulturalAware As Boolean = False

        Sub New(Optional ByVal bCulturalAware As Boolean = False)
            _bCulturalAware = bCulturalAware
        End Sub

        ''' <summary>
        ''' Copies the base column settings only; _bCulturalAware is not copied and stays at its
        ''' False default.
        ''' </summary>
        Sub New(ByVal oColumn As FormatedCell)
            CreateNewInstance(oColumn)
        End Sub

        ''' <summary>
        ''' Reads all four source columns by position with GetString/GetDateTime/GetDecimal, so each
        ''' must already have the matching type in the reader.
        ''' </summary>
        Public Overrides Function ToHTML(ByRef oReader As System.Data.IDataReader, Optional ByVal WidthUnit As Integer = -1) As String
            Dim strHTML As String
            Dim CellValue As String = String.Empty
            Dim DataType As String = String.Empty
            Dim sCultureName As String = String.Empty
            If Not oReader Is Nothing Then
                CellValue = oReader.GetString(GetSQLIndex(0))
            Else
                CellValue = String.Empty
            End If
            'Get Datatype
            If Not oReader Is Nothing Then
                DataType = oReader.GetString(GetSQLIndex(2))
            Else
                DataType = String.Empty
            End If
            'Get Format
            If Not oReader Is Nothing Then
                sCultureName = oReader.GetString(GetSQLIndex(3))
            Else
                sCultureName = String.Empty
            End If

            'Create the cell
            If DataType = "DAT" Then
                Dim CellTempValue As String
                If Not oReader Is Nothing Then
                    ' The DateTime is turned into a string here and back into a Date by CType at
                    ' the CreateCell call, so the round trip goes through the current culture's
                    ' default date text.
                    CellTempValue = CType(oReader.GetDateTime(GetSQLIndex(1)), String)
                Else
                    CellTempValue = String.Empty
                End If
                strHTML = CreateCell(CellValue, CType(CellTempValue, Date), WidthUnit, DataType, sCultureName)
            Else
                Dim CellTempValue As String
                If Not oReader Is Nothing Then
                    ' As with dates, the decimal goes to a string and is converted back by CType
                    ' before formatting.
                    CellTempValue = CType(oReader.GetDecimal(GetSQLIndex(1)), String)
                Else
                    CellTempValue = String.Empty
                End If
                strHTML = CreateCell(CellValue, CType(CellTempValue, Decimal), WidthUnit, DataType, sCultureName)
            End If

            Return strHTML
        End Function

        ''' <summary>
        ''' Handles DBNull per column: a null format, type or culture becomes an empty string. A
        ''' null value (column 1) yields a blank cell with no cpvalue attribute.
        ''' </summary>
        Public Overrides Function ToHTML(ByRef oRow As System.Data.DataRow, Optional ByVal WidthUnit As Integer = -1) As String
            Dim strHTML As String
            Dim CellValue As String = String.Empty
            Dim DataType As String = String.Empty
            Dim sCultureName As String = String.Empty
            If Not oRow.IsNull(GetSQLIndex(0)) Then
                CellValue = CType(oRow.Item(GetSQLIndex(0)), String)
            Else
                CellValue = String.Empty
            End If
            'Get Datatype
            If Not oRow.IsNull(GetSQLIndex(2)) Then
                DataType = CType(oRow.Item(GetSQLIndex(2)), String)
            Else
                DataType = String.Empty
            End If
            'Get Format
            If Not oRow.IsNull(GetSQLIndex(3)) Then
                sCultureName = CType(oRow.Item(GetSQLIndex(3)), String)
            Else
                sCultureName = String.Empty
            End If

            'Create the cell
            If DataType = "DAT" Then
                Dim CellTempValue As String
                If Not oRow.IsNull(GetSQLIndex(1)) Then
                    CellTempValue = CStr(CDate(oRow.Item(GetSQLIndex(1))))
                    strHTML = CreateCell(CellValue, CType(CellTempValue, Date), WidthUnit, DataType, sCultureName)
                Else
                    CellTempValue = String.Empty
                    ' Blank cell for a null value: cpdisvalue and the visible text are both a
                    ' non-breaking space, and no cpvalue is written.
                    strHTML = CreateCellFrontHTML(WidthUnit) & " class='rowUnderline'  cpdisvalue='&nbsp;'>&nbsp;" & CreateCellEndHTML()
                End If
            Else
                Dim CellTempValue As String
                If Not oRow.IsNull(GetSQLIndex(1)) Then
                    CellTempValue = CStr(CDec(oRow.Item(GetSQLIndex(1))))
                    strHTML = CreateCell(CellValue, CType(CellTempValue, Decimal), WidthUnit, DataType, sCultureName)
                Else
                    CellTempValue = String.Empty
                    strHTML = CreateCellFrontHTML(WidthUnit) & " class='rowUnderline'  cpdisvalue='&nbsp;'>&nbsp;" & CreateCellEndHTML()
                End If
            End If

            Return strHTML
        End Function

        ''' <summary>
        ''' Emits the formatted number three times (cpvalue, cpdisvalue and visible text), each
        ''' produced by a separate CPFormatNumber call with the same arguments, so all three match.
        ''' </summary>
        Private Function CreateCell(ByVal sFormatString As String, ByVal TextValue As Decimal, ByVal WidthUnit As Integer, ByVal sDataType As String, ByVal sCultureName As String) As String
            Dim sb As New Text.StringBuilder
            sb.Append(CreateCellFrontHTML(WidthUnit))
            sb.Append(" class='rowUnderline' ")

            sb.Append(" cpvalue='" & CPFormatNumber(TextValue, sFormatString, _bCulturalAware, sCultureName) & "' ")
            sb.Append(" cpdisvalue='" & CPFormatNumber(TextValue, sFormatString, _bCulturalAware, sCultureName) & "' ")

            sb.Append(">")
            sb.Append(CPFormatNumber(TextValue, sFormatString, _bCulturalAware, sCultureName))

            sb.Append(CreateCellEndHTML())
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Date counterpart of the decimal CreateCell, with the same attribute layout but using
        ''' CPFormatDatetime.
        ''' </summary>
        Private Function CreateCell(ByVal sFormatString As String, ByVal TextValue As Date, ByVal WidthUnit As Integer, ByVal sDataType As String, ByVal sCultureName As String) As String
            Dim sb As New Text.StringBuilder
            sb.Append(CreateCellFrontHTML(WidthUnit))
            sb.Append(" class='rowUnderline' ")
            sb.Append(" cpvalue='" & CPFormatDatetime(TextValue, sFormatString, _bCulturalAware, sCultureName) & "' ")
            sb.Append(" cpdisvalue='" & CPFormatDatetime(TextValue, sFormatString, _bCulturalAware, sCultureName) & "' ")
            sb.Append(">")
            sb.Append(CPFormatDatetime(TextValue, sFormatString, _bCulturalAware, sCultureName))
            sb.Append(CreateCellEndHTML())
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Picks the culture in three steps. An empty format uses the current culture's default
        ''' text, a culture-aware column uses CurrentUICulture with the format, and otherwise a
        ''' CultureInfo is built from the row's culture name, which throws if that name is not a
        ''' recognised culture.
        ''' </summary>
        Private Function CPFormatDatetime(ByVal n As Date, ByVal fs As String, ByVal bCulturalAware As Boolean, ByVal sCultureName As String) As String
            If fs.Length = 0 Then
                Return n.ToString(CultureInfo.CurrentCulture)
            ElseIf bCulturalAware Then
                Return n.ToString(fs, System.Globalization.CultureInfo.CurrentUICulture)
            Else
                Dim currentCulture As CultureInfo = New CultureInfo(sCultureName)
                Return n.ToString(fs, currentCulture)
            End If
        End Function

        ''' <summary>
        ''' Same three-way choice as CPFormatDatetime. For example, value 1234.5 with format "N2"
        ''' and culture name "de-DE" on a non-culture-aware column gives "1.234,50".
        ''' </summary>
        Private Function CPFormatNumber(ByVal n As Decimal, ByVal fs As String, ByVal bCulturalAware As Boolean, ByVal sCultureName As String) As String
            If fs.Length = 0 Then
                Return n.ToString(CultureInfo.CurrentCulture)
            ElseIf bCulturalAware Then
                Return n.ToString(fs, System.Globalization.CultureInfo.CurrentUICulture)
            Else
                Dim currentCulture As CultureInfo = New CultureInfo(sCultureName)
                Return n.ToString(fs, currentCulture)
            End If
        End Function
    End Class
#End Region

#Region "RichTextCell"
    ''' <summary>
    ''' Numeric cell with a coloured background, decided from the value itself on the reader path
    ''' and from a status code in source column 1 on the DataRow path.
    ''' </summary>
    Public Class RichTextCell
        Inherits CPTableColumn

        Sub New()

        End Sub

        Sub New(ByVal oColumn As RichTextCell)
            CreateNewInstance(oColumn)
        End Sub

        ''' <summary>
        ''' Reader path: reads column 0 as a Decimal, with no null check, and colours by value
        ''' thresholds instead of by a status column.
        ''' </summary>
        Public Overrides Function ToHTML(ByRef oReader As System.Data.IDataReader, Optional ByVal WidthUnit As Integer = -1) As String
            Dim CellValue As Decimal = oReader.GetDecimal(GetSQLIndex(0))

            Return CreateCell(CellValue, WidthUnit)
        End Function

        ''' <summary>
        ''' DataRow path: column 0 is the value and column 1 an optional status code. A null value
        ''' still gets its status colour but goes through the DBNull overload, so it is not added to
        ''' the sum.
        ''' </summary>
        Public Overrides Function ToHTML(ByRef oRow As System.Data.DataRow, Optional ByVal WidthUnit As Integer = -1) As String
            Dim strHTML As String
            Dim CellValue As Decimal
            Dim sStatus As String = String.Empty
            If Not oRow.IsNull(GetSQLIndex(0)) Then
                CellValue = CType(oRow.Item(GetSQLIndex(0)), Decimal)
                If Not oRow.IsNull(GetSQLIndex(1)) Then
                    sStatus = CType(oRow.Item(GetSQLIndex(1)), String)
                End If
                strHTML = CreateCell(CellValue, sStatus, WidthUnit)
            Else
                If Not oRow.IsNull(GetSQLIndex(1)) Then
                    sStatus = CType(oRow.Item(GetSQLIndex(1)), String)
                End If
                strHTML = CreateCell(System.DBNull.Value, sStatus, WidthUnit)
            End If

            Return strHTML
        End Function

        ''' <summary>
        ''' Colour bands: a value of 5 or less gives red, over 10 gives lime, and anything between
        ''' gives yellow; for example 7 is yellow and 5 is red. The value is added to the column sum
        ''' before the markup is built.
        ''' </summary>
        Private Function CreateCell(ByVal CellValue As Decimal, ByVal WidthUnit As Integer) As String
            Dim sb As New Text.StringBuilder
            Dim culture As CultureInfo = New CultureInfo("en-US")
            Me.AddToSum(CellValue)
            sb.Append(CreateCellFrontHTML(WidthUnit))
            sb.Append(" class='rowUnderline' ")
            If CellValue <= 5 Then
                sb.Append(" style='BACKGROUND-COLOR: red'")
            ElseIf CellValue > 10 Then
                sb.Append(" style='BACKGROUND-COLOR: lime'")
            Else
                sb.Append(" style='BACKGROUND-COLOR: yellow'")
            End If

            sb.Append(" cpvalue='")
            ' cpvalue uses en-US number text so it does not depend on the server culture, while
            ' cpdisvalue and the visible text use the current culture.
            sb.Append(CellValue.ToString(culture))
            sb.Append("' cpdisvalue='")
            sb.Append(CellValue.ToString)
            sb.Append("'")
            sb.Append(">")
            sb.Append(CellValue.ToString)
            sb.Append(CreateCellEndHTML())
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Status-driven variant: "R", "G" and "Y" map to red, lime and yellow through a
        ''' case-sensitive String.Compare, and any other status, including empty, adds no colour.
        ''' </summary>
        Private Function CreateCell(ByVal CellValue As Decimal, ByVal sStatus As String, ByVal WidthUnit As Integer) As String
            Dim sb As New Text.StringBuilder
            Dim culture As CultureInfo = New CultureInfo("en-US")
            Me.AddToSum(CellValue)
            sb.Append(CreateCellFrontHTML(WidthUnit))
            sb.Append(" class='rowUnderline' ")
            If String.Compare(sStatus, "R") = 0 Then
                sb.Append(" a style='BACKGROUND-COLOR: red'")
            ElseIf String.Compare(sStatus, "G") = 0 Then
                sb.Append(" a style='BACKGROUND-COLOR: lime'")
            ElseIf String.Compare(sStatus, "Y") = 0 Then
                sb.Append(" a style='BACKGROUND-COLOR: yellow'")
            End If
            sb.Append(" cpvalue='")
            sb.Append(CellValue.ToString(culture))
            sb.Append("' cpdisvalue='")
            sb.Append(CellValue.ToString)
            sb.Append("'")
            sb.Append(">")
            ' Visible text is rounded by the shared CPFormatNumber using the column's configured
            ' number of decimal places, while the attributes keep the unrounded value.
            sb.Append(Albezo.CommonServices.Utility.CPFormatNumber(CellValue, Me.m_iNumDigitsAfterDecimal))
            sb.Append(CreateCellEndHTML())
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Placeholder for a null value: it keeps the status colour and shows a non-breaking space,
        ''' with no cpvalue and no AddToSum call.
        ''' </summary>
        Private Function CreateCell(ByVal CellValue As DBNull, ByVal sStatus As String, ByVal WidthUnit As Integer) As String
            Dim sb As New Text.StringBuilder
            sb.Append(CreateCellFrontHTML(WidthUnit))
            sb.Append(" class='rowUnderline' ")
            If String.Compare(sStatus, "R") = 0 Then
                sb.Append(" a style='BACKGROUND-COLOR: red'")
            ElseIf String.Compare(sStatus, "G") = 0 Then
                sb.Append(" a style='BACKGROUND-COLOR: lime'")
            ElseIf String.Compare(sStatus, "Y") = 0 Then
                sb.Append(" a style='BACKGROUND-COLOR: yellow'")
            End If
            sb.Append(" cpdisvalue='")
            sb.Append("&nbsp;")
            sb.Append("'")
            sb.Append(">")
            sb.Append("&nbsp;")
            sb.Append(CreateCellEndHTML())
            Return sb.ToString()
        End Function
    End Class
#End Region

#Region "StatusDotCompareThreshold"
    ''' <summary>
    ''' Draws a coloured dot by comparing a numeric cell against a red threshold and a green
    ''' threshold, with yellow as the fallback; the yellow settings of IStatusDot are fixed here.
    ''' </summary>
    Public Class StatusDotCompareThreshold
        Inherits CPTableColumn
        Implements IStatusDot
        Private Const RED As String = "red"
        Private Const GREEN As String = "green"
        Private Const YELLOW As String = "yellow"
        ''' <summary>
        ''' Held as Decimal although the property is typed Object, so the setter converts the
        ''' assigned object implicitly and throws if the value is not numeric.
        ''' </summary>
        Private m_RedValue As Decimal
        Private m_RedFormular As IStatusDot.CompareType
        Private m_GreenValue As Decimal
        Private m_GreenFormular As IStatusDot.CompareType
        ''' <summary>
        ''' Width and height, in pixels, of the VML dot.
        ''' </summary>
        Private m_iDotSize As Integer = 10
        ''' <summary>
        ''' When True, the cell gets a title attribute holding the raw value as a hover tooltip.
        ''' </summary>
        Private m_DisplayHover As Boolean = False

        Public Property RedValue() As Object Implements IStatusDot.RedValue
            Get
                Return m_RedValue
            End Get
            Set(ByVal Value As Object)
                m_RedValue = Value
            End Set
        End Property

        Public Property RedFormular() As IStatusDot.CompareType Implements IStatusDot.RedFormular
            Get
                Return m_RedFormular
            End Get
            Set(ByVal Value As IStatusDot.CompareType)
                m_RedFormular = Value
            End Set
        End Property

        Public Property GreenValue() As Object Implements IStatusDot.GreenValue
            Get
                Return m_GreenValue
            End Get
            Set(ByVal Value As Object)
                m_GreenValue = Value
            End Set
        End Property

        Public Property GreenFormular() As IStatusDot.CompareType Implements IStatusDot.GreenFormular
            Get
                Return m_GreenFormular
            End Get
            Set(ByVal Value As IStatusDot.CompareType)
                m_GreenFormular = Value
            End Set
        End Property

        Public Property DotSize() As Integer Implements IStatusDot.DotSize
            Get
                Return m_iDotSize
            End Get
            Set(ByVal Value As Integer)
                m_iDotSize = Value
            End Set
        End Property

        ''' <summary>
        ''' Fixed yellow value: the getter always returns Nothing and the setter discards its input,
        ''' because yellow is whatever is neither red nor green.
        ''' </summary>
        Public Property YellowValue() As Object Implements IStatusDot.YellowValue
            Get
                Return Nothing
            End Get
            Set(ByVal Value As Object)

            End Set
        End Property

        ''' <summary>
        ''' Always reports LessThan and ignores assignments; GetCellColor never reads it.
        ''' </summary>
        Public Property YellowFormular() As IStatusDot.CompareType Implements IStatusDot.YellowFormular
            Get
                Return IStatusDot.CompareType.LessThan
            End Get
            Set(ByVal Value As IStatusDot.CompareType)

            End Set
        End Property

        Public Property DisplayHover() As Boolean Implements IStatusDot.DisplayHover
            Get
                Return m_DisplayHover
            End Get
            Set(ByVal Value As Boolean)
                m_DisplayHover = Value
            End Set
        End Property

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Copies the base column settings, then the dot size and the red/green/yellow formulas and
        ''' values through the IStatusDot interface; DisplayHover keeps its default False.
        ''' </summary>
        Sub New(ByVal oStatusDot As StatusDotCompareThreshold)
            CreateNewInstance(oStatusDot)
            StatusDotUtility.CreateNewInstance(Me, oStatusDot)
        End Sub

        Public Overrides Function ToHTML(ByRef oReader As System.Data.IDataReader, Optional ByVal WidthUnit As Integer = -1) As String
            ' Converts whatever the reader returns for column 0 with CDec, so numeric strings are
            ' accepted as well as numeric types.
            Dim CellValue As Decimal = CDec(oReader.GetValue(Me.GetSQLIndex(0)))
            Return CreateCell(CellValue, WidthUnit)
        End Function

        Public Overrides Function ToHTML(ByRef oRow As System.Data.DataRow, Optional ByVal WidthUnit As Integer = -1) As String
            Dim CellValue As Decimal = CDec(oRow.Item(GetSQLIndex(0)))
            Return CreateCell(CellValue, WidthUnit)
        End Function

        ''' <summary>
        ''' Adds the value to the column sum, writes the optional hover title and the cpvalue, and
        ''' renders the dot sized by m_iDotSize.
        ''' </summary>
        Private Function CreateCell(ByVal CellValue As Decimal, ByVal WidthUnit As Integer) As String
            Dim sb As New Text.StringBuilder
            Me.AddToSum(CellValue)
            sb.Append(CreateCellFrontHTML(WidthUnit))
            sb.Append(" class='rowUnderline' ")

            ' Display hover if required by the defined dot type
            If (m_DisplayHover) Then
                sb.Append(" title='")
                sb.Append(CellValue.ToString)
                sb.Append("'")

            End If

            sb.Append(" cpvalue='")
            sb.Append(CellValue.ToString)
            sb.Append("'")

            sb.Append(">")

            sb.Append(StatusDotUtility.GetVMLDot(GetCellColor(CellValue), m_iDotSize))
            sb.Append(CreateCellEndHTML())
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Red is tested before green, so when both rules match, red wins. Example: red LessThan 5
        ''' and green LargeEqualThan 10 give red for 3, green for 12 and yellow for 7. A formula
        ''' outside the four comparisons skips that colour.
        ''' </summary>
        Private Function GetCellColor(ByVal CellValue As Decimal) As String
            'Check red
            Select Case m_RedFormular
                Case IStatusDot.CompareType.LargeEqualThan
                    If CellValue >= m_RedValue Then Return RED
                Case IStatusDot.CompareType.LargeThan
                    If CellValue > m_RedValue Then Return RED
                Case IStatusDot.CompareType.LessEqualThan
                    If CellValue <= m_RedValue Then Return RED
                Case IStatusDot.CompareType.LessThan
                    If CellValue < m_RedValue Then Return RED
            End Select

            'Check Green
            Select Case m_GreenFormular
                Case IStatusDot.CompareType.LargeEqualThan
                    If CellValue >= Me.m_GreenValue Then Return GREEN
                Case IStatusDot.CompareType.LargeThan
                    If CellValue > Me.m_GreenValue Then Return GREEN
                Case IStatusDot.CompareType.LessEqualThan
                    If CellValue <= Me.m_GreenValue Then Return GREEN
                Case IStatusDot.CompareType.LessThan
                    If CellValue < Me.m_GreenValue Then Return GREEN
            End Select

            Return YELLOW
        End Function
    End Class
#End Region

#Region "StatusDotEqualStringValue"
    ''' <summary>
    ''' Draws a dot when the cell text equals one of the configured red, green or yellow values, and
    ''' leaves the cell blank otherwise.
    ''' </summary>
    Public Class StatusDotEqualStringValue
        Inherits CPTableColumn
        Implements IStatusDot
        Private Const RED As String = "red"
        ''' <summary>
        ''' Green is drawn as "lime" here, while the threshold column uses "green".
        ''' </summary>
        Private Const GREEN As String = "lime"
        Private Const YELLOW As String = "yellow"
        Private m_RedValue As Object
        Private m_RedFormular As IStatusDot.CompareType
        Private m_GreenValue As Object
        Private m_GreenFormular As IStatusDot.CompareType
        Private m_YellowValue As Object
        Private m_YellowFormular As IStatusDot.CompareType
        Private m_iDotSize As Integer = 10
        Private m_DisplayHover As Boolean = False

        Public Property RedValue() As Object Implements IStatusDot.RedValue
            Get
                Return m_RedValue
            End Get
            Set(ByVal Value As Object)
                m_RedValue = Value
            End Set
        End Property

        Public Property RedFormular() As IStatusDot.CompareType Implements IStatusDot.RedFormular
            Get
                Return m_RedFormular
            End Get
            Set(ByVal Value As IStatusDot.CompareType)
                m_RedFormular = Value
            End Set
        End Property

        Public Property GreenValue() As Object Implements IStatusDot.GreenValue
            Get
                Return m_GreenValue
            End Get
            Set(ByVal Value As Object)
                m_GreenValue = Value
            End Set
        End Property

        Public Property GreenFormular() As IStatusDot.CompareType Implements IStatusDot.GreenFormular
            Get
                Return m_GreenFormular
            End Get
            Set(ByVal Value As IStatusDot.CompareType)
                m_GreenFormular = Value
            End Set
        End Property

        Public Property YellowValue() As Object Implements IStatusDot.YellowValue
            Get
                Return m_YellowValue
            End Get
            Set(ByVal Value As Object)
                m_YellowValue = Value
            End Set
        End Property

        Public Property YellowFormular() As IStatusDot.CompareType Implements IStatusDot.YellowFormular
            Get
                Return m_YellowFormular
            End Get
            Set(ByVal Value As IStatusDot.CompareType)
                m_YellowFormular = Value
            End Set
        End Property

        Public Property DisplayHover() As Boolean Implements IStatusDot.DisplayHover
            Get
                Return m_DisplayHover
            End Get
            Set(ByVal Value As Boolean)
                m_DisplayHover = Value
            End Set
        End Property

        Public Property DotSize() As Integer Implements IStatusDot.DotSize
            Get
                Return m_iDotSize
            End Get
            Set(ByVal Value As Integer)
                m_iDotSize = Value
            End Set
        End Property

#Region " Constructor "

        Public Sub New()

        End Sub

        Public Sub New(ByVal oStatusDot As StatusDotEqualStringValue)
            CreateNewInstance(oStatusDot)
            StatusDotUtility.CreateNewInstance(Me, oStatusDot)
        End Sub

#End Region

#Region "ToHTML Method"

        ''' <summary>
        ''' Reader path: the value must convert to Decimal, and its decimal text is then compared
        ''' with the configured values.
        ''' </summary>
        Public Overrides Function ToHTML(ByRef oReader As System.Data.IDataReader, Optional ByVal WidthUnit As Integer = -1) As String
            Dim CellValue As Decimal = CDec(oReader.GetValue(Me.GetSQLIndex(0)))
            Return CreateCell(CStr(CellValue), WidthUnit)
        End Function

        ''' <summary>
        ''' DataRow path: the raw column text is compared, and a null becomes an empty string.
        ''' </summary>
        Public Overrides Function ToHTML(ByRef oRow As System.Data.DataRow, Optional ByVal WidthUnit As Integer = -1) As String
            Dim CellValue As String = String.Empty
            If Not oRow.IsNull(GetSQLIndex(0)) Then
                CellValue = CStr(oRow.Item(Me.GetSQLIndex(0)))
            End If
            Return CreateCell(CellValue, WidthUnit)
        End Function

#End Region

#Region "CreateCell method"

        Private Function CreateCell(ByVal CellValue As String, ByVal WidthUnit As Integer) As String
            Dim sb As New System.Text.StringBuilder

            sb.Append(CreateCellFrontHTML(WidthUnit))
            sb.Append(" class='rowUnderline' ")

            ' Display hover if required by the defined dot type
            If (m_DisplayHover) Then
                sb.Append(" title='")
                ' Hover title and cpvalue both go through ConvToHTML with the same arguments.
                sb.Append(Albezo.CommonServices.Utility.ConvToHTML(CellValue, True, False))
                sb.Append("'")

            End If

            sb.Append(" cpvalue='")
            sb.Append(Albezo.CommonServices.Utility.ConvToHTML(CellValue, True, False))
            sb.Append("'")

            sb.Append(">")

            ' Equality checks against Object fields use Visual Basic late-bound comparison; a dot
            ' is drawn only when one of the three values matches, which keeps GetCellColor from
            ' returning Nothing into GetVMLDot.
            If (CellValue = m_RedValue Or CellValue = m_GreenValue Or CellValue = m_YellowValue) Then
                sb.Append(StatusDotUtility.GetVMLDot(GetCellColor(CellValue), m_iDotSize))
            Else
                sb.Append("&nbsp;")
            End If

            sb.Append(CreateCellEndHTML())
            Return sb.ToString()
        End Function

#End Region

        ''' <summary>
        ''' Checks red, then green, then yellow, and each check applies only when its formula is
        ''' EqualThan. If two colours share a value, the earlier one wins.
        ''' </summary>
        Private Function GetCellColor(ByVal CellValue As String) As String
            'Check red
            Select Case m_RedFormular
                Case IStatusDot.CompareType.EqualThan
                    If CellValue = m_RedValue Then Return RED
            End Select

            'Check Green
            Select Case m_GreenFormular
                Case IStatusDot.CompareType.EqualThan
                    If CellValue = Me.m_GreenValue Then Return GREEN
            End Select

            Select Case m_YellowFormular
                Case IStatusDot.CompareType.EqualThan
                    If CellValue = Me.m_YellowValue Then Return YELLOW
            End Select

            Return Nothing
        End Function

    End Class
#End Region

#Region "StatusDotUtility"
    ''' <summary>
    ''' Shared helpers used by both status-dot column types.
    ''' </summary>
    Public Class StatusDotUtility
        Public Shared Function GetVMLDot(ByVal Color As String, ByVal DotSize As Integer) As String
            ' Fills a fixed VML template by text replacement: V_FILLCOLOR becomes the stroke and
            ' fill colour, and DOTSIZE becomes the pixel width and height. For example, ("red",
            ' 10) gives WIDTH:10px;HEIGHT:10px with a red fill.
            Return "<div style= 'LEFT: 2px; POSITION: relative; TOP: 0px; width=98%'><v:shape style='WIDTH:DOTSIZEpx;HEIGHT:DOTSIZEpx;POSITION:absolute;LEFT:50%;TOP:0px' strokecolor='V_FILLCOLOR' strokeweight='1px' fillcolor='V_FILLCOLOR' path=' m 0,0 qx -100, 100, 0, 200, 100, 100, 0, 0 x e '></v:shape>&nbsp;</div>".Replace("V_FILLCOLOR", Color).Replace("DOTSIZE", DotSize.ToString())
        End Function

        ''' <summary>
        ''' Copies through the interface setters, so each target applies its own setter rules; a
        ''' StatusDotCompareThreshold target, for instance, discards the yellow settings.
        ''' DisplayHover is not among the copied properties.
        ''' </summary>
        Public Shared Sub CreateNewInstance(ByRef sStatusDot As IStatusDot, ByVal oStatusDot As IStatusDot)
            sStatusDot.DotSize = oStatusDot.DotSize
            sStatusDot.GreenFormular = oStatusDot.GreenFormular
            sStatusDot.GreenValue = oStatusDot.GreenValue
            sStatusDot.RedFormular = oStatusDot.RedFormular
            sStatusDot.RedValue = oStatusDot.RedValue
            sStatusDot.YellowFormular = oStatusDot.YellowFormular
            sStatusDot.YellowValue = oStatusDot.YellowValue
        End Sub
    End Class
#End Region

#Region "TextWithImgCell"
    ''' <summary>
    ''' Cell showing an image followed by text: source column 0 feeds the image source and column 1
    ''' feeds the text, cpvalue and cpdisvalue.
    ''' </summary>
    Public Class TextWithImgCell
        Inherits CPTableColumn

        Sub New()

        End Sub

        Sub New(ByVal oColumn As TextWithImgCell)
            CreateNewInstance(oColumn)
        End Sub

        ''' <summary>
        ''' Reader path reads both columns with GetString, so both must be string-typed and
        ''' non-null.
        ''' </summary>
        Public Overrides Function ToHTML(ByRef oReader As System.Data.IDataReader, Optional ByVal WidthUnit As Integer = -1) As String
            Dim strHTML As String
            Dim CellValue As String = String.Empty
            Dim ImgCellValue As String = String.Empty

            If Not oReader Is Nothing Then
                CellValue = oReader.GetString(GetSQLIndex(0))
            Else
                CellValue = String.Empty
            End If

            If Not oReader Is Nothing Then
                ImgCellValue = oReader.GetString(GetSQLIndex(1))
            Else
                ImgCellValue = String.Empty
            End If

            strHTML = CreateCell(CellValue, ImgCellValue, WidthUnit)

            Return strHTML
        End Function

        ''' <summary>
        ''' DataRow path turns a null in either column into an empty string, which gives an empty
        ''' image source or empty text.
        ''' </summary>
        Public Overrides Function ToHTML(ByRef oRow As System.Data.DataRow, Optional ByVal WidthUnit As Integer = -1) As String
            Dim CellValue As String = String.Empty
            Dim ImgCellValue As String = String.Empty

            If Not oRow.IsNull(GetSQLIndex(0)) Then
                CellValue = CStr(oRow.Item(GetSQLIndex(0)))
            Else
                CellValue = String.Empty
            End If

            If Not oRow.IsNull(GetSQLIndex(1)) Then
                ImgCellValue = CStr(oRow.Item(GetSQLIndex(1)))
            Else
                ImgCellValue = String.Empty
            End If

            Return CreateCell(CellValue, ImgCellValue, WidthUnit)
        End Function

        ''' <summary>
        ''' The first argument becomes the img src and the second the text; callers pass column 0
        ''' first, so column 0 is the image.
        ''' </summary>
        Private Function CreateCell(ByVal ImgSrc As String, ByVal TextValue As String, ByVal WidthUnit As Integer) As String
            Dim sb As New Text.StringBuilder
            Dim culture As CultureInfo = New CultureInfo("en-US")

            sb.Append(CreateCellFrontHTML(WidthUnit))
            sb.Append(" class='rowUnderline' ")

            sb.Append(" cpvalue='" & Albezo.CommonServices.Utility.ConvToHTML(TextValue, True, False) & "' ")
            sb.Append(" cpdisvalue='" & Albezo.CommonServices.Utility.ConvToHTML(TextValue, True, False) & "' ")

            sb.Append(">")

            ' The src value is written without quotes after ConvToHTML, so the encoded text must
            ' not contain spaces or the attribute is cut short.
            sb.Append("<img align=""absmiddle"" src=" & Albezo.CommonServices.Utility.ConvToHTML(ImgSrc, True, False) & ">")
            sb.Append(Albezo.CommonServices.Utility.ConvToHTML(TextValue, True, False))

            sb.Append(CreateCellEndHTML())
            Return sb.ToString()
        End Function
    End Class
#End Region

End Namespace
