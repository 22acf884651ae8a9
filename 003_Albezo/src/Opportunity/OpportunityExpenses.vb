' Reads and writes expense rows for an opportunity. It pairs a property bag keyed by column with
' database calls against OpportunityExpenses, the per-user working table OpportunityWrkExpenses,
' the category and type lookups, and fiscal periods. The typed properties store each value with
' its DbType in oOpportunity; GetOpportunityExpense fills them from the saved table, and
' InsertOpportunityExpenses and UpdateOpportunityExpenses read them back, so the properties must
' be set or loaded before either write. Every database method opens its own DBAccess through
' GetDataAccess and releases it in a Finally block. The write methods run several statements
' through ExecuteWithTran on one DBAccess, finish with CommitTran and call RollbackTran when any
' step throws.
Imports System
Imports System.Data
Imports System.Text
Imports System.Data.SqlTypes
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Utility

Namespace Opportunity
Public Class OpportunityExpenses
#Region "Member Variables"

    ''' <summary>
    ''' Holds one column's name, its DbType and its value; InsertOpportunityExpenses turns each
    ''' entry directly into a column name, a ? marker and a CPDBParameter.
    ''' </summary>
    Public Structure CPStructure
        Public CPColumnName As String
        Public CPDataType As System.Data.DbType
        Public CPValue As Object
    End Structure

    ''' <summary>
    ''' Property bag keyed by database column name. Only columns whose property setter has run
    ''' appear here, and that alone decides which columns the INSERT in InsertOpportunityExpenses
    ''' lists.
    ''' </summary>
    Private oOpportunity As New Generic.Dictionary(Of String, CPStructure)

#Region "Constants"

    ''' <summary>
    ''' Compared as text against id strings and Guid.ToString results to decide whether a query or
    ''' the fiscal-period step is skipped.
    ''' </summary>
    Private Const sEmptyGuid As String = "00000000-0000-0000-0000-000000000000"

#End Region

#Region "Database Fields - Names"
    ''' <summary>
    ''' These names serve three roles: keys in oOpportunity, column names written into the generated
    ''' INSERT, and field names read from the reader in GetOpportunityExpense, so each must match
    ''' the table column exactly.
    ''' </summary>
    Private Const S_OpportunityExpensesId As String = "OpportunityExpensesId"
    Private Const S_OpportunityId As String = "OpportunityId"
    Private Const S_CategoryId As String = "CategoryId"
    Private Const S_ExpenseTypeId As String = "ExpenseTypeId"
    Private Const S_ExpenseDate As String = "ExpenseDate"
    Private Const S_Quantity As String = "Quantity"
    Private Const S_UnitCost As String = "UnitCost"
    Private Const S_Billable As String = "Billable"
    Private Const S_ExpenseMultiplier As String = "ExpenseMultiplier"
    Private Const S_Capital As String = "Capital"
    Private Const S_ManualRecord As String = "ManualRecord"
    Private Const S_DistributeEvenly As String = "DistributeEvenly"
    Private Const S_UserResourceId As String = "UserResourceId"
    Private Const S_RowNum As String = "RowNum"
    Private Const S_UserAction As String = "UserAction"
    Private Const S_Comments As String = "Comments"
#End Region

    ''' <summary>
    ''' Stays empty unless the three-argument constructor runs; GetDataAccess checks its length to
    ''' choose between the explicit and the parameterless DBAccess.
    ''' </summary>
    Private msConnectionString As String = String.Empty 'default empty
    Private msProvider As String = String.Empty 'default empty
    Private miCommandTimeout As Short
    Private miCpAction As CPAction

#End Region

#Region "Enumerations"
    Public Enum CPAction
        GetOpportunityExpensesValues = 0
        CreateOpportunityExpenses = 1
        DeleteOpportunityExpenses = 2
        CopyOpportunityExpenses = 3
    End Enum

#End Region

#Region "Protected Methods"
    ''' <summary>
    ''' Typed getters convert the returned Object implicitly, so a missing key yields that type's
    ''' default: Guid.Empty for ids, 0 for Double and Int16, False for Boolean, DateTime.MinValue
    ''' for ExpenseDate and Nothing for strings.
    ''' </summary>
    Private Function GetOpportunityExpensesProperty(ByVal ColumnName As String) As Object

        ' Returning Nothing to get the default.
        ' To Avoid error EG: Value Type of 'Nothing' can not be converted to 'Boolean' whenever the default has to be passed back

        If oOpportunity.ContainsKey(ColumnName) Then
            Return oOpportunity(ColumnName).CPValue
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Replaces the whole entry when the column already exists, so setting a property twice keeps
    ''' one column with the latest value and DbType, and the generated INSERT never lists a column
    ''' twice.
    ''' </summary>
    Private Sub SetOpportunityExpensesProperty(ByVal ColumnName As String, ByVal DataType As DbType, ByVal Value As Object)
        Dim oProp As New CPStructure()
        oProp.CPColumnName = ColumnName
        oProp.CPDataType = DataType
        oProp.CPValue = Value

        If Not oOpportunity.ContainsKey(ColumnName) Then
            oOpportunity.Add(ColumnName, oProp)
        Else
            oOpportunity(ColumnName) = oProp
        End If
    End Sub


#End Region

