Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Text
Imports System.Drawing
Imports System.ComponentModel
Imports System.Collections
Imports System.Web.UI.HtmlControls

Imports Albezo.CommonServices
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.Extensions
Imports System.Web.Script.Serialization
Imports System.Linq

<System.Web.UI.ToolboxData("<{0}:Tbl runat=server></{0}:Tbl>")>
Partial Public Class Tbl
    Inherits System.Web.UI.WebControls.Table

#Region "Declaration Section"

#Region "Public Const"

    ''' <summary>
    ''' Declared with the TblEventHandler delegate, which fixes the handler signature; subscribers
    ''' attach through AddHandler or a Handles clause, and none of the properties here raise it.
    ''' </summary>
    Public Event TblRowPreRender As TblEventHandler

    ''' <summary>
    ''' Exposes the calendar image path exactly as declared in constCalPic, with no root path
    ''' prepended; it is the only image-path constant given a public accessor here.
    ''' </summary>
    Public ReadOnly Property CalPic() As String
        Get
            Return constCalPic
        End Get
    End Property
    ''' <summary>
    ''' The two stylesheet names have no leading slash, while every script and image constant below
    ''' begins with "/"; all are compile-time strings that no property here alters.
    ''' </summary>
    Private Const constTableCss As String = "_tbl_TableStyle.css"
    Private Const constGridCss As String = "_tbl.css"
    Private Const constTblJs As String = "/JS/tbl-general.js"
    Private Const constEtblJs As String = "/JS/etbl-general.js"
    Private Const constValidateJs As String = "/JS/inJsValidate.js"
    Private Const constCPDecimalJs As String = "/JS/inCPDecimal.js"
    Private Const constW3CJs As String = "/JS/W3C.js"
    Private Const constXmlW3CJs As String = "/JS/inXMLW3C.js"
    Private Const constXMLW3CErrorJsPath As String = "/JS/inW3CErrorHandling.js"
    Private Const constCalMask As String = "/JS/CalendarTypeDate.js"
    Private Const constLimitedKeypress As String = "/JS/jQuery.limitkeypress.js"
    Private Const constmousewheel As String = "/JS/jQuery.mousewheel.js"
    ''' <summary>
    ''' The standard URL of an empty browser page, kept with the path constants.
    ''' </summary>
    Private Const constBlankHtml As String = "about:blank"
    Private Const constCalPic As String = "/Images/cal.gif"
    Private Const constYes As String = "/Images/yes.gif"
    Private Const constYesReadOnly As String = "/Images/yes-ReadOnly.gif"
    Private Const constNo As String = "/Images/no.gif"
    Private Const constNOReadOnly As String = "/Images/no-ReadOnly.gif"
    Private Const constChkOnRBG As String = "/Images/chkOnRBG.gif"
    Private Const constChkOnBW As String = "/Images/chkOnBW.gif"
    Private Const constChkOffRBG As String = "/Images/chkOffRBG.gif"
    Private Const constChkOffBW As String = "/Images/chkOffBW.gif"
    Private Const constSpacer As String = "/Images/spacer.gif"
    Private Const constImgUp As String = "/Images/sortup.gif"
    Private Const constImgDown As String = "/Images/sortdown.gif"
    Private Const constImgPlus As String = "/Images/plus.gif"
    Private Const constImgMinus As String = "/Images/minus.gif"
    Private Const constImgWait As String = "/Images/wait.gif"
    Private Const constImgView As String = "/Images/manageView.png"
    Private Const constImgFilter As String = "/Images/manageFilter.png"
    ''' <summary>
    ''' Declared as Short, the same type as m_intEmptyTblWidth, so the two can be compared or
    ''' assigned without conversion.
    ''' </summary>
    Private Const ConstEmptyTblWidth As Short = 20
    ''' <summary>
    ''' Inline CSS for a disabled overlay: a grey fill at 25 percent opacity, a not-allowed cursor,
    ''' absolute positioning, and a z-index of Int32.MaxValue, the highest stacking value, so it
    ''' lies above other positioned elements.
    ''' </summary>
    Private Const DISABLEDCSSSTYLE As String = "background-color: rgba(204, 204, 204, 0.25); cursor: not-allowed; position: absolute;z-index:2147483647;"

#End Region

    ''' <summary>
    ''' A public Const is compiled into each caller as a literal, so if this colour value changes,
    ''' code in other assemblies that uses it must be recompiled to pick up the new value.
    ''' </summary>
    Public Const ERRORCOLOURINDICATOR As String = "#ffcece"
    ''' <summary>
    ''' Also the lower bound that the FixedRowHeight setter enforces: any smaller value is raised to
    ''' 28.
    ''' </summary>
    Public Const DEFAULT_ROW_HEIGHT As Integer = 28

