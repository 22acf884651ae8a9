' Builds parameterized SQL for the TaxRates, TaxCode, TaxSchedule and TaxSchedToTaxCode tables and
' runs each statement through COMUtils.MainExecute, using the msConnectionString inherited from
' Executor. The add and update methods take a ParamArray of caller entries; the first item of each
' entry is a column name that SafeColumnName checks before it is spliced into the SQL text, and
' COMUtils.ASPParmTOADOParm turns the same array into ADO parameters. Fixed parameters are then
' appended so their order matches the trailing "?" placeholders. AddTaxSchedule and DeleteTax
' route their two statements through a TransactionHelper so that both statements commit or abort
' together.
Imports Albezo.LegacyInterface.FenbeLia
Imports System.Runtime.InteropServices
Namespace Tax
''' <summary>
''' AutoDual exposes every public method to COM clients under the ProgId, so changing a public
''' signature changes the COM interface.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), Guid("c434db7f-771c-4a3f-abb0-10ed0cf444d1"), ProgId("CPTax.TaxRate")> Public Class TaxRate
    Inherits Executor
    ''' <summary>
    ''' Passed as the error source when SafeColumnName raises.
    ''' </summary>
    Private Const msOBJECT_NAME As String = "Albezo.TaxRate.Main"

    Public Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' Column names cannot be bound as parameters, so they are checked here. Only an identifier of
    ''' letters, digits and underscores that does not start with a digit is accepted, optionally in
    ''' square brackets: "Rate_2" and "[Rate]" pass, while "Rate; x" raises error 5, which the
    ''' caller's On Error handler then catches.
    ''' </summary>
    Private Shared Function SafeColumnName(ByVal vName As Object) As String
        Dim sName As String = CStr(vName)
        If Not System.Text.RegularExpressions.Regex.IsMatch(sName, "^\[?[A-Za-z_][A-Za-z0-9_]*\]?$") Then
            Err.Raise(5, msOBJECT_NAME, "Invalid column name")
        End If
        Return sName
    End Function

    ''' <summary>
    ''' Returns the generated TaxRateId. It returns an empty string when sCode or sCreatedBy is
    ''' empty or when no column entries are passed; in those cases nothing is inserted. sCode is
    ''' stored in TaxCodeID.
    ''' </summary>
    Public Function AddTaxRate(ByVal oDBConnection As Object, ByVal sCode As String, ByVal sCreatedBy As String, ByVal ParamArray avParameters() As Object) As String
        On Error GoTo ErrHandler
        Dim vParms As Object, iDataParms As Short, iParms As Short
        Dim sSql As String = String.Empty
        Dim sParms As String = String.Empty
        Dim sNewId As String = String.Empty

        'if either sCode or sCreatedBy is invalid then DO NOT continue
        If (Len(sCreatedBy) = 0) Or (Len(sCode) = 0) Then Return String.Empty


        'Build Field and Parameter List
        If UBound(avParameters) > -1 Then
            sSql = "("
            sParms = "("

            ' With the entries ("Rate", …) and ("Active", …), the loop yields "INSERT INTO
            ' TaxRates (Rate, Active, TaxCodeID, TaxRateId, CreatedBy, CreatedOn) VALUES (?, ?, ?,
            ' ?, ?, GetDate())".
            For iParms = LBound(avParameters) To UBound(avParameters)
                iDataParms = iDataParms + 1
                sSql = sSql & SafeColumnName(avParameters(iParms)(0)) & ", "
                sParms = sParms & "?, "
            Next

            sSql = sSql & "TaxCodeID, TaxRateId, CreatedBy, CreatedOn)"
            sParms = sParms & "?, ?, ?, GetDate())"

            sSql = "INSERT INTO TaxRates " & sSql & " VALUES " & sParms
        End If

        ' An empty ParamArray leaves sSql empty, so the method exits here.
        If Len(sSql) = 0 Then Return String.Empty

        sNewId = COMUtils.GetUniqueId()
        vParms = COMUtils.ASPParmTOADOParm(CType(avParameters, Object))

        ' Three slots are added after the caller's parameters, in the same order as the TaxCodeID,
        ' TaxRateId and CreatedBy placeholders. CreatedOn comes from GetDate() and needs no
        ' parameter.
        ReDim Preserve vParms(UBound(vParms) + 3)
        vParms(UBound(vParms) - 2) = New Object() {"TaxCodeId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sCode}
        vParms(UBound(vParms) - 1) = New Object() {"TaxRateId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sNewId}
        vParms(UBound(vParms)) = New Object() {"CreatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sCreatedBy}

        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSql, vParms)
        AddTaxRate = sNewId
        Exit Function

ErrHandler:

        ' The return value is never assigned on this path.
        COMUtils.RaiseErrorToEventLog(True)

    End Function
    ''' <summary>
    ''' Works like AddTaxRate but has no code argument. The generated id fills the placeholder for
    ''' the Code column, and it is also the value the method returns.
    ''' </summary>
    Public Function AddTaxCode(ByVal oDBConnection As Object, ByVal sCreatedBy As String, ByVal ParamArray avParameters() As Object) As String
        On Error GoTo ErrHandler
        Dim vParms As Object, iDataParms As Short, iParms As Short
        Dim sSql As String = String.Empty
        Dim sParms As String = String.Empty
        Dim sNewId As String = String.Empty

        'if sCreatedBy is invalid then DO NOT continue
        If (Len(sCreatedBy) = 0) Then Return String.Empty


        'Build Field and Parameter List
        If UBound(avParameters) > -1 Then
            sSql = "("
            sParms = "("

            For iParms = LBound(avParameters) To UBound(avParameters)
                iDataParms = iDataParms + 1
                sSql = sSql & SafeColumnName(avParameters(iParms)(0)) & ", "
                sParms = sParms & "?, "
            Next

            ' Only two placeholders trail the caller columns here, for Code and CreatedBy.
            sSql = sSql & "Code, CreatedBy, CreatedOn)"
            sParms = sParms & "?, ?, GetDate())"

            sSql = "INSERT INTO TaxCode " & sSql & " VALUES " & sParms
        End If

        If Len(sSql) = 0 Then Return String.Empty

        sNewId = COMUtils.GetUniqueId()
        vParms = COMUtils.ASPParmTOADOParm(CType(avParameters, Object))

        ' Two slots are appended, in the order Code then CreatedBy, to match the placeholders.
        ReDim Preserve vParms(UBound(vParms) + 2)
        vParms(UBound(vParms) - 1) = New Object() {"TaxCodeId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sNewId}
        vParms(UBound(vParms)) = New Object() {"CreatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sCreatedBy}

        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSql, vParms)
        AddTaxCode = sNewId
        Exit Function

ErrHandler:

        COMUtils.RaiseErrorToEventLog(True)

    End Function
    ''' <summary>
    ''' Inserts a schedule row and a row linking it to sTaxCodeID with effective date dDate, both in
    ''' one transaction. Returns the new TaxScheduleID, or an empty string when the input is empty
    ''' or an error occurs.
    ''' </summary>
    Public Function AddTaxSchedule(ByVal oDBConnection As Object, ByVal sCreatedBy As String, ByVal sTaxCodeID As String, ByVal sName As String, ByVal dDate As DateTime) As String

        Dim oTrans As TransactionHelper
        oTrans = New TransactionHelper(oDBConnection, msConnectionString)
        ' From here on, MainExecute receives the helper in place of the caller's connection, so
        ' both inserts run through the helper's transaction. The helper is created before On
        ' Error, so a failure in its constructor is not handled below.
        oDBConnection = oTrans

        On Error GoTo ErrHandler
        Dim vParms As Object
        Dim sSqlTS As String = String.Empty
        Dim sSqlTST As String = String.Empty
        Dim sSqlTSTC As String = String.Empty
        Dim sTaxScheduleTaxCode As String = String.Empty
        Dim sNewId As String = String.Empty


        '-------------------------
        '
        ' Make sure we have good values
        '
        '--------------------------


        If (Len(sCreatedBy) = 0) Or (Len(sTaxCodeID) = 0) Or (Len(sName) = 0) Or (Len(CType(dDate, String)) = 0) Then

            ' No transaction has been started yet, so there is nothing to abort before returning.
            Return String.Empty

        End If

        sNewId = COMUtils.GetUniqueId()
        sTaxScheduleTaxCode = COMUtils.GetUniqueId()

        ' New schedules always start with Deleted = 0 and Status = 0.
        sSqlTS = "Insert INTO TaxSchedule (TaxScheduleID, Name, CreatedOn, CreatedBy, Deleted, Status) " _
                    & " Values (?, ?, GetDate(), ?, 0, 0) "

        ' ApplyToBaseAmount is always set to 1 for the linked code.
        sSqlTST = "Insert INTO TaxSchedToTaxCode (TaxSchedToTaxCodeID, TaxScheduleID, TaxCodeID, EffectiveDate,  CreatedOn, CreatedBy, ApplyToBaseAmount)" _
                    & " Values (?, ?, ?, ?, GetDate(), ?, 1)"


        If Len(sSqlTS) = 0 Then

            Return String.Empty

        End If


        ' Parameters are positional and follow the placeholders: id, then name (up to 255 wide
        ' characters), then creator.
        vParms = New Object(2) {}
        vParms(0) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sNewId}
        vParms(1) = New Object() {"P2", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, sName}
        vParms(2) = New Object() {"P3", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sCreatedBy}

        oTrans.StartTransactionIfNotStarted()

        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSqlTS, vParms)

        vParms = New Object(4) {}
        ' The link row gets its own new id, and P2 reuses sNewId so the link points at the
        ' schedule inserted just before.
        vParms(0) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sTaxScheduleTaxCode}
        vParms(1) = New Object() {"P2", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 255, sNewId}
        vParms(2) = New Object() {"P3", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sTaxCodeID}
        vParms(3) = New Object() {"P4", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, Nothing, dDate}
        vParms(4) = New Object() {"P5", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sCreatedBy}

        oTrans.StartTransactionIfNotStarted()

        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSqlTST, vParms)

        ' The commit happens before the cache is cleared, so the cache is only invalidated after
        ' both inserts succeed.
        oTrans.CompleteTransactionIfActive()

        'This will remove the whole list of Tax Schedules from the cache so all users have it
        'Properly up to date.  This may seem draconian but without this, when the user refreshes
        'the tax schedules, they may miss the new taxcode and not be able to add it to the schedule

        MemCache.CacheRemove("TaxScheduleNameValueList", CacheRegion.NameValueList, True)
        AddTaxSchedule = sNewId

        Exit Function

