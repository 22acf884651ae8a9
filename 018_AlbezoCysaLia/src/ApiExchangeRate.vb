' Models one exchange rate between two currency codes over a date range, and stores and reads it
' through parameterised SQL against an ExchangeRates table, running every statement through the
' legacy utility's Execute. Add and Update check the connection first, then call
' ValidateExchangeRate (mode 0 for add, 1 for edit). That check enforces three-letter codes,
' distinct currencies, a nonzero rate, ordered dates and a range that joins onto the existing
' ranges for the pair; a nonzero result stops the method before any write. GetExRate,
' GetExchangeRateId and GetExchangeRateByDate each look up the row whose range covers a given
' date. Each public method builds its errors on a clone of mCPEx, copies it back in Finally and
' writes logs, so exceptions raised inside the Try are recorded there rather than rethrown.
Option Explicit On

Imports System.Runtime.Serialization
Imports System.Data
Imports ADODB
Imports Albezo.Base.BusinessBase
Imports Albezo.LegacyInterface

''' <summary>
''' Represents an instance of the ApiExchangeRate object.  Part of the API 
'''   object model.
''' </summary>
''' <remarks>
''' </remarks>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), _
 System.Runtime.InteropServices.Guid(ApiExchangeRate.ClassId)> _
Public Class ApiExchangeRate
    Inherits APIBase

    'ClassId - Declare here and use in declarations instead
    '  of hardcoding.  Makes it easier to change later.
    Friend Const ClassId As String = "994FE5CA-69AF-4004-B2F2-A1B8F3C2C219"

    ''' <summary>
    ''' Row key as text. Add returns a newly generated key but does not store it here, and Update
    ''' and edit validation need it set (an empty value gives -710).
    ''' </summary>
    Private msExchangeRateId As String
    ''' <summary>
    ''' BaseCurr and ToCurr must be exactly three characters and must differ for validation to pass.
    ''' </summary>
    Private msBaseCurr As String
    Private msToCurr As String
    Private mdRate As Decimal
    ''' <summary>
    ''' Dates are kept as short date strings and parsed again on every read, so both depend on the
    ''' current culture. initial leaves them empty, so a value must be set before it is read.
    ''' </summary>
    Private mdtStartDate As String
    Private mdtEndDate As String

    ''' <summary>
    ''' In GetExRate an open-ended row (null EndDate) matches only when this flag is set; Update
    ''' never writes it.
    ''' </summary>
    Private mbCurrentRate As Boolean

    Public Property ExchangeRateId() As String
        Get
            Return (msExchangeRateId)
        End Get

        Set(ByVal Value As String)
            msExchangeRateId = Value
        End Set
    End Property

    Public Property BaseCurr() As String
        Get
            Return (msBaseCurr)
        End Get

        Set(ByVal Value As String)
            msBaseCurr = Value
        End Set
    End Property

    Public Property ToCurr() As String
        Get
            Return (msToCurr)
        End Get

        Set(ByVal Value As String)
            msToCurr = Value
        End Set
    End Property

    Public Property ExchRate() As Decimal
        Get
            Return (mdRate)
        End Get

        Set(ByVal Value As Decimal)
            mdRate = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter keeps only the date part: a value with a time of 14:30 reads back as midnight of
    ''' the same day.
    ''' </summary>
    Public Property StartDate() As Date
        Get
            Return (Date.Parse(mdtStartDate))
        End Get

        Set(ByVal Value As Date)
            mdtStartDate = Value.ToShortDateString()
        End Set
    End Property

    Public Property EndDate() As Date
        Get
            Return (Date.Parse(mdtEndDate))
        End Get

        Set(ByVal Value As Date)
            mdtEndDate = Value.ToShortDateString()
        End Set
    End Property

    Public Property CurrentRate() As Boolean
        Get
            Return (mbCurrentRate)
        End Get

        Set(ByVal Value As Boolean)
            mbCurrentRate = Value
        End Set
    End Property

    ''' <summary>
    ''' Add uses this signature for the UpdatedBy and UpdatedOn columns. GetExRate fills it from the
    ''' row only when the row has a person.
    ''' </summary>
    Public Property UpdatedBy() As Signature
        Get
            Return (ExchRateUpdatedBy)
        End Get
        Set(ByVal Value As Signature)
            ExchRateUpdatedBy = Value
        End Set
    End Property

    ''' <summary>
    ''' initial sets a new empty Signature, and OnDeserialized restores one if deserialization
    ''' leaves it null.
    ''' </summary>
    Private ExchRateUpdatedBy As Albezo.CommonServices.DataTypes.Signature
    ''' <summary>
    ''' Runs every SQL statement in the class; it is created in initial, so initial must run before
    ''' any data method.
    ''' </summary>
    Private oUtility As LegacyInterface.Utility.Main

    Public Sub New()
        MyBase.New()
        ' Must exist before any data method runs, because each one starts by cloning it.
        mCPEx = New ApiException

        ' Sets field defaults and creates oUtility and mCPCon.
        initial()
    End Sub

    '********
    ' Add
    ' To Add a new record
    ' Modified for CODA 1000438, 1000500, 1000763
    '********
    Public Function Add(ByRef oExchangeRate As ApiExchangeRate) As String

        Dim sSQLStmt As String
        ' Stays "" on every failure path; only a successful insert leaves the new key as the
        ' result.
        Add = ""

        Dim iExecRet As Integer = -9
        Dim oFrame As StackFrame = New StackFrame
        ' Errors are built on this clone and merged into the shared mCPEx in Finally, on every
        ' exit path.
        Dim objCPEx As ApiException = mCPEx.Clone


        Try
            objCPEx.SetSource(oFrame)
            oFrame = Nothing

            ' With an invalid connection, Add returns "" without validating or writing.
            If mCPCon.ValidateConnection <> CPERR_SUCCESS Then
                objCPEx.SetError(CPERR_CONNECTION_NOT_VALID, "", True, "")
                Exit Try
            End If

            ' Mode 0 checks that the new range sits directly before or after the existing ranges
            ' for the pair; any nonzero code aborts with Add still "".
            iExecRet = Me.ValidateExchangeRate(oExchangeRate, 0)

            If iExecRet <> 0 Then
                objCPEx.SetError(iExecRet, "", True, "")
                Exit Try
            End If

            ' The key is generated here in code, not by the database, and it is also bound as the
            ' ExchangeRateID column below.
            Add = System.Guid.NewGuid().ToString()

            ' The nine placeholders are bound by position, so the column list and the parameter
            ' array below must stay in the same order.
            sSQLStmt = "INSERT INTO ExchangeRates (BaseCurr, ToCurr, ExchangeRateID, Rate, StartDate, EndDate, CurrentRate, UpdatedOn, UpdatedBy) " _
                & "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?)"

            ' Let's validate the Signature
            '  Get the Contact Id.
            If UpdatedBy Is Nothing OrElse Not COMUtility.IsValidId(UpdatedBy.ActionPerson.Id, False) Then
                ' Falls back to the connection's user id when this instance has no signature or
                ' its person id is not a valid id.
                UpdatedBy = New Signature(mCPCon.AlbezoUserId)
            End If

            '  Changed check from simply IsDate to initialized IsDate
            If Not IsDate(UpdatedBy.ActionDate) Or UpdatedBy.ActionDate = System.DateTime.MinValue Then
                ' A MinValue action date counts as unset and is replaced by the current time.
                UpdatedBy.ActionDate = Now()
            End If

            With oExchangeRate
                ' Each parameter is name, ADO type, direction, size and value. Codes are sized 3,
                ' the rate goes as a double through text, and dates go as short date text. The
                ' result of Execute is not checked, so a failed insert surfaces only as an
                ' exception.
                oUtility.Execute(mCPCon.ADOConnectionString, sSQLStmt, New Object() { _
                                  New String() {"BaseCurr", CStr(DataTypeEnum.adVarChar), CStr(ParameterDirectionEnum.adParamInput), CStr(3), .BaseCurr}, _
                                  New String() {"ToCurr", CStr(DataTypeEnum.adVarChar), CStr(ParameterDirectionEnum.adParamInput), CStr(3), .ToCurr}, _
                                  New Object() {"ExchangeRateId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtility.ValidatedId(Add, True, False)}, _
                                  New String() {"Rate", CStr(DataTypeEnum.adDouble), CStr(ParameterDirectionEnum.adParamInput), CStr(0), CStr(CDbl(.ExchRate))}, _
                                  New String() {"StartDate", CStr(DataTypeEnum.adDate), CStr(ParameterDirectionEnum.adParamInput), CStr(0), .StartDate.ToShortDateString()}, _
                                  New String() {"EndDate", CStr(DataTypeEnum.adDate), CStr(ParameterDirectionEnum.adParamInput), CStr(0), .EndDate.ToShortDateString()}, _
                                  New String() {"CurrentRate", CStr(DataTypeEnum.adBoolean), CStr(ParameterDirectionEnum.adParamInput), CStr(0), CStr(.CurrentRate)}, _
                                  New String() {"UpdatedOn", CStr(DataTypeEnum.adDBTimeStamp), CStr(ParameterDirectionEnum.adParamInput), CStr(0), CStr(UpdatedBy.ActionDate)}, _
                                  New String() {"UpdatedBy", CStr(DataTypeEnum.adGUID), CStr(ParameterDirectionEnum.adParamInput), CStr(0), UpdatedBy.ActionPerson.Id}})
            End With

        Catch objException As Exception
            ' Resets the result so a generated key is never returned for an insert that threw.
            objCPEx.CopyError(objException, True)
            Add = ""
        Finally
            ' Runs after every Exit Try as well as after success, so each call is logged exactly
            ' once here.
            mCPEx.CopyError(objCPEx, False)
            mCPEx.WriteLogs(False)
        End Try
    End Function


    '********
    'Update
    ' Modified for CODA 1000438
    '********
    Public Function Update(ByRef oExchangeRate As ApiExchangeRate) As Integer
        ' Returns 0 on success, the connection or validation code on rejection, or -1 when an
        ' exception is caught.
        Update = 0

        Dim sSQLStmt As String

        Dim oFrame As StackFrame = New StackFrame
        Dim objCPEx As ApiException = mCPEx.Clone

        Try
            mCPEx.SetSource(oFrame)
            oFrame = Nothing

            If mCPCon.ValidateConnection <> CPERR_SUCCESS Then
                Update = CPERR_CONNECTION_NOT_VALID
                objCPEx.SetError(CPERR_CONNECTION_NOT_VALID, "", True, "")
                Exit Try
            End If

            ' Mode 1 also requires ExchangeRateId and rejects a change of either currency against
            ' the stored row.
            Update = Me.ValidateExchangeRate(oExchangeRate, 1)

            If Update <> 0 Then
                objCPEx.SetError(Update, "", True, "")
                Exit Try
            End If

            ' Only the rate and dates change; the currencies and CurrentRate are never written,
            ' and UpdatedOn comes from the database clock rather than from the signature.
            sSQLStmt = "UPDATE ExchangeRates " & _
                            "SET Rate = ?, StartDate = ?, EndDate = ?, " & _
                                "UpdatedOn = GETDATE(), UpdatedBy = ? " & _
                            "WHERE ExchangeRateId = ?"

            With oExchangeRate
                ' The rate is sent as numeric with precision 19 and scale 11. The dates have no
                ' time part because the properties stored only short dates. UpdatedBy is the
                ' connection's user id, not this object's signature.
                oUtility.Execute(mCPCon.ADOConnectionString, sSQLStmt, New Object() { _
                                  New String() {"Rate", CStr(DataTypeEnum.adNumeric), CStr(ParameterDirectionEnum.adParamInput), CStr(19), .ExchRate.ToString(), CStr(19), CStr(11)}, _
                                  New String() {"StartDate", CStr(DataTypeEnum.adDBTimeStamp), CStr(ParameterDirectionEnum.adParamInput), CStr(0), .StartDate.ToString()}, _
                                  New String() {"EndDate", CStr(DataTypeEnum.adDBTimeStamp), CStr(ParameterDirectionEnum.adParamInput), CStr(0), .EndDate.ToString()}, _
                                  New String() {"UpdatedBy", CStr(DataTypeEnum.adGUID), CStr(ParameterDirectionEnum.adParamInput), CStr(0), mCPCon.AlbezoUserId}, _
                                  New String() {"ExchangeRateId", CStr(DataTypeEnum.adGUID), CStr(ParameterDirectionEnum.adParamInput), CStr(0), .ExchangeRateId}})
            End With

        Catch objException As Exception
            objCPEx.CopyError(objException, True)
            ' Any exception during validation or the update reports -1, whatever code was set
            ' earlier.
            Update = -1
        Finally
            mCPEx.CopyError(objCPEx, False)
            mCPEx.WriteLogs(False)
        End Try
    End Function

    '*******
    ' GetExRate
    ' To get an exchange rate effective to a certain date given BaseCurr and ToCurr
    ' Modified for CODA 1000438, 1000500
    '*******
    Public Function GetExRate(ByVal sBaseCurrency As String, ByVal sToCurrency As String, ByVal ActionDate As Date) As ApiExchangeRate
        ' The result is never Nothing. On an early exit it is a fresh default instance: rate 1,
        ' empty key and currencies, and unset dates.
        GetExRate = New ApiExchangeRate

        Dim rsTemp As ADODB.Recordset

        Dim oFrame As StackFrame = New StackFrame
        Dim objCPEx As ApiException = mCPEx.Clone

        'Parameter validation
        Try

            mCPEx.SetSource(oFrame)
            oFrame = Nothing

            If mCPCon.ValidateConnection <> CPERR_SUCCESS Then
                objCPEx.SetError(CPERR_CONNECTION_NOT_VALID, "", True, "")
                Exit Try
            End If

            ' Uses the same -701 and -702 codes as ValidateExchangeRate for a base or target code
            ' that is not three characters.
            If Len(sBaseCurrency) <> 3 Then
                objCPEx.SetError(-701, "", True, "")
                Exit Try
            End If

            If Len(sToCurrency) <> 3 Then
                objCPEx.SetError(-702, "", True, "")
                Exit Try
            End If

            If Not IsDate(ActionDate) Then
                objCPEx.SetError(-703, "", True, "")
                Exit Try
            End If

            ' Identical currencies return rate 1 without a query. The start and end dates are set
            ' to the Date default value.
            If sBaseCurrency = sToCurrency Then
                GetExRate.ExchangeRateId = ""
                GetExRate.BaseCurr = sBaseCurrency
                GetExRate.ToCurr = sToCurrency
                GetExRate.ExchRate = 1
                GetExRate.StartDate = Nothing
                GetExRate.EndDate = Nothing
                GetExRate.CurrentRate = False
                Exit Try
            End If

            ' All three date placeholders get ActionDate. A row matches when the date falls inside
            ' its range, when it has no start and ends on or after the date, or when it is
            ' open-ended, flagged current and started on or before the date. Only the first
            ' returned row is read.
            rsTemp = oUtility.Execute(mCPCon.ADOConnectionString, _
                   "SELECT ExchangeRateID, Rate, StartDate, EndDate, CurrentRate, UpdatedBy, UpdatedOn " & _
                   "FROM   ExchangeRates WITH (NOLOCK) " & _
                   "WHERE  BaseCurr = ? " & _
                   "AND ToCurr = ? " & _
                   "AND ((? BETWEEN StartDate AND EndDate) OR (StartDate IS NULL AND EndDate >= ?) OR (? >= StartDate and EndDate is null and CurrentRate = 1))", _
                   New Object() { _
                  New Object() {"BaseCurr", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 3, sBaseCurrency}, _
                  New Object() {"ToCurr", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 3, sToCurrency}, _
                  New Object() {"ExchDate", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 0, ActionDate}, _
                  New Object() {"ExchDate", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 0, ActionDate}, _
                  New Object() {"ExchDate", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 0, ActionDate}})

            If Not rsTemp.EOF Then
                With GetExRate
                    ' DBNull2Empty guards the key and the rate against null columns before
                    ' conversion.
                    .ExchangeRateId = COMUtility.DBNull2Empty(rsTemp.Fields("ExchangeRateId").Value, DbType.Guid).ToString()
                    .BaseCurr = sBaseCurrency
                    .ToCurr = sToCurrency
                    .ExchRate = CType(COMUtility.DBNull2Empty(rsTemp.Fields("Rate").Value, DbType.Decimal), Decimal)
                    .StartDate = CType(COMUtility.Empty2DataTypeMini(rsTemp.Fields("StartDate").Value, DbType.DateTime, COMUtility.CPEmptyGuidType.ReturnEmptyString), Date)
                    .EndDate = CType(COMUtility.Empty2DataTypeMini(rsTemp.Fields("EndDate").Value, DbType.DateTime, COMUtility.CPEmptyGuidType.ReturnEmptyString), Date)
                    .CurrentRate = CType(rsTemp.Fields("CurrentRate").Value, Boolean)
                    Dim sPerson As String = ""
                    Dim dtTime As Date = Nothing

                    ' A signature is built only when the row has an UpdatedBy value; the timestamp
                    ' is added only when UpdatedOn reads as a date.
                    If rsTemp.Fields("UpdatedBy").Type <> ADODB.DataTypeEnum.adEmpty Then sPerson = rsTemp.Fields("UpdatedBy").Value.ToString
                    If IsDate(rsTemp.Fields("UpdatedOn").Value) Then dtTime = CDate(rsTemp.Fields("UpdatedOn").Value)

                    ' Without a person the result keeps the empty signature that initial created.
                    If sPerson <> "" Then
                        If dtTime <> Nothing Then
                            .UpdatedBy = New Signature(sPerson, dtTime)
                        Else
                            .UpdatedBy = New Signature(sPerson)
                        End If
                    End If
                End With
            Else
                ' With no matching row the result matches the same-currency case: rate 1 with an
                ' empty key. The empty key is the only way a caller can tell this from a stored
                ' rate of 1.
                GetExRate.ExchangeRateId = ""
                GetExRate.BaseCurr = sBaseCurrency
                GetExRate.ToCurr = sToCurrency
                GetExRate.ExchRate = 1
                GetExRate.StartDate = Nothing
                GetExRate.EndDate = Nothing
                GetExRate.CurrentRate = False
            End If

        Catch objException As Exception
            ' After an exception, whatever fields were already filled are returned as they stand.
            objCPEx.CopyError(objException, True)
        Finally
            mCPEx.CopyError(objCPEx, False)
            mCPEx.WriteLogs(False)
        End Try
    End Function

    '*******
    ' GetExchangeRateId
    ' Modified for CODA 1000500
    '*******
    Public Function GetExchangeRateId(ByVal BaseCurrencyCode As String, ByVal ToCurrencyCode As String, ByVal SDate As Date) As String
        Dim rsTemp As ADODB.Recordset
        ' Returns "" for a blank code, identical currencies, no matching row or an exception.
        GetExchangeRateId = ""

        Dim oFrame As StackFrame = New StackFrame
        Dim objCPEx As ApiException = mCPEx.Clone

        Try
            mCPEx.SetSource(oFrame)
            oFrame = Nothing

            If mCPCon.ValidateConnection <> CPERR_SUCCESS Then
                objCPEx.SetError(CPERR_CONNECTION_NOT_VALID, "", True, "")
                Exit Try
            End If

            ' Only empty codes are rejected here; their length is not checked against three.
            If Len(BaseCurrencyCode) = 0 Or Len(ToCurrencyCode) = 0 Or SDate < Date.MinValue Then
                GetExchangeRateId = ""
                Exit Try
            End If

            If BaseCurrencyCode = ToCurrencyCode Then
                GetExchangeRateId = ""
                Exit Try
            End If

            ' Uses the same three date cases as GetExRate, except that an open-ended row started
            ' on or before the date matches whatever its CurrentRate flag is. Date, Date2 and
            ' Date3 bind in order to the three placeholders.
            rsTemp = oUtility.Execute(mCPCon.ADOConnectionString, _
                                      "SELECT ExchangeRateID " & _
                                      "FROM ExchangeRates WITH (NOLOCK) " & _
                                      "WHERE BaseCurr = ? AND ToCurr = ? AND ((startdate is null and enddate >= ?) OR (? Between startdate and enddate) Or (Startdate <= ? and Enddate is null))", _
                                      New Object() { _
                                      New String() {"BaseCurrencyCode", CStr(DataTypeEnum.adVarChar), CStr(ParameterDirectionEnum.adParamInput), CStr(3), BaseCurrencyCode}, _
                                      New String() {"ToCurrencyCode", CStr(DataTypeEnum.adVarChar), CStr(ParameterDirectionEnum.adParamInput), CStr(3), ToCurrencyCode}, _
                                      New Object() {"Date", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, Nothing, SDate}, _
                                      New Object() {"Date2", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, Nothing, SDate}, _
                                      New Object() {"Date3", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, Nothing, SDate}})

            If Not rsTemp.EOF Then
                ' Takes the key of the first returned row only.
                GetExchangeRateId = CStr(rsTemp.Fields("ExchangeRateId").Value)
            Else
                GetExchangeRateId = ""
            End If

        Catch objException As Exception
            objCPEx.CopyError(objException, True)
        Finally
            mCPEx.CopyError(objCPEx, False)
            mCPEx.WriteLogs(False)
        End Try
    End Function

    '*******
    ' GetExchangeRateByDate
    ' Modified for CODA 1000500
    '*******
    Public Function GetExchangeRateByDate(ByVal BaseCurrencyCode As String, ByVal ToCurrencyCode As String, ByVal SDate As Date) As String
        Dim rsTemp As ADODB.Recordset
        ' Returns the stored rate as text, or "" when the inputs are rejected, no row matches or
        ' an exception occurs.
        GetExchangeRateByDate = ""

        Dim oFrame As StackFrame = New StackFrame
        Dim objCPEx As ApiException = mCPEx.Clone

        Try
            mCPEx.SetSource(oFrame)
            oFrame = Nothing

            If mCPCon.ValidateConnection <> CPERR_SUCCESS Then
                objCPEx.SetError(CPERR_CONNECTION_NOT_VALID, "", True, "")
                Exit Try
            End If

            ' A MinValue date counts as no date. Unlike the other lookups, identical currencies
            ' are not short-circuited here but queried like any pair.
            If Len(BaseCurrencyCode) = 0 Or ToCurrencyCode.Length = 0 Or Not IsDate(SDate) Or SDate = Date.MinValue Then
                GetExchangeRateByDate = ""
                Exit Try
            End If

            rsTemp = oUtility.Execute(mCPCon.ADOConnectionString, _
                                      "SELECT Rate " & _
                                      "FROM ExchangeRates WITH (NOLOCK) " & _
                                      "WHERE BaseCurr = ? AND ToCurr = ? AND ((startdate is null and enddate >= ?) OR (? Between startdate and enddate) Or (Startdate <= ? and Enddate is null))", _
                                      New Object() { _
                                      New String() {"BaseCurrencyCode", CStr(DataTypeEnum.adVarChar), CStr(ParameterDirectionEnum.adParamInput), CStr(3), BaseCurrencyCode}, _
                                      New String() {"ToCurrencyCode", CStr(DataTypeEnum.adVarChar), CStr(ParameterDirectionEnum.adParamInput), CStr(3), ToCurrencyCode}, _
                                      New Object() {"Date", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, Nothing, SDate}, _
                                      New Object() {"Date2", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, Nothing, SDate}, _
                                      New Object() {"Date3", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, Nothing, SDate}})

            If Not rsTemp.EOF Then
                ' Formats the database value with ToString, so the text follows the current
                ' culture.
                GetExchangeRateByDate = rsTemp.Fields("Rate").Value.ToString
            Else
                GetExchangeRateByDate = ""
            End If
        Catch objException As Exception
            objCPEx.CopyError(objException, True)
        Finally
            mCPEx.CopyError(objCPEx, False)
            mCPEx.WriteLogs(False)
        End Try
    End Function

    '*******
    'initial
    '*******
    Protected Overrides Sub initial()
        ' Defaults: empty key and currencies, rate 1, and empty date strings. The date strings
        ' mean StartDate and EndDate throw on read until they are assigned.
        msExchangeRateId = ""
        msBaseCurr = ""
        msToCurr = ""
        mdRate = 1
        mdtStartDate = ""
        mdtEndDate = ""
        UpdatedBy = New Signature
        ' Replaces the utility and connection objects with new instances each time it runs.
        oUtility = New LegacyInterface.Utility.Main
        ' Every data method calls ValidateConnection on this object before it touches the
        ' database.
        mCPCon = New ApiConnection
    End Sub

    '*******
    ' ValidateExchangeRate
    '*******
    Private Function ValidateExchangeRate(ByRef oExchangeRate As ApiExchangeRate, ByRef iType As Short) As Integer
        Dim rsTemp As ADODB.Recordset
        Dim sSQLStmt As String = ""
        Dim oFrame As StackFrame = New StackFrame
        Dim objCPEx As ApiException = mCPEx.Clone
        Dim sExchangeRateId As String = ""
        Dim dtStartDate1 As Date
        Dim sExchangeRateId2 As String = ""
        Dim dtEndDate As Date
        Dim lError As Integer = 0

        Try
            mCPEx.SetSource(oFrame)
            oFrame = Nothing

            ' The field checks run in order and the first failure decides the code.
            With oExchangeRate
                ' This function validates both Add and Edit. Therefore there
                ' are checks conditional to which function requires the validation.
                If Len(.BaseCurr) <> 3 Then
                    lError = -701
                    objCPEx.SetError(lError, "", False, "")
                    Exit Try
                End If

                If Len(.ToCurr) <> 3 Then
                    lError = -702
                    objCPEx.SetError(lError, "", False, "")
                    Exit Try
                End If

                ' Check if the BaseCurr and the ToCurr is the same
                If .BaseCurr = .ToCurr Then
                    lError = -708
                    objCPEx.SetError(lError, "", False, "")
                    Exit Try
                End If

                ' Check for a valid ExchangeRate
                If .ExchRate = 0 Then
                    ' Returns straight out of the Try. Finally still merges and logs, but no error
                    ' is set on the clone for this code. A negative rate passes this check.
                    Return (-706)
                End If

                ' Reading StartDate or EndDate before either was set throws inside Date.Parse; the
                ' Catch turns that into -1.
                If Not IsDate(.StartDate) Then
                    lError = -704
                    objCPEx.SetError(lError, "", False, "")
                    Exit Try
                End If

                If Not IsDate(.EndDate) Then
                    lError = -705
                    objCPEx.SetError(lError, "", True, "")
                    Exit Try
                End If

                'Check for the EndDate greater than StartDate
                If .StartDate > .EndDate Then
                    lError = -707
                    objCPEx.SetError(lError, "", False, "")
                    Exit Try
                End If

                ' For an add, the new range must end the day before the earliest stored start or
                ' begin the day after the latest stored end; any other placement gives -709.
                If iType = 0 Then    ' ValidateExchangeRate is used by Add

                    'check for all the ExchangeRates with same BaseCurr and ToCurr
                    sSQLStmt = "SELECT Min(StartDate) AS MinStartDate, MIN(EndDate) AS MinEndDate, MAX(StartDate) AS MaxStartDate, MAX(EndDate) AS MaxEndDate " & _
                                "FROM ExchangeRates WITH (NOLOCK) " & _
                                "WHERE BaseCurr = ? AND ToCurr = ? "

                    rsTemp = oUtility.Execute(mCPCon.ADOConnectionString, sSQLStmt, New Object() { _
                                              New String() {"BaseCurr", CStr(DataTypeEnum.adBSTR), CStr(ParameterDirectionEnum.adParamInput), CStr(3), .BaseCurr}, _
                                              New String() {"ToCurr", CStr(DataTypeEnum.adBSTR), CStr(ParameterDirectionEnum.adParamInput), CStr(3), .ToCurr}})

                    ' No dates currently in DB for this BaseCurr and ToCurr
                    If rsTemp.EOF Then
                        lError = 0
                        Exit Try
                    Else
                        ' No stored start and no stored end for the pair means there is nothing to
                        ' join onto, so any range is accepted.
                        If COMUtility.Empty2Nothing(rsTemp.Fields("MinStartDate").Value, DbType.Date, COMUtility.CPRetType.ReturnNothing, "") = Date.MinValue And COMUtility.DBNull2Empty(rsTemp.Fields("MinEndDate").Value, DbType.Date) = Date.MinValue Then
                            lError = 0
                            Exit Try
                        End If

                        ' A null earliest start, or an earliest start later than the earliest end,
                        ' is treated as a range with no start at the front. The new range can then
                        ' only follow the latest end: if MaxEndDate is day 10, StartDate must be
                        ' day 11.
                        If COMUtility.DBNull2Empty(rsTemp.Fields("MinStartDate").Value, DbType.Date) = Date.MinValue Or COMUtility.DBNull2Empty(rsTemp.Fields("MinStartDate").Value, DbType.Date) > COMUtility.DBNull2Empty(rsTemp.Fields("MinEndDate").Value, DbType.Date) Then
                            If .StartDate = Date.MinValue Then
                                lError = -709
                                objCPEx.SetError(lError, "", False, "")
                                Exit Try
                            End If
                            If .StartDate = DateAdd(DateInterval.Day, 1, CDate(COMUtility.DBNull2Empty(rsTemp.Fields("MaxEndDate").Value, DbType.Date))) Then
                                ' If the latest range also has no end (a null end, or a start
                                ' after the end), there is no place to add, so -709.
                                If COMUtility.DBNull2Empty(rsTemp.Fields("MaxEndDate").Value, DbType.Date) = Date.MinValue Or COMUtility.DBNull2Empty(rsTemp.Fields("MaxStartDate").Value, DbType.Date) > COMUtility.DBNull2Empty(rsTemp.Fields("MaxEndDate").Value, DbType.Date) Then
                                    lError = -709
                                    objCPEx.SetError(lError, "", False, "")
                                    Exit Try
                                Else
                                    ' Returns directly, so neither this 0 nor the -709 below is
                                    ' recorded on the clone.
                                    Return 0
                                End If
                            Else
                                Return -709
                            End If
                        End If

                        ' The mirror case: the latest range is open at the back, so the new range
                        ' must finish just before the earliest start. If MinStartDate is day 20,
                        ' EndDate must be day 19.
                        If COMUtility.DBNull2Empty(rsTemp.Fields("MaxEndDate").Value, DbType.Date) = Date.MinValue Or COMUtility.DBNull2Empty(rsTemp.Fields("MaxStartDate").Value, DbType.Date) > COMUtility.DBNull2Empty(rsTemp.Fields("MaxEndDate").Value, DbType.Date) Then
                            If .EndDate = Date.MinValue Then
                                lError = -709
                                objCPEx.SetError(lError, "", False, "")
                                Exit Try
                            End If
                            If .EndDate = DateAdd(DateInterval.Day, -1, CDate(rsTemp.Fields("MinStartDate").Value)) Then
                                lError = 0
                                Exit Try
                            End If
                            lError = -709
                            objCPEx.SetError(lError, "", False, "")
                            Exit Try
                        End If

                        ' Both ends are bounded. With stored ranges 5–9 and 10–14, a new range 1–4
                        ' passes here and 15–20 passes on the next test, while 3–6 falls through
                        ' to -709.
                        If .EndDate = DateAdd(DateInterval.Day, -1, CDate(rsTemp.Fields("MinStartDate").Value)) Then
                            lError = 0
                            objCPEx.SetError(lError, "", False, "")
                            Exit Try
                        End If
                        If .StartDate = DateAdd(DateInterval.Day, 1, CDate(rsTemp.Fields("MaxEndDate").Value)) Then
                            lError = 0
                            objCPEx.SetError(lError, "", False, "")
                            Exit Try
                        End If

                        lError = -709
                        objCPEx.SetError(lError, "", False, "")
                        Exit Try
                    End If
                Else
                    ' For an edit, ranges of the pair other than the one being edited must keep
                    ' joining up. The earliest-ending range may move its end, the latest-starting
                    ' range may move its start, and a middle range must fill its gap exactly.
                    If iType = 1 Then   ' ValidateExchangeRate is called by Edit

                        If Len(.ExchangeRateId) = 0 Then
                            lError = -710
                            objCPEx.SetError(lError, "", False, "")
                            Exit Try
                        End If

                        ' Get the ExchangeRate attributes from the db
                        '  so that we can compare them with the existing ones.

                        sSQLStmt = " SELECT BaseCurr, ToCurr FROM ExchangeRates WITH (NOLOCK) WHERE ExchangeRateId = ?"

                        ' This query binds the key only, to compare the stored currencies with the
                        ' edited ones.
                        rsTemp = oUtility.Execute(mCPCon.ADOConnectionString, sSQLStmt, New Object() {"ExchangeRateId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, .ExchangeRateId})

                        ' If no stored row has this key, the currency comparison is skipped and
                        ' the checks continue.
                        If Not rsTemp.EOF Then

                            If rsTemp.Fields("BaseCurr").Value <> .BaseCurr Then
                                lError = -711
                                objCPEx.SetError(lError, "", False, "")
                                Exit Try
                            ElseIf rsTemp.Fields("ToCurr").Value <> .ToCurr Then
                                lError = -712
                                objCPEx.SetError(lError, "", False, "")
                                Exit Try
                            End If
                        End If

                        sSQLStmt = " SELECT COUNT(*) FROM ExchangeRates WITH (NOLOCK) WHERE BaseCurr=? AND ToCurr=?"

                        rsTemp = oUtility.Execute(mCPCon.ADOConnectionString, sSQLStmt, New Object() { _
                                                  New String() {"BaseCurr", CStr(DataTypeEnum.adVarChar), CStr(ParameterDirectionEnum.adParamInput), CStr(3), .BaseCurr}, _
                                                  New String() {"ToCurr", CStr(DataTypeEnum.adVarChar), CStr(ParameterDirectionEnum.adParamInput), CStr(3), .ToCurr}})

                        If Not rsTemp.EOF Then
                            ' When the pair has only one range there is nothing to join onto, so
                            ' the edit passes.
                            If rsTemp.Fields(0).Value = 1 Then
                                lError = 0
                                objCPEx.SetError(lError, "", False, "")
                                Exit Try
                            End If

                            ' Finds the range whose non-null end is earliest.
                            sSQLStmt = " SELECT TOP 1 ExchangeRateId FROM ExchangeRates WITH (NOLOCK) WHERE BaseCurr=? AND ToCurr=? AND EndDate IS NOT NULL ORDER BY EndDate"

                            rsTemp = oUtility.Execute(mCPCon.ADOConnectionString, sSQLStmt, New Object() { _
                                                      New String() {"BaseCurr", CStr(DataTypeEnum.adVarChar), CStr(ParameterDirectionEnum.adParamInput), CStr(3), .BaseCurr}, _
                                                      New String() {"ToCurr", CStr(DataTypeEnum.adVarChar), CStr(ParameterDirectionEnum.adParamInput), CStr(3), .ToCurr}})

                            If Not rsTemp.EOF Then sExchangeRateId = COMUtility.DBNull2Empty(rsTemp.Fields("ExchangeRateId").Value, DbType.Guid).ToString()

                            ' Gets the start of the nearest range beginning after this row's
                            ' stored end, meaning the end in the database, not the edited value.
                            sSQLStmt = " SELECT TOP 1 StartDate FROM ExchangeRates WITH (NOLOCK) WHERE BaseCurr=? AND ToCurr=? AND StartDate>(SELECT EndDate FROM ExchangeRates (NOLOCK) WHERE ExchangeRateId=?) ORDER BY StartDate"

                            rsTemp = oUtility.Execute(mCPCon.ADOConnectionString, sSQLStmt, New Object() { _
                                                      New String() {"BaseCurr", CStr(DataTypeEnum.adVarChar), CStr(ParameterDirectionEnum.adParamInput), CStr(3), .BaseCurr}, _
                                                      New String() {"ToCurr", CStr(DataTypeEnum.adVarChar), CStr(ParameterDirectionEnum.adParamInput), CStr(3), .ToCurr}, _
                                                      New String() {"ExchangeRateId", CStr(DataTypeEnum.adGUID), CStr(ParameterDirectionEnum.adParamInput), CStr(0), .ExchangeRateId}})

                            ' If no later range exists, dtStartDate1 keeps its default Date value.
                            If Not rsTemp.EOF Then dtStartDate1 = CDate(COMUtility.DBNull2Empty(rsTemp.Fields("StartDate").Value, DbType.Date))

                            ' Editing the earliest-ending range: the new end must be the day
                            ' before the next range starts. If the next range starts on day 15,
                            ' EndDate must be day 14.
                            If sExchangeRateId = .ExchangeRateId Then
                                If .EndDate = DateAdd(DateInterval.Day, -1, dtStartDate1) Then
                                    lError = 0
                                    objCPEx.SetError(lError, "", False, "")
                                    Exit Try
                                End If
                                lError = -709
                                objCPEx.SetError(lError, "", False, "")
                                Exit Try
                            End If

                            ' Finds the range whose non-null start is latest.
                            sSQLStmt = " SELECT TOP 1 ExchangeRateId FROM ExchangeRates WITH (NOLOCK) WHERE BaseCurr=? AND ToCurr=? AND StartDate IS NOT NULL ORDER BY StartDate DESC"

                            rsTemp = oUtility.Execute(mCPCon.ADOConnectionString, sSQLStmt, New Object() { _
                                                      New String() {"BaseCurr", CStr(DataTypeEnum.adVarChar), CStr(ParameterDirectionEnum.adParamInput), CStr(3), .BaseCurr}, _
                                                      New String() {"ToCurr", CStr(DataTypeEnum.adVarChar), CStr(ParameterDirectionEnum.adParamInput), CStr(3), .ToCurr}})

                            If Not rsTemp.EOF Then sExchangeRateId2 = COMUtility.DBNull2Empty(rsTemp.Fields("ExchangeRateId").Value, DbType.Guid).ToString()

                            ' Gets the end of the nearest range finishing before this row's stored
                            ' start.
                            sSQLStmt = " SELECT TOP 1 EndDate FROM ExchangeRates WITH (NOLOCK) WHERE BaseCurr=? AND ToCurr=? AND EndDate<(SELECT StartDate FROM ExchangeRates (NOLOCK) WHERE ExchangeRateId=?) ORDER BY EndDate DESC"

                            rsTemp = oUtility.Execute(mCPCon.ADOConnectionString, sSQLStmt, New Object() { _
                                                      New String() {"BaseCurr", CStr(DataTypeEnum.adVarChar), CStr(ParameterDirectionEnum.adParamInput), CStr(3), .BaseCurr}, _
                                                      New String() {"ToCurr", CStr(DataTypeEnum.adVarChar), CStr(ParameterDirectionEnum.adParamInput), CStr(3), .ToCurr}, _
                                                      New String() {"ExchangeRateId", CStr(DataTypeEnum.adGUID), CStr(ParameterDirectionEnum.adParamInput), CStr(0), .ExchangeRateId}})

                            ' If no earlier range exists, dtEndDate keeps its default Date value.
                            If Not rsTemp.EOF Then dtEndDate = CDate(COMUtility.DBNull2Empty(rsTemp.Fields("EndDate").Value, DbType.Date))

                            ' Editing the latest-starting range: the new start must be the day
                            ' after the previous range ends. If it ended on day 9, StartDate must
                            ' be day 10.
                            If sExchangeRateId2 = .ExchangeRateId Then
                                If .StartDate = DateAdd(DateInterval.Day, 1, dtEndDate) Then
                                    lError = 0
                                    objCPEx.SetError(lError, "", False, "")
                                    Exit Try
                                End If

                                lError = -709
                                objCPEx.SetError(lError, "", False, "")
                                Exit Try
                            End If

                            ' A middle range must fill its gap exactly. With neighbours ending on
                            ' day 9 and starting on day 20, only days 10 to 19 pass.
                            If .EndDate = DateAdd(DateInterval.Day, -1, dtStartDate1) And .StartDate = DateAdd(DateInterval.Day, 1, dtEndDate) Then
                                lError = 0
                                objCPEx.SetError(lError, "", False, "")
                                Exit Try
                            End If

                            lError = -709
                            objCPEx.SetError(lError, "", False, "")
                            Exit Try
                        End If
                    End If
                End If
            End With

            ' Reached when the count query returns no row, or when iType is neither 0 nor 1.
            lError = 0
            Exit Try

        Catch objException As Exception
            objCPEx.CopyError(objException, True)
            ' An exception in a query or date conversion makes the result -1.
            lError = -1
        Finally
            ' Every path that leaves through Exit Try or the Catch is merged and logged here.
            mCPEx.CopyError(objCPEx, False)
            mCPEx.WriteLogs(False)
        End Try

        ' The value comes from lError. An exception caught above sets lError to -1.
        ValidateExchangeRate = lError
    End Function

    ''' <summary>
    ''' Puts back the signature and the empty strings that initial would set when deserialization
    ''' leaves them null. The date strings, rate and flag are left as read, and this method does not
    ''' recreate oUtility or mCPCon.
    ''' </summary>
    <OnDeserialized()> Private Sub OnDeserialized(ByVal context As StreamingContext)
        ' Signature objects (BO and DO) were not serializedWithData in CPX 10 and earlier. To retain backwards compatibility, we must force all signature
        ' objects to be populated as declared in Initial().
        ' Signature objects are not serializedWithData in CPX in order to save memory and performance impact.
        If Me.UpdatedBy Is Nothing Then
            Me.UpdatedBy = New Signature
        End If
        If Me.ExchangeRateId Is Nothing Then
            Me.ExchangeRateId = String.Empty
        End If
        If Me.BaseCurr Is Nothing Then
            Me.BaseCurr = String.Empty
        End If
        If Me.ToCurr Is Nothing Then
            Me.ToCurr = String.Empty
        End If
    End Sub

    Private Const MINDATE As System.DateTime = #1/1/1753#

End Class
