Imports System.Runtime.InteropServices
Imports ADODB

Namespace Tax
''' -----------------------------------------------------------------------------
''' Project	 : AlbezoCOM
''' Class	 : Tax.TaxSchedule
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' This class contains methods to manage Tax Schedule methods.
''' </summary>
''' -----------------------------------------------------------------------------
<ComVisible(True), ClassInterface(ClassInterfaceType.AutoDual), Guid("2fb6a5df-07af-4ba7-913a-60f1ac9c70bc"), ProgIdAttribute("CPTax.TaxSchedule")>
Public Class TaxSchedule
    Inherits Executor

#Region "Const"
	Private Const msOBJECT_NAME As String = "Albezo.TaxSchedule.Main"
#End Region

#Region "AddTaxSchedule"
	''' <summary>
	''' This function inserts a new record to the Tax Schedule Table using the parameter values that
	''' were passed to it. If the passed parameters contain any values other than the default values, 
	''' it appends them to the original insert statement and writes the record. 
	''' </summary>
	''' <param name="oDBConnection">Current database connection object</param>
	''' <param name="sCreatedBy">User adding the new Tax Schedule </param>
	''' <param name="avParameters">Array containing FieldName, DataType, Direction, Size and
	''' Value for TaxSchedule table</param>
	''' <returns>TaxSchedule record ID is returned</returns>
	''' -----------------------------------------------------------------------------
	Public Function AddTaxSchedule(ByVal oDBConnection As Object, ByVal sCreatedBy As String, ByVal ParamArray avParameters() As Object) As String
		'
		' Variable Declarations
		'
		' String Declarations
		Dim sSQL As String = String.Empty
		Dim sUID As String = String.Empty
		Dim sValueString As String = String.Empty
		' Integer Declarations
		Dim iCount As Short
		' Array Declarations
		Dim avADOParameters As Object
		' Short Declarations
		Dim iUpperBound As Short
		Dim iLoop As Short

		On Error GoTo ErrHandler

		'
		' Exit Function if no User ID is passed, as it is required
		'
		If Len(sCreatedBy) = 0 Then Return String.Empty
		'
		' Creates Inline SQL statement from the Passed in ParameterArray
		'
		If UBound(avParameters) > -1 Then
			sSQL = "("
			sValueString = "("
			' Element 0 of each caller entry is the column name. The value is bound later through
			' the same entry.
			For iLoop = LBound(avParameters) To UBound(avParameters)
				iCount = iCount + 1
				' Each name is bracket-quoted before it goes into the SQL text; values are never
				' concatenated, only bound.
				sSQL = sSQL & QuoteColumnName(CStr(avParameters(iLoop)(0))) & ", "
				sValueString = sValueString & "?, "
			Next iLoop
			' The fixed columns follow the caller's columns in the same order as the two entries
			' appended below. CreatedOn is set from the database server clock.
			sSQL = sSQL & "TaxScheduleID, CreatedBy, CreatedOn)"
			sValueString = sValueString & "?, ?, GetDate())"
			' Example with columns Name and Description: INSERT INTO TaxSchedule ([Name],
			' [Description], TaxScheduleID, CreatedBy, CreatedOn) VALUES (?, ?, ?, ?, GetDate()).
			sSQL = "INSERT INTO TaxSchedule " & sSQL & " VALUES " & sValueString
		End If
		'
		' Exit Function if SQL Length is zero
		'
        If Len(sSQL) = 0 Then Return String.Empty
		'
		' MainExecute
		'
		sUID = COMUtils.GetUniqueId
		' The caller's entries come first so their values line up with the column placeholders,
		' which precede the fixed ones.
		avADOParameters = ASPParmTOADOParm(New Object() {avParameters})
		iUpperBound = UBound(avADOParameters)
		' Preserve keeps the converted entries and adds two slots. With 3 caller entries the bound
		' goes from 2 to 4, and slots 3 and 4 hold the ID and user.
		ReDim Preserve avADOParameters(iUpperBound + 2)
		avADOParameters(iUpperBound + 1) = New Object() {"TaxScheduleId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sUID}
		avADOParameters(iUpperBound + 2) = New Object() {"CreatedBy", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sCreatedBy}

		' The '?' markers bind by position, so the fixed entries must stay in the order the column
		' list names them.
		COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, avADOParameters)

		If UBound(avParameters) > -1 Then
			' Drops the cached schedule list so a later read is not served the list from before
			' this insert.
			CPCache.MemCache.CacheRemove("TaxScheduleNameValueList", CPCache.CacheRegion.NameValueList, True)
		End If

		' The ID is assigned only after the insert returns. The error path leaves the result
		' unset, and a call with no columns returns an empty string.
		AddTaxSchedule = sUID

		Exit Function
