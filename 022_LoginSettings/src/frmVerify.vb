''' <summary>
''' The credentials dialog that frmMain opens after loading a connection string that does not use a
''' trusted connection: it shows the user id and password read from the file, lets the user change
''' them, and returns OK or Cancel. frmMain reads UserId and Password back after OK.
''' </summary>
Public Class frmVerify

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property UserId() As String
        Get
            Return txtUserId.Text.Trim
        End Get
        Set(ByVal Value As String)
            txtUserId.Text = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return txtPassword.Text.Trim
        End Get
        Set(ByVal Value As String)
            txtPassword.Text = Value
        End Set
    End Property

End Class
