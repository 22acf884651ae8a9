' Turns table column settings into XML and rebuilds them from it, and copies columns and their
' hover settings. Column.Serialize writes one child element per setting under a "column" root and
' hands that root to ColumnHoverParam.Serialize, which adds a "HoverParam" element carrying
' attributes. Column.DeSerialize reads the same element names back and passes any "HoverParam"
' child to ColumnHoverParam.DeSerialize. The element names written and read must stay identical on
' both sides. RowParam does the same round trip for a row parameter, with root "RowParam" and
' lowercase "pid" and "type" elements. Both classes have a copy constructor that resets every
' field to its default before copying.
Imports System
Imports System.Collections.Generic
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Xml
Imports System.Security.Permissions
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Extensions

Namespace CPTable
Partial Public Class Table
    Inherits WebControl
    Implements IWebControl

    Partial Public Class Column
        ''' <summary>
        ''' Builds a new standalone XmlDocument for this column. To rebuild a column from it, pass
        ''' the result's DocumentElement to DeSerialize, because DeSerialize takes an element and
        ''' not a document.
        ''' </summary>
        Public Function Serialize() As System.Xml.XmlDocument
            Dim oDom As New System.Xml.XmlDocument
            ' LoadXml creates the root "column" element, and every setting is appended beneath it
            ' as a child element named after the setting.
            oDom.LoadXml("<column/>")
            Dim oDocumentNode As XmlElement = oDom.DocumentElement

            Utility.AddANode(oDom, oDocumentNode, "Id", _sId)
            Utility.AddANode(oDom, oDocumentNode, "Title", _sTitle)
            Utility.AddANode(oDom, oDocumentNode, "Type", _iType.ToString)
            Utility.AddANode(oDom, oDocumentNode, "Order", _iOrder.ToString)
            Utility.AddANode(oDom, oDocumentNode, "Width", _iWidth.ToString)
            Utility.AddANode(oDom, oDocumentNode, "TitleAlign", _iTitleAlign.ToString)
            Utility.AddANode(oDom, oDocumentNode, "BodyAlign", _iBodyAlign.ToString)
            Utility.AddANode(oDom, oDocumentNode, "DisplayType", _iDisplayType.ToString)
            ' Boolean fields are passed without ToString, so AddANode's Boolean overload decides
            ' the stored text. DeSerialize reads most of these back through
            ' GetXmlNodeBooleanValue.
            Utility.AddANode(oDom, oDocumentNode, "CheckedOn1", _bCheckedOn1)
            Utility.AddANode(oDom, oDocumentNode, "PresentCheckedIdOnClient", _bPresentCheckedIdOnClient)
            Utility.AddANode(oDom, oDocumentNode, "FilterType", _iFilterType.ToString)
            Utility.AddANode(oDom, oDocumentNode, "AllowFilter", _bAllowFilter)
            ' The date format is stored under the element name "Format" and read back into
            ' ColumnDateFormat.
            Utility.AddANode(oDom, oDocumentNode, "Format", _dFormat.ToString)
            Utility.AddANode(oDom, oDocumentNode, "NumDigitsAfterDecimal", _iNumDigitsAfterDecimal.ToString)
            ' _sMouseOverStyle holds a CPTableMouseOverStyle value despite its prefix, so ToString
            ' writes the enum member name.
            Utility.AddANode(oDom, oDocumentNode, "MouseOverStyle", _sMouseOverStyle.ToString)
            Utility.AddANode(oDom, oDocumentNode, "Suppressible", _bSuppressible)
            Utility.AddANode(oDom, oDocumentNode, "Hidden", _bHidden)
            Utility.AddANode(oDom, oDocumentNode, "LockCheckbox", _bLockCheckbox)
            Utility.AddANode(oDom, oDocumentNode, "LockCheckboxLookupColumn", _iLockCheckboxLookupColumn.ToString)
            Utility.AddANode(oDom, oDocumentNode, "NumericFormatName", _sNumericFormatName)
            Utility.AddANode(oDom, oDocumentNode, "DisplayFormatCulturalAware", _bDisplayFormatCulturalAware)
            Utility.AddANode(oDom, oDocumentNode, "DisplayFormat", _sDisplayFormat)
            Utility.AddANode(oDom, oDocumentNode, "DisplayCheckAllMenu", _bDisplayCheckAllMenu)

            Utility.AddANode(oDom, oDocumentNode, "SummaryLineType", _iSummaryLineType.ToString)
            Utility.AddANode(oDom, oDocumentNode, "SummaryString", _sSummaryString)
            Utility.AddANode(oDom, oDocumentNode, "TotalCalcuType", _iTotalCalcuType.ToString)
            Utility.AddANode(oDom, oDocumentNode, "ColumnSortable", _bColumnSortable)
            Utility.AddANode(oDom, oDocumentNode, "ReportColumnId", _sReportColumnId)
            Utility.AddANode(oDom, oDocumentNode, "ReportLinkIdName", _sReportLinkIdName)

            ' Enum values serialize as member names through ToString, so renaming an enum member
            ' changes the XML text that existing stored documents contain.
            Utility.AddANode(oDom, oDocumentNode, "ColumnWrap", m_ColumnWrap.ToString)
            Utility.AddANode(oDom, oDocumentNode, "TitleWrap", m_TitleWrap.ToString)
            Utility.AddANode(oDom, oDocumentNode, "RowLevelTotalCalculation", m_RowLevelTotalCalculation.ToString)
            Utility.AddANode(oDom, oDocumentNode, "RowTotalSummaryType", m_RowTotalSummaryType.ToString)
            Utility.AddANode(oDom, oDocumentNode, "RowTotal2SummaryType", m_RowTotal2SummaryType.ToString)

            Utility.AddANode(oDom, oDocumentNode, "ColumnLinkType", m_ColumnLinkType.ToString)
            Utility.AddANode(oDom, oDocumentNode, "LinkToReportId", Me.LinkToReportId.ToString)
            ' Calling ToString on a Nothing string raises NullReferenceException. Both
            ' constructors start these link fields at String.Empty.
            Utility.AddANode(oDom, oDocumentNode, "LinkReportParameterColumnIds", m_sLinkReportParameterColumnIds.ToString)
            Utility.AddANode(oDom, oDocumentNode, "LinkReportRuntimeFilterIds", m_sLinkReportRuntimeFilterIds.ToString)
            ' The element name uses "ParameterS" while the field is
            ' m_sLinkReportParametersRuntimeFilterIds. DeSerialize reads the same element name
            ' into LinkReportParameterSRuntimeFilterIds.
            Utility.AddANode(oDom, oDocumentNode, "LinkReportParameterSRuntimeFilterIds", m_sLinkReportParametersRuntimeFilterIds.ToString)
            Utility.AddANode(oDom, oDocumentNode, "LinkReportParameterDRuntimeFilterIds", m_sLinkReportParameterDRuntimeFilterIds.ToString)

            Utility.AddANode(oDom, oDocumentNode, "CrossTabColumnId", _sCrossTabColumnId)
            ' The value is read back only if the element exists, so documents without it still
            ' load.
            Utility.AddANode(oDom, oDocumentNode, "CrossTabSqlIndex", Me.CrossTabSqlIndex)

            ' The hover element is written only when one is set. DeSerialize treats a missing
            ' "HoverParam" element as optional.
            If Not HoverParam Is Nothing Then
                HoverParam.Serialize(oDocumentNode)

            End If

            Return oDom
        End Function

        ''' <summary>
        ''' Every element read with SelectSingleNode(...).InnerText is required. SelectSingleNode
        ''' returns Nothing for a missing child, so the InnerText call raises
        ''' NullReferenceException. Only CrossTabSqlIndex, CrossTabColumnId and HoverParam are
        ''' checked for presence first.
        ''' </summary>
        Public Shared Function DeSerialize(ByRef oNode As System.Xml.XmlElement) As Column
            ' The new Column starts with the defaults set by the parameterless constructor.
            ' Optional elements that are absent leave those defaults in place.
            Dim oColumn As New Column

            With oColumn
                .Title = oNode.SelectSingleNode("Title").InnerText
                .Id = oNode.SelectSingleNode("Id").InnerText
                ' The enum helper receives the property's current value, which is the constructor
                ' default, along with the node. The result is cast to the property's enum type.
                .ColumnType = CType(Utility.GetXmlNodeEnumValue(.ColumnType, oNode.SelectSingleNode("Type")), ColumnDataType)
                ' CType from String to Int16 parses the text, so "12" gives 12. Text that is not a
                ' number, or a value outside -32768..32767 such as "40000", throws.
                .Order = CType(oNode.SelectSingleNode("Order").InnerText, Int16)
                .Width = CType(oNode.SelectSingleNode("Width").InnerText, Int16)
                .TitleAlign = CType(Utility.GetXmlNodeEnumValue(.TitleAlign, oNode.SelectSingleNode("TitleAlign")), AlignType)
                .BodyAlign = CType(Utility.GetXmlNodeEnumValue(.BodyAlign, oNode.SelectSingleNode("BodyAlign")), AlignType)
                .DisplayType = CType(Utility.GetXmlNodeEnumValue(.DisplayType, oNode.SelectSingleNode("DisplayType")), ColumnDisplayType)
                .CheckedOn1 = Utility.GetXmlNodeBooleanValue(oNode.SelectSingleNode("CheckedOn1"))
                .PresentCheckedIdOnClient = Utility.GetXmlNodeBooleanValue(oNode.SelectSingleNode("PresentCheckedIdOnClient"))

                .FilterType = CType(Utility.GetXmlNodeEnumValue(.FilterType, oNode.SelectSingleNode("FilterType")), ColumnFilterType)
                .AllowFilter = Utility.GetXmlNodeBooleanValue(oNode.SelectSingleNode("AllowFilter"))
                .ColumnDateFormat = CType(Utility.GetXmlNodeEnumValue(.ColumnDateFormat, oNode.SelectSingleNode("Format")), DateFormat)
                ' The constructor default of -1 is written as "-1" and parses back to -1, so an
                ' unset digit count survives the round trip.
                .NumDigitsAfterDecimal = CType(oNode.SelectSingleNode("NumDigitsAfterDecimal").InnerText, Short)
                .MouseOverStyle = CType(Utility.GetXmlNodeEnumValue(.MouseOverStyle, oNode.SelectSingleNode("MouseOverStyle")), CPTableMouseOverStyle)
                .Suppressible = Utility.GetXmlNodeBooleanValue(oNode.SelectSingleNode("Suppressible"))
                .Hidden = Utility.GetXmlNodeBooleanValue(oNode.SelectSingleNode("Hidden"))
                .LockCheckbox = Utility.GetXmlNodeBooleanValue(oNode.SelectSingleNode("LockCheckbox"))
                .LockCheckboxLookupColumn = CType(oNode.SelectSingleNode("LockCheckboxLookupColumn").InnerText, Int32)
                ' The property is spelled NumbericFormatName while the element is
                ' NumericFormatName. Both must keep their current spellings for existing XML to
                ' load.
                .NumbericFormatName = oNode.SelectSingleNode("NumericFormatName").InnerText
                ' This setting uses Visual Basic's Boolean conversion rather than
                ' GetXmlNodeBooleanValue. That conversion accepts "True"/"False" or numeric text
                ' (nonzero is True) and throws on anything else.
                .DisplayFormatCulturalAware = CType(oNode.SelectSingleNode("DisplayFormatCulturalAware").InnerText, Boolean)
                .DisplayFormat = oNode.SelectSingleNode("DisplayFormat").InnerText
                .DisplayCheckAllMenu = Utility.GetXmlNodeBooleanValue(oNode.SelectSingleNode("DisplayCheckAllMenu"))

                .SummaryLineType = CType(Utility.GetXmlNodeEnumValue(.SummaryLineType, oNode.SelectSingleNode("SummaryLineType")), SummaryLineType)
                .SummaryString = oNode.SelectSingleNode("SummaryString").InnerText
                .TotalCalcuType = CType(Utility.GetXmlNodeEnumValue(.TotalCalcuType, oNode.SelectSingleNode("TotalCalcuType")), ColumnTotalCalcuType)
                .ColumnSortable = Utility.GetXmlNodeBooleanValue(oNode.SelectSingleNode("ColumnSortable"))
                .ReportColumnId = oNode.SelectSingleNode("ReportColumnId").InnerText
                .ReportLinkIdName = oNode.SelectSingleNode("ReportLinkIdName").InnerText

                ' The wrap and row-total types are nested enums of IPlugInColumn and
                ' ICrossTabTableHeader, so the casts must name those nested types.
                .ColumnWrap = CType(Utility.GetXmlNodeEnumValue(.ColumnWrap, oNode.SelectSingleNode("ColumnWrap")), IPlugInColumn.ColumnWrapType)
                .TitleWrap = CType(Utility.GetXmlNodeEnumValue(.TitleWrap, oNode.SelectSingleNode("TitleWrap")), IPlugInColumn.ColumnWrapType)
                .RowLevelTotalCalculation = CType(Utility.GetXmlNodeEnumValue(.RowLevelTotalCalculation, oNode.SelectSingleNode("RowLevelTotalCalculation")), ICrossTabTableHeader.RowLevelTotalCalculationType)
                .RowTotalSummaryType = CType(Utility.GetXmlNodeEnumValue(.RowTotalSummaryType, oNode.SelectSingleNode("RowTotalSummaryType")), SummaryLineType)
                .RowTotal2SummaryType = CType(Utility.GetXmlNodeEnumValue(.RowTotal2SummaryType, oNode.SelectSingleNode("RowTotal2SummaryType")), SummaryLineType)

                .ColumnLinkType = CType(Utility.GetXmlNodeEnumValue(.ColumnLinkType, oNode.SelectSingleNode("ColumnLinkType")), LinkType)
                .LinkToReportId = oNode.SelectSingleNode("LinkToReportId").InnerText
                .LinkReportParameterColumnIds = oNode.SelectSingleNode("LinkReportParameterColumnIds").InnerText
                .LinkReportRuntimeFilterIds = oNode.SelectSingleNode("LinkReportRuntimeFilterIds").InnerText
                .LinkReportParameterSRuntimeFilterIds = oNode.SelectSingleNode("LinkReportParameterSRuntimeFilterIds").InnerText
                .LinkReportParameterDRuntimeFilterIds = oNode.SelectSingleNode("LinkReportParameterDRuntimeFilterIds").InnerText

                ' If the element is missing, CrossTabSqlIndex keeps the -1 set by the constructor.
                ' If the element is present but not numeric, the CType throws.
                If Not oNode.SelectSingleNode("CrossTabSqlIndex") Is Nothing Then
                    .CrossTabSqlIndex = CType(oNode.SelectSingleNode("CrossTabSqlIndex").InnerText, Int32)
                End If

                If Not oNode.SelectSingleNode("CrossTabColumnId") Is Nothing Then
                    .CrossTabColumnId = oNode.SelectSingleNode("CrossTabColumnId").InnerText

                End If

                ' Parsing the nested element is left to ColumnHoverParam.DeSerialize. Without the
                ' element, HoverParam keeps whatever the new Column starts with.
                If Not oNode.SelectSingleNode("HoverParam") Is Nothing Then
                    .HoverParam = ColumnHoverParam.DeSerialize(oNode.SelectSingleNode("HoverParam"))

                End If

            End With

            Return oColumn
        End Function

        ''' <summary>
        ''' Sets the defaults that DeSerialize relies on for optional elements. Note that Hidden and
        ''' Suppressible both start True.
        ''' </summary>
        Public Sub New()
            _iTitleAlign = AlignType.Center
            _iBodyAlign = AlignType.Right
            _iDisplayType = ColumnDisplayType.Normal
            _bCheckedOn1 = True
            _bPresentCheckedIdOnClient = False
            _iFilterType = ColumnFilterType.FilterString
            _bAllowFilter = True
            _iNumDigitsAfterDecimal = -1
            _sNumericFormatName = "G"
            _bDisplayFormatCulturalAware = False
            _sDisplayFormat = String.Empty
            _sMouseOverStyle = CPTableMouseOverStyle.AutoStyle
            _bSuppressible = True
            _bHidden = True
            _bLockCheckbox = False
            _iLockCheckboxLookupColumn = -1
            _bDisplayCheckAllMenu = False
            _iSummaryLineType = SummaryLineType.None
            _sSummaryString = ""
            ' The running-total accumulators (_iSumType at -1, the sums and the column amount at
            ' zero) begin empty. They are not written by Serialize.
            _iSumType = -1
            _iSumInt64 = 0
            _dSumDouble = 0.0#
            _dSumDecimal = 0.0@
            _sSumSingle = 0.0!
            _iColumnAmount = 0
            _iTotalCalcuType = ColumnTotalCalcuType.AutoCalcu
            m_ColumnWrap = IPlugInColumn.ColumnWrapType.Default
            m_TitleWrap = IPlugInColumn.ColumnWrapType.Default
            _bColumnSortable = True
            m_iCrossTabIndex = -1

            _sReportColumnId = ""
            _sReportLinkIdName = "pid"

            m_RowLevelTotalCalculation = ICrossTabTableHeader.RowLevelTotalCalculationType.None
            m_RowTotalSummaryType = SummaryLineType.None
            m_RowTotal2SummaryType = SummaryLineType.None
            m_ColumnLinkType = LinkType.None
            m_sLinkToReportId = String.Empty
            m_sLinkReportParameterColumnIds = String.Empty
            m_sLinkReportRuntimeFilterIds = String.Empty
            m_sLinkReportParametersRuntimeFilterIds = String.Empty
            m_sLinkReportParameterDRuntimeFilterIds = String.Empty
            m_iCrossTabSqlIndex = -1

        End Sub

        ''' <summary>
        ''' Repeats every default from the parameterless constructor before copying, so fields the
        ''' copy block does not touch still get a defined starting value.
        ''' </summary>
        Public Sub New(ByVal oColumn As Column)
            _iTitleAlign = AlignType.Center
            _iBodyAlign = AlignType.Right
            _iDisplayType = ColumnDisplayType.Normal
            _bCheckedOn1 = True
            _bPresentCheckedIdOnClient = False
            _iFilterType = ColumnFilterType.FilterString
            _bAllowFilter = True
            _iNumDigitsAfterDecimal = -1
            _sNumericFormatName = "G"
            _bDisplayFormatCulturalAware = False
            _sDisplayFormat = String.Empty
            _sMouseOverStyle = CPTableMouseOverStyle.AutoStyle
            _bSuppressible = True
            _bHidden = True
            _bLockCheckbox = False
            _iLockCheckboxLookupColumn = -1
            _bDisplayCheckAllMenu = False
            _iSummaryLineType = SummaryLineType.None
            _sSummaryString = ""
            _iSumType = -1
            _iSumInt64 = 0
            _dSumDouble = 0.0#
            _dSumDecimal = 0.0@
            _sSumSingle = 0.0!
            _iColumnAmount = 0
            _iTotalCalcuType = ColumnTotalCalcuType.AutoCalcu
            m_ColumnWrap = IPlugInColumn.ColumnWrapType.Default
            m_TitleWrap = IPlugInColumn.ColumnWrapType.Default
            _bColumnSortable = True
            m_iCrossTabIndex = -1

            _sReportColumnId = ""
            _sReportLinkIdName = "pid"

            m_RowLevelTotalCalculation = ICrossTabTableHeader.RowLevelTotalCalculationType.None
            m_RowTotalSummaryType = SummaryLineType.None
            m_RowTotal2SummaryType = SummaryLineType.None
            m_ColumnLinkType = LinkType.None
            m_sLinkToReportId = String.Empty
            m_sLinkReportParameterColumnIds = String.Empty
            m_sLinkReportRuntimeFilterIds = String.Empty
            m_sLinkReportParametersRuntimeFilterIds = String.Empty
            m_sLinkReportParameterDRuntimeFilterIds = String.Empty
            m_iCrossTabSqlIndex = -1

            ' Copies through the public properties rather than the backing fields, so any setter
            ' logic also runs on the copy.
            With oColumn
                AllowFilter = .AllowFilter
                BodyAlign = .BodyAlign
                CheckedOn1 = .CheckedOn1
                ColumnDateFormat = .ColumnDateFormat
                ColumnLinkType = .ColumnLinkType
                ColumnSortable = .ColumnSortable
                ColumnType = .ColumnType
                ColumnWrap = .ColumnWrap
                DisplayCheckAllMenu = .DisplayCheckAllMenu
                DisplayType = .DisplayType
                FilterType = .FilterType
                Hidden = .Hidden
                Id = .Id
                LinkReportParameterColumnIds = .LinkReportParameterColumnIds
                LinkReportParameterDRuntimeFilterIds = .LinkReportParameterDRuntimeFilterIds
                LinkReportParameterSRuntimeFilterIds = .LinkReportParameterSRuntimeFilterIds
                LinkReportRuntimeFilterIds = .LinkReportRuntimeFilterIds
                LinkToReportId = .LinkToReportId
                LockCheckbox = .LockCheckbox
                LockCheckboxLookupColumn = .LockCheckboxLookupColumn
                MouseOverStyle = .MouseOverStyle
                NumbericFormatName = .NumbericFormatName
                DisplayFormatCulturalAware = .DisplayFormatCulturalAware
                DisplayFormat = .DisplayFormat
                NumDigitsAfterDecimal = .NumDigitsAfterDecimal
                Order = .Order
                PresentCheckedIdOnClient = .PresentCheckedIdOnClient
                ReportColumnId = .ReportColumnId
                ReportLinkIdName = .ReportLinkIdName
                RowLevelTotalCalculation = .RowLevelTotalCalculation
                RowTotalSummaryType = .RowTotalSummaryType
                RowTotal2SummaryType = .RowTotal2SummaryType
                ' SqlIndex is copied, but CrossTabSqlIndex, CrossTabColumnId and the running
                ' totals are not. The copy keeps -1, its starting value and empty totals for
                ' those.
                SqlIndex = .SqlIndex
                SummaryLineType = .SummaryLineType
                SummaryString = .SummaryString
                Suppressible = .Suppressible
                TitleAlign = .TitleAlign
                Title = .Title
                TitleWrap = .TitleWrap
                TotalCalcuType = .TotalCalcuType
                Width = .Width

                ' A hover setting is copied only when its type is StaticString. The copy is a new
                ' ColumnHoverParam, so editing it does not change the source column's hover
                ' settings. With any other hover type, or none, HoverParam is not assigned here.
                If Not .HoverParam Is Nothing AndAlso .HoverParam.HoverStringType = HoverStringType.StaticString Then
                    Dim oHoverParam As New ColumnHoverParam(.HoverParam)
                    HoverParam = oHoverParam

                End If

            End With
        End Sub

        ''' <summary>
        ''' Normalises a comma-separated list of ids by passing each piece through
        ''' Utility.GuidToString. For example, "a,b" becomes the two converted values joined by one
        ''' comma. An empty string returns String.Empty, and Nothing raises NullReferenceException
        ''' on Length.
        ''' </summary>
        Private Function ValidateIdString(ByVal Ids As String) As String
            If Ids.Length < 1 Then
                Return String.Empty
            End If

            Dim strArrayIds() As String
            Dim IntIChecker As Integer
            Dim IdString As New System.Text.StringBuilder

            ' Split keeps empty pieces, so "a,,b" or a trailing comma sends an empty string to
            ' GuidToString.
            strArrayIds = Ids.Split(","c)
            Try
                For IntIChecker = 0 To strArrayIds.Length - 1
                    ' A comma follows every converted piece, so after the loop there is exactly
                    ' one extra comma at the end.
                    IdString.Append(Utility.GuidToString(strArrayIds(IntIChecker)))
                    IdString.Append(",")
                Next
                ' This removes the trailing comma. Input of length one or more always yields at
                ' least one piece, so at least one comma is present to remove.
                IdString.Remove(IdString.Length - 1, 1)
            Catch ex As Exception
                ' Any failure, including one from GuidToString, is replaced by a plain Exception
                ' with this message. The original exception is not attached as the inner
                ' exception.
                Throw New Exception("The ID format is not correct.")
            End Try
            Return IdString.ToString
        End Function
    End Class

    ''' <summary>
    ''' A row parameter described by order, name, data type, SQL index and a primary-id flag, with
    ''' its own XML round trip.
    ''' </summary>
    Public Class RowParam
        Private _iOrder As Int16
        Private _iSqlIndex As Int16 'for plug-in table
        Private _bpid As Boolean

        Private _sName As String
        Private _itype As ColumnDataType

        ''' <summary>
        ''' SqlIndex starts at -1 and PrimaryId at False. Order, Name and Type keep their type
        ''' defaults of 0, Nothing and the zero enum value.
        ''' </summary>
        Public Sub New()
            _iSqlIndex = -1
            _bpid = False

        End Sub

        Public Property Type() As ColumnDataType
            Get
                Return _itype
            End Get
            Set(ByVal Value As ColumnDataType)
                _itype = Value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return _sName
            End Get
            Set(ByVal Value As String)
                _sName = Value
            End Set
        End Property

        Public Property Order() As Int16
            Get
                Return _iOrder
            End Get
            Set(ByVal Value As Int16)
                _iOrder = Value
            End Set
        End Property

        Public Property SqlIndex() As Integer
            Get
                Return _iSqlIndex
            End Get
            Set(ByVal Value As Integer)
                ' The Integer value is narrowed to Int16 with CShort, so any value outside
                ' -32768..32767 throws OverflowException.
                _iSqlIndex = CShort(Value)
            End Set
        End Property

        Public Property PrimaryId() As Boolean
            Get
                Return _bpid
            End Get
            Set(ByVal Value As Boolean)
                _bpid = Value
            End Set
        End Property


        ''' <summary>
        ''' Writes Order, pid, Name and type under a "RowParam" root. SqlIndex is not written, so a
        ''' deserialized RowParam has SqlIndex -1.
        ''' </summary>
        Public Function Serialize() As System.Xml.XmlDocument
            Dim oDom As New System.Xml.XmlDocument
            oDom.LoadXml("<RowParam/>")
            Dim oDocumentNode As XmlElement = oDom.DocumentElement

            ' below section code will create xml
            Utility.AddANode(oDom, oDocumentNode, "Order", _iOrder.ToString)
            ' The primary-id flag is stored under "pid" and the data type under lowercase "type".
            ' DeSerialize uses the same names.
            Utility.AddANode(oDom, oDocumentNode, "pid", _bpid)
            Utility.AddANode(oDom, oDocumentNode, "Name", _sName)
            Utility.AddANode(oDom, oDocumentNode, "type", _itype.ToString)

            Return oDom
        End Function

        ''' <summary>
        ''' All four elements are required. A missing one makes SelectSingleNode return Nothing, and
        ''' the call that follows throws. A non-numeric Order makes CShort throw.
        ''' </summary>
        Public Shared Function DeSerialize(ByRef oNode As System.Xml.XmlElement) As RowParam
            Dim oDataType As New RowParam With {
                .Order = CShort(oNode.SelectSingleNode("Order").InnerText),
                .PrimaryId = Utility.GetXmlNodeBooleanValue(oNode.SelectSingleNode("pid")),
                .Name = oNode.SelectSingleNode("Name").InnerText
            }

            With oDataType
                ' Type is set in a separate step because the enum helper takes the current Type
                ' value as an argument. At this point that value is still the default enum value.
                .Type = CType(Utility.GetXmlNodeEnumValue(.Type, oNode.SelectSingleNode("type")), ColumnDataType)

            End With

            Return oDataType
        End Function
    End Class


    Partial Public Class ColumnHoverParam
        ''' <summary>
        ''' These private field names are also the XML attribute names written by Serialize, so
        ''' renaming a field without updating Serialize leaves the stored names unchanged.
        ''' </summary>
        Private _iHoverStringType As HoverStringType
        Private _sHoverString As String
        Private _sFieldNumber As Int16
        Private _iDataType As ColumnDataType
        ''' <summary>
        ''' The display type is kept as Int16 and converted to and from ColumnDisplayType by the
        ''' DisplayType property.
        ''' </summary>
        Private _iDisplayType As Int16
        Private _dFormat As DateFormat
        Private _iNumDigitsAfterDecimal As Int16

        'Bug 805
        Private m_bUseColumnFormat As Boolean

        Public Property NumDigitsAfterDecimal() As Int16
            Get
                Return _iNumDigitsAfterDecimal
            End Get
            Set(Value As Int16)
                _iNumDigitsAfterDecimal = Value
            End Set
        End Property

        Public Property HoverDateFormat() As DateFormat
            Get
                Return _dFormat
            End Get
            Set(Value As DateFormat)
                _dFormat = Value
            End Set
        End Property

        Public Property DisplayType() As ColumnDisplayType
            Get
                Return CType(_iDisplayType, ColumnDisplayType)
            End Get
            Set(Value As ColumnDisplayType)
                _iDisplayType = CShort(Value)
            End Set
        End Property

        Public Property DataType() As ColumnDataType
            Get
                Return _iDataType
            End Get
            Set(Value As ColumnDataType)
                _iDataType = Value
            End Set
        End Property

        Public Property FieldNumber() As Int16
            Get
                Return _sFieldNumber
            End Get
            Set(Value As Int16)
                _sFieldNumber = Value
            End Set
        End Property

        Public Property HoverString() As String
            Get
                Return _sHoverString
            End Get
            Set(Value As String)
                _sHoverString = Value
            End Set
        End Property

        Public Property HoverStringType() As HoverStringType
            Get
                Return _iHoverStringType
            End Get
            Set(Value As HoverStringType)
                _iHoverStringType = Value
            End Set
        End Property

        Public Property UseColumnFormat() As Boolean
            Get
                Return m_bUseColumnFormat
            End Get
            Set(Value As Boolean)
                m_bUseColumnFormat = Value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to a StaticString hover with an empty string, string data type and display type
        ''' 0. FieldNumber, the date format and the digit count stay at their zero values.
        ''' </summary>
        Public Sub New()
            _iHoverStringType = HoverStringType.StaticString
            _sHoverString = ""
            _iDataType = ColumnDataType.ColumnTypeString
            _iDisplayType = 0
            m_bUseColumnFormat = False
        End Sub

        ''' <summary>
        ''' Resets the defaults and then copies all eight properties from the source, so the new
        ''' instance shares no state with oHoverParam except the immutable string.
        ''' </summary>
        Public Sub New(ByVal oHoverParam As ColumnHoverParam)
            _iHoverStringType = HoverStringType.StaticString
            _sHoverString = ""
            _iDataType = ColumnDataType.ColumnTypeString
            _iDisplayType = 0
            m_bUseColumnFormat = False

            With oHoverParam
                Me.DataType = .DataType
                Me.DisplayType = .DisplayType
                Me.FieldNumber = .FieldNumber
                Me.HoverDateFormat = .HoverDateFormat
                Me.HoverString = .HoverString
                Me.HoverStringType = .HoverStringType
                Me.NumDigitsAfterDecimal = .NumDigitsAfterDecimal
                Me.UseColumnFormat = .UseColumnFormat
            End With

        End Sub

        ''' <summary>
        ''' Adds a "HoverParam" child to oNode instead of building a separate document. All settings
        ''' become attributes, with enums written by name through ToString.
        ''' </summary>
        Public Sub Serialize(ByRef oNode As System.Xml.XmlElement)
            ' The element is created by oNode's own document because AppendChild rejects a node
            ' that belongs to a different XmlDocument.
            Dim oDocumentNode As System.Xml.XmlElement = oNode.OwnerDocument.CreateElement("HoverParam")
            oDocumentNode.SetAttribute("_iHoverStringType", _iHoverStringType.ToString)
            oDocumentNode.SetAttribute("_sHoverString", _sHoverString)
            oDocumentNode.SetAttribute("_sFieldNumber", _sFieldNumber.ToString)
            oDocumentNode.SetAttribute("_iDataType", _iDataType.ToString)
            oDocumentNode.SetAttribute("_iDisplayType", _iDisplayType.ToString)
            oDocumentNode.SetAttribute("_dFormat", _dFormat.ToString)
            oDocumentNode.SetAttribute("_iNumDigitsAfterDecimal", _iNumDigitsAfterDecimal.ToString)

            If m_bUseColumnFormat Then
                oDocumentNode.SetAttribute("UseColumnFormat", "1")
            Else
                oDocumentNode.SetAttribute("UseColumnFormat", "0")
            End If

            ' The child is appended at the end, so in Column.Serialize it comes after every column
            ' element.
            oNode.AppendChild(oDocumentNode)
        End Sub
    End Class

End Class
End Namespace
