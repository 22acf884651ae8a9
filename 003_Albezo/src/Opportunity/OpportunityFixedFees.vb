' Holds one fixed-fee record's values in memory and moves fixed-fee rows between that state and
' the database through DBAccess. Property setters and getters all route through one Hashtable
' keyed by column name, so a value exists only after it has been set or loaded.
' GetOpportunityFixedFee fills that state from OpportunityFixedFees, and the "Details" insert and
' update methods read it back out to write the per-user working table OpportunityWrkFixedFees. The
' grid methods instead take their input as arguments and hand it to stored procedures. Each public
' database method builds its own DBAccess through GetDataAccess and calls ReleaseObjects in its
' Finally block.
Imports System
Imports System.Data
Imports Albezo.CommonServices.DataAccess
Imports System.Collections
Imports Albezo.CommonServices
Imports System.Math

Namespace Opportunity
Public Class OpportunityFixedFees

    '/// Declare private variables to hold structure based values (struct defined below)
    Private oHashOppFixedFee As New HashTable()

    '/// Declare all constants as Opportunity Fixed Fee properties
    Private Const m_OpportunityId As String = "OpportunityId"
    Private Const m_CustomerId As String = "CustomerId"
    Private Const m_OpportunityFixedFeeID As String = "OpportunityFixedFeeID"
    Private Const m_FixedFeeDate As String = "FixedFeeDate"
    Private Const m_Description As String = "Description"
    Private Const m_FixedFeeAmount As String = "FixedFeeAmount"
    Private Const m_Comments As String = "Comments"
    Private Const m_CreatedOn As String = "CreatedOn"
    Private Const m_CreatedBy As String = "CreatedBy"
    Private Const m_UpdatedOn As String = "UpdatedOn"
    Private Const m_UpdatedBy As String = "UpdatedBy"
    Private Const m_Capital As String = "Capital"
    Private Const m_ManualRecord As String = "ManualRecord"
    Private Const INVALID_Mode As String = "Invalid Mode"
    Public Const s_NULLID As String = "{00000000-0000-0000-0000-000000000000}"
    Public oUtil As Albezo.CommonServices.Utility

    ''' <summary>
    ''' Provider and connection string used by GetDataAccess; the parameterless constructor leaves
    ''' them unset, so that path uses DBAccess's own default.
    ''' </summary>
    Private msProvider As String
    Private msConnectionString As String = String.Empty
    Private miCommandTimeout As Short

    ''' <summary>
    ''' Reads as Guid.Empty (the value of Nothing for a Guid) until a value has been set or loaded;
    ''' the other Guid properties below behave the same way.
    ''' </summary>
    Public Property OpportunityID() As Guid
        Get
            Dim oId As Object
            oId = GetOpportunityFixedFeeProperty(m_OpportunityId)
            If oId Is Nothing Then
                OpportunityID = Nothing
            Else
                OpportunityID = CType(oId, Guid)
            End If

        End Get
        Set(ByVal Value As Guid)
            SetOpportunityFixedFeeProperty(m_OpportunityId, DbType.Guid, Value)
        End Set
    End Property

    Public Property CustomerID() As Guid
        Get
            Dim oId As Object
            oId = GetOpportunityFixedFeeProperty(m_CustomerId)
            If oId Is Nothing Then
                CustomerID = Nothing
            Else
                CustomerID = CType(oId, Guid)
            End If

        End Get
        Set(ByVal Value As Guid)
            SetOpportunityFixedFeeProperty(m_CustomerId, DbType.Guid, Value)
        End Set
    End Property

    Public Property OpportunityFixedFeeID() As Guid
        Get
            Dim oId As Object
            oId = GetOpportunityFixedFeeProperty(m_OpportunityFixedFeeID)
            If oId Is Nothing Then
                OpportunityFixedFeeID = Nothing
            Else
                OpportunityFixedFeeID = CType(oId, Guid)
            End If

        End Get
        Set(ByVal Value As Guid)
            SetOpportunityFixedFeeProperty(m_OpportunityFixedFeeID, DbType.Guid, Value)
        End Set
    End Property

    ''' <summary>
    ''' Before any value is stored, CType of Nothing yields DateTime.MinValue here; the Boolean,
    ''' Decimal and String properties likewise yield False, 0 and Nothing.
    ''' </summary>
    Public Property FixedFeeDate() As DateTime
        Get
            FixedFeeDate = CType(GetOpportunityFixedFeeProperty(m_FixedFeeDate), DateTime)
        End Get
        Set(ByVal Value As DateTime)
            SetOpportunityFixedFeeProperty(m_FixedFeeDate, DbType.DateTime, Value)
        End Set
    End Property

    Public Property Description() As String
        Get
            Description = CType(GetOpportunityFixedFeeProperty(m_Description), String)
        End Get
        Set(ByVal Value As String)
            SetOpportunityFixedFeeProperty(m_Description, DbType.String, Value)
        End Set
    End Property

    Public Property Comments() As String
        Get
            Comments = CType(GetOpportunityFixedFeeProperty(m_Comments), String)
        End Get
        Set(ByVal Value As String)
            SetOpportunityFixedFeeProperty(m_Comments, DbType.String, Value)
        End Set
    End Property

    Public Property CreatedOn() As DateTime
        Get
            CreatedOn = CType(GetOpportunityFixedFeeProperty(m_CreatedOn), DateTime)
        End Get
        Set(ByVal Value As DateTime)
            SetOpportunityFixedFeeProperty(m_CreatedOn, DbType.DateTime, Value)
        End Set
    End Property

    Public Property CreatedBy() As Guid
        Get
            Dim oId As Object
            oId = GetOpportunityFixedFeeProperty(m_CreatedBy)
            If oId Is Nothing Then
                CreatedBy = Nothing
            Else
                CreatedBy = CType(oId, Guid)
            End If

        End Get
        Set(ByVal Value As Guid)
            SetOpportunityFixedFeeProperty(m_CreatedBy, DbType.Guid, Value)
        End Set
    End Property

    Public Property UpdatedOn() As DateTime
        Get
            UpdatedOn = CType(GetOpportunityFixedFeeProperty(m_UpdatedOn), DateTime)
        End Get
        Set(ByVal Value As DateTime)
            SetOpportunityFixedFeeProperty(m_UpdatedOn, DbType.DateTime, Value)
        End Set
    End Property

    Public Property UpdatedBy() As Guid
        Get
            Dim oId As Object
            oId = GetOpportunityFixedFeeProperty(m_UpdatedBy)
            If oId Is Nothing Then
                UpdatedBy = Nothing
            Else
                UpdatedBy = CType(oId, Guid)
            End If

        End Get
        Set(ByVal Value As Guid)
            SetOpportunityFixedFeeProperty(m_UpdatedBy, DbType.Guid, Value)
        End Set
    End Property

    Public Property Capital() As Boolean
        Get
            Capital = CType(GetOpportunityFixedFeeProperty(m_Capital), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            SetOpportunityFixedFeeProperty(m_Capital, DbType.Boolean, Value)
        End Set
    End Property

    Public Property ManualRecord() As Boolean
        Get
            ManualRecord = CType(GetOpportunityFixedFeeProperty(m_ManualRecord), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            SetOpportunityFixedFeeProperty(m_ManualRecord, DbType.Boolean, Value)
        End Set
    End Property

    Public Property FixedFeeAmount() As Decimal
        Get
            FixedFeeAmount = CType(GetOpportunityFixedFeeProperty(m_FixedFeeAmount), Decimal)
        End Get
        Set(ByVal Value As Decimal)
            SetOpportunityFixedFeeProperty(m_FixedFeeAmount, DbType.Decimal, Value)
        End Set
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The timeout is narrowed to Short, so a value above 32767 raises an OverflowException in this
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal sProvider As String, ByVal sConnectionString As String, ByVal iCommandTimeout As Integer)
        MyBase.New()
        msProvider = sProvider
        msConnectionString = sConnectionString
        miCommandTimeout = CType(iCommandTimeout, Short)
    End Sub

    ''' <summary>
    ''' Uses the stored connection only when its length exceeds 1; an empty string, such as the one
    ''' left by the parameterless constructor, or a one-character string falls through to the
    ''' default DBAccess.
    ''' </summary>
    Private Function GetDataAccess() As DBAccess
        If msConnectionString.Length > 1 Then
            Return New DBAccess(msConnectionString, msProvider)
        End If
        Return New DBAccess()

    End Function


    ''' <summary>
    ''' Loads one row by id into the in-memory properties and returns False with strError set if any
    ''' step throws. An empty Guid throws ArgumentException before the Try block, so the caller gets
    ''' an exception rather than False. If no row matches, it returns True and leaves every property
    ''' as it was, so True does not prove a row was found.
    ''' </summary>
    Public Function GetOpportunityFixedFee(ByVal sOpportunityFixedFeeId As Guid, ByRef strError As String) As Boolean
        Dim sSQL As String = String.Empty
        Dim oDataAccess As DBAccess = Nothing
        Dim vParamaters As New ArrayList()
        Dim oDataReader As IDataReader = Nothing
        Dim bReturnValue As Boolean = True

        If sOpportunityFixedFeeId.Equals(Guid.Empty) Then
            Throw New ArgumentException()
        End If

        Try
            sSQL = "Select * From OpportunityFixedFees WITH (NOLOCK) WHERE OpportunityFixedFeeId = ? "
            oDataAccess = GetDataAccess()
            vParamaters = New ArrayList()
            vParamaters.Add(New CPDBParameter("@OpportunityFixedFeeId", System.Data.DbType.Guid, sOpportunityFixedFeeId))
            oDataReader = oDataAccess.ExecuteReader(sSQL, vParamaters, CommandType.Text, CommandBehavior.CloseConnection, 0)

            ' Comments, UpdatedBy and UpdatedOn are read only when the column is not DBNull, so a
            ' null there keeps whatever value the object already held. A null in any other column
            ' makes its CType throw, which the Catch turns into a False result.
            If oDataReader.Read() Then
                OpportunityFixedFeeID = CType(oDataReader("OpportunityFixedFeeId"), Guid)
                OpportunityID = CType(oDataReader(m_OpportunityId), Guid)
                CustomerID = CType(oDataReader(m_CustomerId), Guid)
                Capital = CType(oDataReader(m_Capital), Boolean)
                If Not oDataReader(m_Comments) Is System.DBNull.Value Then
                    Comments = CType(oDataReader(m_Comments), String)
                End If

                FixedFeeDate = CType(oDataReader(m_FixedFeeDate), DateTime)
                Description = CType(oDataReader(m_Description), String)

                CreatedBy = CType(oDataReader(m_CreatedBy), Guid)
                CreatedOn = CType(oDataReader(m_CreatedOn), DateTime)

                FixedFeeAmount = CType(oDataReader(m_FixedFeeAmount), Decimal)

                If Not oDataReader(m_UpdatedBy) Is System.DBNull.Value Then UpdatedBy = CType(oDataReader(m_UpdatedBy), Guid)
                If Not oDataReader(m_UpdatedOn) Is System.DBNull.Value Then UpdatedOn = CType(oDataReader(m_UpdatedOn), DateTime)

                ManualRecord = CType(oDataReader(m_ManualRecord), Boolean)
            End If


        Catch Ex As Exception
            bReturnValue = False
            strError = "GetOpportunityFixedFee --> " + Ex.Message

        Finally
            ' The reader is closed and disposed before the DBAccess is released; both steps run
            ' whether the load succeeded or failed.
            If oDataReader IsNot Nothing Then
                If Not oDataReader.IsClosed Then
                    oDataReader.Close()
                End If
                oDataReader.Dispose()
                oDataReader = Nothing
            End If
            If Not oDataAccess Is Nothing Then
                oDataAccess.ReleaseObjects()
                oDataAccess = Nothing
            End If
        End Try
        Return bReturnValue

    End Function


    ''' <summary>
    ''' Passes the three ids to Opp_DeleteTmpFixedFeeTables. Any exception is rethrown to the caller
    ''' without a message prefix.
    ''' </summary>
    Public Sub DeleteTmpOpportunityFixedFee(ByVal OpportunityID As Guid, ByVal OpportunityFixedFeeId As Guid, ByVal UserId As Guid)

        Dim oDataAccess As DBAccess = Nothing
        Dim vParamaters As New ArrayList()
        Try

            oDataAccess = GetDataAccess()

            vParamaters.Add(New CPDBParameter("@OpportunityId", DbType.Guid, OpportunityID))
            vParamaters.Add(New CPDBParameter("@OpportunityFixedFeeId", DbType.Guid, OpportunityFixedFeeId))
            vParamaters.Add(New CPDBParameter("@UserId", DbType.Guid, UserId))
            oDataAccess.ExecuteNonQuery("Opp_DeleteTmpFixedFeeTables", vParamaters, CommandType.StoredProcedure, 0)
        Catch Ex As Exception
            Throw Ex
        Finally
            vParamaters = Nothing
            If Not oDataAccess Is Nothing Then
                oDataAccess.ReleaseObjects()
                oDataAccess = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Passes the opportunity and resource to Opp_InsertTmpFixedFees. An empty billing-office
    ''' string becomes DBNull. A non-empty string must parse as a Guid, or the FormatException is
    ''' wrapped and rethrown.
    ''' </summary>
    Public Sub InsertTmpFixedFeeFromGrid(ByVal OpportunityId As Guid, ByVal ResourceId As Guid, ByVal sFPBillingOfficeId As String, ByVal bPeriodsChanged As Boolean)
        Dim oDataAccess As DBAccess = Nothing
        Dim vParamaters As New ArrayList()

        Try

            oDataAccess = GetDataAccess()

            vParamaters.Add(New CPDBParameter("@OpportunityId", DbType.Guid, OpportunityId))
            vParamaters.Add(New CPDBParameter("@ResourceId", DbType.Guid, ResourceId))
            If sFPBillingOfficeId.Length > 0 Then
                vParamaters.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, New System.Guid(sFPBillingOfficeId)))
            Else
                vParamaters.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, DBNull.Value))
            End If
            vParamaters.Add(New CPDBParameter("@PeriodsChanged", DbType.Boolean, bPeriodsChanged))
            oDataAccess.ExecuteNonQuery("Opp_InsertTmpFixedFees", vParamaters, CommandType.StoredProcedure, 0)

        Catch ex As Exception
            Throw New Exception("InsertTmpFixedFeeFromGrid() -- " & ex.Message, ex)
        Finally
            vParamaters = Nothing
            If Not oDataAccess Is Nothing Then
                oDataAccess.ReleaseObjects()
                oDataAccess = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Inserts the current in-memory fee into the working table at position iRow. OpportunityID,
    ''' OpportunityFixedFeeID, CreatedBy and the value properties must be set first, because
    ''' CreatedBy is written as UserResourceId. The shift, the insert and the optional fiscal-period
    ''' save all run through one DBAccess, and CommitTran is reached only after every step succeeds.
    ''' </summary>
    Public Sub InsertTmpFixedFeeFromDetails(ByVal iRow As Integer, ByVal BillingOfficeID As String, ByVal sPeriodsSaving As String)

        Dim oDataAccess As DBAccess = Nothing
        Dim vParamaters As New ArrayList()
        Dim sSQL As String = String.Empty

        Try

            oDataAccess = GetDataAccess()

            'Reorder the records
            sSQL = "UPDATE OpportunityWrkFixedFees SET RowNum=RowNum+1 WHERE OpportunityId=? AND UserResourceId=? AND RowNum>=?"
            vParamaters.Add(New CPDBParameter("@OpportunityId", DbType.Guid, OpportunityID))
            vParamaters.Add(New CPDBParameter("@UserResourceId", DbType.Guid, CreatedBy))
            vParamaters.Add(New CPDBParameter("@RowNum", DbType.Int32, iRow))

            oDataAccess.ExecuteWithTran(sSQL, vParamaters, CommandType.Text, 0)
            vParamaters.Clear()

            ' The new row gets UserAction 'I' and DistributeEvenly 0. Its parameters are added in
            ' the same order as the ? placeholders.
            sSQL = "INSERT INTO OpportunityWrkFixedFees " &
                "(OpportunityFixedFeeId, OpportunityId, Description, FixedFeeDate, FixedFeeAmount, " &
                "Capital, ManualRecord, DistributeEvenly, UserAction, UserResourceId, RowNum, Comments)" &
                " Values(?,?,?,?,?,?,?,0,'I',?,?,?)"
            vParamaters.Add(New CPDBParameter("@OpportunityFixedFeeId", DbType.Guid, OpportunityFixedFeeID))
            vParamaters.Add(New CPDBParameter("@OpportunityId", DbType.Guid, OpportunityID))
            vParamaters.Add(New CPDBParameter("@Description", DbType.String, Description))
            vParamaters.Add(New CPDBParameter("@FixedFeeDate", DbType.DateTime, FixedFeeDate))
            vParamaters.Add(New CPDBParameter("@FixedFeeAmount", DbType.Decimal, FixedFeeAmount))
            vParamaters.Add(New CPDBParameter("@Capital", DbType.Boolean, Capital))
            vParamaters.Add(New CPDBParameter("@ManualRecord", DbType.Boolean, ManualRecord))
            vParamaters.Add(New CPDBParameter("@UserResourceId", DbType.Guid, CreatedBy))
            vParamaters.Add(New CPDBParameter("@RowNum", DbType.Int32, iRow))
            vParamaters.Add(New CPDBParameter("@Comments", DbType.String, Comments))

            oDataAccess.ExecuteWithTran(sSQL, vParamaters, CommandType.Text, 0)
            vParamaters.Clear()

            ' VB's And evaluates both sides, so BillingOfficeID.Length is read even when
            ' sPeriodsSaving is not "1". BillingOfficeID must therefore not be Nothing, and when
            ' periods are saved it must parse as a Guid.
            If sPeriodsSaving = "1" And BillingOfficeID.Length > 0 Then
                SaveFixedFeeFiscalPeriods(oDataAccess, OpportunityID, New Guid(BillingOfficeID), CreatedBy, OpportunityFixedFeeID.ToString, True)
            End If

            oDataAccess.CommitTran()

        Catch Ex As Exception
            ' Rolls back the statements already sent through this DBAccess, then wraps the error
            ' with the method name.
            oDataAccess.RollbackTran()
            Throw New Exception("InsertTmpFixedFeefromDetails() -- " & Ex.Message, Ex)

        Finally
            vParamaters = Nothing
            If Not oDataAccess Is Nothing Then
                oDataAccess.ReleaseObjects()
                oDataAccess = Nothing
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Duplicates an existing working-table fee under NewOpportunityFixedFeeId at iRowNum for user
    ''' UpdatedBy. The row shift, the copy, the optional fiscal-period save and the optional
    ''' association copy all run through one DBAccess and are committed together at the end. The
    ''' fiscal-period save takes the opportunity from the OpportunityID property rather than from an
    ''' argument, so that property must be set when sFPBillingOfficeId is non-empty.
    ''' </summary>
    Public Sub CopyTmpOpportunityFixedFee(
            ByVal OpportunityFixedFeeId As Guid, ByVal UpdatedBy As Guid, ByVal NewOpportunityFixedFeeId As Guid,
            ByVal iRowNum As Integer, ByVal sFPBillingOfficeId As String, ByVal iCopyAssociation As Integer)

        Dim oDataAccess As DBAccess = Nothing
        Dim vParamaters As New ArrayList()
        Dim sSQL As String = String.Empty

        Try
            oDataAccess = GetDataAccess()
            ' The EXISTS clause limits the shift to rows in the same opportunity as the source
            ' fee, because the opportunity id is not passed in. If the source fee is not found, no
            ' rows are shifted.
            sSQL = "UPDATE OpportunityWrkFixedFees SET RowNum = RowNum + 1 " &
                    " FROM  OpportunityWrkFixedFees o " &
                    " WHERE UserResourceId = ? AND RowNum >= ? " &
                    " AND EXISTS(SELECT TOP 1 1 FROM OpportunityWrkFixedFees o1 " &
                    " WHERE o1.OpportunityFixedFeeId = ? AND o.OpportunityId = o1.OpportunityId)"
            vParamaters.Add(New CPDBParameter("@UserResourceId", DbType.Guid, UpdatedBy))
            vParamaters.Add(New CPDBParameter("@RowNum", DbType.Int32, iRowNum))
            vParamaters.Add(New CPDBParameter("@OpportunityFixedFeeId", DbType.Guid, OpportunityFixedFeeId))

            oDataAccess.ExecuteWithTran(sSQL, vParamaters, CommandType.Text, 0)
            vParamaters.Clear()

            ' Copies Description, date, amount, Capital and Comments from the source row, but
            ' forces ManualRecord and DistributeEvenly to 0 and UserAction to 'I'. If the source
            ' row does not belong to UpdatedBy, nothing is inserted, yet rows matching the shift's
            ' filter have already moved.
            sSQL = "INSERT INTO OpportunityWrkFixedFees " &
                   "(OpportunityFixedFeeId, OpportunityId, Description, FixedFeeDate, FixedFeeAmount, " &
                   " Capital, ManualRecord, DistributeEvenly, UserAction, UserResourceId, RowNum, Comments)" &
                   " SELECT ?, OpportunityId, Description, FixedFeeDate, FixedFeeAmount," &
                   " Capital, 0, 0, 'I', UserResourceId, ?, Comments FROM OpportunityWrkFixedFees with(nolock) " &
                   "WHERE OpportunityFixedFeeId = ? AND UserResourceId = ?"
            ' The parameter names differ from the column names, but the values are added in
            ' placeholder order: new id, row number, source id, user.
            vParamaters.Add(New CPDBParameter("@NewOpportunityDetailId", DbType.Guid, NewOpportunityFixedFeeId))
            vParamaters.Add(New CPDBParameter("@RowNum", DbType.Int32, iRowNum))
            vParamaters.Add(New CPDBParameter("@OpportunityDetailId", DbType.Guid, OpportunityFixedFeeId))
            vParamaters.Add(New CPDBParameter("@UserResourceId", DbType.Guid, UpdatedBy))
            oDataAccess.ExecuteWithTran(sSQL, vParamaters, CommandType.Text, 0)
            If sFPBillingOfficeId.Length > 0 Then
                SaveFixedFeeFiscalPeriods(oDataAccess, OpportunityID, New Guid(sFPBillingOfficeId), UpdatedBy, NewOpportunityFixedFeeId.ToString, True)
            End If

            ' Only when iCopyAssociation equals 1, the association rows for item type "F" are
            ' copied from the old id to the new one inside the same DBAccess sequence.
            If iCopyAssociation = 1 Then
                vParamaters.Clear()
                vParamaters.Add(New CPDBParameter("@Item", DbType.String, "F"))
                vParamaters.Add(New CPDBParameter("@OldId", DbType.Guid, OpportunityFixedFeeId))
                vParamaters.Add(New CPDBParameter("@NewId", DbType.Guid, NewOpportunityFixedFeeId))
                oDataAccess.ExecuteWithTran("IP_CopyOppItemsAssociation", vParamaters, CommandType.StoredProcedure, 0)
            End If

            oDataAccess.CommitTran()

        Catch ex As Exception
            oDataAccess.RollbackTran()
            Throw New Exception("CopyTmpOpportunityFixedFee() -- " & ex.Message, ex)
        Finally
            If Not oDataAccess Is Nothing Then
                oDataAccess.ReleaseObjects()
                oDataAccess = Nothing
            End If
            vParamaters = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the current in-memory fee's row in the working table. The row is matched on
    ''' OpportunityID, OpportunityFixedFeeID and CreatedBy as UserResourceId, so those must match
    ''' the row's keys. If nothing matches, no row changes, and the fiscal-period save still runs
    ''' when requested.
    ''' </summary>
    Public Sub UpdateTmpFixedFeeFromDetails(ByVal BillingOfficeID As String, ByVal sPeriodsSaving As String)

        Dim oDataAccess As DBAccess = Nothing
        Dim vParamaters As New ArrayList()
        Dim sSQL As String = String.Empty

        Try
            oDataAccess = GetDataAccess()

            ' Marks a row whose UserAction is '' as 'U' and keeps any other value unchanged. For
            ' example, a row inserted earlier with 'I' stays 'I', so it is still treated as new.
            sSQL = "UPDATE OpportunityWrkFixedFees SET Description=?, FixedFeeDate=?, FixedFeeAmount=?, Capital=?, ManualRecord=?, DistributeEvenly=0," &
                    " Comments=?, UserAction=CASE UserAction WHEN '' THEN 'U' ELSE UserAction END" &
                    " WHERE OpportunityId=? AND OpportunityFixedFeeId=? AND UserResourceId=? "
            vParamaters.Add(New CPDBParameter("@Description", DbType.String, Description))
            vParamaters.Add(New CPDBParameter("@FixedFeeDate", DbType.DateTime, FixedFeeDate))
            vParamaters.Add(New CPDBParameter("@FixedFeeAmount", DbType.Decimal, FixedFeeAmount))
            vParamaters.Add(New CPDBParameter("@Capital", DbType.Boolean, Capital))
            vParamaters.Add(New CPDBParameter("@ManualRecord", DbType.Boolean, ManualRecord))
            vParamaters.Add(New CPDBParameter("@Comments", DbType.String, Comments))
            vParamaters.Add(New CPDBParameter("@OpportunityId", DbType.Guid, OpportunityID))
            vParamaters.Add(New CPDBParameter("@OpportunityFixedFeeId", DbType.Guid, OpportunityFixedFeeID))
            vParamaters.Add(New CPDBParameter("@UserResourceId", DbType.Guid, CreatedBy))
            oDataAccess.ExecuteWithTran(sSQL, vParamaters, CommandType.Text, 0)
            vParamaters.Clear()

            ' Same rule as the insert path: both operands of And are evaluated, so BillingOfficeID
            ' must be non-Nothing.
            If sPeriodsSaving = "1" And BillingOfficeID.Length > 0 Then
                SaveFixedFeeFiscalPeriods(oDataAccess, OpportunityID, New Guid(BillingOfficeID), CreatedBy, OpportunityFixedFeeID.ToString, True)
            End If

            oDataAccess.CommitTran()

        Catch Ex As Exception
            oDataAccess.RollbackTran()
            Throw New Exception("UpdateTmpFixedFeeFromDetails() -- " & Ex.Message, Ex)
        Finally
            vParamaters = Nothing
            If Not oDataAccess Is Nothing Then
                oDataAccess.ReleaseObjects()
                oDataAccess = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the DataSet produced by Opp_LoadFixedFeeWorkSheet for one opportunity and resource.
    ''' The start and end positions and the two Byte flags are passed through unchanged. The Finally
    ''' block releases the DBAccess after the DataSet has been obtained.
    ''' </summary>
    Public Function GetFixedFeeInfoFromGrid(ByVal sOpportunityId As String, ByVal sFPBillingOfficeId As String, ByVal sResourceId As String, ByVal iStartPos As Integer, ByVal iEndPos As Integer, ByVal bOpportunityTotal As Byte, ByVal bGetFiscalPeriods As Byte) As DataSet

        Dim oDataAccess As DBAccess = Nothing
        Dim vParamaters As New ArrayList()

        Try
            oDataAccess = GetDataAccess()
            vParamaters.Add(New CPDBParameter("@OpportunityId", DbType.Guid, Utility.GetGUID(sOpportunityId)))
            If sFPBillingOfficeId.Length > 0 Then
                vParamaters.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, New System.Guid(sFPBillingOfficeId)))
            Else
                vParamaters.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, DBNull.Value))
            End If
            vParamaters.Add(New CPDBParameter("@ResourceId", DbType.Guid, Utility.GetGUID(sResourceId)))
            vParamaters.Add(New CPDBParameter("@StartPosition", DbType.Int32, iStartPos))
            vParamaters.Add(New CPDBParameter("@EndPosition", DbType.Int32, iEndPos))
            vParamaters.Add(New CPDBParameter("@bOpportunityTotal", DbType.Byte, bOpportunityTotal))
            vParamaters.Add(New CPDBParameter("@bGetFiscalPeriods", DbType.Byte, bGetFiscalPeriods))
            Return oDataAccess.ExecuteDataSet("Opp_LoadFixedFeeWorkSheet", vParamaters, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)

        Catch ex As Exception
            Throw New Exception("GetFixedFeeInfoFromGrid() -- " & ex.Message, ex)
        Finally
            vParamaters = Nothing
            If Not oDataAccess Is Nothing Then
                oDataAccess.ReleaseObjects()
                oDataAccess = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns True only if some working-table service row in the opportunity points at this fee
    ''' through FixedFeeId, has FixedFee = 1 and a RowNum other than -1. An empty or Nothing sId
    ''' returns False without a query, since Len(Nothing) is 0.
    ''' </summary>
    Public Function IsAssociated(ByVal sId As String, ByVal sOpportunityId As String) As Boolean
        Dim sSQL As String = String.Empty
        Dim oDataAccess As DBAccess = Nothing
        Dim vParamaters As New ArrayList()
        Dim oDataReader As IDataReader = Nothing

        Try
            If Len(sId) = 0 Then
                Return False
            End If

            oDataAccess = GetDataAccess()
            sSQL = "SELECT top 1 1 FROM OpportunityWrkServices WHERE FixedFeeId=? and FixedFee=1 and RowNum!=-1 and OpportunityId=?"
            vParamaters.Add(New CPDBParameter("@FixedFeeId", DbType.Guid, New Guid(sId)))
            vParamaters.Add(New CPDBParameter("@OpportunityId", DbType.Guid, New Guid(sOpportunityId)))
            oDataReader = oDataAccess.ExecuteReader(sSQL, vParamaters, CommandType.Text, _
                CommandBehavior.CloseConnection, 0)

            If oDataReader.Read() Then
                Return True
            Else
                Return False
            End If
        Catch Ex As Exception
            Return False
        Finally
            If oDataReader IsNot Nothing Then
                oDataReader.Close()
                oDataReader.Dispose()
                oDataReader = Nothing
            End If
            vParamaters = Nothing
            If Not oDataAccess Is Nothing Then
                oDataAccess.ReleaseObjects()
                oDataAccess = Nothing
            End If
        End Try
    End Function


    ''' <summary>
    ''' Checks the saved OpportunityFixedFees table rather than the working table. It returns False
    ''' for an empty id and for any exception, including an unparsable id.
    ''' </summary>
    Public Function FixedFeeExists(ByVal sId As String) As Boolean
        Dim sSQL As String = String.Empty
        Dim oDataAccess As DBAccess = Nothing
        Dim vParamaters As New ArrayList()
        Dim oDataReader As IDataReader = Nothing

        Try
            If Len(sId) = 0 Then
                Return False
            End If

            oDataAccess = GetDataAccess()
            sSQL = "SELECT OpportunityFixedFeeId from OpportunityFixedFees  WITH (NOLOCK) where OpportunityFixedFeeId = ? "
            vParamaters.Add(New CPDBParameter("@OpportunityFixedFeeId", DbType.Guid, New Guid(sId)))
            oDataReader = oDataAccess.ExecuteReader(sSQL, vParamaters, CommandType.Text, _
                CommandBehavior.CloseConnection, 0)

            If oDataReader.Read() Then
                Return True
            Else
                Return False
            End If
        Catch Ex As Exception
            Return False
        Finally
            If oDataReader IsNot Nothing Then
                oDataReader.Close()
                oDataReader.Dispose()
                oDataReader = Nothing
            End If
            vParamaters = Nothing
            If Not oDataAccess Is Nothing Then
                oDataAccess.ReleaseObjects()
                oDataAccess = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sends the grid's edits as one XML string to Opp_SaveTmpFFWorkSheet and commits. The resource
    ''' and opportunity strings must parse as Guids. An empty billing-office string is sent as
    ''' DBNull.
    ''' </summary>
    Public Sub UpdateTmpFixedFeeFromGrid(ByVal sResourceId As String, ByVal sOpportunityId As String, ByVal sFPBillingOfficeId As String, ByVal sXML As String)
        Dim oDataAccess As DBAccess = Nothing
        Dim vParamaters As New ArrayList()

        Try
            oDataAccess = GetDataAccess()
            vParamaters.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))
            vParamaters.Add(New CPDBParameter("@OpportunityId", DbType.Guid, New Guid(sOpportunityId)))
            If sFPBillingOfficeId.Length > 0 Then
                vParamaters.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, New System.Guid(sFPBillingOfficeId)))
            Else
                vParamaters.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, DBNull.Value))
            End If
            vParamaters.Add(New CPDBParameter("@sXML", DbType.String, sXML))
            oDataAccess.ExecuteWithTran("Opp_SaveTmpFFWorkSheet", vParamaters, CommandType.StoredProcedure, 0)
            oDataAccess.CommitTran()
        Catch ex As Exception
            oDataAccess.RollbackTran()
            Throw New Exception("UpdateTmpFixedFeeFromGrid() -- " & ex.Message, ex)
        Finally
            vParamaters = Nothing
            If Not oDataAccess Is Nothing Then
                oDataAccess.ReleaseObjects()
                oDataAccess = Nothing
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Runs Opp_SaveTmpFFFiscalPeriods on the caller's DBAccess with a 900 timeout, so it joins the
    ''' caller's pending work rather than committing by itself. An empty fee-id string is sent as
    ''' DBNull, meaning no single fee is named.
    ''' </summary>
    Private Sub SaveFixedFeeFiscalPeriods(ByVal oDBTrans As DBAccess, ByVal OpportunityId As Guid,
                             ByVal BillingOfficeID As Guid, ByVal Resourceid As Guid,
                             Optional ByVal sOpportunityFixedFeeId As String = "",
                             Optional ByVal bAddPastFP As Boolean = True)
        Dim vParams As New ArrayList()
        Try
            vParams.Add(New CPDBParameter("@OpportunityId", DbType.Guid, OpportunityId))
            If Len(sOpportunityFixedFeeId) = 0 Then
                vParams.Add(New CPDBParameter("@OpportunityFixedFeeId", DbType.Guid, DBNull.Value))
            Else
                vParams.Add(New CPDBParameter("@OpportunityFixedFeeId", DbType.Guid, New Guid(sOpportunityFixedFeeId)))
            End If
            vParams.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, BillingOfficeID))
            vParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, Resourceid))
            vParams.Add(New CPDBParameter("@bAddPastFP", DbType.Boolean, bAddPastFP))

            oDBTrans.ExecuteWithTran("Opp_SaveTmpFFFiscalPeriods", vParams, CommandType.StoredProcedure, 900)
        Catch Ex As Exception
            oDBTrans.RollbackTran()
            Throw New Exception("SaveFixedFeeFiscalPeriods() -- " & Ex.Message, Ex)
        Finally
            vParams = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns DBNull for Guid.Empty and the Guid itself for any other value. A Guid compared with
    ''' a String through Equals is never equal, so only the Guid.Empty test can select DBNull.
    ''' </summary>
    Private Function GetCPValue(ByVal sColumnName As String, ByVal Value As Guid) As Object
        If Value.Equals(String.Empty) Or Value.Equals(Guid.Empty) Then
            Return System.DBNull.Value
        Else
            Return Value
        End If
    End Function

    ''' <summary>
    ''' The first set of a column records its name, DbType and value. Later sets change only the
    ''' value and keep the DbType from the first call.
    ''' </summary>
    Private Sub SetOpportunityFixedFeeProperty(ByVal ColumnName As String, ByVal DataType As DbType, ByVal Value As Object)
        Dim oOpportunityFixedFeeProperty As New CPStructure

        If Not oHashOppFixedFee.ContainsKey(ColumnName) Then

            oOpportunityFixedFeeProperty.CPColumnName = ColumnName
            oOpportunityFixedFeeProperty.CPDataType = DataType
            oOpportunityFixedFeeProperty.CPValue = Value

            oHashOppFixedFee.Add(ColumnName, oOpportunityFixedFeeProperty)
        Else
            ' CPStructure is a value type, so this line takes a copy out of the Hashtable. The
            ' copy must be written back below, or the new value would be lost.
            oOpportunityFixedFeeProperty = CType(oHashOppFixedFee(ColumnName), CPStructure)
            oOpportunityFixedFeeProperty.CPValue = Value
            oHashOppFixedFee(ColumnName) = oOpportunityFixedFeeProperty
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for a column that has never been set, which each typed property getter then
    ''' converts to its type's default.
    ''' </summary>
    Private Function GetOpportunityFixedFeeProperty(ByVal ColumnName As String) As Object
        If oHashOppFixedFee.ContainsKey(ColumnName) Then
            Return CType(oHashOppFixedFee(ColumnName), CPStructure).CPValue
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' A value type, so each Hashtable entry holds a boxed copy, and changing a fetched copy has no
    ''' effect until it is stored again.
    ''' </summary>
    Public Structure CPStructure
        Public CPColumnName As String
        Public CPDataType As DbType
        Public CPValue As Object
    End Structure


End Class

End Namespace
