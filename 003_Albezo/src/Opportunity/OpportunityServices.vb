' Holds the column values of one opportunity service in memory, writes them to the per-user
' working table OpportunityWrkServices, and runs the lookup queries that the service editor and
' grid use. Callers set the OS* properties, and each one records a column name, DbType and value
' in oHashBudgetServices. InsertTmpOpportunityServices or UpdateTmpOpportunityServices then walks
' that table to build a positional INSERT or UPDATE. OppBillingType, CostCenterId,
' OpportunityBOId, OppCurrency and the three change flags must be set before any call that can
' reach SaveServiceFiscalPeriods or SaveTmpMultipleServices, because those calls read them. Every
' database method gets a fresh DBAccess from GetDataAccess and releases it in its Finally block.
Option Strict Off
Option Explicit On

Imports System.Text

Namespace Opportunity

    Public Class OpportunityServices

#Region " Structure Declarations "

        ''' <summary>
        ''' One pending column value: the column name, which is both the hashtable key and the SQL
        ''' column, the DbType used for its parameter, and the boxed value to bind.
        ''' </summary>
        Structure CPStructure
            Dim CPColumnName As String
            Dim CPDataType As DbType
            Dim CPValue As Object
        End Structure

        Structure CPResource
            Dim ResourceId As Guid
            Dim WorkgroupId As Guid
            Dim GlobalWorkgroupId As Guid
        End Structure

#End Region

#Region " Constants "

        ''' <summary>
        ''' Column names of OpportunityWrkServices. Each one is the key in oHashBudgetServices and
        ''' is also pasted as-is into the generated INSERT and UPDATE text, so each value must match
        ''' the table column exactly.
        ''' </summary>
        Private Const OS_OpportunityId As String = "OpportunityId"
        Private Const OS_FixedFee As String = "FixedFee"
        Private Const OS_BillingRoleId As String = "BillingRoleId"
        Private Const OS_StandardBillingRate As String = "StandardBillingRate"
        Private Const OS_NegotiatedBillingRate As String = "NegotiatedBillingRate"
        Private Const OS_StandardCostRate As String = "StandardCostRate"
        Private Const OS_NegotiatedCostRate As String = "NegotiatedCostRate"
        Private Const OS_StartDate As String = "StartDate"
        Private Const OS_EndDate As String = "EndDate"
        Private Const OS_EstimatedTime As String = "EstimatedTime"
        Private Const OS_FunctionId As String = "FunctionId"
        Private Const OS_ResourceId As String = "ResourceId"
        Private Const OS_Cost As String = "Cost"
        Private Const OS_ServiceTotal As String = "ServiceTotal"
        Private Const OS_Capital As String = "Capital"
        Private Const OS_ResourceCostRate As String = "ResourceCostRate"
        Private Const OS_RoleCostRate As String = "RoleCostRate"
        Private Const OS_BillingOfficeId As String = "BillingOfficeId"
        Private Const OS_BOBillRate As String = "BOBillRate"
        Private Const OS_BORoleCostRate As String = "BORoleCostRate"
        Private Const OS_BOResCostRate As String = "BOResCostRate"
        Private Const OS_BOBillCurr As String = "BOBillCurr"
        Private Const OS_Discount As String = "Discount"
        Private Const OS_ManualRecord As String = "ManualRecord"
        Private Const OS_FixedFeeId As String = "FixedFeeId"
        Private Const OS_Comments As String = "Comments"

        ''' <summary>
        ''' Sent as the cost-center GUID whenever CostCenterId, or the cost-center argument of
        ''' GetServiceRates, is empty.
        ''' </summary>
        Private Const m_NULLID As String = "00000000-0000-0000-0000-000000000000"

#End Region

#Region " Generate ServiceId"

        ''' <summary>
        ''' Returns a new random Guid from Guid.NewGuid. It is Shared, so a caller can create a
        ''' service id before it has an instance.
        ''' </summary>
        Public Shared Function GetGUID() As Guid
            Return Guid.NewGuid()
        End Function

#End Region

#Region " Public Service Properties "

        ''' <summary>
        ''' The Guid-typed properties read back Nothing when the column was never set, and the Guid
        ''' return type turns that into Guid.Empty. The setter only records the value; nothing
        ''' reaches the database until an insert or update runs.
        ''' </summary>
        Public Property OSOpportunityId() As Guid
            Get
                Dim s As Object

                s = GetServiceProperty(OS_OpportunityId)
                If s Is Nothing Then
                    Return Nothing
                Else
                    Return CType(s, System.Guid)
                End If
            End Get
            Set(ByVal Value As Guid)
                SetServiceProperty(OS_OpportunityId, DbType.Guid, Value)
            End Set
        End Property

        ''' <summary>
        ''' An unset Boolean column reads as False, because CBool(Nothing) yields False.
        ''' </summary>
        Public Property OSFixedFee() As Boolean
            Get
                Return CBool(GetServiceProperty(OS_FixedFee))
            End Get
            Set(ByVal Value As Boolean)
                SetServiceProperty(OS_FixedFee, DbType.Boolean, Value)
            End Set
        End Property

        Public Property OSBillingRoleId() As Guid
            Get
                Dim s As Object

                s = GetServiceProperty(OS_BillingRoleId)
                If s Is Nothing Then
                    Return Nothing
                Else
                    Return CType(s, System.Guid)
                End If
            End Get
            Set(ByVal Value As Guid)
                SetServiceProperty(OS_BillingRoleId, DbType.Guid, Value)
            End Set
        End Property

        ''' <summary>
        ''' An unset Decimal column reads as 0, because CDec(Nothing) is 0. The same holds for every
        ''' Decimal property below.
        ''' </summary>
        Public Property OSStandardBillingRate() As Decimal
            Get
                Return CDec(GetServiceProperty(OS_StandardBillingRate))
            End Get
            Set(ByVal Value As Decimal)
                SetServiceProperty(OS_StandardBillingRate, DbType.Decimal, Value)
            End Set
        End Property

        Public Property OSNegotiatedBillingRate() As Decimal
            Get
                Return CDec(GetServiceProperty(OS_NegotiatedBillingRate))
            End Get
            Set(ByVal Value As Decimal)
                SetServiceProperty(OS_NegotiatedBillingRate, DbType.Decimal, Value)
            End Set
        End Property

        Public Property OSStandardCostRate() As Decimal
            Get
                Return CDec(GetServiceProperty(OS_StandardCostRate))
            End Get
            Set(ByVal Value As Decimal)
                SetServiceProperty(OS_StandardCostRate, DbType.Decimal, Value)
            End Set
        End Property

        Public Property OSNegotiatedCostRate() As Decimal
            Get
                Return CDec(GetServiceProperty(OS_NegotiatedCostRate))
            End Get
            Set(ByVal Value As Decimal)
                SetServiceProperty(OS_NegotiatedCostRate, DbType.Decimal, Value)
            End Set
        End Property

        ''' <summary>
        ''' An unset date reads as the default Date value through CDate(Nothing), not as an error.
        ''' </summary>
        Public Property OSStartDate() As Date
            Get
                Return CDate(GetServiceProperty(OS_StartDate))
            End Get
            Set(ByVal Value As Date)
                SetServiceProperty(OS_StartDate, DbType.DateTime, Value)
            End Set
        End Property

        Public Property OSEndDate() As Date
            Get
                Return CDate(GetServiceProperty(OS_EndDate))
            End Get
            Set(ByVal Value As Date)
                SetServiceProperty(OS_EndDate, DbType.DateTime, Value)
            End Set
        End Property

        ''' <summary>
        ''' EstimatedTime is stored with DbType.Double, unlike the Decimal rate and amount columns;
        ''' unset, it reads as 0.
        ''' </summary>
        Public Property OSEstimatedTime() As Double
            Get
                Return CDbl(GetServiceProperty(OS_EstimatedTime))
            End Get
            Set(ByVal Value As Double)
                SetServiceProperty(OS_EstimatedTime, DbType.Double, Value)
            End Set
        End Property

        Public Property OSFunctionId() As Guid
            Get
                Dim s As Object

                s = GetServiceProperty(OS_FunctionId)
                If s Is Nothing Then
                    Return Nothing
                Else
                    Return CType(s, System.Guid)
                End If
            End Get
            Set(ByVal Value As Guid)
                SetServiceProperty(OS_FunctionId, DbType.Guid, Value)
            End Set
        End Property

        Public Property OSResourceId() As Guid
            Get
                Dim s As Object

                s = GetServiceProperty(OS_ResourceId)
                If s Is Nothing Then
                    Return Nothing
                Else
                    Return CType(s, System.Guid)
                End If
            End Get
            Set(ByVal Value As Guid)
                SetServiceProperty(OS_ResourceId, DbType.Guid, Value)
            End Set
        End Property

        Public Property OSCost() As Decimal
            Get
                Return CDec(GetServiceProperty(OS_Cost))
            End Get
            Set(ByVal Value As Decimal)
                SetServiceProperty(OS_Cost, DbType.Decimal, Value)
            End Set
        End Property

        Public Property OSServiceTotal() As Decimal
            Get
                Return CDec(GetServiceProperty(OS_ServiceTotal))
            End Get
            Set(ByVal Value As Decimal)
                SetServiceProperty(OS_ServiceTotal, DbType.Decimal, Value)
            End Set
        End Property

        Public Property OSCapital() As Boolean
            Get
                Return CBool(GetServiceProperty(OS_Capital))
            End Get
            Set(ByVal Value As Boolean)
                SetServiceProperty(OS_Capital, DbType.Boolean, Value)
            End Set
        End Property

        Public Property OSResourceCostRate() As Decimal
            Get
                Return CDec(GetServiceProperty(OS_ResourceCostRate))
            End Get
            Set(ByVal Value As Decimal)
                SetServiceProperty(OS_ResourceCostRate, DbType.Decimal, Value)
            End Set
        End Property

        Public Property OSRoleCostRate() As Decimal
            Get
                Return CDec(GetServiceProperty(OS_RoleCostRate))
            End Get
            Set(ByVal Value As Decimal)
                SetServiceProperty(OS_RoleCostRate, DbType.Decimal, Value)
            End Set
        End Property

        Public Property OSBillingOfficeId() As Guid
            Get
                Dim s As Object

                s = GetServiceProperty(OS_BillingOfficeId)
                If s Is Nothing Then
                    Return Nothing
                Else
                    Return CType(s, System.Guid)
                End If
            End Get
            Set(ByVal Value As Guid)
                SetServiceProperty(OS_BillingOfficeId, DbType.Guid, Value)
            End Set
        End Property

        Public Property OSBOBillRate() As Decimal
            Get
                Return CDec(GetServiceProperty(OS_BOBillRate))
            End Get
            Set(ByVal Value As Decimal)
                SetServiceProperty(OS_BOBillRate, DbType.Decimal, Value)
            End Set
        End Property

        Public Property OSBORoleCostRate() As Decimal
            Get
                Return CDec(GetServiceProperty(OS_BORoleCostRate))
            End Get
            Set(ByVal Value As Decimal)
                SetServiceProperty(OS_BORoleCostRate, DbType.Decimal, Value)
            End Set
        End Property

        Public Property OSBOResCostRate() As Decimal
            Get
                Return CDec(GetServiceProperty(OS_BOResCostRate))
            End Get
            Set(ByVal Value As Decimal)
                SetServiceProperty(OS_BOResCostRate, DbType.Decimal, Value)
            End Set
        End Property

        ''' <summary>
        ''' CStr of an unset entry gives Nothing rather than an empty string, so callers that test
        ''' Length must handle Nothing.
        ''' </summary>
        Public Property OSBOBillCurr() As String
            Get
                Return CStr(GetServiceProperty(OS_BOBillCurr))
            End Get
            Set(ByVal Value As String)
                SetServiceProperty(OS_BOBillCurr, DbType.String, Value)
            End Set
        End Property

        Public Property OSDiscount() As Decimal
            Get
                Return CDec(GetServiceProperty(OS_Discount))
            End Get
            Set(ByVal Value As Decimal)
                SetServiceProperty(OS_Discount, DbType.Decimal, Value)
            End Set
        End Property
        ''' <summary>
        ''' Written as given on insert or update; CopyTmpOpportunityServices resets this column to 0
        ''' on the copy regardless of the source row.
        ''' </summary>
        Public Property OSManualRecord() As Boolean
            Get
                Return CBool(GetServiceProperty(OS_ManualRecord))
            End Get
            Set(ByVal Value As Boolean)
                SetServiceProperty(OS_ManualRecord, DbType.Boolean, Value)
            End Set
        End Property

        Public Property OSFixedFeeId() As Guid
            Get
                Dim s As Object

                s = GetServiceProperty(OS_FixedFeeId)
                If s Is Nothing Then
                    Return Nothing
                Else
                    Return CType(s, System.Guid)
                End If
            End Get
            Set(ByVal Value As Guid)
                SetServiceProperty(OS_FixedFeeId, DbType.Guid, Value)
            End Set
        End Property

        Public Property OSComments() As String
            Get
                Return CStr(GetServiceProperty(OS_Comments))
            End Get
            Set(ByVal Value As String)
                SetServiceProperty(OS_Comments, DbType.String, Value)
            End Set
        End Property

