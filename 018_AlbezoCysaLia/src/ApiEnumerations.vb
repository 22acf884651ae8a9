''' <summary>
''' Error, warning and action codes of the API objects. The objects hand these to
''' ApiException.SetError / SetWarnings (whose catalog keys messages by number) and return them as
''' result codes: 0 is success, a negative number a failure. Where the code itself shows a number
''' (the lookup miss codes, the XML action codes) that number is kept; every other code has a number
''' of its own, unused by the numeric codes the objects pass directly.
''' </summary>
Public Enum ApiErrors
    noError = 0
    spFailed = -3001
    ItemNotFound = -3002
    unknownError = -3003
    RequestRefErr = -3004
    NoConnection = -3005
    InvalidParameter = -3006
    InvalidId = -3007
    FieldItemNotExist = -3008
    FieldIsUnused = -3009
    FieldIsNotEditable = -3010
    FieldIsLocked = -3011
    FieldFormatInvalid = -3012
    ConvertFailed = -3013
    xmlStructureInvalid = -3014
    OBGenericErr = -3015
    GeneralError = -3016
    FieldValidateFailed = -3017
    DuplicateValueExists = -3018
    BadObjErr = -3019
    AdditionalIdNotSet = -3020
    WorkerOrQueueAccess = -3021
    UDFRefErr = -3022
    RequestInvoiced = -3023
    ReqEditErr = -3024
    MinLengthError = -3025
    MaxLengthError = -3026
    BoEqErr = -3027
    AssignUDFFailed = -3028
    UDFSaveErr = -3029
    UDFProErr = -3030
    ResourceIdNotSet = -3031
    PSDataErr = -3032
    NoDataConnection = -3033
    EntityNotSet = -3034
    EntityIdInvalid = -3035
    IdInvalidParamSet = -3036
    NoOperationPerformed = -3037
    XMLLoadErr = -3038
    GeneralErr = -3039
    ParentNotLoaded = -3040
    ConnectionInvalid = -3041
End Enum

''' <summary>
''' Result codes of the engagement save and of the knowledge-management services.
''' </summary>
Public Enum ApiError
    NoError = 0
    Unknown = -3101
    ValidationFailed = -3102
    UnableToLockRecord = -3103
    RequiredParameterNotDefinedOrInvalid = -3104
    InvalidId = -3105
    InvalidVersionId = -3106
    KMSoapOnly = -3107
End Enum

''' <summary>
''' Errors of the engagement projected resources.
''' </summary>
Public Enum ApiErrorCode
    InvalidObjectId = -3201
    NullIdentity = -3202
    UnableToUpdateEngagement = -3203
    EngagementLockedByOtherUser = -3204
    ProjectedResourceNotFound = -3205
    NoDataFound = -3206
    FailConversion = -3207
    ProjResEngagementDoesNotExist = -3208
    ProjResBillingOfficeEmpty = -3209
    ObjectNotFound = -3210
    MetadataValidationFailed = -3211
    MandatoryFieldEmpty = -3212
    InValid = -3213
End Enum

''' <summary>
''' Errors of the time entries.
''' </summary>
Public Enum ErrorTypes
    InvalidParam = -3301
    RequiredParam = -3302
    InvalidResId = -3303
    InvalidTaskId = -3304
    InvalidWorkCodeCatId = -3305
    InvalidWorkCodeId = -3306
    InvalidWorkLocGroupId = -3307
    InvalidWorkLoc = -3308
    NotAllowedWCCId = -3309
    NotAllowedWorkCodeId = -3310
    NotAllowedWorkLocGrpId = -3311
    NotAllowedWorkLocId = -3312
    IgnoredInvalidWorkCodeCatId = -3313
    IgnoredInvalidWLGId = -3314
    IgnoredInvalidWLId = -3315
    NoTimeFound = -3316
    TimeForDiffDateUpdate = -3317
    InvalidParentTimeStatus = -3318
    FedAuditDescriptionRequired = -3319
    FedAuditCommentsRequired = -3320
    CutoffDateReached = -3321
End Enum

