' Renders a localized date entry control: a text box, a calendar icon and a hidden date field
' built from a resource HTML template, plus one page-wide script block that carries the pop-up
' calendar markup, the year range and localized messages. In the page lifecycle, OnInit captures
' the current request and OnLoad fills the localized strings and date masks that BuildHTML and
' BuildJavaScript later read, so OnLoad must run before either builder. OnPreRender then registers
' the script and Render writes the markup. On postback the value comes back through the hidden
' field read in TrackViewState. RenderToString runs the same steps by hand outside a page, and a
' drop-down subclass at the end writes each option's text as its title.
Imports System
Imports System.Resources
Imports System.Reflection
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Collections
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.Extensions

''' <summary>
''' All output comes from BuildHTML. No child controls are created, and the base WebControl tag and
''' attributes are not written because Render is replaced.
''' </summary>
<ToolboxData("<{0}:Calendar runat=server></{0}:Calendar>")>
Public Class Calendar
  Inherits WebControl
  Implements IAlbezoControls

#Region "Constant Declaration"

  ''' <summary>
  ''' Substituted for [BLANK_PAGE] in the pop-up content template.
  ''' </summary>
  Private Const constBlankPagePath As String = "about:blank"

  ''' <summary>
  ''' Start year in pop-up calendar.
  ''' </summary>
  Private Const constStartYear As Int16 = 1900

  ''' <summary>
  ''' End year in pop-up calendar.
  ''' </summary>
  Private Const constEndYear As Int16 = 2090

  ''' <summary>
  ''' Root-relative script and style paths. The five script includes are emitted by BuildJavaScript
  ''' only when it is not building for a master page, and the style sheet name gets the color id as
  ''' a prefix.
  ''' </summary>
  Private Const constCalendarJsPath As String = "/JS/calendar.js"
  Private Const constCalendarTypeDateJsPath As String = "/JS/CalendarTypeDate.js"
  Private Const constValidationJsPath As String = "/JS/inJsValidate.js"
  Private Const constXMLW3CJsPath As String = "/JS/inXMLW3C.js"
  Private Const constXMLW3CErrorJsPath As String = "/JS/inW3CErrorHandling.js"
  Private Const constCssFile As String = "_calendarControl.css"

  ''' <summary>
  ''' Default root-relative images, returned by the matching path properties whenever the caller
  ''' leaves them empty or Nothing.
  ''' </summary>
  Private Const constPrevMonthImgPath As String = "/Images/calPrev.gif"
  Private Const constNextMonthImgPath As String = "/Images/calNext.gif"
  Private Const constTodayImgPath As String = "/Images/gotoToday.gif"
  Private Const constCalendarImgPath As String = "/Images/cal.gif"
  Private Const constCloseImgPath As String = "/Images/calClose.gif"

#End Region

#Region "Private Variable Declaration"

  ''' <summary>
  ''' Localized strings keyed by string id, filled in OnLoad by GetStrings and copied into the _str
  ''' fields below.
  ''' </summary>
  Private m_hColStrings As Hashtable
  'Toolpane customization information
  Private m_sLangId As String
  ''' <summary>
  ''' Copied from the globalization object in OnLoad. The language and code ids select the string
  ''' tables, and the type size and color id choose style sheets in BuildJavaScript.
  ''' </summary>
  Private m_sCodeId As String
  Private m_sColorId As String
  Private m_sTypeSize As String
  Private m_sLCID As String

#End Region

#Region "Property Variable Declaration"

  ''' <summary>
  ''' The image path fields and _dateWidth stay empty to mean "use the default" in their getters.
  ''' The event fields hold script text copied into HTML attributes by BuildHTML.
  ''' </summary>
  Private _calendarAlign As Alignment = Alignment.Bottom
  Private _calendarImgPath As String = String.Empty
  Private _closeImgPath As String = String.Empty
  Private _dateValue As String = String.Empty
  Private _dateWidth As String = String.Empty
  Private _disabled As Boolean = False
  Private _display As Boolean = True
  Private _fromViewState As Boolean = False
  Private _movable As Boolean = False
  Private _nextMonthImgPath As String = String.Empty
  Private _onAdjustPos As String = String.Empty
  Private _onBeforeClose As String = String.Empty
  Private _onDateBlur As String = String.Empty
  Private _prevMonthImgPath As String = String.Empty
  Private _todayImgPath As String = String.Empty
  Private _isUDFField As Boolean = False
  Private _onDateChange As String = String.Empty

