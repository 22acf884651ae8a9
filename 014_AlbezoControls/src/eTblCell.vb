' Defines a table cell that adds edit settings and client handler names to the base cell, and can
' carry a list of options for a dropdown. The properties and constructors only store these
' settings. Render emits them as short attributes, and each one appears only when it differs from
' its default. Options added with AddOption are kept as private mpOption objects.
' SetTextAndValueForMPDD, called from Render, turns them into the cell's text, its value and a
' JSON attribute.
Imports System.Collections.Generic   'TQL 5165

Public Class eTblCell
    Inherits Albezo.Controls.TblCell
    Private m_intAllowEdit As eTbl.EditType = eTbl.EditType.None
    Private m_intEditControlType As eTbl.ColumnControlType = eTbl.ColumnControlType.NotSpecified
    Private m_strEditControlId As String = String.Empty
    Private m_strOnCellClick As String = String.Empty
    Private m_strOnCellBlur As String = String.Empty
    Private m_strOnCellHide As String = String.Empty
    ''' <summary>
    ''' VB Collection of mpOption objects, 1-based when indexed and filled only by AddOption.
    ''' </summary>
    Private m_colOptions As New Collection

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
            Return m_intEditControlType
        End Get
        Set(ByVal Value As eTbl.ColumnControlType)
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
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        ' S is written with an empty value on every render, regardless of the other settings.
        Me.Attributes.Item("S") = String.Empty  'Place holder

        ' CStr on an enum gives its numeric value, so AE and ET hold numbers rather than member
        ' names.
        If Me.AllowEdit <> eTbl.EditType.None Then
            Me.Attributes.Item("AE") = CStr(Me.AllowEdit)
        End If

        If Me.EditControlType <> eTbl.ColumnControlType.NotSpecified Then
            Me.Attributes.Item("ET") = CStr(Me.EditControlType)
        End If

        ' Empty strings are the defaults, so EI, CC, CB and CHD appear only when a value was
        ' assigned.
        If String.Compare(Me.EditControlId, String.Empty) <> 0 Then
            Me.Attributes.Item("EI") = Me.EditControlId
        End If

        If String.Compare(Me.OnCellClick, String.Empty) <> 0 Then
            Me.Attributes.Item("CC") = Me.OnCellClick
        End If

        If String.Compare(Me.OnCellBlur, String.Empty) <> 0 Then
            Me.Attributes.Item("CB") = Me.OnCellBlur
        End If

        If String.Compare(Me.OnCellHide, String.Empty) <> 0 Then
            Me.Attributes.Item("CHD") = Me.OnCellHide
        End If

        ' Runs before the base rendering so that the text, value and JSON attribute it sets are
        ' part of the output. When options exist, it replaces any Text or CellValue set earlier.
        SetTextAndValueForMPDD()


        MyBase.Render(writer)
    End Sub

    Public Sub SetTextAndValueForMPDD()
        ' With no options nothing changes, so plain cells keep their own text and value.
        If m_colOptions.Count > 0 Then
            Dim sbText As New Text.StringBuilder(m_colOptions.Count * 50)
            Dim sbValue As New Text.StringBuilder(m_colOptions.Count * 50)

            Dim bFirst As Boolean = True
            For Each objMp As mpOption In m_colOptions
                ' textColIdx is zero-based while the Collection is 1-based, hence the + 1. For two
                ' options whose display columns are "Red" and "Blue", Text becomes "Red;Blue" and
                ' CellValue becomes the two ids joined as "id1|id2".
                sbText.Append(IIf(bFirst, "", ";") + objMp.cols.Item(objMp.textColIdx + 1).text.ToString())
                sbValue.Append(IIf(bFirst, "", "|") + objMp.id.ToString())

                bFirst = False
            Next objMp

            Me.Text = sbText.ToString
            Me.CellValue = sbValue.ToString
            Dim oSerializer As New System.Web.Script.Serialization.JavaScriptSerializer()
            ' The whole option list, including each option's id, sel, attrs and cols, is
            ' serialized into the JSON attribute for the client.
            Me.Attributes.Item("JSON") = oSerializer.Serialize(m_colOptions)
        End If
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The String and Object overloads differ only in whether the argument becomes Text or
    ''' CellValue; a String argument binds to the String version.
    ''' </summary>
    Public Sub New(ByVal strText As String)
        MyBase.New()
        Me.Text = strText
    End Sub

    Public Sub New(ByVal oValue As Object)
        MyBase.New()
        Me.CellValue = oValue
    End Sub

    Public Sub New(ByVal strText As String, ByVal intColSpan As Integer)
        MyBase.New()
        Me.Text = strText
        Me.ColumnSpan = intColSpan
    End Sub

    Public Sub New(ByVal oValue As Object, ByVal intColSpan As Integer)
        MyBase.New()
        Me.CellValue = oValue
        Me.ColumnSpan = intColSpan
    End Sub

    Public Sub New(ByVal strText As String, ByVal intColSpan As Integer, ByVal intAllowEdit As eTbl.EditType)
        MyBase.New()
        Me.Text = strText
        Me.ColumnSpan = intColSpan
        Me.AllowEdit = intAllowEdit
    End Sub

    Public Sub New(ByVal oValue As Object, ByVal intColSpan As Integer, ByVal intAllowEdit As eTbl.EditType)
        MyBase.New()
        Me.CellValue = oValue
        Me.ColumnSpan = intColSpan
        Me.AllowEdit = intAllowEdit
    End Sub

    Public Sub New(ByVal strText As String, ByVal intColSpan As Integer, ByVal intAllowEdit As eTbl.EditType, ByVal intEditControlType As eTbl.ColumnControlType)
        MyBase.New()
        Me.Text = strText
        Me.ColumnSpan = intColSpan
        Me.AllowEdit = intAllowEdit
        Me.EditControlType = intEditControlType
    End Sub

    Public Sub New(ByVal oValue As Object, ByVal intColSpan As Integer, ByVal intAllowEdit As eTbl.EditType, ByVal intEditControlType As eTbl.ColumnControlType)
        MyBase.New()
        Me.CellValue = oValue
        Me.ColumnSpan = intColSpan
        Me.AllowEdit = intAllowEdit
        Me.EditControlType = intEditControlType
    End Sub

    Public Sub New(ByVal strText As String, ByVal oValue As Object)
        MyBase.New()
        Me.Text = strText
        Me.CellValue = oValue
    End Sub

    Public Sub New(ByVal strText As String, ByVal oValue As Object, ByVal intAllowEdit As eTbl.EditType)
        MyBase.New()
        Me.Text = strText
        Me.CellValue = oValue
        Me.AllowEdit = intAllowEdit
    End Sub

    Public Sub New(ByVal strText As String, ByVal oValue As Object, ByVal intColSpan As Integer)
        MyBase.New()
        Me.Text = strText
        Me.CellValue = oValue
        Me.ColumnSpan = intColSpan
    End Sub

    Public Sub New(ByVal strText As String, ByVal oValue As Object, ByVal intColSpan As Integer, ByVal intAllowEdit As eTbl.EditType)
        MyBase.New()
        Me.Text = strText
        Me.CellValue = oValue
        Me.ColumnSpan = intColSpan
        Me.AllowEdit = intAllowEdit
    End Sub


    Public Sub New(ByVal strText As String, ByVal oValue As Object, ByVal intColSpan As Integer, ByVal intAllowEdit As eTbl.EditType, ByVal intEditControlType As eTbl.ColumnControlType)
        MyBase.New()
        Me.Text = strText
        Me.CellValue = oValue
        Me.ColumnSpan = intColSpan
        Me.AllowEdit = intAllowEdit
        Me.EditControlType = intEditControlType
    End Sub

    ''' <summary>
    ''' Each entry of value becomes a col with id col0, col1 and so on in order, and each dictionary
    ''' entry becomes an attr. textColIdx picks which zero-based entry of value is displayed.
    ''' Options are only appended, so calling again with the same id adds a second entry.
    ''' </summary>
    Public Sub AddOption(ByVal id As Guid, ByVal textColIdx As Int16, ByVal value As String(), ByVal attributes As Dictionary(Of String, String))
        Dim mp As New mpOption(id, textColIdx)
        For i As Int16 = 0 To value.Length - 1
            mp.cols.Add(New col("col" & i.ToString, value(i)))
        Next
        For Each el As KeyValuePair(Of String, String) In attributes
            mp.attrs.Add(New attr(el.Key, el.Value))
        Next
        m_colOptions.Add(mp)
    End Sub


    ''' <summary>
    ''' One option as built by AddOption; sel starts as "1", and attrs and cols hold attr and col
    ''' objects.
    ''' </summary>
    Private Class mpOption
        Public id As Guid
        Public textColIdx As Int16 = 0 'this is the idx of the col in col[] that should be used as the display for the dropdown item
        Public sel As String = "1"

        Public attrs As New Collection
        Public cols As New Collection

        Public Sub New(ByVal sId As Guid, ByVal iTextColIdx As Int16)
            id = sId
            textColIdx = iTextColIdx
        End Sub

    End Class

    ''' <summary>
    ''' Name/value pair for one extra option attribute.
    ''' </summary>
    Private Class attr
        Public id As String
        Public value As String

        Public Sub New(ByVal sId As String, ByVal sValue As String)
            id = sId
            value = sValue
        End Sub
    End Class

    ''' <summary>
    ''' One column value of an option, identified by its generated col id.
    ''' </summary>
    Private Class col
        Public id As String
        Public text As String

        Public Sub New(ByVal sId As String, ByVal sText As String)
            id = sId
            text = sText
        End Sub
    End Class

End Class
