Imports System.Web.UI
Imports System.Web.UI.WebControls
Public Class TblRow
    Inherits TableRow
    ''' <summary>
    ''' Parent Record Primer Key Value,  for top level row, this properpty is empty.
    ''' </summary>
    Private m_strPId As String = String.Empty
    ''' <summary>
    ''' Parent Row Id, if this row is a top level row, this property return String.Empty
    ''' </summary>
    Private m_strPPId As String = String.Empty
    ''' <summary>
    ''' Sub Table Level number
    ''' </summary>
    Private m_intStLevNum As Short = 0
    ''' <summary>
    ''' Sub Table Level Type or object usage if use Sbjava
    ''' </summary>
    Private m_strStLevType As String = String.Empty
    ''' <summary>
    ''' Set is this row expandable or not
    ''' </summary>
    Private m_bolStExpandable As Boolean = False
    ''' <summary>
    ''' Set is this row expand or no
    ''' </summary>
    Private m_bolStExpandNode As String = False
    ''' <summary>
    ''' The is indicate that if a cell in this row has a new value
    ''' </summary>
    Private m_bolStUpdateRow As Boolean = False
#Region "Properties"
    Public Property pId() As String
        Get
            Return m_strPId
        End Get
        Set(ByVal Value As String)
            m_strPId = Value
        End Set
    End Property
    Public Property ppId() As String
        Get
            Return m_strPPId
        End Get
        Set(ByVal Value As String)
            m_strPPId = Value
        End Set
    End Property
    Public Property SubtableLevelNum() As Short
        Get
            Return m_intStLevNum
        End Get
        Set(ByVal Value As Short)
            m_intStLevNum = Value
        End Set
    End Property
    Public Property SubtableLevelType() As String
        Get
            Return m_strStLevType
        End Get
        Set(ByVal Value As String)
            m_strStLevType = Value
        End Set
    End Property
    Public Property SubtableExpandable() As Boolean
        Get
            Return m_bolStExpandable
        End Get
        Set(ByVal Value As Boolean)
            m_bolStExpandable = Value
        End Set
    End Property
    Public Property SubtableExpandNode() As Boolean
        Get
            Return m_bolStExpandNode
        End Get
        Set(ByVal Value As Boolean)
            m_bolStExpandNode = Value
        End Set
    End Property
    Public Property SubtableUpdateRow() As Boolean
        Get
            Return m_bolStUpdateRow
        End Get
        Set(ByVal Value As Boolean)
            m_bolStUpdateRow = Value
        End Set
    End Property
#End Region
    Protected Overrides Sub Render(ByVal Output As System.Web.UI.HtmlTextWriter)
        'The PID attribute is needed for the tbl.js (javascript code) to work
        Me.Attributes("PID") = pId
        If SubtableLevelType <> String.Empty Then Me.Attributes.Add("tbl_type", SubtableLevelType)
        If SubtableUpdateRow Then Me.Attributes.Add("tbl_StUpd", SubtableUpdateRow)
        MyBase.Render(Output)
    End Sub

    Public Sub New()
        Me.Height = New Unit(28)
        Me.ID = System.Guid.NewGuid.ToString
        pId = System.Guid.NewGuid.ToString           'By default, a new row has a new id
    End Sub

    'Add a table cell as header to the row
    Public Function AddHeaderCell(ByVal oTd As TblCell) As TblCell
        Me.Cells.Add(oTd)
        Return oTd
    End Function
    'Add a table cell as footer to the row
    Public Function AddFooterCell(ByVal oTd As TblCell) As TblCell
        Me.Cells.Add(oTd)
        Return oTd
    End Function
    'Add a table cell to the body row
    Public Function AddBodyCell(ByVal oTd As TblCell) As TblCell
        Me.Cells.Add(oTd)
        Return oTd
    End Function
    'Add a link to the cell
    Public Function AddLinkToCell(ByVal oTd As TblCell, ByVal sText As String, ByVal sToolTip As String, ByVal sLinkUrl As String, ByVal showLink As Boolean) As TblCell
        Dim oHL As HyperLink
        If showLink Then               'Only show hyperlink if showLink = True
            oHL = New HyperLink
            oHL.ToolTip = sToolTip
            oHL.Text = sText
            oHL.NavigateUrl = sLinkUrl
            oTd.Controls.Add(oHL)
        Else
            oTd.Text = sText
        End If

        Me.Cells.Add(oTd)
        Return oTd
    End Function
End Class
