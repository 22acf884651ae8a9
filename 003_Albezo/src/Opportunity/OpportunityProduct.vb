' Keeps one opportunity product line's field values in memory and writes them to, or reads them
' from, the database through a DBAccess object that each method builds and releases itself.
' Property setters store each value in a hashtable keyed by column name, and getters read it back.
' The insert and update methods then bind those values as SQL parameters against
' OpportunityWrkDetails rows that belong to one user. Work that changes several rows runs in one
' transaction and commits once at the end, optionally saving fiscal periods before the commit. The
' remaining methods look up grid data, product defaults, workgroups, exchange rates and prices.
Option Explicit On
Imports System.Data
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Extensions




Namespace Opportunity

    ''' <summary>
    ''' This class hierarchy handles the Products details data
    ''' </summary>


    Public Class OpportunityProduct
#Region "Private Members"

        ''' <summary>
        ''' Holds one CPStructure per column name that has been set. The getters read from here, so
        ''' a property that was never set reads back as its type's default.
        ''' </summary>
        Private oHashOpportunityProduct As Hashtable = New Hashtable()

        ' Column names
        Private Const m_OpportunityId As String = "OpportunityId"
        ''' <summary>
        ''' These names are the hashtable keys used by the properties. m_Price also names the column
        ''' that GetProductDefaultPrice reads from its reader.
        ''' </summary>
        Private Const m_OpportunityDetailId As String = "OpportunityDetailId"
        Private Const m_ProductId As String = "ProductId"
        Private Const m_Qty As String = "Qty"
        Private Const m_DetailDate As String = "DetailDate"
        Private Const m_Price As String = "Price"
        Private Const m_AdjustedPrice As String = "AdjustedPrice"
        Private Const m_Cost As String = "Cost"
        Private Const m_Comments As String = "Comments"
        Private Const m_CreatedOn As String = "CreatedOn"
        Private Const m_CreatedBy As String = "CreatedBy"
        Private Const m_UpdatedOn As String = "UpdatedOn"
        Private Const m_UpdatedBy As String = "UpdatedBy"
        Private Const m_Deleted As String = "Deleted"
        Private Const m_Capital As String = "Capital"
        Private Const m_Discount As String = "Discount"
        Private Const m_ManualRecord As String = "ManualRecord"

        Private Const INVALID_Mode As String = "Invalid Mode"

#End Region


#Region "Public Members"

        Public oUtil As CommonServices.Utility

#End Region

#Region "Private Members"

        ''' <summary>
        ''' Passed to DBAccess only when a connection string longer than one character was supplied.
        ''' The parameterless constructor leaves it Nothing.
        ''' </summary>
        Private msProvider As String
        Private msConnectionString As String

        ''' <summary>
        ''' Filled by narrowing the Integer constructor argument to Short. Under VB's default
        ''' overflow checking, a value above 32767 throws in the constructor.
        ''' </summary>
        Private miCommandTimeout As Short

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' Returning Nothing from a Guid property yields Guid.Empty, so an unset id reads as all
        ''' zeros rather than failing.
        ''' </summary>
        Public Property OpportunityId() As Guid
            Get
                Dim retVal As Object = GetOpportunityProductProperty(m_OpportunityId)
                If retVal Is Nothing Then
                    Return Nothing
                Else
                    Return CType(retVal, Guid)
                End If
            End Get
            Set(ByVal Value As Guid)
                SetOpportunityProductProperty(m_OpportunityId, DbType.Guid, Value)
            End Set
        End Property
        Public Property ProductId() As Guid
            Get
                Dim retVal As Object = GetOpportunityProductProperty(m_ProductId)
                If retVal Is Nothing Then
                    Return Nothing
                Else
                    Return CType(retVal, Guid)
                End If
            End Get
            Set(ByVal Value As Guid)
                SetOpportunityProductProperty(m_ProductId, DbType.Guid, Value)
            End Set
        End Property
        Public Property OpportunityDetailId() As Guid
            Get
                Dim retVal As Object = GetOpportunityProductProperty(m_OpportunityDetailId)
                If retVal Is Nothing Then
                    Return Nothing
                Else
                    Return CType(retVal, Guid)
                End If
            End Get
            Set(ByVal Value As Guid)
                SetOpportunityProductProperty(m_OpportunityDetailId, DbType.Guid, Value)
            End Set
        End Property
        ''' <summary>
        ''' An unset date converts from Nothing to the default Date value, the first day of year 1.
        ''' </summary>
        Public Property DetailDate() As Date
            Get
                Return CType(GetOpportunityProductProperty(m_DetailDate), Date)
            End Get
            Set(ByVal Value As Date)
                SetOpportunityProductProperty(m_DetailDate, DbType.DateTime, Value)
            End Set
        End Property
        Public Property Comments() As String
            Get
                Return CType(GetOpportunityProductProperty(m_Comments), String)
            End Get
            Set(ByVal Value As String)
                SetOpportunityProductProperty(m_Comments, DbType.String, Value)
            End Set
        End Property
        Public Property CreatedOn() As Date
            Get
                Return CType(GetOpportunityProductProperty(m_CreatedOn), Date)
            End Get
            Set(ByVal Value As Date)
                SetOpportunityProductProperty(m_CreatedOn, DbType.DateTime, Value)
            End Set
        End Property
        Public Property CreatedBy() As Guid
            Get
                Dim retVal As Object = GetOpportunityProductProperty(m_CreatedBy)
                If retVal Is Nothing Then
                    Return Nothing
                Else
                    Return CType(retVal, Guid)
                End If
            End Get
            Set(ByVal Value As Guid)
                SetOpportunityProductProperty(m_CreatedBy, DbType.Guid, Value)
            End Set
        End Property
        Public Property UpdatedOn() As Date
            Get
                Return CType(GetOpportunityProductProperty(m_UpdatedOn), Date)
            End Get
            Set(ByVal Value As Date)
                SetOpportunityProductProperty(m_UpdatedOn, DbType.DateTime, Value)
            End Set
        End Property
        Public Property UpdatedBy() As Guid
            Get
                Dim retVal As Object = GetOpportunityProductProperty(m_UpdatedBy)
                If retVal Is Nothing Then
                    Return Nothing
                Else
                    Return CType(retVal, Guid)
                End If
            End Get
            Set(ByVal Value As Guid)
                SetOpportunityProductProperty(m_UpdatedBy, DbType.Guid, Value)
            End Set
        End Property
        ''' <summary>
        ''' An unset flag converts from Nothing to False, and the insert and update SQL will write
        ''' that value.
        ''' </summary>
        Public Property Capital() As Boolean
            Get
                Return CType(GetOpportunityProductProperty(m_Capital), Boolean)
            End Get
            Set(ByVal Value As Boolean)
                SetOpportunityProductProperty(m_Capital, DbType.Boolean, Value)
            End Set
        End Property
        Public Property ManualRecord() As Boolean
            Get
                Return CType(GetOpportunityProductProperty(m_ManualRecord), Boolean)
            End Get
            Set(ByVal Value As Boolean)
                SetOpportunityProductProperty(m_ManualRecord, DbType.Boolean, Value)
            End Set
        End Property
        ''' <summary>
        ''' Held as Double here, but the insert and update methods bind it with DbType.Decimal.
        ''' </summary>
        Public Property Qty() As Double
            Get
                Return CType(GetOpportunityProductProperty(m_Qty), Double)
            End Get
            Set(ByVal Value As Double)
                SetOpportunityProductProperty(m_Qty, DbType.Double, Value)
            End Set
        End Property
        Public Property Price() As Decimal
            Get
                Return CType(GetOpportunityProductProperty(m_Price), Decimal)
            End Get
            Set(ByVal Value As Decimal)
                SetOpportunityProductProperty(m_Price, DbType.Decimal, Value)
            End Set
        End Property
        Public Property AdjustedPrice() As Decimal
            Get
                Return CType(GetOpportunityProductProperty(m_AdjustedPrice), Decimal)
            End Get
            Set(ByVal Value As Decimal)
                SetOpportunityProductProperty(m_AdjustedPrice, DbType.Decimal, Value)
            End Set
        End Property
        Public Property Cost() As Decimal
            Get
                Return CType(GetOpportunityProductProperty(m_Cost), Decimal)
            End Get
            Set(ByVal Value As Decimal)
                SetOpportunityProductProperty(m_Cost, DbType.Decimal, Value)
            End Set
        End Property
        Public Property Discount() As Decimal
            Get
                Return CType(GetOpportunityProductProperty(m_Discount), Decimal)
            End Get
            Set(ByVal Value As Decimal)
                SetOpportunityProductProperty(m_Discount, DbType.Decimal, Value)
            End Set
        End Property
#End Region


#Region "Public Structures"

        ''' <summary>
        ''' The value record kept per column: the column name, the DbType chosen by the property
        ''' setter, and the boxed value.
        ''' </summary>
        Public Structure CPStructure
            Public CPColumnName As String
            Public CPDataType As DbType
            Public CPValue As Object
        End Structure

#End Region

#Region "Public Functions / Methods"


        ''' <summary>
        ''' An empty connection string makes GetDataAccess fall back to the parameterless DBAccess
        ''' constructor.
        ''' </summary>
        Public Sub New()
            msConnectionString = String.Empty
        End Sub  'New

        ''' <summary>
        ''' The connection string and provider set here are handed to every DBAccess that this
        ''' instance creates later.
        ''' </summary>
        Public Sub New(ByVal sProvider As String, ByVal sConnectionString As String, ByVal iCommandTimeout As Integer)
            Me.msConnectionString = String.Empty
            msProvider = sProvider
            Me.msConnectionString = sConnectionString
            miCommandTimeout = CType(iCommandTimeout, Short)

        End Sub

#Region "Private Functions"

        ''' <summary>
        ''' Builds a new DBAccess on each call. It uses the stored connection string and provider
        ''' only when the string is longer than one character, so both "" and a single character
        ''' give the parameterless form. Callers must call ReleaseObjects on the result when done.
        ''' </summary>
        Private Function GetDataAccess() As DBAccess
            Dim oDBAccess As DBAccess


            If Me.msConnectionString.Length > 1 Then
                oDBAccess = New DBAccess(Me.msConnectionString, msProvider)
            Else
                oDBAccess = New DBAccess
            End If

            Return oDBAccess
        End Function  'GetDataAccess