#End Region

#Region "Global Variable Declaration"

  ''' <summary>
  ''' Extra attributes written on the element at [ATTRIBUTELIST], filled by AddAttribute and by the
  ''' OnBeforeClose setter.
  ''' </summary>
  Private _htAttribute As New Hashtable
  ''' <summary>
  ''' Captured in OnInit, then used by OnLoad for the Accept-Language header and by BuildHTML to
  ''' resolve the icon path.
  ''' </summary>
  Private _oReq As HttpRequest
  Private _oRes As ResourceManager
  Private _sTodayImgTitle As String
  Private _strClearTextbox As String
  Private _strDay As String
  Private _strInvDateMsg As String
  Private _strMonth As String
  Private _strOutOfRangeMsg As String
  Private _strYear As String
  ''' <summary>
  ''' _strDateMask is the culture short date pattern in lower case and is sent as cal_mask.
  ''' _strTmpMask is the same pattern with a single day or month letter widened, and it is used to
  ''' find separators and to build the invalid-date message.
  ''' </summary>
  Private _strDateMask As String = String.Empty
  Private _strTmpMask As String = String.Empty

#End Region

#Region "Class Enumeration Declaration"

  ''' <summary>
  ''' The client receives the number, not the name, because BuildHTML substitutes CStr of the value
  ''' into [CALENDAR_AGLIN].
  ''' </summary>
  Public Enum Alignment
    Bottom = 0
    Top = 1
    Right = 2
    Center = 3
    BottomLeft = 4
    WinTopLeft = 5
  End Enum

#End Region

#Region "Property Declaration"

  ''' <summary>
  ''' This property is used to set alignment of the pop-up calendar.  By default, 
  ''' this property is set to value of 0 (Botton => bottom).
  ''' </summary>
  Public Property CalendarAlign() As Alignment
    Get
      Return _calendarAlign
    End Get
    Set(ByVal value As Alignment)
      _calendarAlign = value
    End Set
  End Property

  ''' <summary>
  ''' This property allows the user to set the Path to point to the calendar icon.
  ''' </summary>
  Public Property CalendarImgPath() As String
    Get
      ' Empty or Nothing falls back to the default icon, so assigning an empty string restores the
      ' default.
      Return If(String.IsNullOrEmpty(_calendarImgPath), constCalendarImgPath, _calendarImgPath)
    End Get
    Set(ByVal value As String)
      _calendarImgPath = value
    End Set
  End Property

  ''' <summary>
  ''' This property allows the user to customize the close image path for right to left language.
  ''' </summary>
  Public Property CloseImgPath() As String
    Get
      Return If(String.IsNullOrEmpty(_closeImgPath), constCloseImgPath, _closeImgPath)
    End Get
    Set(ByVal value As String)
      _closeImgPath = value
    End Set
  End Property

  ''' <summary>
  ''' This property allows the user to set the Date Value.
  ''' </summary>
  Public Property DateValue() As String
    Get
      Return _dateValue
    End Get
    Set(ByVal value As String)
      _dateValue = value
    End Set
  End Property

  ''' <summary>
  ''' This property allows the user to set the width of the Date TextBox. 
  ''' By default, the width is set to be 130 pixel.
  ''' </summary>
  Public Property DateWidth() As String
    Get
      ' Any CSS width string is placed verbatim in the text box style, for example "200px" or
      ' "50%".
      Return If(String.IsNullOrEmpty(_dateWidth), "130px", _dateWidth)
    End Get
    Set(ByVal value As String)
      _dateWidth = value
    End Set
  End Property

  ''' <summary>
  ''' While disabled is 'true', the date textbox is disabled and the calendar icon is hidden.
  ''' </summary>
  Public Property Disabled() As Boolean
    Get
      Return _disabled
    End Get
    Set(ByVal value As Boolean)
      _disabled = value
    End Set
  End Property

  ''' <summary>
  ''' While display is 'False', the calendar control is hidden.
  ''' </summary>
  Public Property Display() As Boolean
    Get
      Return _display
    End Get
    Set(ByVal value As Boolean)
      _display = value
    End Set
  End Property

  ''' <summary>
  ''' While 'False', the date value is reloaded from the posted form on post back.
  ''' </summary>
  Public Property FromViewState() As Boolean
    Get
      Return _fromViewState
    End Get
    Set(ByVal value As Boolean)
      _fromViewState = value
    End Set
  End Property

  ''' <summary>
  ''' This property allows the calendar control to be positioned absolutely.
  ''' </summary>
  Public Property movable() As Boolean
    Get
      Return _movable
    End Get
    Set(ByVal value As Boolean)
      _movable = value
    End Set
  End Property

  ''' <summary>
  ''' This property allows the user to customize the next month image path.
  ''' </summary>
  Public Property NextMonthImgPath() As String
    Get
      Return If(String.IsNullOrEmpty(_nextMonthImgPath), constNextMonthImgPath, _nextMonthImgPath)
    End Get
    Set(ByVal value As String)
      _nextMonthImgPath = value
    End Set
  End Property

  ''' <summary>
  ''' This property allows the user to set the calendar into an onAdjustPos event.
  ''' </summary>
  Public Property onAdjustPos() As String
    Get
      Return _onAdjustPos
    End Get
    Set(ByVal value As String)
      _onAdjustPos = value
    End Set
  End Property

  ''' <summary>
  ''' This property allows the user to set the calendar through an onbeforeclose event.
  ''' </summary>
  Public Property OnBeforeClose() As String
    Get
      Return _onBeforeClose
    End Get
    Set(ByVal value As String)
      ' Also stored in the attribute table, so it is emitted as an onBeforeClose attribute. The
      ' indexer overwrites on a repeated set, whereas a later AddAttribute with the same name
      ' throws.
      _htAttribute("onBeforeClose") = value
      _onBeforeClose = value
    End Set
  End Property

  ''' <summary>
  ''' This property allows the user to send the calendar to onBlur event.
  ''' </summary>
  Public Property OnDateBlur() As String
    Get
      Return _onDateBlur
    End Get
    Set(ByVal value As String)
      _onDateBlur = value
    End Set
  End Property

  ''' <summary>
  ''' This property is used to indicate a change in date
  ''' </summary>
  Public Property OnDateChange() As String
    Get
      Return _onDateChange
    End Get
    Set(ByVal value As String)
      _onDateChange = value
    End Set
  End Property

  ''' <summary>
  ''' This property allows the user to proviode the path to the calendar prev
  ''' month image.
  ''' </summary>
  Public Property PrevMonthImgPath() As String
    Get
      Return If(String.IsNullOrEmpty(_prevMonthImgPath), constPrevMonthImgPath, _prevMonthImgPath)
    End Get
    Set(ByVal value As String)
      _prevMonthImgPath = value
    End Set
  End Property

  ''' <summary>
  ''' This property allows the user to provide the path to the calendar today
  ''' image.
  ''' </summary>
  Public Property TodayImgPath() As String
    Get
      Return If(String.IsNullOrEmpty(_todayImgPath), constTodayImgPath, _todayImgPath)
    End Get
    Set(ByVal value As String)
      _todayImgPath = value
    End Set
  End Property

#End Region

#Region "UDF Field Flag Property"

  ''' <summary>
  ''' When true, BuildHTML adds a three-pixel negative left margin to the outer style.
  ''' </summary>
  Public Property IsUdfField() As Boolean
    Get
      Return _isUDFField
    End Get
    Set(ByVal value As Boolean)
      _isUDFField = value
    End Set
  End Property

