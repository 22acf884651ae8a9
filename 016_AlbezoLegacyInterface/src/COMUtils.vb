' Runs SQL text and stored procedures through ADO for callers that describe each parameter as a
' small array, returning disconnected recordsets or output values. The three execute methods share
' one path: they normalise the argument shape, then take a TransactionHelper's connection or open
' one via GetDatabaseType, DecryptString and CreateConnection. They then append parameters, run
' ExecuteOrGet, delete the parameters, close owned connections and release COM objects.
' ASPParmTOADOParm and ASPParmTOADOParm2 build the five- or seven-element parameter layout those
' methods read. GetDatabaseType raises lTimeout, and the next command resets it; errors go to
' RaiseErrorToEventLog, which logs and rethrows.
Imports Albezo.LegacyInterface.Crypto
Imports System.EnterpriseServices
Imports ADODB

Module COMUtils

    ''' <summary>
    ''' Matched case-insensitively by ParseUpper, so "upper" and "Upper" in the SQL text count as
    ''' well.
    ''' </summary>
    Public Const UPPER As String = "UPPER"
    ''' <summary>
    ''' Set to SQLSERVER by every GetDatabaseType call, or copied from
    ''' TransactionHelper.DatabaseType when a command runs inside a caller's transaction; being
    ''' module-wide, it holds whatever the most recent execute call left there.
    ''' </summary>
    Public msDatabaseType As String
    Public Const SQLSERVER As String = "SQL SERVER"
    ''' <summary>
    ''' Result of an Integer-returning COM method that failed; success is 0.
    ''' </summary>
    Public Const ERROR_VALUE As Integer = -1

    ''' <summary>
    ''' Filled by ExecuteOrGet only in execute-only mode, through the ByRef RecordsAffected argument
    ''' of Command.Execute; the stored procedure methods set it to 0 before running and leave it at
    ''' 0.
    ''' </summary>
    Public lRecordsAffected As Integer

    ''' <summary>
    ''' Re-expresses a number written with US conventions in the thread's current culture, so the
    ''' CDec in ToNumeric, which parses with the current culture, reads it correctly. LCID 1033 is
    ''' en-US, where "." is the decimal separator. Example: "1234.5" parses to 1234.5 and, under a
    ''' culture whose decimal separator is a comma, comes back as "1234,5".
    ''' </summary>
    Private Function USNumStringToLocalNumStr(Num As String) As String

        Dim lciUS As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo(1033)
        Dim lciCurrent As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture

        ' Double.Parse throws FormatException for text that is not a number in US form; because
        ' the value passes through Double, digits beyond about 15 significant places are rounded
        ' before CDec sees them.
        Dim d As Double = Double.Parse(Num, lciUS)

        USNumStringToLocalNumStr = Convert.ToString(d, lciCurrent)


    End Function

    ''' <summary>
    ''' Turns a parameter value into a Decimal for numeric parameters. Nothing, DBNull and blank or
    ''' whitespace-only text become 0; other strings are read with US number format; anything else
    ''' goes straight to CDec. Example: "12.75" gives 12.75D whatever the current culture, and " "
    ''' gives 0D.
    ''' </summary>
    Private Function ToNumeric(Value) As Object

        If IsNothing(Value) Or IsDBNull(Value) Or Len(Trim(Value)) = 0 Then
            Value = 0
        End If

        If TypeOf (Value) Is String Then
            ToNumeric = CDec(USNumStringToLocalNumStr(CType(Value, String)))
        Else
            ToNumeric = CDec(Value)
        End If

    End Function

    ''' <summary>
    ''' Emulates a logical right shift of a 32-bit value: the sign bit and bit 0 are cleared and the
    ''' rest is divided by 2^Shift, and when the sign bit was set its shifted image, &amp;H40000000
    ''' divided by 2^(Shift-1), is ORed back in. Example: &amp;H80000000 shifted by 1 gives 0 from
    ''' the first part and &amp;H40000000 from the second. Shift is expected to be 1 or more, since
    ''' the second division uses Shift-1.
    ''' </summary>
    Private Function RShiftLong(Value As Integer, Shift As Short) As Integer
        Dim dblAddon, res As Integer

        If (Value And &H80000000) Then
            dblAddon = &H40000000
        End If

        res = (((Value And &H7FFFFFFE) \ (2 ^ Shift)))
        res = res Or (dblAddon \ (2 ^ (Shift - 1)))
        RShiftLong = res
    End Function

    '   Public variables
    Public Const CHUNKSIZE As Short = 2048

    Public msSessionId As String

    Public msRemoteUser As String

    Public msObjectName As String

    Private msConnString As String
    ''' <summary>
    ''' Command timeout in seconds for the next command only: each execute method uses it when
    ''' nonzero and then resets it to 0, otherwise it copies the connection's own CommandTimeout.
    ''' GetDatabaseType only ever raises it.
    ''' </summary>
    Public lTimeout As Integer

    ''' <summary>
    ''' The "B" format gives the 38-character form in braces with hyphens; any exception yields an
    ''' empty string instead of propagating.
    ''' </summary>
    Public Function GetUniqueId() As String
        Try
            Return Guid.NewGuid.ToString("B")
        Catch e As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' NoInlining and NoOptimization stop the JIT from inlining or optimising this method, so it
    ''' keeps its own stack frame. When a VB error is pending it is raised again with the same
    ''' number and description and with sSource as its source; when Err.Number is 0 nothing is
    ''' raised and the result is -1, the same value as ERROR_VALUE.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Function RaiseError(ByVal sSource As String) As Integer
        Dim bRaised As Boolean

        bRaised = Not (Err.Number = 0)

        If bRaised Then
            'Legacy code. Code smell. We should rethrow here so the stack trace is
            'maintained. (The legacy data layer throwing ADO "COM" exceptions.)
            Err.Raise(Err.Number, sSource, Err.Description)
            RaiseError = Err.Number
        Else
            RaiseError = -1
        End If

    End Function

    ''' <summary>
    ''' Convert.ToString returns an empty string for both Nothing and DBNull, so database NULLs come
    ''' back as "" rather than raising.
    ''' </summary>
    Public Function SQL2VBString(ByRef sConvert) As String

        SQL2VBString = Convert.ToString(sConvert)

    End Function

    ''' <summary>
    ''' Prepares a value for a SQL parameter: the text is trimmed, and DBNull, Nothing, empty or
    ''' whitespace-only input all become DBNull.Value, so the database receives NULL rather than ''.
    ''' Example: "  abc " becomes "abc"; "   " becomes DBNull.Value.
    ''' </summary>
    Public Function VB2SQLString(ByVal sConvert) As Object
        Dim s As String = ""

        If Not IsDBNull(sConvert) Then
            If Not (TypeOf sConvert Is String) Then
                s = Trim(Convert.ToString(sConvert))
            Else
                s = Trim(sConvert)
            End If
            If Not String.IsNullOrEmpty(s) Then
                Return s
            End If
            Return System.DBNull.Value
        Else
            Return System.DBNull.Value
        End If
    End Function

    ''' <summary>
    ''' Appends one input parameter for each array in vParam(0). The layout here is four elements
    ''' (name, type, size and value) with no direction slot, unlike the five-element arrays
    ''' MainExecute reads. A size of 0 or less is passed to CreateParameter as 0.
    ''' </summary>
    Public Sub GetCmdParam(oCmd As ADODB.Command, ParamArray vParam() As Object)
        Dim nPos As Short
        Dim vValue As Object
        Dim v = vParam(0)

        With oCmd
            For nPos = LBound(v) To UBound(v)
                vValue = v(nPos)(3)
                If CShort(v(nPos)(2)) > 0 Then
                    .Parameters.Append(.CreateParameter(v(nPos)(0), v(nPos)(1), ParameterDirectionEnum.adParamInput, CShort(v(nPos)(2)), vValue))
                Else
                    .Parameters.Append(.CreateParameter(v(nPos)(0), v(nPos)(1), ParameterDirectionEnum.adParamInput, 0, vValue))
                End If
            Next
        End With

    End Sub

    ''' <summary>
    ''' Deletes index 0 once per parameter; the For bound is evaluated once at the start, so the
    ''' shrinking collection is emptied without skipping entries.
    ''' </summary>
    Public Sub ClearCmdParam(ByRef oCmd As Command)
        Dim nPos As Short

        With oCmd
            For nPos = 0 To (.Parameters.Count - 1)
                .Parameters.Delete(0)
            Next
        End With

    End Sub

    ''' <summary>
    ''' True only when avParam(0)(0) is itself an array, meaning the parameters arrived wrapped in
    ''' an extra outer array. On Error jumps to the end with the result still False for empty,
    ''' Nothing or non-indexable input.
    ''' </summary>
    Private Function Is4DArray(avParam) As Boolean

        On Error GoTo NonArray
        Is4DArray = False

        If IsArray(avParam(0)) Then
            If IsArray(avParam(0)(0)) Then
                Is4DArray = True
            End If
        End If

NonArray:
    End Function

    ''' <summary>
    ''' Runs SQL text, and oDBConnection selects the mode. A ConnectionWrapper means execute-only,
    ''' returning Command.Execute's result and filling lRecordsAffected. A TransactionHelper
    ''' supplies a connection that is left open. A non-empty connection string opens a new
    ''' connection, and Nothing or an empty string falls back to sConnection. Outside execute-only
    ''' mode the result is a disconnected, static, read-only recordset. An empty sSQL returns
    ''' Nothing at once, and any error is logged and rethrown as a System.Exception.
    ''' </summary>
    Public Function MainExecute(oDBConnection As Object, sConnection As String, bMTS As Boolean, sSQL As String, ParamArray avParam() As Object) As ADODB.Recordset
        On Error GoTo NoGood

        Dim oCmd As ADODB.Command
        Dim nPos As Short
        Dim vValue As Object
        Dim bExecuteOnly As Boolean = False
        Dim oConnection As ADODB.Connection = Nothing
        Dim bUserTrans = False

        ' The wrapper is unwrapped in place, so Data then goes through the same TransactionHelper
        ' or connection-string checks as a direct argument would.
        If TypeOf oDBConnection Is ConnectionWrapper Then
            bExecuteOnly = True
            oDBConnection = CType(oDBConnection, ConnectionWrapper).Data
        End If

        ' Starts as an empty array so the cleanup loop after execution finds UBound -1 when no
        ' parameters were added.
        Dim alParams(-1) As Object
        Dim varParams As Object

        MainExecute = Nothing
        If Len(sSQL) = 0 Then
            Exit Function
        End If

        ' Accepts two argument shapes. Parameter arrays passed separately arrive as avParam = {p1,
        ' p2}, where avParam(0)(0) is a name, so avParam is used as is. A list of parameter arrays
        ' wrapped once more arrives as avParam = {{p1, p2}}, where avParam(0)(0) is an array, so
        ' the outer layer is peeled off. A single Object() passed directly becomes the ParamArray
        ' itself, and the add-parameters step below handles that case.
        If IsArray(avParam) Then
            If UBound(avParam) > -1 Then
                If IsArray(avParam(0)) Then
                    If UBound(avParam(0)) > -1 Then
                        If IsArray(avParam(0)(0)) Then
                            varParams = avParam(0)
                        Else
                            varParams = avParam
                        End If
                    Else
                        varParams = avParam
                    End If
                Else
                    varParams = avParam
                End If
            Else
                varParams = avParam
            End If
        Else
            varParams = avParam
        End If

        oCmd = New CommandClass

        With oCmd

            ' Inside a caller's transaction the command borrows TransactionHelper.Connection, and
            ' bUserTrans stops the cleanup from closing it; otherwise a connection is opened here
            ' and owned by this call.
            If Not (TypeOf (oDBConnection) Is TransactionHelper) Then
                If oDBConnection Is Nothing OrElse oDBConnection = String.Empty Then
                    ' GetDatabaseType must run before DecryptString: it takes the string ByRef and
                    ' cuts off any ";TIMEOUT=n" suffix, raising lTimeout to n, so only the part
                    ' before the suffix is decrypted. Example: "abc;TIMEOUT=90" leaves "abc" and
                    ' an lTimeout of at least 90.
                    GetDatabaseType(sConnection)
                    oConnection = CreateConnection(DecryptString(sConnection))
                    .ActiveConnection = oConnection
                Else
                    GetDatabaseType(oDBConnection)
                    oConnection = CreateConnection(DecryptString(oDBConnection))
                    .ActiveConnection = oConnection
                End If

            Else
                bUserTrans = True
                msDatabaseType = CType(oDBConnection, TransactionHelper).DatabaseType
                .ActiveConnection = CType(oDBConnection, TransactionHelper).Connection
            End If

            ' Rewrites sSQL before it becomes CommandText: "||" becomes "+", and when a standalone
            ' UPPER word is found the UPPER text is removed, so "SELECT UPPER(name)" runs as
            ' "SELECT (name)".
            ParseStatement(sSQL)

            'set timeout value
            If lTimeout = 0 Then
                .CommandTimeout = .ActiveConnection.CommandTimeout
            Else
                ' A nonzero lTimeout applies to this command only and is cleared, so the next call
                ' falls back to the connection's CommandTimeout unless something sets lTimeout
                ' again.
                .CommandTimeout = lTimeout
                lTimeout = 0
            End If

            ' Client-side cursors let ExecuteOrGet detach the recordset from the connection, which
            ' is closed before the caller reads the recordset.
            .ActiveConnection.CursorLocation = CursorLocationEnum.adUseClient
            .CommandType = CommandTypeEnum.adCmdText
            .CommandText = sSQL

            'Add parameters ->
            If IsArray(varParams) Then
                ' Each parameter array is read as p(0) name, p(1) ADO data type, p(2) direction,
                ' p(3) size and p(4) value, with optional p(5) precision and p(6) scale; this is
                ' the layout ASPParmTOADOParm builds. A lone parameter array whose first element
                ' is not an array is wrapped so the loop sees a list of one.
                If UBound(varParams) > -1 Then
                    If Not (IsArray(varParams(0))) Then
                        alParams = New Object() {varParams}
                    Else
                        alParams = varParams
                    End If

                    ' Add the parameters
                    nPos = -1

                    For Each p As Array In alParams
                        ' nPos counts entries so that .Parameters(nPos) below addresses the
                        ' parameter just appended for the same entry.
                        nPos += 1

                        'Null Zeroes Issue
                        If Not (IsNothing(p)) AndAlso (UBound(p) >= 3) Then
                            vValue = p(4)
                            ' A GUID value in the 36-character form without braces gets braces
                            ' added; values that already have braces (38 characters) and values of
                            ' other lengths pass unchanged.
                            If (p(1) = DataTypeEnum.adGUID AndAlso Not vValue Is Nothing AndAlso vValue.ToString.Length = 36) Then
                                vValue = "{" & vValue.ToString & "}"
                            End If

                            ' Size rules: a positive p(3) is passed as given. Missing, DBNull,
                            ' zero or negative sizes are replaced by 1 when CheckNumber finds the
                            ' type code at or above 200, and by 0 otherwise. Example: type 200
                            ' with size 0 is created with size 1; a type below 200 with size 0
                            ' gets size 0.
                            If Not (TypeOf (p(3)) Is System.Reflection.Missing) Then
                                If Not (IsDBNull(p(3))) Then
                                    If (CInt(p(3)) > 0) Then
                                        ' Data type 131 with a positive size: a DBNull value is
                                        ' created as adDouble carrying the NULL. Otherwise the
                                        ' value is converted by ToNumeric, and for a seven-element
                                        ' array Precision and NumericScale are set from p(5) and
                                        ' p(6). Example: {"@amt", 131, dir, 19, "12.50", 18, 2}
                                        ' sends 12.5D with precision 18 and scale 2.
                                        If (p(1) = 131) Then
                                            If IsDBNull(vValue) Then
                                                .Parameters.Append(.CreateParameter(p(0), DataTypeEnum.adDouble, p(2), p(3), vValue))
                                            Else
                                                .Parameters.Append(.CreateParameter(p(0), p(1), p(2), p(3), ToNumeric(vValue)))
                                                If (UBound(p) = 6) Then
                                                    .Parameters(nPos).Precision = CShort(p(5))
                                                    .Parameters(nPos).NumericScale = CShort(p(6))
                                                End If
                                            End If

                                        Else
                                            .Parameters.Append(.CreateParameter(p(0), p(1), p(2), p(3), vValue))
                                        End If
                                    Else
                                        If CheckNumber(p(1), 200) Then
                                            .Parameters.Append(.CreateParameter(p(0), p(1), p(2), 1, vValue))
                                        Else
                                            .Parameters.Append(.CreateParameter(p(0), p(1), p(2), 0, vValue))
                                        End If
                                    End If
                                Else
                                    If CheckNumber(p(1), 200) Then
                                        .Parameters.Append(.CreateParameter(p(0), p(1), p(2), 1, vValue))
                                    Else
                                        .Parameters.Append(.CreateParameter(p(0), p(1), p(2), 0, vValue))
                                    End If
                                End If
                            Else
                                If CheckNumber(p(1), 200) Then
                                    .Parameters.Append(.CreateParameter(p(0), p(1), p(2), 1, vValue))
                                Else
                                    .Parameters.Append(.CreateParameter(p(0), p(1), p(2), 0, vValue))
                                End If

                            End If
                        Else
                            ' Arrays with three or fewer elements carry no size or value; passing
                            ' Reflection.Missing.Value to the COM call leaves the value argument
                            ' omitted.
                            If Not IsNothing(p) Then
                                .Parameters.Append(.CreateParameter(p(0), p(1), p(2), 0, System.Reflection.Missing.Value))
                            End If
                        End If

                    Next
                End If
            End If

            ' Execute-only mode is chosen only by the ConnectionWrapper unwrapping above; every
            ' other caller gets a detached recordset.
            MainExecute = ExecuteOrGet(oCmd, bExecuteOnly)

            'Delete Parameters ->
            If (UBound(varParams) > -1) Then
                If UBound(alParams) > -1 Then
                    For nPos = LBound(alParams) To UBound(alParams)
                        If Not (IsNothing(alParams(nPos))) Then
                            If IsArray(alParams(nPos)) Then
                                .Parameters.Delete(alParams(nPos)(0))
                            End If
                        End If
                    Next
                End If
            End If
        End With

        ' The command is detached before the connection is closed below.
        oCmd.ActiveConnection = Nothing

BailLessOut:

        ' Only a connection opened by this call is closed; a TransactionHelper connection stays
        ' open for the caller.
        If Not bUserTrans Then
            CloseConnection(oConnection)
        End If

        ' For a COM command, ReleaseComObject is repeated until the count reaches zero, so that it is
        ' freed now rather than at garbage collection.
        Do
            ' A command that is not a COM object gives 0 and leaves the loop at once.
            Dim cr = If(Runtime.InteropServices.Marshal.IsComObject(oCmd), Runtime.InteropServices.Marshal.ReleaseComObject(oCmd), 0)
            If cr <= 0 Then Exit Do
        Loop
        oCmd = Nothing

        Exit Function

NoGood:
        ' In the transaction path oConnection is still Nothing, so CloseConnection does nothing
        ' and the caller's connection is not closed by a failure either.
        CloseConnection(oConnection)

        If Err.Number Then
            ' RaiseErrorToEventLog is called with its default argument, so it logs and then throws
            ' a System.Exception carrying the source, number, description and stack text; the
            ' caller never receives a result from this path.
            Call RaiseErrorToEventLog()
        End If

        oCmd = Nothing
    End Function

    ''' <summary>
    ''' In execute-only mode Command.Execute runs the statement and writes the affected-row count
    ''' into lRecordsAffected. Otherwise a client-side, static, read-only recordset is opened on the
    ''' command, with the command's own CommandType as the options argument. It is then disconnected
    ''' so it stays readable after the calling method closes the connection.
    ''' </summary>
    Private Function ExecuteOrGet(aCommand As Command, executeOnly As Boolean) As Recordset
        If executeOnly Then
            lRecordsAffected = 0
            ExecuteOrGet = aCommand.Execute(lRecordsAffected)
        Else
            ExecuteOrGet = New Recordset
            ExecuteOrGet.CursorLocation = CursorLocationEnum.adUseClient
            ExecuteOrGet.Open(aCommand, , CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly, aCommand.CommandType)
            Try
                ' the assumption here is that the recordset is still open, there is one that reads
                ' beyond the edge.
                If ExecuteOrGet.State Then
                    ' A statement that returns no rows leaves the recordset closed, so it is
                    ' detached only when State is nonzero, and the Try swallows anything raised
                    ' while detaching.
                    ExecuteOrGet.ActiveConnection = Nothing
                End If
            Catch e As Exception
                '  ExecuteOrGet not opened, so no issue with disconnecting from the connection.
            End Try

        End If

    End Function

    ''' <summary>
    ''' Same connection, timeout and cleanup path as MainExecute, but for a stored procedure. The
    ''' name is not rewritten by ParseStatement, a ConnectionWrapper is not unwrapped, and the
    ''' result is always opened as a detached recordset. An empty procedure name returns Nothing.
    ''' </summary>
    Public Function MainExecuteSP(oDBConnection As Object, sConnection As String, bMTS As Boolean, sStoredProcedure As String, ParamArray avParam() As Object) As ADODB.Recordset
        On Error GoTo NoGood

        Dim oCmd As ADODB.Command
        Dim nPos As Short
        Dim sTempParams() As Object = New Object() {}
        Dim vValue As Object
        Dim oConnection As ADODB.Connection = Nothing
        Dim bUseTrans = False

        MainExecuteSP = Nothing
        If Len(sStoredProcedure) = 0 Then
            Exit Function

        End If
        ' avParam comes into this code as a double array on the ASP side
        '   The first element of double array gets passed in here as an array.
        '   We need to check to see if we are here with a single or double array
        '   then make sure we do our works one the correct data.
        If IsArray(avParam) Then
            ' Unlike MainExecute, the single-array case is wrapped here: when avParam(0) is not an
            ' array, avParam itself is one parameter and becomes a list of one. When avParam(0) is
            ' an empty array, sTempParams stays empty and no parameters are added.
            If UBound(avParam) > -1 Then
                If Not (IsArray(avParam(0))) Then
                    sTempParams = New Object() {avParam}
                Else
                    If UBound(avParam(0)) > -1 Then
                        If IsArray(avParam(0)(0)) Then
                            sTempParams = avParam(0)
                        Else
                            sTempParams = avParam
                        End If
                    End If
                End If
            Else
                sTempParams = avParam
            End If
        Else
            sTempParams = avParam
        End If



        oCmd = New CommandClass

        With oCmd
            If Not (TypeOf (oDBConnection) Is TransactionHelper) Then
                If oDBConnection Is Nothing OrElse oDBConnection = String.Empty Then
                    GetDatabaseType(sConnection)
                    oConnection = CreateConnection(DecryptString(sConnection))
                    .ActiveConnection = oConnection
                Else
                    GetDatabaseType(oDBConnection)
                    oConnection = CreateConnection(DecryptString(oDBConnection))
                    .ActiveConnection = oConnection
                End If
            Else
                bUseTrans = True
                msDatabaseType = CType(oDBConnection, TransactionHelper).DatabaseType
                .ActiveConnection = CType(oDBConnection, TransactionHelper).Connection
            End If
            'set timeout value
            If lTimeout = 0 Then
                .CommandTimeout = .ActiveConnection.CommandTimeout
            Else
                .CommandTimeout = lTimeout
                lTimeout = 0
            End If

            .ActiveConnection.CursorLocation = CursorLocationEnum.adUseClient
            .CommandType = CommandTypeEnum.adCmdStoredProc
            .CommandText = sStoredProcedure

            'Add parameters ->
            If IsArray(sTempParams) Then
                If UBound(sTempParams) > -1 Then
                    For nPos = LBound(sTempParams) To UBound(sTempParams)
                        ' Each entry must be an array; a Nothing entry raises an error and ends in
                        ' the NoGood handler. The value, GUID and size handling below follows the
                        ' same rules as MainExecute.
                        If (UBound(sTempParams(nPos)) >= 3) Then
                            vValue = sTempParams(nPos)(4)

                            If (sTempParams(nPos)(1) = DataTypeEnum.adGUID AndAlso Not vValue Is Nothing AndAlso vValue.ToString.Length = 36) Then
                                vValue = "{" & vValue.ToString & "}"
                            End If

                            If Not (TypeOf (sTempParams(nPos)(3)) Is System.Reflection.Missing) Then
                                If Not (IsDBNull(sTempParams(nPos)(3))) Then
                                    If (CInt(sTempParams(nPos)(3)) > 0) Then
                                        If (sTempParams(nPos)(1) = 131) Then
                                            If IsDBNull(vValue) Then
                                                .Parameters.Append(.CreateParameter(sTempParams(nPos)(0), DataTypeEnum.adDouble, sTempParams(nPos)(2), sTempParams(nPos)(3), vValue))
                                            Else
                                                .Parameters.Append(.CreateParameter(sTempParams(nPos)(0), sTempParams(nPos)(1), sTempParams(nPos)(2), sTempParams(nPos)(3), ToNumeric(vValue)))
                                                If (UBound(sTempParams(nPos)) = 6) Then
                                                    .Parameters(nPos).Precision = CShort(sTempParams(nPos)(5))
                                                    .Parameters(nPos).NumericScale = CShort(sTempParams(nPos)(6))
                                                End If
                                            End If

                                        Else
                                            .Parameters.Append(.CreateParameter(sTempParams(nPos)(0), sTempParams(nPos)(1), sTempParams(nPos)(2), sTempParams(nPos)(3), vValue))
                                        End If
                                    Else
                                        If CheckNumber(sTempParams(nPos)(1), 200) Then
                                            .Parameters.Append(.CreateParameter(sTempParams(nPos)(0), sTempParams(nPos)(1), sTempParams(nPos)(2), 1, vValue))
                                        Else
                                            .Parameters.Append(.CreateParameter(sTempParams(nPos)(0), sTempParams(nPos)(1), sTempParams(nPos)(2), 0, vValue))
                                        End If
                                    End If
                                Else
                                    If CheckNumber(sTempParams(nPos)(1), 200) Then
                                        .Parameters.Append(.CreateParameter(sTempParams(nPos)(0), sTempParams(nPos)(1), sTempParams(nPos)(2), 1, vValue))
                                    Else
                                        .Parameters.Append(.CreateParameter(sTempParams(nPos)(0), sTempParams(nPos)(1), sTempParams(nPos)(2), 0, vValue))
                                    End If
                                End If
                            Else
                                If CheckNumber(sTempParams(nPos)(1), 200) Then
                                    .Parameters.Append(.CreateParameter(sTempParams(nPos)(0), sTempParams(nPos)(1), sTempParams(nPos)(2), 1, vValue))
                                Else
                                    .Parameters.Append(.CreateParameter(sTempParams(nPos)(0), sTempParams(nPos)(1), sTempParams(nPos)(2), 0, vValue))
                                End If

                            End If
                        Else
                            ' Entries with three or fewer elements are appended with size 0 and
                            ' the value argument omitted.
                            .Parameters.Append(.CreateParameter(sTempParams(nPos)(0), sTempParams(nPos)(1), sTempParams(nPos)(2), 0, System.Reflection.Missing.Value))
                        End If
                    Next
                End If
            End If

            ' lRecordsAffected is cleared because this path never fills it; ExecuteOrGet is called
            ' with executeOnly False.
            lRecordsAffected = 0
            MainExecuteSP = ExecuteOrGet(oCmd, False)

            'Delete Parameters ->
            If UBound(avParam) > -1 Then
                If UBound(sTempParams) > -1 Then
                    For nPos = LBound(sTempParams) To UBound(sTempParams)
                        .Parameters.Delete(sTempParams(nPos)(0))
                    Next
                End If
            End If

        End With

        oCmd.ActiveConnection = Nothing