ErrHandler:
        ' If the link insert fails, aborting here also undoes the schedule insert.
        oTrans.AbortTransactionIfActive()

        COMUtils.RaiseErrorToEventLog(True)

    End Function
    ''' <summary>
    ''' A soft delete: it flags the TaxCode row as Deleted and sets Active = 0 on the TaxRates that
    ''' reference it. Returns 0 on success or empty input, and -1 on error.
    ''' </summary>
    Public Function DeleteTax(ByVal oDBConnection As Object, ByVal sTaxCodeID As String, ByVal sUpdatedBy As String) As Integer
        Dim oTrans As TransactionHelper
        oTrans = New TransactionHelper(oDBConnection, msConnectionString)
        oDBConnection = oTrans

        'UpdateTaxes
        On Error GoTo ErrHandler
        Dim sSql As String = String.Empty
        Dim avTaxParms(1) As Object


        '-------------------------
        '
        ' Make sure we have good values
        '
        '--------------------------
        If (Len(sTaxCodeID) = 0) Or (Len(sUpdatedBy) = 0) Then

            Exit Function

        End If
        ' One array serves both updates because each statement takes the updater first and the tax
        ' code id second.
        avTaxParms(0) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sUpdatedBy}
        avTaxParms(1) = New Object() {"P2", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sTaxCodeID}

        '-------------------------
        '
        ' Sql to UpdateTaxCodes
        '
        '----------------

        '--------------
        '
        'Update the taxcode to mark it deleted
        '
        '--------------
        sSql = "Update TaxCode SET UpdatedOn =GetDate(), UpdatedBy = ?, Deleted = 1 " _
                    & "WHERE Code = ? "
        ' The first update matches the id against the Code column, while the second matches it
        ' against TaxCodeId.
        oTrans.StartTransactionIfNotStarted()

        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSql, CType(avTaxParms, Object))

        '--------------
        '
        'Update the taxrates that reference this taxcode
        '
        '--------------

        sSql = "Update TaxRates SET UpdatedOn =GetDate(), UpdatedBy = ?, Active = 0 " _
                    & "WHERE TaxCodeId = ? "

        oTrans.StartTransactionIfNotStarted()

        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSql, CType(avTaxParms, Object))

        ' Both updates commit together, or neither does.
        oTrans.CompleteTransactionIfActive()

        Exit Function

