' Builds VML markup strings for graphical table cells and holds the helper types and enums that
' configure the Table control. ProgressBar and StatusDot each keep a template string with
' V_-prefixed placeholders. Their ToVML methods work out values from one cell's data and
' substitute them with String.Replace, returning an HTML fragment, or "&nbsp;" when there is
' nothing to draw. Every call reads the instance's current properties, so sizes, colors, indexes
' and styles must be set before rendering. ColumnHoverParam and ColumnGroup are rebuilt from XML
' by DeSerialize, and ColumnGroup writes itself back with Serialize using the same element names.
#Region "Imports"

Option Explicit On
Imports System
Imports System.Data
Imports System.Drawing
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.ComponentModel

Imports Albezo.CommonServices
Imports Albezo.CommonServices.Utility
Imports Albezo.Controls.Search
Imports Albezo.CommonServices.Extensions
Imports Albezo.CommonServices.MemCache

#End Region

Namespace CPTable

    Partial Public Class Table
        Inherits WebControl
        Implements IWebControl

        Partial Public Class ColumnHoverParam

            ''' <summary>
            ''' Builds a new ColumnHoverParam from the attributes of one XML element, whose
            ''' attribute names match the field names. Each enum field goes through
            ''' GetXmlNodeEnumValue, with the field's current value passed in to give the enum type.
            ''' </summary>
            Public Overloads Shared Function DeSerialize(ByRef oNode As System.Xml.XmlElement) As ColumnHoverParam
                Dim NewParameter As ColumnHoverParam
                NewParameter = New ColumnHoverParam

                With NewParameter
                    ._iHoverStringType = Utility.GetXmlNodeEnumValue(._iHoverStringType, oNode.GetAttribute("_iHoverStringType"))
                    .HoverString = oNode.GetAttribute("_sHoverString")
                    .FieldNumber = oNode.GetAttribute("_sFieldNumber")
                    ._iDataType = Utility.GetXmlNodeEnumValue(._iDataType, oNode.GetAttribute("_iDataType"))
                    ._iDisplayType = Utility.GetXmlNodeEnumValue(._iDisplayType, oNode.GetAttribute("_iDisplayType"))
                    ' Enum.Parse throws ArgumentException when _dFormat is missing or holds no
                    ' member name of the format's enum, because GetAttribute returns an empty
                    ' string for an absent attribute.
                    .HoverDateFormat = [Enum].Parse(.HoverDateFormat.GetType(), oNode.GetAttribute("_dFormat"))
                    .NumDigitsAfterDecimal = oNode.GetAttribute("_iNumDigitsAfterDecimal")

                    ' UseColumnFormat is only ever switched on here. Any other value, or no
                    ' attribute at all, leaves the property at the value it got at construction.
                    If oNode.HasAttribute("UseColumnFormat") AndAlso oNode.GetAttribute("UseColumnFormat").Equals("1") Then
                        .UseColumnFormat = True
                    End If
                End With
                Return NewParameter
            End Function

            ''' <summary>
            ''' Swaps every occurrence of the DStringTag marker in SString for RString.
            ''' String.Replace returns a new string and leaves SString as it was.
            ''' </summary>
            Public Shared Function GetDString(ByVal SString As String, ByVal RString As String) As String
                Return SString.Replace(DStringTag, RString)
            End Function

        End Class

        ''' <summary>
        ''' Renders one progress-bar cell. Actual and target values come in with each call, while
        ''' sizes, colors, title pattern and style are instance settings shared by every call on the
        ''' same object.
        ''' </summary>
        Public Class ProgressBar
            Private _bEnableStar As Boolean = True
            Private _iActualColumn As Integer
            Private _iTargetColumn As Integer
            Private _sTitlePatten As String = ""
            Private _iBarHeight As Integer = 20
            Private _iStarWidth As Integer = 12
            Private _iStarHeight As Integer = 12
            Private _sBackgroudColor As String = "#eeeeee"
            Private _sOvertimeColor As String = "#ff0000"
            Private _sProgressBarColor As String = "#40FF00"
            Private _sFrontColor As String = "#3366cc"
            Private _sStarColor As String = "yellow"
            Private _iProgressBarStyle As ColumnProgressBarStyle = ColumnProgressBarStyle.BarForActual
            ''' <summary>
            ''' Starts at -1 and is only stored and returned. ToVML takes the third tag's value from
            ''' its Tag3Value argument instead.
            ''' </summary>
            Private _iDTag3Index As Integer = -1

            Public Property DTag3Index() As Integer
                Get
                    Return _iDTag3Index
                End Get
                Set(ByVal Value As Integer)
                    _iDTag3Index = Value
                End Set
            End Property
            ''' <summary>
            ''' Controls only the V_DISPLAYSTAR placeholder, so it affects the StarForActual
            ''' template alone; the star's size is still substituted when it is hidden.
            ''' </summary>
            Public WriteOnly Property EnableStar() As Boolean
                Set(ByVal Value As Boolean)
                    _bEnableStar = Value
                End Set
            End Property

            ''' <summary>
            ''' These three markers (Chr(255) around x, y or z) go in TitlePatten. ToVML replaces
            ''' them with the actual text, the target text and Tag3Value respectively.
            ''' </summary>
            Public Shared ReadOnly Property DStringTag1() As String
                Get
                    Return Chr(255) + "x" + Chr(255)
                End Get
            End Property

            Public Shared ReadOnly Property DStringTag2() As String
                Get
                    Return Chr(255) + "y" + Chr(255)
                End Get
            End Property

            Public Shared ReadOnly Property DStringTag3() As String
                Get
                    Return Chr(255) + "z" + Chr(255)
                End Get
            End Property


            ''' <summary>
            ''' StarForActual template. Three rectangles are drawn in order, and each later one
            ''' paints over the earlier ones: a full-width shape in the overtime color, the
            ''' background at V_100PERCENT width, and the front bar at the actual percent. A star
            ''' sized by StarWidth and StarHeight is then placed with its left edge at V_TARGET
            ''' percent. Any part of the width that the background does not cover shows the overtime
            ''' color.
            ''' </summary>
            Private _sProgressBar As String = "<div title='V_TITLE' style= 'LEFT: 2px; POSITION: relative; TOP: 3px; width=98%'><v:shape style='LEFT:0px;WIDTH:100%;POSITION:absolute;TOP:0px;HEIGHT:V_BARHEIGHTpx' strokecolor='black' strokeweight='1px' fillcolor='V_OVERTIMECOLOR'  coordsize='100,100' path='m 0, 0 l 100, 0, 100, 70, 0, 70 e '></v:shape><v:shape style='LEFT:0px;WIDTH:V_100PERCENT%;POSITION:absolute;TOP:0px;HEIGHT:V_BARHEIGHTpx' strokecolor='black' strokeweight='1px' fillcolor='V_BACKGROUNDCOLOR'  coordsize='100,100' path='m 0, 0 l 100, 0, 100, 70, 0, 70 e '></v:shape><v:shape style='LEFT:0px;WIDTH:V_ACUTAL%;POSITION:absolute;TOP:0px;HEIGHT:V_BARHEIGHTpx' strokecolor='black' strokeweight='1px' fillcolor='V_FRONTCOLOR'  coordsize='100,100' path='m 0, 0 l 100, 0, 100, 70, 0, 70 e '></v:shape><v:shape style='TOP:2px;LEFT:V_TARGET%;WIDTH:V_STARWIDTHpx;HEIGHT:V_STARHEIGHTpx;POSITION:absolute;display:V_DISPLAYSTAR' strokecolor='red' strokeweight='1px' fillcolor='V_STARCOLOR' coordsize='200,200' path=' m -92,65 l -28,65,-8,11,12,65,74,65,22,100,42,155,-8,121,-58,155,-40,100 xe'><v:path></v:path></v:shape>&nbsp;</div>"
            ''' <summary>
            ''' BarForActual template, the default style. It has the same three rectangles, but the
            ''' target is marked by a 2px strip in ProgressBarColor running from the left edge to
            ''' V_TARGET percent. It has no star or display placeholders, so those replacements
            ''' leave it unchanged.
            ''' </summary>
            Private _sProgressBar1 As String = "<div title='V_TITLE' style= 'LEFT: 2px; POSITION: relative; TOP: 3px; width=98%'><v:shape style='LEFT:0px;WIDTH:100%;POSITION:absolute;TOP:0px;HEIGHT:V_BARHEIGHTpx' strokecolor='black' strokeweight='1px' fillcolor='V_OVERTIMECOLOR'  coordsize='100,100' path='m 0, 0 l 100, 0, 100, 70, 0, 70 e '></v:shape><v:shape style='LEFT:0px;WIDTH:V_100PERCENT%;POSITION:absolute;TOP:0px;HEIGHT:V_BARHEIGHTpx' strokecolor='black' strokeweight='1px' fillcolor='V_BACKGROUNDCOLOR'  coordsize='100,100' path='m 0, 0 l 100, 0, 100, 70, 0, 70 e '></v:shape><v:shape style='LEFT:0px;WIDTH:V_ACUTAL%;POSITION:absolute;TOP:0px;HEIGHT:V_BARHEIGHTpx' strokecolor='black' strokeweight='1px' fillcolor='V_FRONTCOLOR'  coordsize='100,100' path='m 0, 0 l 100, 0, 100, 70, 0, 70 e '></v:shape><v:shape style='LEFT:0px;WIDTH:V_TARGET%;POSITION:absolute;TOP:5px;HEIGHT:2px' strokecolor='V_PROGRESSBARCOLOR' strokeweight='1px' fillcolor='V_PROGRESSBARCOLOR'  coordsize='100,100' path='m 0, 0 l 100, 0, 100, 30, 0, 30 e '></v:shape><v:path></v:path></v:shape>&nbsp;</div>"
            Public Property BarHeight() As Integer
                Get
                    Return Me._iBarHeight
                End Get
                Set(ByVal Value As Integer)
                    Me._iBarHeight = Value
                End Set
            End Property
            Public Property ActualColumn() As Integer
                Get
                    Return Me._iActualColumn
                End Get
                Set(ByVal Value As Integer)
                    Me._iActualColumn = Value
                End Set
            End Property
            Public Property [TargetColumn]() As Integer
                Get
                    Return Me._iTargetColumn
                End Get
                Set(ByVal Value As Integer)
                    Me._iTargetColumn = Value
                End Set
            End Property
            Public Property TitlePatten() As String
                Get
                    Return Me._sTitlePatten
                End Get
                Set(ByVal Value As String)
                    Me._sTitlePatten = Value
                End Set
            End Property
            Public Property StarWidth() As Integer
                Get
                    Return Me._iStarWidth
                End Get
                Set(ByVal Value As Integer)
                    Me._iStarWidth = Value
                End Set
            End Property
            Public Property StarHeight() As Integer
                Get
                    Return Me._iStarHeight
                End Get
                Set(ByVal Value As Integer)
                    Me._iStarHeight = Value
                End Set
            End Property
            Public Property BackgroudColor() As String
                Get
                    Return Me._sBackgroudColor
                End Get
                Set(ByVal Value As String)
                    Me._sBackgroudColor = Value
                End Set
            End Property
            Public Property OvertimeColor() As String
                Get
                    Return Me._sOvertimeColor
                End Get
                Set(ByVal Value As String)
                    Me._sOvertimeColor = Value
                End Set
            End Property
            Public Property FrontColor() As String
                Get
                    Return Me._sFrontColor
                End Get
                Set(ByVal Value As String)
                    Me._sFrontColor = Value
                End Set
            End Property
            Public Property StarColor() As String
                Get
                    Return Me._sStarColor
                End Get
                Set(ByVal Value As String)
                    Me._sStarColor = Value
                End Set
            End Property

            Public Property ProgressBarColor() As String
                Get
                    Return Me._sProgressBarColor
                End Get
                Set(ByVal Value As String)
                    Me._sProgressBarColor = Value
                End Set
            End Property

            Public Property ProgressBarStyle() As ColumnProgressBarStyle
                Get
                    Return Me._iProgressBarStyle
                End Get
                Set(ByVal Value As ColumnProgressBarStyle)
                    Me._iProgressBarStyle = Value
                End Set
            End Property

            ''' <summary>
            ''' Picks a template by style, returns "&amp;nbsp;" when both inputs are blank, fills
            ''' the title from the raw inputs, rescales when the target exceeds 100, then
            ''' substitutes every placeholder. Non-blank Actual and Target must be text that CDbl
            ''' accepts, or an InvalidCastException is thrown.
            ''' </summary>
            Public Function ToVML(ByVal Actual As String, ByVal Target As String, Optional ByVal Tag3Value As String = "") As String
                Dim sVmlString As String = String.Empty
                Dim sTitlePatten As String = Me._sTitlePatten
                Dim dActual, dTarget As Double
                Dim sAPercent As String
                Dim iStarWidth As Integer = _iStarWidth
                Dim iStarHeight As Integer = _iStarHeight

                ' A style value outside the two members leaves sVmlString empty, so every Replace
                ' below returns empty and the result is an empty string unless both inputs are
                ' blank.
                Select Case Me._iProgressBarStyle
                    Case ColumnProgressBarStyle.StarForActual
                        sVmlString = _sProgressBar
                    Case ColumnProgressBarStyle.BarForActual
                        sVmlString = _sProgressBar1
                End Select

                ' With neither value there is nothing to draw, and a non-breaking space is
                ' returned so the cell still has content.
                If Actual = "" And Target = "" Then
                    ToVML = "&nbsp;"
                    Exit Function
                End If

                ' Width of the background rectangle. It stays 100 unless the target is above 100.
                sAPercent = "100"
                ' A blank actual draws as zero. The text is set to "0" as well, so the title and
                ' the front-bar width both show 0.
                If (Actual = "") Then
                    Actual = "0"
                    dActual = 0
                Else
                    dActual = CDbl(Actual)
                End If

                If (Target = "") Then
                    Target = "0"
                    ' Only this call's star is hidden. StarWidth and StarHeight stay as set for
                    ' the later calls that do pass a target.
                    iStarWidth = 0
                    iStarHeight = 0
                    dTarget = 0
                Else
                    dTarget = CDbl(Target)
                End If

                ' The title is filled before the rescaling below, so it shows the caller's raw
                ' values. For Actual "150" and Target "200", the tooltip reads 150 and 200 while
                ' the bar is drawn with 75 and 100.
                sTitlePatten = sTitlePatten.Replace(DStringTag1, Actual)
                sTitlePatten = sTitlePatten.Replace(DStringTag2, Target)
                sTitlePatten = sTitlePatten.Replace(DStringTag3, Tag3Value)

                ' Above 100 the scale shifts so the target sits at the right edge. For Actual 150
                ' and Target 200: the background becomes CInt(10000/200) = 50 percent, the front
                ' bar CInt(15000/200) = 75 percent, and the target mark 100 percent. The 75-to-100
                ' stretch then shows the overtime color.
                If dTarget > 100 Then
                    sAPercent = CInt(10000 / dTarget).ToString
                    Actual = CInt((dActual * 100) / dTarget).ToString
                    Target = "100"
                ElseIf dTarget = 0 Then
                    Actual = "100"
                End If

                ' Each Replace changes every occurrence. V_BARHEIGHT, for example, appears in all
                ' three rectangles, so they share one height.
                sVmlString = sVmlString.Replace("V_100PERCENT", sAPercent)
                sVmlString = sVmlString.Replace("V_OVERTIMECOLOR", _sOvertimeColor)
                sVmlString = sVmlString.Replace("V_ACUTAL", Actual)
                sVmlString = sVmlString.Replace("V_TARGET", Target)
                sVmlString = sVmlString.Replace("V_TITLE", sTitlePatten)
                sVmlString = sVmlString.Replace("V_BARHEIGHT", _iBarHeight.ToString)
                sVmlString = sVmlString.Replace("V_STARWIDTH", iStarWidth.ToString)
                sVmlString = sVmlString.Replace("V_STARHEIGHT", iStarHeight.ToString)
                sVmlString = sVmlString.Replace("V_BACKGROUNDCOLOR", _sBackgroudColor)
                sVmlString = sVmlString.Replace("V_FRONTCOLOR", _sFrontColor)
                sVmlString = sVmlString.Replace("V_STARCOLOR", _sStarColor)
                sVmlString = sVmlString.Replace("V_PROGRESSBARCOLOR", _sProgressBarColor)

                ' block or none becomes the CSS display value of the star shape. Only the
                ' StarForActual template contains this placeholder.
                If Me._bEnableStar Then
                    sVmlString = sVmlString.Replace("V_DISPLAYSTAR", "block")
                Else
                    sVmlString = sVmlString.Replace("V_DISPLAYSTAR", "none")
                End If
                Return sVmlString
            End Function
        End Class

        ''' <summary>
        ''' Renders a status circle whose color comes either from a letter code in a column or from
        ''' comparing an actual value with two threshold columns. The column indexes and compare
        ''' rules must be set before ToVML is called.
        ''' </summary>
        Public Class StatusDot
            Private _sTitlePatten As String = ""
            Private _iSize As Integer = 35
            Private _iDataColumnIndex As Integer
            Private _iThreshold1Index As Integer
            Private _iThreshold2Index As Integer
            Private _iRedCompareType As ThresholdCompareType
            Private _iGreenCompareType As ThresholdCompareType
            Private _iDataType As StatusDotDataType = StatusDotDataType.ActualAndThreshold
            ''' <summary>
            ''' V_WIDTH sets both the width and the height, so the dot is Size pixels across (35 by
            ''' default). V_FILLCOLOR sets both the stroke and the fill, and V_TITLE becomes the
            ''' tooltip text unchanged.
            ''' </summary>
            Private _sStatusDot As String = "<div title='V_TITLE' style= 'LEFT: 2px; POSITION: relative; TOP: 0px; width=98%'><v:shape style='WIDTH:V_WIDTHpx;HEIGHT:V_WIDTHpx;POSITION:absolute;LEFT:50%;TOP:0px' strokecolor='V_FILLCOLOR' strokeweight='1px' fillcolor='V_FILLCOLOR' path=' m 0,0 qx -100, 100, 0, 200, 100, 100, 0, 0 x e '></v:shape>&nbsp;</div>"
            Public Property TitlePatten() As String
                Get
                    Return Me._sTitlePatten
                End Get
                Set(ByVal Value As String)
                    Me._sTitlePatten = Value
                End Set
            End Property
            Public Property Size() As Integer
                Get
                    Return Me._iSize
                End Get
                Set(ByVal Value As Integer)
                    Me._iSize = Value
                End Set
            End Property
            Public Property DataColumnIndex() As Integer
                Get
                    Return Me._iDataColumnIndex
                End Get
                Set(ByVal Value As Integer)
                    Me._iDataColumnIndex = Value
                End Set
            End Property
            Public Property Threshold1Index() As Integer
                Get
                    Return Me._iThreshold1Index
                End Get
                Set(ByVal Value As Integer)
                    Me._iThreshold1Index = Value
                End Set
            End Property
            Public Property Threshold2Index() As Integer
                Get
                    Return Me._iThreshold2Index
                End Get
                Set(ByVal Value As Integer)
                    Me._iThreshold2Index = Value
                End Set
            End Property
            Public Property RedCompareType() As ThresholdCompareType
                Get
                    Return Me._iRedCompareType
                End Get
                Set(ByVal Value As ThresholdCompareType)
                    Me._iRedCompareType = Value
                End Set
            End Property
            Public Property GreenCompareType() As ThresholdCompareType
                Get
                    Return Me._iGreenCompareType
                End Get
                Set(ByVal Value As ThresholdCompareType)
                    Me._iGreenCompareType = Value
                End Set
            End Property
            Public Property DataType() As StatusDotDataType
                Get
                    Return Me._iDataType
                End Get
                Set(ByVal Value As StatusDotDataType)
                    Me._iDataType = Value
                End Set
            End Property
            ''' <summary>
            ''' Reader overload. A DBNull in the DataColumnIndex column gives "&amp;nbsp;". In
            ''' StringRGB mode the letter is read from the ColumnIndex argument. In threshold mode
            ''' all three columns are read by the stored indexes and passed through CDbl, so a
            ''' DBNull threshold throws InvalidCastException.
            ''' </summary>
            Public Function ToVML(ByRef oReader As IDataReader, ByVal ColumnIndex As Integer) As String

                Dim sFillColor As String = ""
                Dim sVmlString As String = Me._sStatusDot
                Dim Actual As Double
                Dim Threshold1 As Double
                Dim Threshold2 As Double
                If oReader.IsDBNull(_iDataColumnIndex) Then
                    Return "&nbsp;"
                End If
                Select Case Me._iDataType
                    Case StatusDotDataType.StringRGB
                        ' Letters are matched case-insensitively: r is red, g is green, y is
                        ' yellow, w is white. Any other text leaves the color empty, so the stroke
                        ' and fill attributes render blank.
                        Select Case oReader.GetString(ColumnIndex).ToLower
                            Case "r"
                                sFillColor = "red"
                            Case "g"
                                sFillColor = "#22E70C"
                            Case "y"
                                sFillColor = "yellow"
                            Case "w"
                                sFillColor = "white"
                        End Select

                    Case StatusDotDataType.ActualAndThreshold
                        Actual = CDbl(oReader.GetValue(Me._iDataColumnIndex))
                        Threshold1 = CDbl(oReader.GetValue(Me._iThreshold1Index))
                        Threshold2 = CDbl(oReader.GetValue(Me._iThreshold2Index))
                        ' The red rule is tested first, so when both rules match, red wins; if
                        ' neither matches, the dot is yellow. For example, with red LessThan1,
                        ' green GreatEqualThan2, Threshold1 50 and Threshold2 80: 40 gives red, 90
                        ' gives green and 60 gives yellow.
                        If CompareValue(Me._iRedCompareType, Actual, Threshold1, Threshold2) Then
                            sFillColor = "red"
                        ElseIf CompareValue(Me._iGreenCompareType, Actual, Threshold1, Threshold2) Then
                            sFillColor = "#22E70C"
                        Else
                            sFillColor = "yellow"
                        End If
                End Select
                sVmlString = sVmlString.Replace("V_TITLE", Me._sTitlePatten)
                sVmlString = sVmlString.Replace("V_WIDTH", Me._iSize.ToString)
                sVmlString = sVmlString.Replace("V_FILLCOLOR", sFillColor)
                Return sVmlString
            End Function

            ''' <summary>
            ''' DataRow overload with the same rules as the reader version. Null is checked with
            ''' IsNull on DataColumnIndex, and the cells are read through the row indexer.
            ''' </summary>
            Public Function ToVML(ByRef oRow As DataRow, ByVal ColumnIndex As Integer) As String

                Dim sFillColor As String = ""
                Dim sVmlString As String = Me._sStatusDot
                Dim Actual As Double
                Dim Threshold1 As Double
                Dim Threshold2 As Double
                If oRow.IsNull(_iDataColumnIndex) Then
                    Return "&nbsp;"
                End If
                Select Case Me._iDataType
                    Case StatusDotDataType.StringRGB
                        ' Uses the same letter-to-color mapping as the reader overload, and
                        ' unknown letters again leave the color empty.
                        Select Case oRow(ColumnIndex).ToLower.ToString
                            Case "r"
                                sFillColor = "red"
                            Case "g"
                                sFillColor = "#22E70C"
                            Case "y"
                                sFillColor = "yellow"
                            Case "w"
                                sFillColor = "white"
                        End Select

                    Case StatusDotDataType.ActualAndThreshold
                        Actual = CDbl(oRow(_iDataColumnIndex))
                        Threshold1 = CDbl(oRow(_iThreshold1Index))
                        Threshold2 = CDbl(oRow(_iThreshold2Index))
                        If CompareValue(Me._iRedCompareType, Actual, Threshold1, Threshold2) Then
                            sFillColor = "red"
                        ElseIf CompareValue(Me._iGreenCompareType, Actual, Threshold1, Threshold2) Then
                            sFillColor = "#22E70C"
                        Else
                            sFillColor = "yellow"
                        End If
                End Select
                sVmlString = sVmlString.Replace("V_TITLE", Me._sTitlePatten)
                sVmlString = sVmlString.Replace("V_WIDTH", Me._iSize.ToString)
                sVmlString = sVmlString.Replace("V_FILLCOLOR", sFillColor)
                Return sVmlString
            End Function


            ''' <summary>
            ''' Tests one rule. Members ending in 1 compare cValue with t1, and members ending in 2
            ''' compare with t2. The eight cases cover all eight members of ThresholdCompareType.
            ''' </summary>
            Private Function CompareValue(ByVal CompareType As ThresholdCompareType, ByVal cValue As Double, ByVal t1 As Double, ByVal t2 As Double) As Boolean
                Select Case CompareType
                    Case ThresholdCompareType.GreatEqualThan1
                        Return cValue >= t1
                    Case ThresholdCompareType.GreatEqualThan2
                        Return cValue >= t2
                    Case ThresholdCompareType.GreatThan1
                        Return cValue > t1
                    Case ThresholdCompareType.GreatThan2
                        Return cValue > t2
                    Case ThresholdCompareType.LessEqualThan1
                        Return cValue <= t1
                    Case ThresholdCompareType.LessEqualThan2
                        Return cValue <= t2
                    Case ThresholdCompareType.LessThan1
                        Return cValue < t1
                    Case ThresholdCompareType.LessThan2
                        Return cValue < t2
                End Select
            End Function
        End Class

        ''' <summary>
        ''' a column's header has a group title when a column has been group.
        ''' ColumnGroup is description of a group.
        ''' </summary>
        Public Class ColumnGroup
            ''' <summary>
            ''' Group width in columns, 1 by default. Title starts empty, alignment is Center, there
            ''' is no bottom border, and Order is 0.
            ''' </summary>
            Private _iColumns As Integer = 1
            Private _sTitle As String = ""
            Private _iTitleAlign As AlignType = AlignType.Center
            Private _bBorderBottom As Boolean = False
            Private _iOrder As Short

            Public Property BorderBottom() As Boolean
                Get
                    Return Me._bBorderBottom
                End Get
                Set(ByVal Value As Boolean)
                    Me._bBorderBottom = Value
                End Set
            End Property

            Public Property Columns() As Integer
                Get
                    Return Me._iColumns
                End Get
                Set(ByVal Value As Integer)
                    Me._iColumns = Value
                End Set
            End Property

            Public Property Title() As String
                Get
                    Return Me._sTitle
                End Get
                Set(ByVal Value As String)
                    Me._sTitle = Value
                End Set
            End Property

            Public Property TitleAlign() As AlignType
                Get
                    Return Me._iTitleAlign
                End Get
                Set(ByVal Value As AlignType)
                    Me._iTitleAlign = Value
                End Set
            End Property

            Public Property Order() As Short
                Get
                    Return Me._iOrder
                End Get
                Set(ByVal Value As Short)
                    Me._iOrder = Value
                End Set
            End Property

            Public Sub New()
            End Sub
            ''' <summary>
            ''' Copy constructor. It copies all five settings through their properties, so the new
            ''' group shares no state with the source beyond the title string.
            ''' </summary>
            Public Sub New(ByVal oColumnGroup As ColumnGroup)
                With oColumnGroup
                    Me.BorderBottom = .BorderBottom
                    Me.Columns = .Columns
                    Me.Order = .Order
                    Me.Title = .Title
                    Me.TitleAlign = .TitleAlign
                End With
            End Sub
            ''' <summary>
            ''' The shorter constructors leave the fields they don't take at their defaults: an
            ''' empty title, Center alignment and Order 0.
            ''' </summary>
            Public Sub New(ByVal columns As Integer, Optional ByVal HasBorderBottom As Boolean = False)
                Me._iColumns = columns
                Me._bBorderBottom = HasBorderBottom
            End Sub
            Public Sub New(ByVal title As String, ByVal columns As Integer, Optional ByVal HasBorderBottom As Boolean = False)
                Me._sTitle = title
                Me._iColumns = columns
                Me._bBorderBottom = HasBorderBottom
            End Sub
            Public Sub New(ByVal title As String, ByVal columns As Integer, ByVal align As AlignType, Optional ByVal HasBorderBottom As Boolean = False)
                Me._sTitle = title
                Me._iColumns = columns
                Me._iTitleAlign = align
                Me._bBorderBottom = HasBorderBottom
            End Sub
            ''' <summary>
            ''' Writes one child element per field under a ColumnGroup root, with TitleAlign stored
            ''' as its enum name. The element names must match those that DeSerialize looks up.
            ''' </summary>
            Public Function Serialize() As System.Xml.XmlDocument
                Dim oDoc As New XmlDocument
                oDoc.LoadXml("<ColumnGroup/>")
                Dim oTop As XmlElement
                oTop = oDoc.DocumentElement
                AddANode(oDoc, oTop, "Columns", Me._iColumns)
                AddANode(oDoc, oTop, "Title", Me._sTitle)
                AddANode(oDoc, oTop, "TitleAlign", Me._iTitleAlign.ToString)
                AddANode(oDoc, oTop, "BorderBottom", Me._bBorderBottom)
                AddANode(oDoc, oTop, "Order", Me._iOrder)
                Return oDoc
            End Function
            ''' <summary>
            ''' Reads back the children that Serialize writes. A missing child makes
            ''' SelectSingleNode return Nothing, and the InnerText access then throws
            ''' NullReferenceException. Columns must be integer text, and Order must fit in a Short
            ''' or CShort throws OverflowException.
            ''' </summary>
            Public Shared Function DeSerialize(ByRef oNode As XmlElement) As ColumnGroup
                Dim NewColumnGroup As New ColumnGroup()
                With NewColumnGroup
                    .Columns = CInt(oNode.SelectSingleNode("Columns").InnerText)
                    .Title = oNode.SelectSingleNode("Title").InnerText
                    .TitleAlign = GetXmlNodeEnumValue(.TitleAlign, oNode.SelectSingleNode("TitleAlign"))
                    .BorderBottom = GetXmlNodeBooleanValue(oNode.SelectSingleNode("BorderBottom"))
                    .Order = CShort(oNode.SelectSingleNode("Order").InnerText)
                End With
                Return NewColumnGroup
            End Function

        End Class

        ''' <summary>
        ''' a enum type for Table Output Head 
        ''' * FlatList is normal list with the table header at first line 
        ''' * FilteredList is table list with filter combox which is germane to a column in the table header. 
        ''' </summary>
        Public Enum TableHeadType As Integer
            FlatList = 0
            FilteredList = 1
        End Enum

        ''' <summary>
        ''' a enum type for Filter Type.
        ''' Filter is a combox in the table header of one column.
        ''' </summary>
        Public Enum ColumnFilterType As Integer
            FilterString
            FilterNumber
            FilterBoolean
            FilterDate
            FilterNone
        End Enum

        Public Enum AlignType As Integer
            Center
            Left
            Right
        End Enum

        Public Enum ColumnWidthUnitType As Integer
            Percentage
            Pixel
        End Enum
        ''' <summary>
        ''' user defines the total's value or get total by auto counting.
        ''' </summary>
        Public Enum ColumnTotalCalcuType As Integer
            ''' <summary>
            ''' SUM is an alias with the same value (0) as AutoCalcu, so the two compare equal.
            ''' </summary>
            AutoCalcu
            Customize
            SUM = AutoCalcu
        End Enum
        Public Enum SummaryLineType As Integer
            None
            FixedString
            Sum
            Avg
        End Enum

        Public Enum TableType As Integer
            Normal
            Crosstab
            Group
        End Enum

        Public Enum ColumnDisplayType
            Normal
            CheckBox
            YesNo
            TrueFalse
            CheckBoxIcon
            CurrencyFormat
            CheckBoxIconForChecked
            MonthForInteger

        End Enum

        Public Enum CPTableMouseOverStyle
            AutoStyle
            DefaultStyle
            HandStyle
        End Enum


        Public Enum HoverStringType
            StaticString
            DataOfField
            DynamicString
            ''' <summary>
            ''' Both custom names are aliases. CustomString_NoDataOfField equals StaticString, and
            ''' CustomString_WithDataOfField equals DynamicString.
            ''' </summary>
            CustomString_NoDataOfField = StaticString
            CustomString_WithDataOfField = DynamicString
        End Enum
        Public Enum SQLParameterSourceType
            FromRowParameter
            FromColumnValue
        End Enum

        Public Enum PassDataInfor
            BySQL
            ByDataSet
            ''' <summary>
            ''' ByDataReader has the same value as BySQL, so code cannot tell the two apart.
            ''' </summary>
            ByDataReader = BySQL
        End Enum

        Public Enum ColumnDataType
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
        End Enum

        Public Enum ThresholdCompareType
            ''' <summary>
            ''' Used by StatusDot.CompareValue. The 1 or 2 suffix chooses which threshold column the
            ''' value is compared with.
            ''' </summary>
            LessThan1
            LessEqualThan1
            LessThan2
            LessEqualThan2
            GreatThan1
            GreatEqualThan1
            GreatThan2
            GreatEqualThan2
        End Enum

        Public Enum LinkType
            None
            LinkToProfile
            LinkToReport
        End Enum

        Public Enum ColumnProgressBarStyle
            ''' <summary>
            ''' StarForActual selects the star template, and BarForActual selects the template with
            ''' the thin target strip.
            ''' </summary>
            StarForActual
            BarForActual
        End Enum

        Public Enum StatusDotDataType
            ''' <summary>
            ''' StringRGB reads a letter code. ActualAndThreshold, StatusDot's default, compares
            ''' numbers with two thresholds.
            ''' </summary>
            StringRGB
            ActualAndThreshold
        End Enum
    End Class
End Namespace