#End Region

#Region " Public Properties "

        Private bHoursChanged As Boolean = False
        Public Property HoursChanged() As Boolean
            Get
                Return bHoursChanged
            End Get
            Set(ByVal value As Boolean)
                bHoursChanged = value
            End Set
        End Property

        Private bBillingRateChanged As Boolean = False
        Public Property BillingRateChanged() As Boolean
            Get
                Return bBillingRateChanged
            End Get
            Set(ByVal value As Boolean)
                bBillingRateChanged = value
            End Set
        End Property

        Private bCostRateChanged As Boolean = False
        Public Property CostRateChanged() As Boolean
            Get
                Return bCostRateChanged
            End Get
            Set(ByVal value As Boolean)
                bCostRateChanged = value
            End Set
        End Property

        Private sOppBillingType As String = String.Empty
        Public Property OppBillingType() As String
            Get
                Return sOppBillingType
            End Get
            Set(ByVal value As String)
                sOppBillingType = value
            End Set
        End Property

        ''' <summary>
        ''' Cost-center GUID held as text. An empty string makes the fiscal-period and
        ''' multiple-service saves send m_NULLID; any other value must parse as a GUID, or the Guid
        ''' constructor throws.
        ''' </summary>
        Private sCostCenterId As String = String.Empty
        Public Property CostCenterId() As String
            Get
                Return sCostCenterId
            End Get
            Set(ByVal value As String)
                sCostCenterId = value
            End Set
        End Property

        ''' <summary>
        ''' Must hold a GUID string before SaveServiceFiscalPeriods or SaveTmpMultipleServices runs.
        ''' Both call New Guid(OpportunityBOId), and the empty default throws a FormatException
        ''' there, which reaches the caller as a wrapped exception.
        ''' </summary>
        Private sOpportunityBOId As String = String.Empty
        Public Property OpportunityBOId() As String
            Get
                Return sOpportunityBOId
            End Get
            Set(ByVal value As String)
                sOpportunityBOId = value
            End Set
        End Property

        Private sOppCurrency As String = String.Empty
        Public Property OppCurrency() As String
            Get
                Return sOppCurrency
            End Get
            Set(ByVal value As String)
                sOppCurrency = value
            End Set
        End Property

#End Region

#Region " Private Variables "

        ''' <summary>
        ''' Pending column values keyed by column name. Hashtable enumeration order is unspecified,
        ''' so generated SQL lists the columns in no fixed order. The insert and update keep
        ''' placeholders and parameters aligned by appending both in the same pass of one loop.
        ''' </summary>
        Private oHashBudgetServices As New Hashtable()

        ''' <summary>
        ''' Filled only by the three-argument constructor. After the parameterless constructor they
        ''' stay empty, and GetDataAccess falls back to the default DBAccess constructor.
        ''' </summary>
        Private msProvider As String = String.Empty
        Private msConnectionString As String = String.Empty

        Private miCommandTimeout As Int16

#End Region

#Region " Private DBAccess Function "

        ''' <summary>
        ''' Uses the stored connection string and provider only when the string is longer than one
        ''' character; otherwise it builds a default DBAccess. Each call returns a separate object,
        ''' so statements sent through different calls cannot share one transaction.
        ''' </summary>
        Private Function GetDataAccess() As Albezo.CommonServices.DataAccess.DBAccess

            If msConnectionString.Length > 1 Then
                Return New Albezo.CommonServices.DataAccess.DBAccess(msConnectionString, msProvider)
            Else
                Return New Albezo.CommonServices.DataAccess.DBAccess()
            End If

        End Function

#End Region

