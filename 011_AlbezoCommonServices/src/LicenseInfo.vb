''' <summary>
''' Holds license counts for one feature code: callers set the total and used counts, and the
''' available count is worked out from them rather than stored.
''' </summary>
Public Class LicenseInfo

    Private _featureCode As String
    Private _total As Integer
    Private _used As Integer
    Private _available As Integer

    Public Sub New()


    End Sub

    Public Property FeatureCode As String
        Get
            Return _featureCode
        End Get
        Set(value As String)
            _featureCode = value
        End Set
    End Property

    Public Property Total As Integer
        Get
            Return _total
        End Get
        Set(value As Integer)
            _total = value
        End Set
    End Property

    Public Property Used As Integer
        Get
            Return _used
        End Get
        Set(value As Integer)
            _used = value
        End Set
    End Property

    Public Property Available As Integer
        Get
            ' Worked out on each read, so Total 10 and Used 3 gives 7; nothing clamps the result,
            ' so it goes negative when Used exceeds Total.
            Return _total - _used
        End Get
        Set(value As Integer)

        End Set
    End Property

End Class
