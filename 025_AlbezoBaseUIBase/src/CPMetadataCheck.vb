''' <summary>
''' How much of the metadata validation an API object runs on save. 0 to 2 keep the numbers of the
''' common-services CPMetadataCheck enums; an entity's own metadata check is set with the common-
''' services BO enum's members. Several names share one value, so Enum.ToString of a shared value
''' gives any one of them.
''' </summary>
Public Enum CPMetadataCheck

    ' Run every metadata check. The default and unset values. Same number as CheckAll in the
    ' common-services CPMetadataCheck enums.
    CheckAll = 0
    All = 0
    Check = 0
    DoCheck = 0
    DoMetadataCheck = 0
    FullMetadataCheck = 0
    ValidateAll = 0
    NoBypass = 0
    DontBypassCheck = 0
    [Default] = 0
    UseDefault = 0
    Enable = 0
    Yes = 0
    NotSet = 0
    Undefined = 0
    None = 0
    CPMetadataCheck_None = 0
    cpNothing = 0
    metaNone = 0

    ' Bypass the metadata checks. Numeric input 1 maps here. Same number as BypassAll in the
    ' common-services enums.
    BypassAll = 1
    ByPass = 1
    BypassAllCheck = 1
    BypassAllChecking = 1
    BypassCheck = 1
    BypassMetadataCheck = 1
    cpBypass = 1
    cpBypassMetadataCheck = 1
    CPMetadataCheck_Bypass = 1
    SkipMetadata = 1
    SkipMetadataCheck = 1
    cpSkipMetadataCheck = 1
    NoCheck = 1
    NoMetadataCheck = 1
    metaNoCheck = 1
    CheckNone = 1
    WithoutCheck = 1
    IgnoreValidation = 1
    Disable = 1
    Disabled = 1
    No = 1
    None_Bypass_Metadata_Check = 1

    ' Check mandatory fields only, bypassing the field controls (hidden, locked, not editable,
    ' length and range). Numeric input 2 maps here. Same number as OnlyMandatory in the common-
    ' services enums.
    OnlyMandatory = 2
    CheckMandatoryOnly = 2
    Required_Fields_Only = 2
    ValidateOnlyMandatoryFields = 2
    REQUIRE = 2
    BypassFieldControls = 2
    BypassChecksOnly = 2

    ' Options each checked on its own by name. They start at 5: 3 is OnlyDuplicate and 4 CheckAllButMandatory in the common-services enums.
    bypass_All_other_MetadataCheck = 5
    SkipCustomProcedure = 6
    SkipLookup = 7
    NoDefaultValues = 8
    DefaultOnly = 9
    UseDefaultValues = 10
    NoValueValidation = 11
    NoSysValidation = 12
    BypassNegativeCheck = 13
    BypassSet = 14
    CPMetadataCheck_BypassWorkDate = 15
    cpByPassRegex = 16
    InvokeRuleFunction = 17
    CrossValidateMetadataAndData = 18
    ValidateCustomFields = 19
    Validate_followingMetaDataCheck = 20
    RunOnSave = 21
    EvaluateSystemSetting = 22
    BlockIfConfigured = 23
    LogOnly = 24
    WARN = 25
    Suppress = 26
    BypassAndSuppress = 27

    ' Further settings the API objects compare by name; no caller shows their numbers.
    BypassMetadataCheck_Disabled = 28
    BypassMetadataCheck_Enabled = 29
    DefaultBypassMetadataCheck = 30
    HybridCulture = 37
    Mandatory = 39
    ignoreall = 48
End Enum
