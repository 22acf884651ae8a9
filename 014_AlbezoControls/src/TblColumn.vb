Option Explicit On

Imports System.Web.UI.WebControls
Imports System.Xml

Imports System.Web.HttpUtility
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Enumerations
''' --------------------------------------------------------------------------------
''' <summary>
''' 	Tbl Column object representation.
''' </summary>
''' --------------------------------------------------------------------------------
Public Class TblColumn
    Inherits TblCell

#Region "Variable Declaration"

    '-----------------
    '	Class Members
    '-----------------
    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Whether the column can be sorted by click on the header.  True means that it can  be sorted.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private _bolAllowColSort As Boolean = True

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Filter type of the column
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private _intFilterType As FilterTypeStyle = FilterTypeStyle.None

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Whether the column can be suppressed
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private _bolAllowSuppress As Boolean = True

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Summary type of the column
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private _intSummaryType As SummaryTypeStyle = SummaryTypeStyle.None
    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Method that will be invoke when Summary the column.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private _strOnCalSumTotal As String = String.Empty

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Method that will be invoke when Pre-Render.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private _strOnPreRenderSumLine As String = String.Empty

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' SQL text index
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private _intTextSqlIndex As Int32 = -1

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' SQL value index
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private _intValueSqlIndex As Int32 = -1

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Fixed tooltip (will be rendered to the HTML title attribute)
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private _strFixedToolTip As String = String.Empty

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' The StoreChkboxId is used only when an option of Onclick on a cell is on Checkbox mode. In this mode, 
    ''' the checkbox in a column which has StoreChkboxId = True will store the RowId value in its attributes, 
    ''' which can be used in the clientside Onclick MSR method code.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private _bolStoreChkboxId As Boolean = False

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' The horizontal alignment of the Body.  
    ''' </summary>
    ''' <remarks>
    ''' Set horizontal a column's body alignment.
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private _intBodyHorizontalAlign As HorizontalAlign = HorizontalAlign.NotSet

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Specify if value of cells will be change instantly. True = instantly.
    ''' </summary>
    ''' <remarks>
    ''' Does onclick event for text box like "number onliner, date picker" 
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Protected m_bolInstantChange As Boolean = True

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Number of digits in decimal.
    ''' </summary>
    ''' <remarks>
    ''' If a number has decimal point, the number of digits after decimal.
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private _iNumDigitsAfterDecimal As Int16 = -1 'Number of digits after decimal e.g. 3.3000

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' DotNet Numeric Format Name.
    ''' "C": US Dollar Currency Code
    ''' "d": Short Date
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private _sNumericFormatName As String = "G"

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' A Boolean value indicates whether display format provided by system consultant is culture-aware.
    ''' </summary>
    ''' <remarks>Issue-86963:Phase4- Implement Cross Culture format for arabic Date</remarks>
    ''' ------------------------------------------------------------------------
    Private _bDisplayFormatCulturalAware As Boolean = False

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' DisplayFormat set in TSR, will be applied to every cell of column.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private _sDisplayFormat As String = String.Empty

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Wrap property of the column.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Protected m_ColumnWrap As ColumnWrapType = ColumnWrapType.Default

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Wrap property of the column title.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Protected m_TitleWrap As ColumnWrapType = ColumnWrapType.Default

    ''' ------------------------------------------------------------------------
    '''<summary>
    '''to refer a corresponding column in corresponding ReportColumn in case of CrossTabTable, ReportColumnId is not meaningful and just like pound of couple weight
    '''</summary>
    ''' ------------------------------------------------------------------------
    Private _sCrossTabColumnId As String = String.Empty

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Cross-tab header index.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private m_iCrossTabSqlIndex As Int32 = -1

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Cross-tab column index. Applicable only for column that resides in CrossTabTable
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private m_iCrossTabIndex As Int32 = -1

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' SQL indexes (e.g. value index|text index|colorcode index ... etc.).
    ''' </summary>
    ''' <remarks>
    ''' Text and value index are separated by the "|" character.
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private _strSqlIndexes As String = String.Empty
    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Specify if the column is a plug-in column.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private _bolPlugInColumn As Boolean = False

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' ReportColumnId.
    ''' </summary>
    ''' <remarks>
    ''' ReportColumnId format: "TableId_Column_Index"
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private _sReportColumnId As String = String.Empty

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Report Link Id Name.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private _sReportLinkIdName As String = "pid"

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Row level total calculation type.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private m_RowLevelTotalCalculation As ICrossTabTableHeader.RowLevelTotalCalculationType = ICrossTabTableHeader.RowLevelTotalCalculationType.None

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Row total summary type.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private m_RowTotalSummaryType As Tbl.SummaryLineType = Tbl.SummaryLineType.None

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Second row total summary type.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private m_RowTotal2SummaryType As Tbl.SummaryLineType = Tbl.SummaryLineType.None

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' ColumnLinkType.
    ''' </summary>
    ''' <remarks>
    ''' ColumnLinkType "Report, Page, None"
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private m_ColumnLinkType As Tbl.LinkType = Tbl.LinkType.None

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Id of the linked report.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private m_sLinkToReportId As String = String.Empty

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' LinkReportParameterColumnIds.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private m_sLinkReportParameterColumnIds As String = String.Empty

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' LinkReportRuntimeFilterIds.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private m_sLinkReportRuntimeFilterIds As String = String.Empty

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' LinkReportParametersRuntimeFilterIds.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private m_sLinkReportParametersRuntimeFilterIds As String = String.Empty

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' LinkReportParameterDRuntimeFilterIds.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private m_sLinkReportParameterDRuntimeFilterIds As String = String.Empty

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Column hyperlink.
    ''' </summary>
    ''' <remarks>
    ''' Column hyperlink.
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Private _oLink As New Hyperlink()

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Metadata field, this is the key to access the correct information
    ''' </summary>
    ''' <remarks></remarks>
    ''' ------------------------------------------------------------------------
    Private _strMetadataField As String = String.Empty

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Boolean to check metadata diable or not
    ''' </summary>
    ''' <remarks></remarks>
    ''' ------------------------------------------------------------------------
    Private _bolMetaDataDisabled As Boolean = False

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' an instance of Metadata
    ''' </summary>
    ''' <remarks></remarks>
    ''' ------------------------------------------------------------------------
    Private _metadata As Albezo.CommonServices.MetaDataV2.MetaDataEntity = Nothing
#End Region

#Region "Property"

    '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
    '   Name:           AllowColSort
    '   Purpose:        Mutator - Accessor to the _bolAllowColSort field.
    '                   Whether the column can be sort or not.
    '                   True means that it can be sorted by click on the header.
    '   Date Created:   11/22/2004
    '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
    Public Property AllowColSort() As Boolean
        Get

            Return _bolAllowColSort
        End Get
        Set(ByVal Value As Boolean)

            _bolAllowColSort = Value
        End Set
    End Property
    '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
    '   Name:           FilterType
    '   Purpose:        Mutator - Accessor to the _intFilterType field.
    '   Date Created:   11/22/2004
    '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
    Public Property FilterType() As FilterTypeStyle
        Get

            Return _intFilterType
        End Get
        Set(ByVal Value As FilterTypeStyle)

            _intFilterType = Value
        End Set
    End Property

    '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
    '   Name:           AllowSuppress
    '   Purpose:        Mutator - Accessor to the _bolAllowSuppress field.
    '   Date Created:   11/22/2004
    '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
    Public Property AllowSuppress() As Boolean
        Get
            ' A colBoolean column shown in CheckOrNot mode always reports False, whatever was
            ' assigned. Serialize, Render and the copy constructor all read this getter. Each
            ' of them sees False for such a column.
            If DataType = Tbl.ColumnDataType.colBoolean And DisplayMode = DisplayStyle.CheckOrNot Then
                Return False
            Else
                Return _bolAllowSuppress
            End If
        End Get
        Set(ByVal Value As Boolean)

            _bolAllowSuppress = Value
        End Set
    End Property

    '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
    '   Name:           SummaryType
    '   Purpose:        Mutator - Accessor to the _intSummaryType field.
    '   Date Created:   11/22/2004
    '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
    Public Property SummaryType() As SummaryTypeStyle
        Get

            Return _intSummaryType
        End Get
        Set(ByVal Value As SummaryTypeStyle)

            _intSummaryType = Value
        End Set
    End Property

    '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
    '   Name:           OnCalSumTotal
    '   Purpose:        Mutator - Accessor to the OnServerSumLine event field.
    '   Date Created:   11/22/2004
    '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
    Public Property OnCalSumTotal() As String
        Get

            Return _strOnCalSumTotal
        End Get
        Set(ByVal Value As String)

            _strOnCalSumTotal = Value
        End Set
    End Property

    '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
    '   Name:           OnPreRenderSumLine
    '   Purpose:        Mutator - Accessor to the OnServerSumLine event field.
    '   Date Created:   11/22/2004
    '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
    Public Property OnPreRenderSumLine() As String
        Get

            Return _strOnPreRenderSumLine
        End Get
        Set(ByVal Value As String)

            _strOnPreRenderSumLine = Value
        End Set
    End Property

    '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
    '   Name:           TextSqlIndex
    '   Purpose:        Mutator - Accessor to the _intTextSqlIndex field.
    '   Date Created:   11/22/2004
    '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
    Public Property TextSqlIndex() As Int32
        Get

            Return _intTextSqlIndex
        End Get
        Set(ByVal Value As Int32)

            ' -1 is both the default and the floor. For example, assigning -5 stores -1.
            ' Values of 0 and above are stored unchanged.
            If Value < -1 Then

                _intTextSqlIndex = -1
            Else

                _intTextSqlIndex = Value
            End If
        End Set
    End Property

    '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
    '   Name:           ValueSqlIndex
    '   Purpose:        Mutator - Accessor to the _intValueSqlIndex field.
    '   Date Created:   11/22/2004
    '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
    Public Property ValueSqlIndex() As Int32
        Get

            Return _intValueSqlIndex
        End Get
        Set(ByVal Value As Int32)

            ' This follows the same rule as TextSqlIndex: anything below -1 is stored as -1.
            If Value < -1 Then

                _intValueSqlIndex = -1
            Else

                _intValueSqlIndex = Value
            End If
        End Set
    End Property
    '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
    '   Name:           FixedToolTip
    '   Purpose:        Mutator - Accessor to the _strFixedToolTip field.
    '   Date Created:   11/22/2004
    '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
    Public Property FixedToolTip() As String
        Get

            Return _strFixedToolTip
        End Get
        Set(ByVal Value As String)

            _strFixedToolTip = Value
        End Set
    End Property

    '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
    '   Name:           StoreChkboxId
    '   Purpose:        Mutator - Accessor to the _bolStoreChkboxId field.
    '   Date Created:   11/22/2004
    '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
    Public Property StoreChkboxId() As Boolean
        Get

            Return _bolStoreChkboxId
        End Get
        Set(ByVal Value As Boolean)

            _bolStoreChkboxId = Value
        End Set
    End Property

    '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
    '   Name:           BodyHorizontalAlign
    '   Purpose:        Mutator/Accessor to the Horizontal Align field.
    '
    '   Date Created:   05/09/2008
    '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
    Public Property BodyHorizontalAlign() As HorizontalAlign
        Get
            ' AttributeCollection returns Nothing for a key never set. In that case the
            ' field's value is used, NotSet by default.
            If IsNothing(Me.Attributes("BHA")) Then

                Return Me._intBodyHorizontalAlign
            Else

                ' The attribute holds the integer text written by the setter, for example "2"
                ' for Center. CType converts that numeric string back to the enum. This
                ' attribute wins over the field, so the two differ only when "BHA" is changed
                ' directly in Attributes.
                Return CType(Me.Attributes("BHA"), HorizontalAlign)
            End If

        End Get
        Set(ByVal Value As HorizontalAlign)
            'Preserve the original value in case user drag and move column.
            Me.Attributes("BHA") = CStr(Value.GetHashCode())
            ' The setter always writes both the attribute and the field, so after any
            ' assignment they agree.
            Me._intBodyHorizontalAlign = Value
        End Set
    End Property

    '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
    '   Name:           NumbericFormatName
    '   Purpose:        Mutator - Accessor to the _iNumbericFormatName field.
    '   Date Created:   11/22/2004
    '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
    Public Property NumbericFormatName() As String
        Get

            Return _sNumericFormatName
        End Get
        Set(ByVal Value As String)

            _sNumericFormatName = Value
        End Set
    End Property

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' A Boolean value indicates whether display format provided by system consultant is culture-aware.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <remarks>Issue-86963:Phase4- Implement Cross Culture format for arabic Date</remarks>
    ''' ------------------------------------------------------------------------
    Public Property DisplayFormatCulturalAware() As Boolean
        Get
            Return _bDisplayFormatCulturalAware
        End Get
        Set(ByVal Value As Boolean)
            _bDisplayFormatCulturalAware = Value
        End Set
    End Property

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' DotNet DisplayFormat value of a column.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Public Property DisplayFormat() As String
        Get

            Return _sDisplayFormat
        End Get
        Set(ByVal Value As String)

            _sDisplayFormat = Value
        End Set
    End Property

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Set column wrap property
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Public Property ColumnWrap() As ColumnWrapType
        Get
            Return Me.m_ColumnWrap
        End Get
        Set(ByVal Value As ColumnWrapType)
            Me.m_ColumnWrap = Value
        End Set
    End Property

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Set title wrap property
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Public Property TitleWrap() As ColumnWrapType
        Get
            Return Me.m_TitleWrap
        End Get
        Set(ByVal Value As ColumnWrapType)
            Me.m_TitleWrap = Value
        End Set
    End Property

    ''' ------------------------------------------------------------------------
    '''<summary>
    '''to refer a corresponding column in corresponding ReportColumn in case of CrossTabTable, ReportColumnId is not meaningful and just like pound of couple weight
    '''</summary>
    ''' ------------------------------------------------------------------------
    Public Property CrossTabColumnId() As String
        Get
            Return Me._sCrossTabColumnId
        End Get
        Set(ByVal Value As String)
            Me._sCrossTabColumnId = Value
        End Set
    End Property

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Cross-tab column index.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Public Property CrossTabIndex() As Int32
        Get
            Return Me.m_iCrossTabIndex
        End Get
        Set(ByVal Value As Int32)
            Me.m_iCrossTabIndex = Value
        End Set
    End Property
    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Cross-tab header index.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Public Property CrossTabSqlIndex() As Int32
        Get
            Return Me.m_iCrossTabSqlIndex
        End Get
        Set(ByVal Value As Int32)
            Me.m_iCrossTabSqlIndex = Value
        End Set
    End Property

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' SQL indexes (e.g. value index|text index ... etc.).
    ''' </summary>
    ''' <remarks>
    ''' Text and value index are separated by the "|" character.
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Public Property SqlIndexes() As String
        Get
            Return Me._strSqlIndexes
        End Get
        Set(ByVal Value As String)
            Me._strSqlIndexes = Value
        End Set
    End Property

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Specify if the column is a plug-in column.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Public Property PlugInColumn() As Boolean
        Get
            Return Me._bolPlugInColumn
        End Get
        Set(ByVal Value As Boolean)
            Me._bolPlugInColumn = Value
        End Set
    End Property

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' ReportColumnId.
    ''' </summary>
    ''' <remarks>
    ''' ReportColumnId format: "TableId_Column_Index"
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Public Property ReportColumnId() As String
        Get
            Return Me._sReportColumnId
        End Get
        Set(ByVal Value As String)
            Me._sReportColumnId = Value
        End Set
    End Property

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Report Link Id Name.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Public Property ReportLinkIdName() As String
        Get
            Return Me._sReportLinkIdName
        End Get
        Set(ByVal Value As String)
            Me._sReportLinkIdName = Value
        End Set
    End Property

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Row level total calculation type.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Public Property RowLevelTotalCalculation() As ICrossTabTableHeader.RowLevelTotalCalculationType
        Get
            Return Me.m_RowLevelTotalCalculation
        End Get
        Set(ByVal Value As ICrossTabTableHeader.RowLevelTotalCalculationType)
            Me.m_RowLevelTotalCalculation = Value
        End Set
    End Property

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Row total summary type.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Public Property RowTotalSummaryType() As Tbl.SummaryLineType
        Get
            Return Me.m_RowTotalSummaryType
        End Get
        Set(ByVal Value As Tbl.SummaryLineType)
            Me.m_RowTotalSummaryType = Value
        End Set
    End Property

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Second row total summary type.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Public Property RowTotal2SummaryType() As Tbl.SummaryLineType
        Get
            Return Me.m_RowTotal2SummaryType
        End Get
        Set(ByVal Value As Tbl.SummaryLineType)
            Me.m_RowTotal2SummaryType = Value
        End Set
    End Property

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Id of the linked report.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Public Property LinkToReportId() As String
        Get
            Return Me.m_sLinkToReportId
        End Get
        Set(ByVal Value As String)
            ' An empty string clears the id. Any other value is passed through
            ' Utility.GuidToString, and the result is stored. A Nothing value throws
            ' NullReferenceException at Length.
            If 1 > Value.Length Then
                Me.m_sLinkToReportId = String.Empty
            Else
                Me.m_sLinkToReportId = Utility.GuidToString(Value)
            End If
        End Set
    End Property

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Parameter column ids of the linked report.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Public Property LinkReportParameterColumnIds() As String
        Get
            Return Me.m_sLinkReportParameterColumnIds
        End Get
        Set(ByVal Value As String)
            ' The list is normalized and checked by ValidateIdString. A bad id raises an
            ' exception and leaves the previous value in place.
            Me.m_sLinkReportParameterColumnIds = ValidateIdString(Value)
        End Set
    End Property

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Runtime filter ids of the linked report.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Public Property LinkReportRuntimeFilterIds() As String
        Get
            Return Me.m_sLinkReportRuntimeFilterIds
        End Get
        Set(ByVal Value As String)
            Me.m_sLinkReportRuntimeFilterIds = ValidateIdString(Value)
        End Set
    End Property

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Parameter S runtime filter ids of the linked report.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Public Property LinkReportParameterSRuntimeFilterIds() As String
        Get
            Return Me.m_sLinkReportParametersRuntimeFilterIds
        End Get
        Set(ByVal Value As String)
            Me.m_sLinkReportParametersRuntimeFilterIds = ValidateIdString(Value)
        End Set
    End Property

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Parameter D runtime filter ids of the linked report.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Public Property LinkReportParameterDRuntimeFilterIds() As String
        Get
            Return Me.m_sLinkReportParameterDRuntimeFilterIds
        End Get
        Set(ByVal Value As String)
            Me.m_sLinkReportParameterDRuntimeFilterIds = ValidateIdString(Value)
        End Set
    End Property

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Set and Get link type of the cell either Report, page or null.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ------------------------------------------------------------------------
    Public Property ColumnLinkType() As Tbl.LinkType
        Get
            Return Me.m_ColumnLinkType
        End Get
        Set(ByVal value As Tbl.LinkType)
            Me.m_ColumnLinkType = value
        End Set
    End Property

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the hyperlink object.
    ''' </summary>
    ''' <value>hyperlink object</value>
    ''' <remarks></remarks>
    ''' ------------------------------------------------------------------------
    Public ReadOnly Property link() As Hyperlink
        Get
            Return Me._oLink
        End Get
    End Property

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Metadata info key field
    ''' </summary>
    ''' <value>string</value>
    ''' <remarks></remarks>
    ''' ------------------------------------------------------------------------
    Public Property MetadataField() As String
        Get
            Return Me._strMetadataField
        End Get
        Set(ByVal Value As String)
            Me._strMetadataField = Value
        End Set
    End Property

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Whether metadata is disabled
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <remarks></remarks>
    ''' ------------------------------------------------------------------------
    Public Property MetaDataDisabled() As Boolean
        Get
            Return Me._bolMetaDataDisabled
        End Get
        Set(ByVal Value As Boolean)
            Me._bolMetaDataDisabled = Value
        End Set
    End Property

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Metadata entity of the column
    ''' </summary>
    ''' <value>MetaDataEntity</value>
    ''' <remarks></remarks>
    ''' ------------------------------------------------------------------------
    Public Property Metadata() As Albezo.CommonServices.MetaDataV2.MetaDataEntity
        Get
            Return Me._metadata
        End Get
        Set(ByVal value As Albezo.CommonServices.MetaDataV2.MetaDataEntity)
            Me._metadata = value
        End Set
    End Property