#End Region

#Region "Public Methods"
  ''' <summary>
  ''' Produces the output without the page lifecycle: markup at index 0 and the script block at
  ''' index 1, or an empty array for Nothing.
  ''' </summary>
  Public Shared Function RenderToString(ByVal paramCalendar As Calendar, Optional paramForMasterpage As Boolean = False) As String()

    Dim oSW As New StringWriter
    Dim sRetValArray As String()


    If paramCalendar Is Nothing Then
      sRetValArray = New String() {}
    Else
      ' Called directly so that the request, resources and localized strings are ready for the
      ' builders. Neither method reads its argument, so Nothing is accepted.
      paramCalendar.OnInit(Nothing)
      paramCalendar.OnLoad(Nothing)
      ' LoadJavaScript needs Page.ClientScript. When a page exists, the block is registered there
      ' as well as returned.
      If Not paramCalendar.Page Is Nothing Then
        paramCalendar.LoadJavaScript()
      End If
      ' Passing true for paramForMasterpage leaves the external script includes out of the
      ' returned block, keeping the style links and inline variables.
      sRetValArray = New String() {paramCalendar.BuildHTML, paramCalendar.BuildJavaScript(paramForMasterpage).ToString}
    End If

    Return sRetValArray

  End Function

  ''' <summary>
  ''' This method is used to add extra HTML attributes when needed.
  ''' </summary>
  ''' <param name="sAttributeName">String value that decides HTML attributes type.</param>
  ''' <param name="sAttributeValue">String value that decides HTML attributes value.</param>
  Public Sub AddAttribute(ByVal sAttributeName As String, ByVal sAttributeValue As String)

    ' Hashtable.Add throws ArgumentException for a name already present, including one set through
    ' OnBeforeClose. Attributes come out in hashtable order, not call order.
    _htAttribute.Add(sAttributeName, sAttributeValue)

  End Sub

#End Region

#Region "Page Event Control Section"

  Protected Overrides Sub OnInit(ByVal e As EventArgs)

    ' Read from the current context rather than Page so that this works when RenderToString calls
    ' it without a page.
    _oReq = System.Web.HttpContext.Current.Request
    ' With view state off, the date survives postbacks only through the posted hidden field
    ' handled in TrackViewState.
    EnableViewState = False

  End Sub

  Protected Overrides Sub OnLoad(ByVal e As EventArgs)
    Dim oGlobal As New CommonServices.Globalization

    ' Both templates, "Calendar-Template" and "Calendar-Content-Template", are read from this
    ' resource set in the control's assembly.
    _oRes = New ResourceManager("Albezo.Controls.Calendar_Template", GetType(Calendar).Assembly)
    With oGlobal
      ' The locale is chosen from the browser's Accept-Language header, and the ids read next come
      ' from that choice.
      .CP_SetLocale(_oReq.ServerVariables("HTTP_ACCEPT_LANGUAGE"))
      m_sLangId = .LangId
      m_sCodeId = .CodeId
      m_sColorId = .ColorId
      m_sTypeSize = .TypeSize
      m_sLCID = .usrLCID
      ' A single lookup fetches all six strings the control uses.
      m_hColStrings = .GetStrings(m_sLangId, _
                                  m_sCodeId, _
                                  System.Web.HttpContext.Current.Session, _
                                  New String() {"40780", "95381", "43113", "43114", "43115", "91489"})
      _sTodayImgTitle = CStr(m_hColStrings("40780"))
      _strClearTextbox = CStr(m_hColStrings("95381"))
      _strDay = CStr(m_hColStrings("43113"))
      _strMonth = CStr(m_hColStrings("43114"))
      _strYear = CStr(m_hColStrings("43115"))

      ' For example, a pattern of M/d/yyyy becomes m/d/yyyy here.
      _strDateMask = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower
      _strTmpMask = _strDateMask

      ' Widens a lone day letter: m/d/yyyy becomes m/dd/yyyy, while dd.mm.yyyy, with two d
      ' letters, is left unchanged.
      If Regex.Matches(_strTmpMask, "d", RegexOptions.IgnoreCase).Count = 1 Then
        _strTmpMask = Regex.Replace(_strTmpMask, "d", "dd", RegexOptions.IgnoreCase)
      End If

      ' Widens a lone month letter the same way, producing MM, so the example becomes MM/dd/yyyy.
      If Regex.Matches(_strTmpMask, "m", RegexOptions.IgnoreCase).Count = 1 Then
        _strTmpMask = Regex.Replace(_strTmpMask, "m", "MM", RegexOptions.IgnoreCase)
      End If

      ' Each y, m and d letter in the lower-cased widened mask is replaced by the localized year,
      ' month and day words. The result fills the argument of string 93464, which is later emitted
      ' as sMsgInvMsg.
      _strInvDateMsg = .GetDString(m_sLangId, _
                                   m_sCodeId, _
                                   System.Web.HttpContext.Current.Session, _
                                   "93464", _
                                   New String() {_strTmpMask.ToLower.Replace("y", _strYear).Replace("m", _strMonth).Replace("d", _strDay).ToLower})
      ' Emitted as sMsgOutOfRange by BuildJavaScript.
      _strOutOfRangeMsg = CStr(m_hColStrings("91489"))
    End With

  End Sub

  Protected Overrides Sub OnPreRender(ByVal e As EventArgs)

    ' Any exception is rethrown as a plain Exception with the same message and the original as
    ' InnerException, so the caller sees a different type.
    Try
      LoadJavaScript()
    Catch ex As Exception
      Throw New Exception(ex.Message, ex)
    End Try

  End Sub

  Protected Overrides Sub Render(ByVal output As HtmlTextWriter)

    Try
      ' Writes only the markup, because the script block was registered in OnPreRender.
      output.Write(BuildHTML)
    Catch ex As Exception
      Throw New Exception(ex.Message, ex)
    End Try

  End Sub

  Protected Overrides Sub TrackViewState()

    ' Relies on Parent being set. When FromViewState is true, a DateValue set in code or markup is
    ' kept.
    If Parent.Page.IsPostBack And Not FromViewState Then
      ' This field name matches the one passed to cal_ValidateDate in BuildHTML. A missing field
      ' gives Nothing, which IsDate rejects, so the box renders empty.
      Me.DateValue = System.Web.HttpContext.Current.Request.Form(Me.ID & "HidDate")
    End If

  End Sub

#End Region

#Region "Private Methods"

  ''' <summary>
  ''' This function is used to assemble the entire calendar HTML tags.
  ''' </summary>
  ''' <returns>String Value</returns>
  Private Function BuildHTML() As String

    ' Starts from "Calendar-Template" and replaces bracketed placeholders. A placeholder missing
    ' from the template is simply skipped by StringBuilder.Replace.
    Dim Builder As New StringBuilder(1200)
    Dim sDateValue As String = String.Empty
    Dim sOnChange As String = String.Empty
    Dim sOnBlur As String = String.Empty
    Dim sDisabled As String = String.Empty
    Dim sMainStyle As String = String.Empty
    Dim sDisplay As String = String.Empty
    Dim sMovable As String = String.Empty
    Dim sAttributeList As New StringBuilder
    Dim sKey As String = String.Empty
    Dim oConvertDateTime As DateTime
    Dim oMatchCollection As MatchCollection

    'Start: ----------- READ HTML TEMPLATE -----------
    Builder.Append(_oRes.GetString("Calendar-Template").Trim)
    'End: ----------- READ HTML TEMPLATE -----------

    If IsDate(DateValue) Then
      ' A parseable value is reformatted to the current culture's short date, and unparseable text
      ' leaves the box empty.
      oConvertDateTime = CDate(DateValue)
      sDateValue = oConvertDateTime.ToShortDateString
    End If

    ' The backing fields default to empty strings, so these attributes are emitted with empty
    ' values unless the property is set to Nothing. Values pass through ConvToHTML before going
    ' inside single quotes.
    If Not OnDateChange Is Nothing Then
      sOnChange = String.Format("cal_onchg='{0}'", Utility.ConvToHTML(OnDateChange, True, False))
    End If

    If Not OnDateBlur Is Nothing Then
      sOnBlur = String.Format("cal_onblur='{0}'", Utility.ConvToHTML(OnDateBlur, True, False))
    End If

    ' Hides only the icon. The text box is disabled through [DATE_DISABLED].
    If Disabled Then
      sDisabled = ";display:none"
    End If

    If Not Display Then
      sDisplay = "display:none;"
    End If

    If movable Then
      sMovable = "position: absolute;"
    End If

    ' For example, IsUdfField true, Display false and movable true give
    ' style='white-space:nowrap;margin-left:-3px;display:none;position: absolute;'.
    sMainStyle = String.Format("style='white-space:nowrap;{0}{1}{2}'", _
                               IIf(IsUdfField, "margin-left:-3px;", String.Empty), _
                               sDisplay, _
                               sMovable)


    For Each sKey In _htAttribute.Keys
      sAttributeList.AppendFormat(" {0}=""{1}""", sKey, _htAttribute(sKey).ToString)
    Next

    Builder.Replace("[DIV_ID]", Me.ID)
    ' The root path is resolved relative to the current request, whereas the pop-up images in
    ' GetCalContentTemplate are inserted as given.
    Builder.Replace("[CALENDAR_IMG]", Utility.GetRelativePathByRootPath(_oReq, Me.CalendarImgPath))
    Builder.Replace("[CALENDAR_IMG_STYLE]", sDisabled)
    Builder.Replace("[CLEAR_TEXTBOX]", CStr(IIf(Disabled, String.Empty, _strClearTextbox)))
    Builder.Replace("[DATE_DISABLED]", CStr(IIf(Disabled, "disabled ", String.Empty)))
    Builder.Replace("[DATE_VALUE]", sDateValue)
    Builder.Replace("[DATE_STYLE]", String.Format("style='text-align:right;width:{0};'", DateWidth))
    ' CStr of an enum yields its number, for example "2" for Right.
    Builder.Replace("[CALENDAR_AGLIN]", CStr(CalendarAlign))
    ' Boolean.GetHashCode is 1 for True and 0 for False, so the client receives a numeric flag.
    Builder.Replace("[CAL_DISABLED]", Disabled.GetHashCode.ToString)
    Builder.Replace("[MAIN_STYLE]", sMainStyle)
    Builder.Replace("[DATE_ONFOCUS]", "onfocus='cal_Focus(event)'")
    Builder.Replace("[DATE_ONKEYDOWN]", "onkeydown='return cal_KeyDown(event)'")
    Builder.Replace("[DATE_ONKEYPRESS]", "onkeypress='return cal_KeyPress(event)'")
    ' Links the text box to the hidden field named ID plus "HidDate", which TrackViewState reads
    ' back on postback.
    Builder.Replace("[DATE_ONBLUR]", String.Format("onblur='cal_ValidateDate(event, ""{0}HidDate"");'", Me.ID))
    Builder.Replace("[ATTRIBUTELIST]", String.Format("{0} {1} {2} onAdjPos='{3}' ", sAttributeList.ToString, sOnBlur, sOnChange, onAdjustPos))

    ' \W matches any non-word character, so the matches are the separators of the widened mask.
    Dim OMC As New Regex("\W")
    oMatchCollection = OMC.Matches(_strTmpMask)

    ' For example, MM/dd/yyyy gives cal_sep='/', cal_idx1='2' and cal_idx2='5', while cal_mask
    ' carries the unwidened pattern. The mask needs at least two separators for match 1 to exist.
    Builder.Replace("[MASK]", String.Format("cal_sep='{0}' cal_idx1='{1}' cal_idx2='{2}' cal_mask='{3}' cal_validmask='1' cal_d='{4}' cal_m='{5}' cal_y='{6}' ", _
                                            oMatchCollection(0).Value, _
                                            oMatchCollection(0).Index.ToString, _
                                            oMatchCollection(1).Index.ToString, _
                                            _strDateMask, _
                                            _strDay, _
                                            _strMonth, _
                                            _strYear))

    Return Builder.ToString

  End Function

  ''' <summary>
  ''' This function is used to assemble the entire calendar Java Script.
  ''' </summary>
  ''' <returns>String Value</returns>
  Private Function BuildJavaScript(paramForMasterpage As Boolean) As String
    ' The block is registered under one key per page, so it holds only page-wide content: style
    ' links, optional script includes and global JavaScript variables.
    Dim oString As New StringBuilder(20000)

    With oString
      ' A color id of blue, for instance, yields /CSS/blue_calendarControl.css.
      .AppendFormat("<link href=""/CSS/type_{0}.css"" type=""text/css"" rel=""stylesheet"" />{1}", m_sTypeSize, vbCrLf)
      .AppendFormat("<link href=""/CSS/{0}{1}"" type=""text/css"" rel=""stylesheet"" />{2}", m_sColorId, constCssFile, vbCrLf)

      If Not paramForMasterpage Then
        .AppendFormat("<script type=""text/javascript"" src=""{0}""></script>{1}", constValidationJsPath, vbCrLf)
        .AppendFormat("<script type=""text/javascript"" src=""{0}""></script>{1}", constXMLW3CJsPath, vbCrLf)
        .AppendFormat("<script type=""text/javascript"" src=""{0}""></script>{1}", constXMLW3CErrorJsPath, vbCrLf)
        .AppendFormat("<script type=""text/javascript"" src=""{0}""></script>{1}", constCalendarJsPath, vbCrLf)
        .AppendFormat("<script type=""text/javascript"" src=""{0}""></script>{1}", constCalendarTypeDateJsPath, vbCrLf)
      End If

      ' The CDATA markers sit inside JavaScript comments so the block parses as both HTML script
      ' and XHTML.
      .AppendFormat("<script type=""text/javascript"" id=""calendarJS"">{0}", vbCrLf)
      .AppendLine("//<![CDATA[")
      ' This is the same range used for the year options in GetCalContentTemplate, so these
      ' variables match the drop-down.
      .AppendFormat("var iStartYear={0};{1}", constStartYear, vbCrLf)
      .AppendFormat("var iEndYear={0};{1}", constEndYear, vbCrLf)
      ' GetCalContentTemplate flattens the template and escapes its quotes so that it fits inside
      ' this double-quoted literal.
      .AppendFormat("var sCalContent=""{0}"";{1}", GetCalContentTemplate(), vbCrLf)
      .AppendFormat("var sMsg1=""{0}"";{1}", _strClearTextbox, vbCrLf)
      .AppendFormat("var sMsgInvMsg=""{0}"";{1}", _strInvDateMsg, vbCrLf)
      .AppendFormat("var sMsgOutOfRange=""{0}"";{1}", _strOutOfRangeMsg, vbCrLf)
      .AppendLine("//]]>")
      .AppendLine("</script>")

    End With

    Return oString.ToString

  End Function

  ''' <summary>
  ''' This function is used to retrieve Calendar Content Template.
  ''' </summary>
  ''' <returns>String Value</returns>
  Private Function GetCalContentTemplate() As String

    ' Fills the pop-up content template with weekday headers, month and year options and image
    ' paths, and returns one line with escaped double quotes.
    Dim Builder As New StringBuilder(18000)
    Dim sDayBuilder As New StringBuilder(300)
    Dim nIndex As Int16 = 0
    Dim sMonthBuilder As New StringBuilder(400)
    Dim sYearBuilder As New StringBuilder(6150)
    ' DayOfWeek as a number: Sunday is 0 and Monday is 1.
    Dim nFirstDayOfWeek As Integer = CInt(CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek)

    ' The two loops rotate the weekday names so the header starts on the culture's first day. With
    ' Monday (1) first, indices 1 to 6 are written, then 0, which puts Sunday last. The day
    ' attribute keeps the original index.
    For nIndex = nFirstDayOfWeek To CultureInfo.CurrentCulture.DateTimeFormat.ShortestDayNames.Length - 1
      sDayBuilder.AppendFormat("<th class='CalendarDayTh' day='{1}'>{0}</th>", CultureInfo.CurrentCulture.DateTimeFormat.ShortestDayNames(nIndex), nIndex)
    Next

    For nIndex = 0 To nFirstDayOfWeek - 1
      sDayBuilder.AppendFormat("<th class='CalendarDayTh' day='{1}'>{0}</th>", CultureInfo.CurrentCulture.DateTimeFormat.ShortestDayNames(nIndex), nIndex)
    Next

    ' AbbreviatedMonthNames has 13 entries, the last empty for 12-month calendars, so stopping at
    ' Length - 2 writes 12 options valued 1 to 12.
    For nIndex = 0 To CultureInfo.CurrentCulture.DateTimeFormat.AbbreviatedMonthNames.Length - 2
      sMonthBuilder.AppendFormat("<option value='{0}'>{1}</option>", (nIndex + 1).ToString, CultureInfo.CurrentCulture.DateTimeFormat.AbbreviatedMonthNames(nIndex))
    Next

    ' 1900 to 2090 inclusive gives 191 year options.
    For nIndex = constStartYear To constEndYear
      sYearBuilder.AppendFormat("<option value='{0}'>{0}</option>", nIndex.ToString)
    Next

    'Start: ----------- READ HTML TEMPLATE -----------
    Builder.Append(_oRes.GetString("Calendar-Content-Template").Trim())
    'End: ----------- READ HTML TEMPLATE -----------

    Builder.Replace(vbLf, "")
    ' Removing CR and LF and escaping double quotes makes the template a valid JavaScript string
    ' body. The option and header markup inserted afterwards uses single quotes, so it needs no
    ' escaping.
    Builder.Replace(vbCr, "")
    Builder.Replace(Chr(34), "\" & Chr(34))
    Builder.Replace("[BLANK_PAGE]", constBlankPagePath)
    Builder.Replace("[MONTH_OPTIONS]", sMonthBuilder.ToString)
    sMonthBuilder = Nothing
    Builder.Replace("[YEAR_OPTIONS]", sYearBuilder.ToString)
    sYearBuilder = Nothing
    ' Image paths are inserted as given, unlike the icon path in BuildHTML.
    Builder.Replace("[TODAY_IMG]", TodayImgPath)
    Builder.Replace("[TODAY_TITLE]", _sTodayImgTitle)
    Builder.Replace("[CALENDAR_HEADER]", sDayBuilder.ToString)
    sDayBuilder = Nothing
    Builder.Replace("[PREVMONTH_IMG]", PrevMonthImgPath)
    Builder.Replace("[CLOSE_IMG]", CloseImgPath)
    Builder.Replace("[NEXTMONTH_IMG]", NextMonthImgPath)


    Return Builder.ToString

  End Function

  ''' <summary>
  ''' This function is used to register all the JS Code in function BuildJavaScript.
  ''' </summary>
  Private Sub LoadJavaScript()

    ' Because of the shared key, only the first calendar on a page registers the block. Later
    ' instances reuse it, so instance settings such as image paths come from that first control.
    If Not Page.ClientScript.IsClientScriptBlockRegistered(Page.GetType, "Calendar-Script") Then
      Page.ClientScript.RegisterClientScriptBlock(Page.GetType, "Calendar-Script", BuildJavaScript(False))
    End If

  End Sub

