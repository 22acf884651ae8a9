''' <summary>
''' Grid row that adds its edit and delete permissions as attributes for the browser-side grid
''' script.
''' </summary>
Public Class eTblRow
    Inherits TblRow

    Private m_intAllowEdit As eTbl.EditType = eTbl.EditType.None
    Private m_intAllowDelete As eTbl.EditType = eTbl.EditType.None

    '_____________________________________________PROPERTIES_______________________________________
    'these properties may not really be necessary as the individual cell(s) can be queried for these properties
    Public Property AllowEdit() As eTbl.EditType
        Get
            Return m_intAllowEdit
        End Get
        Set(ByVal Value As eTbl.EditType)
            m_intAllowEdit = Value
        End Set
    End Property
    Public Property AllowDelete() As eTbl.EditType
        Get
            Return m_intAllowDelete
        End Get
        Set(ByVal Value As eTbl.EditType)
            m_intAllowDelete = Value
        End Set
    End Property

    '__________________________________RENDER____________________________________________
    ''' <summary>
    '''    Adds additional attributes based on row attribute changes and then renders the control
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        ' Every render overwrites any S value with an empty string before the other attributes
        ' are added.
        Me.Attributes("S") = String.Empty 'html attribute can cause input error when the client script tries to set style (or is it serialization code?)   Oddly saw 'S' in the debugger

        ' Both permissions are written as the enum's integer value and left out when they are
        ' None.
        If Not AllowEdit = eTbl.EditType.None Then
            Attributes("AE") = CStr(CInt(AllowEdit))
        End If

        If Not AllowDelete = eTbl.EditType.None Then
            Attributes("AD") = CStr(CInt(AllowDelete))
        End If

        MyBase.Render(writer)
    End Sub

    ''' <summary>
    ''' The header, body and footer adders all append to Cells in the same way. Cells keep the
    ''' order of the calls, and the same cell is returned so calls can be chained.
    ''' </summary>
    Public Function AddHeaderCell(ByVal oTd As eTblCell) As eTblCell
        Cells.Add(oTd)
        Return oTd
    End Function

    Public Function AddBodyCell(ByVal oTd As eTblCell) As eTblCell
        Cells.Add(oTd)
        Return oTd
    End Function

    Public Function AddFooterCell(ByVal oTd As eTblCell) As eTblCell
        Cells.Add(oTd)
        Return oTd
    End Function


End Class