''' <summary>
''' Errors of the expense entries.
''' </summary>
Public Enum SharedErrorCodes
    INVALID_EXPENSE_ID = -3401
    EXPENSE_ENTRY_CAN_NOT_BE_EDITED = -3402
    PROJECT_ID_INVALID = -3403
    PROJECT_CANNOT_BE_CHANGED = -3404
    INVALID_DATA_EXISTS = -3405
    EXPENSE_DATE_INVALID = -3406
    EXPENSE_DATE_FORMAT = -3407
    EXPENSE_CATEGORY_INVALID = -3408
    EXPENSE_TYPE_INVALID = -3409
    EXPENSE_DESCRIPTION_INVALID = -3410
    EXPENSE_QUANTITY_INVALID = -3411
    EXPENSE_UNIT_PRICE_INVALID = -3412
    EXPENSE_CURRENCY_INVALID = -3413
    EXPENSE_INVALID_EXCHANGERATE = -3414
    EXPENSE_EXCHANGE_RATE_OUT_OF_RANGE = -3415
    EXPENSE_WORK_LOCATION_GROUP_INVALID = -3416
    EXPENSE_WORK_LOCATION_INVALID = -3417
    EXPENSE_CHANGE_REASON_INVALID = -3418
End Enum

''' <summary>
''' Warnings of the expense entries.
''' </summary>
Public Enum SharedWarningCodes
    IMMUTABLE_FIELD_CANNOT_BE_CHANGED = -3451
    PROJECT_HAS_CHANGED = -3452
    WORK_LOCATION_GROUP_ID_AUTOASSIGNED = -3453
    WORK_LOCATION_ID_AUTOASSIGNED = -3454
    EXPENSE_EXCHANGERATE_IS_RESET_TO_DEFAULT_1 = -3455
End Enum

''' <summary>
''' Results of the engagement work codes. E_NOT_EXIST and W_NOT_EXIST are the two miss codes the
''' engagement look-ups return as text: -10 (no row) and -11 (more than one row).
''' </summary>
Public Enum CPERR
    SUCCESS = 0
    E_NOT_EXIST = -10
    W_NOT_EXIST = -11
    E_INPUT_XML_SCHEMA_INVALID = -3501
    E_INPUTXML_INVALID = -3502
    E_NO_RECORD_FOUND = -3503
    E_VALIDATION_FAILED = -3504
    E_RECORD_USEDIT = -3505
    E_OBJECT_SAVE = -3506
End Enum

''' <summary>
''' An engagement's sub-objects name another engagement than their parent.
''' </summary>
Public Enum ECPAlert
    Api_SubObject_EngId_Mismatch = -3601
End Enum

''' <summary>
''' A name or user-defined id given for a referenced object matched no row, or several.
''' </summary>
Public Enum ECPWarning
    Api_ObjectInfo_NotFound = -3611
    Api_ObjectInfo_MultipleMatch = -3612
End Enum

''' <summary>
''' Results of the engagement projected resource methods.
''' </summary>
Public Enum CPLogCode
    Success = 0
    Failure = -3621
    UnknownError = -3622
    MetadataCheckFailed = -3623
End Enum

''' <summary>
''' Warnings of the engagement billing rates.
''' </summary>
Public Enum CPWarningErrorNumber
    VALIDATE = -3631
    XML_FEDERAL_AUDIT = -3632
End Enum

''' <summary>
''' Results of the expense look-up by id.
''' </summary>
Public Enum cpExpenseErr
    cpApiErr_Expense_Id_Empty = -3641
    cpApiErr_Expense_NotExisted = -3642
    cpErr_Unknown_Err = -3643
End Enum

''' <summary>
''' Severity the request demand passes as SetError's throw flag: a low error is recorded and the
''' call goes on, a medium one stops it.
''' </summary>
Public Enum CPERRMLevel
    CPERRML_LOW = 0
    CPERRML_MED = 1
End Enum

''' <summary>
''' The engagement's GetById preconditions.
''' </summary>
Public Enum CPObjectError
    ID_NOT_INITIALIZED = -3661
    TOKEN_NOT_INITIALIZED = -3662
    PARENT_NOT_FOUND = -3663
End Enum

''' <summary>
''' Errors of the opportunity look-ups.
''' </summary>
Public Enum CPBaseErrors
    CP_E_ARGUMENT = -3671
    CP_E_NOT_AUTHORIZED = -3672
    CP_E_FOR_OBJECT_STATE = -3673
End Enum

''' <summary>
''' A name given for a referenced object of an expense matched several rows, or none.
''' </summary>
Public Enum CPWarningType
    NonUniqueName = -3681
    InvalidName = -3682
End Enum

''' <summary>
''' A request's referenced-object look-up matched no row, or several.
''' </summary>
Public Enum CPAPIWarning
    NoMatchingRows = -3691
    MultipleRowsRetrieved = -3692
End Enum

''' <summary>
''' An expense's project name matched several projects, or none.
''' </summary>
Public Enum ApiWarnings
    ProjectNotExist = -3701
    ProjectDuplicated = -3702
