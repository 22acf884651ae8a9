''' <summary>
''' Predicate holder for ApiEngagement.TransXmlForSplitBillingRule: finds the incoming
''' splitengagementid element that names the stored rule's split engagement.
''' </summary>
Friend Class SplitRuleHelper
    Private _SplitEngagementId As String = String.Empty

    ''' <summary>
    ''' The stored rule's split engagement id, as COMUtility.ValidatedId gives it.
    ''' </summary>
    Public Property SplitEngagementId() As String
        Get
            Return _SplitEngagementId
        End Get
        Set(ByVal value As String)
            _SplitEngagementId = value
        End Set
    End Property

    ''' <summary>
    ''' True when the element's id, validated the same way, is SplitEngagementId.
    ''' </summary>
    Public Function GetBySplitId(ByVal xSplitId As XElement) As Boolean
        Return String.Compare(COMUtility.ValidatedId(xSplitId.Value.Trim(), False, False), _SplitEngagementId, True) = 0
    End Function
End Class