#Region " Private Functions "

        ''' <summary>
        ''' Returns the column's ordinal in the current row as Int16, or -1 when the column is
        ''' absent (GetOrdinal throws) or its value is DBNull. Because Item is read, the reader must
        ''' already be positioned on a row; otherwise the read throws and the result is also -1.
        ''' </summary>
        Private Function GetColumnPosition(ByRef oReader As IDataReader, ByVal sColumnName As String) As Int16

            Dim iPos As Int16
            Dim o As Object

            Try

                iPos = CType(oReader.GetOrdinal(sColumnName), Int16)

                o = oReader.Item(iPos)

                If IsDBNull(o) Then
                    iPos = -1
                End If


            Catch ex As Exception

                iPos = -1

            End Try

            Return iPos

        End Function

        ''' <summary>
        ''' Chooses the value to bind for a Guid column. An empty Guid stays Guid.Empty for
        ''' ResourceId and FunctionId (matched case-insensitively through UCase) and becomes
        ''' DBNull.Value, so NULL is stored, for every other Guid column. Any non-empty Guid passes
        ''' through unchanged. For example, OSBillingRoleId set to Guid.Empty is written as NULL,
        ''' while OSResourceId set to Guid.Empty is written as Guid.Empty. Callers pass the boxed
        ''' CPValue; Option Strict Off converts it to Guid at the call.
        ''' </summary>
        Private Function GetCPValue(ByVal sColumnName As String, ByVal Value As Guid) As Object
            Select Case UCase(sColumnName)
                Case "RESOURCEID", "FUNCTIONID"
                    If Value.Equals(String.Empty) Or Value.Equals(Guid.Empty) Then
                        Return Guid.Empty
                    Else
                        Return Value
                    End If
                Case Else
                    If Value.Equals(String.Empty) Or Value.Equals(Guid.Empty) Then
                        Return DBNull.Value
                    Else
                        Return Value
                    End If
            End Select

        End Function

        ''' <summary>
        ''' Records a column for the next insert or update. Only the first assignment per column is
        ''' kept, because an existing key is left untouched. Setting OSCost to 10 and then to 20
        ''' therefore writes 10.
        ''' </summary>
        Private Sub SetServiceProperty(ByVal ColumnName As String, ByVal DataType As DbType, ByVal Value As Object)

            Dim oCPTemp As New CPStructure

            If oHashBudgetServices.ContainsKey(ColumnName) = False Then
                oCPTemp.CPColumnName = ColumnName
                oCPTemp.CPDataType = DataType
                oCPTemp.CPValue = Value

                oHashBudgetServices.Add(ColumnName, oCPTemp)
            End If
        End Sub

        ''' <summary>
        ''' Returns the boxed value recorded for the column, or Nothing if it was never set. The
        ''' property getters turn that Nothing into their type's default.
        ''' </summary>
        Private Function GetServiceProperty(ByVal ColumnName As String) As Object

            If oHashBudgetServices.ContainsKey(ColumnName) Then
                Return CType(oHashBudgetServices.Item(ColumnName), CPStructure).CPValue
            Else
                Return Nothing
            End If
        End Function


#End Region

#Region " Constructors "

        ''' <summary>
        ''' Leaves the provider and connection string empty, so every DBAccess comes from its
        ''' default constructor.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' The CType to Int16 throws an OverflowException for a timeout above 32767.
        ''' </summary>
        Public Sub New(ByVal sProvider As String, ByVal sConnectionString As String, ByVal iCommandTimeout As Integer)
            msProvider = sProvider
            msConnectionString = sConnectionString
            miCommandTimeout = CType(iCommandTimeout, Int16)
        End Sub

#End Region