#End Region

End Class

''' <summary>
''' Dropdown list that renders the text of each option as its title.
''' </summary>
Public Class CPCustomerDropDownList
  Inherits DropDownList

  ''' <summary>
  ''' Replaces base rendering so that each option gets a title equal to its text. The value and
  ''' title are HTML-encoded by WriteAttribute.
  ''' </summary>
  Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)

    For nIndex As Integer = 0 To Me.Items.Count - 1
      Dim curLI As ListItem = Me.Items(nIndex)
      writer.WriteBeginTag("option")
      ' Every selected item is marked, so a list with several selected items keeps all of them.
      If curLI.Selected Then
        writer.WriteAttribute("selected", "selected", False)
      End If
      writer.WriteAttribute("value", curLI.Value, True)
      writer.WriteAttribute("title", curLI.Text, True)
      Dim eKey As IEnumerator = Me.Items(nIndex).Attributes.Keys.GetEnumerator
      While (eKey.MoveNext)
        writer.WriteAttribute(eKey.Current.ToString, Me.Items(nIndex).Attributes(eKey.Current.ToString))
      End While

      writer.Write(">")
      ' The body text is encoded through ConvToHTML rather than by the writer.
      writer.Write(Utility.ConvToHTML(curLI.Text, True, False))
      writer.WriteEndTag("option")
      writer.WriteLine()
    Next

  End Sub

End Class
