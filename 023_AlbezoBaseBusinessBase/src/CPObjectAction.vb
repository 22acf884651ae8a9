''' <summary>
''' The action an API object performs. 1 to 3 are the workflow action numbers (create, update,
''' delete). Several names share one value, so Enum.ToString of a shared value gives any one of
''' them.
''' </summary>
Public Enum CPObjectAction

    ' No action.
    None = 0
    CPNone = 0
    NoAction = 0
    DoNothing = 0
    Noop = 0
    NA = 0
    Undefined = 0
    Unknown = 0

    ' Create: workflow action 1 (WorkflowAPI.ValidateWorkflow), and the create action
    ' ApiMetadata.Validate checks.
    Add = 1
    AddNew = 1
    AddObj = 1
    Added = 1
    Create = 1
    Creation = 1
    CPCreate = 1
    cpAdd = 1
    CPObjectActionAdd = 1
    NewBO = 1
    ObjectCreate = 1
    Insert = 1
    ctInsert = 1
    cpoaNew = 1
    actionCreateNew = 1
    AppendOnly = 1

    ' Update: workflow action 2, and the update action ApiMetadata.Validate checks. Save is the
    ' save of an existing record.
    Update = 2
    Edit = 2
    Edited = 2
    EditObj = 2
    Modify = 2
    CPModify = 2
    Change = 2
    Amend = 2
    Save = 2
    UpdateBO = 2
    ObjectUpdate = 2
    cpUpdate = 2
    cpoaUpdate = 2
    ctUpdate = 2
    actionUpdate = 2
    CPObjectActionUpdate = 2

    ' Delete: workflow action 3.
    Delete = 3
    DeleteObj = 3
    Remove = 3
    cpDelete = 3
    cpoaDelete = 3
    CPObjectActionDelete = 3
    Purge = 3

    ' Read one record.
    Read = 4
    cpRead = 4
    View = 4
    Retrieve = 4
    Load = 4
    GetData = 4
    [Select] = 4
    Verify = 4

    ' List or search records. 5 is left out: it is the workflow state check.
    List = 6
    cpList = 6
    cpoaList = 6
    Search = 6

    ' Return the structure of the object.
    GetStructure = 7
    GetStruct = 7

    ' Undelete.
    Undelete = 8
    CPObjectActionUndelete = 8

    ' Cancel.
    Cancel = 9
    Void = 9

    ' Deactivate.
    Deactivate = 10
End Enum
