''' <summary>
''' Object types of the workflow checks.
''' </summary>
Public Enum CPObjectType

    ' The opportunity, numbered as CPEntity.Opportunity.
    Opportunity = 9
End Enum