BailLessOut:

        If Not bUseTrans Then
            CloseConnection(oConnection)
        End If

        Do
            Dim cr = If(Runtime.InteropServices.Marshal.IsComObject(oCmd), Runtime.InteropServices.Marshal.ReleaseComObject(oCmd), 0)
            If cr <= 0 Then Exit Do
        Loop
        oCmd = Nothing

        Exit Function

NoGood:
        CloseConnection(oConnection)

        If Err.Number Then
            Call RaiseErrorToEventLog()
        End If

        oCmd = Nothing


    End Function

    Public Function MainExecuteSPParams(oDBConnection As Object, sConnection As String, bMTS As Boolean, sStoredProcedure As String, ByRef vReturnOutput As Object, ParamArray avParam() As Object) As ADODB.Recordset
        On Error GoTo NoGood

        Dim oCmd As ADODB.Command
        Dim nPos As Short
        Dim nOutputPos As Short
        Dim vTempOut()
        Dim vNewTemp()
        Dim vValue As Object = String.Empty
        Dim oConnection As ADODB.Connection = Nothing
        Dim bUseTrans = False

        vNewTemp = New Object() {}
        MainExecuteSPParams = Nothing
        ' At least one parameter argument is required: avParam(0) is read before any check, and
        ' with none the error goes to NoGood and is rethrown. Otherwise the shape rules match
        ' MainExecuteSP.
        If Not (IsArray(avParam(0))) Then
            vNewTemp = New Object() {avParam}
        Else
            If UBound(avParam(0)) > -1 Then
                If IsArray(avParam(0)(0)) Then
                    vNewTemp = avParam(0)
                Else
                    vNewTemp = avParam
                End If
            End If
        End If
        If Len(sStoredProcedure) = 0 Then
            Exit Function

        End If

        oCmd = New CommandClass

        With oCmd
            If Not (TypeOf (oDBConnection) Is TransactionHelper) Then
                If oDBConnection Is Nothing OrElse oDBConnection = String.Empty Then
                    GetDatabaseType(sConnection)
                    oConnection = CreateConnection(DecryptString(sConnection))
                    .ActiveConnection = oConnection
                Else
                    GetDatabaseType(oDBConnection)
                    oConnection = CreateConnection(DecryptString(oDBConnection))
                    .ActiveConnection = oConnection
                End If

            Else
                bUseTrans = True
                msDatabaseType = CType(oDBConnection, TransactionHelper).DatabaseType
                .ActiveConnection = CType(oDBConnection, TransactionHelper).Connection
            End If
            'set timeout value
            If lTimeout = 0 Then
                .CommandTimeout = .ActiveConnection.CommandTimeout
            Else
                .CommandTimeout = lTimeout
                lTimeout = 0
            End If

            .ActiveConnection.CursorLocation = CursorLocationEnum.adUseClient
            .CommandType = CommandTypeEnum.adCmdStoredProc
            .CommandText = sStoredProcedure

            'Add parameters ->
            nOutputPos = 0
            If UBound(vNewTemp) > -1 Then
                For nPos = LBound(vNewTemp) To UBound(vNewTemp)
                    ' Output entries get Reflection.Missing as their value. For type 131 with a
                    ' positive size, the size is passed as 0 and Precision and NumericScale come
                    ' from elements 5 and 6 of a seven-element array. Other types keep a positive
                    ' size, and zero, missing or DBNull sizes become 0.
                    If vNewTemp(nPos)(2) = ParameterDirectionEnum.adParamOutput Then
                        If (UBound(vNewTemp(nPos))) >= 3 Then
                            If Not (TypeOf (vNewTemp(nPos)(3)) Is System.Reflection.Missing) Then
                                If Not IsDBNull(vNewTemp(nPos)(3)) Then
                                    If CInt(vNewTemp(nPos)(3)) > 0 Then
                                        If (vNewTemp(nPos)(1) = 131) Then
                                            .Parameters.Append(.CreateParameter(vNewTemp(nPos)(0), vNewTemp(nPos)(1), vNewTemp(nPos)(2), 0, System.Reflection.Missing.Value))
                                            If (UBound(vNewTemp(nPos))) = 6 Then
                                                .Parameters(nPos).Precision = CShort(vNewTemp(nPos)(5))
                                                .Parameters(nPos).NumericScale = CShort(vNewTemp(nPos)(6))
                                            End If
                                        Else
                                            .Parameters.Append(.CreateParameter(vNewTemp(nPos)(0), vNewTemp(nPos)(1), vNewTemp(nPos)(2), vNewTemp(nPos)(3), System.Reflection.Missing.Value))
                                        End If
                                    Else
                                        .Parameters.Append(.CreateParameter(vNewTemp(nPos)(0), vNewTemp(nPos)(1), vNewTemp(nPos)(2), 0, System.Reflection.Missing.Value))
                                    End If
                                Else
                                    .Parameters.Append(.CreateParameter(vNewTemp(nPos)(0), vNewTemp(nPos)(1), vNewTemp(nPos)(2), 0, System.Reflection.Missing.Value))
                                End If
                            Else
                                .Parameters.Append(.CreateParameter(vNewTemp(nPos)(0), vNewTemp(nPos)(1), vNewTemp(nPos)(2), 0, System.Reflection.Missing.Value))
                            End If
                        Else
                            .Parameters.Append(.CreateParameter(vNewTemp(nPos)(0), vNewTemp(nPos)(1), vNewTemp(nPos)(2), 0, System.Reflection.Missing.Value))
                        End If
                        ' Counts output entries so that vTempOut can be sized after execution.
                        nOutputPos += 1
                    ElseIf UBound(vNewTemp(nPos)) >= 3 Then
                        vValue = vNewTemp(nPos)(4)

                        If (vNewTemp(nPos)(1) = DataTypeEnum.adGUID AndAlso Not vValue Is Nothing AndAlso vValue.ToString.Length = 36) Then
                            vValue = "{" & vValue.ToString & "}"
                        End If

                        If Not (TypeOf (vNewTemp(nPos)(3)) Is System.Reflection.Missing) Then
                            If Not (IsDBNull(vNewTemp(nPos)(3))) Then
                                If (CInt(vNewTemp(nPos)(3)) > 0) Then
                                    If (vNewTemp(nPos)(1) = 131) Then
                                        If IsDBNull(vValue) Then
                                            .Parameters.Append(.CreateParameter(vNewTemp(nPos)(0), DataTypeEnum.adDouble, vNewTemp(nPos)(2), vNewTemp(nPos)(3), vValue))
                                        Else
                                            .Parameters.Append(.CreateParameter(vNewTemp(nPos)(0), vNewTemp(nPos)(1), vNewTemp(nPos)(2), vNewTemp(nPos)(3), ToNumeric(vValue)))
                                            If (UBound(vNewTemp(nPos))) = 6 Then
                                                .Parameters(nPos).Precision = CShort(vNewTemp(nPos)(5))
                                                .Parameters(nPos).NumericScale = CShort(vNewTemp(nPos)(6))
                                            End If
                                        End If
                                    Else
                                        .Parameters.Append(.CreateParameter(vNewTemp(nPos)(0), vNewTemp(nPos)(1), vNewTemp(nPos)(2), vNewTemp(nPos)(3), vValue))
                                    End If
                                Else
                                    If CheckNumber(vNewTemp(nPos)(1), 200) Then
                                        .Parameters.Append(.CreateParameter(vNewTemp(nPos)(0), vNewTemp(nPos)(1), vNewTemp(nPos)(2), 1, vValue))
                                    Else
                                        .Parameters.Append(.CreateParameter(vNewTemp(nPos)(0), vNewTemp(nPos)(1), vNewTemp(nPos)(2), 0, vValue))
                                    End If
                                End If
                            Else
                                If CheckNumber(vNewTemp(nPos)(1), 200) Then
                                    .Parameters.Append(.CreateParameter(vNewTemp(nPos)(0), vNewTemp(nPos)(1), vNewTemp(nPos)(2), 1, vValue))
                                Else
                                    .Parameters.Append(.CreateParameter(vNewTemp(nPos)(0), vNewTemp(nPos)(1), vNewTemp(nPos)(2), 0, vValue))
                                End If

                            End If
                        Else
                            If CheckNumber(vNewTemp(nPos)(1), 200) Then
                                .Parameters.Append(.CreateParameter(vNewTemp(nPos)(0), vNewTemp(nPos)(1), vNewTemp(nPos)(2), 1, vValue))
                            Else
                                .Parameters.Append(.CreateParameter(vNewTemp(nPos)(0), vNewTemp(nPos)(1), vNewTemp(nPos)(2), 0, vValue))
                            End If

                        End If
                    Else
                        .Parameters.Append(.CreateParameter(vNewTemp(nPos)(0), vNewTemp(nPos)(1), vNewTemp(nPos)(2), 0, System.Reflection.Missing.Value))
                    End If
                Next
            End If

            lRecordsAffected = 0
            MainExecuteSPParams = ExecuteOrGet(oCmd, False)
            ' With no output entries this is ReDim vTempOut(-1), an empty array, so vReturnOutput
            ' is still an array.
            ReDim vTempOut(nOutputPos - 1)
            nOutputPos = 0
            If UBound(vNewTemp) > -1 Then
                For nPos = LBound(vNewTemp) To UBound(vNewTemp)
                    If vNewTemp(nPos)(2) = ParameterDirectionEnum.adParamOutput Then
                        ' Each entry appended exactly one parameter, in order, so
                        ' .Parameters(nPos) is the parameter built from vNewTemp(nPos).
                        vTempOut(nOutputPos) = New Object() {vNewTemp(nPos)(0), .Parameters(nPos).Value}
                        nOutputPos += 1
                    End If
                Next
            End If
            vReturnOutput = vTempOut

            'Delete Parameters ->
            If UBound(vNewTemp) > -1 Then
                For nPos = LBound(vNewTemp) To UBound(vNewTemp)
                    ' Parameters are removed by name only after the output values have been copied
                    ' out, since those values are read from the same collection by position.
                    .Parameters.Delete(vNewTemp(nPos)(0))
                Next
            End If

        End With

        oCmd.ActiveConnection = Nothing