ErrHandler:

        ' The -1 is set before aborting, so it is already assigned when the error is reported.
        DeleteTax = -1

        oTrans.AbortTransactionIfActive()

        COMUtils.RaiseErrorToEventLog(True)

    End Function
    ''' <summary>
    ''' Updates the caller's columns on one rate and stamps the updater. Returns 0 on success or
    ''' when there is nothing to do, and -1 on error. No transaction is used because it is a single
    ''' statement.
    ''' </summary>
    Public Function UpdateTaxRate(ByVal oDBConnection As Object, ByVal sTaxRateId As String, ByVal sUpdatedBy As String, ByVal ParamArray avParameters() As Object) As Integer
        On Error GoTo ErrHandler

        Dim iParms As Short, iDataParms As Short
        Dim sSql As String = String.Empty
        Dim vParms As Object

        '-------------------------
        '
        ' Make sure we have good values
        '
        '--------------------------
        If (Len(sTaxRateId) = 0) Or (Len(sUpdatedBy) = 0) Then

            Exit Function

        End If

        '-------------------------
        '
        ' Build SQL SET Clause
        '
        '-------------------------
        If UBound(avParameters) > -1 Then

            For iParms = LBound(avParameters) To UBound(avParameters)

                iDataParms = iDataParms + 1
                ' The entry ("Rate", …) yields "UPDATE TaxRates SET Rate = ?, UpdatedBy = ?,
                ' UpdatedOn = GetDate() WHERE TaxRateId = ?".
                sSql = sSql & SafeColumnName(avParameters(iParms)(0)) & " = ?, "

            Next

            '-------------------------
            '
            ' Build SQL statement
            '
            '-------------------------

            sSql = "UPDATE TaxRates SET " & sSql & "UpdatedBy = ?, UpdatedOn = GetDate() WHERE TaxRateId = ?"

        End If

        ' Reached with an empty sSql only when no column entries are given.
        If Len(sSql) = 0 Then

            Exit Function

        End If

        '-------------------------
        '
        ' Build parameter array
        '
        '-------------------------

        vParms = COMUtils.ASPParmTOADOParm(CType(avParameters, Object))

        '-------------------------
        '
        ' Add UpdatedBy and TaxRateId values to ADO Parameter array
        '
        '-------------------------

        ReDim Preserve vParms(UBound(vParms) + 2)

        ' These two are appended last because UpdatedBy and the WHERE TaxRateId placeholders come
        ' after all caller columns.
        vParms(UBound(vParms) - 1) = New Object() {"UpdatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sUpdatedBy}
        vParms(UBound(vParms)) = New Object() {"TaxRateID", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sTaxRateId}

        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSql, vParms)

        Exit Function

ErrHandler:

        UpdateTaxRate = -1

        COMUtils.RaiseErrorToEventLog(True)

    End Function


End Class
End Namespace
