Public Class TblEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' The Row Object................
    ''' </summary>
    Private m_TblFixedColRow As Object

    ''' <summary>
    ''' The Row Object....
    ''' </summary>
    Private m_TblMainRow As Object

    ''' <summary>
    ''' This property gets the current row object.....
    ''' </summary>
    Public ReadOnly Property FixedColRow() As Object
        Get
            Return m_TblFixedColRow
        End Get
    End Property

    ''' <summary>
    ''' The current row object.....
    ''' </summary>
    Public ReadOnly Property MainRow() As Object
        Get
            Return m_TblMainRow
        End Get
    End Property
    ''' <summary>
    ''' Class Constructor.....
    ''' </summary>
    Public Sub New(ByRef objFixedColRow As Object, ByRef objMainRow As Object)
        m_TblFixedColRow = objFixedColRow
        m_TblMainRow = objMainRow
    End Sub
End Class