BailLessOut:

        If Not bUseTrans Then
            CloseConnection(oConnection)
        End If

        ' Releases the command's COM references; the release loop and the transaction handling
        ' match MainExecute.
        Do
            Dim cr = If(Runtime.InteropServices.Marshal.IsComObject(oCmd), Runtime.InteropServices.Marshal.ReleaseComObject(oCmd), 0)
            If cr <= 0 Then Exit Do
        Loop

        Exit Function

NoGood:
        CloseConnection(oConnection)

        If Err.Number Then
            Call RaiseErrorToEventLog()
        End If

        oCmd = Nothing
    End Function

    ''' <summary>
    ''' Builds input parameter arrays from caller arrays of three, four or six elements, told apart
    ''' by a UBound of 2, 3 or anything else. The output is {name, type, adParamInput, size, value},
    ''' plus elements 4 and 5 when the input has six elements. adDate is changed to adDBTimeStamp in
    ''' the caller's own inner array as well as in the output. vASPParm(0) must be an Object() of
    ''' arrays.
    ''' </summary>
    Public Function ASPParmTOADOParm2(ParamArray vASPParm() As Object) As Object
        ' S.P.'s are 3D arrays so we need a 3D temp var to manipulate,
        ' The ISAMAT VB routine for a 3D array doesn't currently work so I use
        ' 	the smaller 2D version to get the next dimention
        '	the last parameter is the array that contains the size of the string of numbers
        Dim vbStrSize As Object()

        Dim TempData4() As Object
        Dim numParm As Short

        vbStrSize = CType(vASPParm(0), Object())
        ReDim TempData4(UBound(vbStrSize))
        For numParm = LBound(vbStrSize) To UBound(vbStrSize)
            If vbStrSize(numParm)(1) = DataTypeEnum.adDate Then
                vbStrSize(numParm)(1) = DataTypeEnum.adDBTimeStamp
            End If
            ' Three elements, {name, type, value}: the size is the value's length when CheckNumber
            ' accepts the value against 200 (text longer than 20 characters, or a number of 200 or
            ' more), with 1 for a zero length; otherwise the size is Nothing. Nothing, DBNull and
            ' empty values never pass CheckNumber, so they also get Nothing. Example: "12345"
            ' gives size 5, "Smith" gives Nothing.
            If UBound(vbStrSize(numParm)) = 2 Then
                If IsNothing(vbStrSize(numParm)(2)) OrElse IsDBNull(vbStrSize(numParm)(2)) OrElse vbStrSize(numParm)(2).Equals(String.Empty) Then
                    If CheckNumber(vbStrSize(numParm)(2), 200) Then
                        TempData4(numParm) = New Object() {vbStrSize(numParm)(0), vbStrSize(numParm)(1), ParameterDirectionEnum.adParamInput, 1, vbStrSize(numParm)(2)}
                    Else
                        TempData4(numParm) = New Object() {vbStrSize(numParm)(0), vbStrSize(numParm)(1), ParameterDirectionEnum.adParamInput, Nothing, vbStrSize(numParm)(2)}
                    End If

                ElseIf CheckNumber(vbStrSize(numParm)(2), 200) Then
                    TempData4(numParm) = New Object() {vbStrSize(numParm)(0), vbStrSize(numParm)(1), ParameterDirectionEnum.adParamInput, IIf(Len(vbStrSize(numParm)(2)) = 0, 1, Len(vbStrSize(numParm)(2))), vbStrSize(numParm)(2)}
                Else
                    TempData4(numParm) = New Object() {vbStrSize(numParm)(0), vbStrSize(numParm)(1), ParameterDirectionEnum.adParamInput, Nothing, vbStrSize(numParm)(2)}
                End If
            Else
                ' Four elements, {name, type, size, value}: when CheckNumber accepts the value,
                ' its length replaces the given size; otherwise a numeric size is kept, and an
                ' empty, DBNull, missing or non-numeric size becomes Nothing. Example: {"@name",
                ' 200, 50, "abc"} keeps 50; {"@code", 200, 10, "123456789012345678901234"} gets 24
                ' because the text is longer than 20 characters.
                If UBound(vbStrSize(numParm)) = 3 Then
                    If Not (TypeOf (vbStrSize(numParm)(2)) Is System.Reflection.Missing) Then
                        If IsNothing(vbStrSize(numParm)(2)) OrElse IsDBNull(vbStrSize(numParm)(2)) OrElse vbStrSize(numParm)(2).Equals(String.Empty) OrElse Not (IsNumeric(vbStrSize(numParm)(2))) Then
                            If CheckNumber(vbStrSize(numParm)(3), 200) Then
                                TempData4(numParm) = New Object() {vbStrSize(numParm)(0), vbStrSize(numParm)(1), ParameterDirectionEnum.adParamInput, IIf(Len(vbStrSize(numParm)(3)) = 0, 1, Len(vbStrSize(numParm)(3))), vbStrSize(numParm)(3)}
                            Else
                                TempData4(numParm) = New Object() {vbStrSize(numParm)(0), vbStrSize(numParm)(1), ParameterDirectionEnum.adParamInput, Nothing, vbStrSize(numParm)(3)}
                            End If
                        ElseIf CheckNumber(vbStrSize(numParm)(3), 200) Then
                            TempData4(numParm) = New Object() {vbStrSize(numParm)(0), vbStrSize(numParm)(1), ParameterDirectionEnum.adParamInput, IIf(Len(vbStrSize(numParm)(3)) = 0, 1, Len(vbStrSize(numParm)(3))), vbStrSize(numParm)(3)}
                        Else
                            TempData4(numParm) = New Object() {vbStrSize(numParm)(0), vbStrSize(numParm)(1), ParameterDirectionEnum.adParamInput, vbStrSize(numParm)(2), vbStrSize(numParm)(3)}
                        End If
                    ElseIf CheckNumber(vbStrSize(numParm)(3), 200) Then
                        TempData4(numParm) = New Object() {vbStrSize(numParm)(0), vbStrSize(numParm)(1), ParameterDirectionEnum.adParamInput, IIf(Len(vbStrSize(numParm)(3)) = 0, 1, Len(vbStrSize(numParm)(3))), vbStrSize(numParm)(3)}
                    Else
                        TempData4(numParm) = New Object() {vbStrSize(numParm)(0), vbStrSize(numParm)(1), ParameterDirectionEnum.adParamInput, Nothing, vbStrSize(numParm)(3)}
                    End If
                Else
                    ' Any other length is treated as six elements, {name, type, size, value,
                    ' precision, scale}: the size follows the four-element rules and elements 4
                    ' and 5 are copied to the end of the output.
                    If Not (TypeOf (vbStrSize(numParm)(2)) Is System.Reflection.Missing) Then
                        If IsNothing(vbStrSize(numParm)(2)) OrElse IsDBNull(vbStrSize(numParm)(2)) OrElse vbStrSize(numParm)(2).Equals(String.Empty) OrElse Not (IsNumeric(vbStrSize(numParm)(2))) Then
                            If CheckNumber(vbStrSize(numParm)(3), 200) Then
                                TempData4(numParm) = New Object() {vbStrSize(numParm)(0), vbStrSize(numParm)(1), ParameterDirectionEnum.adParamInput, IIf(Len(vbStrSize(numParm)(3)) = 0, 1, Len(vbStrSize(numParm)(3))), vbStrSize(numParm)(3), vbStrSize(numParm)(4), vbStrSize(numParm)(5)}
                            Else
                                TempData4(numParm) = New Object() {vbStrSize(numParm)(0), vbStrSize(numParm)(1), ParameterDirectionEnum.adParamInput, Nothing, vbStrSize(numParm)(3), vbStrSize(numParm)(4), vbStrSize(numParm)(5)}
                            End If
                        ElseIf CheckNumber(vbStrSize(numParm)(3), 200) Then
                            TempData4(numParm) = New Object() {vbStrSize(numParm)(0), vbStrSize(numParm)(1), ParameterDirectionEnum.adParamInput, IIf(Len(vbStrSize(numParm)(3)) = 0, 1, Len(vbStrSize(numParm)(3))), vbStrSize(numParm)(3), vbStrSize(numParm)(4), vbStrSize(numParm)(5)}
                        Else
                            TempData4(numParm) = New Object() {vbStrSize(numParm)(0), vbStrSize(numParm)(1), ParameterDirectionEnum.adParamInput, vbStrSize(numParm)(2), vbStrSize(numParm)(3), vbStrSize(numParm)(4), vbStrSize(numParm)(5)}
                        End If
                    ElseIf CheckNumber(vbStrSize(numParm)(3), 200) Then
                        TempData4(numParm) = New Object() {vbStrSize(numParm)(0), vbStrSize(numParm)(1), ParameterDirectionEnum.adParamInput, IIf(Len(vbStrSize(numParm)(3)) = 0, 1, Len(vbStrSize(numParm)(3))), vbStrSize(numParm)(3), vbStrSize(numParm)(4), vbStrSize(numParm)(5)}
                    Else
                        TempData4(numParm) = New Object() {vbStrSize(numParm)(0), vbStrSize(numParm)(1), ParameterDirectionEnum.adParamInput, Nothing, vbStrSize(numParm)(3), vbStrSize(numParm)(4), vbStrSize(numParm)(5)}
                    End If
                End If
            End If

        Next
        ' Return updated ASPParm
        ASPParmTOADOParm2 = TempData4

    End Function

    Public Function ASPParmTOADOParm(ParamArray vASPParm() As Object) As Object
        Dim convertedParams As New List(Of Array)
        Dim TempCommander As New CommandClass
        Dim parameters As Object()

        parameters = vASPParm(0)

        ' For Each ... As Array casts every element, so vASPParm(0) must be an array whose entries
        ' are arrays or Nothing.
        For Each Param As Array In parameters
            If Not (Param Is Nothing) Then
                If (Param(1) = DataTypeEnum.adDate) Then
                    Param(1) = DataTypeEnum.adDBTimeStamp
                End If

                Dim paramSize As Integer = Param.Length
                If paramSize <> 3 AndAlso paramSize <> 4 AndAlso paramSize <> 6 Then
                    Throw New ArgumentException("Incorrect specification of SQL parameter.  Number of elements must be 3, 4, or 6.")
                Else
                    Dim theParameter As New List(Of Object)
                    If paramSize > 4 Then
                        theParameter.Capacity = 7
                    Else : theParameter.Capacity = 5
                    End If

                    theParameter.Add(Param(0)) 'Parameter Name
                    theParameter.Add(Param(1)) 'Parameter Data Type
                    theParameter.Add(ADODB.ParameterDirectionEnum.adParamInput) 'Parameter Direction

                    'Parameter Value Size
                    Dim valueSize As Object = Nothing
                    Dim value As Object = Nothing
                    ' A three-element array has no size, so the size is derived from the value;
                    ' otherwise element 2 is the size and element 3 the value.
                    If (paramSize = 3) Then
                        value = Param(2)
                        valueSize = GetValueSize(value)
                    Else
                        value = Param(3)
                        valueSize = ReadOrGetValueSize(Param(2), value)
                    End If
                    theParameter.Add(valueSize) 'Parameter Size
                    theParameter.Add(value)

                    'Parameter Precision and Numeric Scale
                    If (paramSize > 4) Then
                        theParameter.Add(Param(4))
                        theParameter.Add(Param(5))
                    End If

                    convertedParams.Add(theParameter.ToArray)
                End If
            End If
        Next

        Return convertedParams.ToArray
    End Function

    ''' <summary>
    ''' Size derived from a value: Nothing and empty strings give 1, Reflection.Missing gives
    ''' Nothing, and anything else gives Len, with Nothing if Len fails. For a string Len is its
    ''' character count, so "Smith" gives 5.
    ''' </summary>
    Private Function GetValueSize(ByVal theValue As Object) As Object
        If theValue Is Nothing Then
            Return 1
        ElseIf TypeOf theValue Is Reflection.Missing Then
            Return Nothing
        ElseIf TypeOf theValue Is String AndAlso String.IsNullOrEmpty(theValue) Then
            Return 1
        Else
            Try
                Return Len(theValue)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' An explicit size is returned as given, with two exceptions: Nothing or Missing yields
    ''' GetValueSize(0), and the Integer 0 yields 1. Object.Equals needs the same boxed type, so a
    ''' Short 0 or the string "0" is not matched and passes through unchanged.
    ''' </summary>
    Private Function ReadOrGetValueSize(ByVal sizeObj As Object, ByVal valueObj As Object) As Object
        If (sizeObj Is Nothing) OrElse (TypeOf sizeObj Is Reflection.Missing) Then
            Return GetValueSize(0)
        ElseIf (Object.Equals(sizeObj, 0)) Then 'This logic is not clear from what VB code is trying to achieve.
            Return 1
        Else
            Return sizeObj
        End If
    End Function

    ''' <summary>
    ''' True when inObj is text longer than 20 characters, or a non-empty value that IsNumeric
    ''' accepts and that is at least validateNum. Nothing, Missing, empty strings and non-numeric
    ''' text give False, and so does any exception from the late-bound comparison. Callers use it
    ''' both on type codes and on values. Example with 200: "250" and 250 give True; "150" and "abc"
    ''' give False.
    ''' </summary>
    Private Function CheckNumber(inObj As Object, validateNum As Integer) As Boolean
        Try
            If TypeOf inObj Is String AndAlso Len(inObj) > 20 Then
                Return True
            Else
                Return (Not (inObj Is Nothing) AndAlso Not (TypeOf (inObj) Is Reflection.Missing) _
                    AndAlso Not (TypeOf (inObj) Is String AndAlso String.IsNullOrEmpty(inObj)) _
                    AndAlso IsNumeric(inObj) AndAlso inObj >= validateNum)
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    '---------------------------------
    ' Module Parse Code
    '---------------------------------
    Public Sub ParseStatement(ByRef strSQL As String)

        Dim varString As Object
        Dim i As Short

        ' Each token is looked for case-insensitively, and its rewrite runs only when the token is
        ' present; "||" is handled before UPPER.
        varString = New Object() {"||", "Upper"}

        For i = 0 To UBound(varString)
            If InStr(1, strSQL, varString(i), CompareMethod.Text) > 0 Then
                Select Case i
                    Case 0
                        Call ParseDblPipe(strSQL)
                    Case 1
                        Call ParseUpper(strSQL)
                End Select
            End If
        Next

    End Sub

    ''' <summary>
    ''' Strips UPPER from the SQL while leaving its parentheses. Once CheckWord finds one standalone
    ''' occurrence, the Replace call removes every occurrence of the text UPPER in the string, in
    ''' any case, and the search restarts one character later. Example: "WHERE UPPER(a) = UPPER(b)"
    ''' becomes "WHERE (a) = (b)". Positions are Short, and an overflow or any other error is
    ''' cleared, leaving strSQL with the changes made so far.
    ''' </summary>
    Public Sub ParseUpper(ByRef strSQL As String)
        Dim iPos As Short
        Dim inext As Short

        On Error GoTo NoGood

        iPos = InStr(1, strSQL, UPPER, CompareMethod.Text)
        Do While iPos > 0
            If (CheckWord(strSQL, iPos, Len(UPPER))) Then
                strSQL = Replace(strSQL, UPPER, "", 1, -1, CompareMethod.Text)
                inext = iPos + 1
            Else
                inext = iPos + Len(UPPER)
            End If
            iPos = InStr(inext, strSQL, UPPER, CompareMethod.Text)
        Loop

        Exit Sub

NoGood:

        If Err.Number Then
            Call Err.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Rewrites the "||" concatenation operator as "+" everywhere in the string, including inside
    ''' quoted literals. Example: "a || b" becomes "a + b".
    ''' </summary>
    Public Sub ParseDblPipe(ByRef sSQL As String)
        sSQL = Replace(sSQL, "||", "+")
    End Sub

    ''' <summary>
    ''' Replaces Len(strFind) characters at the 1-based intStartPos with strRep, without searching.
    ''' Example: ("abcdef", "cd", "XY", 3) keeps Left 2, "ab", and Right 6 - (3 + 2 - 1) = 2, "ef",
    ''' giving "abXYef".
    ''' </summary>
    Public Function ReplaceString(ByRef strSourceString As String, ByRef strFind As Object, ByRef strRep As String, ByRef intStartPos As Short) As String

        Dim strLeft As String
        Dim strRight As String

        strLeft = Left(strSourceString, intStartPos - 1)
        strRight = Right(strSourceString, Len(strSourceString) - (intStartPos + Len(strFind) - 1))
        ReplaceString = strLeft & strRep & strRight

    End Function

    ''' <summary>
    ''' Counts occurrences of strRep, ignoring case, in the slice from intStartPos up to but not
    ''' including intEndPos. The tokens (, ), comma, { and } count wherever they appear; any other
    ''' token counts only where CheckWord finds it standalone, and a rejected hit moves the search
    ''' on by one character. Example: Count("f(a,b)", ",", 1, 7) looks at "f(a,b)" and returns 1.
    ''' </summary>
    Public Function Count(ByRef strSQL As String, ByRef strRep As String, ByRef intStartPos As Object, ByRef intEndPos As Object) As Short

        Dim strTemp As String
        Dim intFoundPos As Short
        Dim ii As Short
        Dim iTotal As Short

        strTemp = Mid(strSQL, intStartPos, intEndPos - intStartPos)
        ii = 1
        intFoundPos = InStr(ii, strTemp, strRep, CompareMethod.Text)
        While intFoundPos > 0
            If (strRep = "(" Or strRep = ")" Or strRep = "," Or strRep = "}" Or strRep = "{") Or (CheckWord(strTemp, intFoundPos, Len(strRep))) Then
                iTotal = iTotal + 1
                ii = intFoundPos + Len(strRep)
            Else
                ii = intFoundPos + 1
            End If
            intFoundPos = InStr(ii, strTemp, strRep, CompareMethod.Text)
        End While

        Count = iTotal

    End Function

    ''' <summary>
    ''' A word is standalone when the character before it is the start of the string or one of space
    ''' ( ) &lt; = , + - * / |, and the character after it is the end of the string or one of space
    ''' ( ) &lt; =. Example: in "x=UPPER(y)" the word at position 3 with length 5 has "=" before and
    ''' "(" after, so the result is True; in "SUPPER" the "S" before position 2 makes it False.
    ''' </summary>
    Public Function CheckWord(ByRef strSQL As String, ByRef intPos As Short, ByRef WordLen As Short) As Boolean

        Dim strTemp As String

        If intPos = 1 Then
            strTemp = " "
        Else
            strTemp = Mid(strSQL, intPos - 1, 1)
        End If

        If (strTemp <> " ") And (strTemp <> ")") And (strTemp <> "(") And (strTemp <> "<") And (strTemp <> "=") And (strTemp <> ",") And (strTemp <> "+") And (strTemp <> "-") And (strTemp <> "*") And (strTemp <> "/") And (strTemp <> "|") Then
            CheckWord = False
            Exit Function
        End If

        ' When the word ends at the last character, Mid past the end returns "", which the test
        ' below also accepts; the intPos = Len check only matters for a one-character word at the
        ' end.
        strTemp = IIf((intPos = Len(strSQL)), " ", Mid(strSQL, intPos + WordLen, 1))

        If (strTemp <> " ") And (strTemp <> ")") And (strTemp <> "(") And (strTemp <> "<") And (strTemp <> "=") And strTemp <> "" Then
            CheckWord = False
            Exit Function
        End If

        CheckWord = True


    End Function

    ''' <summary>
    ''' Always sets msDatabaseType to SQLSERVER and returns it; the rest adjusts lTimeout, which is
    ''' only raised here. The GlobalCommandTimeout application setting applies first when it is
    ''' larger. Then a ";TIMEOUT=" found in pConnStr, in any case, is cut off ByRef together with
    ''' everything after it, and the text after "=" up to the end applies when larger. Example: with
    ''' lTimeout 0, setting "30" and pConnStr "abc;TIMEOUT=90", the result is lTimeout 90 and
    ''' pConnStr "abc".
    ''' </summary>
    Public Function GetDatabaseType(ByRef pConnStr As Object) As String

        On Error GoTo BadErrHandle

        msDatabaseType = SQLSERVER

        GetDatabaseType = msDatabaseType


        Dim sTime As String
        sTime = ApplicationSettings.GetApplicationProperty("GlobalCommandTimeout")


        If Len(sTime) > 0 And sTime > lTimeout Then lTimeout = sTime


        Dim pConnstrTemp As String
        Dim timeOut As Short
        Dim pordnum As Short

        pConnstrTemp = pConnStr

        pordnum = InStr(1, UCase(pConnstrTemp), ";TIMEOUT=", CompareMethod.Text)

        If pordnum Then

            ' InStr gives the position of ";", and the nine characters of ";TIMEOUT=" put the
            ' value's first character at that position plus 9.
            timeOut = InStr(1, UCase(pConnstrTemp), ";TIMEOUT=", CompareMethod.Text) + 9

            timeOut = Mid(pConnstrTemp, timeOut)
            pConnStr = Left(pConnstrTemp, (pordnum - 1))

            If timeOut > lTimeout Then lTimeout = timeOut

        End If


        Exit Function