End Enum

''' <summary>
''' Warnings of the engagement save.
''' </summary>
Public Enum ApiWarning
    GenericInvalid = -3711
    CannotSetSplitBillingWhenSplitBillingIsOff = -3712
End Enum

''' <summary>
''' The action codes an API object writes into the "action" element of a child's XML; the children's
''' ConvertAction read 1 as new, 2 as update and 3 as delete.
''' </summary>
Public Enum ApiAction
    Add = 1
End Enum

Public Enum ApiActionType
    Modify = 2
End Enum

Public Enum AlbezoAPIAction
    Delete = 3
End Enum

''' <summary>
''' The keys under which the opportunity's properties stand in its property bag (the property names).
''' </summary>
Friend NotInheritable Class CPAssignedVariables
    Friend Const Name As String = "Name"
    Friend Const AlternateName As String = "AlternateName"
    Friend Const Description As String = "Description"
    Friend Const Customer As String = "Customer"
    Friend Const PrimaryContact As String = "PrimaryContact"
    Friend Const Status As String = "Status"
    Friend Const OpportunityType As String = "OpportunityType"
    Friend Const OpportunityPriority As String = "OpportunityPriority"
    Friend Const OpportunityCurrency As String = "OpportunityCurrency"
    Friend Const SalesRep As String = "SalesRep"
    Friend Const StaffingWorkgroup As String = "StaffingWorkgroup"
    Friend Const BillingOffice As String = "BillingOffice"
    Friend Const FPBillingOffice As String = "FPBillingOffice"
    Friend Const BillingType As String = "BillingType"
    Friend Const Campaign As String = "Campaign"
    Friend Const CostCenter As String = "CostCenter"
    Friend Const Product As String = "Product"
    Friend Const Request As String = "Request"
    Friend Const RevenueForecast As String = "RevenueForecast"
    Friend Const IncludeInForecast As String = "IncludeInForecast"
    Friend Const LockBudget As String = "LockBudget"
    Friend Const InitialClose As String = "InitialClose"
    Friend Const RevisedClose As String = "RevisedClose"
    Friend Const ActualClose As String = "ActualClose"
    Friend Const OutcomeWon As String = "OutcomeWon"
    Friend Const OutcomeLost As String = "OutcomeLost"
    Friend Const OutcomeNoDecision As String = "OutcomeNoDecision"
    Friend Const OutcomeOther As String = "OutcomeOther"
    Friend Const OutcomeDescription As String = "OutcomeDescription"
    Friend Const AwardedToCompetitor As String = "AwardedToCompetitor"
End Class

''' <summary>
''' The look-up tables and key columns ApiOpportunity checks referenced codes against.
''' </summary>
Friend NotInheritable Class CPObjectLookupTable
    Friend Const OpportunityStatus As String = "OpportunityStatus"
    Friend Const Request As String = "Request"
End Class

Friend NotInheritable Class CPObjectLookupField
    Friend Const Code As String = "Code"
End Class

''' <summary>
''' How a task assignment update formats a column's value; the legacy parameter arrays carry it in
''' the size slot of each column's entry.
''' </summary>
Public Enum CPFieldOutputType
    cpdefaultedit = 0
    cpstring = 1
    cpdate = 2
End Enum

''' <summary>
''' Whether a user-defined text field is checked for duplicates.
''' </summary>
Public Enum CPCheckType
    No = 0
    Yes = 1
End Enum

''' <summary>
''' The action an engagement writes for a child it read back: nothing pending.
''' </summary>
Public Enum Action
    IsProcessed = 0
End Enum

''' <summary>
''' Whether an engagement's work locations apply to all locations: the taxation entity's AllLocs
''' level, 1 for all locations and 2 otherwise.
''' </summary>
Public Enum AllLoc As Short
    cpAPPLYWORKLOCATIONS = 1
    cpNOAPPLYWORKLOCATIONS = 2
End Enum

''' <summary>
''' Warnings and errors of an engagement's projected resources and request SLAs.
''' </summary>
Public Enum EngagementException
    EngProjectedResourceParamInvalid = -3961
    EngRequestSlaParamInvalid = -3962
    EngSLAentryExist = -3963
End Enum

Public Enum ProjectedResourceException
    ProjectedResourceNotBelong = -3971
End Enum

Public Enum SLAException
    SLAHasInvoiced = -3981
End Enum

''' <summary>
''' A yes/no setting as the auto-numbering option is stored (0 off, any other value on).
''' </summary>
Public Enum CPYesNo
    cpNo = 0
    cpYes = 1
End Enum
