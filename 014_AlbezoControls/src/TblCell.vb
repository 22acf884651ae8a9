' A table cell control that carries typed metadata (data type, display mode, decimal places, value
' source, HTML permission) alongside its text and a separate cell value. Text and values are
' passed through Sanitize when HTML is not allowed. Serialize writes the settings into a "<cell/>"
' XML document and DeSerialize reads back the same element names, so the two must change together.
' At render time the cell writes its metadata as short attributes, prepares the text, and adds it
' as literal child controls before the base TableCell renders. DataType and AllowHTML are read by
' the Text and CellValue setters, so set them before assigning text or a value.
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Extensions
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Xml

Public Class TblCell
    Inherits System.Web.UI.WebControls.TableCell

    Private m_intDisplayMode As DisplayStyle = DisplayStyle.Normal
    Private m_strDisplayColumn As DisplayColumnStyle = DisplayColumnStyle.Display
    Private m_intValueFrom As ValuePosition = ValuePosition.SameField
    Private m_strName As String = String.Empty
    Private m_bolMinimizeCellAttr As Boolean = False
    ''' <summary>
    ''' Default of two places; DecimalPlace ignores this field for integer columns.
    ''' </summary>
    Private m_intDecimalPlace As Short = 2
    Private m_intDataType As Tbl.ColumnDataType = Tbl.ColumnDataType.colNotSpecified
    Private m_bolAllowHTML As Boolean = False
    Private m_bolBorderBottom As Boolean = True
    Private m_bolByPassFormat As Boolean = False
    Private m_bolNobr As Boolean = False
    Private m_bUseOriginalValueAsCellValue As Boolean = False
    ''' <summary>
    ''' Nothing means "no separate value", and CellValue then falls back to Text.
    ''' </summary>
    Private m_oCellValue As Object = Nothing
    Private m_blnColumnRequired As Boolean = False

    Public Enum ValuePosition
        PreviousField = -1
        SameField = 0
        NextField = 1
    End Enum

    ''' <summary>
    ''' NotSet shares the value 0 with Normal, so the two cannot be told apart once stored or
    ''' serialized.
    ''' </summary>
    Public Enum DisplayStyle
        Normal = 0
        CheckOrNot = 1
        CheckOrCross = 2
        YesOrNo = 3
        CheckBox = 4
        MonthForInteger = 5
        Hyperlink = 6
        ' Unset: FormatTable tests an unset display mode as 0.
        NotSet = 0
    End Enum

    ''' <summary>
    ''' AlwaysDisplay equals Display (both 0), so comparisons and the serialized integer treat them
    ''' as one value.
    ''' </summary>
    Public Enum DisplayColumnStyle
        Display = 0
        Hidden = 1
        NeverDisplay = 2
        AlwaysDisplay = 0
    End Enum


    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal strText As String)
        MyBase.New()

        Text = strText
    End Sub

    ''' <summary>
    ''' VB overload resolution sends a String argument to New(String), which sets Text, so only
    ''' non-string objects reach this CellValue path.
    ''' </summary>
    Public Sub New(ByVal oValue As Object)
        MyBase.New()
        Me.CellValue = oValue
    End Sub

    Public Sub New(ByVal strText As String, ByVal intColSpan As Integer)
        MyBase.New()

        Text = strText
        ColumnSpan = intColSpan
    End Sub

    Public Sub New(ByVal oValue As Object, ByVal intColSpan As Integer)
        MyBase.New()
        CellValue = oValue
        ColumnSpan = intColSpan
    End Sub

    ''' <summary>
    ''' Both setters run with default settings: Text is sanitized because DataType is still
    ''' colNotSpecified, but CellValue is stored as given because it is sanitized only for colText.
    ''' </summary>
    Public Sub New(ByVal strText As String, ByVal oValue As Object)
        MyBase.New()

        Text = strText
        CellValue = oValue
    End Sub
    Public Sub New(ByVal strText As String, ByVal oValue As Object, ByVal intColSpan As Integer)
        MyBase.New()

        Text = strText
        CellValue = oValue
        ColumnSpan = intColSpan
    End Sub

    Public Property Name() As String
        Get
            Return m_strName
        End Get
        Set(value As String)
            m_strName = value
        End Set
    End Property

    Public Property DisplayMode() As DisplayStyle
        Get
            Return m_intDisplayMode
        End Get
        Set(value As DisplayStyle)
            m_intDisplayMode = value
        End Set
    End Property

    Public Property DisplayColumn() As DisplayColumnStyle
        Get
            Return m_strDisplayColumn
        End Get
        Set(value As DisplayColumnStyle)
            m_strDisplayColumn = value
        End Set
    End Property

    Public Property ValueFrom() As ValuePosition
        Get
            Return m_intValueFrom
        End Get
        Set(value As ValuePosition)
            m_intValueFrom = value
        End Set
    End Property

    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            ' Sanitizing happens only at assignment, so text set before DataType or AllowHTML
            ' changes is not re-checked afterwards.
            If (AllowHTML = False) AndAlso (DataType = Tbl.ColumnDataType.colNotSpecified OrElse DataType = Tbl.ColumnDataType.colText) Then
                MyBase.Text = StringExtensions.Sanitize(value)
            Else
                MyBase.Text = value
            End If
        End Set
    End Property

    Public Property MinimizeCellAttr() As Boolean
        Get
            Return m_bolMinimizeCellAttr
        End Get
        Set(value As Boolean)
            m_bolMinimizeCellAttr = value
        End Set
    End Property

    ''' <summary>
    ''' The getter reports 0 for integer columns whatever is stored, and the setter clamps
    ''' negatives, e.g. -3 becomes 0.
    ''' </summary>
    Public Property DecimalPlace() As Short
        Get
            If DataType = Tbl.ColumnDataType.colInteger Then
                Return 0
            Else
                Return m_intDecimalPlace
            End If
        End Get
        Set(value As Short)
            If DataType = Tbl.ColumnDataType.colInteger Then
                m_intDecimalPlace = 0
            Else
                m_intDecimalPlace = Math.Max(0, value)
            End If
        End Set
    End Property

    Public Property DataType() As Tbl.ColumnDataType
        Get
            Return m_intDataType
        End Get
        Set(value As Tbl.ColumnDataType)
            m_intDataType = value
        End Set
    End Property

    Public Property AllowHTML() As Boolean
        Get
            Return m_bolAllowHTML
        End Get
        Set(value As Boolean)
            m_bolAllowHTML = value
        End Set
    End Property

    Public Property BorderBottom() As Boolean
        Get
            Return m_bolBorderBottom
        End Get
        Set(value As Boolean)
            m_bolBorderBottom = value
        End Set
    End Property

    Public Property ByPassFormat() As Boolean
        Get
            Return m_bolByPassFormat
        End Get
        Set(value As Boolean)
            m_bolByPassFormat = value
        End Set
    End Property

    Public Property bolNobr() As Boolean
        Get
            Return m_bolNobr
        End Get
        Set(value As Boolean)
            m_bolNobr = value
        End Set
    End Property

    Public Property bUseOriginalValueAsCellValue() As Boolean
        Get
            Return m_bUseOriginalValueAsCellValue
        End Get
        Set(value As Boolean)
            m_bUseOriginalValueAsCellValue = value
        End Set
    End Property

    ''' <summary>
    ''' Any type not listed, including colNotSpecified, maps to String; integers map to Int64, not
    ''' Int32.
    ''' </summary>
    Public Function GetSqlColumnType() As Type
        Select Case DataType
            Case Tbl.ColumnDataType.colText
                Return Type.GetType("System.String")
            Case Tbl.ColumnDataType.colDate
                Return Type.GetType("System.DateTime")
            Case Tbl.ColumnDataType.colInteger
                Return Type.GetType("System.Int64")
            Case Tbl.ColumnDataType.colNumber
                Return Type.GetType("System.Decimal")
            Case Tbl.ColumnDataType.colBoolean
                Return Type.GetType("System.Boolean")
            Case Else
                Return Type.GetType("System.String")
        End Select
    End Function

    ''' <summary>
    ''' When unset, the getter returns Text. Setting Nothing restores this fallback, while DBNull
    ''' stores an empty string, so the getter then returns "" rather than Text.
    ''' </summary>
    Public Property CellValue() As Object
        Get
            If (IsNothing(m_oCellValue)) Then
                Return Me.Text
            End If
            Return m_oCellValue
        End Get
        Set(value As Object)
            If (IsDBNull(value)) Then
                m_oCellValue = String.Empty
            Else
                If (Not AllowHTML) AndAlso DataType = Tbl.ColumnDataType.colText Then
                    m_oCellValue = If(value Is Nothing, value, value.ToString.Sanitize())
                Else
                    m_oCellValue = value
                End If
            End If

        End Set

    End Property

    Public Property ColumnRequired() As Boolean
        Get
            Return m_blnColumnRequired
        End Get
        Set(value As Boolean)
            m_blnColumnRequired = value
        End Set
    End Property

    ''' <summary>
    ''' Order matters: DataType is loaded first so the DecimalPlace and Text setters see the loaded
    ''' type, and AllowHTML is loaded before Text so sanitizing uses the loaded flag. Name and Text
    ''' read InnerText directly, so those elements must be present.
    ''' </summary>
    Public Sub DeSerialize(ByRef oNode As XmlElement)
        Dim oTblCellTemp As New TblCell
        Dim oTempNode As XmlElement
        Dim intTemp As Integer

        oTempNode = oNode.SelectSingleNode("DataType")
        DataType = Utility.GetXmlNodeEnumValue(Me.DataType, oTempNode)
        oTempNode = oNode.SelectSingleNode("ValueFrom")
        ValueFrom = Utility.GetXmlNodeEnumValue(Me.ValueFrom, oTempNode)
        Name = oNode.SelectSingleNode("Name").InnerText
        oTempNode = oNode.SelectSingleNode("DisplayMode")
        DisplayMode = Utility.GetXmlNodeEnumValue(Me.DisplayMode, oTempNode)
        oTempNode = oNode.SelectSingleNode("DisplayColumn")
        DisplayColumn = Utility.GetXmlNodeEnumValue(Me.DisplayColumn, oTempNode)
        oTempNode = oNode.SelectSingleNode("DecimalPlace")
        intTemp = Utility.GetXmlNodeInt16Value(oTempNode)
        ' Goes through the DecimalPlace setter, so an integer DataType loaded above forces 0.
        DecimalPlace = intTemp
        oTempNode = oNode.SelectSingleNode("bUseOriginalValueAsCellValue")
        bUseOriginalValueAsCellValue = Utility.GetXmlNodeBooleanValue(oTempNode)
        oTempNode = oNode.SelectSingleNode("AllowHTML")
        AllowHTML = Utility.GetXmlNodeBooleanValue(oTempNode)
        oTempNode = oNode.SelectSingleNode("Nobr")
        bolNobr = Utility.GetXmlNodeBooleanValue(oTempNode)
        oTempNode = oNode.SelectSingleNode("ColSpan")
        ColumnSpan = Utility.GetXmlNodeInt32Value(oTempNode)
        ' Runs after DataType and AllowHTML are set, so a stored HTML text survives only if
        ' AllowHTML was true in the document.
        Text = oNode.SelectSingleNode("Text").InnerText
        oTempNode = oNode.SelectSingleNode("BorderBottom")
        BorderBottom = Utility.GetXmlNodeBooleanValue(oTempNode)
    End Sub

    ''' <summary>
    ''' Enums are written as integers through CInt, matching what DeSerialize reads. CellValue,
    ''' MinimizeCellAttr and ColumnRequired are not written, so they keep their defaults after a
    ''' round trip.
    ''' </summary>
    Public Function Serialize() As XmlDocument
        Dim strXML As String = "<cell/>"
        Dim oXmlDoc As XmlDocument = New XmlDocument
        oXmlDoc.LoadXml(strXML)
        Dim oXmlRootElement As XmlElement = oXmlDoc.DocumentElement

        Utility.AddANode(oXmlDoc, oXmlRootElement, "DataType", CInt(DataType))
        Utility.AddANode(oXmlDoc, oXmlRootElement, "ValueFrom", CInt(ValueFrom))
        Utility.AddANode(oXmlDoc, oXmlRootElement, "Name", Name)
        Utility.AddANode(oXmlDoc, oXmlRootElement, "DisplayMode", CInt(DisplayMode))
        Utility.AddANode(oXmlDoc, oXmlRootElement, "DisplayColumn", CInt(DisplayColumn))
        ' Uses the getter, so an integer column always writes 0.
        Utility.AddANode(oXmlDoc, oXmlRootElement, "DecimalPlace", DecimalPlace)
        Utility.AddANode(oXmlDoc, oXmlRootElement, "bUseOriginalValueAsCellValue", bUseOriginalValueAsCellValue)
        Utility.AddANode(oXmlDoc, oXmlRootElement, "AllowHTML", AllowHTML)
        Utility.AddANode(oXmlDoc, oXmlRootElement, "Nobr", bolNobr)
        Utility.AddANode(oXmlDoc, oXmlRootElement, "ColSpan", ColumnSpan)
        Utility.AddANode(oXmlDoc, oXmlRootElement, "Text", Text)
        Utility.AddANode(oXmlDoc, oXmlRootElement, "BorderBottom", BorderBottom)

        Return oXmlDoc
    End Function

    ''' <summary>
    ''' The raw Text becomes the CT tooltip, and a working copy is converted for display.
    ''' </summary>
    Protected Overrides Sub Render(ByVal Output As HtmlTextWriter)
        Dim strTemp As String
        Dim c_strCellToolTip As String

        strTemp = Text
        c_strCellToolTip = strTemp
        ' CV is set only if not already present. CellValue falls back to Text when no value was
        ' assigned.
        If IsNothing(Me.Attributes("CV")) Then
            Me.Attributes("CV") = CellValue.ToString
        End If

        If MinimizeCellAttr = False Then
            If IsNothing(Me.Attributes("CT")) Then
                Me.Attributes("CT") = c_strCellToolTip
            End If
            ' For boolean columns CT is overwritten with the value even if it was preset.
            If DataType = Tbl.ColumnDataType.colBoolean Then
                Me.Attributes("CT") = CellValue.ToString
            End If
            Me.Attributes("DT") = DataType
            ' GetHashCode on an Int32 enum yields its numeric value, and on a Boolean yields 1 or
            ' 0, so D and AH carry plain numbers.
            Me.Attributes("D") = DisplayMode.GetHashCode.ToString
            Me.Attributes("AH") = AllowHTML.GetHashCode
            If (Not (String.Compare(Name, String.Empty) = 0)) Then Me.Attributes("N") = Name
            Me.Attributes("DP") = DecimalPlace.ToString
        End If


        ' Clears any width so the rendered cell has no width style.
        Me.Width = Unit.Empty
        If AllowHTML = False Then
            ' Boolean cells skip ConvToHTML. The tooltip is filled from the text only when the
            ' value is not "0" or "1" and no tooltip exists, e.g. a value of "True" with text
            ' "Yes" gets tooltip "Yes".
            If DataType = Tbl.ColumnDataType.colBoolean Then
                If CellValue.ToString <> "0" _
                    And CellValue.ToString <> "1" _
                    And (String.Compare(Me.ToolTip, String.Empty) = 0) Then
                    Me.ToolTip = c_strCellToolTip
                End If
            Else
                strTemp = Utility.ConvToHTML(strTemp)
            End If
        End If
        ' Tests the original Text, not the converted copy. Child controls added before rendering
        ' suppress the &nbsp; placeholder.
        If (String.Compare(Trim(Text), String.Empty) = 0) And (Me.Controls.Count = 0) Then
            strTemp = "&nbsp;"
        End If
        ' With nobr on, line breaks are not converted, so the text stays on one line.
        If bolNobr = False Then
            strTemp = Utility.ConvCRtoBR(strTemp)
        End If

        ' Inserted at index 0 so the opening tag precedes any child controls already present. The
        ' closing tag is appended last, wrapping everything.
        If bolNobr = True Then
            Me.Controls.AddAt(0, New LiteralControl("<nobr>"))
        End If

        Dim objRequired As HtmlGenericControl
        ' The required marker follows any existing children and precedes the cell text.
        If ColumnRequired Then
            objRequired = New HtmlGenericControl("span")
            objRequired.Attributes.Add("class", "requiredTable")
            objRequired.InnerText = "* "
            Me.Controls.Add(objRequired)
        End If

        ' Because the cell now has children, the base TableCell renders them instead of Text, so
        ' this converted literal is what appears.
        Me.Controls.Add(New LiteralControl(strTemp))
        If bolNobr = True Then
            Me.Controls.Add(New LiteralControl("</nobr>"))
        End If

        MyBase.Render(Output)
    End Sub
End Class