' Any conversion failure, such as text that cannot be compared as a number, lands here; Resume
' Next then continues with the statement after the one that failed.
BadErrHandle:
        msDatabaseType = SQLSERVER
        sTime = ""

        Resume Next
    End Function

    '
    ' Needed for stand alone calls from UI (RST files in UI)
    '
    ' Now used because of ADO Transaction, MTS installed transactions
    ' can use transaction strings and get properly pulled out by MTS on
    ' the commit.
    '
    Public Function DecryptString(vConnectionString As Object) As String

        ' Decrypts a connection string with the shared Crypto service after GenerateKey; an
        ' ADODB.Connection argument contributes its ConnectionString. Any error jumps to the empty
        ' handler, so the function returns Nothing instead of raising.
        On Error GoTo BadErrHandle

        Dim sCrypt As Albezo.CommonServices.ICPSecurity = New Albezo.CommonServices.Crypto
        sCrypt.GenerateKey("{CONNECTION-STRING-KEY-PLACEHOLDER}")

        ' ADO Connection object
        If TypeOf (vConnectionString) Is ADODB.Connection Then
            DecryptString = sCrypt.Decrypt(vConnectionString.ConnectionString)
        Else
            ' Connection string
            DecryptString = sCrypt.Decrypt(vConnectionString)
        End If

        Exit Function

