' Describes one column of an editable table. It keeps the column's edit settings, client-side
' handler names and validation limits, and at render time copies each one that is set into a short
' HTML attribute before the base class writes the column. The data type drives the defaults: a
' column with no explicit edit control reports a textbox, checkbox or calendar based on its data
' type, and boolean columns are switched to checkbox display and are the only ones that expose the
' check-all flag. Choosing the multi-purpose drop-down edit type creates the drop-down object that
' the read-only property then hands out. The constructors come in two families, keyed either by
' header text or by a cell value position.
Imports System.Web.UI.WebControls
Imports Albezo.CommonServices.MemCache
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.Extensions

Public Class eTblColumn
    Inherits TblColumn

    'for editting..
    Dim m_intAllowEdit As eTbl.EditType = eTbl.EditType.None
    ''' <summary>
    ''' NotSpecified means the getter of EditControlType derives the control from DataType instead
    ''' of returning this field.
    ''' </summary>
    Dim m_intEditControlType As eTbl.ColumnControlType = eTbl.ColumnControlType.NotSpecified
    Dim m_strEditControlId As String = String.Empty
    Dim m_strOnShowControl As String = String.Empty
    Dim m_strOnCellClick As String = String.Empty
    Dim m_strOnCellBlur As String = String.Empty
    Dim m_strOnCellHide As String = String.Empty

    Dim m_bolAllowCheckAll As Boolean = False
    Dim m_strOnBeforeCheckChkbox As String = String.Empty
    Dim m_strOnBeforeUncheckChkbox As String = String.Empty

    ''' <summary>
    ''' An empty string means no pattern, and Render then emits no RG attribute.
    ''' </summary>
    Dim m_strRegex As String = String.Empty
    ''' <summary>
    ''' Zero means no length limit; only positive values are rendered as the ML attribute.
    ''' </summary>
    Dim m_intMaxLength As Int16 = 0

    ''' <summary>
    ''' Stays Nothing until EditControlType is set to MultiPurposeDropDown.
    ''' </summary>
    Dim m_objMPDD As MultiPurposeDropDownList
    '_____________________________________________PROPERTIES_______________________________________

    Public Property AllowEdit() As eTbl.EditType
        Get
            Return m_intAllowEdit
        End Get
        Set(ByVal Value As eTbl.EditType)
            m_intAllowEdit = Value
        End Set
    End Property
    Public Property EditControlType() As eTbl.ColumnControlType
        Get
            ' The derivation happens on every read and is never stored, so a later change to
            ' DataType still changes the reported control. For example, a colDate column reports
            ' Calendar, and a colInteger column reports Textbox.
            If m_intEditControlType = eTbl.ColumnControlType.NotSpecified Then

                Select Case DataType
                    Case Tbl.ColumnDataType.colString, Tbl.ColumnDataType.colInteger, Tbl.ColumnDataType.colNumber
                        Return eTbl.ColumnControlType.Textbox
                    Case Tbl.ColumnDataType.colBoolean
                        Return eTbl.ColumnControlType.CheckBox
                    Case Tbl.ColumnDataType.colDate
                        Return eTbl.ColumnControlType.Calendar
                End Select
            Else
                Return m_intEditControlType
            End If


        End Get
        Set(ByVal Value As eTbl.ColumnControlType)
            ' Each assignment of MultiPurposeDropDown replaces any earlier drop-down object with a
            ' new empty one. Assigning any other type leaves the existing object in place.
            Select Case Value
                Case eTbl.ColumnControlType.MultiPurposeDropDown
                    m_objMPDD = New MultiPurposeDropDownList
            End Select

            m_intEditControlType = Value
        End Set
    End Property
    Public Property EditControlId() As String
        Get
            Return m_strEditControlId
        End Get
        Set(ByVal Value As String)
            m_strEditControlId = Value
        End Set
    End Property
    Public Property OnShowControl() As String
        Get
            Return m_strOnShowControl
        End Get
        Set(ByVal Value As String)
            m_strOnShowControl = Value
        End Set
    End Property


    Public Property OnCellClick() As String
        Get
            Return m_strOnCellClick
        End Get

        Set(ByVal Value As String)
            m_strOnCellClick = Value
        End Set
    End Property

    Public Property OnCellBlur() As String
        Get
            Return m_strOnCellBlur
        End Get

        Set(ByVal Value As String)
            m_strOnCellBlur = Value
        End Set
    End Property

    Public Property OnCellHide() As String
        Get
            Return m_strOnCellHide
        End Get

        Set(ByVal Value As String)
            m_strOnCellHide = Value
        End Set
    End Property

    ''' <summary>
    '''    If the column has an allow edit option a check all option will
    '''    be available for that column to allow the entire column to be 
    '''    checked or unchecked.
    ''' </summary>
    ''' <Remarks>
    '''    This attribute is only relevant to boolean columns
    ''' </Remarks>
    ''' <value>Boolean.</value>

    Public Property AllowCheckAll() As Boolean
        Get
            ' The stored flag is kept whatever the data type is, but it only shows through while
            ' the column is boolean. Changing DataType back to boolean makes the earlier value
            ' visible again.
            If DataType = Tbl.ColumnDataType.colBoolean Then
                Return m_bolAllowCheckAll
            Else
                Return False
            End If

        End Get

        Set(ByVal Value As Boolean)
            m_bolAllowCheckAll = Value
        End Set
    End Property


    'user controlled attributes..
    ''' <summary>
    '''    This defines the onbeforecheck column attribute to specify column level handler
    '''    for action that checks a checkbox
    ''' </summary>
    Public Property OnBeforeCheckChkbox() As String
        Get
            Return m_strOnBeforeCheckChkbox
        End Get

        Set(ByVal Value As String)
            m_strOnBeforeCheckChkbox = Value
        End Set
    End Property

    ''' <summary>
    '''    This defines the onbeforeuncheck column attribute to specify column level handler
    '''    for action to check off a checkbox
    ''' </summary>
    Public Property OnBeforeUncheckChkbox() As String
        Get
            Return m_strOnBeforeUncheckChkbox
        End Get

        Set(ByVal Value As String)
            m_strOnBeforeUncheckChkbox = Value
        End Set
    End Property

    Public Property InstantChange() As Boolean
        Get
            Return m_bolInstantChange
        End Get

        Set(ByVal Value As Boolean)
            m_bolInstantChange = Value
        End Set
    End Property



    '****** Validation Attributes ***************

    Public Property Regex() As String
        Get
            Return m_strRegex
        End Get

        Set(ByVal Value As String)
            m_strRegex = Value
        End Set
    End Property


    ''' <summary>
    ''' Int16 limits the value to 32767.
    ''' </summary>
    Public Property MaxLength() As Int16
        Get
            Return m_intMaxLength
        End Get

        Set(ByVal Value As Int16)
            m_intMaxLength = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing unless the edit control type was set to MultiPurposeDropDown, so callers
    ''' must set that type before using this object.
    ''' </summary>
    Public ReadOnly Property MultiPurposeDropdownList() As MultiPurposeDropDownList
        Get
            Return m_objMPDD
        End Get
    End Property

    ''' <summary>
    '''    Adds additional attributes based on column property changes and then renders the control
    ''' </summary>
    ''' <remarks>Some column attributes (such as data type) only matter on the initial sort and then are switched to other user controlled attributes.</remarks>
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)

        'When the column is of boolean type, the defaulty displaymode will automatically be set to checkbox, developer can set DisplayMode to None for a pure custom checkbox in cell
        If DataType = Tbl.ColumnDataType.colBoolean Then
            ' This assignment runs at render time, so it overwrites any DisplayMode that was set
            ' earlier on a boolean column.
            DisplayMode = TblCell.DisplayStyle.CheckBox
        End If

        ' The edit type is sent as its underlying integer. EditType.None is left out entirely, so
        ' the client sees a missing AE attribute as not editable.
        If Not AllowEdit = eTbl.EditType.None Then
            Attributes("AE") = CStr(CInt(AllowEdit))
        End If

        ' Reads the property rather than the field, so a derived control type based on DataType is
        ' also rendered.
        If Not EditControlType = eTbl.ColumnControlType.NotSpecified Then
            Attributes("ET") = CStr(CInt(EditControlType))
        End If

        ' Each optional string setting below follows the same rule: an empty value adds no
        ' attribute, and a non-empty value is written under its short key for the client script to
        ' read.
        If String.Compare(EditControlId, String.Empty) <> 0 Then
            Attributes("EI") = EditControlId
        End If

        If String.Compare(OnShowControl, String.Empty) <> 0 Then
            Attributes("BSC") = OnShowControl
        End If

        If String.Compare(OnCellClick, String.Empty) <> 0 Then
            Attributes("CC") = OnCellClick
        End If
        If String.Compare(OnCellBlur, String.Empty) <> 0 Then
            Attributes("CB") = OnCellBlur
        End If
        If String.Compare(OnCellHide, String.Empty) <> 0 Then
            Attributes("CHD") = OnCellHide
        End If

        ' Boolean.GetHashCode gives 1 for True and 0 for False, so the attribute value is "1" or
        ' "0".
        Attributes("ACS") = AllowColSort.GetHashCode.ToString
        If DataType = Tbl.ColumnDataType.colBoolean Then
            ' Only boolean columns get ACA, and they get it whether or not check-all is on, with a
            ' value of "1" or "0".
            Attributes("ACA") = AllowCheckAll.GetHashCode.ToString
        End If

        If String.Compare(OnBeforeCheckChkbox, String.Empty) <> 0 Then
            Attributes("OBCC") = OnBeforeCheckChkbox
        End If
        If String.Compare(OnBeforeUncheckChkbox, String.Empty) <> 0 Then
            Attributes("OBUC") = OnBeforeUncheckChkbox
        End If

        ' Unlike most settings, the summary type is always rendered, even at its default value.
        Attributes("ST") = SummaryType.GetHashCode.ToString
        If String.Compare(OnCalSumTotal, String.Empty) <> 0 Then
            Attributes("ONCST") = OnCalSumTotal
        End If
        If String.Compare(OnPreRenderSumLine, String.Empty) <> 0 Then
            Attributes("ONPRSL") = OnPreRenderSumLine
        End If

        If String.Compare(Regex, String.Empty) <> 0 Then
            Attributes("RG") = Regex
        End If

        ' A MaxLength of 0 or any negative value omits the attribute. For example, 50 renders
        ' ML="50".
        If MaxLength > 0 Then
            Attributes("ML") = MaxLength.ToString()
        End If

        ' All attributes must be in place before this call, because the base render writes them
        ' out.
        MyBase.Render(writer)
    End Sub


    '___________________________________________CONSTRUCTORS___________________________________________

    Sub New()

    End Sub

    ''' <summary>
    ''' This family identifies the column by its header text; the longer overloads add name, data
    ''' type, width, edit type and edit control in that order.
    ''' </summary>
    Sub New(ByVal strText As String)
        Me.Text = strText
    End Sub

    Sub New(ByVal strText As String, ByVal strName As String)
        Me.Text = strText
        Me.Name = strName
    End Sub

    Sub New(ByVal strText As String, ByVal strName As String, ByVal uniWidth As Unit)
        Me.Text = strText
        Me.Name = strName
        Width = uniWidth
    End Sub

    Sub New(ByVal strText As String, ByVal strName As String, ByVal intDataType As Tbl.ColumnDataType)
        Me.Text = strText
        Me.Name = strName
        Me.DataType = intDataType
    End Sub

    Sub New(ByVal strText As String, ByVal strName As String, ByVal intDataType As Tbl.ColumnDataType, ByVal uniWidth As Unit)
        Me.Text = strText
        Me.Name = strName
        Me.DataType = intDataType
        Width = uniWidth
    End Sub

    Sub New(ByVal strText As String, ByVal strName As String, ByVal intDataType As Tbl.ColumnDataType, ByVal uniWidth As Unit, ByVal intAllowEdit As eTbl.EditType)
        Me.Text = strText
        Me.Name = strName
        Me.DataType = intDataType
        Width = uniWidth
        Me.AllowEdit = intAllowEdit
    End Sub

    Sub New(ByVal strText As String, ByVal strName As String, ByVal intDataType As Tbl.ColumnDataType, ByVal uniWidth As Unit, ByVal intAllowEdit As eTbl.EditType, ByVal intEditControlType As eTbl.ColumnControlType)
        Me.Text = strText
        Me.Name = strName
        Me.DataType = intDataType
        Width = uniWidth
        Me.AllowEdit = intAllowEdit
        ' Setting this after DataType is not required for correctness, because the getter only
        ' consults DataType when the control type is NotSpecified.
        Me.EditControlType = intEditControlType
    End Sub

    ''' <summary>
    ''' This family takes a ValuePosition in place of header text and otherwise mirrors the
    ''' text-based overloads.
    ''' </summary>
    Sub New(ByVal intValueFrom As TblCell.ValuePosition)
        Me.ValueFrom = intValueFrom

    End Sub

    Sub New(ByVal intValueFrom As TblCell.ValuePosition, ByVal strName As String)
        Me.ValueFrom = intValueFrom
        Me.Name = strName
    End Sub
    Sub New(ByVal intValueFrom As TblCell.ValuePosition, ByVal strName As String, ByVal uniWidth As Unit)
        Me.ValueFrom = intValueFrom
        Me.Name = strName
        Width = uniWidth
    End Sub
    Sub New(ByVal intValueFrom As TblCell.ValuePosition, ByVal strName As String, ByVal intDataType As Tbl.ColumnDataType)
        Me.ValueFrom = intValueFrom
        Me.Name = strName
        Me.DataType = intDataType
    End Sub

    Sub New(ByVal intValueFrom As TblCell.ValuePosition, ByVal strName As String, ByVal intDataType As Tbl.ColumnDataType, ByVal uniWidth As Unit)
        Me.ValueFrom = intValueFrom
        Me.Name = strName
        Me.DataType = intDataType
        Width = uniWidth
    End Sub

    Sub New(ByVal intValueFrom As TblCell.ValuePosition, ByVal strName As String, ByVal intDataType As Tbl.ColumnDataType, ByVal uniWidth As Unit, ByVal intAllowEdit As eTbl.EditType)
        Me.ValueFrom = intValueFrom
        Me.Name = strName
        Me.DataType = intDataType
        Width = uniWidth
        Me.AllowEdit = intAllowEdit
    End Sub

    Sub New(ByVal intValueFrom As TblCell.ValuePosition, ByVal strName As String, ByVal intDataType As Tbl.ColumnDataType, ByVal uniWidth As Unit, ByVal intAllowEdit As eTbl.EditType, ByVal intEditControlType As eTbl.ColumnControlType)
        Me.ValueFrom = intValueFrom
        Me.Name = strName
        Me.DataType = intDataType
        Width = uniWidth
        Me.AllowEdit = intAllowEdit
        Me.EditControlType = intEditControlType
    End Sub
End Class