#Region " Table manipulation "

        ''' <summary>
        ''' Inserts a new working row at position iRow for this user. First every row of
        ''' OSOpportunityId at RowNum &gt;= iRow moves down by one, then the new row takes iRow:
        ''' with rows 1, 2 and 3 and iRow = 2, the old rows 2 and 3 become 3 and 4, and the new row
        ''' is 2. The shift, the insert and the optional fiscal-period save all go through one
        ''' DBTrans before CommitTran. sUserId must be a GUID string.
        ''' </summary>
        Public Sub InsertTmpOpportunityServices(ByVal OpportunityServiceId As Guid, ByVal iRow As Integer, ByVal sFPBillingOfficeId As String, ByVal sPeriodsSaving As String, ByVal bSavePast As Boolean, ByVal bRateToUse As Boolean, ByVal sUserId As String)

            Dim sSelect As String = String.Empty
            Dim oCPTemp As OpportunityServices.CPStructure
            Dim oSqlInsert As New StringBuilder
            Dim oSqlValue As New StringBuilder
            Dim DBTrans As Albezo.CommonServices.DataAccess.DBAccess = Me.GetDataAccess()
            Dim param As ArrayList = New ArrayList()

            Try
                ' The shift filters on OSOpportunityId, so that property must be set before
                ' calling; if it is unset, Guid.Empty is bound and no rows move.
                sSelect = "UPDATE OpportunityWrkServices SET RowNum = RowNum + 1 WHERE OpportunityId = ? AND UserResourceId = ? AND RowNum >= ?"

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, OSOpportunityId))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@UserResourceId", DbType.Guid, New Guid(sUserId)))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@RowNum", DbType.Int32, iRow))

                DBTrans.ExecuteWithTran(sSelect, param)

                param.Clear()

                ' The fixed columns come first, and their four placeholders match the four
                ' parameters added next. DailyAllocationChanged and DistributeEvenly are written
                ' as literal 0.
                oSqlInsert.Append("INSERT INTO OpportunityWrkServices (OpportunityServiceId, UserResourceId, UserAction, RowNum, DailyAllocationChanged, DistributeEvenly")
                oSqlValue.Append(" VALUES (?, ?, ?, ?, 0, 0")

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OpportunityServiceId", DbType.Guid, OpportunityServiceId))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@UserResourceId", DbType.Guid, New Guid(sUserId)))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@UserAction", DbType.String, "I"))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@RowNum", DbType.Int32, iRow))

                ' Each pending column appends its name, one placeholder and one parameter in the
                ' same pass, which keeps the positional ? markers in step with the parameter list.
                ' Guid columns go through GetCPValue, so empty ids become Guid.Empty or NULL. With
                ' no properties set, the row shift has still run and is committed, but no row is
                ' inserted.
                If oHashBudgetServices.Count > 0 Then
                    Dim oEnumerator As IDictionaryEnumerator = oHashBudgetServices.GetEnumerator
                    While (oEnumerator.MoveNext)
                        oCPTemp = CType(oEnumerator.Current.value, CPStructure)
                        oSqlInsert.Append(", " + oCPTemp.CPColumnName)
                        oSqlValue.Append(", ?")
                        If oCPTemp.CPDataType <> DbType.Guid Then
                            param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@" + oCPTemp.CPColumnName, oCPTemp.CPDataType, oCPTemp.CPValue))
                        Else
                            param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@" + oCPTemp.CPColumnName, oCPTemp.CPDataType, GetCPValue(oCPTemp.CPColumnName, oCPTemp.CPValue)))

                        End If

                    End While

                    oSqlInsert.Append(" )")
                    oSqlValue.Append(")")


                    DBTrans.ExecuteWithTran(oSqlInsert.ToString + oSqlValue.ToString, param)
                    param.Clear()
                End If

                ' VB's And evaluates both sides, so sFPBillingOfficeId must not be Nothing even
                ' when sPeriodsSaving is not "1". Fiscal periods are regenerated only for exactly
                ' "1" and a non-empty office id, inside the same transaction and before the
                ' commit.
                If sPeriodsSaving = "1" And sFPBillingOfficeId.Length > 0 Then
                    SaveServiceFiscalPeriods(DBTrans, OSOpportunityId, New Guid(sFPBillingOfficeId), New Guid(sUserId), OpportunityServiceId, bSavePast, bRateToUse)
                End If

                DBTrans.CommitTran()

            Catch ex As Exception
                ' This rollback also runs when the failure came from SaveServiceFiscalPeriods,
                ' which has already called RollbackTran on the same object. The rethrown exception
                ' prefixes the method name and keeps the original as its inner exception.
                DBTrans.RollbackTran()
                Throw New Exception("InsertTmpOpportunityServices() -- " + ex.Message, ex)
            Finally
                param = Nothing
                If Not (DBTrans Is Nothing) Then
                    DBTrans.ReleaseObjects()
                    DBTrans = Nothing
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Writes every pending column to this user's working row for OpportunityServiceId, then
        ''' optionally regenerates its fiscal periods. CommitTran runs only after both steps
        ''' succeed; any exception rolls back and is rethrown with the method name prefixed.
        ''' </summary>
        Public Sub UpdateTmpOpportunityServices(ByVal OpportunityServiceId As Guid, ByVal sFPBillingOfficeId As String, ByVal sPeriodsSaving As String, ByVal bSavePast As Boolean, ByVal bRateToUse As Boolean, ByVal sUserId As String)

            Dim sSelect As String = String.Empty
            Dim iCounter As Int16
            Dim oCPTemp As OpportunityServices.CPStructure

            Dim oSqlUpdate As New StringBuilder
            Dim DBTrans As Albezo.CommonServices.DataAccess.DBAccess = Me.GetDataAccess()
            Dim param As ArrayList = New ArrayList()

            Try
                oSqlUpdate.Append("Update OpportunityWrkServices ")

                If oHashBudgetServices.Count > 0 Then
                    Dim oEnumerator As IDictionaryEnumerator = oHashBudgetServices.GetEnumerator
                    While (oEnumerator.MoveNext)
                        oCPTemp = CType(oEnumerator.Current.value, CPStructure)
                        ' The first column opens the SET clause and each later one is prefixed
                        ' with a comma; iCounter starts at the Int16 default of 0. With FixedFee
                        ' and Cost pending, the text becomes " SET FixedFee=? ,Cost=? " or the
                        ' reverse, depending on hashtable order.
                        If iCounter = 0 Then
                            sSelect = " SET " + oCPTemp.CPColumnName + "=? "
                        Else
                            sSelect = "," + oCPTemp.CPColumnName + "=? "
                        End If

                        If oCPTemp.CPDataType <> DbType.Guid Then
                            param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@" + oCPTemp.CPColumnName, oCPTemp.CPDataType, oCPTemp.CPValue))
                        Else
                            param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@" + oCPTemp.CPColumnName, oCPTemp.CPDataType, GetCPValue(oCPTemp.CPColumnName, oCPTemp.CPValue)))
                        End If

                        oSqlUpdate.Append(sSelect)
                        iCounter += 1
                    End While

                    ' UserAction becomes 'U' only when it was blank, so a row still marked 'I'
                    ' from an insert or copy keeps 'I'. DistributeEvenly is always cleared, and
                    ' DailyAllocationChanged is cleared only when HoursChanged is True.
                    oSqlUpdate.Append(", UserAction = CASE WHEN UserAction = '' THEN 'U' ELSE UserAction END, DistributeEvenly = 0 ")
                    If HoursChanged Then
                        oSqlUpdate.Append(", DailyAllocationChanged = 0 ")
                    End If
                    oSqlUpdate.Append("WHERE OpportunityServiceId = ? AND UserResourceId = ? ")
                End If

                ' These two parameters come after all the column parameters because their
                ' placeholders sit in the trailing WHERE clause.
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OpportunityServiceId", DbType.Guid, OpportunityServiceId))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@UserResourceId", DbType.Guid, New Guid(sUserId)))

                DBTrans.ExecuteWithTran(oSqlUpdate.ToString, param)

                ' Same condition and same rule on a non-Nothing sFPBillingOfficeId as in
                ' InsertTmpOpportunityServices; sUserId is parsed again for the fiscal-period
                ' call.
                If sPeriodsSaving = "1" And sFPBillingOfficeId.Length > 0 Then
                    SaveServiceFiscalPeriods(DBTrans, OSOpportunityId, New Guid(sFPBillingOfficeId), New Guid(sUserId), OpportunityServiceId, bSavePast, bRateToUse)
                End If

                DBTrans.CommitTran()

            Catch ex As Exception
                DBTrans.RollbackTran()
                Throw New Exception("UpdateTmpOpportunityServices() -- " + ex.Message, ex)
            Finally
                If Not (DBTrans Is Nothing) Then
                    DBTrans.ReleaseObjects()
                    DBTrans = Nothing
                End If
                param = Nothing
            End Try

        End Sub

        ''' <summary>
        ''' Calls Opp_DeleteTmpServicesTables with OSOpportunityId, the service id and the acting
        ''' user. It goes through ExecuteNonQuery with no CommitTran or RollbackTran, unlike the
        ''' insert and update. Errors are rethrown with the method name prefixed.
        ''' </summary>
        Public Sub DeleteTmpOpportunityServices(OpportunityServiceId As Guid, UpdatedBy As Guid)
            Dim DBTrans As Albezo.CommonServices.DataAccess.DBAccess = Me.GetDataAccess()
            Dim param As ArrayList = New ArrayList()


            Try
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, OSOpportunityId))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OpportunityServiceId", DbType.Guid, OpportunityServiceId))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@UserId", DbType.Guid, UpdatedBy))

                DBTrans.ExecuteNonQuery("Opp_DeleteTmpServicesTables", param, CommandType.StoredProcedure)

            Catch ex As Exception
                Throw New Exception("DeleteTmpOpportunityServices() -- " + ex.Message, ex)
            Finally
                If Not (DBTrans Is Nothing) Then
                    DBTrans.ReleaseObjects()
                    DBTrans = Nothing
                End If
                param = Nothing
            End Try

        End Sub

        ''' <summary>
        ''' Duplicates working row ServicesId as NewServiceId at position iRowNum for user
        ''' UpdatedBy. Rows of the same opportunity at or after iRowNum move down first. The
        ''' opportunity is found through the source row, so the shift itself does not read
        ''' OSOpportunityId.
        ''' </summary>
        Public Sub CopyTmpOpportunityServices(ServicesId As Guid, UpdatedBy As Guid, NewServiceId As Guid, iRowNum As Integer, sFPBillingOfficeId As String, bRateToUse As Boolean, iCopyAssociation As Integer)
            Dim DBTrans As Albezo.CommonServices.DataAccess.DBAccess = Me.GetDataAccess()
            Dim param As ArrayList = New ArrayList()
            Dim sSQL As String = String.Empty

            Try
                ' The EXISTS clause limits the shift to rows whose OpportunityId equals that of
                ' the source row. The source row itself also moves if its RowNum is at or after
                ' iRowNum, and it is still found by id in the copy below.
                sSQL = "UPDATE OpportunityWrkServices " _
                    & "SET RowNum = RowNum + 1 " _
                    & " FROM  OpportunityWrkServices os " _
                    & " WHERE UserResourceId = ? AND RowNum >= ? " _
                    & " AND EXISTS(SELECT TOP 1 1 FROM OpportunityWrkServices os1 " _
                    & "WHERE os1.OpportunityServiceId = ? AND os.OpportunityId = os1.OpportunityId)"


                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@UserResourceId", DbType.Guid, UpdatedBy))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@RowNum", DbType.Int32, iRowNum))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OpportunityServiceId", DbType.Guid, ServicesId))

                DBTrans.ExecuteWithTran(sSQL, param)
                param.Clear()

                ' The copy keeps every business column but sets ManualRecord, DistributeEvenly and
                ' DailyAllocationChanged to 0, UserAction to 'I' and RowNum to iRowNum. The four
                ' parameters below follow placeholder order: new id, row number, source id, user.
                sSQL = "INSERT INTO OpportunityWrkServices (OpportunityServiceId, OpportunityId, FixedFee, BillingRoleId, StandardBillingRate, NegotiatedBillingRate, StandardCostRate, NegotiatedCostRate, StartDate, EndDate, EstimatedTime, FunctionId, ResourceId, Cost, ServiceTotal, Capital, ResourceCostRate, RoleCostRate, BillingOfficeId, BOBillRate, BORoleCostRate, BOResCostRate, BOBillCurr, Discount, ManualRecord, DistributeEvenly, UserAction, UserResourceId, RowNum, FixedFeeId, Comments, DailyAllocationChanged) " _
                       & "SELECT ?, OpportunityId, FixedFee, BillingRoleId, StandardBillingRate, NegotiatedBillingRate, " _
                       & "StandardCostRate, NegotiatedCostRate, StartDate, EndDate, " _
                       & "EstimatedTime, FunctionId, ResourceId, Cost, ServiceTotal, Capital, " _
                       & "ResourceCostRate, RoleCostRate, BillingOfficeId, BOBillRate, BORoleCostRate, " _
                       & "BOResCostRate, BOBillCurr, Discount, 0, 0, 'I', UserResourceId, ?, FixedFeeId, Comments, 0 " _
                       & "FROM OpportunityWrkServices WITH (NOLOCK) " _
                       & "WHERE OpportunityServiceId = ? AND UserResourceId = ?"

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@NewBudgetServiceId", DbType.Guid, NewServiceId))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@RowNum", DbType.Int32, iRowNum))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@BudgetServicesId", DbType.Guid, ServicesId))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@UserResourceId", DbType.Guid, UpdatedBy))

                DBTrans.ExecuteWithTran(sSQL, param)

                ' Fiscal periods for the copy are always saved with bAddPastFP True and use
                ' OSOpportunityId, so that property must be set when an office id is given.
                ' sFPBillingOfficeId must not be Nothing because its Length is read.
                If sFPBillingOfficeId.Length > 0 Then
                    SaveServiceFiscalPeriods(DBTrans, OSOpportunityId, New Guid(sFPBillingOfficeId), UpdatedBy, NewServiceId, True, bRateToUse)
                End If

                ' Only the value 1 copies the item associations, through
                ' IP_CopyOppItemsAssociation with item type "S". Any other value skips this step.
                If iCopyAssociation = 1 Then
                    param.Clear()

                    param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Item", DbType.String, "S"))
                    param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OldId", DbType.Guid, ServicesId))
                    param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@NewId", DbType.Guid, NewServiceId))

                    DBTrans.ExecuteWithTran("IP_CopyOppItemsAssociation", param, CommandType.StoredProcedure)
                End If

                DBTrans.CommitTran()
            Catch ex As Exception
                DBTrans.RollbackTran()
                ' The new exception keeps the original message but takes the original's inner
                ' exception, not the original exception itself.
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If Not (DBTrans Is Nothing) Then
                    DBTrans.ReleaseObjects()
                    DBTrans = Nothing
                End If
                param = Nothing
            End Try
        End Sub

#End Region

#Region " Auxiliar Methods "

        ''' <summary>
        ''' Runs Opp_SaveTmpSrvFiscalPeriods through the caller's DBTrans, passing the three change
        ''' flags and the billing settings held on this instance. OpportunityBOId must parse as a
        ''' GUID, and an empty CostCenterId is sent as m_NULLID. On failure it calls RollbackTran on
        ''' the passed object itself and rethrows with its own name prefixed.
        ''' </summary>
        Private Sub SaveServiceFiscalPeriods(ByVal oDBTrans As Albezo.CommonServices.DataAccess.DBAccess, ByVal OpportunityId As Guid, ByVal FPBillingOfficeId As Guid, ByVal ResourceId As Guid, ByVal OpportunityServiceId As Guid, ByVal bAddPastFP As Boolean, ByVal bRateToUse As Boolean)

            Dim oParam As New ArrayList()

            Try
                oParam.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, OpportunityId))

                If Len(OpportunityServiceId.ToString) = 0 Then
                    oParam.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OpportunityServiceId", DbType.Guid, DBNull.Value))
                Else
                    oParam.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OpportunityServiceId", DbType.Guid, OpportunityServiceId))
                End If

                oParam.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@FPBillingOfficeId", DbType.Guid, FPBillingOfficeId))
                oParam.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, ResourceId))
                oParam.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@bAddPastFP", DbType.Boolean, bAddPastFP))
                oParam.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@RateToUse", DbType.Boolean, bRateToUse))
                oParam.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@HoursChanged", DbType.Boolean, HoursChanged))
                oParam.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@BillingRateChanged", DbType.Boolean, BillingRateChanged))
                oParam.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@CostRateChanged", DbType.Boolean, CostRateChanged))
                oParam.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sBillingType", DbType.String, OppBillingType))
                If CostCenterId.Length = 0 Then
                    oParam.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OppCostCenterId", DbType.Guid, New Guid(m_NULLID)))
                Else
                    oParam.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OppCostCenterId", DbType.Guid, New Guid(CostCenterId)))
                End If
                oParam.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sOppBillingOfficeId", DbType.Guid, New Guid(OpportunityBOId)))
                oParam.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sOppCur", DbType.String, OppCurrency))

                oDBTrans.ExecuteWithTran("Opp_SaveTmpSrvFiscalPeriods", oParam, CommandType.StoredProcedure, 900)

            Catch ex As Exception
                oDBTrans.RollbackTran()
                Throw New Exception("SaveServiceFiscalPeriods() -- " + ex.Message, ex)
            Finally
                oParam = Nothing
            End Try

        End Sub

#End Region

#Region " Grid Related Methods "

        ''' <summary>
        ''' Insert values into OpportunityWrkServices for all Opportunity Services already saved but not in this temporary table.
        ''' </summary>
        Public Function SaveTmpMultipleServices(ByVal sOpportunityId As String, ByVal sServiceId As String, ByVal sUserId As String) As Integer

            ' The three string arguments must be GUID strings; they are parsed inside the Try, so
            ' a bad value surfaces as a wrapped exception. No transaction is used here.
            Dim DBTrans As Albezo.CommonServices.DataAccess.DBAccess = GetDataAccess()
            Dim param As New ArrayList()
            Dim iReturn As Integer = 0

            Try

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, New Guid(sOpportunityId)))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ParentServiceId", DbType.Guid, New Guid(sServiceId)))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@UserId", DbType.Guid, New Guid(sUserId)))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sBillingType", DbType.String, OppBillingType))
                If CostCenterId.Length = 0 Then
                    param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OppCostCenterId", DbType.Guid, New Guid(m_NULLID)))
                Else
                    param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OppCostCenterId", DbType.Guid, New Guid(CostCenterId)))
                End If
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sOppBillingOfficeId", DbType.Guid, New Guid(OpportunityBOId)))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sOppCur", DbType.String, OppCurrency))

                ' @LastRowPos is an Int64 output parameter. Its value is read from the returned
                ' collection and narrowed with CInt, which throws above the Int32 range.
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@LastRowPos", DbType.Int64, 0, ParameterDirection.Output))

                iReturn = CInt(DBTrans.ExecuteSPWithOutputValue("Opp_SaveTmpMultipleServices", param, CommandType.StoredProcedure)("@LastRowPos"))

            Catch ex As Exception
                Throw New Exception("SaveTmpMultipleServices() -- " + ex.Message, ex)
            Finally
                If Not (DBTrans Is Nothing) Then
                    DBTrans.ReleaseObjects()
                    DBTrans = Nothing
                End If
                param = Nothing
            End Try
            Return iReturn

        End Function

        ''' <summary>
        ''' Calls LockRecord with record type "OPS" for the service and the locking resource, and
        ''' returns whatever DataSet that procedure produces. Both strings must be GUIDs.
        ''' </summary>
        Public Function LockOpportunityService(ByVal sOpportunityServiceId As String, ByVal sResourceId As String) As DataSet

            Dim DBTrans As Albezo.CommonServices.DataAccess.DBAccess = GetDataAccess()
            Dim param As New ArrayList()

            Try

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@RecordType", DbType.String, "OPS"))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@RecordId", DbType.Guid, New Guid(sOpportunityServiceId)))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Description", DbType.String, "Opportunity Service"))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@CreatedBy", DbType.Guid, New Guid(sResourceId)))

                Return DBTrans.ExecuteDataSet("LockRecord", param, CommandType.StoredProcedure, MissingSchemaAction.Add)

            Catch ex As Exception
                Throw New Exception("LockOpportunityService() -- " + ex.Message, ex)
            Finally
                If Not (DBTrans Is Nothing) Then
                    DBTrans.ReleaseObjects()
                    DBTrans = Nothing
                End If
                param = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Removes this resource's "OPS" lock on the service only when the working row is unchanged
        ''' (UserAction blank) and the lock has a NULL LockedFrom. A row marked 'I' or 'U' keeps its
        ''' lock. The service id is bound twice because the statement uses it in two placeholders.
        ''' </summary>
        Public Function UnLockOpportunityService(ByVal sOpportunityServiceId As String, ByVal sResourceId As String) As Integer

            Dim DBTrans As Albezo.CommonServices.DataAccess.DBAccess = GetDataAccess()
            Dim param As New ArrayList()
            Dim sSQLStatement As String = String.Empty

            Try
                sSQLStatement = "IF EXISTS(SELECT TOP 1 1 FROM OpportunityWrkServices WITH (NOLOCK) WHERE OpportunityServiceId = ? AND UserAction = '') DELETE RecordLock WHERE RecordId = ? AND RecordType = 'OPS' AND CreatedBy = ? AND LockedFrom IS NULL"

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OpportunityServiceId", DbType.Guid, New Guid(sOpportunityServiceId)))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@RecordId", DbType.Guid, New Guid(sOpportunityServiceId)))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@CreatedBy", DbType.Guid, New Guid(sResourceId)))

                Return DBTrans.ExecuteNonQuery(sSQLStatement, param, CommandType.Text)

            Catch ex As Exception
                Throw New Exception("UnLockOpportunityService() -- " + ex.Message, ex)
            Finally
                If Not (DBTrans Is Nothing) Then
                    DBTrans.ReleaseObjects()
                    DBTrans = Nothing
                End If
                param = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Fills the working tables through Opp_InsertTmpServices. An empty sFPBillingOfficeId is
        ''' sent as NULL; a Nothing value throws because its Length is read.
        ''' </summary>
        Public Sub InsertTmpServicesForGrid(ByVal OpportunityId As Guid, ByVal ResourceId As Guid, ByVal sFPBillingOfficeId As String, ByVal bPeriodsChanged As Boolean, ByVal sBillingType As String)

            Dim DBTrans As Albezo.CommonServices.DataAccess.DBAccess = GetDataAccess()
            Dim param As New ArrayList()

            Try

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, OpportunityId))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, ResourceId))
                If sFPBillingOfficeId.Length > 0 Then
                    param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@FPBillingOfficeId", DbType.Guid, New Guid(sFPBillingOfficeId)))
                Else
                    param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@FPBillingOfficeId", DbType.Guid, DBNull.Value))
                End If
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@PeriodsChanged", DbType.Boolean, bPeriodsChanged))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@BillingType", DbType.String, sBillingType))

                DBTrans.ExecuteNonQuery("Opp_InsertTmpServices", param, CommandType.StoredProcedure)

            Catch ex As Exception
                Throw New Exception("InsertTmpServicesForGrid() -- " + ex.Message, ex)
            Finally
                param = Nothing
                If Not (DBTrans Is Nothing) Then
                    DBTrans.ReleaseObjects()
                    DBTrans = Nothing
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Returns the rows between iStartPos and iEndPos from Opp_LoadServiceWorkSheet; the two
        ''' flags are passed straight to the procedure. An empty billing office id is sent as NULL,
        ''' and the opportunity and resource strings must be GUIDs.
        ''' </summary>
        Public Function GetServicesInfoForGrid(ByVal sOpportunityId As String, ByVal sFPBillingOfficeId As String, ByVal sResourceId As String, ByVal iStartPos As Integer, ByVal iEndPos As Integer, ByVal bOpportunityTotal As Boolean, ByVal bGetFiscalPeriods As Boolean) As DataSet

            Dim DBTrans As Albezo.CommonServices.DataAccess.DBAccess = GetDataAccess()
            Dim param As New ArrayList()

            Try

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, New Guid(sOpportunityId)))
                If sFPBillingOfficeId.Length > 0 Then
                    param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@FPBillingOfficeId", DbType.Guid, New Guid(sFPBillingOfficeId)))
                Else
                    param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@FPBillingOfficeId", DbType.Guid, DBNull.Value))
                End If
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@StartPosition", DbType.Int32, iStartPos))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@EndPosition", DbType.Int32, iEndPos))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@bOpportunityTotal", DbType.Boolean, bOpportunityTotal))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@bGetFiscalPeriods", DbType.Boolean, bGetFiscalPeriods))

                Return DBTrans.ExecuteDataSet("Opp_LoadServiceWorkSheet", param, CommandType.StoredProcedure, MissingSchemaAction.Add)

            Catch ex As Exception
                Throw New Exception("GetServicesInfoForGrid() -- " + ex.Message, ex)
            Finally
                If Not (DBTrans Is Nothing) Then
                    DBTrans.ReleaseObjects()
                    DBTrans = Nothing
                End If
                param = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Passes the grid edits as one XML string to Opp_SaveTmpSrvWorkSheet and commits right
        ''' after. A failure rolls back and is rethrown with the method name prefixed.
        ''' </summary>
        Public Sub UpdateTmpServiceFromGrid(ByVal sOpportunityId As String, ByVal sFPBillingOfficeId As String, ByVal sResourceId As String, ByVal sXML As String)

            Dim DBTrans As Albezo.CommonServices.DataAccess.DBAccess = GetDataAccess()
            Dim param As New ArrayList()

            Try

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, New Guid(sOpportunityId)))
                If sFPBillingOfficeId.Length > 0 Then
                    param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@FPBillingOfficeId", DbType.Guid, New Guid(sFPBillingOfficeId)))
                Else
                    param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@FPBillingOfficeId", DbType.Guid, DBNull.Value))
                End If
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sXML", DbType.String, sXML))

                DBTrans.ExecuteWithTran("Opp_SaveTmpSrvWorkSheet", param, CommandType.StoredProcedure)

                DBTrans.CommitTran()

            Catch ex As Exception
                DBTrans.RollbackTran()
                Throw New Exception("UpdateTmpServiceFromGrid() -- " + ex.Message, ex)
            Finally
                param = Nothing
                If Not (DBTrans Is Nothing) Then
                    DBTrans.ReleaseObjects()
                    DBTrans = Nothing
                End If
            End Try

        End Sub

        Public Sub UpdateOpportuntyFiscalPeriodsSrvAmount(ByVal OpportunityId As Guid, ByVal OpportunityServiceId As Guid, ByVal bFixedFee As Boolean)

            Dim DBTrans As Albezo.CommonServices.DataAccess.DBAccess = GetDataAccess()
            Dim param As New ArrayList()
            Dim sSQL As String = String.Empty

            Try

                ' Periods are matched on FiscalPeriodId, restricted to the given opportunity in
                ' the working periods and to the given service in the service periods. The three
                ' parameters follow placeholder order: factor, opportunity, service.
                sSQL = "UPDATE OpportunityWrkFiscalPeriods " _
                     & "SET SrvAmount = O.SrvAmount + SFP.BillingAmount * ? " _
                     & "FROM OpportunityWrkFiscalPeriods O INNER JOIN OpportunityWrkSrvFiscalPeriods SFP WITH (NOLOCK) ON O.FiscalPeriodId = SFP.FiscalPeriodId AND O.OpportunityId = ? AND SFP.OpportunityServiceId = ?"


                If bFixedFee Then
                    param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Tmp", DbType.Int16, -1))
                Else
                    param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Tmp", DbType.Int16, 1))
                End If
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, OpportunityId))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OpportunityServiceId", DbType.Guid, OpportunityServiceId))

                DBTrans.ExecuteNonQuery(sSQL, param, CommandType.Text)

            Catch ex As Exception
                Throw New Exception("UpdateOpportuntyFiscalPeriodsSrvAmount() -- " + ex.Message, ex)
            Finally
                param = Nothing
                If Not (DBTrans Is Nothing) Then
                    DBTrans.ReleaseObjects()
                    DBTrans = Nothing
                End If
            End Try

        End Sub