#End Region

#Region "Method"

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Serialize a "Column" to the XML Document.
    ''' </summary>
    ''' <remarks> 
    ''' This method serializes __Column and Serializes the "BASE" __Cell.
    ''' </remarks>
    ''' ------------------------------------------------------------------------
Public Function Serialize() As XmlDocument

' Column nodes are appended under the root element that the base class creates.
' DeSerialize must be handed that same root element. ValueSqlIndex, CrossTabIndex,
' SqlIndexes, PlugInColumn, MetadataField and MetaDataDisabled are not written, so
' they keep their defaults after a DeSerialize.
Dim oDoc As XmlDocument = MyBase.Serialize()

Dim oNode As XmlElement = oDoc.DocumentElement

Utility.AddANode(oDoc, oNode, "Width", Me.Width.Value.ToString)
' Width.ToString keeps the unit, for example "120px" or "50%". The Width node above
' holds only the number, 120 or 50. DeSerialize rebuilds Width from the Unit node
' when it is present.
Utility.AddANode(oDoc, oNode, "Unit", Me.Width.ToString)

Utility.AddANode(oDoc, oNode, "AllowColSort", Me.AllowColSort)
Utility.AddANode(oDoc, oNode, "FilterType", CType(Me.FilterType, Integer))
' This is written through the getter, not the field. A colBoolean column in CheckOrNot
' display mode therefore always stores False here, even when the field holds True.
Utility.AddANode(oDoc, oNode, "AllowSuppress", Me.AllowSuppress)
Utility.AddANode(oDoc, oNode, "SummaryType", CType(Me.SummaryType, Integer))
Utility.AddANode(oDoc, oNode, "OnCalSumTotal", Me.OnCalSumTotal)
Utility.AddANode(oDoc, oNode, "OnPreRenderSumLine", Me.OnPreRenderSumLine)
Utility.AddANode(oDoc, oNode, "TextSqlIndex", Me.TextSqlIndex)
Utility.AddANode(oDoc, oNode, "FixedToolTip", Me.FixedToolTip)
Utility.AddANode(oDoc, oNode, "StoreChkboxId", Me.StoreChkboxId)

Utility.AddANode(oDoc, oNode, "HorizontalAlign", CType(Me.HorizontalAlign, Integer))

Utility.AddANode(oDoc, oNode, "BodyHorizontalAlign", CType(Me.BodyHorizontalAlign, Integer))

Utility.AddANode(oDoc, oNode, "InstantChange", Me.m_bolInstantChange)

Utility.AddANode(oDoc, oNode, "NumericFormatName", Me.NumbericFormatName)
Utility.AddANode(oDoc, oNode, "DisplayFormatCulturalAware", Me.DisplayFormatCulturalAware)
Utility.AddANode(oDoc, oNode, "DisplayFormat", Me.DisplayFormat)
' ColumnWrap, TitleWrap and the row-total and link-type values below are written by
' enum name, for example "NoWrap". FilterType, SummaryType and the two alignments
' above are written as integers. Renaming a member changes the saved text for the
' first group. Renumbering changes the saved value for the second group.
Utility.AddANode(oDoc, oNode, "ColumnWrap", Me.ColumnWrap.ToString)
Utility.AddANode(oDoc, oNode, "TitleWrap", Me.TitleWrap.ToString)

Utility.AddANode(oDoc, oNode, "CrossTabColumnId", Me.CrossTabColumnId)
Utility.AddANode(oDoc, oNode, "CrossTabSqlIndex", Me.CrossTabSqlIndex)
Utility.AddANode(oDoc, oNode, "ReportColumnId", Me.ReportColumnId)
Utility.AddANode(oDoc, oNode, "ReportLinkIdName", Me.ReportLinkIdName)
Utility.AddANode(oDoc, oNode, "RowLevelTotalCalculation", Me.RowLevelTotalCalculation.ToString)
Utility.AddANode(oDoc, oNode, "RowTotalSummaryType", Me.RowTotalSummaryType.ToString)
Utility.AddANode(oDoc, oNode, "RowTotal2SummaryType", Me.RowTotal2SummaryType.ToString)
Utility.AddANode(oDoc, oNode, "ColumnLinkType", Me.ColumnLinkType.ToString)
Utility.AddANode(oDoc, oNode, "LinkToReportId", Me.LinkToReportId.ToString)
Utility.AddANode(oDoc, oNode, "LinkReportParameterColumnIds", Me.LinkReportParameterColumnIds.ToString)
Utility.AddANode(oDoc, oNode, "LinkReportRuntimeFilterIds", Me.LinkReportRuntimeFilterIds.ToString)
Utility.AddANode(oDoc, oNode, "LinkReportParameterSRuntimeFilterIds", Me.LinkReportParameterSRuntimeFilterIds.ToString)
Utility.AddANode(oDoc, oNode, "LinkReportParameterDRuntimeFilterIds", Me.LinkReportParameterDRuntimeFilterIds.ToString)

' Setting InnerXml throws away every child of oNode and rebuilds them from the
' concatenated text. The nodes that AddANode created above are replaced by reparsed
' copies, so an XmlNode reference to one of them taken before this line no longer sits
' in oDoc. The HyperLink element comes out as the last child of the column element.
If Not (Me._oLink Is Nothing) Then
oNode.InnerXml += Me._oLink.Serialize.OuterXml
End If

Return oDoc
End Function

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' DeSerialize a tblColumn from the XMLElement.
    ''' </summary>
    ''' <param name="oNode">The <D><I>root Element</I></D> node that contains the
    ''' serialzed data.</param> 
    ''' <remarks>
    ''' This method deserializes data to tblColumn object.
    ''' Note* Must serialized first before deserialized.
    ''' </remarks>
    ''' ------------------------------------------------------------------------
Public Sub DeSerialize(ByRef oNode As XmlElement)

' The base is restored first. That call loads state such as DataType and DisplayMode,
' which AllowSuppress reads when its getter is used later.
MyBase.DeSerialize(oNode)

' The Width node holds only the number that Serialize took from Width.Value, with no
' unit. A bare number such as "120" parses as a pixel Unit. The Unit node, which keeps
' the unit, is used when it is present.
If oNode.SelectSingleNode("Unit") IsNot Nothing Then
Me.Width = New Unit(oNode.SelectSingleNode("Unit").InnerText)
Else
Me.Width = New Unit(oNode.SelectSingleNode("Width").InnerText)
End If

        Me.AllowColSort = Utility.GetXmlNodeBooleanValue(DirectCast(oNode.SelectSingleNode("AllowColSort"), System.Xml.XmlElement))
Me.FilterType = CType(Utility.GetXmlNodeEnumValue(Me.FilterType, DirectCast(oNode.SelectSingleNode("FilterType"), System.Xml.XmlElement)), FilterTypeStyle)
        Me.AllowSuppress = Utility.GetXmlNodeBooleanValue(DirectCast(oNode.SelectSingleNode("AllowSuppress"), System.Xml.XmlElement))
Me.SummaryType = CType(Utility.GetXmlNodeEnumValue(Me.SummaryType, DirectCast(oNode.SelectSingleNode("SummaryType"), System.Xml.XmlElement)), SummaryTypeStyle)

Me.OnCalSumTotal = oNode.SelectSingleNode("OnCalSumTotal").InnerText
Me.OnPreRenderSumLine = oNode.SelectSingleNode("OnPreRenderSumLine").InnerText
        ' The value goes through the setter, so any stored value below -1 is read back as -1.
        Me.TextSqlIndex = Utility.GetXmlNodeInt32Value(DirectCast(oNode.SelectSingleNode("TextSqlIndex"), System.Xml.XmlElement))
Me.FixedToolTip = oNode.SelectSingleNode("FixedToolTip").InnerText
        Me.StoreChkboxId = Utility.GetXmlNodeBooleanValue(DirectCast(oNode.SelectSingleNode("StoreChkboxId"), System.Xml.XmlElement))

Me.HorizontalAlign = CType(Utility.GetXmlNodeEnumValue(Me.HorizontalAlign, DirectCast(oNode.SelectSingleNode("HorizontalAlign"), System.Xml.XmlElement)), HorizontalAlign)

' The setter also writes the "BHA" attribute, so a restored column renders the saved
' body alignment.
Me.BodyHorizontalAlign = CType(Utility.GetXmlNodeEnumValue(Me.BodyHorizontalAlign, DirectCast(oNode.SelectSingleNode("BodyHorizontalAlign"), System.Xml.XmlElement)), HorizontalAlign)

        Me.m_bolInstantChange = Utility.GetXmlNodeBooleanValue(DirectCast(oNode.SelectSingleNode("InstantChange"), System.Xml.XmlElement))

' Every node read through SelectSingleNode(...).InnerText must be present, or the call
' throws NullReferenceException. The node is named "NumericFormatName" even though the
' property is NumbericFormatName. DisplayFormatCulturalAware, just below, is converted
' with CType from the node text. Text that VB cannot turn into a Boolean raises
' InvalidCastException.
Me.NumbericFormatName = oNode.SelectSingleNode("NumericFormatName").InnerText
' 86963: Phase4- Implement Cross Culture format for arabic Date
Me.DisplayFormatCulturalAware = CType(oNode.SelectSingleNode("DisplayFormatCulturalAware").InnerText, Boolean)
Me.DisplayFormat = oNode.SelectSingleNode("DisplayFormat").InnerText
        Me.ColumnWrap = CType(Utility.GetXmlNodeEnumValue(Me.ColumnWrap, DirectCast(oNode.SelectSingleNode("ColumnWrap"), System.Xml.XmlElement)), ColumnWrapType)
        Me.TitleWrap = CType(Utility.GetXmlNodeEnumValue(Me.TitleWrap, DirectCast(oNode.SelectSingleNode("TitleWrap"), System.Xml.XmlElement)), ColumnWrapType)
' CrossTabSqlIndex, CrossTabColumnId and HyperLink are the only nodes checked before
' use. XML without them still loads and leaves those members at their current values.
' CInt throws on non-numeric text.
If oNode.SelectSingleNode("CrossTabSqlIndex") IsNot Nothing Then
Me.CrossTabSqlIndex = CInt(oNode.SelectSingleNode("CrossTabSqlIndex").InnerText)
End If
If oNode.SelectSingleNode("CrossTabColumnId") IsNot Nothing Then
Me.CrossTabColumnId = oNode.SelectSingleNode("CrossTabColumnId").InnerText
End If
' ReportColumnId and ReportLinkIdName are required nodes. An empty ReportColumnId
' makes Render skip all report link attributes.
Me.ReportColumnId = oNode.SelectSingleNode("ReportColumnId").InnerText
Me.ReportLinkIdName = oNode.SelectSingleNode("ReportLinkIdName").InnerText
Me.RowLevelTotalCalculation = CType(Utility.GetXmlNodeEnumValue(Me.RowLevelTotalCalculation, DirectCast(oNode.SelectSingleNode("RowLevelTotalCalculation"), System.Xml.XmlElement)), ICrossTabTableHeader.RowLevelTotalCalculationType)
Me.RowTotalSummaryType = CType(Utility.GetXmlNodeEnumValue(Me.RowTotalSummaryType, DirectCast(oNode.SelectSingleNode("RowTotalSummaryType"), System.Xml.XmlElement)), Tbl.SummaryLineType)
Me.RowTotal2SummaryType = CType(Utility.GetXmlNodeEnumValue(Me.RowTotal2SummaryType, DirectCast(oNode.SelectSingleNode("RowTotal2SummaryType"), System.Xml.XmlElement)), Tbl.SummaryLineType)
Me.ColumnLinkType = CType(Utility.GetXmlNodeEnumValue(Me.ColumnLinkType, DirectCast(oNode.SelectSingleNode("ColumnLinkType"), System.Xml.XmlElement)), Tbl.LinkType)
' These setters run GuidToString and ValidateIdString. A malformed id throws partway
' through this method. The properties assigned above are then already changed, and the
' hyperlink is not loaded.
Me.LinkToReportId = oNode.SelectSingleNode("LinkToReportId").InnerText
Me.LinkReportParameterColumnIds = oNode.SelectSingleNode("LinkReportParameterColumnIds").InnerText
Me.LinkReportRuntimeFilterIds = oNode.SelectSingleNode("LinkReportRuntimeFilterIds").InnerText
Me.LinkReportParameterSRuntimeFilterIds = oNode.SelectSingleNode("LinkReportParameterSRuntimeFilterIds").InnerText
Me.LinkReportParameterDRuntimeFilterIds = oNode.SelectSingleNode("LinkReportParameterDRuntimeFilterIds").InnerText

' Loading goes into the existing link object instead of a new one. Its params are
' appended to any params it already holds.
If Not (oNode.SelectSingleNode("HyperLink") Is Nothing) Then
Me.link.DeSerialize(oNode.SelectSingleNode("HyperLink"))
End If
End Sub


    ''' <summary>
    ''' This clears the drill-down link settings. It also clears ReportColumnId, which makes
    ''' Render emit ReportColumnId as an empty string with no link attributes. ReportLinkIdName
    ''' and the Hyperlink object are left unchanged.
    ''' </summary>
    Public Sub SetNonLink()
        Me.ColumnLinkType = Tbl.LinkType.None
        Me.LinkReportParameterColumnIds = String.Empty
        Me.LinkReportParameterDRuntimeFilterIds = String.Empty
        Me.LinkReportParameterSRuntimeFilterIds = String.Empty
        Me.LinkReportRuntimeFilterIds = String.Empty
        Me.LinkToReportId = String.Empty
        ' The setter calls above use ValidateIdString's empty-string shortcut, so none of them
        ' can throw.
        Me.ReportColumnId = String.Empty
    End Sub


    ''' <summary>
    ''' Input is a comma-separated id list. Each piece goes through Utility.GuidToString, and
    ''' the results are joined with single commas in the same order. For example, "a,b" becomes
    ''' GuidToString("a") &amp; "," &amp; GuidToString("b"). An empty string returns
    ''' String.Empty without calling GuidToString. A Nothing value throws at Length.
    ''' </summary>
    Private Function ValidateIdString(ByVal Ids As String) As String
        If 1 > Ids.Length Then
            Return String.Empty
        End If

        ' Split always yields at least one element. A trailing comma, as in "a,", yields an
        ' empty last element, and that element is still passed to GuidToString.
        Dim aryIds As String() = Ids.Split(","c)

        ' 32767 is only the initial capacity. Longer lists still grow the builder.
        Dim sbToValidate As New System.Text.StringBuilder(32767)
        Dim lIndex As Integer

        Try
            For lIndex = 0 To (aryIds.Length - 1)
                sbToValidate.Append(Utility.GuidToString(aryIds(lIndex)))
                sbToValidate.Append(",")
            Next
            ' At least one id and one comma were appended, so Length is 2 or more here.
            ' Removing the last character drops only the trailing comma.
            sbToValidate.Remove((sbToValidate.Length - 1), 1)
        Catch ex As Exception
            ' The original exception is recorded only in the event log. The caller receives a
            ' new Exception carrying just the generic message.
            Utility.RaiseErrorToEventLog(Utility.CPEventSource.TSR, EventLogEntryType.Error, ex)
            Throw New Exception("The ID format is not correct.")
        End Try

        Return sbToValidate.ToString()
    End Function

