''' <summary>
''' Contract of one API object: the members its implementing class maps to it.
''' </summary>
Public Interface IEngSplitBillingRuleBase
    Inherits IBusinessPropertyBase

    Property Customer() As Identity
    Function GetById(Optional ByVal sId As String = "") As Integer
    Function GetByMainEngagementId(ByVal sEngagementId As String) As String
    Function GetXMLStructure() As String
    Property MainContact() As Identity
    Property MainEngagement() As Identity
    Property Percentage() As Decimal
    Function Save(ByVal sMainEngagementId As String, ByVal sXmlEngSplitBillingRules As String) As Integer
    Property SplitEngagementId() As String

End Interface