BadErrHandle:

    End Function

    '
    '   Code to strip off the brackets when handling a XML/HTML Float type
    '   casting to a DECIMAL since we don't have an equivalent of a FLOAT
    '   data type in SQL Server
    '
    Public Function StripBracket(ByRef avParam As Object) As Object
        ' avParam comes into this code as a double array on the ASP side
        '   The first element of double array gets passed in here as an array.
        '   We need to check to see if we are here with a single or double array
        '   then make sure we do our works one the correct data.

        Dim nPos1 As Short
        Dim nPos2 As Short
        Dim Temp() As Object

        ' Removes "<" and ">" from the values of parameters whose type code is 8, 129, 130, 200,
        ' 201, 202 or 203; other types are skipped. Arrays with more than six elements hold the
        ' value at index 4, shorter ones at their last index. Array and DBNull values are left
        ' alone, as are parameters whose names start with XML or HTML in any case. Temp refers to
        ' the caller's array, so the inner arrays are changed in place and the same array is
        ' returned. Example: a value "<12,2>" becomes "12,2".
        Temp = avParam

        If UBound(Temp) > -1 Then
            For nPos1 = LBound(Temp) To UBound(Temp) Step 1
                '   Check for M$-Sequel Server numeric datatype
                Select Case CStr(Temp(nPos1)(1))
                    Case "8" ' needed for PPM ProjectSavings
                        'adCurrency
                    Case "129"
                        'adChar
                    Case "200"
                        'adVarChar
                    Case "201"
                        'adLongVarChar
                    Case "130"
                        ' adWChar
                    Case "202"
                        ' adVarWChar
                    Case "203" ' NEEDED FOR HOME PAGE == adLongVarWChar
                    Case Else
                        GoTo skip
                End Select
                '   Check for Oracle or empty or null values (which for now
                '     are not set - we pass nothing in SP call)
                ' NOTE: This is an UPPER BOUND CHECK to avoid PROC CALLS with
                '       < 5 params
                '		ie. like in ValidateUser/ValidateUserList'
                If UBound(Temp(nPos1)) > 5 Then
                    If Not (IsNothing(Temp(nPos1)(4))) And Not (IsArray(Temp(nPos1)(4))) And Not (IsDBNull(Temp(nPos1)(4))) Then
                        If UCase(Left(Temp(nPos1)(0), 3)) <> "XML" And UCase(Left(Temp(nPos1)(0), 4)) <> "HTML" Then
                            '   Rip all existing "<" and ">" which are around char strings
                            '   The most common one is the equivalent to the FLOAT datatype in
                            '   the context of our application which is to use the <n,2> precated
                            '   string.
                            Temp(nPos1)(4) = Replace(Temp(nPos1)(4), "<", "")
                            Temp(nPos1)(4) = Replace(Temp(nPos1)(4), ">", "")
                        End If
                    End If
                Else
                    nPos2 = UBound(Temp(nPos1))
                    '   This following check is to cover Oracle where there is no VarChar with bounds
                    '   but VarChar is the variable type
                    If Not (TypeOf (Temp(nPos1)(nPos2)) Is System.Reflection.Missing) Then
                        If Not (IsArray(Temp(nPos1)(nPos2))) Then
                            If Not (IsDBNull(Temp(nPos1)(nPos2))) Then
                                If UCase(Left(Temp(nPos1)(0), 3)) <> "XML" And UCase(Left(Temp(nPos1)(0), 4)) <> "HTML" Then
                                    Temp(nPos1)(nPos2) = Replace(Temp(nPos1)(nPos2), "<", "")
                                    Temp(nPos1)(nPos2) = Replace(Temp(nPos1)(nPos2), ">", "")
                                End If
                            End If
                        End If
                    End If
                End If