#End Region

#Region "Copy/Paste/InsertNew Rows"

        ''' <summary>
        ''' Runs Opp_InsertTmpDetails for one opportunity and resource, outside any transaction. The
        ''' work-table rows it creates are what GetProductInfoForGrid and the methods below later
        ''' read and edit.
        ''' </summary>
        Public Sub InsertTmpProductForGrid(ByVal OpportunityId As System.Guid, ByVal ResourceId As System.Guid, ByVal sFPBillingOfficeId As String, ByVal bPeriodsChanged As Boolean)
            Dim oDBAccess As DBAccess = Nothing
            Dim oArrParams As New ArrayList

            Try
                oDBAccess = GetDataAccess()

                oArrParams.Add(New CPDBParameter("@OpportunityId", DbType.Guid, OpportunityId))
                oArrParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, ResourceId))
                ' An empty billing office id is sent as DBNull. Any other text must parse as a
                ' Guid, or the constructor throws and the catch wraps the error. A Nothing string
                ' fails on .Length.
                If sFPBillingOfficeId.Length > 0 Then
                    oArrParams.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, New System.Guid(sFPBillingOfficeId)))
                Else
                    oArrParams.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, DBNull.Value))
                End If
                oArrParams.Add(New CPDBParameter("@PeriodsChanged", DbType.Boolean, bPeriodsChanged))
                ' ExecuteNonQuery is used rather than ExecuteWithTran, so there is no CommitTran
                ' or RollbackTran for this call.
                oDBAccess.ExecuteNonQuery("Opp_InsertTmpDetails", oArrParams, CommandType.StoredProcedure, 0)

            Catch ex As Exception
                ' Each method prefixes its own name to the message and keeps the original
                ' exception as InnerException.
                Throw New Exception("InsertTmpProductForGrid() -- " & ex.Message, ex)
            Finally
                oArrParams = Nothing
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Loads the worksheet grid DataSet from Opp_LoadDetailWorkSheet for one opportunity and
        ''' resource. The two Byte flags are passed through unchanged to the stored procedure.
        ''' </summary>
        Public Function GetProductInfoForGrid(ByVal sOpportunityId As String, ByVal sFPBillingOfficeId As String, ByVal sResourceId As String, ByVal iStartPos As Integer, ByVal iEndPos As Integer, ByVal bOpportunityTotal As Byte, ByVal bGetFiscalPeriods As Byte) As DataSet
            Dim oDBAccess As DBAccess = Nothing
            Dim oDs As New DataSet
            Dim oArrParams As New ArrayList

            Try
                oDBAccess = GetDataAccess()

                oArrParams.Add(New CPDBParameter("@OpportunityId", DbType.Guid, CommonServices.Utility.GetGUID(sOpportunityId)))
                If sFPBillingOfficeId.Length > 0 Then
                    oArrParams.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, New System.Guid(sFPBillingOfficeId)))
                Else
                    oArrParams.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, DBNull.Value))
                End If
                oArrParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, CommonServices.Utility.GetGUID(sResourceId)))
                ' The start and end positions go through as Int32 so that the stored procedure can
                ' return only that window of rows.
                oArrParams.Add(New CPDBParameter("@StartPosition", DbType.Int32, iStartPos))
                oArrParams.Add(New CPDBParameter("@EndPosition", DbType.Int32, iEndPos))
                oArrParams.Add(New CPDBParameter("@bOpportunityTotal", DbType.Byte, bOpportunityTotal))
                oArrParams.Add(New CPDBParameter("@bGetFiscalPeriods", DbType.Byte, bGetFiscalPeriods))

                ' Execute the stored proc
                oDs = oDBAccess.ExecuteDataSet("Opp_LoadDetailWorkSheet", oArrParams, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)

            Catch ex As Exception
                Throw New Exception("GetProductInfoForGrid() -- " & ex.Message, ex)
            Finally
                oArrParams = Nothing
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
            ' Reached only when the stored procedure succeeded, because every failure is rethrown
            ' from the catch.
            Return oDs
        End Function


        ''' <summary>
        ''' Inserts the product held in this object's properties into OpportunityWrkDetails at grid
        ''' row iRow. It first pushes later rows down, then optionally saves fiscal periods, and
        ''' does all of this in one transaction. OpportunityId, CreatedBy (used as the user's
        ''' resource id) and OpportunityDetailId must be set before the call.
        ''' </summary>
        Public Sub InsertTmpProductFromDetails(ByVal iRow As Integer, ByVal BillingOfficeID As String, ByVal sPeriodsSaving As String)
            Dim oDBAccess As DBAccess = Nothing
            Dim oArrParams As New ArrayList
            Dim sSql As String = String.Empty

            Try
                oDBAccess = GetDataAccess()

                ' Opens a gap at iRow for this opportunity and user. For example, with rows 1, 2
                ' and 3 and iRow = 2, rows 2 and 3 become 3 and 4, and the insert below then takes
                ' row 2.
                sSql = "UPDATE OpportunityWrkDetails " & _
                        "SET RowNum=RowNum+1 " & _
                        "WHERE OpportunityId=? AND UserResourceId=? AND RowNum>=?"

                ' The ? markers are positional, so parameters must be added in the same order as
                ' the markers appear, whatever their names.
                oArrParams.Add(New CPDBParameter("@OpportunityId", DbType.Guid, Me.OpportunityId))
                oArrParams.Add(New CPDBParameter("@UserResourceId", DbType.Guid, Me.CreatedBy))
                oArrParams.Add(New CPDBParameter("@RowNum", DbType.Int32, iRow))

                oDBAccess.ExecuteWithTran(sSql, oArrParams, CommandType.Text, 0)

                oArrParams.Clear()

                ' Fixed values in the SQL: NegotiatedCost and DistributeEvenly start at 0, and
                ' UserAction is 'I', which marks the row as newly inserted.
                sSql = "INSERT INTO OpportunityWrkDetails " & _
                       "(OpportunityDetailId, OpportunityId, ProductId, DetailDate, Qty, Price, " & _
                       "AdjustedPrice, Cost, NegotiatedCost, Capital, Discount, ManualRecord, " & _
                       "DistributeEvenly, UserAction, UserResourceId, RowNum, Comments) " & _
                       "Values(?,?,?,?,?,?,?,?,0,?,?,?,0,'I',?,?,?)"

                oArrParams.Add(New CPDBParameter("@OpportunityDetailId", DbType.Guid, Me.OpportunityDetailId))
                oArrParams.Add(New CPDBParameter("@OpportunityId", DbType.Guid, Me.OpportunityId))
                oArrParams.Add(New CPDBParameter("@ProductId", DbType.Guid, Me.ProductId))
                oArrParams.Add(New CPDBParameter("@DetailDate", DbType.DateTime, Me.DetailDate))
                oArrParams.Add(New CPDBParameter("@Qty", DbType.Decimal, Me.Qty))
                oArrParams.Add(New CPDBParameter("@Price", DbType.Decimal, Me.Price))
                oArrParams.Add(New CPDBParameter("@AdjustedPrice", DbType.Decimal, Me.AdjustedPrice))
                oArrParams.Add(New CPDBParameter("@Cost", DbType.Decimal, Me.Cost))
                oArrParams.Add(New CPDBParameter("@Capital", DbType.Boolean, Me.Capital))
                oArrParams.Add(New CPDBParameter("@Discount", DbType.Decimal, Me.Discount))
                oArrParams.Add(New CPDBParameter("@ManualRecord", DbType.Boolean, Me.ManualRecord))
                oArrParams.Add(New CPDBParameter("@UserResourceId", DbType.Guid, Me.CreatedBy))
                oArrParams.Add(New CPDBParameter("@RowNum", DbType.Int32, iRow))
                oArrParams.Add(New CPDBParameter("@Comments", DbType.String, Me.Comments))

                oDBAccess.ExecuteWithTran(sSql, oArrParams, CommandType.Text, 0)

                oArrParams.Clear()
                ' VB's And evaluates both sides, so BillingOfficeID is read even when
                ' sPeriodsSaving is not "1". Periods are saved only for "1" with a non-empty id,
                ' and they run inside the same transaction as the row changes.
                If sPeriodsSaving = "1" And BillingOfficeID.Length > 0 Then
                    SaveProductFiscalPeriods(oDBAccess, Me.OpportunityId, New Guid(BillingOfficeID), Me.CreatedBy, Me.OpportunityDetailId.ToString)
                End If

                ' The shift, the insert and the fiscal-period save are committed together here. A
                ' failure before this point rolls all of them back in the catch.
                oDBAccess.CommitTran()
            Catch ex As Exception
                If Not oDBAccess Is Nothing Then
                    oDBAccess.RollbackTran()
                End If
                Throw New Exception("InsertTmpProductFromDetails() -- " & ex.Message, ex)
            Finally
                oArrParams = Nothing
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
        End Sub


        ''' <summary>
        ''' Duplicates the caller's row DetailId as NewDetailId at iRowNum. It resets ManualRecord
        ''' to 0 and sets UserAction to 'I', then optionally saves fiscal periods and copies item
        ''' associations, all in one transaction. If no source row matches UpdatedBy, the copy
        ''' inserts nothing, but the row shift still commits.
        ''' </summary>
        Public Sub CopyTmpOpportunityDetails(ByVal DetailId As Guid, ByVal UpdatedBy As Guid, ByVal NewDetailId As Guid, _
        ByVal iRowNum As Integer, ByVal sFPBillingOfficeId As String, ByVal iCopyAssociation As Integer)
            Dim oDBAccess As DBAccess = Nothing
            Dim oArrParams As New ArrayList
            Dim sSql As String = String.Empty

            Try
                oDBAccess = GetDataAccess()

                ' The EXISTS clause limits the shift to rows of the opportunity that owns
                ' DetailId, so the opportunity id need not be passed in. Only this user's rows at
                ' or after iRowNum move down by one.
                sSql = "UPDATE OpportunityWrkDetails " & _
                            "SET RowNum = RowNum + 1 " & _
                            " FROM  OpportunityWrkDetails od " & _
                            " WHERE UserResourceId = ? AND RowNum >= ? " & _
                            " AND EXISTS(SELECT TOP 1 1 FROM OpportunityWrkDetails od1 " & _
                                       "WHERE od1.OpportunityDetailId = ? AND od.OpportunityId = od1.OpportunityId)"
                oArrParams.Add(New CPDBParameter("@UserResourceId", DbType.Guid, UpdatedBy))
                oArrParams.Add(New CPDBParameter("@RowNum", DbType.Int32, iRowNum))
                oArrParams.Add(New CPDBParameter("@OpportunityDetailId", DbType.Guid, DetailId))

                oDBAccess.ExecuteWithTran(sSql, oArrParams, CommandType.Text, 0)
                oArrParams.Clear()


                ' The first ? is the new detail id and the second is the new row number. Every
                ' other column is read from the source row.
                sSql = "INSERT INTO OpportunityWrkDetails " & _
                "(OpportunityDetailId, OpportunityId, ProductId, DetailDate, Qty, Price, " & _
                "AdjustedPrice, Cost, NegotiatedCost, Capital, Discount, ManualRecord, " & _
                "DistributeEvenly, UserAction, UserResourceId, RowNum, Comments) " & _
                "SELECT ?, OpportunityId, ProductId, DetailDate, Qty, Price, AdjustedPrice, Cost, " & _
                "NegotiatedCost, Capital, Discount, 0, 0, 'I', UserResourceId, ?, Comments " & _
                "FROM OpportunityWrkDetails with(nolock) " & _
                "WHERE OpportunityDetailId = ? AND UserResourceId = ?"

                oArrParams.Add(New CPDBParameter("@NewOpportunityDetailId", DbType.Guid, NewDetailId))
                oArrParams.Add(New CPDBParameter("@RowNum", DbType.Int32, iRowNum))

                oArrParams.Add(New CPDBParameter("@OpportunityDetailId", DbType.Guid, DetailId))
                oArrParams.Add(New CPDBParameter("@UserResourceId", DbType.Guid, UpdatedBy))

                oDBAccess.ExecuteWithTran(sSql, oArrParams, CommandType.Text, 0)

                ' Takes the opportunity from Me.OpportunityId rather than from the source row, so
                ' the caller must set that property before copying.
                If sFPBillingOfficeId.Length > 0 Then
                    SaveProductFiscalPeriods(oDBAccess, Me.OpportunityId, New System.Guid(sFPBillingOfficeId), UpdatedBy, NewDetailId.ToString)
                End If

                ' Only the value 1 copies associations. Item type "P" with the old and new ids is
                ' passed to IP_CopyOppItemsAssociation in the same transaction.
                If iCopyAssociation = 1 Then
                    oArrParams.Clear()
                    oArrParams.Add(New CPDBParameter("@Item", DbType.String, "P"))
                    oArrParams.Add(New CPDBParameter("@OldId", DbType.Guid, DetailId))
                    oArrParams.Add(New CPDBParameter("@NewId", DbType.Guid, NewDetailId))
                    oDBAccess.ExecuteWithTran("IP_CopyOppItemsAssociation", oArrParams, CommandType.StoredProcedure, 0)
                End If

                oDBAccess.CommitTran()

            Catch ex As Exception
                oDBAccess.RollbackTran()
                Throw New Exception("CopyTmpOpportunityDetails() -- " & ex.Message, ex)
            Finally

                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
                oArrParams = Nothing
            End Try
        End Sub


#End Region

        ''' <summary>
        ''' Writes the current property values over this user's existing work row, found by
        ''' OpportunityId, OpportunityDetailId and CreatedBy. It then optionally saves fiscal
        ''' periods and commits. Every listed column is overwritten, so unset properties write their
        ''' type defaults.
        ''' </summary>
        Public Sub UpdateTmpProductFromDetails(ByVal BillingOfficeID As String, ByVal sPeriodsSaving As String)
            Dim oDBAccess As DBAccess = Nothing
            Dim oArrParams As New ArrayList
            Dim sSql As String = String.Empty

            Try
                oDBAccess = GetDataAccess()

                ' UserAction changes only when it is blank: '' becomes 'U', while a row already
                ' marked 'I' stays 'I'. That way a row inserted in this session is still treated
                ' as an insert.
                sSql = "UPDATE OpportunityWrkDetails " & _
                    "SET ProductId=?, DetailDate=?, Qty=?, Price=?, AdjustedPrice=?, Cost=?, Discount=?, Capital=?, ManualRecord=?, " & _
                    " DistributeEvenly=0, Comments=?, " & _
                    "UserAction=CASE UserAction WHEN '' THEN 'U' ELSE UserAction END " & _
                    "WHERE OpportunityId=? AND OpportunityDetailId=? AND UserResourceId=? "

                oArrParams.Add(New CPDBParameter("@ProductId", DbType.Guid, Me.ProductId))
                oArrParams.Add(New CPDBParameter("@DetailDate", DbType.DateTime, Me.DetailDate))
                oArrParams.Add(New CPDBParameter("@Qty", DbType.Decimal, Me.Qty))
                oArrParams.Add(New CPDBParameter("@Price", DbType.Decimal, Me.Price))
                oArrParams.Add(New CPDBParameter("@AdjustedPrice", DbType.Decimal, Me.AdjustedPrice))
                oArrParams.Add(New CPDBParameter("@Cost", DbType.Decimal, Me.Cost))
                oArrParams.Add(New CPDBParameter("@Discount", DbType.Decimal, Me.Discount))
                oArrParams.Add(New CPDBParameter("@Capital", DbType.Boolean, Me.Capital))
                oArrParams.Add(New CPDBParameter("@ManualRecord", DbType.Boolean, Me.ManualRecord))
                oArrParams.Add(New CPDBParameter("@Comments", DbType.String, Me.Comments))
                oArrParams.Add(New CPDBParameter("@OpportunityId", DbType.Guid, Me.OpportunityId))
                oArrParams.Add(New CPDBParameter("@OpportunityDetailId", DbType.Guid, Me.OpportunityDetailId))
                ' CreatedBy stands for the editing user here and must match the UserResourceId
                ' that the row was written with. Otherwise the WHERE clause matches nothing and
                ' the update silently changes no rows.
                oArrParams.Add(New CPDBParameter("@UserResourceId", DbType.Guid, Me.CreatedBy))

                oDBAccess.ExecuteWithTran(sSql, oArrParams, CommandType.Text, 0)

                oArrParams.Clear()

                If sPeriodsSaving = "1" And BillingOfficeID.Length > 0 Then
                    SaveProductFiscalPeriods(oDBAccess, Me.OpportunityId, New Guid(BillingOfficeID), Me.CreatedBy, Me.OpportunityDetailId.ToString)
                End If
                oDBAccess.CommitTran()
            Catch ex As Exception
                oDBAccess.RollbackTran()
                Throw New Exception("UpdateTmpProductFromDetails() -- " & ex.Message, ex)
            Finally
                oArrParams = Nothing
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Runs Opp_SaveTmpDetFiscalPeriods on the caller's DBAccess, so it joins the caller's open
        ''' transaction. It uses a 900-second timeout, while the other calls pass 0. Every caller in
        ''' this class relies on the bAddPastFP default of True.
        ''' </summary>
        Private Sub SaveProductFiscalPeriods(ByVal oDBTrans As CommonServices.DataAccess.DBAccess, ByVal OpportunityId As Guid, ByVal BillingOfficeID As Guid, ByVal Resourceid As Guid, Optional ByVal sOpportunityDetailId As String = "", Optional ByVal bAddPastFP As Boolean = True)
            Dim oArrParams As ArrayList = New ArrayList

            Try

                ' Add the parameters for the SP
                oArrParams.Add(New CommonServices.DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, OpportunityId))
                ' VB's Len returns 0 for both "" and Nothing, so either one sends a DBNull detail
                ' id. Any other text must parse as a Guid.
                If Len(sOpportunityDetailId) = 0 Then
                    oArrParams.Add(New CommonServices.DataAccess.CPDBParameter("@OpportunityDetailId", DbType.Guid, DBNull.Value))
                Else
                    oArrParams.Add(New CommonServices.DataAccess.CPDBParameter("@OpportunityDetailId", DbType.Guid, New Guid(sOpportunityDetailId)))
                End If
                oArrParams.Add(New CommonServices.DataAccess.CPDBParameter("@FPBillingOfficeId", DbType.Guid, BillingOfficeID))
                oArrParams.Add(New CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, Resourceid))
                oArrParams.Add(New CommonServices.DataAccess.CPDBParameter("@bAddPastFP", DbType.Boolean, bAddPastFP))

                ' Execute the stored proc
                oDBTrans.ExecuteWithTran("Opp_SaveTmpDetFiscalPeriods", oArrParams, CommandType.StoredProcedure, 900)

            Catch ex As Exception
                ' Rolls back the caller's shared transaction before rethrowing. The caller's own
                ' catch then also runs RollbackTran.
                oDBTrans.RollbackTran()
                Throw New Exception("SaveProductFiscalPeriods() -- " & ex.Message, ex)
            Finally
                oArrParams = Nothing
            End Try
        End Sub

