''' <summary>
''' Contract of one API object: the members its implementing class maps to it.
''' </summary>
Public Interface IEngFixedFeeBase
    Inherits IBusinessPropertyBase
    Inherits IEngFixedFee

    Function Add(Optional ByRef sId As String = "") As Integer
    Function Delete(Optional ByVal sId As String = "") As Integer
    Function Exists(Optional ByVal sId As String = "") As Boolean
    Function GetById(Optional ByVal sId As String = "") As Integer
    Function Update() As Integer

End Interface
