''' <summary>
''' Result codes and log levels the API objects name without a type. The knowledge-management codes
''' keep the numbers their callers document (-7 missing argument, -10 record not found, -103 no valid
''' connection, -239 invalid attachment id); the other error codes have numbers of their own.
''' </summary>
Friend Module ApiConstants

    ' Success.
    Friend Const CPERR_SUCCESS As Integer = 0
    Friend Const ERR_SUCCESS As Integer = 0

    ' Knowledge-management article versions.
    Friend Const CPERR_UNKNOWN As Integer = -1
    Friend Const CPERR_NULLPARAMETER As Integer = -7
    Friend Const CPERR_RECORDNOTFOUND As Integer = -10
    Friend Const CPERR_CONNECTION_NOT_VALID As Integer = -103
    Friend Const CPERR_INVALID_KMAT_ATTACH_GUID As Integer = -239
    Friend Const CPERR_CHECKEDOUT As Integer = -3751
    Friend Const CPERR_REQUIRED_TITLE As Integer = -3752
    Friend Const CPERR_REQUIRED_CATEGORY As Integer = -3753
    Friend Const CPERR_REQUIRED_KMCODE1 As Integer = -3754
    Friend Const CPERR_REQUIRED_KMCODE2 As Integer = -3755
    Friend Const CPERR_REQUIRED_KMCODE3 As Integer = -3756
    Friend Const CPERR_REQUIRED_KMTEXT1 As Integer = -3757
    Friend Const CPERR_REQUIRED_KMTEXT2 As Integer = -3758
    Friend Const CPERR_REQUIRED_KMTEXT3 As Integer = -3759
    Friend Const CPERR_INVALID_REFERENCE_TABLE As Integer = -3760

    ' Opportunity status and metadata checks.
    Friend Const EX_STATUS_NULL As Integer = -3801
    Friend Const EX_STATUS_INVALID As Integer = -3802
    Friend Const EX_METADATA_VALIDATION As Integer = -3803

    ' Log levels: off (LogLevel 0 writes nothing), and the informational, verbose and debug levels.
    Friend Const cpLog_Off As Byte = 0
    Friend Const Informational As Albezo.Base.UIBase.CPLogLevelType = Albezo.Base.UIBase.CPLogLevelType.Informational
    Friend Const LOG_LEVEL_VERBOSE As Albezo.Base.UIBase.CPLogLevelType = Albezo.Base.UIBase.CPLogLevelType.VerboseMode
    Friend Const LOG_LEVEL_DEBUG As Albezo.Base.UIBase.CPLogLevelType = Albezo.Base.UIBase.CPLogLevelType.Debug

    ' ADO parameter types and direction the legacy calls (knowledge management, function
    ' descriptions, skill competencies) pass in their parameter arrays.
    Friend Const cpGuid As ADODB.DataTypeEnum = ADODB.DataTypeEnum.adGUID
    Friend Const adString As ADODB.DataTypeEnum = ADODB.DataTypeEnum.adVarWChar
    Friend Const adGUID As ADODB.DataTypeEnum = ADODB.DataTypeEnum.adGUID
    Friend Const adVarChar As ADODB.DataTypeEnum = ADODB.DataTypeEnum.adVarChar
    Friend Const adBoolean As ADODB.DataTypeEnum = ADODB.DataTypeEnum.adBoolean
    Friend Const adDBTimeStamp As ADODB.DataTypeEnum = ADODB.DataTypeEnum.adDBTimeStamp
    Friend Const adParamInput As ADODB.ParameterDirectionEnum = ADODB.ParameterDirectionEnum.adParamInput

End Module