ErrHandler:
		COMUtils.RaiseErrorToEventLog(True)
	End Function

#End Region

#Region "UpdateTaxSchedule"

    ''' -----------------------------------------------------------------------------
    ''' Project	 : AlbezoCOM
    ''' Class	 : Tax.TaxSchedule
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function updates an existing record on the Tax Schedule Table with the passed Parameters
    ''' </summary>
    ''' <param name="sTaxScheduleId">Unique Id of the Tax Schedule to be updated </param>
    ''' <param name="sUpdatedBy">User updating or modifying the existing Tax Schedule Record</param>
    ''' <param name="avParameters">Array containing FieldName, DataType, Direction, Size and
    ''' Value for TaxSchedule table</param>
    ''' <remarks>Zero is returned unless under error, in which case
    ''' DbSelFail is set to -1 and returned to the calling function </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function UpdateTaxSchedule(ByVal oDBConnection As Object, ByVal sTaxScheduleId As String, ByVal sUpdatedBy As String, ByVal ParamArray avParameters() As Object) As Integer
        ' Integer Declarations
        Dim DbSelFail As Integer
        Dim iCount As Short
        ' Array Declarations
        Dim avADOParameters As Object
        ' String declarations
        Dim sSQL As String = String.Empty
        ' Short Declarations
        Dim iUpperBound As Short
        Dim iLoop As Short

        On Error GoTo ErrHandler
        '
        ' Exits Function if no Record ID or User ID is passed
        '
        If Len(sTaxScheduleId) = 0 Or Len(sUpdatedBy) = 0 Then Exit Function

        '
        ' Creates Inline SQL statement from the Passed in ParameterArray
        '
        If UBound(avParameters) > -1 Then
            For iLoop = LBound(avParameters) To UBound(avParameters)
                iCount = iCount + 1
                sSQL = sSQL & QuoteColumnName(CStr(avParameters(iLoop)(0))) & " = ?, "
            Next iLoop
            ' Example with columns Name and Rate: UPDATE TaxSchedule SET [Name] = ?, [Rate] = ?,
            ' UpdatedBy = ?, UpdatedOn = GetDate() WHERE TaxScheduleId = ?. UpdatedBy must be
            ' bound before TaxScheduleId.
            sSQL = "UPDATE TaxSchedule SET " & sSQL & "UpdatedBy = ?, UpdatedOn = GetDate() WHERE TaxScheduleId = ?"
        End If

        '
        ' Exit Function if SQL Length is zero
        '
        If Len(sSQL) = 0 Then Exit Function
        '
        ' MainExecute
        '
        avADOParameters = ASPParmTOADOParm(New Object() {avParameters})
        iUpperBound = UBound(avADOParameters)
        ' Adds two slots after the converted caller entries. With 3 entries the upper bound goes
        ' from 2 to 4.
        ReDim Preserve avADOParameters(iUpperBound + 2)
        avADOParameters(iUpperBound + 1) = New Object() {"UpdatedBy", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sUpdatedBy}
        avADOParameters(iUpperBound + 2) = New Object() {"TaxScheduleId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sTaxScheduleId}

        ' The '?' markers are positional, so only the order of the entries matters, not their
        ' names.
        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, avADOParameters)

        If UBound(avParameters) <= -1 Then
            Exit Function
        End If
        ' Reached only after a successful update with at least one column, so the cached
        ' name/value list is rebuilt on the next read.
        CPCache.MemCache.CacheRemove("TaxScheduleNameValueList", CPCache.CacheRegion.NameValueList, True)

        Exit Function