#Region "Constructors"

    ''' <summary>
    ''' Only records the action; the connection string stays empty, so GetDataAccess falls back to
    ''' the parameterless DBAccess.
    ''' </summary>
    Public Sub New(ByVal icpAction As CPAction)

        miCpAction = icpAction

    End Sub

    ''' <summary>
    ''' Leaves the connection string empty, so every call builds the parameterless DBAccess.
    ''' </summary>
    Public Sub New()


    End Sub
    ''' <summary>
    ''' Supplies the provider and connection string that GetDataAccess passes to DBAccess for every
    ''' later call.
    ''' </summary>
    Public Sub New(ByVal sProvider As String,
     ByVal sConnectionString As String,
     ByVal iCommandTimeout As Integer)



        msProvider = sProvider
        msConnectionString = sConnectionString
        ' The Integer argument is narrowed into the Short field here, so a timeout above 32767
        ' throws OverflowException during construction.
        miCommandTimeout = iCommandTimeout

    End Sub

#End Region

    ''' <summary>
    ''' Builds a new DBAccess on each call; a connection string of length 0 or 1 counts as not
    ''' supplied. Callers release the object with ReleaseObjects in their Finally blocks.
    ''' </summary>
    Private Function GetDataAccess() As DBAccess
        If msConnectionString.Length > 1 Then
            Return New DBAccess(msConnectionString, msProvider)
        Else
            Return New DBAccess()
        End If
    End Function

#Region "Properties"

    ''' <summary>
    ''' The getter tests for Nothing first, so an id that was never set reads as Guid.Empty; the
    ''' same pattern is used by every Guid property below.
    ''' </summary>
    Public Property OpportunityExpensesId() As Guid
        Get
            Dim s As Object = GetOpportunityExpensesProperty(S_OpportunityExpensesId)
            Return If(s Is Nothing, Nothing, CType(s, Guid))
        End Get
        Set(ByVal value As Guid)
            SetOpportunityExpensesProperty(S_OpportunityExpensesId, DbType.Guid, value)
        End Set
    End Property

    Public Property OpportunityId() As Guid
        Get
            Dim s As Object = GetOpportunityExpensesProperty(S_OpportunityId)
            Return If(s Is Nothing, Nothing, CType(s, Guid))
        End Get
        Set(ByVal value As Guid)
            SetOpportunityExpensesProperty(S_OpportunityId, DbType.Guid, value)
        End Set
    End Property
    Public Property CategoryId() As Guid
        Get
            Dim s As Object = GetOpportunityExpensesProperty(S_CategoryId)
            Return If(s Is Nothing, Nothing, CType(s, Guid))
        End Get
        Set(ByVal value As Guid)
            SetOpportunityExpensesProperty(S_CategoryId, DbType.Guid, value)
        End Set
    End Property

    Public Property ExpenseTypeId() As Guid
        Get
            Dim s As Object = GetOpportunityExpensesProperty(S_ExpenseTypeId)
            Return If(s Is Nothing, Nothing, CType(s, Guid))
        End Get
        Set(ByVal value As Guid)
            SetOpportunityExpensesProperty(S_ExpenseTypeId, DbType.Guid, value)
        End Set
    End Property

    ''' <summary>
    ''' Reads as DateTime.MinValue when never set; InsertOpportunityExpenses leaves ExpenseDate out
    ''' of the INSERT whenever its stored value is DateTime.MinValue.
    ''' </summary>
    Public Property ExpenseDate() As DateTime
        Get
            Return GetOpportunityExpensesProperty(S_ExpenseDate)
        End Get
        Set(ByVal value As DateTime)
            SetOpportunityExpensesProperty(S_ExpenseDate, DbType.DateTime, value)
        End Set
    End Property

    ''' <summary>
    ''' InsertOpportunityExpenses sends this with the DbType.Double recorded here, while
    ''' UpdateOpportunityExpenses builds its own DbType.Decimal parameter; an unset value reads as
    ''' 0.
    ''' </summary>
    Public Property Quantity() As Double
        Get
            Return GetOpportunityExpensesProperty(S_Quantity)
        End Get
        Set(ByVal value As Double)
            SetOpportunityExpensesProperty(S_Quantity, DbType.Double, value)
        End Set
    End Property

    Public Property UnitCost() As Double
        Get
            Return GetOpportunityExpensesProperty(S_UnitCost)
        End Get

        Set(ByVal value As Double)
            SetOpportunityExpensesProperty(S_UnitCost, DbType.Double, value)
        End Set
    End Property

    ''' <summary>
    ''' An unset flag reads as False through the implicit conversion of Nothing; the other Boolean
    ''' properties behave the same way.
    ''' </summary>
    Public Property Billable() As Boolean
        Get
            Return GetOpportunityExpensesProperty(S_Billable)
        End Get

        Set(ByVal value As Boolean)
            SetOpportunityExpensesProperty(S_Billable, DbType.Boolean, value)
        End Set
    End Property

    Public Property ExpenseMultiplier() As Double
        Get
            Return GetOpportunityExpensesProperty(S_ExpenseMultiplier)
        End Get

        Set(ByVal value As Double)
            SetOpportunityExpensesProperty(S_ExpenseMultiplier, DbType.Double, value)
        End Set
    End Property

    Public Property Capital() As Boolean
        Get
            Return GetOpportunityExpensesProperty(S_Capital)
        End Get

        Set(ByVal value As Boolean)
            SetOpportunityExpensesProperty(S_Capital, DbType.Boolean, value)
        End Set
    End Property

    Public Property ManualRecord() As Boolean
        Get
            Return GetOpportunityExpensesProperty(S_ManualRecord)
        End Get

        Set(ByVal value As Boolean)
            SetOpportunityExpensesProperty(S_ManualRecord, DbType.Boolean, value)
        End Set
    End Property

    Public Property DistributeEvenly() As Boolean
        Get
            Return GetOpportunityExpensesProperty(S_DistributeEvenly)
        End Get

        Set(ByVal value As Boolean)
            SetOpportunityExpensesProperty(S_DistributeEvenly, DbType.Boolean, value)
        End Set
    End Property

    Public Property UserResourceId() As Guid
        Get
            Dim s As Object = GetOpportunityExpensesProperty(S_UserResourceId)
            Return If(s Is Nothing, Nothing, CType(s, Guid))
        End Get

        Set(ByVal value As Guid)
            SetOpportunityExpensesProperty(S_UserResourceId, DbType.Guid, value)
        End Set
    End Property

    ''' <summary>
    ''' Position of the row in the working sheet. InsertOpportunityExpenses takes the new row's
    ''' RowNum from here, not from its iRow argument, and GetOpportunityExpense always sets it to 1.
    ''' </summary>
    Public Property RowNum() As Int16
        Get
            Return GetOpportunityExpensesProperty(S_RowNum)
        End Get

        Set(ByVal value As Int16)
            SetOpportunityExpensesProperty(S_RowNum, DbType.Int16, value)
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing when never set; GetOpportunityExpense leaves it unchanged when the stored
    ''' comment is DBNull.
    ''' </summary>
    Public Property Comments() As String
        Get
            Return CType(GetOpportunityExpensesProperty(S_Comments), String)
        End Get
        Set(ByVal value As String)
            SetOpportunityExpensesProperty(S_Comments, DbType.String, value)
        End Set
    End Property

    ''' <summary>
    ''' GetOpportunityExpense sets this to an empty string, and UpdateOpportunityExpenses turns an
    ''' empty UserAction in the working table into 'U'.
    ''' </summary>
    Public Property UserAction() As String
        Get
            Return CType(GetOpportunityExpensesProperty(S_UserAction), String)
        End Get
        Set(ByVal value As String)
            SetOpportunityExpensesProperty(S_UserAction, DbType.String, value)
        End Set
    End Property