#Region "Common Properties"
    Private oGlobal As Albezo.CommonServices.Globalization
    Private _hColStrings As Hashtable
    Private _strEmptyColHTML As String
    Private _strFixedColHTML As String
    Private _strMainHTML As String
    Private _strCornerHTML As String
    Private _strHeaderHTML As String
    Private _strFooterHTML As String
    Private _strCssFile As String
    Private _strMouseOverTextColor As String
    Private _strMouseOutTextColor As String
    Private _strTableTitle As String
    Private _bolDisplayTitle As Boolean
    Private _strEditableColor As String
    Private _strNoneditableColor As String
    ''' <summary>
    ''' Starts as String.Empty, so AddDivClass returns an empty string rather than Nothing until it
    ''' is assigned.
    ''' </summary>
    Private _strAddDivClass As String = String.Empty
    Private _bolAutoCreateColumn As Boolean

    Private _strRootPath As String = String.Empty
    Private _strAcceptLanguage As String
    ''' <summary>
    ''' The empty default is what makes the ScriptName getter fall back to the request's own script
    ''' name.
    ''' </summary>
    Private _strScriptName As String = String.Empty
    Private _oPage As System.Web.UI.Page
    Private _oReq As HttpRequest
    Private _bolIsIE As Boolean
    Private _strDebug As String
    Private _strResetCK As String
    ''' <summary>
    ''' Created with an initial capacity of 32767 characters to avoid early reallocations; this is
    ''' only a starting size, and the builder still grows past it when more text is appended.
    ''' </summary>
    Private sScript As New StringBuilder(32767)
    Private _bolCalledLoad As Boolean

    Private _intTableType As TableType
    Private m_iRecordAmount As Integer
    Private _strSyncPath As String
    Private _cssPrefix As String
    Private _strUserCalendarName As String
    Private _strUserCalendarDivName As String
    Private _strUserCalendarFramePath As String
    Private _strUserCalendarParentPath As String
    Private _strUserCalendarGetTblPos As String
    Private _strInvDateMsg As String
    Protected Friend m_strDateFormat As String

    ''' <summary>
    ''' Each of these text fields starts as String.Empty rather than Nothing, so the matching
    ''' property returns an empty string until assigned; the properties store whatever text they are
    ''' given, without changes.
    ''' </summary>
    Private _strOnTblLoad As String = String.Empty
    Private _strOnBeforeTblResize As String = String.Empty
    Private _strOnAfterTblResize As String = String.Empty
    Private _strBeforeRowOnClick As String = String.Empty
    Private _strBeforeRowOnUpdate As String = String.Empty
    Private _strAfterRowOnUpdate As String = String.Empty
    Private _strOnRowBlur As String = String.Empty
    Private _strOnCellClick As String = String.Empty
    Private _strBeforeCellOnClick As String = String.Empty
    Private _strBeforeCellOnUpdate As String = String.Empty
    Private _strAfterCellOnUpdate As String = String.Empty
    Private _strBeforeShowMenu As String = String.Empty
    Private _strOnShowMenu As String = String.Empty
    Private _strAfterShowMenu As String = String.Empty
    Private _strOnFixedColClick As String = String.Empty
    Private _strOnInsertRow As String = String.Empty
    Private _strOnAfterInsertRow As String = String.Empty
    Private _strOnBeforeDeleteRow As String = String.Empty
    Private _strOnAfterDeleteRow As String = String.Empty
    Private _strOnExportToExcel As String = String.Empty
    Private _strOnRowDblClick As String = String.Empty
    Private _strOnEmptySpaceClick As String = String.Empty
    Private _strOnBeforeRowSelected As String = String.Empty
    Private m_strOnBeforeExpandAll As String = String.Empty
    Private m_strOnBeforeExpand As String = String.Empty
    Private m_strOnExpand As String = String.Empty
    Private m_strOnAfterExpandAll As String = String.Empty
    Private m_strOnAfterExpand As String = String.Empty
    Private m_strOnBeforeCollapseAll As String = String.Empty
    Private m_strOnBeforeCollapse As String = String.Empty
    Private m_strOnAfterCollapse As String = String.Empty
    Private _strBeforeCellOnSelected As String = String.Empty
    Private _strBeforeColOnResize As String = String.Empty
    Private _strOnKeyNavigation As String = String.Empty
    Private _strOnBeforeReloadView As String = String.Empty
    Private _strOnAfterReloadView As String = String.Empty
    Private _strOnBeforePaging As String = String.Empty
    Private _strOnPagingRowRender As String = String.Empty
    Private _strOnByPassSorting As String = String.Empty

    Private _intRowParamCount As Integer
    Private _intHeaderHeight As Integer
    Private _intHeaderWidth As Integer
    Private _intFixedColWidth As Integer
    ''' <summary>
    ''' Like the other Integer fields in this group, this starts at 0; the minimum of 1 that
    ''' FixedHeaderRowCount enforces only applies once the setter has run.
    ''' </summary>
    Private _intFixedHeaderRowCount As Integer
    Private _intFixedColCount As Integer
    Private _intInitShowedRow As Integer
    Private _intInitShowedCol As Integer
    Private _strOffsetParent As String
    ''' <summary>
    ''' These fields hold Unit.Empty until assigned; the 100 percent fallback is applied only inside
    ''' the ContainerWidth and ContainerHeight setters, not to the field defaults.
    ''' </summary>
    Private _uniContainerWidth As Unit
    Private _uniContainerHeight As Unit
    Private _bolMainHeading As Boolean

    Private _bolAllowHighlightRow As Boolean
    Private _bolAllowFixedColResize As Boolean
    Private _bolAllowColResize As Boolean
    Private _bolAllowColSort As Boolean
    Private _bolAllowExportToExcel As Boolean
    Private _bolAllowScrolling As Boolean
    Private _bolAllowFilter As Boolean
    Private _bolAllowSuppress As Boolean
    Private _bolAllowColReorder As Boolean
    Private _bolAllowSummaryLine As Boolean
    Private _bolMinimizeCellAttr As Boolean
    Private _bolAllowEditOnFixedCol As Boolean
    Private _bolShowHideColMenu As Boolean
    Private _bolShowSelectRowMenu As Boolean
    Private _bolShowHideRowMenu As Boolean
    Private _bolShowEditMenu As Boolean
    Private _bolShowExpandAll As Boolean

    Private _bolHideHeader As Boolean

    ''' <summary>
    ''' Created with the instance, so JsProperties returns a usable table from the start; the setter
    ''' replaces the reference, and callers then share whatever table they passed in.
    ''' </summary>
    Private _hshJsProperties As New System.Collections.Hashtable
    Private _rowColumns As TblRow

    ''' <summary>
    ''' The header, fixed-column footer and main footer tables are created with the instance, while
    ''' _tblFixedCol and _tblCorner start as Nothing until something assigns them.
    ''' </summary>
    Private _tblHeader As New System.Web.UI.WebControls.Table
    Private _tblFixedCol As System.Web.UI.WebControls.Table
    Private _tblCorner As System.Web.UI.WebControls.Table
    Private _tblFixedColFt As New System.Web.UI.WebControls.Table
    Private _tblMainFt As New System.Web.UI.WebControls.Table

    ''' <summary>
    ''' Both menus are built once per control; MenuHeaderRow and MenuMainRow return these same
    ''' objects, so callers set up menu contents on the live instances.
    ''' </summary>
    Private _objMenuHeaderRow As New PopupMenu
    Private _objMenuMainRow As New PopupMenu


    Private _intTableUIMode As TableUIStyle
    Private _intDefaultProperties As PropertiesSetting
    Private _bolShowTooltip As Boolean
    Private _bolFixedTableWidth As Boolean
    Private _intMainTableSize As MainTableStyle
    Private _intSelectionMode As SelectionStyle
    Private _intIdentMode As IndentStyle
    Private _bolEnableErrorHandle As Boolean
#End Region

#Region "ONLY for ROW DISPLAY"

    Private _intDisplayMode As DisplayStyle

    ''' <summary>
    ''' Backing field for DisplaySize: the number of rows shown at once, kept at 1 or more by its
    ''' setter.
    ''' </summary>
    Private _intDisplaySize As Integer

    ''' <summary>
    ''' Backing field for BufferSize: the extra rows kept on each side of the visible window, used
    ''' by StartRow and EndRow.
    ''' </summary>
    Private _intBufferSize As Integer
    Private _IntBufferLimit As BufferLimitType

    ''' <summary>
    ''' Starts at 0; TotalRow's setter raises any assignment to at least 1, and DisplayRow clamps
    ''' against whatever value this field holds at the moment DisplayRow is assigned.
    ''' </summary>
    Private _intTotalRow As Integer
    Private _intDisplayRow As Integer
    Private _intFixedRowHeight As Integer
#End Region

#Region "ONLY for ROW QUERY"
    Private _strSourceFile As String
    Private _bolLoadData As Boolean
    ''' <summary>
    ''' Created with the instance; RowParams exposes _htRowParams by reference, and its setter can
    ''' swap in a caller's table.
    ''' </summary>
    Private _htInputParam As New Hashtable
    Private _objDataSource As DataSet
    Private _htRowParams As New Hashtable
    Private _intColumnMapBy As ColumnMapByStyle
    Private _intDataSourceBy As DataSourceByType

    ''' <summary>
    ''' A Short counter, unlike the Integer counts above it.
    ''' </summary>
    Private _intSqlParamCnt As Short

