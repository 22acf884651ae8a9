''' <summary>
''' Contract of one API object: the members its implementing class maps to it.
''' </summary>
Public Interface IEngFixedFeeSplitBillOverrideBase
    Inherits IBusinessPropertyBase

End Interface