#End Region

#Region "Render"

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Handles rendering of all the attribute of the column.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ----------------------------------------------------------------------------------------------------
    Protected Overrides Sub Render(ByVal Output As System.Web.UI.HtmlTextWriter)

        '<<<<<<<<< Column standard attributes.
        If IsNothing(Me.Metadata) Then
            ' "F" carries the field key. A Metadata entity, when set, takes precedence over
            ' MetadataField.
            Me.Attributes("F") = Me.MetadataField
        Else
            Me.Attributes("F") = Metadata.Field
        End If

        ' GetHashCode of a Boolean is 1 for True and 0 for False, and for an enum it is the
        ' integer value. For example, AllowColSort = True renders ACS="1", and FilterType =
        ' FilterDate renders FT="4". Changing these keys or the enum numbers changes the HTML
        ' the client-side table receives.
        Me.Attributes("ACS") = Me.AllowColSort.GetHashCode.ToString
        Me.Attributes("FT") = Me.FilterType.GetHashCode.ToString
        ' The getter's rule applies here as well: a CheckOrNot Boolean column always renders
        ' AS="0".
        Me.Attributes("AS") = Me.AllowSuppress.GetHashCode.ToString
        Me.Attributes("ST") = Me.SummaryType.GetHashCode.ToString
        ' The key is only written when the value is non-empty. An empty value leaves the key
        ' absent, or leaves whatever value Attributes already holds for it.
        If String.Compare(Me.OnCalSumTotal, String.Empty) <> 0 Then
            Me.Attributes("ONCST") = Me.OnCalSumTotal
        End If
        If String.Compare(Me.OnPreRenderSumLine, String.Empty) <> 0 Then
            Me.Attributes("ONPRSL") = Me.OnPreRenderSumLine
        End If
        ' This is set only for colBoolean columns. Other data types leave IC as it already is
        ' in Attributes.
        If Me.DataType = Tbl.ColumnDataType.colBoolean Then
            Me.Attributes("IC") = "1"
        End If

        ' Only a non-plug-in column with a non-empty ReportColumnId renders the link type and
        ' id lists. Every other case renders ReportColumnId as an empty string and none of the
        ' link keys.
        If Me.PlugInColumn = False Then
            If Me.ReportColumnId.Length > 0 Then
                ' This is the Tbl.LinkType name, for example "None", not its number.
                Me.Attributes("ReportLinkType") = Me.ColumnLinkType.ToString
                Me.Attributes("ReportColumnId") = Me.ReportColumnId
                Me.Attributes("ReportLinkIdName") = Me.ReportLinkIdName
                Me.Attributes("LinkToReportId") = Me.LinkToReportId
                Me.Attributes("LinkReportParameterColumnIds") = Me.LinkReportParameterColumnIds
                Me.Attributes("LinkReportRuntimeFilterIds") = Me.LinkReportRuntimeFilterIds
                Me.Attributes("LinkReportParameterSRuntimeFilterIds") = Me.LinkReportParameterSRuntimeFilterIds
                Me.Attributes("LinkReportParameterDRuntimeFilterIds") = Me.LinkReportParameterDRuntimeFilterIds
            Else
                Me.Attributes("ReportColumnId") = String.Empty
            End If
        Else
            Me.Attributes("ReportColumnId") = String.Empty
        End If
        ' A plug-in column always renders CrossTabIndex="-1", which equals the field's
        ' default, whatever CrossTabIndex holds.
        If Me.PlugInColumn = False Then
            Me.Attributes("CrossTabIndex") = Me.CrossTabIndex.ToString
        Else
            Me.Attributes("CrossTabIndex") = "-1"
        End If
        ' The display format and its culture flag are rendered only for colInteger and
        ' colNumber columns. The flag becomes "1" or "0" through GetHashCode.
        If Me.DataType = Tbl.ColumnDataType.colInteger Or Me.DataType = Tbl.ColumnDataType.colNumber Then
            Me.Attributes("tbl_df") = Me.DisplayFormat
            Me.Attributes("tbl_fca") = Me.DisplayFormatCulturalAware.GetHashCode.ToString
        End If

        ' URL is rendered only when the link has a non-empty URL. addHyperlink and DeSerialize
        ' are the two ways a URL gets set.
        If String.Compare(Me.link.URL, String.Empty) <> 0 Then
            Me.Attributes("URL") = Me.link.URL
        End If

        ' Every attribute must be set before the base render. The base render writes
        ' Attributes into the output.
        MyBase.Render(Output)
    End Sub