ErrHandler:
        ' Missing IDs or an empty parameter list return 0, the same value as a successful update.
        DbSelFail = -1
        COMUtils.RaiseErrorToEventLog(True)
        UpdateTaxSchedule = DbSelFail
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Project	 : AlbezoCOM
    ''' Class	 : Tax.TaxSchedule
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function updates an existing record on the TaxSchedToTaxCode Table with the passed Parameters
    ''' </summary>
    ''' <param name="sTaxScheduleId">Unique Id of the TaxSchedule to be updated </param>
    ''' <param name="sUpdatedBy">User updating or modifying the existing TaxSchedToTaxCode Record</param>
    ''' <param name="sTaxCodeID">Unique ID of the TaxRate</param>
    ''' <param name="dDate">Efective Date of the TaxRate</param>
    ''' <remarks>Zero is returned unless under error, in which case
    ''' DbSelFail is set to -1 and returned to the calling function </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function UpdateTaxSchedToTaxCode(ByVal oDBConnection As Object, ByVal sTaxScheduleId As String, ByVal sTaxCodeID As String, ByVal dDate As Date, ByVal sUpdatedBy As String, ByVal ParamArray avParameters() As Object) As Integer
        ' Integer Declarations
        Dim DbSelFail As Integer
        Dim iCount As Short
        ' Array Declarations
        Dim avADOParameters As Object
        ' String declarations
        Dim sSQL As String = String.Empty
        ' Short Declarations
        Dim iUpperBound As Short
        Dim iLoop As Short

        On Error GoTo ErrHandler
        '
        ' Exits Function if no Record ID or User ID is passed
        '
        If Len(sTaxScheduleId) = 0 Or Len(sTaxCodeID) = 0 Or Len(CStr(dDate)) = 0 Or Len(sUpdatedBy) = 0 Then Exit Function

        '
        ' Creates Inline SQL statement from the Passed in ParameterArray
        '
        If UBound(avParameters) > -1 Then
            For iLoop = LBound(avParameters) To UBound(avParameters)
                iCount = iCount + 1
                sSQL = sSQL & QuoteColumnName(CStr(avParameters(iLoop)(0))) & " = ?, "
            Next iLoop
            ' The WHERE compares EffectiveDate by equality, so dDate must match the stored value
            ' including its time part.
            sSQL = "UPDATE TaxSchedToTaxCode SET " & sSQL & "UpdatedBy = ?, UpdatedOn = GetDate() " & _
                " WHERE TaxScheduleId = ? AND TaxCodeID = ? and EffectiveDate = ?"
        End If

        '
        ' Exit Function if SQL Length is zero
        '
        If Len(sSQL) = 0 Then Exit Function
        '
        ' MainExecute
        '
        avADOParameters = ASPParmTOADOParm(New Object() {avParameters})
        iUpperBound = UBound(avADOParameters)
        ' Four fixed entries follow the caller's, in the same order as their placeholders:
        ' UpdatedBy, TaxScheduleId, TaxCodeID, then the date.
        ReDim Preserve avADOParameters(iUpperBound + 4)
        avADOParameters(iUpperBound + 1) = New Object() {"UpdatedBy", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sUpdatedBy}
        avADOParameters(iUpperBound + 2) = New Object() {"TaxScheduleId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sTaxScheduleId}
        avADOParameters(iUpperBound + 3) = New Object() {"TaxCodeID", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sTaxCodeID}
        avADOParameters(iUpperBound + 4) = New Object() {"dDate", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, Nothing, dDate}

        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, avADOParameters)

        Exit Function
ErrHandler:
        ' Failures return -1. Missing IDs or an empty parameter list return 0, the same as a
        ' successful update.
        DbSelFail = -1
        COMUtils.RaiseErrorToEventLog(True)
        UpdateTaxSchedToTaxCode = DbSelFail
    End Function

#End Region