#End Region

#Region "ONLY for PERSISTENCE CONTROL"
    ''' <summary>
    ''' Persistence switches and the related cookie text fields; the shown properties do not read or
    ''' write any of them.
    ''' </summary>
    Private _bolSaveUserData As Boolean
    Private _bolEnableCookies As Boolean
    Private _bolPersistColumnWidth As Boolean
    Private _bolPersistHideColumn As Boolean
    Private _bolPersistSortOrder As Boolean
    Private _bolPersistColumnOrder As Boolean
    Private _strOnBeforeSaveCookie As String = String.Empty
    'how many rows of columns are created.
    Private _htRowColumns As New Hashtable
    'cookie value are used in the RECALCULATETableView.
    Private _strCookiesXml As String
    ''' <summary>
    ''' Per-feature cookie text for resize, hide, sort and reorder state, alongside the cookie name.
    ''' </summary>
    Private _strResizeCK As String
    Private _strHideCK As String
    Private _strSortCK As String
    Private _strReorderCK As String
    Private _strCookieName As String

#End Region

#Region "Special used"
    Private m_intStLevNum As Short
    Private m_strStLevType As String
    Private m_bolStExpandable As Boolean
    Private m_intStIndentStyle As Tbl.IndentStyle
    Private m_bolStSingleHeader As Boolean
    Private m_strStSourceFile As String
    ''' <summary>
    ''' These two hashtables start as Nothing, unlike _htSubTable below, which is created with the
    ''' instance.
    ''' </summary>
    Private m_htRow As Hashtable
    Private m_htRowTree As Hashtable
    Private m_bolStLoadData As Boolean
    Private m_intLevelStart As Short
    Private _strParentId As String

    Private _htSubTable As New Hashtable
    Private _strSerializeXML As String = String.Empty
#End Region

#Region "Cross tab table properties"
    Private _bCrossTabTable As Boolean
    ''' <summary>
    ''' Starts as Nothing; none of the shown properties assign it.
    ''' </summary>
    Private _oCrossTabTableheader As CrossTabTableHeader
#End Region

#Region "Empty table properties"
    ''' <summary>
    ''' The three empty-state tables are created with the instance, while m_sbEmptyCol starts as
    ''' Nothing.
    ''' </summary>
    Private m_tblEmptyCorner As New System.Web.UI.WebControls.Table
    Private m_tblEmptyCol As New System.Web.UI.WebControls.Table
    Private m_tblEmptyFooter As New System.Web.UI.WebControls.Table
    Private m_intEmptyTblWidth As Short
    Private m_sbEmptyCol As System.Text.StringBuilder
#End Region

#Region "Timeline table style property"
    Private m_bolmultiSelCelOnOneRowOnly As Boolean
#End Region


    Private _strHighlightClass As String


    Private oReportRuntimeFilter As String
    ''' <summary>
    ''' DateTime fields default to DateTime.MinValue until assigned.
    ''' </summary>
    Private m_EQ_TimeStamp As DateTime
    Private m_GH_TimeStamp As DateTime

    Private _strRid As String
    Private _strSno As String
    Private _strUi As String
    Private _strResourceId As String
    Private _strSessionId As String

    '12164 - handle app setting only create one instance of menu if tbl control is contain in anothre tbl control.
    Private m_blnManualInitialControl As Boolean

    '14433 - default use old view/flter control
    Private _bolIsNewEntity As Boolean
    ''' <summary>
    ''' Starts as Nothing; no property here exposes it.
    ''' </summary>
    Private _listMetadata As Albezo.CommonServices.MetaDataV2.MetaDataEntityList
    Private _strEntity As AlbezoEntity

    Private _bolLoadViewSection As Boolean


    Private _strViewAndFilterSourceFile As String
    ''' <summary>
    ''' Holds a StringBuilder rather than a String and starts as Nothing.
    ''' </summary>
    Private _strViewANdFitlerHeader As StringBuilder
    ''' <summary>
    ''' Starts as String.Empty; the other view and filter fields start as Nothing.
    ''' </summary>
    Private _strViewId As String = String.Empty
    Private _sViewList As String
    Private _strFilterId As String
    Private _sFilterList As String
#End Region

#Region "Protected Declaration"

    ''' <summary>
    ''' These fields are Protected so derived controls can reach them directly; m_intEditMode uses
    ''' the EditStyle enumeration nested in eTbl.
    ''' </summary>
    Protected m_strId As String
    Protected m_intColRowIdx As Integer
    Protected m_intType As Integer
    Protected m_intEditMode As eTbl.EditStyle
    ''' <summary>
    ''' Created with the instance, so text can be appended to it without a null check.
    ''' </summary>
    Protected m_sbEditControlList As New StringBuilder

    Protected m_bolUsedRowColumns As Boolean

    Protected m_strColumnXML As String
    ''' <summary>
    ''' The connection string, SQL text, command type and parameter table are set through
    ''' ConnectionString, SQL, SqlType and SqlParameters; until SqlType is assigned, m_intSqlType
    ''' holds 0, which is not a defined CommandType member (Text is 1).
    ''' </summary>
    Protected m_strConnectionString As String
    Protected m_strSQL As String
    Protected m_intSqlType As CommandType
    ''' <summary>
    ''' Created once with the instance; SqlParameters returns this same table and has no setter, so
    ''' entries are added to it rather than replacing it.
    ''' </summary>
    Protected m_htParameter As New Hashtable

