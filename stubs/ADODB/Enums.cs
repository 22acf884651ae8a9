// Stand-in for the ADODB COM library: its enumerations, with ADO's own numeric values (these values
// are what the callers pass around in their parameter arrays, e.g. 200 for adVarChar, 1 for input).
namespace ADODB
{
    public enum DataTypeEnum
    {
        adEmpty = 0, adSmallInt = 2, adInteger = 3, adSingle = 4, adDouble = 5, adCurrency = 6, adDate = 7,
        adBSTR = 8, adIDispatch = 9, adError = 10, adBoolean = 11, adVariant = 12, adIUnknown = 13,
        adDecimal = 14, adTinyInt = 16, adUnsignedTinyInt = 17, adUnsignedSmallInt = 18, adUnsignedInt = 19,
        adBigInt = 20, adUnsignedBigInt = 21, adFileTime = 64, adGUID = 72, adBinary = 128, adChar = 129,
        adWChar = 130, adNumeric = 131, adUserDefined = 132, adDBDate = 133, adDBTime = 134,
        adDBTimeStamp = 135, adChapter = 136, adPropVariant = 138, adVarNumeric = 139, adVarChar = 200,
        adLongVarChar = 201, adVarWChar = 202, adLongVarWChar = 203, adVarBinary = 204, adLongVarBinary = 205
    }

    public enum ParameterDirectionEnum
    {
        adParamUnknown = 0, adParamInput = 1, adParamOutput = 2, adParamInputOutput = 3, adParamReturnValue = 4
    }

    public enum ObjectStateEnum
    {
        adStateClosed = 0, adStateOpen = 1, adStateConnecting = 2, adStateExecuting = 4, adStateFetching = 8
    }

    public enum CursorLocationEnum
    {
        adUseNone = 1, adUseServer = 2, adUseClient = 3
    }

    public enum CursorTypeEnum
    {
        adOpenUnspecified = -1, adOpenForwardOnly = 0, adOpenKeyset = 1, adOpenDynamic = 2, adOpenStatic = 3
    }

    public enum LockTypeEnum
    {
        adLockUnspecified = -1, adLockReadOnly = 1, adLockPessimistic = 2, adLockOptimistic = 3, adLockBatchOptimistic = 4
    }

    public enum CommandTypeEnum
    {
        adCmdUnspecified = -1, adCmdText = 1, adCmdTable = 2, adCmdStoredProc = 4, adCmdUnknown = 8
    }

    public enum ExecuteOptionEnum
    {
        /// <summary>
        /// ADO's ExecuteOptionEnum also has the asynchronous options and adExecuteRecord; this stub
        /// defines only these two.
        /// </summary>
        adOptionUnspecified = -1, adExecuteNoRecords = 0x80, adExecuteStream = 0x400
    }

    public enum StreamTypeEnum
    {
        adTypeBinary = 1, adTypeText = 2
    }

    public enum StreamReadEnum
    {
        adReadAll = -1, adReadLine = -2
    }

    public enum ConnectOptionEnum
    {
        /// <summary>
        /// ADO also defines adAsyncConnect (16); this stub has only the unspecified value.
        /// </summary>
        adConnectUnspecified = -1
    }

    public enum FieldAttributeEnum
    {
        adFldUnspecified = -1, adFldMayBeNull = 0x40, adFldIsNullable = 0x20
    }
}