#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Lists non-deleted expense categories as Id and Name, ordered by Name, with no parameters.
    ''' </summary>
    Public Function GetExpenseCategories(ByRef strError As String) As DataSet
        Dim oData As DBAccess = Nothing
        Dim dSet As DataSet = New DataSet
        Dim sSql As String = String.Empty
        Try
            oData = GetDataAccess()
            sSql = "Select Id, Name from ExpenseCategory where Deleted=0 order by Name"
            dSet = oData.ExecuteDataSet(sSql, Nothing, CommandType.Text, _
             MissingSchemaAction.Add, 0)

        Catch oEx As Exception
            ' strError is filled before the throw, so a caller can read the prefixed text either
            ' from it or from the new exception, which wraps only the original's InnerException.
            strError = "GetExpenseCategories --> " & oEx.Message.ToString
            Throw New Exception(strError, oEx.InnerException)
        Finally
            ' oData is still Nothing if GetDataAccess itself threw, so it is checked before
            ' ReleaseObjects; every method below repeats this cleanup.
            If oData IsNot Nothing Then
                oData.ReleaseObjects()
                oData = Nothing
            End If
        End Try

        Return dSet
    End Function

    ''' <summary>
    ''' Adds the category named by sCategoryId to the active list even when it is marked deleted, so
    ''' a record still pointing at a retired category can show it. An active id adds nothing new,
    ''' because UNION drops the duplicate row.
    ''' </summary>
    Public Function GetExpenseCategoriesByCategoryId(ByVal sCategoryId As String, ByRef strError As String) As DataSet
        Dim oData As DBAccess = Nothing
        Dim dSet As DataSet = New DataSet
        Dim oParams As New Collections.ArrayList
        Dim sSql As String = String.Empty
        Try
            oData = GetDataAccess()
            sSql = "Select Id, Name from ExpenseCategory where Deleted=0 " &
                    " Union " &
                   " Select Id, Name From ExpenseCategory " &
                   " Where Id=? and Deleted=1 " &
                   " order by Name"
            ' The id text is upper-cased and passed through AppendBracesToId before SqlGuid parses
            ' it; text that is not a Guid makes the constructor throw, and the Catch below handles
            ' it.
            oParams.Add(New CPDBParameter("@CategoryId", DbType.Guid, New SqlGuid(AppendBracesToId(sCategoryId.ToUpper)).Value))
            dSet = oData.ExecuteDataSet(sSql, oParams, CommandType.Text, _
             MissingSchemaAction.Add, 0)

        Catch oEx As Exception
            strError = "GetExpenseCategoriesByCategoryId --> " & oEx.Message.ToString
            Throw New Exception(strError, oEx.InnerException)
        Finally
            If oData IsNot Nothing Then
                oData.ReleaseObjects()
                oData = Nothing
            End If
        End Try

        Return dSet
    End Function

    Public Function GetExpenseTypes(ByVal sCategoryId As String, ByRef strError As String) As DataSet
        Dim oData As DBAccess = Nothing
        Dim oParams As New Collections.ArrayList
        Dim dSet As DataSet = New DataSet
        Dim sSql As String = String.Empty
        Try
            ' When sCategoryId equals sEmptyGuid no query runs, and the freshly created DataSet,
            ' which has no tables, is returned.
            If Not sCategoryId = sEmptyGuid Then
                oData = GetDataAccess()
                sSql = "Select ExpenseTypeId, Description from ExpenseType where Deleted=0 and CategoryId=? order by Description"
                oParams.Add(New CPDBParameter("@CategoryId", DbType.Guid, New SqlGuid(AppendBracesToId(sCategoryId.ToUpper)).Value))
                dSet = oData.ExecuteDataSet(sSql, oParams, CommandType.Text, _
                 MissingSchemaAction.Add, 0)
            End If
        Catch oEx As Exception
            strError = "GetExpenseTypes --> " & oEx.Message.ToString
            Throw New Exception(strError, oEx.InnerException)
        Finally
            If oData IsNot Nothing Then
                oData.ReleaseObjects()
                oData = Nothing
            End If
            oParams = Nothing
        End Try

        Return dSet
    End Function

    ''' <summary>
    ''' Works like GetExpenseTypes but also returns the type sTypeId while it is deleted, as long as
    ''' it still belongs to the category; a category matching sEmptyGuid returns an empty DataSet.
    ''' </summary>
    Public Function GetExpenseTypesByExpenseTypeId(ByVal sCategoryId As String, ByVal sTypeId As String, ByRef strError As String) As DataSet
        Dim oData As DBAccess = Nothing
        Dim oParams As New Collections.ArrayList
        Dim dSet As DataSet = New DataSet
        Dim sSql As String = String.Empty
        Try
            If Not sCategoryId = sEmptyGuid Then
                oData = GetDataAccess()
                sSql = "Select ExpenseTypeId, Description from ExpenseType With (NOLOCK) where Deleted=0 and CategoryId=? " &
                       " Union " &
                       " Select ExpenseTypeId, Description from ExpenseType With (NOLOCK) where Deleted=1 and CategoryId=? and ExpenseTypeId=? " &
                       " order by Description"
                ' The three parameters follow the three ? markers in order: category for the first
                ' SELECT, the category again for the second, then the type id, which is why the
                ' category is added twice.
                oParams.Add(New CPDBParameter("@CategoryId", DbType.Guid, New SqlGuid(AppendBracesToId(sCategoryId.ToUpper)).Value))
                oParams.Add(New CPDBParameter("@CategoryId1", DbType.Guid, New SqlGuid(AppendBracesToId(sCategoryId.ToUpper)).Value))
                oParams.Add(New CPDBParameter("@TypeId", DbType.Guid, New SqlGuid(AppendBracesToId(sTypeId.ToUpper)).Value))
                dSet = oData.ExecuteDataSet(sSql, oParams, CommandType.Text, _
                 MissingSchemaAction.Add, 0)
            End If
        Catch oEx As Exception
            strError = "GetExpenseTypesByExpenseTypeId --> " & oEx.Message.ToString
            Throw New Exception(strError, oEx.InnerException)
        Finally
            If oData IsNot Nothing Then
                oData.ReleaseObjects()
                oData = Nothing
            End If
            oParams = Nothing
        End Try

        Return dSet
    End Function

    ''' <summary>
    ''' With a type id, returns that one type's UnitCost and Quantity whether or not it is deleted;
    ''' with an empty type id, returns one row per non-deleted type in the category, ordered by
    ''' Description.
    ''' </summary>
    Public Function GetExpenseTypeDefaultValues(ByVal sCategoryId As String, ByVal sExpenseTypeId As String, ByRef strError As String) As DataSet
        Dim oData As DBAccess = Nothing
        Dim oParams As New collections.ArrayList
        Dim dSet As DataSet = New DataSet
        Dim sSql As String = String.Empty
        Try
            oData = GetDataAccess()

            ' Only an empty type id selects the category branch; Visual Basic string comparison
            ' also treats Nothing as equal to "", so Nothing takes the category branch too.
            If sExpenseTypeId <> "" Then

                sSql = "Select UnitCost, Quantity  From ExpenseType where  ExpenseTypeId=? order by Description"
                oParams.Add(New CPDBParameter("@ExpenseTypeId", DbType.Guid, New SqlGuid(AppendBracesToId(sExpenseTypeId.ToUpper)).Value))

            Else
                sSql = "Select UnitCost, Quantity  From ExpenseType where Deleted=0 and CategoryId=? order by Description"
                oParams.Add(New CPDBParameter("@CategoryId", DbType.Guid, New SqlGuid(AppendBracesToId(sCategoryId.ToUpper)).Value))
            End If
            dSet = oData.ExecuteDataSet(sSql, oParams, CommandType.Text, MissingSchemaAction.Add, 0)

        Catch oEx As Exception
            strError = "GetExpenseTypeDefaultValues --> " & oEx.Message.ToString
            Throw New Exception(strError, oEx.InnerException)
        Finally
            If oData IsNot Nothing Then
                oData.ReleaseObjects()
                oData = Nothing
            End If
            oParams = Nothing
        End Try

        Return dSet
    End Function

    ''' <summary>
    ''' Checks the saved OpportunityExpenses table, not the working table. An empty or Nothing id
    ''' returns False without a query; text that is not a Guid throws from New Guid and is rethrown
    ''' with the prefixed message.
    ''' </summary>
    Public Function IsExpensesExists(ByVal sId As String, ByRef strError As String) As Boolean

        Dim sSQL As String = String.Empty
        Dim oData As DBAccess = Nothing
        Dim oParams As New ArrayList
        Dim aReader As IDataReader = Nothing

        Try
            If Len(sId) = 0 Then
                Return False
            Else
                oData = GetDataAccess()
                sSQL = "SELECT OpportunityExpensesId from OpportunityExpenses WITH (NOLOCK) where OpportunityExpensesId = ? "
                oParams.Add(New CPDBParameter("@OpportunityExpensesId", DbType.Guid, New Guid(sId)))
                ' CloseConnection ties the connection to the reader, so closing the reader in
                ' Finally also closes the connection; the Return values are still delivered after
                ' Finally runs.
                aReader = oData.ExecuteReader(sSQL, oParams, CommandType.Text, _
                 CommandBehavior.CloseConnection, 0)
                If aReader.Read Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch oEx As Exception
            strError = "IsExpensesExists --> " & oEx.Message.ToString
            Throw New Exception(strError, oEx.InnerException)
        Finally
            If aReader IsNot Nothing Then
                aReader.Close()
                aReader.Dispose()
                aReader = Nothing
            End If
            If oData IsNot Nothing Then
                oData.ReleaseObjects()
                oData = Nothing
            End If
            oParams = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs Opp_InsertTmpExpenses for the opportunity and resource. An empty billing office string
    ''' is sent as DBNull; any other text must parse as a Guid, or New Guid throws before the
    ''' procedure runs.
    ''' </summary>
    Public Sub InsertTmpOppExpenses(ByVal OpportunityId As Guid, ByVal ResourceId As Guid, ByVal sFPBillingOfficeId As String, ByVal bPeriodsChanged As Boolean)
        Dim sSql As String = String.Empty
        Dim oData As DBAccess = Nothing
        Dim oParams As New ArrayList
        Try

            oData = GetDataAccess()

            sSql = "Opp_InsertTmpExpenses"
            oParams.Add(New CPDBParameter("@OpportunityId", DbType.Guid, OpportunityId))
            oParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, ResourceId))
            If sFPBillingOfficeId.Length > 0 Then
                oParams.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, New Guid(sFPBillingOfficeId)))
            Else
                oParams.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, DBNull.Value))
            End If

            oParams.Add(New CPDBParameter("@PeriodsChanged", DbType.Boolean, bPeriodsChanged))
            oData.ExecuteNonQuery(sSql, oParams, CommandType.StoredProcedure, 0)

        Catch oEx As Exception
            ' Only the message is kept here; no method-name prefix is added and no error string is
            ' set.
            Throw New Exception(oEx.Message, oEx.InnerException)
        Finally
            If oData IsNot Nothing Then
                oData.ReleaseObjects()
                oData = Nothing
            End If
            oParams = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one working-table row built from the property bag. Up to three steps share oData:
    ''' shift later rows down, insert the row, then write its fiscal periods. Returns True only
    ''' after CommitTran; any failure rolls back and rethrows, so False is never returned normally.
    ''' </summary>
    Public Function InsertOpportunityExpenses(ByVal iRow As Integer, ByVal FPBillingOfficeId As Guid, ByRef strError As String) As Boolean
        Dim oData As DBAccess = Nothing
        Dim blnSuccess As Boolean = False
        Dim sInsert As New StringBuilder
        Dim sColumnNames As New StringBuilder
        Dim sUpdate As New StringBuilder
        Dim oParams As New ArrayList
        Dim i As Int16 = 0

        Try
            oData = GetDataAccess()

            ' Makes room at iRow by moving every row of this opportunity and user at or after that
            ' position down one. With rows 1, 2, 3 and iRow 2, the old rows become 1, 3, 4, and
            ' position 2 is free for the insert.
            sUpdate.Append("UPDATE OpportunityWrkExpenses SET RowNum=RowNum+1 ")
            sUpdate.Append("WHERE OpportunityId=? AND UserResourceId=? AND RowNum>=? ")

            oParams.Add(New CPDBParameter("@OpportunityId", DbType.Guid, OpportunityId))
            ' OpportunityId and UserResourceId here are the properties, not arguments, so they
            ' must be set before the call.
            oParams.Add(New CPDBParameter("@UserResourceId", DbType.Guid, UserResourceId))
            oParams.Add(New CPDBParameter("@RowNum", DbType.Int32, iRow))

            oData.ExecuteWithTran(sUpdate.ToString, _
             oParams, CommandType.Text, _
             0)

            ' The same list is reused for the INSERT, so it is emptied first to keep parameter
            ' positions aligned with the new ? markers.
            oParams.Clear()

            sInsert.Append("INSERT INTO OpportunityWrkExpenses(")
            sColumnNames.Append(" VALUES (")
            ' Each entry of oOpportunity becomes one column name, one ? marker and one parameter
            ' in the same pass, so names, markers and parameters stay in the same order.
            If oOpportunity.Count > 0 Then
                For Each col As KeyValuePair(Of String, CPStructure) In oOpportunity
                    ' ExpenseDate is the only column that can be skipped, and only when its stored
                    ' value is DateTime.MinValue.
                    If col.Value.CPColumnName = S_ExpenseDate Then
                        If col.Value.CPValue <> DateTime.MinValue Then
                            ' i counts the columns already written, so only the first written
                            ' column goes without a leading comma.
                            If i = 0 Then
                                sInsert.Append(col.Value.CPColumnName)
                                sColumnNames.Append("?")
                            Else
                                sInsert.Append(", " & col.Value.CPColumnName)
                                sColumnNames.Append(",?")
                            End If
                            oParams.Add(New CPDBParameter("@" & col.Value.CPColumnName, col.Value.CPDataType, col.Value.CPValue))
                        Else
                            ' Cancels the increment below so a skipped date does not count as
                            ' written. If ExpenseDate came first, i goes from 0 to -1 and back to
                            ' 0, and the next column still starts without a comma; if it came
                            ' third, i stays 2.
                            i -= 1
                        End If
                    Else
                        If i = 0 Then
                            sInsert.Append(col.Value.CPColumnName)
                            sColumnNames.Append("?")
                        Else
                            sInsert.Append(", " & col.Value.CPColumnName)
                            sColumnNames.Append(",?")
                        End If
                        oParams.Add(New CPDBParameter("@" & col.Value.CPColumnName, col.Value.CPDataType, col.Value.CPValue))
                    End If
                    i += 1
                Next
                ' Closes the column list and appends the VALUES list, giving for two columns
                ' INSERT INTO OpportunityWrkExpenses(a, b ) VALUES (?,?).
                sInsert.Append(" )").Append(sColumnNames.ToString).Append(")")
            End If
            oData.ExecuteWithTran(sInsert.ToString, _
             oParams, CommandType.Text, _
             0)
            ' Fiscal periods are written only when the billing office id's text differs from
            ' sEmptyGuid. The procedure gets the OpportunityExpensesId and UserResourceId
            ' properties, the same values the INSERT used when they were set.
            If FPBillingOfficeId.ToString <> sEmptyGuid Then
                oParams.Clear()
                oParams.Add(New CPDBParameter("@OpportunityId", DbType.Guid, OpportunityId))
                oParams.Add(New CPDBParameter("@OpportunityExpensesId", DbType.Guid, OpportunityExpensesId))
                oParams.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, FPBillingOfficeId))
                oParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, UserResourceId))
                oParams.Add(New CPDBParameter("@bAddPastFP", DbType.Boolean, True))

                oData.ExecuteWithTran("Opp_SaveTmpExpFiscalPeriods", _
                 oParams, CommandType.StoredProcedure, _
                 0)
            End If

            oData.CommitTran()
            blnSuccess = True

        Catch oEx As Exception
            ' Called for any exception raised by the steps above, so the RowNum shift, the insert
            ' and the fiscal-period step are rolled back together.
            oData.RollbackTran()
            strError = "InsertOpportunityExpenses --> " & oEx.Message.ToString
            Throw New Exception(strError, oEx.InnerException)
        Finally
            ' Clean up memory references...
            If oData IsNot Nothing Then
                oData.ReleaseObjects()
                oData = Nothing
            End If
            If oParams IsNot Nothing Then
                oParams.Clear()
                oParams = Nothing
            End If

            sInsert = Nothing
            sUpdate = Nothing
            sColumnNames = Nothing
        End Try

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Copies an existing working-table row to a new id at position pos, in the same
    ''' shift-then-insert order as InsertOpportunityExpenses, but reads values from the source row
    ''' instead of the property bag. Returns True after commit; failures roll back and rethrow with
    ''' the original message.
    ''' </summary>
    Public Function CopyOpportunityExpenses(ByVal gOpportunityId As Guid, ByVal gNewOpportunityExpenseId As Guid, _
     ByVal gOpportunityExpenseId As Guid, ByVal sResource As Guid, _
     ByVal pos As Int16, ByVal FPBillingOfficeId As Guid, ByVal iCopyAssociation As Integer) As Boolean
        Dim oData As DBAccess = Nothing
        Dim oParams As New ArrayList
        Dim sSql As String = String.Empty
        Dim sUpdate As New StringBuilder
        Try
            oData = GetDataAccess()


            sUpdate.Append("UPDATE OpportunityWrkExpenses SET RowNum=RowNum+1 ")
            sUpdate.Append("WHERE OpportunityId=? AND UserResourceId=? AND RowNum>=? ")

            oParams.Add(New CPDBParameter("@OpportunityId", DbType.Guid, gOpportunityId))
            oParams.Add(New CPDBParameter("@UserResourceId", DbType.Guid, sResource))
            oParams.Add(New CPDBParameter("@RowNum", DbType.Int32, pos))

            oData.ExecuteWithTran(sUpdate.ToString, _
             oParams, CommandType.Text, _
             0)
            oParams.Clear()

            ' INSERT ... SELECT reads the source row matched by id, opportunity and user, and
            ' marks the copy 'I' with ManualRecord and DistributeEvenly cleared. If no source row
            ' matches, nothing is inserted, but the shift above still runs and the method still
            ' commits.
            sSql = "INSERT INTO OpportunityWrkExpenses(OpportunityExpensesId, OpportunityId, CategoryId, ExpenseTypeId, ExpenseDate, Quantity, UnitCost, Billable, ExpenseMultiplier, Capital, " &
            "ManualRecord, DistributeEvenly, UserAction, UserResourceId, RowNum, Comments) SELECT ?, OpportunityId, CategoryId, ExpenseTypeId, ExpenseDate, Quantity, UnitCost, Billable, " &
            "ExpenseMultiplier, Capital, 0, 0, 'I', ?, ?, Comments FROM dbo.OpportunityWrkExpenses WITH (NOLOCK) WHERE OpportunityExpensesId = ? and OpportunityId=? and UserResourceId=?"  ' DistributeEvenly=0 too 

            ' Six parameters fill the six ? markers in order: new id, user, position, then source
            ' id, opportunity and user again for the WHERE clause, which is why the user id is
            ' added twice.
            oParams.Add(New CPDBParameter("@NewOpportunityExpensesId", DbType.Guid, gNewOpportunityExpenseId))
            oParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, sResource))
            oParams.Add(New CPDBParameter("@RowNum", DbType.Int32, pos))
            oParams.Add(New CPDBParameter("@OpportunityExpensesId", DbType.Guid, gOpportunityExpenseId))
            oParams.Add(New CPDBParameter("@OpportunityId", DbType.Guid, gOpportunityId))
            oParams.Add(New CPDBParameter("@ResourceId1", DbType.Guid, sResource))

            oData.ExecuteWithTran(sSql, _
             oParams, CommandType.Text, _
             0)

            If FPBillingOfficeId.ToString <> sEmptyGuid Then
                oParams.Clear()
                oParams.Add(New CPDBParameter("@OpportunityId", DbType.Guid, gOpportunityId))
                oParams.Add(New CPDBParameter("@OpportunityExpensesId", DbType.Guid, gNewOpportunityExpenseId))
                oParams.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, FPBillingOfficeId))
                oParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, sResource))
                oParams.Add(New CPDBParameter("@bAddPastFP", DbType.Boolean, True))

                oData.ExecuteWithTran("Opp_SaveTmpExpFiscalPeriods", _
                 oParams, CommandType.StoredProcedure, _
                 0)
            End If
            ' Only the value 1 copies the source's associations to the new id through
            ' IP_CopyOppItemsAssociation with item code "E"; any other value skips this step.
            If iCopyAssociation = 1 Then
                oParams.Clear()
                oParams.Add(New CPDBParameter("@Item", DbType.String, "E"))
                oParams.Add(New CPDBParameter("@OldId", DbType.Guid, gOpportunityExpenseId))
                oParams.Add(New CPDBParameter("@NewId", DbType.Guid, gNewOpportunityExpenseId))
                oData.ExecuteWithTran("IP_CopyOppItemsAssociation", oParams, CommandType.StoredProcedure, _
                                    0)
            End If
            oData.CommitTran()
            CopyOpportunityExpenses = True

        Catch oEx As Exception
            oData.RollbackTran()
            Throw New Exception(oEx.Message, oEx.InnerException)
        Finally
            If oData IsNot Nothing Then
                oData.ReleaseObjects()
                oData = Nothing
            End If
            oParams = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Overwrites the editable columns of one working-table row, matched by expense id and user,
    ''' with values taken from the property bag, and always clears DistributeEvenly. Returns True
    ''' after commit; failures roll back and rethrow with a prefixed message.
    ''' </summary>
    Public Function UpdateOpportunityExpenses(ByVal sCreatedBy As Guid, ByVal gOpportunityExpenseId As Guid, ByVal FPBillingOfficeId As Guid, ByVal gResourceId As Guid, ByRef strError As String) As Boolean
        Dim oData As DBAccess = Nothing
        Dim blnSuccess As Boolean = False
        Dim sUpdate As New StringBuilder
        Dim oParams As New ArrayList

        Try
            oData = GetDataAccess()

            sUpdate.Append("Update OpportunityWrkExpenses ")
            sUpdate.Append("SET CategoryId=?, ExpenseTypeId=?, ExpenseDate=?, Quantity=?, UnitCost=?, Billable=?, ")
            sUpdate.Append("ExpenseMultiplier=?, Capital=?, ManualRecord=?, Comments=?, DistributeEvenly=0,")
            ' Marks a row as updated only when it has no action yet: '' becomes 'U', while a row
            ' already marked, such as 'I' from CopyOpportunityExpenses, keeps its code.
            sUpdate.Append("UserAction=CASE UserAction WHEN '' THEN 'U' ELSE UserAction END ")
            sUpdate.Append("WHERE OpportunityExpensesId= ? and UserResourceId=?")

            ' Twelve parameters fill the twelve ? markers in order: ten SET values followed by the
            ' two WHERE keys.
            oParams.Add(New CPDBParameter("@CategoryId", DbType.Guid, CategoryId))
            oParams.Add(New CPDBParameter("@ExpenseTypeId", DbType.Guid, ExpenseTypeId))
            oParams.Add(New CPDBParameter("@ExpenseDate", DbType.DateTime, ExpenseDate))
            oParams.Add(New CPDBParameter("@Quantity", DbType.Decimal, Quantity))
            oParams.Add(New CPDBParameter("@UnitCost", DbType.Decimal, UnitCost))
            oParams.Add(New CPDBParameter("@Billable", DbType.Boolean, Billable))
            oParams.Add(New CPDBParameter("@ExpenseMultiplier", DbType.Decimal, ExpenseMultiplier))
            oParams.Add(New CPDBParameter("@Capital", DbType.Boolean, Capital))
            oParams.Add(New CPDBParameter("@ManualRecord", DbType.Boolean, ManualRecord))
            oParams.Add(New CPDBParameter("@Comments", DbType.String, Comments))
            oParams.Add(New CPDBParameter("@OpportunityExpensesId", DbType.Guid, gOpportunityExpenseId))
            oParams.Add(New CPDBParameter("@UserResourceId", DbType.Guid, gResourceId))

            oData.ExecuteWithTran(sUpdate.ToString, _
             oParams, CommandType.Text, _
             0)

            ' Unlike the WHERE clause above, this step reads OpportunityId and UserResourceId from
            ' the properties but takes the expense id from the argument, so the properties must
            ' hold the same opportunity and user.
            If FPBillingOfficeId.ToString <> sEmptyGuid Then
                oParams.Clear()
                oParams.Add(New CPDBParameter("@OpportunityId", DbType.Guid, OpportunityId))
                oParams.Add(New CPDBParameter("@OpportunityExpensesId", DbType.Guid, gOpportunityExpenseId))
                oParams.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, FPBillingOfficeId))
                oParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, UserResourceId))
                oParams.Add(New CPDBParameter("@bAddPastFP", DbType.Boolean, True))
                oData.ExecuteWithTran("Opp_SaveTmpExpFiscalPeriods", _
                 oParams, CommandType.StoredProcedure, _
                 0)
            End If

            oData.CommitTran()
            blnSuccess = True

        Catch oEx As Exception
            oData.RollbackTran()
            strError = "UpdateOpportunityExpenses --> " & oEx.Message.ToString
            Throw New Exception(strError, oEx.InnerException)
        Finally
            ' Clean up memory references...
            If oData IsNot Nothing Then
                oData.ReleaseObjects()
                oData = Nothing
            End If
            If oParams IsNot Nothing Then
                oParams.Clear()
                oParams = Nothing
            End If

            sUpdate = Nothing
        End Try

        Return blnSuccess

    End Function


    ''' <summary>
    ''' Returns an open reader from Opp_GetFiscalPeriods. The caller owns it and must close it,
    ''' which closes the connection through CloseConnection. An opportunity id whose text equals
    ''' sEmptyGuid is sent as DBNull.
    ''' </summary>
    Public Function GetOpportunityFiscalPeriods(ByVal opportunityId As Guid, ByVal billingOfficeId As Guid, ByVal resourceId As Guid, ByVal bAllFiscalPeriods As Boolean, _
                                        ByRef strError As String) As IDataReader

        Dim sSql As String = String.Empty
        Dim oParams As New ArrayList
        Dim oReader As IDataReader
        Try

            Dim oData As DBAccess = GetDataAccess()

            sSql = "Opp_GetFiscalPeriods"

            If (opportunityId.ToString = sEmptyGuid) Then
                oParams.Add(New CPDBParameter("@OpportunityId", DbType.Guid, System.DBNull.Value))
            Else
                oParams.Add(New CPDBParameter("@OpportunityId", DbType.Guid, opportunityId))
            End If


            oParams.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, billingOfficeId))
            oParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, resourceId))
            oParams.Add(New CPDBParameter("@AllFiscalPeriods", DbType.Byte, bAllFiscalPeriods))

            oReader = oData.ExecuteReader(sSql, oParams, CommandType.StoredProcedure, _
             CommandBehavior.CloseConnection, 0)
            Return oReader

        Catch oEx As Exception
            strError = "GetOpportunityFiscalPeriods --> " & oEx.Message.ToString
            Throw New Exception(strError, oEx.InnerException)
        Finally
            ' Clean up memory references...
            If oParams IsNot Nothing Then
                oParams = Nothing
            End If
        End Try

    End Function


    ''' <summary>
    ''' Looks the id up in the working table. An empty id, or one equal to sEmptyGuid, returns False
    ''' without a query, and any exception, including a malformed id from New Guid, also returns
    ''' False instead of throwing.
    ''' </summary>
    Public Function IsOppExpensesExistsInTmp(ByVal oppExpId As String) As Boolean
        Dim sSQL As String = String.Empty
        Dim oData As DBAccess = Nothing
        Dim oParams As New ArrayList
        Dim oReader As IDataReader = Nothing

        Try
            If Len(oppExpId) = 0 Or oppExpId = sEmptyGuid Then
                Return False
            Else
                oData = GetDataAccess()
                sSQL = "SELECT OpportunityExpensesId from OpportunityWrkExpenses WITH (NOLOCK) where OpportunityExpensesId = ? "

                oParams.Add(New CPDBParameter("@opportunityExpensesId", DbType.Guid, New Guid(oppExpId)))
                oReader = oData.ExecuteReader(sSQL, oParams, CommandType.Text, CommandBehavior.CloseConnection, 0)
                If oReader.Read Then
                    Return True
                Else
                    Return False
                End If
            End If

        Catch oEx As Exception
            Return False
        Finally
            If oReader IsNot Nothing Then
                oReader.Close()
                oReader.Dispose()
                oReader = Nothing
            End If
            ' Clean up memory references...
            If oData IsNot Nothing Then
                oData.ReleaseObjects()
                oData = Nothing
            End If
            oParams = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Hands the whole worksheet as one XML string to Opp_SaveTmpExpWorkSheet for this user,
    ''' opportunity and billing office; exceptions are rethrown as the same object.
    ''' </summary>
    Public Sub SaveTempData(ByVal gOpportunityId As Guid, ByVal gResourceId As Guid, ByVal gBillingOfficeId As Guid, ByVal sXML As String, ByVal iRowNum As Integer)

        Dim sSQL As String = String.Empty
        Dim oData As DBAccess = Nothing
        Dim oParams As New ArrayList

        Try
            oData = GetDataAccess()

            sSQL = "Opp_SaveTmpExpWorkSheet"

            oParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, gResourceId))
            oParams.Add(New CPDBParameter("@OpportunityId", DbType.Guid, gOpportunityId))
            oParams.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, gBillingOfficeId))
            oParams.Add(New CPDBParameter("@sXML", DbType.String, sXML))
            oData.ExecuteNonQuery(sSQL, oParams, CommandType.StoredProcedure, 0)

        Catch oEx As Exception

            Throw oEx
        Finally
            ' Clean up memory references...
            If oData IsNot Nothing Then
                oData.ReleaseObjects()
                oData = Nothing
            End If
            oParams = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Loads worksheet data through Opp_LoadExpenseWorkSheet. The position range and both flags go
    ''' straight to the procedure, so the tables that come back depend on it.
    ''' </summary>
    Public Function GetExpenseInfoFromGrid(ByVal gOpportunityId As Guid, ByVal gFPBillingOfficeId As Guid, _
            ByVal gResourceId As Guid, ByVal bOpportunityTotal As Boolean, ByVal bGetFiscalPeriods As Boolean, ByVal iStartPos As Integer, ByVal iEndPos As Integer) As DataSet
        Dim sSQL As String = String.Empty
        Dim oData As DBAccess = Nothing
        Dim oParams As New ArrayList
        Dim dsResourceInfo As Data.DataSet

        Try

            oData = GetDataAccess()

            sSQL = "Opp_LoadExpenseWorkSheet"

            oParams.Add(New CPDBParameter("@OpportunityId", DbType.Guid, gOpportunityId))
            oParams.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, gFPBillingOfficeId))
            oParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, gResourceId))
            oParams.Add(New CPDBParameter("@StartPosition", DbType.Int32, iStartPos))
            oParams.Add(New CPDBParameter("@EndPosition", DbType.Int32, iEndPos))
            oParams.Add(New CPDBParameter("@bOpportunityTotal", DbType.Boolean, bOpportunityTotal))
            oParams.Add(New CPDBParameter("@bGetFiscalPeriods", DbType.Boolean, bGetFiscalPeriods))

            dsResourceInfo = oData.ExecuteDataSet(sSQL, oParams, CommandType.StoredProcedure, _
             MissingSchemaAction.Add, 0)
            Return dsResourceInfo

        Catch oEx As Exception

            Throw oEx
        Finally
            ' Clean up memory references...
            If oData IsNot Nothing Then
                oData.ReleaseObjects()
                oData = Nothing
            End If
            oParams = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Runs Opp_DeleteTmpExpenseTables with the opportunity, expense and user ids; nothing is
    ''' returned, and failures are rethrown.
    ''' </summary>
    Public Sub DeleteOpportunityTmpTables(ByVal gOpportunityId As Guid, ByVal gOpportunityExpensesId As Guid, ByVal gUserId As Guid)
        Dim oData As DBAccess = Nothing
        Dim oParams As New ArrayList

        Try
            oData = GetDataAccess()

            oParams.Add(New CPDBParameter("@OpportunityId", DbType.Guid, gOpportunityId))
            oParams.Add(New CPDBParameter("@OpportunityExpensesId", DbType.Guid, gOpportunityExpensesId))
            oParams.Add(New CPDBParameter("@UserId", DbType.Guid, gUserId))

            oData.ExecuteNonQuery("Opp_DeleteTmpExpenseTables", _
             oParams, CommandType.StoredProcedure, _
             0)

        Catch oEx As Exception
            Throw oEx
        Finally
            ' Clean up memory references...
            If oData IsNot Nothing Then
                oData.ReleaseObjects()
                oData = Nothing
            End If
            oParams = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Returns StartDate and EndDate of the billing office's non-deleted fiscal periods whose range
    ''' covers the server's current day, as given by dbo.F_DropTime(GetDate()). On failure strError
    ''' receives the full exception text, not just the message.
    ''' </summary>
    Public Function GetCurrentFiscalDates(ByVal sBillingOfficeId As Guid, ByRef strError As String) As DataSet
        Dim sSql As String = String.Empty
        Dim oData As DBAccess = Nothing
        Dim oParams As New ArrayList
        Dim oDs As DataSet

        Try
            oData = GetDataAccess()

            sSql = "SELECT StartDate,EndDate From FiscalPeriod  WITH (NOLOCK) WHERE BillingOfficeid = ? " _
                   & "and Deleted = 0  AND StartDate<=dbo.F_DropTime(GetDate()) AND EndDate>=dbo.F_DropTime(GetDate())"

            oParams.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, sBillingOfficeId))

            oDs = oData.ExecuteDataSet(sSql, oParams, CommandType.Text, MissingSchemaAction.Add, 0)

        Catch oEx As Exception

            strError = oEx.ToString()
            Throw oEx

        Finally

            ' Clean up memory references...
            If oData IsNot Nothing Then
                oData.ReleaseObjects()
                oData = Nothing
            End If
            oParams = Nothing
        End Try

        Return oDs

    End Function

    ''' <summary>
    ''' True when the billing office has at least one non-deleted fiscal period whose range contains
    ''' dDate; Top 1 stops at the first match.
    ''' </summary>
    Public Function IsDateInFiscalPeriods(ByVal dDate As DateTime, ByVal gBillingOfficeId As Guid, ByRef strError As String) As Boolean

        Dim sSQL As String = String.Empty
        Dim oData As DBAccess = Nothing
        Dim oParams As New ArrayList
        Dim aReader As IDataReader = Nothing

        Try
            If Len(gBillingOfficeId.ToString) = 0 Then
                Return False
            Else
                oData = GetDataAccess()
                sSQL = "SELECT Top 1 FiscalPeriodId FROM FiscalPeriod WITH (NOLOCK) WHERE BillingOfficeId=? and Deleted=0 And StartDate<=? and EndDate>=? "

                oParams.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, gBillingOfficeId))
                oParams.Add(New CPDBParameter("@StartDate", DbType.Date, dDate))
                ' dDate fills both markers, giving StartDate<=dDate and EndDate>=dDate; both
                ' comparisons are inclusive, so the first and last day of a period also match.
                oParams.Add(New CPDBParameter("@EndDate", DbType.Date, dDate))

                aReader = oData.ExecuteReader(sSQL, oParams, CommandType.Text, _
                 CommandBehavior.CloseConnection, 0)
                If aReader.Read Then
                    Return True
                Else
                    Return False
                End If
            End If

        Catch oEx As Exception
            strError = "IsDateInFiscalPeriods --> " & oEx.Message.ToString
            Throw New Exception(strError, oEx.InnerException)
        Finally
            If aReader IsNot Nothing Then
                aReader.Close()
                aReader.Dispose()
                aReader = Nothing
            End If
            If oData IsNot Nothing Then
                oData.ReleaseObjects()
                oData = Nothing
            End If
            oParams = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the UserAction column of the working-table row for this opportunity, expense and
    ''' user; a table with no rows means there is no such row.
    ''' </summary>
    Public Function GetUserAction(ByVal gOpportunityExpenseId As Guid, ByVal gOpportunityId As Guid, ByVal gResourceId As Guid) As DataSet
        Dim sSql As String = String.Empty
        Dim oData As DBAccess = Nothing
        Dim oParams As New ArrayList
        Dim oDs As DataSet

        Try
            oData = GetDataAccess()

            sSql = "select UserAction from dbo.OpportunityWrkExpenses where opportunityId=? and OpportunityExpensesId=? and UserResourceId=? "

            oParams.Add(New CPDBParameter("@opportunityid", DbType.Guid, gOpportunityId))
            oParams.Add(New CPDBParameter("@OpportunityExpensesId", DbType.Guid, gOpportunityExpenseId))
            oParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, gResourceId))

            oDs = oData.ExecuteDataSet(sSql, oParams, CommandType.Text, MissingSchemaAction.Add, 0)

        Catch oEx As Exception

            Throw oEx

        Finally

            ' Clean up memory references...
            If oData IsNot Nothing Then
                oData.ReleaseObjects()
                oData = Nothing
            End If
            oParams = Nothing
        End Try

        Return oDs

    End Function


    ''' <summary>
    ''' Loads one saved expense into the properties. An empty Guid throws ArgumentException before
    ''' any database work. If no row matches, the properties stay as they were and True is still
    ''' returned; a database or conversion error returns False with strError set instead of
    ''' throwing.
    ''' </summary>
    Public Function GetOpportunityExpense(ByVal sOpportunityExpensesId As Guid, ByRef strError As String) As Boolean

        Dim sSql As String = String.Empty
        Dim oData As DBAccess = Nothing
        Dim oParams As New ArrayList
        Dim oReader As IDataReader = Nothing
        Dim isGet As Boolean = True

        If sOpportunityExpensesId.Equals(Guid.Empty) Then
            Throw New ArgumentException()
        End If
        Try

            sSql = "Select * From OpportunityExpenses WITH (NOLOCK) WHERE OpportunityExpensesId = ? "

            oData = GetDataAccess()
            oParams = New ArrayList()
            oParams.Add(New CPDBParameter("@OpportunityExpensesId", DbType.Guid, sOpportunityExpensesId))

            oReader = oData.ExecuteReader(sSql, oParams, CommandType.Text, _
             CommandBehavior.CloseConnection, 0)

            ' Only the first row returned is read.
            If oReader.Read Then
                OpportunityExpensesId = CType(oReader.Item(S_OpportunityExpensesId), Guid)
                OpportunityId = CType(oReader.Item(S_OpportunityId), Guid)
                Billable = oReader.Item(S_Billable)
                Capital = oReader.Item(S_Capital)
                CategoryId = CType(oReader.Item(S_CategoryId), Guid)
                ' A DBNull comment is skipped, so any Comments value already in the bag is kept.
                If oReader.Item(S_Comments) IsNot DBNull.Value Then
                    Comments = oReader.Item(S_Comments)
                End If
                ' DistributeEvenly, RowNum and UserAction are set to fixed values instead of being
                ' read, so the loaded row starts at position 1 with no action code.
                DistributeEvenly = False
                ExpenseDate = oReader.Item(S_ExpenseDate)
                ' CDec converts the stored numbers to Decimal, and the Double properties then
                ' convert them again.
                ExpenseMultiplier = CDec(oReader.Item(S_ExpenseMultiplier))
                ExpenseTypeId = CType(oReader.Item(S_ExpenseTypeId), Guid)
                ManualRecord = oReader.Item(S_ManualRecord)
                Quantity = CDec(oReader.Item(S_Quantity))
                RowNum = 1
                UnitCost = CDec(oReader.Item(S_UnitCost))
                UserAction = ""
            End If
        Catch oEx As Exception
            isGet = False
            strError = "GetOpportunityExpense --> " & oEx.Message
        Finally

            If oReader IsNot Nothing Then
                If Not (oReader.IsClosed) Then oReader.Close()
                oReader.Dispose()
                oReader = Nothing
            End If

            If oData IsNot Nothing Then
                oData.ReleaseObjects()
                oData = Nothing
            End If

        End Try

        Return isGet

    End Function

    ''' <summary>
    ''' Returns every saved expense row of the opportunity with all columns. An empty Guid throws
    ''' ArgumentException before the query, and failures rethrow with a prefixed message.
    ''' </summary>
    Public Function GetOpportunityExpenses(ByVal sOpportunityId As Guid, ByRef strError As String) As DataSet

        Dim sSql As String = String.Empty
        Dim oData As DBAccess = Nothing
        Dim oParams As New ArrayList
        Dim dsOpportunityExpense As New DataSet

        If sOpportunityId.Equals(Guid.Empty) Then
            Throw New ArgumentException()
        End If
        Try
            oData = GetDataAccess()
            sSql = "Select * From OpportunityExpenses WITH (NOLOCK) WHERE OpportunityId = ? "

            oParams = New ArrayList()
            oParams.Add(New CPDBParameter("@OpportunityId", DbType.Guid, sOpportunityId))
            dsOpportunityExpense = oData.ExecuteDataSet(sSql, oParams, CommandType.Text, MissingSchemaAction.Add, 0)

        Catch oEx As Exception
            strError = "GetOpportunityExpenses --> " & oEx.Message.ToString
            Throw New Exception(strError, oEx.InnerException)
        Finally

            If oData IsNot Nothing Then
                oData.ReleaseObjects()
                oData = Nothing
            End If

        End Try
        Return dsOpportunityExpense

    End Function

#End Region


End Class
End Namespace