skip:
            Next
        End If

        StripBracket = Temp

    End Function

    '
    ' Format the string for SQL LIKE statement by adding the single character like '%'
    ' or '_' in front of them '|%' or '|_'.
    '
    ' The |% - if that value processed by formatting function then | is removed and % is used as
    '   a searching character. If you want to make a string '10% Dicize' as the value the add backslash
    '   before percent sign '10|% Discize'.
    '
    ' The |_ - the same as above above but _ is searching character.
    '

    Public Function FormatSQLLikeString(ch1sStr As String) As String
        ' Puts "|" before every "%" and "_" so that a LIKE pattern using "|" as its escape
        ' character takes them literally; an existing "|" is not doubled. Example: "10%_off"
        ' becomes "10|%|_off", and an empty input returns "".
        Dim sFormatedNewStr As String

        sFormatedNewStr = ""

        If Len(ch1sStr) > 0 Then
            sFormatedNewStr = ch1sStr
            sFormatedNewStr = Replace(sFormatedNewStr, "%", "|%")
            sFormatedNewStr = Replace(sFormatedNewStr, "_", "|_")
        End If

        FormatSQLLikeString = sFormatedNewStr

    End Function

    ''' <summary>
    ''' Short, Decimal, Integer and String values are returned as they are; any other object has its
    ''' Value member read late-bound, as for an ADODB Field. If that read fails, for example on
    ''' Nothing or on an object without Value, the exception is swallowed and the object itself is
    ''' returned.
    ''' </summary>
    Friend Function SimplifyField(inObj As Object) As Object
        Try
            'Always return a short type since all error codes are defined as shorts
            If Not TypeOf inObj Is Short AndAlso Not TypeOf inObj Is Decimal AndAlso Not TypeOf inObj Is Integer AndAlso Not TypeOf inObj Is String Then
                Return inObj.Value
            End If
        Catch ex As Exception
        End Try
        Return inObj
    End Function

    '-------------------------------------------------------------------------------
    ' subroutine: RaiseErrorToEventLog
    '
    ' Description: Raises current error to the event log
    '-------------------------------------------------------------------------------
    Friend Function RaiseErrorToEventLog(Optional bRaiseErrorToClient As Boolean = True) As Integer
        ' Writes the pending VB error, with the assembly version and the stack trace, as an Error
        ' entry under the source "Legacy Interface", creating that source in the "Albezo" log when
        ' it does not exist. Logging failures are ignored. With bRaiseErrorToClient True, the
        ' default, the Finally block throws a System.Exception with the same text whether or not
        ' logging worked; with False the result is Err.Number. With no pending error the result is
        ' -1.
        If Err.Number Then
            Const sApplicationName As String = "Albezo"
            Const sWebEventLog As String = "Legacy Interface"

            Dim sb As New System.Text.StringBuilder("")

            RaiseErrorToEventLog = Err.Number
            sb.AppendLine("Source: " & Err.Source)
            sb.AppendLine("Version: " & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString)
            sb.AppendLine("Error Number: " & Err.Number)
            sb.AppendLine("Description: " & Err.Description)
            Try
                sb.AppendLine("StackTrace: " & Environment.StackTrace)
            Catch
                'ignore
            End Try

            Try
                If Not EventLog.SourceExists(sWebEventLog) Then
                    System.Diagnostics.EventLog.CreateEventSource(sWebEventLog, sApplicationName)
                End If

                EventLog.WriteEntry(sWebEventLog, sb.ToString, EventLogEntryType.Error)
            Catch
                'ignore
            Finally
                If bRaiseErrorToClient = True Then
                    ' For full transparency with legacy code we also throw the exception
                    ' so when called the throw will bubble up and be trapped
                    ' Replace &'s and <'s make sure they are valid XML
                    sb = sb.Replace("&", "&amp;")
                    sb = sb.Replace("<", "&lt;")
                    Throw New Exception(sb.ToString)
                End If
                sb = Nothing
            End Try
        Else
            RaiseErrorToEventLog = -1
        End If

    End Function

    '----------------------------------------------
    ' Change made for Timeout issue
    '
    ' Purpose: To create a connection instead of Transaction,
    '          since Transaction works as a session object,
    '          and consumes memory and causes timeout issues
    '----------------------------------------------
    Private Function CreateConnection(sConnectionStr As String) As Connection
        ' Opens a new connection with empty user and password arguments, so the credentials come
        ' from the connection string itself; the calling method owns the connection and closes it
        ' through CloseConnection.
        Dim oConnection As New ADODB.ConnectionClass
        oConnection.Open(sConnectionStr, "", "", -1)
        Return oConnection
    End Function

    '----------------------------------------------
    ' Change made for Timeout issue
    '
    ' Purpose: To create a connection instead of Transaction,
    '          since Transaction works as a session object,
    '          and consumes memory and causes timeout issues
    '----------------------------------------------
    Private Sub CloseConnection(ByVal oConnection As ADODB.Connection)

        ' Closes an open connection and releases its COM references until the count reaches zero.
        ' A connection that is Nothing or already closed is left as it is, and setting the ByVal
        ' parameter to Nothing does not clear the caller's variable.
        If Not oConnection Is Nothing Then
            If oConnection.State = ADODB.ObjectStateEnum.adStateOpen Then
                oConnection.Close()
                ' The empty Do body repeats ReleaseComObject in the Loop While condition until it
                ' returns 0; an object that is not a COM object stops after the first test.
                Do
                Loop While Runtime.InteropServices.Marshal.IsComObject(oConnection) AndAlso Runtime.InteropServices.Marshal.ReleaseComObject(oConnection) > 0

                oConnection = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Marks a connection argument for execute-only use: MainExecute unwraps Data and runs the
    ''' statement with Command.Execute instead of opening a recordset. ComVisible(False) keeps the
    ''' class out of the COM type library.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> Friend Class ConnectionWrapper
        Public Data As Object

        Public Sub New(ByVal innerObject As Object)
            MyBase.New()
            Data = innerObject
        End Sub
    End Class

End Module