#Region "Ajax - Worksheet"

        ''' <summary>
        ''' Sends the edited grid rows as one XML string to Opp_SaveTmpDetWorkSheet and commits it
        ''' as a single transaction. The resource and opportunity strings must parse as Guids, or
        ''' the call fails before anything runs.
        ''' </summary>
        Public Sub UpdateTmpProductFromGrid(ByVal sResourceId As String, ByVal sOpportunityId As String, ByVal sFPBillingOfficeId As String, ByVal sXML As String)
            Dim oDBAccess As DBAccess = Nothing
            Dim oArrParams As New ArrayList

            Try
                oDBAccess = GetDataAccess()
                oArrParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))
                oArrParams.Add(New CPDBParameter("@OpportunityId", DbType.Guid, New Guid(sOpportunityId)))
                If sFPBillingOfficeId.Length > 0 Then
                    oArrParams.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, New Guid(sFPBillingOfficeId)))
                Else
                    oArrParams.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, DBNull.Value))
                End If
                ' Passed as a plain string parameter, so the stored procedure does all parsing of
                ' the XML.
                oArrParams.Add(New CPDBParameter("@sXML", DbType.String, sXML))
                oDBAccess.ExecuteWithTran("Opp_SaveTmpDetWorkSheet", oArrParams, CommandType.StoredProcedure, 0)
                oDBAccess.CommitTran()
            Catch ex As Exception
                oDBAccess.RollbackTran()
                Throw New Exception("UpdateTmpProductFromGrid() -- " & ex.Message, ex)
            Finally
                oArrParams = Nothing
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
        End Sub

#End Region


        ''' <summary>
        ''' Runs Opp_DeleteTmpDetailsTables for one opportunity, detail and user without a
        ''' transaction.
        ''' </summary>
        Public Sub DeleteTmpOpportunityProduct(ByVal OpportunityID As Guid, ByVal OpportunityDetailId As Guid, ByVal UserId As Guid)
            Dim oDBAccess As DBAccess = Nothing
            Dim oArrParams As New ArrayList

            Try
                oDBAccess = GetDataAccess()

                oArrParams.Add(New CPDBParameter("@OpportunityId", DbType.Guid, OpportunityID))
                oArrParams.Add(New CPDBParameter("@OpportunityDetailId", DbType.Guid, OpportunityDetailId))
                oArrParams.Add(New CPDBParameter("@UserId", DbType.Guid, UserId))
                oDBAccess.ExecuteNonQuery("Opp_DeleteTmpDetailsTables", oArrParams, CommandType.StoredProcedure, 0)

            Catch ex As Exception
                Throw New Exception("DeleteTmpOpportunityProduct() -- " & ex.Message, ex)
            Finally
                oArrParams = Nothing
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Returns a DataSet holding the product's description, unit cost and currency, which
        ''' callers use as defaults when a product is picked.
        ''' </summary>
        Public Function GetProductDefaults(ByVal ProductId As Guid) As DataSet
            Dim oDs As DataSet
            Dim sSql As String = String.Empty
            Dim oDBAccess As DBAccess = Nothing
            Dim oArrParams As New ArrayList

            Try
                oDBAccess = GetDataAccess()

                ' The inner join returns no row for a product whose category id has no
                ' ProductCategory match. A NULL unit cost comes back as 0.
                sSql = "SELECT P.ProductDescription, ISNULL(P.ProductUnitCost,0) AS ProductUnitCost, P.ProductCurrency " &
                            " FROM Product P " &
                            " WITH (NOLOCK) " &
                            "INNER JOIN ProductCategory PC " &
                            " WITH (NOLOCK) " &
                            "ON P.ProductCategoryid = PC.ProductCategoryid " &
                            " WHERE ProductId = ? "

                oArrParams.Add(New CPDBParameter("@ProductId", DbType.Guid, ProductId))
                oDs = oDBAccess.ExecuteDataSet(sSql, oArrParams, CommandType.Text, MissingSchemaAction.Add, 0)
            Catch ex As Exception
                Throw New Exception("GetProductDefaults() -- " & ex.Message, ex)
            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
                oArrParams = Nothing
            End Try
            ' Returned only after a successful query, because any failure leaves the method
            ' through the catch.
            Return oDs
        End Function

        ''' <summary>
        ''' Returns the resource's current workgroup memberships. Historical = 0 filters out past
        ''' memberships, and the DataSet may hold zero, one or several rows.
        ''' </summary>
        Public Function GetResourceWorkgroup(ByVal sResourceId As Guid) As DataSet
            Dim oDs As New DataSet
            Dim sSql As String = String.Empty
            Dim oDBAccess As DBAccess = Nothing
            Dim oArrParams As New ArrayList

            Try
                oDBAccess = GetDataAccess()
                ' Selects both GlobalWorkgroupId and WorkgroupId, which are the two ids
                ' FindExchangeRate expects.
                sSql = "SELECT GlobalWorkgroupId, WorkgroupId " &
                            "FROM WorkgroupMember " &
                            "WHERE ResourceId = ? AND Historical = 0"
                oArrParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, sResourceId))
                oDs = oDBAccess.ExecuteDataSet(sSql, oArrParams, CommandType.Text, MissingSchemaAction.Add, 0)
            Catch ex As Exception
                Throw New Exception("GetResourceWorkgroup -- " & ex.Message.ToString(), ex)
            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
                oArrParams = Nothing
            End Try
            Return oDs
        End Function

        ''' <summary>
        ''' Asks the F_FindInvoiceExchangeRate database function for the rate between the product
        ''' currency and the invoice currency on dDate, within the given billing office and
        ''' workgroups. It returns 0 when the query yields no row.
        ''' </summary>
        Public Function FindExchangeRate(ByVal BillingOfficeId As String, ByVal ResourceId As System.Guid, ByVal dDate As Date,
        ByVal sProductCurrency As String, ByVal sCurr As String, ByVal GlobalWorkgroupId As Guid, ByVal WorkgroupId As Guid) As Decimal
            Dim sSql As String = String.Empty
            Dim oDBAccess As DBAccess = Nothing
            Dim oArrParams As New ArrayList
            Dim oRd As IDataReader = Nothing
            Dim iMultipler As String = String.Empty

            Try
                oDBAccess = GetDataAccess()
                ' Parameters bind by position, so they are added as billing office, global
                ' workgroup, workgroup, expense currency, invoice currency and date, to match the
                ' function's argument order.
                sSql = "SELECT dbo.F_FindInvoiceExchangeRate(?,?,?,?,?,?)"
                If BillingOfficeId.Length > 0 Then
                    oArrParams.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, New Guid(BillingOfficeId)))
                Else
                    oArrParams.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, DBNull.Value))
                End If
                oArrParams.Add(New CPDBParameter("@GWkgpId", DbType.Guid, GlobalWorkgroupId))
                oArrParams.Add(New CPDBParameter("@WkgpId", DbType.Guid, WorkgroupId))
                oArrParams.Add(New CPDBParameter("@ExpenseCurrency", DbType.String, sProductCurrency))
                oArrParams.Add(New CPDBParameter("@InvoiceCurrency", DbType.String, sCurr))
                oArrParams.Add(New CPDBParameter("@ExpenseDate", DbType.DateTime, dDate))

                ' CloseConnection ties the connection's life to the reader, so closing the reader
                ' in Finally also closes the connection.
                oRd = oDBAccess.ExecuteReader(sSql, oArrParams, CommandType.Text, CommandBehavior.CloseConnection, 0)
                If oRd.Read() Then
                    ' FormatNumber rounds to 8 decimals and makes a culture-formatted string,
                    ' which CDec parses back. For example, 1.234567891 becomes "1.23456789" and
                    ' then 1.23456789D.
                    FindExchangeRate = CDec(FormatNumber(oRd.Item(0), 8))
                Else
                    Return 0
                End If
            Catch ex As Exception
                Throw New Exception("FindExchangeRate -- " & ex.Message.ToString(), ex)
            Finally
                If Not oRd Is Nothing Then
                    oRd.Close()
                    oRd.Dispose()
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
                oArrParams = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Looks up the product's list price in one currency from ProductCurrency. It returns 0
        ''' when there is no row for that product and currency, and a NULL price is also turned into
        ''' 0 by ISNULL.
        ''' </summary>
        Public Function GetProductDefaultPrice(ByVal ProductId As Guid, ByVal sCurr As String) As Decimal
            Dim sSql As String = String.Empty
            Dim oDBAccess As DBAccess = Nothing
            Dim oArrParams As New ArrayList
            Dim oRd As IDataReader = Nothing

            Try
                oDBAccess = GetDataAccess()
                ' Only the stored Code is upper-cased, so an upper-case sCurr matches whatever
                ' case the table stores.
                sSql = "SELECT ISNULL(Price,0) AS Price FROM ProductCurrency  WITH (NOLOCK) WHERE ProductID = ? AND UPPER(Code) = ? "
                oArrParams.Add(New CPDBParameter("@ProductId", DbType.Guid, ProductId))
                oArrParams.Add(New CPDBParameter("@Curr", DbType.String, sCurr))

                oRd = oDBAccess.ExecuteReader(sSql, oArrParams, CommandType.Text, CommandBehavior.CloseConnection, 0)
                If oRd.Read() Then
                    ' Reads the column by the "Price" alias that the SELECT gives it.
                    GetProductDefaultPrice = CDec(oRd.Item(m_Price))
                Else
                    Return 0
                End If
            Catch ex As Exception
                Throw ex
            Finally
                If Not oRd Is Nothing Then
                    oRd.Close()
                    oRd.Dispose()
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
                oArrParams = Nothing
            End Try
        End Function

#End Region

#Region "Internal Properties"

        ''' <summary>
        ''' Every property setter ends here. The DbType the setter passes in is kept beside the
        ''' value in the structure.
        ''' </summary>
        Private Sub SetOpportunityProductProperty(ByVal ColumnName As String, ByVal DataType As DbType, ByVal Value As Object)
            Dim oStruct As New CPStructure

            ' A later set of the same column replaces the value stored before it.
            If oHashOpportunityProduct.ContainsKey(ColumnName) Then
                ' Hashtable.Add throws on a key that already exists, so the old entry has to be
                ' removed before the new one is added.
                oHashOpportunityProduct.Remove(ColumnName)
            End If

            oStruct.CPColumnName = ColumnName
            oStruct.CPDataType = DataType
            oStruct.CPValue = Value
            oHashOpportunityProduct.Add(ColumnName, oStruct)
        End Sub

        ''' <summary>
        ''' Returns Nothing for a column that was never set. The property getters turn that into
        ''' Guid.Empty, False, 0 or the default Date as their type requires.
        ''' </summary>
        Private Function GetOpportunityProductProperty(ByVal ColumnName As String) As Object
            If oHashOpportunityProduct.ContainsKey(ColumnName) Then
                Return CType(oHashOpportunityProduct(CType(ColumnName, Object)), CPStructure).CPValue
            Else
                Return Nothing
            End If
        End Function

#End Region
    End Class

End Namespace