#End Region

#Region "Constructor"

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <remarks>
    ''' Default Constructor
    ''' </remarks>
    ''' ----------------------------------------------------------------------------------------------------
    Public Sub New()
        ' Columns built without an explicit data type start as colString.
        Me.DataType = Tbl.ColumnDataType.colString
    End Sub

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <param name="strText">Text of the column.</param>
    ''' <remarks>
    ''' This constructor creates a String Column with predefined List of Cells
    ''' having text as defined by the parameter.
    ''' </remarks>
    ''' ----------------------------------------------------------------------------------------------------
    Public Sub New(ByVal strText As String)

        Me.Text = strText

        Me.DataType = Tbl.ColumnDataType.colString
    End Sub


    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <param name="strText">Text of the column.</param>
    ''' <param name="strName">Name of the column.</param>
    ''' <remarks>
    ''' This constructor creates a String Column with predefined Text and Name
    ''' as defined by the parameters.
    ''' </remarks>
    ''' ----------------------------------------------------------------------------------------------------
    Public Sub New(ByVal strText As String, _
                   ByVal strName As String)

        Me.Text = strText
        Me.Name = strName

        Me.DataType = Tbl.ColumnDataType.colString
    End Sub

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <param name="strText">Text of the column.</param>
    ''' <param name="strName">Name of the column.</param>
    ''' <param name="uniWidth">Width of the column.</param>
    ''' <remarks>
    ''' This constructor creates a String Column with predefined Text and Name
    ''' and width as defined by the parameters.
    ''' </remarks>
    ''' ----------------------------------------------------------------------------------------------------
    Public Sub New(ByVal strText As String, _
                   ByVal strName As String, _
                   ByVal uniWidth As Unit)

        Me.Text = strText
        Me.Name = strName
        Me.Width = uniWidth
        Me.DataType = Tbl.ColumnDataType.colString
    End Sub

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <param name="strText">Text of the column.</param>
    ''' <param name="strName">Name of the column.</param>
    ''' <param name="intDataType">Data type of the column.</param>
    ''' <remarks>
    ''' This constructor creates a String Column with predefined Text and Name
    ''' and data type as defined by the parameters.
    ''' </remarks>
    ''' ----------------------------------------------------------------------------------------------------
    Public Sub New(ByVal strText As String, _
                   ByVal strName As String, _
                   ByVal intDataType As Tbl.ColumnDataType)

        Me.Text = strText
        Me.Name = strName
        Me.DataType = intDataType
    End Sub

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <param name="strText">Text of the column.</param>
    ''' <param name="strName">Name of the column.</param>
    ''' <param name="intDataType">Data type of the column.</param>
    ''' <param name="uniWidth">Width of the column.</param>
    ''' <remarks>
    ''' This constructor creates a String Column with predefined Text, Name,
    ''' width, and data type as defined by the parameters.
    ''' </remarks>
    ''' ----------------------------------------------------------------------------------------------------
    Public Sub New(ByVal strText As String, _
                   ByVal strName As String, _
                   ByVal intDataType As Tbl.ColumnDataType, _
                   ByVal uniWidth As Unit)

        Me.Text = strText
        Me.Name = strName
        Me.DataType = intDataType
        Me.Width = uniWidth
    End Sub

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <param name="intValueFrom">Specify the a value from a DataBase.</param>
    ''' <remarks>
    ''' This constructor creates a String Column with predefined value from a DataBase.
    ''' The Cell will have Column data type and be retrieved from a DataReader at Runtime
    ''' </remarks>
    ''' ----------------------------------------------------------------------------------------------------
    Public Sub New(ByVal intValueFrom As ValuePosition)

        ' ValueFrom is assigned before DataType, and DataType is always set to colString here.
        Me.ValueFrom = intValueFrom
        Me.DataType = Tbl.ColumnDataType.colString
    End Sub

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <param name="intValueFrom">Specify the a value from a DataBase.</param>
    ''' <param name="strName">Name of the column.</param>
    ''' <remarks>
    ''' This constructor creates a String Column with predefined value from a DataBase.
    ''' The Cell will have Column data type and be retrieved from a DataReader at Runtime
    ''' </remarks>
    ''' ----------------------------------------------------------------------------------------------------
    Public Sub New(ByVal intValueFrom As ValuePosition, _
                   ByVal strName As String)

        Me.ValueFrom = intValueFrom
        Me.Name = strName
        Me.DataType = Tbl.ColumnDataType.colString
    End Sub

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <param name="intValueFrom">Specify the a value from a DataBase.</param>
    ''' <param name="strName">Name of the column.</param>
    ''' <param name="uniWidth">Width of the column.</param>
    ''' <remarks>
    ''' This constructor creates a String Column with predefined value from a DataBase,
    ''' Name and Width as defined by the parameters.
    ''' The Cell will have Column data type and be retrieved from a DataReader at Runtime
    ''' </remarks>
    ''' ----------------------------------------------------------------------------------------------------
    Public Sub New(ByVal intValueFrom As ValuePosition, _
                   ByVal strName As String, _
                   ByVal uniWidth As Unit)

        Me.ValueFrom = intValueFrom
        Me.Name = strName
        Me.Width = uniWidth
        Me.DataType = Tbl.ColumnDataType.colString
    End Sub

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <param name="intValueFrom">Specify the a value from a DataBase.</param>
    ''' <param name="strName">Name of the column.</param>
    ''' <param name="intDataType">Data type of the column.</param>
    ''' <remarks>
    ''' This constructor creates a Column with predefined value from a DataBase,
    ''' Name and Data type as defined by the parameters.
    ''' The Cell will have Column data type and be retrieved from a DataReader at Runtime
    ''' </remarks>
    ''' ----------------------------------------------------------------------------------------------------
    Public Sub New(ByVal intValueFrom As ValuePosition, _
                   ByVal strName As String, _
                   ByVal intDataType As Tbl.ColumnDataType)

        Me.ValueFrom = intValueFrom
        Me.Name = strName
        Me.DataType = intDataType
    End Sub

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <param name="intValueFrom">Specify the a value from a DataBase.</param>
    ''' <param name="strName">Name of the column.</param>
    ''' <param name="intDataType">Data type of the column.</param>
    ''' <param name="uniWidth">Width of the column.</param>
    ''' <remarks>
    ''' This constructor creates a Column with predefined value from a DataBase,
    ''' Name, Data type, and Width as defined by the parameters.
    ''' The Cell will have Column data type and be retrieved from a DataReader at Runtime
    ''' </remarks>
    ''' ----------------------------------------------------------------------------------------------------
    Public Sub New(ByVal intValueFrom As ValuePosition, _
                   ByVal strName As String, _
                   ByVal intDataType As Tbl.ColumnDataType, _
                   ByVal uniWidth As Unit)

        Me.ValueFrom = intValueFrom
        Me.Name = strName
        Me.DataType = intDataType
        Me.Width = uniWidth
    End Sub

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <param name="oColumn">The column to copy from.</param>
    ''' <remarks>
    ''' This constructor creates a copy of the Column.  All properties from the original
    ''' Column are copied to the new Column.  This is also a copy (not a reference).
    ''' </remarks>
    ''' ----------------------------------------------------------------------------------------------------
Public Sub New(ByVal oColumn As TblColumn)

' Values are copied through the properties, so each setter runs again on the copied
' values. The SQL indexes clamp at -1. BodyHorizontalAlign writes "BHA" on the new
' column. The link ids pass through GuidToString and ValidateIdString again. Members
' not assigned here keep their defaults in the copy. These include
' ColumnLinkType, CrossTabColumnId, CrossTabIndex, CrossTabSqlIndex, SqlIndexes,
' PlugInColumn, HorizontalAlign, the metadata members and the hyperlink.
With oColumn
Text = .Text
ToolTip = .ToolTip
Width = .Width
DataType = .DataType

CellValue = .CellValue
ValueFrom = .ValueFrom
Name = .Name

DisplayMode = .DisplayMode

DisplayColumn = .DisplayColumn
DecimalPlace = .DecimalPlace
bUseOriginalValueAsCellValue = .bUseOriginalValueAsCellValue
AllowHTML = .AllowHTML
bolNobr = .bolNobr
BorderBottom = .BorderBottom
'<<<<<<<<< Column.
AllowColSort = .AllowColSort
FilterType = .FilterType
' This reads the source's getter. A CheckOrNot Boolean source therefore copies
' False into the new field.
AllowSuppress = .AllowSuppress
SummaryType = .SummaryType
OnCalSumTotal = .OnCalSumTotal
OnPreRenderSumLine = .OnPreRenderSumLine
TextSqlIndex = .TextSqlIndex
ValueSqlIndex = .ValueSqlIndex
FixedToolTip = .FixedToolTip
StoreChkboxId = .StoreChkboxId
'<<<<<<<<< CR11907
BodyHorizontalAlign = .BodyHorizontalAlign
'<<<<<<<<< RQ13444-TA7756. Issue 12575
m_bolInstantChange = .m_bolInstantChange
'<<<<<<<<< RQ16058-TA9501
NumbericFormatName = .NumbericFormatName
' 86963: Phase4- Implement Cross Culture format for arabic Date
DisplayFormatCulturalAware = .DisplayFormatCulturalAware
DisplayFormat = .DisplayFormat
ColumnWrap = .ColumnWrap
TitleWrap = .TitleWrap
ReportColumnId = .ReportColumnId
ReportLinkIdName = .ReportLinkIdName
LinkReportParameterColumnIds = .LinkReportParameterColumnIds
LinkReportParameterDRuntimeFilterIds = .LinkReportParameterDRuntimeFilterIds
LinkReportParameterSRuntimeFilterIds = .LinkReportParameterSRuntimeFilterIds
LinkReportRuntimeFilterIds = .LinkReportRuntimeFilterIds
' An id already normalized by GuidToString is passed through it again here.
LinkToReportId = .LinkToReportId
End With
End Sub
#End Region

#Region "Hyperlink Object"
    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Adds the hyperlink to the column.
    ''' </summary>
    ''' <param name="intType">type of the link {js or url}</param>
    ''' <param name="strURL">javascript, or html URL.</param>
    ''' <remarks>
    ''' This method adds the Hyperlink even though the column does not have to have any hyperlink.
    ''' </remarks>
    ''' ----------------------------------------------------------------------------------------------------
    Public Function addHyperlink(ByVal intType As LinkType, _
                                 ByVal strURL As String) As Hyperlink

        ' This replaces the existing link object, so its params and its enable-link settings
        ' are discarded. The new instance is returned so the caller can add params to it.
        Me._oLink = New Hyperlink(intType, strURL)
        Return Me._oLink
    End Function


    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' 	Hyperlink object.
    ''' </summary>
    ''' ------------------------------------------------------------------------
    Public Class Hyperlink

        '-----------------
        '	Class Members
        '-----------------
        Private _intType As LinkType = LinkType.Url
        ''' <summary>
        ''' Type, URL and the enable-link pair are plain values. Param holds linkParam entries
        ''' in the order they were added.
        ''' </summary>
        Private _strURL As String = String.Empty

        Private _strEnableLinkField As String = String.Empty

        Private _strEqualTo As String = String.Empty
        ''' <summary>
        ''' Param exposes this list read-only as a reference, so callers can add to it directly.
        ''' Serialize and DeSerialize call Serialize and DeSerialize on each item late-bound.
        ''' Every entry must therefore be an object with those members.
        ''' </summary>
        Private _arrParam As New ArrayList

        '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
        '   Name:           Type
        '   Purpose:        Mutator - Accessor to the _intType field.
        '                   type of the link
        '   Date Created:   9/16/2004
        '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
        Public Property Type() As LinkType
            Get

                Return Me._intType
            End Get
            Set(ByVal Value As LinkType)

                Me._intType = Value
            End Set
        End Property

        '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
        '   Name:           EnableLinkField
        '   Purpose:        Mutator - Accessor to the _strEnableLinkField field.
        '   Date Created:   9/16/2004
        '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
        Public Property EnableLinkField() As String
            Get

                Return Me._strEnableLinkField
            End Get
            Set(ByVal Value As String)

                Me._strEnableLinkField = Value
            End Set
        End Property

        '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
        '   Name:           EqualTo
        '   Purpose:        Mutator - Accessor to the _strEqualTo field.
        '   Date Created:   9/16/2004
        '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
        Public Property EqualTo() As String
            Get

                Return Me._strEqualTo
            End Get
            Set(ByVal Value As String)

                Me._strEqualTo = Value
            End Set
        End Property

        '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
        '   Name:           URL
        '   Purpose:        Mutator - Accessor to the _strURL field.
        '                   javascript or html URL.
        '   Date Created:   9/16/2004
        '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
        Public Property URL() As String
            Get

                Return Me._strURL
            End Get
            Set(ByVal Value As String)

                Me._strURL = Value
            End Set
        End Property

        '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
        '   Name:           Param
        '   Purpose:        Accessor to the _arrParam field.
        '   Date Created:   9/16/2004
        '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
        Public ReadOnly Property Param() As ArrayList
            Get

                Return Me._arrParam
            End Get
        End Property

        ''' ------------------------------------------------------------------------
        ''' <summary>
        ''' 	LinkParam object.
        ''' </summary>
        ''' ------------------------------------------------------------------------
        Private Class linkParam

            '-----------------
            '	Class Members
            '-----------------
            Private _strParamName As String = String.Empty
            ''' <summary>
            ''' linkParam pairs a parameter name with the SQL field that supplies its value.
            ''' </summary>
            Private _strParamField As String = String.Empty

            '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
            '   Name:           ParamName
            '   Purpose:        Mutator - Accessor to the _strParamName field.
            '   Date Created:   9/16/2004
            '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
            Public Property ParamName() As String
                Get

                    Return Me._strParamName
                End Get
                Set(ByVal Value As String)

                    Me._strParamName = Value
                End Set
            End Property

            '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
            '   Name:           ParamField
            '   Purpose:        Mutator - Accessor to the _strParamField field.
            '   Date Created:   9/16/2004
            '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
            Public Property ParamField() As String
                Get

                    Return Me._strParamField
                End Get
                Set(ByVal Value As String)

                    Me._strParamField = Value
                End Set
            End Property

            '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
            '   Name:           Constructor
            '   Purpose:        Initializes a new instance of the Link object.
            '   Date Created:   9/16/2004
            '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
            Public Sub New(ByVal paramName As String, _
                            ByVal SqlField As String)

                Me._strParamName = paramName
                Me._strParamField = SqlField
            End Sub

            '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
            '   Name:           Serialize
            '   Purpose:        Serializes the link object to the XmlDocument.
            '   Date Created:   9/16/2004
            '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
            Public Function Serialize() As XmlDocument

                Dim oDoc As New XmlDocument

                ' The root must be named "Param". Hyperlink.DeSerialize selects child elements
                ' by that name under "Params".
                oDoc.LoadXml("<Param/>")

                Dim oNode As XmlElement
                oNode = oDoc.DocumentElement

                Utility.AddANode(oDoc, oNode, "ParamName", Me._strParamName)
                Utility.AddANode(oDoc, oNode, "ParamField", Me._strParamField)

                Return oDoc
            End Function

            '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
            '   Name:           DeSerialize
            '   Purpose:        DeSerializes the link object from an XmlElement
            '   Date Created:   9/16/2004
            '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
            Public Sub DeSerialize(ByRef oNode As XmlElement)

                ' Both child nodes are required. A missing one throws NullReferenceException.
                Me._strParamName = oNode.SelectSingleNode("ParamName").InnerText
                Me._strParamField = oNode.SelectSingleNode("ParamField").InnerText
            End Sub
        End Class

        '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
        '   Name:           Constructor
        '   Purpose:        Initializes a new instance of the Link object.
        '   Date Created:   9/16/2004
        '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
        Public Sub New()
        End Sub

        '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
        '   Name:           Constructor
        '   Purpose:        Initializes a new instance of the link object.
        '   Date Created:   9/16/2004
        '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
        Public Sub New(ByVal intType As LinkType, _
                        ByVal strURL As String)

            Me._intType = intType
            Me._strURL = strURL
        End Sub

        '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
        '   Name:           addParam
        '   Purpose:        Add new parameter to the link object.
        '   Date Created:   9/16/2004
        '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
        Public Sub addParam(ByVal paramName As String, _
                            ByVal SqlField As String)

            ' There is no duplicate check. Adding the same name twice gives two entries, which
            ' are serialized in insertion order.
            Me._arrParam.Add(New linkParam(paramName, SqlField))
        End Sub

        '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
        '   Name:           enableLinkFrom
        '   Purpose:        Set and enable link for the object when data returns with the
        '                   specific value.
        '   Date Created:   9/16/2004
        '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
        Public Sub enableLinkFrom(ByVal EnableLinkSqlField As String, _
                                    ByVal EqualTo As String)

            ' This only stores the field name and the value to compare. This class does not
            ' compare them.
            Me._strEnableLinkField = EnableLinkSqlField
            Me._strEqualTo = EqualTo
        End Sub

        '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
        '   Name:           Serialize
        '   Purpose:        Serializes the link object to the XmlDocument.
        '   Date Created:   9/16/2004
        '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
        Public Function Serialize() As XmlDocument

            Dim oDoc As New XmlDocument

            ' The root must be named "HyperLink". TblColumn.DeSerialize looks for that exact
            ' name.
            oDoc.LoadXml("<HyperLink/>")

            Dim oNode As XmlElement
            oNode = oDoc.DocumentElement

            ' The type is written by LinkType name, for example "Javascript".
            Utility.AddANode(oDoc, oNode, "Type", Me._intType.ToString)
            Utility.AddANode(oDoc, oNode, "Url", Me._strURL)

            Utility.AddANode(oDoc, oNode, "EnableLinkField", Me._strEnableLinkField)
            Utility.AddANode(oDoc, oNode, "EqualTo", Me._strEqualTo)

            Dim intIndex As Integer

            Dim oNodeParams As System.Xml.XmlElement
            ' Every param is nested under a "Params" element. DeSerialize requires that
            ' element even when the list is empty.
            oNodeParams = Utility.AddANode(oDoc, oNode, "Params")

            For intIndex = 0 To Me._arrParam.Count - 1
                ' Appending through InnerXml reparses the Params element for each param. The
                ' item is called late-bound, so a non-linkParam entry fails here at run time.
                oNodeParams.InnerXml += Me._arrParam.Item(intIndex).Serialize.OuterXml
            Next intIndex

            Return oDoc
        End Function

        '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
        '   Name:           DeSerialize
        '   Purpose:        DeSerializes the link object from an XmlElement
        '   Date Created:   9/16/2004
        '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
        Public Sub DeSerialize(ByVal oNode As System.Xml.XmlNode)

            ' The URL, EnableLinkField, EqualTo and Params nodes are all required. A missing
            ' one throws NullReferenceException.
            Me._intType = CType(Utility.GetXmlNodeEnumValue(Me._intType, DirectCast(oNode.SelectSingleNode("Type"), System.Xml.XmlElement)), LinkType)
            Me._strURL = oNode.SelectSingleNode("Url").InnerText

            Me._strEnableLinkField = oNode.SelectSingleNode("EnableLinkField").InnerText
            Me._strEqualTo = oNode.SelectSingleNode("EqualTo").InnerText

            ' Because the index is Int16, more than 32768 params overflow when the loop bound
            ' is converted.
            Dim intIndex As Int16
            Dim oNodeParams As XmlNodeList

            oNodeParams = oNode.SelectSingleNode("Params").SelectNodes("Param")

            For intIndex = 0 To oNodeParams.Count - 1

                ' An empty linkParam is added first and then filled from the XML node.
                ' Existing entries are kept, so loading twice into the same object duplicates
                ' the params.
                Me._arrParam.Add(New linkParam("", ""))
                Me._arrParam.Item(Me._arrParam.Count - 1).DeSerialize(oNodeParams(intIndex))
            Next intIndex
        End Sub
    End Class
#End Region

#Region "Enum"

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Wrap style of a column.
    ''' </summary>
    ''' ------------------------------------------------------------------------
    Public Enum ColumnWrapType As Integer
        ''' <summary>
        ''' ColumnWrap and TitleWrap are saved by member name, so renaming a member changes the
        ''' saved XML.
        ''' </summary>
        [Default] = 0
        NoWrap = 1
        WordBreak = 2
    End Enum

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Filter style of a column.
    ''' </summary>
    ''' ------------------------------------------------------------------------
    Public Enum FilterTypeStyle As Integer
        ''' <summary>
        ''' These numbers are saved to XML and rendered as the "FT" attribute. Renumbering them
        ''' changes both the stored and the rendered values.
        ''' </summary>
        None = 0
        FilterString = 1
        FilterNumber = 2
        FilterBoolean = 3
        FilterDate = 4
    End Enum

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Type of a column hyperlink.
    ''' </summary>
    ''' ------------------------------------------------------------------------
    Public Enum LinkType As Integer
        ''' <summary>
        ''' This is the type of Hyperlink.Type and is saved by name. It is separate from
        ''' Tbl.LinkType, which ColumnLinkType uses.
        ''' </summary>
        Url = 0
        Javascript = 1
        Click = 2
    End Enum

    ''' ------------------------------------------------------------------------
    ''' <summary>
    ''' Summary style of a column.
    ''' </summary>
    ''' ------------------------------------------------------------------------
    Public Enum SummaryTypeStyle As Integer
        ''' <summary>
        ''' These numbers are saved to XML and rendered as the "ST" attribute. Renumbering them
        ''' changes both the stored and the rendered values.
        ''' </summary>
        None = 0
        Sum = 1
        Avg = 2
    End Enum

#End Region

End Class
