''' <summary>
''' Log levels of the API exception log (ApiException.SetLogs). An entry is kept when its level is
''' at most the configured LogLevel; levels 1 to 5 index the default captions. Many names share one
''' level, so Enum.ToString of a level gives any one of them.
''' </summary>
Public Enum CPLogLevelType As Byte

    ' No logging. SetWarnings also stores its entries at this level, and the log writer prints a
    ' level-0 entry as a warning.
    None = 0
    Warnning_Logs = 0

    ' Source: the running object and method (caption 'Source:').
    Source_Logs = 1
    Low = 1
    Minimal = 1
    cpLOGMIN = 1
    TopLevelLogs = 1
    Entry = 1
    MethodEntry = 1
    Method = 1
    Methods = 1
    MethodLabel = 1
    FunctionCalls = 1
    cpLL_Function = 1
    cpLL_SourceCode = 1
    cpLL_SourceCodeEx = 1
    eLeaveMethod = 1
    [Exit] = 1
    InfoLevel1 = 1
    InternalInfo1 = 1

    ' Errors (caption 'Error:').
    Error_Logs = 2
    [Error] = 2
    Errors = 2
    ErrorInfo = 2
    ErrorLog = 2
    Error_Message = 2
    CPLogError = 2
    CPLogLevelError = 2
    CP_LOG_ERROR = 2
    cpError = 2
    ERROR_ = 2
    FullError = 2
    Medium = 2
    Mid = 2

    ' Input parameters (caption 'Input parameters:'). Callers log Info and Initial entries behind
    ' a LogLevel > 2 check, and High behind LogLevel > Medium.
    Parameter = 3
    Parameters = 3
    Params = 3
    Param = 3
    ParameterInfo = 3
    FunctionParams = 3
    Argument = 3
    Input = 3
    Call_Parameter = 3
    MethodParameter = 3
    eMethodParameters = 3
    BusinessMethodParameter = 3
    COMInput = 3
    MethodInputOutput = 3
    Initial = 3
    Info = 3
    INFO_ = 3
    Info3 = 3
    High = 3
    Level3Verbose = 3

    ' Function returns (caption 'Function returns:'). Callers log UserDefined entries behind a
    ' LogLevel > 3 check.
    Return_Value = 4
    ReturnValues = 4
    FunctionReturn = 4
    MethodOutput = 4
    Result = 4
    CP_LOG_RESULT = 4
    Value = 4
    UserDefined = 4
    cpCustom = 4

    ' Warnings (caption 'Warning:'). Normal is the threshold below VerboseMode.
    Warning = 5
    Warn = 5
    cpWarning = 5
    CP_LOG_WARNING = 5
    UserLogWarning = 5
    cpLL_Warning = 5
    Normal = 5
    Standard = 5
    cpLOGNORMAL = 5

    ' Informational messages and flow. VerboseMode is logged behind LogLevel > Normal,
    ' crtFramework behind LogLevel > crtFlow.
    Information = 6
    Informational = 6
    eInformation = 6
    InfoLog = 6
    LogInfo = 6
    CPLogInfo = 6
    CPLogLevelInfo = 6
    cpInfo = 6
    clInfo = 6
    InfoStatus = 6
    ExtendedInfo = 6
    OtherInfo = 6
    BasicInfo = 6
    UserLogInfo = 6
    ttvINFO = 6
    FXINFO = 6
    StatusLog = 6
    MessageLog = 6
    MessageEvent = 6
    Success = 6
    Pass = 6
    Milestone = 6
    ProcessStep = 6
    ReportAction = 6
    Audit = 6
    WorkflowLog = 6
    Summary = 6
    Information_Flow = 6
    crtFlow = 6
    VerboseMode = 6
    ValidationOnly = 6

    ' Debug detail. DebugMode is logged behind LogLevel > VerboseMode.
    Debug = 7
    DEBUGGING = 7
    Debuginfo = 7
    DebugInformation = 7
    DebugLog = 7
    DebugMode = 7
    LogDebug = 7
    CPLogLevelDebug = 7
    CP_LOG_DEBUG = 7
    cpDebug = 7
    COMDebug = 7
    mDebugging = 7
    DebugValues = 7
    DebugSummary = 7
    DebugSubStart = 7
    Data = 7
    Objects = 7
    Reference = 7
    crtFramework = 7
    ApiProcess = 7

    ' Everything: traces and verbose detail. 8 is also the highest level the log writer prints,
    ' and _LevelNormal, the writer level WriteLogs uses, passes every entry up to it, so the
    ' LogLevel setting alone decides what is kept.
    Trace = 8
    TraceLog = 8
    cpTrace = 8
    AppTrace = 8
    DebugTrace = 8
    Verbose = 8
    LogVerbose = 8
    CPLogVerbose = 8
    CPLogLevelVerbose = 8
    VerboseNested = 8
    Detailed = 8
    Detail = 8
    DetailLogs = 8
    DeepLogs = 8
    ShowDetail = 8
    LogLevelDetail = 8
    LogDebugDetail = 8
    DebugDetail = 8
    All = 8
    cpAll = 8
    Full = 8
    cpLOGFULL = 8
    ApiDetail = 8
    CPLogDataStore = 8
    Level8Action = 8
    fine = 8
    _LevelNormal = 8
End Enum