#Region "AddTransaction"


    ''' <summary>
    ''' Copies the schedule's tax links from dOldDate to dNewDate through the Tax_CopyTaxSchedule
    ''' stored procedure. It returns an empty string in every path, and returns before the call if
    ''' the user or schedule ID is empty.
    ''' </summary>
    Public Function AddCopyApplyTaxLinks(ByVal oDBConnection As Object, ByVal sCreatedBy As String, ByVal sTaxScheduleId As String, ByVal dNewDate As Date, ByVal dOldDate As Date) As String
        AddCopyApplyTaxLinks = String.Empty
        '
        ' Variable Declarations
        '
        ' String Declarations
        Dim sUID As String = String.Empty
        Dim avParameters() As Object = New Object(2) {}
        Dim sValueString As String = String.Empty

        On Error GoTo ErrHandler

        '
        ' Exit Function if no User ID is passed, as it is required
        '
        If Len(sCreatedBy) = 0 Or Len(sTaxScheduleId) = 0 Or _
             Len(CStr(dNewDate)) = 0 Or Len(CStr(dOldDate)) = 0 Then Exit Function

        ' Entries are passed as old date, new date, then schedule ID.
        avParameters(0) = New Object() {"OldDate", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, Nothing, dOldDate}
        avParameters(1) = New Object() {"Date", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, Nothing, dNewDate}
        avParameters(2) = New Object() {"TaxScheduleID", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sTaxScheduleId}
        COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, "Tax_CopyTaxSchedule", New Object() {avParameters})

        Exit Function
ErrHandler:
        COMUtils.RaiseErrorToEventLog(True)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Project	 : AlbezoCOM
    ''' Class	 : Tax.TaxSchedule
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function inserts a new record to the TaxSchedToTaxCode Table using the parameter values that
    ''' were passed to it. If the passed parameters contain any values other than the default values, 
    ''' it appends them to the original insert statement and writes the record. 
    ''' </summary>
    ''' <param name="oDBConnection">Current database connection object</param>
    ''' <param name="sCreatedBy">User adding the new TaxSchedToTaxCode </param>
    ''' <param name="avParameters">Array containing FieldName, DataType, Direction, Size and
    ''' Value for TaxSchedToTaxCode table</param>
    ''' <returns>TaxSchedToTaxCode record ID is returned</returns>
    ''' -----------------------------------------------------------------------------
    Public Function AddTaxSchedToTaxCode(ByVal oDBConnection As Object, ByVal sCreatedBy As String, ByVal sTaxScheduleId As String, ByVal sTaxCodeID As String, ByVal ParamArray avParameters() As Object) As String
        '
        ' Variable Declarations
        '
        ' String Declarations
        Dim sSQL As String = String.Empty
        Dim sUID As String = String.Empty
        Dim sValueString As String = String.Empty
        ' Integer Declarations
        Dim iCount As Short
        ' Array Declarations
        Dim avADOParameters As Object
        ' Short Declarations
        Dim iUpperBound As Short
        Dim iLoop As Short

        On Error GoTo ErrHandler

        '
        ' Exit Function if no User ID is passed, as it is required
        '
        If Len(sCreatedBy) = 0 Or Len(sTaxScheduleId) = 0 Or _
             Len(sTaxCodeID) = 0 Then Return String.Empty
        '
        ' Creates Inline SQL statement from the Passed in ParameterArray
        '
        If UBound(avParameters) > -1 Then
            sSQL = "("
            sValueString = "("
            For iLoop = LBound(avParameters) To UBound(avParameters)
                iCount = iCount + 1
                sSQL = sSQL & QuoteColumnName(CStr(avParameters(iLoop)(0))) & ", "
                sValueString = sValueString & "?, "
            Next iLoop
            ' The four fixed placeholders bind, in order, the new link ID, schedule ID, tax code
            ' ID and CreatedBy.
            sSQL = sSQL & "TaxSchedToTaxCodeID, TaxScheduleID, TaxCodeId, CreatedBy, CreatedOn)"
            sValueString = sValueString & "?, ?, ?, ?, GetDate())"
            sSQL = "INSERT INTO TaxSchedToTaxCode " & sSQL & " VALUES " & sValueString
        End If
        '
        ' Exit Function if SQL Length is zero
        '
        If Len(sSQL) = 0 Then Return String.Empty
        '
        ' MainExecute
        '
        sUID = COMUtils.GetUniqueId
        avADOParameters = ASPParmTOADOParm(New Object() {avParameters})
        iUpperBound = UBound(avADOParameters)
        ' Adds four slots after the caller's entries. With 2 entries the bound goes from 1 to 5.
        ReDim Preserve avADOParameters(iUpperBound + 4)
        avADOParameters(iUpperBound + 1) = New Object() {"TaxSchedToTaxCodeId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sUID}
        avADOParameters(iUpperBound + 2) = New Object() {"TaxScheduleId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sTaxScheduleId}
        avADOParameters(iUpperBound + 3) = New Object() {"TaxCodeID", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sTaxCodeID}
        avADOParameters(iUpperBound + 4) = New Object() {"CreatedBy", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sCreatedBy}

        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, avADOParameters)

        ' Set only after the insert returns. An empty user, schedule or code ID, or no columns,
        ' yields an empty string.
        AddTaxSchedToTaxCode = sUID

        Exit Function
ErrHandler:
        COMUtils.RaiseErrorToEventLog(True)
    End Function

#End Region

#Region "DeleteTaxSchedule"

    ''' -----------------------------------------------------------------------------
    ''' Project	 : AlbezoCOM
    ''' Class	 : Tax.TaxSchedule
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''This function marks an existing record in the TaxSchedule table as deleted
    '''and deletes its links in the TaxSchedToTaxCode and ApplyTaxLinks tables.
    ''' </summary>
    ''' <param name="sTaxScheduleId">Unique Id of the Tax Schedule that is being deleted</param>
    ''' <returns>Zero is returned unless under error, in which case -1 is returned</returns>
    ''' -----------------------------------------------------------------------------
    Public Function DeleteTaxSchedule(ByVal oDBConnection As Object, ByVal sTaxScheduleId As String, ByVal sUpdatedBy As String) As Integer
        ' The helper takes the caller's connection, and every statement below is given the helper
        ' instead. The soft delete and both link deletes are then completed or aborted together.
        Dim oTransaction As New TransactionHelper(oDBConnection, msConnectionString)
        oDBConnection = oTransaction

        Dim DbSelFail As Integer
        Dim sSQL As String = String.Empty
        Dim avParameters As Object

        On Error GoTo ErrHandler
        '
        ' Exits Function if no Record ID to delete is passed
        '
        If Len(sTaxScheduleId) = 0 Or Len(sUpdatedBy) = 0 Then Exit Function

        avParameters = New Object(1) {}
        avParameters(0) = New Object() {"UpdatedBy", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sUpdatedBy}
        avParameters(1) = New Object() {"TaxScheduleId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sTaxScheduleId}

        ' The schedule row is kept and only flagged with Deleted = 1, while its link rows are
        ' physically removed.
        sSQL = "Update TaxSchedule SET UpdatedOn =GetDate(), UpdatedBy = ?, Deleted = 1 WHERE TaxScheduleID = ? "

        oTransaction.StartTransactionIfNotStarted()
        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, avParameters)

        ' One TaxScheduleId entry is enough for both deletes below, since each has a single
        ' placeholder.
        avParameters = New Object(0) {}
        avParameters(0) = New Object() {"TaxScheduleId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sTaxScheduleId}

        sSQL = "Delete TaxSchedToTaxCode where TaxScheduleID = ? "
        '
        ' Executes the Delete Statement
        '
        oTransaction.StartTransactionIfNotStarted()
        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, avParameters)

        ' This only removes links where this schedule is the source.
        sSQL = "Delete ApplyTaxLinks where FromTaxScheduleID = ? "
        '
        ' Executes the Delete Statement
        '
        oTransaction.StartTransactionIfNotStarted()
        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, avParameters)

        ' The cache is cleared only after the transaction completes, so a failed delete leaves the
        ' cached list alone.
        oTransaction.CompleteTransactionIfActive()

        CPCache.MemCache.CacheRemove("TaxScheduleNameValueList", CPCache.CacheRegion.NameValueList, True)

        Exit Function
ErrHandler:
        DbSelFail = -1
        ' Any failure in the three statements aborts all of them and returns -1. Missing IDs exit
        ' before a transaction starts and return 0.
        oTransaction.AbortTransactionIfActive()
        COMUtils.RaiseErrorToEventLog(True)
        DeleteTaxSchedule = DbSelFail
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Project	 : AlbezoCOM
    ''' Class	 : Tax.TaxSchedule
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function deletes an existing record in the TaxSchedToTaxCode table 
    ''' and its links in the ApplyTaxLinks table
    ''' </summary>
    ''' <param name="sUpdatedBy">Records updated by this user Id</param>
    ''' <param name="sTaxScheduleId">Unique Id of the Tax Schedule that is being deleted</param>
    ''' <param name="sTaxCodeID">Unique Id of the Tax Code that is being deleted</param>
    ''' <param name="dDate">Efective Date of the Tax Rate that is being deleted</param>
    ''' <returns>Zero is returned unless under error, in which case -1 is returned</returns>
    ''' -----------------------------------------------------------------------------
    Public Function DeleteTaxRate(ByVal oDBConnection As Object, ByVal sUpdatedBy As String, _
                       ByVal sTaxScheduleId As String, ByVal sTaxCodeID As String, _
                       ByVal dDate As Date) As Integer

        Dim oTransaction As New TransactionHelper(oDBConnection, msConnectionString)
        oDBConnection = oTransaction

        Dim DbSelFail As Integer
        Dim sSQL As String = String.Empty
        ' The same three entries feed all three deletes, so each statement must keep its
        ' placeholders in schedule, code, date order.
        Dim avParameters(2) As Object

        On Error GoTo ErrHandler
        '
        ' Exits Function if no Record ID to delete is passed
        '
        If Len(sTaxScheduleId) = 0 Or Len(sTaxCodeID) = 0 Or _
             Len(CStr(dDate)) = 0 Or Len(sUpdatedBy) = 0 Then Exit Function


        avParameters(0) = New Object() {"TaxScheduleId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sTaxScheduleId}
        avParameters(1) = New Object() {"TaxCodeID", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sTaxCodeID}
        avParameters(2) = New Object() {"DDate", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, Nothing, dDate}


        ' EffectiveDate is matched by equality, so dDate must carry the same time part as the
        ' stored value.
        sSQL = "Delete TaxSchedToTaxCode where TaxScheduleID = ? AND TaxCodeId = ? AND EffectiveDate=? "
        '
        ' Executes the Delete Statement
        '
        oTransaction.StartTransactionIfNotStarted()
        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {avParameters})


        ' Removes links where the tax code is the source. The next statement removes those where
        ' it is the target.
        sSQL = "Delete ApplyTaxLinks where FromTaxScheduleID = ? AND FROMTaxCodeId = ? AND EffectiveDate=? "
        '
        ' Executes the Delete Statement
        '
        oTransaction.StartTransactionIfNotStarted()
        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {avParameters})

        sSQL = "Delete ApplyTaxLinks where FromTaxScheduleID = ? AND ToTaxCodeId = ? AND EffectiveDate=? "
        '
        ' Executes the Delete Statement
        '
        oTransaction.StartTransactionIfNotStarted()
        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {avParameters})

        ' Both link deletes and the rate delete commit together. A failure in any of them aborts
        ' all three.
        oTransaction.CompleteTransactionIfActive()


        Exit Function
ErrHandler:
        DbSelFail = -1
        oTransaction.AbortTransactionIfActive()
        COMUtils.RaiseErrorToEventLog(True)
        DeleteTaxRate = DbSelFail
    End Function


#End Region

    ''' <summary>
    ''' Brackets the trimmed name and doubles any ']' so it cannot end the quoting early. For
    ''' example, " Rate]x " becomes "[Rate]]x]".
    ''' </summary>
    Private Shared Function QuoteColumnName(ByVal sName As String) As String
        Return "[" & Replace(Trim(sName), "]", "]]") & "]"
    End Function


End Class
End Namespace
