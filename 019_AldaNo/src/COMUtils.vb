' Runs SQL text and stored procedures through ADO Command objects whose parameters arrive as
' nested arrays of rows, along with the string, number and connection-string helpers those calls
' use. A typical path builds rows with ASPParmTOADOParm, optionally passes them through
' StripBracket, and then hands them to MainExecute, MainExecuteSP or MainExecuteSPParams. Each of
' those reads the connection string through GetDatabaseType and DecryptString, appends one ADO
' parameter per row, executes, and then deletes the parameters again. Module-level state links the
' calls: GetDatabaseType can raise lTimeout, the next execute routine consumes it and resets it,
' and every execute writes lRecordsAffected. Trace output goes to the debugger through
' OutputTraceString, but only when the local bTraceOn flag in an execute routine is True.
Option Explicit On 


Module COMUtils
#Region "   Declarations"
    ''' <summary>
    ''' Mirrors the Win32 GUID layout: one 32-bit field, two 16-bit fields and eight bytes.
    ''' VBFixedArray only records the array size for marshalling, so Data4 stays Nothing on a new
    ''' instance until Initialize is called.
    ''' </summary>
    Private Structure GUID
        Dim Data1 As Integer
        Dim Data2 As Short
        Dim Data3 As Short
        <VBFixedArray(7)> Dim Data4() As Byte

        ''' <summary>
        ''' ReDim with upper bound 7 allocates eight bytes, indexes 0 to 7; call this before
        ''' touching Data4 on any new instance of the structure.
        ''' </summary>
        Public Sub Initialize()
            ReDim Data4(7)
        End Sub
    End Structure

    ''' <summary>
    ''' ANSI INI-file reader. The string passed as lpReturnedString must already be nSize characters
    ''' long, because the API writes into that buffer and returns the number of characters it
    ''' copied.
    ''' </summary>
    Private Declare Function GetPrivateProfileString _
        Lib "kernel32" _
        Alias "GetPrivateProfileStringA" _
        (ByVal lpApplicationName As String, _
        ByVal lpKeyName As String, _
        ByVal lpDefault As String, _
        ByVal lpReturnedString As String, _
        ByVal nSize As Integer, _
        ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Returns the user's locale id; USNumStringToLocalNumStr compares it with 1033 (US English)
    ''' and passes it on to GetLocaleInfo.
    ''' </summary>
    Private Declare Function GetUserDefaultLCID Lib "kernel32" () As Integer
    ''' <summary>
    ''' When called with cchData 0 and no buffer, GetLocaleInfo returns the buffer length needed,
    ''' counting the terminating null. When called with a buffer of that size, it fills the buffer
    ''' and returns the count written, again counting the null.
    ''' </summary>
    Private Declare Function GetLocaleInfo Lib "kernel32" Alias "GetLocaleInfoA" (ByVal Locale As Integer, ByVal LCType As Integer, ByVal lpLCData As String, ByVal cchData As Integer) As Integer
    ''' <summary>
    ''' Sends an ANSI string to an attached debugger; OutputTraceString hands it text that
    ''' ConvertUCS2ToUTF8 has already turned into UTF-8 byte values.
    ''' </summary>
    Private Declare Sub OutputDebugString Lib "kernel32" Alias "OutputDebugStringA" (ByVal lpOutputString As String)

    ''' <summary>
    ''' LCType codes for GetLocaleInfo: 14 asks for the locale's decimal separator and 15 for its
    ''' thousands separator.
    ''' </summary>
    Private Const LOCALE_SDECIMAL As Short = 14
    Private Const LOCALE_STHOUSAND As Short = 15

    Public Const NO_LOCK As String = "nolock" ' Use the default SQL table locking .........
    ''' <summary>
    ''' Keyword and function-name fragments for SQL text. Changing one of these values changes the
    ''' text of every query that is built from it.
    ''' </summary>
    Public Const UPPER As String = "UPPER"
    Public Const PLEN As String = "len"
    Public Const PSUBSTRING As String = "SUBSTRING"
    Public Const PNVARCHAR As String = "NVARCHAR"
    Public Const UPD_LOCK As String = "UPDLOCK" 'sets an Update lock on the selected row
    Public Const ORACLE As String = "ORACLE"

    'Databasetype independant strings
    Public Const PISNULL As String = "isnull"
    Public Const PROWNUM As String = "rownum"
    Public Const TABLEFUNCTION As String = "FT_"

    'SQL corresponding System Data Dictionary Strings.
    Public Const PINSERT As String = "INSERT"
    Public Const PINTO As String = "INTO"
    Public Const NEWID As String = "NewID"
    Public Const PORDER As String = "order"

    ''' <summary>
    ''' GetDatabaseType sets this to SQLSERVER when the connection string has a provider key or when
    ''' parsing fails; otherwise it keeps whatever value it held before.
    ''' </summary>
    Public msDatabaseType As String
    Public Const SQLSERVER As String = "SQL SERVER"


    ''' <summary>
    ''' Each execute routine resets this to 0 and then lets Execute write the affected-row count
    ''' into it, so it only ever describes the most recent execution.
    ''' </summary>
    Public lRecordsAffected As Integer
    ''' <summary>
    ''' One-shot command timeout in seconds. GetDatabaseType can raise it from a ;TIMEOUT= key, and
    ''' the next execute routine applies it to its command and sets it back to 0. A value of 0 means
    ''' the connection's own CommandTimeout is used.
    ''' </summary>
    Public lTimeout As Integer
    Public gCache As Object
    Public Const CHUNKSIZE As Short = 2048

    ''' <summary>
    ''' These three values only appear in the trace lines written by the execute routines.
    ''' </summary>
    Public msSessionId As String
    Public msRemoteUser As String
    Public msObjectName As String

    Private msConnString As String

#End Region

    ''' <summary>
    ''' Rewrites a number written with US separators ("," for thousands, "." for decimals) into the
    ''' form the current user's locale parses. Under LCID 1033 the input is returned untouched, not
    ''' even trimmed. Otherwise every comma is dropped and each "." becomes the locale's decimal
    ''' separator. For example, "1,234.50" under a locale whose decimal separator is "," becomes
    ''' "1234,50".
    ''' </summary>
    Private Function USNumStringToLocalNumStr(ByVal Num As String) As String

        On Error GoTo bye

        Dim Result As String
        Dim TempNum As String
        Dim [Decimal] As String
        Dim Thousand As String
        Dim STemp As String
        Dim ReturnValue As Integer
        Dim Locale As Integer
        Dim lLen As Integer

        TempNum = Trim(Num)
        Result = TempNum
        ' The separators come from the user default locale, while CDec in ToNumeric parses with
        ' the running thread's current culture; the conversion only lines up when the two agree.
        Locale = GetUserDefaultLCID()
        If Locale = 1033 Then ' US numbers don't have thousand separators
            USNumStringToLocalNumStr = Num
            Exit Function
        End If

        ' This first call, with no buffer and size 0, only asks for the length. A result of 0
        ' means the query failed, and the trimmed input is then returned as is.
        lLen = GetLocaleInfo(Locale, LOCALE_SDECIMAL, vbNullString, 0)
        If lLen > 0 Then
            ' The API fills this buffer of lLen null characters in place, and Left with
            ' ReturnValue - 1 then drops the terminating null that the count includes. A failed
            ' second call returns 0, which makes Left's length negative and sends control to the
            ' error handler.
            [Decimal] = New String(vbNullChar, lLen)
            ReturnValue = GetLocaleInfo(Locale, LOCALE_SDECIMAL, [Decimal], lLen)
            [Decimal] = Left([Decimal], ReturnValue - 1)

            lLen = GetLocaleInfo(Locale, LOCALE_STHOUSAND, vbNullString, 0)
            Thousand = New String(vbNullChar, lLen)
            ReturnValue = GetLocaleInfo(Locale, LOCALE_STHOUSAND, Thousand, lLen)
            Thousand = Left(Thousand, ReturnValue - 1)

            ' Commas are removed outright rather than swapped for the local thousands separator.
            ' The "." replacement is skipped when the locale already uses "." or returned an empty
            ' separator.
            Result = Replace(TempNum, ",", "")
            If Len([Decimal]) > 0 And [Decimal] <> "." Then
                Result = Replace(Result, ".", [Decimal])
            End If
        End If

        USNumStringToLocalNumStr = Result
        Exit Function

' On any error the result is set to the untrimmed input and execution resumes after the failing
' statement. Later steps can therefore still overwrite it with a partly converted value before the
' function returns.
bye:
        USNumStringToLocalNumStr = Num
        Resume Next

    End Function

    ''' <summary>
    ''' Turns a value into a Decimal for numeric ADO parameters. Nothing and blank or
    ''' whitespace-only strings become 0. Other strings pass through USNumStringToLocalNumStr first,
    ''' so on a machine whose decimal separator is "," the text "1,234.50" ends up as 1234.50. The
    ''' execute routines send DBNull values down a separate branch, so they never reach this
    ''' function.
    ''' </summary>
    Private Function ToNumeric(ByVal Value As Object) As Object

        If IsNothing(Value) Or IsDBNull(Value) Or (Len(Trim(CStr(Value))) = 0) Then
            Value = 0
        End If

        ' TypeName gives "String" only for string instances. The 0 substituted above is an
        ' Integer, so it takes the plain CDec branch.
        If TypeName(Value) = "String" Then
            ToNumeric = CDec(USNumStringToLocalNumStr(CStr(Value)))
        Else
            ToNumeric = CDec(Value)
        End If

    End Function

    ''' <summary>
    ''' Shifts a 32-bit value right by Shift bits for the UTF-8 encoder, which only uses shifts of 6
    ''' and 12. For a non-negative value this is plain integer division by 2^Shift: 8364 shifted by
    ''' 6 gives 130, and shifted by 12 gives 2. For a negative value the sign bit is masked out
    ''' first and then reappears as the single bit 31 - Shift. Shift must be at least 1, because the
    ''' second term divides by 2^(Shift - 1).
    ''' </summary>
    Private Function RShiftLong(ByVal Value As Integer, ByVal Shift As Short) As Integer
        '   performs an arithmetic right shift on a Long value (shift max = 31)
        Dim tmp As Integer, tmp2 As Integer
        If Value And &H80000000 Then tmp = &H40000000
        RShiftLong = ((Value And &H7FFFFFFE) \ 2 ^ Shift) Or (tmp \ 2 ^ (Shift - 1))
    End Function

    ''' <summary>
    ''' Encodes each UTF-16 code unit of strIn as one to three UTF-8 byte values, each passed
    ''' through Chr, giving a string of byte-sized characters for the ANSI debug API. Units below
    ''' &amp;H80 stay single, units below &amp;H800 take two bytes, and all others take three. Each
    ''' half of a surrogate pair is encoded on its own as a three-byte unit. For example, U+20AC
    ''' (8364) comes out as E2 82 AC.
    ''' </summary>
    Private Function ConvertUCS2ToUTF8(ByVal strIn As String) As String
        '    'Converts a string encoded as UCS-2 to UTF-8'

        Dim ich As Short
        Dim lUTF16 As Integer
        Dim strOut As String

        ' // Convert to UTF16
        strOut = ""

        On Error GoTo DoneConvertUCS2ToUTF8

        If Len(strIn) > 0 Then
            For ich = 1 To Len(strIn)
                ' AscW yields the code unit as a value from 0 to 65535. The adjustment on the next
                ' line would move any negative value into that same range.
                lUTF16 = AscW(Mid(strIn, ich, 1))

                ' // This code assumes the file is containing UTF-16 encoded as
                ' // UCS-2. This should not matter for U+10FFFF.
                If lUTF16 < 0 Then lUTF16 += 65536

                ' // Requires only one byte in UTF-8
                If (lUTF16 < &H80) Then
                    ' A unit below &H80 is already its own UTF-8 byte, so plain ASCII text passes
                    ' through unchanged.
                    strOut = strOut & Chr(lUTF16)

                ElseIf (lUTF16 < &H800) Then
                    ' // Requires two bytes in UTF-8
                    strOut = strOut & Chr(&HC0 + (&H1F And RShiftLong(lUTF16, 6)))
                    ' The two-byte form puts the top five of the eleven bits after a 110 prefix
                    ' and the low six bits after a 10 prefix. For é (U+00E9, 233), 233 \ 64 = 3
                    ' gives C3, and 233 And 63 = 41 gives A9.
                    strOut = strOut & Chr(&H80 + (&H3F And lUTF16))

                ElseIf (lUTF16 < &H10000) Then
                    ' // Requires three bytes in UTF-8
                    strOut = strOut & Chr(&HE0 + RShiftLong(lUTF16, 12))
                    ' For U+20AC (8364) the lead byte is E0 + (8364 \ 4096 = 2) = E2, the middle
                    ' byte is 80 + (130 And 63 = 2) = 82, and the last byte is 80 + (8364 And 63 =
                    ' 44) = AC. The lead byte needs no mask because any unit below &H10000,
                    ' shifted by 12, is at most 15.
                    strOut = strOut & Chr(&H80 + (&H3F And RShiftLong(lUTF16, 6)))
                    strOut = strOut & Chr(&H80 + (&H3F And lUTF16))
                End If
            Next
        End If

        ConvertUCS2ToUTF8 = strOut
        Exit Function

DoneConvertUCS2ToUTF8:
        ' Any error falls back to the unconverted input. This includes the Short loop counter
        ' overflowing on an input longer than 32767 characters.
        ConvertUCS2ToUTF8 = strIn

    End Function

    ''' <summary>
    ''' Converts the text with ConvertUCS2ToUTF8 and then hands it to the ANSI OutputDebugStringA.
    ''' The execute routines only call this while their local bTraceOn flag is True.
    ''' </summary>
    Private Sub OutputTraceString(ByVal strIn As String)
        Dim s As String
        s = ConvertUCS2ToUTF8(strIn)
        OutputDebugString(s)

    End Sub
    ''' <summary>
    ''' Returns a new random GUID in uppercase registry form, with braces and hyphens: 38 characters
    ''' shaped like {XXXXXXXX-XXXX-XXXX-XXXX-XXXXXXXXXXXX}. Any exception yields an empty string
    ''' instead.
    ''' </summary>
    Public Function GetUniqueId() As String

        Try
            Dim guid As System.Guid = System.Guid.NewGuid()
            GetUniqueId = guid.ToString("B").ToUpper
        Catch ex As Exception
            GetUniqueId = ""
        End Try

    End Function

    ''' <summary>
    ''' Re-raises the pending VB error with sSource as its Source, keeping its number and
    ''' description. Err.Raise throws out of this function, so it only returns normally, with -1,
    ''' when no error is pending.
    ''' </summary>
    Public Function RaiseError(ByVal sSource As String) As Integer
        If Err.Number Then
            With Err
                ' raise an error with the data set above
                .Raise(.Number, sSource, Err.Description)
                RaiseError = .Number
            End With
        Else
            RaiseError = -1
        End If

    End Function

    ''' <summary>
    ''' Convert.ToString maps Nothing and DBNull to "" and other values to their text form, so
    ''' database nulls read back as empty strings.
    ''' </summary>
    Public Function SQL2VBString(ByRef sConvert As Object) As String
        SQL2VBString = Convert.ToString(sConvert)
    End Function

    ''' <summary>
    ''' Prepares a value for a parameter, the reverse of SQL2VBString. DBNull, Nothing and anything
    ''' whose text trims to "" become DBNull.Value; everything else becomes its trimmed text. For
    ''' example, 42 turns into "42" and "  abc " into "abc".
    ''' </summary>
    Public Function VB2SQLString(ByRef sConvert As Object) As Object
        Dim TempStr As String = ""

        If Not IsDBNull(sConvert) Then
            If Not TypeOf (sConvert) Is String Then
                TempStr = Trim(Convert.ToString(sConvert))
            Else
                TempStr = Trim(CStr(sConvert))
            End If
            If Not String.IsNullOrEmpty(TempStr) Then
                Return TempStr
            End If
        End If

        Return DBNull.Value
    End Function

    ''' <summary>
    ''' Appends one input parameter per row to oCmd. vParam(0) must hold the array of rows, and each
    ''' row is read as name, ADO type, size, value. Any size of 0 or less is sent as 0. These rows
    ''' have no direction column, unlike the rows the execute routines read.
    ''' </summary>
    Public Sub GetCmdParam(ByRef oCmd As ADODB.Command, ByVal ParamArray vParam() As Object)

        Dim iLoop As Short
        Dim vasTempParam As Object
        Dim vTempValue As Object

        ' Only the first ParamArray argument is read; it must itself be an array of row arrays.
        vasTempParam = vParam(0)

        ' Loop through the command  Parameter collection adding each
        ' Using the information stored in the array that was passed to us

        With oCmd
            For iLoop = LBound(vasTempParam) To UBound(vasTempParam)
                vTempValue = vasTempParam(iLoop)(3)
                If CShort(vasTempParam(iLoop)(2)) > 0 Then
                    .Parameters.Append(.CreateParameter(CStr(vasTempParam(iLoop)(0)), CInt(vasTempParam(iLoop)(1)), ADODB.ParameterDirectionEnum.adParamInput, CShort(vasTempParam(iLoop)(2)), vTempValue))
                Else
                    .Parameters.Append(.CreateParameter(CStr(vasTempParam(iLoop)(0)), CInt(vasTempParam(iLoop)(1)), ADODB.ParameterDirectionEnum.adParamInput, 0, vTempValue))
                End If
            Next iLoop
        End With

    End Sub

    ''' <summary>
    ''' Empties the parameter collection by deleting index 0 once per parameter. The loop bound
    ''' Count - 1 is fixed when the loop starts, so each pass removes the new first entry until none
    ''' remain. An already empty collection skips the loop.
    ''' </summary>
    Public Sub ClearCmdParam(ByRef oCmd As ADODB.Command)

        Dim iLoop As Short

        ' delete any old Parameters from the command's Parameter collection
        With oCmd
            For iLoop = 0 To .Parameters.Count - 1
                .Parameters.Delete(0)
            Next iLoop
        End With

    End Sub

    ''' <summary>
    ''' Reports whether avParam(0)(0)(0) is itself an array, which means one more level of nesting
    ''' than a plain list of rows. MainExecute passes its own ParamArray array, which VB hands over
    ''' as this avParam directly instead of wrapping it. Any indexing failure jumps to NotArray, and
    ''' the function returns its default of False.
    ''' </summary>
    Private Function Is4DArray(ByVal ParamArray avParam() As Object) As Boolean
        On Error GoTo NotArray

        Dim bCheck As Boolean = False

        If IsArray(avParam(0)(0)(0)) Then
            Is4DArray = True
            Exit Function
        End If

        Exit Function

NotArray:
        '// This is not a 4 dimensional array
    End Function

    ''' <summary>
    ''' Runs sSQL as command text on oDBConnection and returns the recordset from Execute, or
    ''' Nothing when sSQL is empty. Each row is read as name, ADO type, direction, size and value,
    ''' with optional precision and scale at indexes 5 and 6, which is the layout ASPParmTOADOParm
    ''' builds. Rows may arrive nested one level deeper, and Is4DArray detects that. Any error is
    ''' re-raised to the caller with its number and description.
    ''' </summary>
    Public Function MainExecute(ByVal oDBConnection As Object, ByVal sConnection As String, ByVal bMTS As Boolean, ByVal sSQL As String, ByVal ParamArray avParam() As Object) As ADODB.Recordset

        ' PURPOSE:      Combines the three methods for executing a SQL statement
        '               into one routine.
        ' METHOD:       The procedure supports executing SQL Statements with or
        '               without Parameters.
        ' DATE:         23/6/99
        ' IN:           oDBConnection = ADODB Connection Object
        '               sConnection= Connection string, ie. DNS=BillQA, INTEGRATED SEC
        '               bMTS = Boolean, true if this is run from a transaction metered component.
        '               sSql = The sql to be executed by the command object
        '               avParam = The array of parameters for the command object
        '                         Format for array The array contains the parameters as a rows
        '                         The columns are:
        '                         0 = name of parameter,
        '                         1 = type of parameter,
        '                             (ie, INT NOT NULL,
        '                              VARCHAR(LEN) NOT NULL)
        '                         2 = length of parameter
        '                         3 = value of parameter
        '                         eg, "@CashMgountInBank", "Int", 2000000, 100
        ' OUT:          Opens a recordset.
        ' RETURN:       ado recordset

        Dim dCheck As Object
        Dim sTempString As String
        Dim iLoop As Short
        Dim iLoop2 As Short
        Dim iLoop3 As Short
        Dim iSubLoop As Short
        Dim avTempParam() As Object
        Dim avTempParams As Object
        Dim oCmd As ADODB.Command
        Dim oNewParameter As Object
        Dim oField As ADODB.Field
        Dim strDB As String
        Dim bTraceOn As Boolean

        'enable flag to print out trace information
        bTraceOn = False

        On Error GoTo ErrCode
        avTempParam = Nothing
        MainExecute = Nothing
        ' Check we have a sql
        If Len(sSQL) = 0 Then Exit Function

        'check if array contains a valid delaration
        '   this allow for another array the initial one
        If UBound(avParam) > -1 Then
            ' When avParam(0) is a zero-length array, avParam is kept whole, so avTempParams(0) is
            ' that empty array and no parameter is declared.
            If UBound(avParam(0)) > -1 Then
                ' Is4DArray tests whether avParam(0)(0)(0) is an array, that is whether the rows
                ' come nested once more. Either way the rows are then taken from avTempParams(0):
                ' that is avParam(0) without nesting and avParam(0)(0) with it.
                If Is4DArray(avParam) Then
                    avTempParams = avParam(0)
                Else
                    avTempParams = avParam
                End If
            Else
                avTempParams = avParam
            End If
        Else
            avTempParams = avParam
        End If

        ' bTraceOn is a local set to False above, so none of the trace blocks in this routine run
        ' unless that assignment is changed.
        If bTraceOn Then
            OutputTraceString(vbNewLine & "CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & CStr(Now) & ": Execute(" & sSQL & ")" & vbNewLine)
        End If
        ' Start off by doing this the slow way :-)
        ' Does it work for the components that it was designed for ????
        If oDBConnection Is Nothing Then
            'Assume Sql Server 
            GetDatabaseType(sConnection)
            ' GetDatabaseType takes its argument ByRef. When the string contains ;TIMEOUT=, this
            ' local copy is cut back to the text before that key, and lTimeout may rise to the
            ' parsed value.
            strDB = DecryptString(sConnection)
        Else
            ' The same ByRef call replaces the local oDBConnection with the trimmed connection
            ' string when a ;TIMEOUT= key is found. That string is then what .ActiveConnection
            ' receives below.
            GetDatabaseType(oDBConnection)
            strDB = DecryptString(oDBConnection)
        End If

        ' Now that we have created the sConnection we can build up the command
        ' object. NOTE: Command objects use the ADODB.Connection object indirectly.
        ' So we must now create and attach one to the command. We will NOT ATTACH
        ' our connection object as it may already be associated to a recordset etc

        oCmd = New ADODB.Command

        With oCmd
            ' Make the command use the new connection

            .ActiveConnection = oDBConnection

            ' A nonzero lTimeout wins for this one command and is reset to 0, so it does not carry
            ' over to the next execute. Otherwise the connection's own CommandTimeout is copied,
            ' which requires ActiveConnection to resolve to a live connection.
            If lTimeout = 0 Then
                .CommandTimeout = .ActiveConnection.CommandTimeout
            Else
                .CommandTimeout = lTimeout
                lTimeout = 0
            End If

            ' Make the command use a client-side cursor
            .ActiveConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' The client-side cursor set just above is a property of the caller's connection
            ' object itself, so later recordsets opened on that connection also use client
            ' cursors.
            .CommandType = ADODB.CommandTypeEnum.adCmdText
            .CommandText = sSQL

            If bTraceOn Then
                OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ": PARSED SQL: " & sSQL & vbNewLine)
            End If
            ' Check if we need to use any Parameters
            ' You can use the function is1DArray(avparam()) or
            ' You can check if the first element of avParam is an array
            ' Call is1DArray to check if the parameter array contains one parameter.

            If (UBound(avTempParams)) > -1 Then
                'Get all the parameters passed into Main Execute which are to be executed.
                avTempParam = avTempParams(0)
                ' Each row appends exactly one parameter, in row order, so the parameter at index
                ' iLoop belongs to row iLoop. The Precision and NumericScale assignments below
                ' rely on that, and on the new command starting with an empty collection.
                If UBound(avTempParam) > -1 Then
                    For iLoop = LBound(avTempParam) To UBound(avTempParam)

                        ' Rows with at least four elements carry a size at index 3 and have their
                        ' value read from index 4, so rows that reach this branch need five or
                        ' more elements. Shorter rows fall to the final Else and are declared
                        ' without a size or value.
                        If UBound(avTempParam(iLoop)) >= 3 Then
                            dCheck = avTempParam(iLoop)(4)
                            If Not IsNothing(avTempParam(iLoop)(3)) Then
                                If Not IsDBNull(avTempParam(iLoop)(3)) Then
                                    If CInt(avTempParam(iLoop)(3)) > 0 Then
                                        ' For adNumeric (131), a DBNull value is declared as
                                        ' adDouble with the row's direction and size. Any other
                                        ' value is turned into a Decimal by ToNumeric. The DBNull
                                        ' test comes first, so ToNumeric never sees a null on this
                                        ' path.
                                        If avTempParam(iLoop)(1) = ADODB.DataTypeEnum.adNumeric Then
                                            If IsDBNull(dCheck) Then
                                                'adjust passing nulls to the database
                                                .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), ADODB.DataTypeEnum.adDouble, CInt(avTempParam(iLoop)(2)), CInt(avTempParam(iLoop)(3)), dCheck))
                                                If bTraceOn Then
                                                    OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", " & avTempParam(iLoop)(3) & ", " & dCheck & "}" & vbNewLine)
                                                End If
                                            Else
                                                'Needed for passing Money and Decimals from data-types
                                                .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), CInt(avTempParam(iLoop)(3)), ToNumeric(dCheck)))
                                                ' Only rows with exactly seven elements (UBound 6)
                                                ' carry precision at index 5 and scale at index 6.
                                                ' For example, the row ("@Amount", 131, 1, 19, 12.5,
                                                ' 18, 2) becomes an input Decimal parameter with
                                                ' value 12.5, precision 18 and scale 2.
                                                If (UBound(avTempParam(iLoop)) = 6) Then
                                                    .Parameters(iLoop).Precision = CByte(CShort(avTempParam(iLoop)(5)))
                                                    .Parameters(iLoop).NumericScale = CByte(CShort(avTempParam(iLoop)(6)))
                                                    If bTraceOn Then
                                                        OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", " & avTempParam(iLoop)(3) & ", " & dCheck & ", " & avTempParam(iLoop)(5) & ", " & avTempParam(iLoop)(6) & "}" & vbNewLine)
                                                    End If
                                                Else
                                                    If bTraceOn Then
                                                        OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", " & avTempParam(iLoop)(3) & ", " & dCheck & "}" & vbNewLine)
                                                    End If
                                                End If
                                            End If
                                        Else
                                            ' Other types with a positive size are declared with
                                            ' the row's size and its raw value, without
                                            ' conversion.
                                            .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), CInt(avTempParam(iLoop)(3)), dCheck))

                                            If bTraceOn Then
                                                OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", " & avTempParam(iLoop)(3) & ", " & dCheck & "}" & vbNewLine)
                                            End If
                                        End If
                                    Else
                                        '---------------------------------------
                                        ' LEN is negative assume a byref variable
                                        If avTempParam(iLoop)(1) >= 200 Then
                                            ' Type codes from 200 up are ADO's variable-length
                                            ' types, such as adVarChar (200) and adVarWChar (202),
                                            ' which need a nonzero size, so they are declared with
                                            ' size 1. All other types get size 0.
                                            .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 1, dCheck))
                                        Else
                                            .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 0, dCheck))
                                        End If

                                        If bTraceOn Then
                                            OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", , " & dCheck & "}" & vbNewLine)
                                        End If

                                    End If
                                Else
                                    '----------------------
                                    'oParam(iLoop)(3) is DBNull.
                                    If avTempParam(iLoop)(1) >= 200 Then
                                        ' A DBNull size follows the same rule as a non-positive
                                        ' one: 1 for variable-length types and 0 otherwise, and
                                        ' the row's value is still passed.
                                        .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 1, dCheck))
                                    Else
                                        .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 0, dCheck))
                                    End If

                                    If bTraceOn Then
                                        OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", , " & dCheck & "}" & vbNewLine)
                                    End If
                                End If
                            Else
                                'oParam(iLoop)(3) is Nothing (null)
                                If avTempParam(iLoop)(1) >= 200 Then
                                    ' A size of Nothing is handled exactly like a DBNull size.
                                    .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 1, dCheck))
                                Else
                                    .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 0, dCheck))
                                End If

                                If bTraceOn Then
                                    OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", , " & dCheck & "}" & vbNewLine)
                                End If
                            End If
                        Else
                            '----------------------------
                            ' This is a new parameter
                            .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 0, Type.Missing))

                            If bTraceOn Then
                                OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & "}" & vbNewLine)
                            End If

                        End If
                    Next iLoop
                End If
            End If

            ' Reset before Execute, which writes the affected-row count into it through its first,
            ' ByRef argument.
            lRecordsAffected = 0

            ' The parameters are already in the collection, so Execute's second argument is left
            ' empty. The recordset it returns is the function's result.
            MainExecute = .Execute(lRecordsAffected, , ADODB.CommandTypeEnum.adCmdUnspecified)

            If bTraceOn Then
                If lRecordsAffected > 0 Then
                    OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "RECCNT  Records Affected = " & CStr(lRecordsAffected) & vbNewLine)
                End If
                ' The trace dump walks the whole recordset to EOF and then calls MoveFirst, so the
                ' caller still receives it positioned on the first row. MoveFirst is skipped when
                ' no row was visited, and chapter fields of hierarchical recordsets are not
                ' printed.
                If MainExecute.Fields.Count > 0 Then
                    iLoop3 = 0
                    Do While MainExecute.EOF() = False
                        iLoop2 = 0
                        If MainExecute.BOF() = False Then
                            For Each oField In MainExecute.Fields

                                If oField.Type <> ADODB.DataTypeEnum.adChapter Then
                                    OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "OUTPUT  RecordSet(" & CStr(iLoop3) & ").Field(" & CStr(iLoop2) & ") Type: " & CStr(oField.Type) & " Value: " & oField.Name & " = [" & oField.Value & "]" & vbNewLine)
                                End If
                                iLoop2 = iLoop2 + 1
                            Next
                        End If

                        MainExecute.MoveNext()
                        iLoop3 = iLoop3 + 1
                    Loop
                    If iLoop3 > 0 Then MainExecute.MoveFirst()
                End If
                OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & CStr(Now) & ": END Execute" & vbNewLine)

            End If

            ' Parameters are removed by the names in column 0 before the command is detached from
            ' the connection, so the command holds none of them afterwards.
            If (UBound(avTempParams)) > -1 Then
                If UBound(avTempParam) > -1 Then
                    For iLoop = LBound(avTempParam) To UBound(avTempParam)
                        .Parameters.Delete(avTempParam(iLoop)(0))
                    Next
                End If
            End If
        End With

        ' Clear our references
        oCmd.ActiveConnection = Nothing
        oCmd = Nothing

        Exit Function

ErrCode:

        ' The error is re-raised with its number and description only, so the original Source is
        ' not passed on to the caller.
        If Err.Number Then
            If bTraceOn Then
                OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & "*** ERROR: (" & CStr(Err.Number) & ") " & Err.Description & vbNewLine)
            End If

            Err.Raise(Err.Number, , Err.Description)
        End If

        ' Clear our references (just in case)
        oCmd = Nothing

    End Function

    ''' <summary>
    ''' Runs sStoredProcedure by name and returns its recordset, or Nothing when the name is empty.
    ''' Its parameter rules match MainExecute, but the rows come straight from avParam(0) without
    ''' the extra nesting check. Calling it with no rows at all leaves avParam empty, so every
    ''' parameter step is skipped.
    ''' </summary>
    Public Function MainExecuteSP(ByVal oDBConnection As Object, ByVal sConnection As String, ByVal bMTS As Boolean, ByVal sStoredProcedure As String, ByVal ParamArray avParam() As Object) As ADODB.Recordset

        ' PURPOSE:      Combines the three methods for executing a SQL statement
        '               into one routine.
        ' METHOD:       The procedure supports executing SQL Statements with or
        '               without Parameters.
        ' DATE:         23/6/99
        ' IN:           oDBConnection = ADODB Connection Object
        '               sConnection= Connection string, ie. DNS=EnterpriseTest, INTEGRATED SEC
        '               bMTS = Boolean, true if this is run from a transaction metered component.
        '               sStoredProcedure = The storedprocedure to be executed by the command object
        '               avParam = The array of parameters for the command object
        '                         Format for array The array contains the parameters as a rows
        '                         The columns are:
        '                         0 = name of parameter,
        '                         1 = type of parameter,
        '                             (ie, INT NOT NULL,
        '                              VARCHAR(LEN) NOT NULL)
        '                         2 = length of parameter
        '                         3 = value of parameter
        '                         eg, "@CashMgountInBank", "Int", 2000000, 100
        ' OUT:          Opens a recordset.
        ' RETURN:       ado recordset
        ' ASSUMES:      The method 'ParamArray(sParam(), vParam()) expects 1 or
        '               2 dimensional arrays, not both together.

        Dim vTemp As Object

        Dim iLoop As Short
        Dim vTempValue As Object
        Dim sTempString As String
        Dim iLoop2 As Short
        Dim iLoop3 As Short
        Dim iSubLoop As Short
        Dim avTempParam() As Object
        Dim oCmd As ADODB.Command
        Dim oNewParameter As Object
        Dim oField As ADODB.Field
        Dim strDB As String

        '------------------------------------
        ' Return values
        Dim avParam2() As Object
        Dim parmCollection As Object
        Dim bTraceOn As Boolean

        'enable flag to print out trace information
        bTraceOn = False

        On Error GoTo ErrCode
        MainExecuteSP = Nothing
        ' Check we have a stored procedure
        If Len(sStoredProcedure) = 0 Then Exit Function

        ' As in MainExecute, the ByRef GetDatabaseType call can trim a ;TIMEOUT= key off its
        ' argument. In the Else branch, that also replaces the local connection argument with the
        ' trimmed string.
        If oDBConnection Is Nothing Then
            'Assume Sql Server 
            GetDatabaseType(sConnection)
            strDB = DecryptString(sConnection)
        Else
            GetDatabaseType(oDBConnection)
            strDB = DecryptString(oDBConnection)

        End If

        ' Now that we have created the sConnection we can build up the command
        ' object. NOTE: Command objects use the ADODB.Connection object indirectly.
        ' So we must now create and attach one to the command. We will NOT ATTACH
        ' our connection object as it may already be associated to a recordset etc

        oCmd = New ADODB.Command

        With oCmd
            ' Make the command use the new connection
            .ActiveConnection = oDBConnection

            ' lTimeout is consumed and reset here, so a timeout parsed from one connection string
            ' affects only the next execute routine that runs.
            If lTimeout = 0 Then
                .CommandTimeout = .ActiveConnection.CommandTimeout
            Else
                .CommandTimeout = lTimeout
                lTimeout = 0
            End If

            ' Make the command use a client-side cursor
            .ActiveConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' adCmdStoredProc makes ADO call the procedure named in CommandText. By default ADO
            ' binds stored-procedure parameters by position, so the row order must follow the
            ' procedure's parameter order.
            .CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
            .CommandText = sStoredProcedure

            If bTraceOn Then
                OutputTraceString(vbNewLine & "CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & CStr(Now) & ": ExecuteSP:" & sStoredProcedure & vbNewLine)
            End If

            ' Check if we need to use any Parameters
            ' You can use the function is1DArray(avparam()) or
            ' You can check if the first element of avParam is an array
            ' Call is1DArray to check if the parameter array contains one parameter.

            If UBound(avParam) > -1 Then
                'Get all the parameters passed into Main Execute SP which are to be executed.
                avTempParam = avParam(0)
                ' Rows use the same layout and size rules as in MainExecute. The alignment between
                ' row iLoop and Parameters(iLoop) again backs the precision and scale assignments.
                If UBound(avTempParam) > -1 Then
                    For iLoop = LBound(avTempParam) To UBound(avTempParam)

                        If UBound(avTempParam(iLoop)) >= 3 Then
                            vTemp = avTempParam(iLoop)(4)
                            If Not IsNothing(avTempParam(iLoop)(3)) Then
                                If Not IsDBNull(avTempParam(iLoop)(3)) Then
                                    If CInt(avTempParam(iLoop)(3)) > 0 Then
                                        If avTempParam(iLoop)(1) = ADODB.DataTypeEnum.adNumeric Then
                                            If IsDBNull(vTemp) Then
                                                'adjust passing nulls to the database
                                                .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), ADODB.DataTypeEnum.adDouble, CInt(avTempParam(iLoop)(2)), CInt(avTempParam(iLoop)(3)), vTemp))
                                                If bTraceOn Then
                                                    OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", " & avTempParam(iLoop)(3) & ", " & vTemp & "}" & vbNewLine)
                                                End If
                                            Else
                                                .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), CInt(avTempParam(iLoop)(3)), ToNumeric(vTemp)))
                                                If (UBound(avTempParam(iLoop)) = 6) Then
                                                    .Parameters(iLoop).Precision = CByte(CShort(avTempParam(iLoop)(5)))
                                                    .Parameters(iLoop).NumericScale = CByte(CShort(avTempParam(iLoop)(6)))
                                                    If bTraceOn Then
                                                        OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", " & avTempParam(iLoop)(3) & ", " & vTemp & ", " & avTempParam(iLoop)(5) & ", " & avTempParam(iLoop)(6) & "}" & vbNewLine)
                                                    End If
                                                Else
                                                    If bTraceOn Then
                                                        OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", " & avTempParam(iLoop)(3) & ", " & vTemp & "}" & vbNewLine)
                                                    End If
                                                End If
                                            End If
                                        Else
                                            .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), CInt(avTempParam(iLoop)(3)), vTemp))
                                            If bTraceOn Then
                                                OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", " & avTempParam(iLoop)(3) & ", " & vTemp & "}" & vbNewLine)
                                            End If
                                        End If
                                    Else
                                        '---------------------------------------
                                        ' LEN is negative assume a byref variable
                                        If avTempParam(iLoop)(1) >= 200 Then
                                            ' The size-1 and size-0 cases only differ in their
                                            ' trace lines; the parameters are built as in
                                            ' MainExecute.
                                            .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 1, vTemp))
                                            If bTraceOn Then
                                                OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", 1, " & vTemp & "}" & vbNewLine)
                                            End If
                                        Else
                                            .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 0, vTemp))
                                            If bTraceOn Then
                                                OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", , " & vTemp & "}" & vbNewLine)
                                            End If
                                        End If

                                    End If
                                Else
                                    '----------------------
                                    'oParam(iLoop)(3) is DBNull.
                                    If avTempParam(iLoop)(1) >= 200 Then
                                        .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 1, vTemp))
                                        If bTraceOn Then
                                            OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", 1, " & vTemp & "}" & vbNewLine)
                                        End If
                                    Else
                                        .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 0, vTemp))
                                        If bTraceOn Then
                                            OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", , " & vTemp & "}" & vbNewLine)
                                        End If
                                    End If

                                End If
                            Else
                                'oParam(iLoop)(3) is Nothing (null)
                                If avTempParam(iLoop)(1) >= 200 Then
                                    .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 1, vTemp))
                                    If bTraceOn Then
                                        OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", 1, " & vTemp & "}" & vbNewLine)
                                    End If
                                Else
                                    .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 0, vTemp))
                                    If bTraceOn Then
                                        OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", , " & vTemp & "}" & vbNewLine)
                                    End If
                                End If
                            End If
                        Else
                            '----------------------------
                            ' This is a new parameter
                            .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 0, Type.Missing))
                            If bTraceOn Then
                                OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & "}" & vbNewLine)
                            End If
                        End If
                    Next iLoop
                End If
            End If

            lRecordsAffected = 0
            ' The affected-row count lands in the shared lRecordsAffected, replacing the value
            ' from any earlier execute.
            MainExecuteSP = .Execute(lRecordsAffected, , ADODB.CommandTypeEnum.adCmdUnspecified)

            If bTraceOn Then
                If lRecordsAffected > 0 Then
                    OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "RECCNT  Records Affected = " & CStr(lRecordsAffected) & vbNewLine)
                End If
                If MainExecuteSP.Fields.Count > 0 Then
                    iLoop3 = 0
                    Do While MainExecuteSP.EOF() = False
                        iLoop2 = 0
                        If MainExecuteSP.BOF() = False Then
                            For Each oField In MainExecuteSP.Fields
                                If oField.Type <> ADODB.DataTypeEnum.adChapter Then
                                    OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "OUTPUT  RecordSet(" & CStr(iLoop3) & ").Field(" & CStr(iLoop2) & "): " & oField.Name & " = [" & oField.Value & "]" & vbNewLine)
                                End If
                                iLoop2 = iLoop2 + 1
                            Next
                        End If

                        MainExecuteSP.MoveNext()
                        iLoop3 = iLoop3 + 1
                    Loop
                    If iLoop3 > 0 Then MainExecuteSP.MoveFirst()
                End If
                If bTraceOn Then
                    OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & CStr(Now) & ": END ExecuteSP" & vbNewLine)
                End If
            End If

            ' A non-empty avParam guarantees that avTempParam was assigned above, so UBound on it
            ' is valid here.
            If UBound(avParam) > -1 Then
                If UBound(avTempParam) > -1 Then
                    For iLoop = LBound(avTempParam) To UBound(avTempParam)
                        .Parameters.Delete(avTempParam(iLoop)(0))
                    Next
                End If
            End If
        End With

        ' Clear our references
        oCmd.ActiveConnection = Nothing
        oCmd = Nothing

        Exit Function

ErrCode:

        If Err.Number Then
            If bTraceOn Then
                OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & "*** ERROR: (" & CStr(Err.Number) & ") " & Err.Description & vbNewLine)
            End If
            Err.Raise(Err.Number, , Err.Description)
        End If

        ' Clear our references (just in case)

        oCmd = Nothing

    End Function


    ''' <summary>
    ''' Runs a stored procedure like MainExecuteSP, and also returns output parameter values through
    ''' vReturnOutput. A row whose direction column at index 2 equals adParamOutput (2) is declared
    ''' without a value and counted. Every other row, including input-output ones, is built as in
    ''' MainExecuteSP. After Execute, vReturnOutput receives an array with one {name, value} pair
    ''' per output row, in row order.
    ''' </summary>
    Public Function MainExecuteSPParams(ByVal oDBConnection As Object, ByVal sConnection As String, ByVal bMTS As Boolean, ByVal sStoredProcedure As String, ByRef vReturnOutput As Object, ByVal ParamArray avParam() As Object) As ADODB.Recordset

        ' PURPOSE:      Combines the three methods for executing a SQL statement
        '               into one routine.
        ' METHOD:       The procedure supports executing SQL Statements with or
        '               without Parameters.
        ' DATE:         23/6/99
        ' IN:           oDBConnection = ADODB Connection Object
        '               sConnection= Connection string, ie. DNS=BillQA, INTEGRATED SEC
        '               bMTS = Boolean, true if this is run from a transaction metered component.
        '               sStoredProcedure = The sp to be executed by the command object
        '               avParam = The array of parameters for the command object
        '                         Format for array The array contains the parameters as a rows
        '                         The columns are:
        '                         0 = name of parameter,
        '                         1 = type of parameter,
        '                             (ie, INT NOT NULL,
        '                              VARCHAR(LEN) NOT NULL)
        '                         2 = length of parameter
        '                         3 = value of parameter
        '                         eg, "@CashMgountInBank", "Int", 2000000, 100
        ' OUT:          Opens a recordset.
        ' RETURN:       ado recordset
        ' ASSUMES:      The method 'ParamArray(sParam(), vParam()) expects 1 or
        '               2 dimensional arrays, not both together.

        Dim vTemp As Object

        Dim iLoop As Short
        Dim iLoop2 As Short
        Dim iLoop3 As Short
        Dim avTempParam() As Object
        Dim oCmd As ADODB.Command
        Dim oField As ADODB.Field
        Dim vRetInfo() As Object
        Dim avParam2() As Object
        Dim iNewUBound As Short
        Dim iReturnCount As Short
        Dim strDB As String
        Dim bTraceOn As Boolean

        'enable flag to print out trace information
        bTraceOn = False

        On Error GoTo ErrCode
        MainExecuteSPParams = Nothing
        ' avParam(0) is read before anything else, so at least one argument must follow
        ' vReturnOutput, even an empty rows array. With no argument, the index fails and ErrCode
        ' raises the error.
        avTempParam = avParam(0)
        ' Check we have a stored procedure
        If Len(sStoredProcedure) = 0 Then Exit Function

        If oDBConnection Is Nothing Then
            'Assume Sql Server 
            GetDatabaseType(sConnection)
            strDB = DecryptString(sConnection)
        Else
            GetDatabaseType(oDBConnection)
            strDB = DecryptString(oDBConnection)
        End If


        ' Now that we have created the sConnection we can build up the command
        ' object. NOTE: Command objects use the ADODB.Connection object indirectly.
        ' So we must now create and attach one to the command. We will NOT ATTACH
        ' our connection object as it may already be associated to a recordset etc

        oCmd = New ADODB.Command
        With oCmd
            ' Make the command use the new connection
            .ActiveConnection = oDBConnection

            ' This uses the same one-shot timeout handling as the other execute routines: a
            ' nonzero lTimeout is applied and then cleared.
            If lTimeout = 0 Then
                .CommandTimeout = .ActiveConnection.CommandTimeout
            Else
                .CommandTimeout = lTimeout
                lTimeout = 0
            End If

            ' Make the command use a client-side cursor
            .ActiveConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            .CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
            .CommandText = sStoredProcedure

            If bTraceOn Then
                OutputTraceString(vbNewLine & "CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & CStr(Now) & ": ExecuteSPParams(" & sStoredProcedure & ")" & vbNewLine)
            End If

            ' Check if we need to use any Parameters
            ' You can use the function is1DArray(avparam()) or
            ' You can check if the first element of avParam is an array
            ' Call is1DArray to check if the parameter array contains one parameter.
            iReturnCount = 0
            ' A zero-length rows array declares nothing, and the ReDim after Execute then yields
            ' an empty result array.
            If UBound(avTempParam) > -1 Then
                'Get all the parameters passed into Main Execute SP which are to be executed.
                For iLoop = LBound(avTempParam) To UBound(avTempParam)
                    ' Output rows are declared with Type.Missing as their value because the
                    ' procedure fills them in. Each one adds to iReturnCount so that the result
                    ' array can be sized after Execute.
                    If avTempParam(iLoop)(2) = ADODB.ParameterDirectionEnum.adParamOutput Then
                        If UBound(avTempParam(iLoop)) >= 3 Then
                            If Not IsNothing(avTempParam(iLoop)(3)) Then
                                If Not IsDBNull(avTempParam(iLoop)(3)) Then
                                    If CInt(avTempParam(iLoop)(3)) > 0 Then
                                        ' An output adNumeric row is declared with size 0 and only
                                        ' gets precision and scale when it has seven elements.
                                        ' Other output types use the row's positive size.
                                        If avTempParam(iLoop)(1) = ADODB.DataTypeEnum.adNumeric Then
                                            .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 0, Type.Missing))
                                            If (UBound(avTempParam(iLoop)) = 6) Then
                                                .Parameters(iLoop).Precision = CByte(CShort(avTempParam(iLoop)(5)))
                                                .Parameters(iLoop).NumericScale = CByte(CShort(avTempParam(iLoop)(6)))
                                                If bTraceOn Then
                                                    OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", " & avTempParam(iLoop)(3) & ", " & vTemp & ", " & avTempParam(iLoop)(5) & ", " & avTempParam(iLoop)(6) & "}" & vbNewLine)
                                                End If
                                            Else
                                                If bTraceOn Then
                                                    OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", " & avTempParam(iLoop)(3) & ", " & vTemp & "}" & vbNewLine)
                                                End If
                                            End If
                                        Else
                                            .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), CInt(avTempParam(iLoop)(3)), Type.Missing))
                                            If bTraceOn Then
                                                OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", " & avTempParam(iLoop)(3) & "}" & vbNewLine)
                                            End If
                                        End If
                                    Else
                                        '---------------------------------------
                                        ' LEN is negative assume a byref variable
                                        .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 0, Type.Missing))
                                        If bTraceOn Then
                                            OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & "}" & vbNewLine)
                                        End If
                                    End If
                                Else
                                    '----------------------
                                    'oParam(iLoop)(3) is DBNull.
                                    .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)),
                                        CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 0, Type.Missing))
                                    If bTraceOn Then
                                        OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) &
                                        ", " & avTempParam(iLoop)(2) & "}" & vbNewLine)
                                    End If
                                End If
                            Else
                                'oParam(iLoop)(3) is Nothing (null)
                                .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)),
                                    CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 0, Type.Missing))
                                If bTraceOn Then
                                    OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & "}" & vbNewLine)
                                End If

                            End If
                        Else
                            '----------------------------
                            ' This is a new parameter
                            .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 0, Type.Missing))
                            If bTraceOn Then
                                OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & "}" & vbNewLine)
                            End If
                        End If
                        ' Counted once for every output row, whichever branch above declared it.
                        iReturnCount = iReturnCount + 1
                    Else
                        '----------------------------
                        ' Dont care about the data
                        If UBound(avTempParam(iLoop)) >= 3 Then
                            ' Non-output rows use the same value, size and type rules as in
                            ' MainExecuteSP, including the adDouble substitution for a null
                            ' numeric value.
                            vTemp = avTempParam(iLoop)(4)
                            If Not IsNothing(avTempParam(iLoop)(3)) Then
                                If Not IsDBNull(avTempParam(iLoop)(3)) Then
                                    If CInt(avTempParam(iLoop)(3)) > 0 Then
                                        If avTempParam(iLoop)(1) = ADODB.DataTypeEnum.adNumeric Then
                                            If IsDBNull(vTemp) Then
                                                .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), ADODB.DataTypeEnum.adDouble, CInt(avTempParam(iLoop)(2)), CInt(avTempParam(iLoop)(3)), vTemp))
                                                If bTraceOn Then
                                                    OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", " & avTempParam(iLoop)(3) & ", " & vTemp & "}" & vbNewLine)
                                                End If
                                            Else
                                                .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), CInt(avTempParam(iLoop)(3)), ToNumeric(vTemp)))
                                                If (UBound(avTempParam(iLoop)) = 6) Then
                                                    .Parameters(iLoop).Precision = CByte(CShort(avTempParam(iLoop)(5)))
                                                    .Parameters(iLoop).NumericScale = CByte(CShort(avTempParam(iLoop)(6)))
                                                    If bTraceOn Then
                                                        OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", " & avTempParam(iLoop)(3) & ", " & vTemp & ", " & avTempParam(iLoop)(5) & ", " & avTempParam(iLoop)(6) & "}" & vbNewLine)
                                                    End If
                                                Else
                                                    If bTraceOn Then
                                                        OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", " & avTempParam(iLoop)(3) & ", " & vTemp & "}" & vbNewLine)
                                                    End If
                                                End If
                                            End If
                                        Else
                                            .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), CInt(avTempParam(iLoop)(3)), vTemp))
                                            If bTraceOn Then
                                                OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", " & avTempParam(iLoop)(3) & ", " & vTemp & "}" & vbNewLine)
                                            End If
                                        End If
                                    Else
                                        '---------------------------------------
                                        ' LEN is negative assume a byref variable
                                        If avTempParam(iLoop)(1) >= 200 Then
                                            .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 1, vTemp))
                                        Else
                                            .Parameters.Append(.CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 0, vTemp))
                                        End If
                                        If bTraceOn Then
                                            OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", , " & vTemp & "}" & vbNewLine)
                                        End If
                                    End If
                                Else
                                    '----------------------
                                    'oParam(iLoop)(3) is DBNull.
                                    If avTempParam(iLoop)(1) >= 200 Then
                                        .Parameters.Append(. _
                                            CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 1, vTemp))
                                    Else
                                        .Parameters.Append(. _
                                            CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 0, vTemp))
                                    End If
                                    If bTraceOn Then
                                        OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", , " & vTemp & "}" & vbNewLine)
                                    End If
                                End If
                            Else
                                'oParam(iLoop)(3) is Nothing (null)
                                If avTempParam(iLoop)(1) >= 200 Then
                                    .Parameters.Append(. _
                                        CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 1, vTemp))
                                Else
                                    .Parameters.Append(. _
                                        CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 0, vTemp))
                                End If
                                If bTraceOn Then
                                    OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & ", , " & vTemp & "}" & vbNewLine)
                                End If
                            End If
                        Else
                            '----------------------------
                            ' This is a new parameter
                            .Parameters.Append(. _
                                CreateParameter(CStr(avTempParam(iLoop)(0)), CInt(avTempParam(iLoop)(1)), CInt(avTempParam(iLoop)(2)), 0, Type.Missing))
                            If bTraceOn Then
                                OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "INPUT   Parameter(" & CStr(iLoop) & ") = {" & avTempParam(iLoop)(0) & ", " & avTempParam(iLoop)(1) & ", " & avTempParam(iLoop)(2) & "}" & vbNewLine)
                            End If

                        End If
                    End If
                Next iLoop
            End If

            ' Reset before Execute, which writes the affected-row count into it.
            lRecordsAffected = 0
            MainExecuteSPParams = .Execute(lRecordsAffected, , ADODB.CommandTypeEnum.adCmdUnspecified)
            If bTraceOn Then
                If lRecordsAffected > 0 Then
                    OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "RECCNT  Records Affected = " & CStr(lRecordsAffected) & vbNewLine)
                End If
                If MainExecuteSPParams.Fields.Count > 0 Then
                    iLoop3 = 0
                    Do While MainExecuteSPParams.EOF() = False
                        iLoop2 = 0
                        If MainExecuteSPParams.BOF() = False Then
                            For Each oField In MainExecuteSPParams.Fields
                                If oField.Type <> ADODB.DataTypeEnum.adChapter Then
                                    OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "OUTPUT  RecordSet(" & CStr(iLoop3) & ").Field(" & CStr(iLoop2) & ") Type: " & CStr(oField.Type) & " Value: " & oField.Name & " = [" & oField.Value & "]" & vbNewLine)
                                End If
                                iLoop2 = iLoop2 + 1
                            Next
                        End If

                        MainExecuteSPParams.MoveNext()
                        iLoop3 = iLoop3 + 1
                    Loop
                    If iLoop3 > 0 Then MainExecuteSPParams.MoveFirst()
                End If
            End If
            '----------------------------
            ' Create the correct size array
            ReDim avParam2(iReturnCount - 1)

            ' With no output rows, the ReDim above makes an empty array, so vReturnOutput still
            ' receives an array. iReturnCount is reset here to serve as the write position for the
            ' second pass.
            iReturnCount = 0
            If UBound(avTempParam) > -1 Then
                'Get all the parameters passed into Main Execute SP which are to be executed.
                For iLoop = LBound(avTempParam) To UBound(avTempParam)
                    ' Values are read from Parameters(iLoop), which lines up with row iLoop
                    ' because every row appended exactly one parameter. For example, rows @Id
                    ' (input), @Name (output) and @Total (output) give the pairs {"@Name", value}
                    ' and {"@Total", value}.
                    If avTempParam(iLoop)(2) = ADODB.ParameterDirectionEnum.adParamOutput Then
                        avParam2(iReturnCount) = New Object() { _
                                avTempParam(iLoop)(0), _
                                .Parameters(iLoop).Value}

                        ' The length of the value only chooses which trace line is written; the
                        ' stored pair is the same either way.
                        If Len(.Parameters(iLoop).Value) > 0 Then
                            If bTraceOn Then
                                OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "OUTPUT  adParamOutput(" & CStr(iReturnCount) & ") = (" & avTempParam(iLoop)(0) & ", " & CStr(.Parameters(iLoop).Value) & ")" & vbNewLine)
                            End If

                        Else
                            If bTraceOn Then
                                OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & vbTab & "OUTPUT  adParamOutput(" & CStr(iReturnCount) & ") = (" & avTempParam(iLoop)(0) & ", " & Space(0) & ")" & vbNewLine)
                            End If
                        End If
                        iReturnCount = iReturnCount + 1
                    End If
                Next
            End If
            If bTraceOn Then
                OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & CStr(Now) & ": END ExecuteSPParam" & vbNewLine)
            End If
            ' Clone gives the caller a copy of the outer array, while the pair arrays inside it
            ' are shared.
            vReturnOutput = avParam2.Clone

            ' Deletion only happens after the output values have been copied into avParam2,
            ' because it removes the Parameter objects they were read from.
            If UBound(avTempParam) > -1 Then
                'Get all the parameters passed into Main Execute SP which are to be executed.
                For iLoop = LBound(avTempParam) To UBound(avTempParam)
                    .Parameters.Delete(avTempParam(iLoop)(0))
                Next
            End If
        End With

        ' Clear our references
        oCmd.ActiveConnection = Nothing
        oCmd = Nothing

        Exit Function

