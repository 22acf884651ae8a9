' Lists opportunity operations, numbered from one: Create=1 through BatchCreate=5.
Namespace Opportunity

    Public Enum OpportunityAction
        Create = 1
        Edit
        Save
        Delete
        BatchCreate
    End Enum


End Namespace
