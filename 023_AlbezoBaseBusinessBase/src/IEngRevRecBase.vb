''' <summary>
''' Contract of one API object: the members its implementing class maps to it.
''' </summary>
Public Interface IEngRevRecBase
    Inherits IBusinessPropertyBase

    Property BypassMetadataCheck() As Albezo.Base.UIBase.CPMetadataCheck
    Property CostCenterType() As Boolean
    Property CRGLTime() As String
    Property DRGLTime() As String
    Property EngagementId() As String
    Function GetById(Optional ByVal sId As String = "") As Integer
    Function GetDeliverableAmount(ByVal sId As String) As Decimal
    Property LM() As Decimal
    Property RevRecMethod() As CPRevRecMethod
    Property RRAF() As Decimal
    Property RRAfterDate() As Date
    Property RRDel() As Boolean
    Property RROn() As Boolean
    Property TotRev() As Decimal
    Function Update() As Integer

End Interface