ErrCode:

        If Err.Number Then
            If bTraceOn Then
                OutputTraceString("CP:" & msObjectName & ":" & msSessionId & ":" & msRemoteUser & ":" & "*** ERROR: (" & CStr(Err.Number) & ") " & Err.Description & vbNewLine)
            End If

            Err.Raise(Err.Number, , Err.Description)
        End If

        ' Clear our references (just in case)
        oCmd = Nothing

    End Function

    ''' <summary>
    ''' Converts caller rows into the rows the execute routines read: name, type, adParamInput,
    ''' size, value, and optionally precision and scale. A three-element row is read as name, type,
    ''' value. A four-element row is read as name, type, size, value. A longer row adds precision
    ''' and scale at indexes 4 and 5. Every converted row is an input parameter.
    ''' </summary>
    Public Function ASPParmTOADOParm(ByVal ParamArray vASPParm() As Object) As Object
        Dim oADOParm() As Object
        Dim iLoop As Short
        Dim vTempParm() As Object

        ' Only the first ParamArray argument is read. oADOParm gets the same upper bound, so
        ' converted rows line up index for index with the caller's rows.
        vTempParm = vASPParm(0)

        ReDim oADOParm(UBound(vTempParm))

            For iLoop = LBound(vTempParm) To UBound(vTempParm)

                ' adDate (7) becomes adDBTimeStamp (135) inside the caller's own row array,
                ' because vTempParm refers to the same inner arrays, so the caller sees the
                ' changed type afterwards.
                If vTempParm(iLoop)(1) = ADODB.DataTypeEnum.adDate Then
                    vTempParm(iLoop)(1) = ADODB.DataTypeEnum.adDBTimeStamp
                End If

                ' For three-element rows, index 2 is the value, so the size is derived. For type
                ' codes 200 and up it is the value's length, or 1 for an empty, Nothing or DBNull
                ' value. Other types get Nothing, which the execute routines turn into size 0. For
                ' example, ("@Name", 200, "Smith") becomes ("@Name", 200, adParamInput, 5,
                ' "Smith").
                If UBound(vTempParm(iLoop)) = 2 Then   '(ie, Value, Type, Length)
                    If IsNothing(vTempParm(iLoop)(2)) _
                            Or IsDBNull(vTempParm(iLoop)(2)) _
                            Or Object.Equals(vTempParm(iLoop)(2), "") _
                           Then
                        If vTempParm(iLoop)(1) >= 200 Then
                            oADOParm(iLoop) = New Object() {vTempParm(iLoop)(0), _
                                    vTempParm(iLoop)(1), _
                                    ADODB.ParameterDirectionEnum.adParamInput, _
                                             1, _
                                             vTempParm(iLoop)(2)}
                        Else
                            oADOParm(iLoop) = New Object() {vTempParm(iLoop)(0), _
                                    vTempParm(iLoop)(1), _
                                    ADODB.ParameterDirectionEnum.adParamInput, _
                                             Nothing, _
                                             vTempParm(iLoop)(2)}
                        End If
                    Else
                        If vTempParm(iLoop)(1) >= 200 Then
                            oADOParm(iLoop) = New Object() {vTempParm(iLoop)(0), _
                                    vTempParm(iLoop)(1), _
                                    ADODB.ParameterDirectionEnum.adParamInput, _
                                    IIf(Len(vTempParm(iLoop)(2)) = 0, 1, Len(vTempParm(iLoop)(2))), _
                                    vTempParm(iLoop)(2)}
                        Else
                            oADOParm(iLoop) = New Object() {vTempParm(iLoop)(0), _
                                    vTempParm(iLoop)(1), _
                                    ADODB.ParameterDirectionEnum.adParamInput, _
                                             Nothing, _
                                             vTempParm(iLoop)(2)}
                        End If
                    End If

                ElseIf UBound(vTempParm(iLoop)) = 3 Then   '(ie, Value, Type, Length, Desc)
                    ' For four-element rows with type codes 200 and up, the size given at index 2
                    ' is replaced by the length of the value at index 3, or 1 for an empty value,
                    ' so ("@Code", 202, 50, "AB") gets size 2. Other types keep index 2 only when
                    ' it is numeric, and get Nothing otherwise.
                    If Not IsNothing(vTempParm(iLoop)(2)) Then
                        If IsNothing(vTempParm(iLoop)(2)) _
                                Or IsDBNull(vTempParm(iLoop)(2)) _
                                Or Object.Equals(vTempParm(iLoop)(2), "") _
                                Or Not IsNumeric(vTempParm(iLoop)(2)) _
                               Then
                            '03/08/07 changes to allow passing of text values > 64000 chars.
                            If vTempParm(iLoop)(1) >= 200 Then
                                oADOParm(iLoop) = New Object() {vTempParm(iLoop)(0), _
                                        vTempParm(iLoop)(1), _
                                        ADODB.ParameterDirectionEnum.adParamInput, _
                                                 IIf(Len(vTempParm(iLoop)(3)) = 0, 1, Len(vTempParm(iLoop)(3))), _
                                                 vTempParm(iLoop)(3)}
                            Else
                                oADOParm(iLoop) = New Object() {vTempParm(iLoop)(0), _
                                        vTempParm(iLoop)(1), _
                                        ADODB.ParameterDirectionEnum.adParamInput, _
                                                 Nothing, _
                                                 vTempParm(iLoop)(3)}
                            End If
                        Else
                            If vTempParm(iLoop)(1) >= 200 Then
                                oADOParm(iLoop) = New Object() {vTempParm(iLoop)(0), _
                                        vTempParm(iLoop)(1), _
                                        ADODB.ParameterDirectionEnum.adParamInput, _
                                                 IIf(Len(vTempParm(iLoop)(3)) = 0, 1, Len(vTempParm(iLoop)(3))), _
                                                 vTempParm(iLoop)(3)}
                            Else
                                oADOParm(iLoop) = New Object() {vTempParm(iLoop)(0), _
                                        vTempParm(iLoop)(1), _
                                        ADODB.ParameterDirectionEnum.adParamInput, _
                                        vTempParm(iLoop)(2), _
                                        vTempParm(iLoop)(3)}
                            End If
                        End If
                    Else
                        '03/08/07 changes to allow passing of text values > 64000 chars.
                        If vTempParm(iLoop)(1) >= 200 Then
                            oADOParm(iLoop) = New Object() {vTempParm(iLoop)(0), _
                                    vTempParm(iLoop)(1), _
                                    ADODB.ParameterDirectionEnum.adParamInput, _
                                             IIf(Len(vTempParm(iLoop)(3)) = 0, 1, Len(vTempParm(iLoop)(3))), _
                                             vTempParm(iLoop)(3)}
                        Else
                            oADOParm(iLoop) = New Object() {vTempParm(iLoop)(0), _
                                    vTempParm(iLoop)(1), _
                                    ADODB.ParameterDirectionEnum.adParamInput, _
                                             Nothing, _
                                             vTempParm(iLoop)(3)}
                        End If
                    End If
                Else '(ie, Value, Type, Length, Desc, Precision, NumericScale)
                    ' Longer rows follow the same size rules and move precision and scale from
                    ' indexes 4 and 5 to indexes 5 and 6. That produces the seven-element form the
                    ' execute routines check for before setting Precision and NumericScale.
                    If Not IsNothing(vTempParm(iLoop)(2)) Then
                        If IsNothing(vTempParm(iLoop)(2)) _
                                Or IsDBNull(vTempParm(iLoop)(2)) _
                                Or Object.Equals(vTempParm(iLoop)(2), "") _
                                Or Not IsNumeric(vTempParm(iLoop)(2)) _
                               Then
                            '03/08/07 changes to allow passing of text values > 64000 chars.
                            If vTempParm(iLoop)(1) >= 200 Then
                                oADOParm(iLoop) = New Object() {vTempParm(iLoop)(0), _
                                        vTempParm(iLoop)(1), _
                                        ADODB.ParameterDirectionEnum.adParamInput, _
                                                 IIf(Len(vTempParm(iLoop)(3)) = 0, 1, Len(vTempParm(iLoop)(3))), _
                                                 vTempParm(iLoop)(3), _
                                                 vTempParm(iLoop)(4), vTempParm(iLoop)(5)}
                            Else
                                oADOParm(iLoop) = New Object() {vTempParm(iLoop)(0), _
                                        vTempParm(iLoop)(1), _
                                        ADODB.ParameterDirectionEnum.adParamInput, _
                                                 Nothing, _
                                                 vTempParm(iLoop)(3), _
                                                 vTempParm(iLoop)(4), vTempParm(iLoop)(5)}
                            End If
                        Else
                            If vTempParm(iLoop)(1) >= 200 Then
                                oADOParm(iLoop) = New Object() {vTempParm(iLoop)(0), _
                                        vTempParm(iLoop)(1), _
                                        ADODB.ParameterDirectionEnum.adParamInput, _
                                                 IIf(Len(vTempParm(iLoop)(3)) = 0, 1, Len(vTempParm(iLoop)(3))), _
                                                 vTempParm(iLoop)(3), _
                                                 vTempParm(iLoop)(4), vTempParm(iLoop)(5)}
                            Else
                                oADOParm(iLoop) = New Object() {vTempParm(iLoop)(0), _
                                        vTempParm(iLoop)(1), _
                                        ADODB.ParameterDirectionEnum.adParamInput, _
                                        vTempParm(iLoop)(2), _
                                        vTempParm(iLoop)(3), _
                                        vTempParm(iLoop)(4), vTempParm(iLoop)(5)}
                            End If
                        End If
                    Else
                        '03/08/07 changes to allow passing of text values > 64000 chars.
                        If vTempParm(iLoop)(1) >= 200 Then
                            oADOParm(iLoop) = New Object() {vTempParm(iLoop)(0), _
                                    vTempParm(iLoop)(1), _
                                    ADODB.ParameterDirectionEnum.adParamInput, _
                                             IIf(Len(vTempParm(iLoop)(3)) = 0, 1, Len(vTempParm(iLoop)(3))), _
                                             vTempParm(iLoop)(3), _
                                             vTempParm(iLoop)(4), vTempParm(iLoop)(5)}
                        Else
                            oADOParm(iLoop) = New Object() {vTempParm(iLoop)(0), _
                                    vTempParm(iLoop)(1), _
                                    ADODB.ParameterDirectionEnum.adParamInput, _
                                             Nothing, _
                                             vTempParm(iLoop)(3), _
                                             vTempParm(iLoop)(4), vTempParm(iLoop)(5)}
                        End If
                    End If
                End If
            Next

        ' The row arrays inside are new arrays built here, so the returned copy shares none of
        ' them with the caller's rows.
        Return oADOParm.Clone
    End Function

    ''' <summary>
    ''' Replaces the Len(strFind) characters starting at 1-based position intStartPos with strRep,
    ''' without checking that strFind actually occurs there. For example, source "SELECT a FROM t"
    ''' with find "a", replacement "b" and start 8 keeps the first 7 characters and the last 15 - 8
    ''' = 7, giving "SELECT b FROM t".
    ''' </summary>
    Public Function ReplaceString(ByRef strSourceString As String, ByRef strFind As Object, ByRef strRep As String, ByRef intStartPos As Short) As String
        Dim strTemp As String
        Dim strTemp2 As String

        'Gets string before the one to replace.
        strTemp = Microsoft.VisualBasic.Left(strSourceString, intStartPos - 1)
        'Gets string after the one to replace.
        strTemp2 = Microsoft.VisualBasic.Right(strSourceString, Microsoft.VisualBasic.Len(strSourceString) - (intStartPos + Microsoft.VisualBasic.Len(strFind) - 1))

        'Adds everything together
        ReplaceString = strTemp & strRep & strTemp2
    End Function

    ''' <summary>
    ''' Counts case-insensitive occurrences of strRep in strSQL from intStartPos up to, but not
    ''' including, intEndPos. The tokens ( ) , { } count wherever they appear, while any other token
    ''' counts only where CheckWord finds a word boundary. So in "ID = x AND PAID = y", "ID" counts
    ''' once, because the second match has "A" before it.
    ''' </summary>
    Public Function Count(ByRef strSQL As String, ByRef strRep As String, ByRef intStartPos As Object, ByRef intEndPos As Object) As Short
        Dim intTempStart As Short
        Dim intCounter As Short

        Dim strTempSQL As String
        '
        'Gets string before the one to replace.
        strTempSQL = Microsoft.VisualBasic.Mid(strSQL, CInt(intStartPos), CInt(intEndPos - intStartPos))
        intTempStart = 1
        ' initialize the start position as the first character
        intCounter = 0
        ' set the counter to zero
        intTempStart = CShort(Microsoft.VisualBasic.InStr(intTempStart, strTempSQL, strRep, Microsoft.VisualBasic.CompareMethod.Text))
        ' locate the first occurrance of the word
        Do While intTempStart > 0

            ' Do loop until no more occurrance of stDelim are found
            If strRep = "(" Or strRep = ")" Or strRep = "," Or strRep = "}" Or strRep = "{" Or CheckWord(strTempSQL, intTempStart, CShort(Microsoft.VisualBasic.Len(strRep))) = True Then
                'Workout whether we are actually counting the right
                'word.  i.e. avoid counting "description" when counting "ID"
                intCounter = intCounter + 1
                ' increment the counter
                intTempStart = CShort(intTempStart + Microsoft.VisualBasic.Len(strRep))
                ' point the start position to the end of the stDelim found
            Else
                ' After a rejected match, the search resumes one character later, so overlapping
                ' candidates are still examined. After a counted match, it skips past the whole
                ' token.
                intTempStart = intTempStart + 1
                ' otherwise set the start pos at the next character
            End If

            intTempStart = CShort(Microsoft.VisualBasic.InStr(intTempStart, strTempSQL, strRep, Microsoft.VisualBasic.CompareMethod.Text))
            ' locate the next occurrance of the work
        Loop
        Count = intCounter
        ' return the # of occurrance of stDelim
    End Function

    ''' <summary>
    ''' Decides whether the WordLen characters at intPos in strSQL form a separate word. The
    ''' character before must be a space or one of ) ( &lt; = , + - * / |, and position 1 counts as
    ''' preceded by a space. The character after must be a space, ) ( &lt; or =, or nothing at all.
    ''' So "ID" passes in "(ID)" but fails in "ID," because a comma is not accepted after the word.
    ''' </summary>
    Public Function CheckWord(ByRef strSQL As String, ByRef intPos As Short, ByRef WordLen As Short) As Boolean
        'Check word checks if strRep is a part/whole word.  For example, if strRep is
        'RO then if the following character is also an alphanumeric then it is returned
        'as false, so the word is not a part/whole word.
        'Similiarly if the previous character is an alphanumeric then it is returned as
        'false.

        Dim strChar As String

        If intPos = 1 Then
            'Ignore any words at the beginning of the string.  i.e. they don't contain spaces
            strChar = " "
        Else : strChar = Microsoft.VisualBasic.Mid(strSQL, intPos - 1, 1)
        End If

        'Ignore any words at beginning of string.  FORMSOF inflectional words
        If Not Microsoft.VisualBasic.StrComp(strChar, " ") = 0 And Not Microsoft.VisualBasic.StrComp(strChar, ")") = 0 And Not Microsoft.VisualBasic.StrComp(strChar, "(") = 0 And Not Microsoft.VisualBasic.StrComp(strChar, "<") = 0 And Not Microsoft.VisualBasic.StrComp(strChar, "=") = 0 And Not Microsoft.VisualBasic.StrComp(strChar, ",") = 0 And Not Microsoft.VisualBasic.StrComp(strChar, "+") = 0 And Not Microsoft.VisualBasic.StrComp(strChar, "-") = 0 And Not Microsoft.VisualBasic.StrComp(strChar, "*") = 0 And Not Microsoft.VisualBasic.StrComp(strChar, "/") = 0 And Not Microsoft.VisualBasic.StrComp(strChar, "|") = 0 Then
            CheckWord = False
        Else
            ' When intPos is the last character, the following character is taken as a space. A
            ' word ending at the string's end makes Mid return "", which the test below also
            ' accepts.
            strChar = CStr(IIf(intPos = Microsoft.VisualBasic.Len(strSQL), " ", Microsoft.VisualBasic.Mid(strSQL, intPos + WordLen, 1)))
            If Not Microsoft.VisualBasic.StrComp(strChar, " ") = 0 And Not Microsoft.VisualBasic.StrComp(strChar, ")") = 0 And Not Microsoft.VisualBasic.StrComp(strChar, "(") = 0 And Not Microsoft.VisualBasic.StrComp(strChar, "<") = 0 And Not Microsoft.VisualBasic.StrComp(strChar, "=") = 0 And Not Microsoft.VisualBasic.StrComp(strChar, "") = 0 Then
                CheckWord = False
            Else
                CheckWord = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Scans a connection string, given as a string or an ADODB.Connection, for a provider key and
    ''' a trailing ;TIMEOUT= value. Its results are msDatabaseType, lTimeout and the rewritten ByRef
    ''' argument; the return value carries nothing.
    ''' </summary>
    Public Function GetDatabaseType(ByRef pConnStr As Object) As String

        Const c_strDBTypeKey As String = "provider"

        Dim strConnStr As String
        Dim strTemp As String
        Dim COMMA As String
        Dim aCompoundKeyValuePair() As String
        Dim aKeyValuePair() As String
        Dim strCurrentKey As String
        Dim intKeyIndex As Short
        Dim intPairIndex As Short


        ' This is the only assignment to the return value, so the function always returns
        ' String.Empty.
        GetDatabaseType = String.Empty
        On Error GoTo ErrorHandler

        If TypeOf (pConnStr) Is String Then
            strConnStr = CStr(pConnStr)
        Else
            If TypeOf (pConnStr) Is ADODB.Connection Then
                strConnStr = CStr(pConnStr.ConnectionString)
            Else
                strConnStr = CStr(pConnStr)
            End If
        End If
        ' Pairs are split on ";" and each pair on "=". Only the lowercased key part is compared,
        ' and the loop stops at the first provider key.
        aCompoundKeyValuePair = Split(strConnStr, Convert.ToString(";"), , Microsoft.VisualBasic.CompareMethod.Binary)

        For intKeyIndex = CShort(LBound(aCompoundKeyValuePair)) To CShort(UBound(aCompoundKeyValuePair))
            aKeyValuePair = Split(aCompoundKeyValuePair(intKeyIndex), Convert.ToString("="), , Microsoft.VisualBasic.CompareMethod.Binary)

            Select Case Microsoft.VisualBasic.LCase(aKeyValuePair(0))
                Case c_strDBTypeKey
                    msDatabaseType = SQLSERVER
                    Exit For
                Case Else

            End Select
        Next intKeyIndex

        ' A text comparison finds ;TIMEOUT= in any letter case. A Timeout key at the very start of
        ' the string, with no ";" before it, is not seen.
        If Microsoft.VisualBasic.InStr(1, Microsoft.VisualBasic.UCase((strConnStr)), Microsoft.VisualBasic.UCase(Convert.ToString(";TIMEOUT=")), Microsoft.VisualBasic.CompareMethod.Text) Then
            Dim iptr1 As Short
            Dim strtimeout As String
            Dim iTimeout As Short

            ' Adding 9, the length of ";TIMEOUT=", points at the first character of the value. For
            ' "Provider=X;Timeout=30", the key starts at 11, so iptr1 is 20 and the timeout text
            ' is "30". Left with 20 - 10 = 10 characters then leaves "Provider=X".
            iptr1 = CShort(Microsoft.VisualBasic.InStr(1, Microsoft.VisualBasic.UCase((strConnStr)), Microsoft.VisualBasic.UCase(Convert.ToString(";TIMEOUT=")), Microsoft.VisualBasic.CompareMethod.Text) + 9)

            strtimeout = Microsoft.VisualBasic.Mid$(strConnStr, iptr1)

            ' Everything after the key is parsed, so the timeout must be the last pair. With
            ' ";Timeout=30;User=u", CShort fails and the handler resumes on the next line. The
            ' string is still trimmed, but iTimeout stays 0.
            iTimeout = CShort(strtimeout)

            ' Writing back through the ByRef argument removes the timeout key from the caller's
            ' variable. If that variable held a connection object, it now holds this string.
            pConnStr = Microsoft.VisualBasic.Left$(strConnStr, iptr1 - 10)

            ' lTimeout only ever rises here; it drops back to 0 when an execute routine consumes
            ' it.
            If iTimeout > lTimeout Then lTimeout = iTimeout
        End If

        Exit Function

ErrorHandler:
        ' Any failure above, such as a non-numeric timeout, lands here. Resume Next continues
        ' after the failing statement, so the rest of the parsing still runs.
        msDatabaseType = SQLSERVER
        strTemp = ""
        Resume Next

    End Function

    ''' <summary>
    ''' Returns, as a string, one more than the number of dots, because the counter is incremented
    ''' before the zero check. "a.b.c" gives "3", and a string without a dot, including an empty
    ''' one, gives "1".
    ''' </summary>
    Public Function CountDots(ByVal str_Renamed As String) As String
        Dim i As Short
        Dim times As Short
        i = 0
        times = 0
        Do
            i = CShort(Microsoft.VisualBasic.InStr(i + 1, str_Renamed, Convert.ToString("."), Microsoft.VisualBasic.CompareMethod.Binary))
            times = CShort(times + 1)
            If i = 0 Then Exit Do
        Loop
        CountDots = CStr(times)
    End Function

    ''' <summary>
    ''' Returns the connection-string text: an object's ConnectionString property when IsReference
    ''' is True, and CStr of the value otherwise. Any error jumps to cleanup, and the function then
    ''' returns what was assigned so far, which is Nothing if the first assignment failed.
    ''' </summary>
    Public Function DecryptString(ByVal vConnectionString As Object) As String

        On Error GoTo cleanup

        If IsReference(vConnectionString) Then
            DecryptString = vConnectionString.ConnectionString
        Else : DecryptString = CStr(vConnectionString)

        End If

cleanup:

    End Function

    ''' <summary>
    ''' Removes every &lt; and &gt; from the value of text-typed parameter rows and returns a copy
    ''' of the outer array. Type codes 8, 129, 130 and 200 to 203 are treated as text. Rows whose
    ''' name starts with XML or HTML, in any letter case, are left alone, as are Nothing, DBNull and
    ''' array values. The edit happens in the caller's row arrays, so "&lt;b&gt;Hi&lt;/b&gt;"
    ''' becomes "bHi/b" in both the returned and the original rows.
    ''' </summary>
    Public Function StripBracket(ByRef avParam As Object) As Object
        Dim iLoop As Short
        Dim iParam As Short
        Dim avTempParam() As Object
        Dim iLen As Short
        Dim sStr As String

        ' parse recordset for any DB specific chars, then return
        avTempParam = CType(avParam, Object())
        ' An empty outer array skips the loop, and an empty copy is returned.
        If UBound(avTempParam) > -1 Then
            For iLoop = LBound(avTempParam) To UBound(avTempParam)
                ' The type column is compared as text, so a numeric type value and its string form
                ' both match.
                Select Case CStr(avTempParam(iLoop)(1))
                    Case "8", _
                         "129", _
                         "200", _
                         "201", _
                         "130", _
                         "202", _
                         "203"

                        ' Rows with more than six elements keep their value at index 4, as in the
                        ' seven-element rows ASPParmTOADOParm builds. Shorter rows are taken to
                        ' end with their value, which covers the five-element converted rows as
                        ' well as three- or four-element caller rows.
                        If UBound(avTempParam(iLoop)) > 5 Then
                            If Not IsNothing(avTempParam(iLoop)(4)) And Not IsArray(avTempParam(iLoop)(4)) And Not IsDBNull(avTempParam(iLoop)(4)) Then
                                If Not UCase(Left$(CStr(avTempParam(iLoop)(0)), 3)) = "XML" And Not UCase(Left$(CStr(avTempParam(iLoop)(0)), 4)) = "HTML" Then
                                    avTempParam(iLoop)(4) = Replace(avTempParam(iLoop)(4), "<", "")
                                    avTempParam(iLoop)(4) = Replace(avTempParam(iLoop)(4), ">", "")
                                End If
                            End If
                        Else
                            iLen = UBound(avTempParam(iLoop))
                            If Not IsNothing(avTempParam(iLoop)(iLen)) And Not IsArray(avTempParam(iLoop)(iLen)) And Not IsDBNull(avTempParam(iLoop)(iLen)) Then
                                If Not UCase(Left$(CStr(avTempParam(iLoop)(0)), 3)) = "XML" And Not UCase(Left$(CStr(avTempParam(iLoop)(0)), 4)) = "HTML" Then
                                    avTempParam(iLoop)(iLen) = Replace(avTempParam(iLoop)(iLen), "<", "")
                                    avTempParam(iLoop)(iLen) = Replace(avTempParam(iLoop)(iLen), ">", "")
                                End If
                            End If
                        End If
                End Select
            Next
        End If

        StripBracket = avTempParam.Clone

    End Function

    ''' <summary>
    ''' Prefixes each % and _ with |, so "50%_off" becomes "50|%|_off". The wildcards then match
    ''' literally only in a LIKE clause that declares | as its ESCAPE character. An existing | is
    ''' not doubled, and an empty input returns "".
    ''' </summary>
    Public Function FormatSQLLikeString(ByVal ch1sStr As String) As String

        FormatSQLLikeString = ""
        '   this is a generic implementation of the like string formatting
        'adjust this implementation to suit the various databases strings.
        If Len(ch1sStr) Then
            FormatSQLLikeString = ch1sStr
            FormatSQLLikeString = Replace(FormatSQLLikeString, "%", "|%")
            FormatSQLLikeString = Replace(FormatSQLLikeString, "_", "|_")
        End If

    End Function

    ''' <summary>
    ''' Writes sSource and sDescription, separated by a blank line, to the Windows event log. Any
    ''' exception inside the Try block is swallowed, so logging failures do not reach the caller.
    ''' </summary>
    Friend Sub RaiseErrorToEventLog(ByVal sSource As String, ByVal sDescription As String, ByVal iEventLogEntryType As System.Diagnostics.EventLogEntryType)
        ' PURPOSE:      Raise our errors to the Windows application eventLog
        '               This insures that we have a log of errors but without the
        '               previous dll host (COM+ container) being purged when an
        '               error being raised to VB needed to be trapped.
        ' DATE:         15/10/2000
        ' IN:           sSource = The source of the error
        '               sDescription = Description of the error
        '               iEventLogEntryType = same as vbLogEventTypeError
        ' OUT:          Nothing
        ' RETURN:       Nothing

        Dim log As System.Diagnostics.EventLog
        Dim logEventName As String = "Northwind"
        Dim sText As String = String.Empty

        '---------------------------------------
        ' Assumes single base execution
        sText = sSource & vbCrLf & vbCrLf & sDescription

        Try

            'determine whether the event log source exist. if not, create it.
            If Not System.Diagnostics.EventLog.SourceExists(sSource) Then
                ' A missing sSource is registered under the fixed log name. Creating an event
                ' source needs administrative rights; when that fails, the exception is caught and
                ' no entry is written.
                System.Diagnostics.EventLog.CreateEventSource(sSource, logEventName)
            End If

            'to Write to Event Log
            log = New System.Diagnostics.EventLog()
            ' The entry's source is the fixed log name rather than sSource, so sSource only shows
            ' in the message text.
            log.Source = logEventName
            log.WriteEntry(sText, System.Diagnostics.EventLogEntryType.Error, 0, 2)
            ' Logged to NT application event log
        Catch ex As Exception
            'do nothing here
        End Try
    End Sub

End Module