#End Region

#Region " Budget Related Methods "

        ''' <summary>
        ''' Lists non-deleted functions sorted by name. On failure the message goes to strError and
        ''' the empty DataSet created at the top is returned, so callers must check strError rather
        ''' than wait for an exception.
        ''' </summary>
        Public Function GetFunctions(ByRef strError As String) As DataSet
            Dim oDataSet As New DataSet
            Dim sSelect As String = String.Empty
            Dim oDBAccess As Albezo.CommonServices.DataAccess.DBAccess = GetDataAccess()

            Try
                sSelect = "SELECT FunctionId, Name FROM FunctionDescription WITH (NOLOCK) WHERE Deleted = 0x0 ORDER BY Name"

                oDataSet = oDBAccess.ExecuteDataSet(sSelect)
            Catch ex As Exception
                strError = "GetFunctions --> " & ex.Message.ToString
            Finally
                If Not (oDBAccess Is Nothing) Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try

            Return oDataSet
        End Function

        ''' <summary>
        ''' Returns the opportunity's fixed fees, skipping rows whose RowNum is -1; a NULL
        ''' description or amount comes back as '' or 0. A non-GUID sOpportunityId is also reported
        ''' through strError, since it is parsed inside the Try.
        ''' </summary>
        Public Function GetFixedFees(ByVal sOpportunityId As String, ByRef strError As String) As DataSet
            Dim oDataSet As New DataSet
            Dim sSelect As String = String.Empty
            Dim oDBAccess As Albezo.CommonServices.DataAccess.DBAccess = GetDataAccess()
            Dim param As ArrayList = New ArrayList()

            Try
                sSelect = "SELECT OpportunityFixedFeeId, ISNULL(Description,'') AS Deliverable, ISNULL(FixedFeeAmount,0) AS FixedFeeAmount, FixedFeeDate FROM OpportunityWrkFixedFees WITH (NOLOCK) WHERE OpportunityId = ? AND RowNum <> -1 ORDER BY Deliverable"
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@BudgetId", DbType.Guid, New Guid(sOpportunityId)))

                oDataSet = oDBAccess.ExecuteDataSet(sSelect, param)
            Catch ex As Exception
                strError = "GetFixedFees --> " & ex.Message.ToString
            Finally
                If Not (oDBAccess Is Nothing) Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
                param = Nothing
            End Try

            Return oDataSet
        End Function

        ''' <summary>
        ''' Returns active, non-deleted billing offices whose description starts with sSearchString,
        ''' that pass the access check for the resource, and that have at least one active rate.
        ''' "Lon" is bound as "Lon%", and '|' is the escape character, so a literal % or _ in the
        ''' search needs a '|' before it. Errors are kept only in a local variable, so callers
        ''' receive an empty DataSet.
        ''' </summary>
        Public Function GetBillingOffices(ByVal strResId As String, ByVal strSaleRepId As String, ByVal sSearchString As String) As DataSet
            Dim oDataSet As New DataSet
            Dim sSelect As String = String.Empty
            Dim oDBAccess As Albezo.CommonServices.DataAccess.DBAccess = GetDataAccess()
            Dim param As ArrayList = New ArrayList()
            Dim sReturnError As String = String.Empty

            Try

                sSelect = "SELECT BillingOfficeId AS Id, Description AS Name" _
                            & " FROM BillingOffice WITH (NOLOCK)" _
                            & " WHERE Description LIKE ? ESCAPE '|' AND Deleted = 0x0 AND Active = 0x1 AND dbo.F_AccessCheckBillingOffice(?, BillingOffice.BillingOfficeId,0) = 0x1 AND EXISTS(SELECT TOP 1 Deleted FROM BillingOfficeRate WITH (NOLOCK) WHERE BillingOfficeRate.BillingOfficeId = BillingOffice.BillingOfficeId AND Active = 0x1 AND Deleted = 0x0) "
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@SearchString", DbType.String, sSearchString & "%"))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, New Guid(strResId)))
                ' The second access check is appended after the base WHERE, so its placeholder
                ' comes third. That keeps the order @SearchString, @ResourceId, @SaleRepId
                ' matching the SQL.
                If strSaleRepId.Length > 0 Then
                    sSelect += " and dbo.F_AccessCheckBillingOffice(?, BillingOffice.BillingOfficeId,0) = 0x1 "
                    param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@SaleRepId", DbType.Guid, New Guid(strSaleRepId)))
                End If

                sSelect += " ORDER BY Description "

                oDataSet = oDBAccess.ExecuteDataSet(sSelect, param)

            Catch ex As Exception
                sReturnError = "GetBillingOffices --> " & ex.Message.ToString
            Finally
                If Not (oDBAccess Is Nothing) Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
                param = Nothing
            End Try

            Return oDataSet
        End Function

        ''' <summary>
        ''' Returns the Id and Name of one billing office. A bad id or any other error yields an
        ''' empty DataSet with no message.
        ''' </summary>
        Public Function GetBillingOfficeById(ByVal sBillingOfficeId As String) As DataSet
            Dim oDataSet As New DataSet
            Dim sSelect As String = String.Empty
            Dim oDBAccess As Albezo.CommonServices.DataAccess.DBAccess = GetDataAccess()
            Dim param As ArrayList = New ArrayList()
            Dim sReturnError As String = String.Empty

            Try

                sSelect = "SELECT BillingOfficeId AS Id, Description AS Name FROM BillingOffice WITH (NOLOCK) WHERE BillingOfficeId = ?"

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@BillingOfficeId", DbType.Guid, New Guid(sBillingOfficeId)))

                oDataSet = oDBAccess.ExecuteDataSet(sSelect, param)
            Catch ex As Exception
                sReturnError = "GetBillingOfficeById --> " & ex.Message.ToString
            Finally
                If Not (oDBAccess Is Nothing) Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
                param = Nothing
            End Try

            Return oDataSet
        End Function

        ''' <summary>
        ''' Returns resources that have a non-historical workgroup membership, pass the feature
        ''' check, and have a name, alternate name or combined name starting with sSearchString. The
        ''' separator is bound three times because the SQL uses it in three places. The seven
        ''' parameters follow placeholder order: separator, separator, feature, search, search,
        ''' separator, search.
        ''' </summary>
        Public Function GetResources(ByVal sFeatureCode As String, ByVal sSearchString As String) As DataSet
            Dim oDataSet As New DataSet
            Dim sSelect As String = String.Empty
            Dim oDBAccess As Albezo.CommonServices.DataAccess.DBAccess = GetDataAccess()
            Dim param As ArrayList = New ArrayList()
            Dim sReturnError As String = String.Empty
            Dim sNameSeparater As String = String.Empty

            Try
                sNameSeparater = GetNameSeparator(sReturnError)

                ' The name joins Name, separator and AlternateName only when both the separator
                ' and the alternate name are non-empty. With separator " - ", Name "X" and
                ' AlternateName "Y" it shows "X - Y"; with no alternate name it shows "X".
                sSelect = "SELECT R.ResourceId AS Id, " _
                    & "CASE WHEN LEN(?) > 0 AND LEN(ISNULL(R.AlternateName, '')) > 0 THEN R.Name || ? || R.AlternateName ELSE R.Name END AS Name " _
                    & "FROM Resources R WITH (NOLOCK) " _
                    & "INNER JOIN WorkGroupMember WM WITH (NOLOCK) ON R.ResourceId = WM.ResourceId AND WM.Historical = 0 " _
                    & "WHERE dbo.F_FindResourceFeature(R.ResourceId, ?) = 0x1 " _
                    & " AND (R.Name like ? ESCAPE '|'  OR R.AlternateName like ? ESCAPE '|' OR (R.Name || ? || R.AlternateName like ? ESCAPE '|')) AND R.Deleted=0x0 ORDER BY Name"

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ConCat1", DbType.String, sNameSeparater))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ConCat2", DbType.String, sNameSeparater))

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@FeatureCode", DbType.String, sFeatureCode))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@SearchString1", DbType.String, sSearchString & "%"))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@SearchString2", DbType.String, sSearchString & "%"))

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ConCat3", DbType.String, sNameSeparater))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@SearchString3", DbType.String, sSearchString & "%"))

                oDataSet = oDBAccess.ExecuteDataSet(sSelect, param)
            Catch ex As Exception
                sReturnError = "GetResources --> " & ex.Message.ToString
            Finally
                If Not (oDBAccess Is Nothing) Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
                param = Nothing
            End Try

            Return oDataSet
        End Function

        ''' <summary>
        ''' Returns one resource with the same name formatting as GetResources. The two separator
        ''' parameters come first because their placeholders precede the ResourceId one.
        ''' </summary>
        Public Function GetResourceById(ByVal sResourceId As String) As DataSet
            Dim oDataSet As New DataSet
            Dim sSelect As String = String.Empty
            Dim oDBAccess As Albezo.CommonServices.DataAccess.DBAccess = GetDataAccess()
            Dim param As ArrayList = New ArrayList()
            Dim sReturnError As String = String.Empty
            Dim sNameSeparater As String = String.Empty

            Try

                sNameSeparater = GetNameSeparator(sReturnError)

                sSelect = "SELECT ResourceId AS Id, " _
                      & "CASE WHEN LEN(?) > 0 AND LEN(ISNULL(AlternateName, '')) > 0 THEN Name || ? || AlternateName ELSE Name END AS Name " _
                      & "FROM Resources WITH (NOLOCK) " _
                      & "WHERE ResourceId = ?"

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ConCat1", DbType.String, sNameSeparater))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ConCat2", DbType.String, sNameSeparater))

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))

                oDataSet = oDBAccess.ExecuteDataSet(sSelect, param)
            Catch ex As Exception
                sReturnError = "GetResourceById --> " & ex.Message.ToString
            Finally
                If Not (oDBAccess Is Nothing) Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
                param = Nothing
            End Try

            Return oDataSet
        End Function

        Public Function GetBillingRolesByBillingOffice(ByVal sBillingOfficeId As String) As DataSet
            Dim oDataSet As New DataSet
            Dim oDBAccess As Albezo.CommonServices.DataAccess.DBAccess = GetDataAccess()
            Dim param As ArrayList = New ArrayList()
            Dim sReturnError As String = String.Empty

            Try

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@BillingOfficeId", DbType.Guid, New Guid(sBillingOfficeId)))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Currency", DbType.String, ""))

                oDataSet = oDBAccess.ExecuteDataSet("MTS_PopulateBillingRole", param, CommandType.StoredProcedure, MissingSchemaAction.Add)
            Catch ex As Exception
                sReturnError = "GetBillingRolesByBillingOffice --> " & ex.Message.ToString
            Finally
                If Not (oDBAccess Is Nothing) Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
                param = Nothing
            End Try

            Return oDataSet
        End Function

        ''' <summary>
        ''' Returns currencies that have an active, non-deleted rate for the billing role effective
        ''' on or before dtEffectiveDate. Descriptions are taken in the language named by the
        ''' Version table and sorted by description.
        ''' </summary>
        Public Function GetCurrenciesByBillingRole(ByVal sBillingRoleId As String, ByVal dtEffectiveDate As Date) As DataSet
            Dim oDataSet As New DataSet
            Dim oDBAccess As Albezo.CommonServices.DataAccess.DBAccess = GetDataAccess()
            Dim param As ArrayList = New ArrayList()
            Dim sSelect As String = String.Empty
            Dim sReturnError As String = String.Empty

            Try

                sSelect = "SELECT CD.Code, CD.Description " _
                        & "FROM Currency C WITH (NOLOCK) " _
                        & "INNER JOIN CurrencyDescription CD WITH (NOLOCK) ON C.Code = CD.Code AND C.Deleted = 0x0 " _
                        & "AND EXISTS(SELECT 1 " _
                        & "FROM BillingOfficeRate B WITH (NOLOCK) WHERE B.BillingCurrency = CD.Code AND B.BillingRoleId = ? " _
                        & "AND B.Active = 0x1 AND B.Deleted=0x0 AND B.EffectiveDate <= ?) " _
                        & "INNER JOIN Version V WITH (NOLOCK) ON CD.Language = V.dbLanguage ORDER BY CD.Description"

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@BillingRole", DbType.Guid, New Guid(sBillingRoleId)))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@EffectiveDate", DbType.DateTime, dtEffectiveDate))

                oDataSet = oDBAccess.ExecuteDataSet(sSelect, param)
            Catch ex As Exception
                sReturnError = "GetCurrenciesByBillingRole --> " & ex.Message.ToString
            Finally
                If Not (oDBAccess Is Nothing) Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
                param = Nothing
            End Try

            Return oDataSet
        End Function

        ''' <summary>
        ''' Fetches rates from GetOppServiceRates. Billing types are first mapped to the codes sent
        ''' to the procedure: "MD" becomes "D", "MH" and "F" become "H", and anything else is passed
        ''' unchanged. An empty resource id is sent as NULL and an empty cost center as m_NULLID.
        ''' The office, role, opportunity office and user ids must be GUID strings; any error leaves
        ''' an empty DataSet.
        ''' </summary>
        Public Function GetServiceRates(ByVal sSrvBillingOfficeId As String, ByVal sBillingRoleId As String, ByVal sResoureId As String, ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal iHr As Decimal, ByVal sSrvCur As String, ByVal sBillingType As String, ByVal OppCostCenterId As String, ByVal sOppBillingOfficeId As String, ByVal sOppCur As String, ByVal sUserId As String) As DataSet

            Dim oDataSet As New DataSet()
            Dim oDBAccess As Albezo.CommonServices.DataAccess.DBAccess = GetDataAccess()
            Dim param As ArrayList = New ArrayList()
            Dim sReturnError As String = String.Empty
            Dim sSqlStatement As String = String.Empty

            Try

                If sBillingType = "MD" Then
                    sBillingType = "D"
                ElseIf sBillingType = "MH" Then
                    sBillingType = "H"
                ElseIf sBillingType = "F" Then
                    sBillingType = "H"
                End If

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sSrvBillingOfficeId", DbType.Guid, New Guid(sSrvBillingOfficeId)))

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sBillingRoleId", DbType.Guid, New Guid(sBillingRoleId)))

                If Len(sResoureId) > 0 Then
                    param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sResoureId", DbType.Guid, New Guid(sResoureId)))
                Else
                    param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sResoureId", DbType.Guid, DBNull.Value))
                End If

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@dStartDate", DbType.DateTime, dStartDate))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@dEndDate", DbType.DateTime, dEndDate))

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@iHr", DbType.Decimal, iHr))

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sSrvCur", DbType.String, sSrvCur))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sBillingType", DbType.String, sBillingType))

                If Len(OppCostCenterId) > 0 Then
                    param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OppCostCenterId", DbType.Guid, New Guid(OppCostCenterId)))
                Else
                    param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OppCostCenterId", DbType.Guid, New Guid(m_NULLID)))
                End If

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sOppBillingOfficeId", DbType.Guid, New Guid(sOppBillingOfficeId)))

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sOppCur", DbType.String, sOppCur))

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@sUserId", DbType.Guid, New Guid(sUserId)))

                oDataSet = oDBAccess.ExecuteDataSet("GetOppServiceRates", param, CommandType.StoredProcedure, MissingSchemaAction.Add)

            Catch ex As Exception
                sReturnError = "GetServiceRates --> " & ex.Message.ToString
            Finally
                If Not (oDBAccess Is Nothing) Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
                param = Nothing
            End Try

            Return oDataSet

        End Function

        ''' <summary>
        ''' Reads AlternateNameSeparator from the first ServerSettings row; no row gives "", which
        ''' makes the name CASE in GetResources and GetResourceById fall back to the plain Name. It
        ''' opens its own DBAccess, separate from the caller's.
        ''' </summary>
        Private Function GetNameSeparator(ByVal strError As String) As String
            Dim sSelect As String = String.Empty
            Dim oReader As IDataReader = Nothing
            Dim oDBAccess As Albezo.CommonServices.DataAccess.DBAccess = GetDataAccess()

            Try
                sSelect = "SELECT AlternateNameSeparator FROM ServerSettings"

                oReader = oDBAccess.ExecuteReader(sSelect)

                If oReader.Read Then
                    Return CStr(oReader.Item(0))
                Else
                    Return ""
                End If


            Catch ex As Exception
                strError = ex.ToString
                Return CStr(False)
            Finally
                If Not (oReader Is Nothing) Then
                    oReader.Close()
                    oReader.Dispose()
                    oReader = Nothing
                End If
                If Not (oDBAccess Is Nothing) Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Reads the CostRateToUse flag of a non-deleted billing office. A missing office and any
        ''' error both return False, so the result alone cannot tell those cases from a stored
        ''' False.
        ''' </summary>
        Public Function GetCostRateToUse(ByVal sBillingOfficeId As Guid, ByVal strError As String) As Boolean
            Dim sSelect As String = String.Empty
            Dim oReader As IDataReader = Nothing
            Dim oDBAccess As Albezo.CommonServices.DataAccess.DBAccess = GetDataAccess()
            Dim param As ArrayList = New ArrayList()
            Try
                sSelect = "SELECT CostRateToUse FROM BillingOffice WITH (NOLOCK) WHERE BillingOfficeID = ? AND Deleted = 0 "
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@BillingOfficeId", DbType.Guid, sBillingOfficeId))
                oReader = oDBAccess.ExecuteReader(sSelect, param)

                If oReader.Read Then
                    Return CType(oReader("CostRateToUse"), Boolean)
                Else
                    Return False
                End If

            Catch ex As Exception
                strError = ex.ToString
                Return False
            Finally
                If Not (oReader Is Nothing) Then
                    oReader.Close()
                    oReader.Dispose()
                    oReader = Nothing
                End If
                If Not (oDBAccess Is Nothing) Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try

        End Function

        Public Function GetServicePastValues(ByVal sOpportunityServiceId As String, ByVal dtCurrentFPStartDate As Date) As DataSet

            Dim oDataSet As New DataSet()
            Dim oDBAccess As Albezo.CommonServices.DataAccess.DBAccess = GetDataAccess()
            Dim param As ArrayList = New ArrayList()
            Dim sReturnError As String = String.Empty
            Dim sSqlStatement As String = String.Empty

            Try

                sSqlStatement = "SELECT SUM(OS.EstimatedTime) AS Hours, SUM(OS.BillingAmount) AS Billing, SUM(OS.CostAmount) AS Cost " _
                    & "FROM OpportunityWrkSrvFiscalPeriods OS WITH (NOLOCK) " _
                    & "INNER JOIN FiscalPeriod FP WITH (NOLOCK) ON OS.FiscalPeriodId = FP.FiscalPeriodId " _
                    & "AND FP.EndDate < ? AND OS.OpportunityServiceId = ?"

                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@EndDate", DbType.DateTime, dtCurrentFPStartDate))
                param.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OpportunityServiceId", DbType.Guid, New Guid(sOpportunityServiceId)))

                oDataSet = oDBAccess.ExecuteDataSet(sSqlStatement, param)

            Catch ex As Exception
                sReturnError = "GetCurrenciesByBillingRole --> " & ex.Message.ToString
            Finally
                If Not (oDBAccess Is Nothing) Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
                param = Nothing
            End Try

            Return oDataSet

        End Function
#End Region

    End Class

End Namespace