#End Region

#Region "Properties"

    Public Property OffsetParent() As String
        Get
            Return _strOffsetParent
        End Get
        Set(ByVal value As String)
            _strOffsetParent = value
        End Set
    End Property

    ''' <summary>
    ''' Any size whose numeric Value is below 1 becomes 100 percent, whatever its unit type. For
    ''' example, Unit.Pixel(0) or Unit.Empty (Value 0) becomes 100%, while Unit.Pixel(400) is kept
    ''' as is.
    ''' </summary>
    Public Property ContainerWidth() As Unit
        Get
            Return _uniContainerWidth
        End Get
        Set(ByVal value As Unit)
            If value.Value < 1 Then
                _uniContainerWidth = New Unit(100, UnitType.Percentage)
            Else
                _uniContainerWidth = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same rule as ContainerWidth: a Value below 1, including Unit.Empty, is replaced by 100
    ''' percent.
    ''' </summary>
    Public Property ContainerHeight() As Unit
        Get
            Return _uniContainerHeight
        End Get
        Set(ByVal value As Unit)
            If value.Value < 1 Then
                _uniContainerHeight = New Unit(100, UnitType.Percentage)
            Else
                _uniContainerHeight = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Null, empty or whitespace-only input is stored as String.Empty, so after any assignment the
    ''' getter never returns Nothing or blanks. Before the first assignment, the field is still
    ''' Nothing.
    ''' </summary>
    Public Property CssPrefix() As String
        Get
            Return _cssPrefix
        End Get
        Set(ByVal value As String)
            _cssPrefix = If(String.IsNullOrWhiteSpace(value), String.Empty, value)
        End Set
    End Property

    Public Property CssFile() As String
        Get
            Return _strCssFile
        End Get
        Set(ByVal value As String)
            _strCssFile = value
        End Set
    End Property

    Public Property MouseOverTextColor() As String
        Get
            Return _strMouseOverTextColor
        End Get
        Set(ByVal value As String)
            _strMouseOverTextColor = value
        End Set
    End Property

    Public Property MouseOutTextColor() As String
        Get
            Return _strMouseOutTextColor
        End Get
        Set(ByVal value As String)
            _strMouseOutTextColor = value
        End Set
    End Property

    Public Property EditableColor() As String
        Get
            Return _strEditableColor
        End Get
        Set(ByVal value As String)
            _strEditableColor = value
        End Set
    End Property

    Public Property NoneditableColor() As String
        Get
            Return _strNoneditableColor
        End Get
        Set(ByVal value As String)
            _strNoneditableColor = value
        End Set
    End Property

    Public Property AddDivClass() As String
        Get
            Return _strAddDivClass
        End Get
        Set(ByVal value As String)
            _strAddDivClass = value
        End Set
    End Property

    Public Property AutoCreateColumn() As Boolean
        Get
            Return _bolAutoCreateColumn
        End Get
        Set(ByVal value As Boolean)
            _bolAutoCreateColumn = value
        End Set
    End Property

    ''' <summary>
    ''' Protected, so only this class and derived controls can set or read the page reference.
    ''' </summary>
    Protected Property oPage() As System.Web.UI.Page
        Get
            Return _oPage
        End Get
        Set(ByVal value As System.Web.UI.Page)
            _oPage = value
        End Set
    End Property

    ''' <summary>
    ''' The ScriptName getter reads ServerVariables from this request whenever no explicit script
    ''' name has been set.
    ''' </summary>
    Protected Property oReq() As HttpRequest
        Get
            Return _oReq
        End Get
        Set(ByVal value As HttpRequest)
            _oReq = value
        End Set
    End Property

    Public Property RootPath() As String
        Get
            Return _strRootPath
        End Get
        Set(ByVal value As String)
            _strRootPath = value
        End Set
    End Property

    Public Property AcceptLanguage() As String
        Get
            Return _strAcceptLanguage
        End Get
        Set(ByVal value As String)
            _strAcceptLanguage = value
        End Set
    End Property

    Public Property IsIE() As Boolean
        Get
            Return _bolIsIE
        End Get
        Set(ByVal value As Boolean)
            _bolIsIE = value
        End Set
    End Property

    Public Property ScriptName() As String
        Get
            ' An empty name (the default) falls back to the request's script name, so oReq must
            ' be set.
            If _strScriptName.Length > 0 Then
                Return _strScriptName
            Else
                ' Read on each call rather than cached, so the result follows whichever request
                ' oReq refers to at that moment.
                Return oReq.ServerVariables("Script_Name")
            End If
        End Get
        Set(ByVal value As String)
            _strScriptName = value
        End Set
    End Property

    Public Property DebugTbl() As String
        Get
            Return _strDebug
        End Get
        Set(ByVal value As String)
            _strDebug = value
        End Set
    End Property

    Public Property ResetCK() As String
        Get
            Return _strResetCK
        End Get
        Set(ByVal value As String)
            _strResetCK = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as at least 1: assigning 0 or -3 stores 1, and assigning 2 stores 2.
    ''' </summary>
    Public Property FixedHeaderRowCount() As Integer
        Get
            Return _intFixedHeaderRowCount
        End Get
        Set(ByVal value As Integer)
            _intFixedHeaderRowCount = Math.Max(1, value)
        End Set
    End Property

    ''' <summary>
    ''' Negative input is stored as 0, so no fixed column is a valid setting; 3 stays 3.
    ''' </summary>
    Public Property FixedColCount() As Integer
        Get
            Return _intFixedColCount
        End Get
        Set(ByVal value As Integer)
            _intFixedColCount = Math.Max(0, value)
        End Set
    End Property

    ''' <summary>
    ''' Returns the table object itself, not a copy, so rows added through this property go directly
    ''' into the control's header table.
    ''' </summary>
    Public Property Header() As System.Web.UI.WebControls.Table
        Get
            Return _tblHeader
        End Get
        Set(ByVal value As System.Web.UI.WebControls.Table)
            _tblHeader = value
        End Set
    End Property

    ''' <summary>
    ''' Maps to the main footer table _tblMainFt, not the fixed-column footer _tblFixedColFt.
    ''' </summary>
    Public Property Footer() As System.Web.UI.WebControls.Table
        Get
            Return _tblMainFt
        End Get
        Set(ByVal value As System.Web.UI.WebControls.Table)
            _tblMainFt = value
        End Set
    End Property

    Public Property HideHeader() As Boolean
        Get
            Return _bolHideHeader
        End Get
        Set(ByVal value As Boolean)
            _bolHideHeader = value
        End Set
    End Property

    Public Property IndentMode() As Tbl.IndentStyle
        Get
            Return _intIdentMode
        End Get
        Set(ByVal value As Tbl.IndentStyle)
            _intIdentMode = value
        End Set
    End Property

    ''' <summary>
    ''' Negative values are ignored and the previous value stays; 0 and above are stored.
    ''' </summary>
    Public Property InitShowedRow() As Integer
        Get
            Return _intInitShowedRow
        End Get
        Set(ByVal value As Integer)
            If value >= 0 Then
                _intInitShowedRow = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same rule as InitShowedRow: a negative assignment leaves the earlier value unchanged.
    ''' </summary>
    Public Property InitShowedCol() As Integer
        Get
            Return _intInitShowedCol
        End Get
        Set(ByVal value As Integer)
            If value >= 0 Then
                _intInitShowedCol = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Replacing the table through the setter discards any entries added to the previous one.
    ''' </summary>
    Public Property JsProperties() As System.Collections.Hashtable
        Get
            Return _hshJsProperties
        End Get
        Set(ByVal value As System.Collections.Hashtable)
            _hshJsProperties = value
        End Set
    End Property

    Public Property MainTableSize() As Tbl.MainTableStyle
        Get
            Return _intMainTableSize
        End Get
        Set(ByVal value As Tbl.MainTableStyle)
            _intMainTableSize = value
        End Set
    End Property

    Public Property MainHeading() As Boolean
        Get
            Return _bolMainHeading
        End Get
        Set(ByVal value As Boolean)
            _bolMainHeading = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only; the menu is created with the control, so this never returns a fresh object per
    ''' call.
    ''' </summary>
    Public ReadOnly Property MenuHeaderRow() As PopupMenu
        Get
            Return _objMenuHeaderRow
        End Get
    End Property

    Public ReadOnly Property MenuMainRow() As PopupMenu
        Get
            Return _objMenuMainRow
        End Get
    End Property

    Public Property RowColumns() As TblRow
        Get
            Return _rowColumns
        End Get
        Set(ByVal value As TblRow)
            _rowColumns = value
        End Set
    End Property

    ''' <summary>
    ''' Any mode other than None also switches AllowHighlightRow on. Setting None later does not
    ''' switch it off again, so a highlight setting turned on this way stays on unless
    ''' AllowHighlightRow is cleared directly.
    ''' </summary>
    Public Property SelectionMode() As Tbl.SelectionStyle
        Get
            Return _intSelectionMode
        End Get
        Set(ByVal value As Tbl.SelectionStyle)
            _intSelectionMode = value
            If value <> SelectionStyle.None Then
                AllowHighlightRow = True
            End If
        End Set
    End Property

    Public Property TableUIMode() As Tbl.TableUIStyle
        Get
            Return _intTableUIMode
        End Get
        Set(ByVal value As Tbl.TableUIStyle)
            _intTableUIMode = value
        End Set
    End Property

    Public Property DefaultProperties() As Tbl.PropertiesSetting
        Get
            Return _intDefaultProperties
        End Get
        Set(ByVal value As Tbl.PropertiesSetting)
            _intDefaultProperties = value
        End Set
    End Property

    Public Property ShowTooltip() As Boolean
        Get
            Return _bolShowTooltip
        End Get
        Set(ByVal value As Boolean)
            _bolShowTooltip = value
        End Set
    End Property

    Public Property EnableErrorHandle() As Boolean
        Get
            Return _bolEnableErrorHandle
        End Get
        Set(ByVal value As Boolean)
            _bolEnableErrorHandle = value
        End Set
    End Property

    Public Property SyncPath() As String
        Get
            Return _strSyncPath
        End Get
        Set(ByVal value As String)
            _strSyncPath = value
        End Set
    End Property

    Public Property FixedTableWidth() As Boolean
        Get
            Return _bolFixedTableWidth
        End Get
        Set(ByVal value As Boolean)
            _bolFixedTableWidth = value
        End Set
    End Property

    Public Property AllowHighlightRow() As Boolean
        Get
            Return _bolAllowHighlightRow
        End Get
        Set(ByVal value As Boolean)
            _bolAllowHighlightRow = value
        End Set
    End Property

    Public Property AllowFixedColResize() As Boolean
        Get
            Return _bolAllowFixedColResize
        End Get
        Set(ByVal value As Boolean)
            _bolAllowFixedColResize = value
        End Set
    End Property

    Public Property AllowColResize() As Boolean
        Get
            Return _bolAllowColResize
        End Get
        Set(ByVal value As Boolean)
            _bolAllowColResize = value
        End Set
    End Property

    Public Property AllowColSort() As Boolean
        Get
            Return _bolAllowColSort
        End Get
        Set(ByVal value As Boolean)
            _bolAllowColSort = value
        End Set
    End Property

    Public Property AllowExportToExcel() As Boolean
        Get
            Return _bolAllowExportToExcel
        End Get
        Set(ByVal value As Boolean)
            _bolAllowExportToExcel = value
        End Set
    End Property

    Public Property AllowScrolling() As Boolean
        Get
            Return _bolAllowScrolling
        End Get
        Set(ByVal value As Boolean)
            _bolAllowScrolling = value
        End Set
    End Property

    Public Property AllowFilter() As Boolean
        Get
            Return _bolAllowFilter
        End Get
        Set(ByVal value As Boolean)
            _bolAllowFilter = value
        End Set
    End Property

    Public Property AllowSuppress() As Boolean
        Get
            Return _bolAllowSuppress
        End Get
        Set(ByVal value As Boolean)
            _bolAllowSuppress = value
        End Set
    End Property

    Public Property AllowColReorder() As Boolean
        Get
            Return _bolAllowColReorder
        End Get
        Set(ByVal value As Boolean)
            _bolAllowColReorder = value
        End Set
    End Property

    Public Property AllowEditOnFixedCol() As Boolean
        Get
            Return _bolAllowEditOnFixedCol
        End Get
        Set(ByVal value As Boolean)
            _bolAllowEditOnFixedCol = value
        End Set
    End Property

    Public Property MinimizeCellAttr() As Boolean
        Get
            Return _bolMinimizeCellAttr
        End Get
        Set(ByVal value As Boolean)
            _bolMinimizeCellAttr = value
        End Set
    End Property

    Public Property AllowSummaryLine() As Boolean
        Get
            Return _bolAllowSummaryLine
        End Get
        Set(ByVal value As Boolean)
            _bolAllowSummaryLine = value
        End Set
    End Property

    ''' <summary>
    ''' Write-only, and only positive values are kept: assigning 0 or a negative number leaves
    ''' m_iRecordAmount unchanged.
    ''' </summary>
    Public WriteOnly Property RecordAmount() As Integer
        Set(ByVal value As Integer)
            If value > 0 Then
                m_iRecordAmount = value
            End If
        End Set
    End Property

    Public Property TableTitle() As String
        Get
            Return _strTableTitle
        End Get
        Set(ByVal value As String)
            _strTableTitle = value
        End Set
    End Property

    Public Property DisplayTitle() As Boolean
        Get
            Return _bolDisplayTitle
        End Get
        Set(ByVal value As Boolean)
            _bolDisplayTitle = value
        End Set
    End Property

    Public Property UserCalendarName() As String
        Get
            Return _strUserCalendarName
        End Get
        Set(ByVal value As String)
            _strUserCalendarName = value
        End Set
    End Property

    Public Property UserCalendarDivName() As String
        Get
            Return _strUserCalendarDivName
        End Get
        Set(ByVal value As String)
            _strUserCalendarDivName = value
        End Set
    End Property

    Public Property UserCalendarFramePath() As String
        Get
            Return _strUserCalendarFramePath
        End Get
        Set(ByVal value As String)
            _strUserCalendarFramePath = value
        End Set
    End Property

    Public Property UserCalendarParentPath() As String
        Get
            Return _strUserCalendarParentPath
        End Get
        Set(ByVal value As String)
            _strUserCalendarParentPath = value
        End Set
    End Property

    Public Property UserCalendarGetTblPos() As String
        Get
            Return _strUserCalendarGetTblPos
        End Get
        Set(ByVal value As String)
            _strUserCalendarGetTblPos = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as at least 1, so StartRow and EndRow always widen the visible window by at least one
    ''' row on each side once this has been set.
    ''' </summary>
    Public Property BufferSize() As Integer
        Get
            Return _intBufferSize
        End Get
        Set(ByVal value As Integer)
            _intBufferSize = Math.Max(1, value)
        End Set
    End Property

    ''' <summary>
    ''' Stored without validation, unlike BufferSize.
    ''' </summary>
    Public Property BufferLimit() As Tbl.BufferLimitType
        Get
            Return _IntBufferLimit
        End Get
        Set(ByVal value As Tbl.BufferLimitType)
            _IntBufferLimit = value
        End Set
    End Property

    Public Property DisplayMode() As Tbl.DisplayStyle
        Get
            Return _intDisplayMode
        End Get
        Set(ByVal value As Tbl.DisplayStyle)
            _intDisplayMode = value
        End Set
    End Property

    ''' <summary>
    ''' Clamped to the range 1 to TotalRow at the moment of assignment. With TotalRow 100, assigning
    ''' 150 stores 100 and assigning 0 stores 1. If TotalRow has never been set, its field is still
    ''' 0, so any positive value is stored as 0. This is why TotalRow must be assigned before
    ''' DisplayRow.
    ''' </summary>
    Public Property DisplayRow() As Integer
        Get
            Return _intDisplayRow
        End Get
        Set(ByVal value As Integer)
            If value > TotalRow Then
                _intDisplayRow = TotalRow
            ElseIf value < 1 Then
                _intDisplayRow = 1
            Else
                _intDisplayRow = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored as at least 1: assigning 0 stores 1.
    ''' </summary>
    Public Property DisplaySize() As Integer
        Get
            Return _intDisplaySize
        End Get
        Set(ByVal value As Integer)
            _intDisplaySize = Math.Max(1, value)
        End Set
    End Property

    Public ReadOnly Property FixedColHTML() As String
        Get
            Return _strFixedColHTML
        End Get
    End Property

    ''' <summary>
    ''' The first row to fetch: the display row minus the buffer, falling back to 1 when that result
    ''' is not positive or does not lie before EndRow. For example, DisplayRow 50 with BufferSize 10
    ''' gives 40, and DisplayRow 8 with BufferSize 10 gives -2, so the result is 1.
    ''' </summary>
    Public ReadOnly Property StartRow() As Integer
        Get
            ' Both the subtraction and EndRow are evaluated again on each read, so the result
            ' follows the current TotalRow, DisplayRow, DisplaySize and BufferSize.
            If DisplayRow - BufferSize > 0 AndAlso DisplayRow - BufferSize < EndRow Then
                Return DisplayRow - BufferSize
            Else
                Return 1
            End If
        End Get
    End Property

    ''' <summary>
    ''' The last row to fetch: the visible window plus one buffer, capped at TotalRow. With
    ''' DisplayRow 50, DisplaySize 20, BufferSize 10 and TotalRow 100, the result is 50+20-1+10 =
    ''' 79, so rows 40 to 79 hold 20 visible rows plus 10 on each side. With TotalRow 70, the result
    ''' is 70.
    ''' </summary>
    Public ReadOnly Property EndRow() As Integer
        Get
            If DisplayRow + DisplaySize - 1 + BufferSize > TotalRow Then
                Return TotalRow
            Else
                Return DisplayRow + DisplaySize - 1 + BufferSize
            End If
        End Get
    End Property

    ''' <summary>
    ''' Stored as at least 1, so an empty result set still reports one row; assigning 0 stores 1.
    ''' </summary>
    Public Property TotalRow() As Integer
        Get
            Return _intTotalRow
        End Get
        Set(ByVal value As Integer)
            _intTotalRow = Math.Max(1, value)
        End Set
    End Property

    ''' <summary>
    ''' Never below DEFAULT_ROW_HEIGHT: assigning 20 stores 28, and assigning 40 stores 40.
    ''' </summary>
    Public Property FixedRowHeight() As Integer
        Get
            Return _intFixedRowHeight
        End Get
        Set(ByVal value As Integer)
            _intFixedRowHeight = Math.Max(DEFAULT_ROW_HEIGHT, value)
        End Set
    End Property

    Public Property LoadData() As Boolean
        Get
            Return _bolLoadData
        End Get
        Set(ByVal value As Boolean)
            _bolLoadData = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only view of the stored main HTML string; like CornerHTML, HeaderHTML, FooterHTML and
    ''' FixedColHTML, it returns Nothing until the field has been filled.
    ''' </summary>
    Public ReadOnly Property MainHTML() As String
        Get
            Return _strMainHTML
        End Get
    End Property

    Public ReadOnly Property CornerHTML() As String
        Get
            Return _strCornerHTML
        End Get
    End Property

    Public ReadOnly Property HeaderHTML() As String
        Get
            Return _strHeaderHTML
        End Get
    End Property

    Public ReadOnly Property FooterHTML() As String
        Get
            Return _strFooterHTML
        End Get
    End Property

    Public Property SourceFile() As String
        Get
            Return _strSourceFile
        End Get
        Set(ByVal value As String)
            _strSourceFile = value
        End Set
    End Property

    Public Property Rid() As String
        Get
            Return _strRid
        End Get
        Set(ByVal value As String)
            _strRid = value
        End Set
    End Property

    Public Property Sno() As String
        Get
            Return _strSno
        End Get
        Set(ByVal value As String)
            _strSno = value
        End Set
    End Property

    Public Property Ui() As String
        Get
            Return _strUi
        End Get
        Set(ByVal value As String)
            _strUi = value
        End Set
    End Property

    Public Property ResourceId() As String
        Get
            Return _strResourceId
        End Get
        Set(ByVal value As String)
            _strResourceId = value
        End Set
    End Property

    Public Property SessionId() As String
        Get
            Return _strSessionId
        End Get
        Set(ByVal value As String)
            _strSessionId = value
        End Set
    End Property

    ''' <summary>
    ''' This and the following text properties are plain pass-throughs to the
    ''' String.Empty-initialized fields, so an unassigned one reads back as an empty string.
    ''' </summary>
    Public Property AfterCellOnUpdate() As String
        Get
            Return _strAfterCellOnUpdate
        End Get
        Set(ByVal value As String)
            _strAfterCellOnUpdate = value
        End Set
    End Property

    Public Property AfterRowOnUpdate() As String
        Get
            Return _strAfterRowOnUpdate
        End Get
        Set(ByVal value As String)
            _strAfterRowOnUpdate = value
        End Set
    End Property

    Public Property OnRowBlur() As String
        Get
            Return _strOnRowBlur
        End Get
        Set(ByVal value As String)
            _strOnRowBlur = value
        End Set
    End Property

    Public Property AfterShowMenu() As String
        Get
            Return _strAfterShowMenu
        End Get
        Set(ByVal value As String)
            _strAfterShowMenu = value
        End Set
    End Property

    Public Property BeforeCellOnClick() As String
        Get
            Return _strBeforeCellOnClick
        End Get
        Set(ByVal value As String)
            _strBeforeCellOnClick = value
        End Set
    End Property

    Public Property BeforeCellOnUpdate() As String
        Get
            Return _strBeforeCellOnUpdate
        End Get
        Set(ByVal value As String)
            _strBeforeCellOnUpdate = value
        End Set
    End Property

    Public Property BeforeRowOnClick() As String
        Get
            Return _strBeforeRowOnClick
        End Get
        Set(ByVal value As String)
            _strBeforeRowOnClick = value
        End Set
    End Property

    Public Property BeforeRowOnUpdate() As String
        Get
            Return _strBeforeRowOnUpdate
        End Get
        Set(ByVal value As String)
            _strBeforeRowOnUpdate = value
        End Set
    End Property

    Public Property BeforeShowMenu() As String
        Get
            Return _strBeforeShowMenu
        End Get
        Set(ByVal value As String)
            _strBeforeShowMenu = value
        End Set
    End Property

    Public Property OnShowMenu() As String
        Get
            Return _strOnShowMenu
        End Get
        Set(ByVal value As String)
            _strOnShowMenu = value
        End Set
    End Property

    Public Property OnBeforeDeleteRow() As String
        Get
            Return _strOnBeforeDeleteRow
        End Get
        Set(ByVal value As String)
            _strOnBeforeDeleteRow = value
        End Set
    End Property

    Public Property OnAfterDeleteRow() As String
        Get
            Return _strOnAfterDeleteRow
        End Get
        Set(ByVal value As String)
            _strOnAfterDeleteRow = value
        End Set
    End Property

    Public Property OnExportToExcel() As String
        Get
            Return _strOnExportToExcel
        End Get
        Set(ByVal value As String)
            _strOnExportToExcel = value
        End Set
    End Property

    Public Property OnFixedColClick() As String
        Get
            Return _strOnFixedColClick
        End Get
        Set(ByVal value As String)
            _strOnFixedColClick = value
        End Set
    End Property

    Public Property OnInsertRow() As String
        Get
            Return _strOnInsertRow
        End Get
        Set(ByVal value As String)
            _strOnInsertRow = value
        End Set
    End Property

    Public Property OnAfterInsertRow() As String
        Get
            Return _strOnAfterInsertRow
        End Get
        Set(ByVal value As String)
            _strOnAfterInsertRow = value
        End Set
    End Property

    Public Property OnRowDblClick() As String
        Get
            Return _strOnRowDblClick
        End Get
        Set(ByVal value As String)
            _strOnRowDblClick = value
        End Set
    End Property

    Public Property OnEmptySpaceClick() As String
        Get
            Return _strOnEmptySpaceClick
        End Get
        Set(ByVal value As String)
            _strOnEmptySpaceClick = value
        End Set
    End Property

    Public Property OnBeforeRowSelected() As String
        Get
            Return _strOnBeforeRowSelected
        End Get
        Set(ByVal value As String)
            _strOnBeforeRowSelected = value
        End Set
    End Property

    Public Property OnCellClick() As String
        Get
            Return _strOnCellClick
        End Get
        Set(ByVal value As String)
            _strOnCellClick = value
        End Set
    End Property

    Public Property OnTblLoad() As String
        Get
            Return _strOnTblLoad
        End Get
        Set(ByVal value As String)
            _strOnTblLoad = value
        End Set
    End Property

    Public Property OnBeforeTblResize() As String
        Get
            Return _strOnBeforeTblResize
        End Get
        Set(ByVal value As String)
            _strOnBeforeTblResize = value
        End Set
    End Property

    Public Property OnAfterTblResize() As String
        Get
            Return _strOnAfterTblResize
        End Get
        Set(ByVal value As String)
            _strOnAfterTblResize = value
        End Set
    End Property

    ''' <summary>
    ''' The expand and collapse properties use the m_-prefixed fields but behave exactly like the
    ''' other text pass-throughs.
    ''' </summary>
    Public Property OnBeforeExpandAll() As String
        Get
            Return m_strOnBeforeExpandAll
        End Get
        Set(ByVal value As String)
            m_strOnBeforeExpandAll = value
        End Set
    End Property

    Public Property OnBeforeExpand() As String
        Get
            Return m_strOnBeforeExpand
        End Get
        Set(ByVal value As String)
            m_strOnBeforeExpand = value
        End Set
    End Property

    Public Property OnExpand() As String
        Get
            Return m_strOnExpand
        End Get
        Set(ByVal value As String)
            m_strOnExpand = value
        End Set
    End Property

    Public Property OnAfterExpandAll() As String
        Get
            Return m_strOnAfterExpandAll
        End Get
        Set(ByVal value As String)
            m_strOnAfterExpandAll = value
        End Set
    End Property

    Public Property OnAfterExpand() As String
        Get
            Return m_strOnAfterExpand
        End Get
        Set(ByVal value As String)
            m_strOnAfterExpand = value
        End Set
    End Property

    Public Property OnBeforeCollapseAll() As String
        Get
            Return m_strOnBeforeCollapseAll
        End Get
        Set(ByVal value As String)
            m_strOnBeforeCollapseAll = value
        End Set
    End Property

    Public Property OnBeforeCollapse() As String
        Get
            Return m_strOnBeforeCollapse
        End Get
        Set(ByVal value As String)
            m_strOnBeforeCollapse = value
        End Set
    End Property

    Public Property OnAfterCollapse() As String
        Get
            Return m_strOnAfterCollapse
        End Get
        Set(ByVal value As String)
            m_strOnAfterCollapse = value
        End Set
    End Property

    Public Property BeforeCellOnSelected() As String
        Get
            Return _strBeforeCellOnSelected
        End Get
        Set(ByVal value As String)
            _strBeforeCellOnSelected = value
        End Set
    End Property

    Public Property BeforeColOnResize() As String
        Get
            Return _strBeforeColOnResize
        End Get
        Set(ByVal value As String)
            _strBeforeColOnResize = value
        End Set
    End Property

    Public Property OnKeyNavigation() As String
        Get
            Return _strOnKeyNavigation
        End Get
        Set(ByVal value As String)
            _strOnKeyNavigation = value
        End Set
    End Property

    Public Property OnBeforeReloadView() As String
        Get
            Return _strOnBeforeReloadView
        End Get
        Set(ByVal value As String)
            _strOnBeforeReloadView = value
        End Set
    End Property

    Public Property OnAfterReloadView() As String
        Get
            Return _strOnAfterReloadView
        End Get
        Set(ByVal value As String)
            _strOnAfterReloadView = value
        End Set
    End Property

    Public Property OnBeforePaging() As String
        Get
            Return _strOnBeforePaging
        End Get
        Set(ByVal value As String)
            _strOnBeforePaging = value
        End Set
    End Property

    Public Property OnPagingRowRender() As String
        Get
            Return _strOnPagingRowRender
        End Get
        Set(ByVal value As String)
            _strOnPagingRowRender = value
        End Set
    End Property

    Public Property OnByPassSorting() As String
        Get
            Return _strOnByPassSorting
        End Get
        Set(ByVal value As String)
            _strOnByPassSorting = value
        End Set
    End Property

    Public Property ShowEditMenu() As Boolean
        Get
            Return _bolShowEditMenu
        End Get
        Set(ByVal value As Boolean)
            _bolShowEditMenu = value
        End Set
    End Property

    Public Property ShowHideColMenu() As Boolean
        Get
            Return _bolShowHideColMenu
        End Get
        Set(ByVal value As Boolean)
            _bolShowHideColMenu = value
        End Set
    End Property

    Public Property ShowHideRowMenu() As Boolean
        Get
            Return _bolShowHideRowMenu
        End Get
        Set(ByVal value As Boolean)
            _bolShowHideRowMenu = value
        End Set
    End Property

    Public Property ShowSelectRowMenu() As Boolean
        Get
            Return _bolShowSelectRowMenu
        End Get
        Set(ByVal value As Boolean)
            _bolShowSelectRowMenu = value
        End Set
    End Property

    Public Property ShowExpandAll() As Boolean
        Get
            Return _bolShowExpandAll
        End Get
        Set(ByVal value As Boolean)
            _bolShowExpandAll = value
        End Set
    End Property

    Public Property ColumnMapBy() As Tbl.ColumnMapByStyle
        Get
            Return _intColumnMapBy
        End Get
        Set(ByVal value As Tbl.ColumnMapByStyle)
            _intColumnMapBy = value
        End Set
    End Property

    ''' <summary>
    ''' Write-only: the value can be read only through the protected field m_strConnectionString, by
    ''' this class or a derived one.
    ''' </summary>
    Public WriteOnly Property ConnectionString() As String
        Set(ByVal value As String)
            m_strConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Stores and returns the DataSet reference itself, so changes made to the set after assignment
    ''' are visible through this property.
    ''' </summary>
    Public Property DataSource() As DataSet
        Get
            Return _objDataSource
        End Get
        Set(ByVal value As DataSet)
            _objDataSource = value
        End Set
    End Property

    Public Property DataSourceBy() As Tbl.DataSourceByType
        Get
            Return _intDataSourceBy
        End Get
        Set(ByVal value As Tbl.DataSourceByType)
            _intDataSourceBy = value
        End Set
    End Property

    ''' <summary>
    ''' The setter replaces the whole table, and the getter returns the live reference, so callers
    ''' can add entries in place.
    ''' </summary>
    Public Property RowParams() As Hashtable
        Get
            Return _htRowParams
        End Get
        Set(ByVal value As Hashtable)
            _htRowParams = value
        End Set
    End Property

    Public Property SQL() As String
        Get
            Return m_strSQL
        End Get
        Set(ByVal value As String)
            m_strSQL = value
        End Set
    End Property

    Public Property SqlType() As CommandType
        Get
            Return m_intSqlType
        End Get
        Set(ByVal value As CommandType)
            m_intSqlType = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only reference to m_htParameter; parameters are added to the returned table, and it
    ''' cannot be swapped for another one.
    ''' </summary>
    Public ReadOnly Property SqlParameters() As Hashtable
        Get
            Return m_htParameter
        End Get
    End Property

#End Region

End Class
