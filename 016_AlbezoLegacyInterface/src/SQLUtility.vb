Imports System.Data.SqlClient

''' <summary>
''' Helpers for ADO commands and recordsets; the value readers never raise errors and return the
''' type's default instead.
''' </summary>
Module SQLUtility

    ' starting ADOUtility.bas
#Region "Public Methods of SQLUtility.bas that were moved from ADOUtility.bas"
   
    ''' <summary>
    '''Collects Parameter Information based off of variant array
    ''' </summary>
    ''' <param name="cmd">The current command being passed in.</param>
    '''<param name="argparams">Variant Array of Parameters.</param>
    Public Sub CollectParams(ByVal cmd As ADODB.Command, ByVal ParamArray argparams() As Object)
        'Arguments in the ParamArray are stored in a zero based, one 
        'dimensional array

        Dim Param As Object
        Dim intParamIndex As Short
        Dim varValue As Object

        ' Only the first argument is read; it must be an array of entries in which item 1 is the
        ' ADO data type and item 2 the value.
        Param = argparams(0)
        ' Parameters are unnamed and appended in array order, so that order must match the
        ' command's parameters.
        For intParamIndex = LBound(Param) To UBound(Param)
            ' Nothing or an empty string is sent as a database NULL of the given type.
            If IsNothing(Param(intParamIndex)(2)) OrElse (TypeOf Param(intParamIndex)(2) Is String AndAlso CStr(Param(intParamIndex)(2)) = "") Then
                cmd.Parameters.Append(cmd.CreateParameter("", Param(intParamIndex)(1), ADODB.ParameterDirectionEnum.adParamInput, , DBNull.Value))
            Else
                varValue = Param(intParamIndex)(2)

                If TypeName(Param(intParamIndex)(2)) = "String" Then
                    ' String parameters are sized to the value's length, so "abc" gets size 3;
                    ' other types leave the size to ADO.
                    cmd.Parameters.Append(cmd.CreateParameter("", Param(intParamIndex)(1), ADODB.ParameterDirectionEnum.adParamInput, Len(varValue), varValue))
                Else
                    cmd.Parameters.Append(cmd.CreateParameter("", Param(intParamIndex)(1), ADODB.ParameterDirectionEnum.adParamInput, , varValue))
                End If

            End If
        Next intParamIndex

    End Sub
    '----------------------------------------------------------
    ' Name:     Function SQLGetStrValuesByCol
    ' Purpose:  Retrieve column value of a record from an ADO recordset
    '           and convert to a string.
    ' Input:    rstRecord = recordset
    '           iColumn = column number of the value to be retrieved
    ' Output:   SQLGetStrValuesByCol = value of the record property in string
    ' Calls:    none
    '----------------------------------------------------------
    Public Function SQLGetStrValuesByCol(ByRef rstRecord As ADODB.Recordset, ByVal iColumn As Short, Optional ByVal sFieldName As String = "") As String
        Dim varValue As Object
        ' Any error, such as an unknown field name, jumps to PROC_ERR and the function returns an
        ' empty string.
        On Error GoTo PROC_ERR

        ' Here and in the readers below, a non-empty field name wins and iColumn is ignored.
        If Len(sFieldName) Then
            varValue = rstRecord.Fields(sFieldName).Value
        Else
            varValue = rstRecord.Fields(iColumn).Value
        End If

        Select Case VarType(varValue)
            Case VariantType.Empty, VariantType.Null, VariantType.Object, VariantType.DataObject, VariantType.Array
                SQLGetStrValuesByCol = String.Empty
            Case Else
                ' Trim removes padding, so "  AB " comes back as "AB".
                SQLGetStrValuesByCol = Trim(varValue)
        End Select

PROC_EXIT:
        Exit Function

PROC_ERR:
        If Err.Number Then
            Err.Clear()
            GoTo PROC_EXIT
        End If
        Resume
    End Function

    '----------------------------------------------------------
    ' Name:     Function SQLGetBoolValuesByCol
    ' Purpose:  Retrieve column value of a record from an ADO recordset
    '           and convert to a boolean.
    ' Input:    rstRecord = recordset
    '           iColumn = column number of the value to be retrieved
    ' Output:   SQLGetBoolValuesByCol = value of the record property in boolean
    ' Calls:    none
    '----------------------------------------------------------
    Public Function SQLGetBoolValuesByCol(ByRef rstRecord As ADODB.Recordset, _
                                    ByVal iColumn As Short, _
                                    Optional ByVal sFieldName As String = "") _
                                    As Boolean

        Dim varValue As Object

        On Error GoTo PROC_ERR

        If Len(sFieldName) Then
            varValue = rstRecord.Fields(sFieldName).Value
        Else
            varValue = rstRecord.Fields(iColumn).Value
        End If
        Select Case VarType(varValue)
            ' Any nonzero number converts to True and zero to False.
            Case VariantType.Short, VariantType.Integer, VariantType.Single, VariantType.Double, VariantType.Date, VariantType.Boolean, VariantType.Decimal, VariantType.Byte
                SQLGetBoolValuesByCol = varValue
            ' NULL and other non-scalar values fall through and return False.
            Case VariantType.Empty, VariantType.Null, VariantType.Object, VariantType.DataObject, VariantType.Array
            Case Else
                ' Numeric text such as "1" converts to True; other text, such as "True", leaves
                ' the result False.
                If IsNumeric(varValue) Then
                    SQLGetBoolValuesByCol = varValue
                Else
                End If
        End Select

PROC_EXIT:
        Exit Function

PROC_ERR:
        If Err.Number Then
            Err.Clear()
            GoTo PROC_EXIT
        End If
        Resume
    End Function
    '----------------------------------------------------------
    ' Name:     Function SQLGetDateValuesByCol
    ' Purpose:  Retrieve column value of a record from an ADO recordset
    '           and convert to a date.
    ' Input:    rstRecord = recordset
    '           iColumn = column number of the value to be retrieved
    ' Output:   SQLGetDateValuesByCol = value of the record property in date
    ' Calls:    none
    '----------------------------------------------------------
    Public Function SQLGetDateValuesByCol(ByRef rstRecord As ADODB.Recordset, _
                                    ByVal iColumn As Short, Optional _
                                    ByVal sFieldName As String = "") _
                                    As Date
        Dim varValue As Object

        On Error GoTo PROC_ERR

        If Len(sFieldName) Then
            varValue = rstRecord.Fields(sFieldName).Value
        Else
            varValue = rstRecord.Fields(iColumn).Value
        End If
        Select Case VarType(varValue)
            Case VariantType.Empty, VariantType.Null, VariantType.Object, VariantType.DataObject, VariantType.Array
                ' Returning here gives the Date default, 1/1/0001 00:00:00, which is also what any
                ' error returns.
                Exit Function
            Case Else
                If IsDate(varValue) Then
                    SQLGetDateValuesByCol = varValue
                Else
                    Exit Function
                End If
        End Select

PROC_EXIT:
        Exit Function

PROC_ERR:
        If Err.Number Then
            Err.Clear()
            GoTo PROC_EXIT
        End If
        Resume
    End Function
    '----------------------------------------------------------
    ' Name:     Function SQLGetIntValuesByCol
    ' Purpose:  Retrieve column value of a record from an ADO recordset
    '           and convert to a integer.
    ' Input:    rstRecord = recordset
    '           iColumn = column number of the value to be retrieved
    ' Output:   SQLGetIntValuesByCol = value of the record property in integer
    ' Calls:    none
    '----------------------------------------------------------
    Public Function SQLGetIntValuesByCol(ByRef rstRecord As ADODB.Recordset, _
                                    ByVal iColumn As Short, _
                                    Optional ByVal sFieldName As String = "") _
                                    As Short
        Dim varValue As Object

        On Error GoTo PROC_ERR

        If Len(sFieldName) Then
            varValue = rstRecord.Fields(sFieldName).Value
        Else
            varValue = rstRecord.Fields(iColumn).Value
        End If
        Select Case VarType(varValue)
            Case VariantType.Short, VariantType.Integer, VariantType.Single, VariantType.Double, VariantType.Date, VariantType.Decimal, VariantType.Byte
                ' Conversion to Short rounds half to even, so 2.5 gives 2 and 3.5 gives 4; values
                ' outside -32768 to 32767 overflow, and the handler turns that into 0.
                SQLGetIntValuesByCol = varValue
            Case VariantType.Empty, VariantType.Null, VariantType.Object, VariantType.DataObject, VariantType.Array
            Case Else
                If IsNumeric(varValue) Then
                    SQLGetIntValuesByCol = varValue
                Else
                End If
        End Select

PROC_EXIT:
        Exit Function

PROC_ERR:
        If Err.Number Then
            Err.Clear()
            GoTo PROC_EXIT
        End If
        Resume
    End Function
    '----------------------------------------------------------
    ' Name:     Function SQLGetSingleValuesByCol
    ' Purpose:  Retrieve column value of a record from an ADO recordset
    '           and convert to a single.
    ' Input:    rstRecord = recordset
    '           iColumn = column number of the value to be retrieved
    ' Output:   SQLGetSingleValuesByCol = value of the record property in single
    ' Calls:    none
    '----------------------------------------------------------
    Public Function SQLGetSingleValuesByCol(ByRef rstRecord As ADODB.Recordset, _
                                    ByVal iColumn As Short, _
                                    Optional ByVal sFieldName As String = "") _
                                    As Single
        Dim varValue As Object
        On Error GoTo PROC_ERR

        If Len(sFieldName) Then
            varValue = rstRecord.Fields(sFieldName).Value
        Else
            varValue = rstRecord.Fields(iColumn).Value
        End If
        Select Case VarType(varValue)
            Case VariantType.Empty, VariantType.Null, VariantType.Object, VariantType.DataObject, VariantType.Array
            Case Else
                ' Single holds about seven significant digits, so 123456789 comes back as
                ' 123456792.
                If IsNumeric(varValue) Then
                    SQLGetSingleValuesByCol = varValue
                Else
                End If
        End Select

PROC_EXIT:
        Exit Function

PROC_ERR:
        If Err.Number Then
            Err.Clear()
            GoTo PROC_EXIT
        End If
        Resume
    End Function
    '----------------------------------------------------------
    ' Name:     Function SQLGetDoubleValuesByCol
    ' Purpose:  Retrieve column value of a record from an ADO recordset
    '           and convert to a double.
    ' Input:    rstRecord = recordset
    '           iColumn = column number of the value to be retrieved
    ' Output:   SQLGetDoubleValuesByCol = value of the record property in double
    ' Calls:    none
    '----------------------------------------------------------
    Public Function SQLGetDoubleValuesByCol(ByRef rstRecord As ADODB.Recordset, _
                                    ByVal iColumn As Short, _
                                    Optional ByVal sFieldName As String = "") _
                                    As Double
        Dim varValue As Object

        On Error GoTo PROC_ERR

        If Len(sFieldName) Then
            varValue = rstRecord.Fields(sFieldName).Value
        Else
            varValue = rstRecord.Fields(iColumn).Value
        End If
        Select Case VarType(varValue)
            ' NULL returns 0; numeric text is converted as well.
            Case VariantType.Empty, VariantType.Null, VariantType.Object, VariantType.DataObject, VariantType.Array
            Case Else
                If IsNumeric(varValue) Then
                    SQLGetDoubleValuesByCol = varValue
                Else
                End If
        End Select

PROC_EXIT:
        Exit Function

PROC_ERR:
        If Err.Number Then
            Err.Clear()
            GoTo PROC_EXIT
        End If
        Resume
    End Function

    '----------------------------------------------------------
    ' Name:     Function SQLString
    ' Purpose:  Builds a string of data that is concanentated in the
    '           Correct data format for use in a sql statement
    '   In:     vData       - The variant data
    '           vDataType   - The datatype of the datas structure
    '   Out:    SQLString   - the formatted data string
    '  Calls:   none
    '----------------------------------------------------------
    Public Function SQLString(ByVal vData As Object, _
                              Optional ByRef vDataType As Object = -1) As String
        ' The default of -1 matches no case, so a value without a type is quoted as text.
        Dim sqlstring_Renamed As String
        sqlstring_Renamed = vbNullString


        Select Case vDataType
            ' Numbers are written without quotes; anything not numeric becomes NULL.
            Case VariantType.Decimal, VariantType.Decimal, VariantType.Double, VariantType.Short, VariantType.Integer, VariantType.Single
                If IsNumeric(vData) Then
                    sqlstring_Renamed = Convert.ToString(If(TypeOf vData Is String, CDbl(vData), vData), Globalization.CultureInfo.InvariantCulture)
                Else
                    sqlstring_Renamed = "NULL"
                End If
            Case VariantType.Boolean
                ' A Boolean never yields NULL: nonzero gives 1, while zero and any non-numeric
                ' value give 0.
                If IsNumeric(vData) Then : If CBool(vData) Then : sqlstring_Renamed = "1"
                    Else : sqlstring_Renamed = "0"
                    End If
                Else : sqlstring_Renamed = "0"
                End If
            Case VariantType.Date
                ' Dates are quoted in a culture-independent format; a value that is not a date becomes NULL.
                If IsDate(vData) Then : sqlstring_Renamed = "'" & CDate(vData).ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
                Else : sqlstring_Renamed = "NULL"
                End If
            Case VariantType.String
                ' Single quotes are doubled, so it's becomes 'it''s'; an empty string or Nothing
                ' becomes NULL.
                If Len(vData) Then : sqlstring_Renamed = "'" & Replace(CStr(vData), "'", "''") & "'"
                Else : sqlstring_Renamed = "NULL"
                End If
            Case Else
                ' Other types are always quoted and never become NULL.
                sqlstring_Renamed = "'" & Replace(CStr(vData), "'", "''") & "'"
        End Select


        SQLString = sqlstring_Renamed
    End Function
#End Region

End Module
