' Serves the expense API's lookup data as DataSets: cascading pick lists of customers,
' engagements, projects and associated tasks for a resource, plus fixed fees, currencies,
' stored-procedure entity lists and field metadata. The pick-list methods check their id strings,
' load a CSLA name-value list, flatten it into a List and let Csla.Data.ObjectAdapter build a
' single table from it. Each public method logs and records errors on a clone of the shared mCPEx.
' In Finally it copies the clone's errors back into mCPEx, writes the logs and disposes the clone.
' When an exception is caught, its error is recorded and the method's result is Nothing. A
' deserialization hook fills in members that arrive as Nothing.
Imports System.Data

Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.TimeExpense
Imports System.Data.SqlClient
Imports Albezo.CommonServices.Shared
Imports Albezo.CommonServices.Shared.NameValueLists
Imports System.Collections.Generic
Partial Public Class ApiExpense
    Inherits APIEntityBase
    Implements IExpenseBase


#Region " Private Variables "

#End Region

#Region " Get Customers "
    ''' <summary>
    ''' Get Customers
    ''' </summary>
    ''' <returns>Returns Customers</returns>
    Public Function GetCustomers(ByVal sResourceId As String, Optional ByVal sSearchString As String = "") As DataSet
        ' Work on a clone of the shared mCPEx so this call's source, logs and errors stay separate
        ' until Finally merges them back.
        Dim aCPEx As ApiException = mCPEx.Clone()
        aCPEx.SetSource(New System.Diagnostics.StackFrame)

        Dim internalDataSet As New DataSet

        aCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.AppTrace, "Get customer list.", "[GetCustomers]")
        Try
            aCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameters, sResourceId, "sResourceId: ")
            aCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameters, sSearchString, "sSearchString: ")

            ' An id that fails IsValidId is reported with code -7; should execution still reach
            ' New Guid below, a string not in GUID format throws a FormatException, which the
            ' Catch handles.
            If COMUtility.IsValidId(sResourceId, False) = False Then
                aCPEx.SetError(-7, "The ResourceId is not valid.", True, "")
            End If

            InitializeGlobalContext()

            ' A configured MaxSearchResult of 0 is replaced by 5000, and any other value is
            ' reduced by one, so 100 gives 99. CType to Int16 throws OverflowException above
            ' 32767, e.g. a setting of 40000, and the Catch handles it.
            Dim maxSearchResult As Int16 = CType(IIf(mCPCon.MaxSearchResult = 0, 5000, mCPCon.MaxSearchResult - 1), Int16)

            Dim oCustomerList As CustomerNameValueList = CustomerNameValueList.GetExpenseCustomerByResource(New Guid(sResourceId), sSearchString, maxSearchResult, True)

            ' The pairs are copied into a plain List, which is what Fill receives; each pair
            ' becomes one row of the first table.
            Dim oNameValuePairList As New List(Of Csla.NameValueListBase(Of Guid, String).NameValuePair)
            Dim oNameValuePair As Csla.NameValueListBase(Of Guid, String).NameValuePair
            For Each oNameValuePair In oCustomerList
                oNameValuePairList.Add(oNameValuePair)
            Next

            Dim objectAdapter As New Csla.Data.ObjectAdapter

            objectAdapter.Fill(internalDataSet, oNameValuePairList)

            ' Renaming by position relies on the adapter placing the pair's key column first and
            ' its value column second, so the Guid key becomes CustomerId and the text becomes
            ' Name.
            internalDataSet.Tables(0).Columns(0).ColumnName = "CustomerId"
            internalDataSet.Tables(0).Columns(1).ColumnName = "Name"

            ' Finally still runs before this value reaches the caller.
            Return internalDataSet

        Catch ex As Exception
            ' Assigning to the function name sets the value returned once the Catch finishes, so
            ' the caller gets Nothing rather than a partly built DataSet.
            GetCustomers = Nothing
            aCPEx.CopyError(ex, True)
        Finally
            ' Merge the clone's errors into mCPEx and write its logs on both the success and
            ' failure paths; the clone is disposed only after its errors have been copied.
            mCPEx.CopyError(aCPEx, False)
            mCPEx.WriteLogs(False)
            aCPEx.Dispose()

        End Try
    End Function
#End Region

#Region " Get Engagements "
    ''' <summary>
    ''' Get Engagements
    ''' </summary>
    ''' <returns>Returns Engagements</returns>
    Public Function GetEngagements(ByVal sResourceId As String, ByVal sCustomerId As String, Optional ByVal sSearchString As String = "") As DataSet

        Dim aCPEx As ApiException = mCPEx.Clone()
        aCPEx.SetSource(New System.Diagnostics.StackFrame)

        Dim internalDataSet As New DataSet
        Dim objectAdapter As New Csla.Data.ObjectAdapter
        Dim maxSearchResult As Int16
        ' Declared without a type, so result is Object and holds the list of anonymous rows built
        ' below.
        Dim result

        aCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.AppTrace, "Get engagement list.", "[GetEngagements]")
        Try
            aCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameters, sResourceId, "sResourceId:")
            aCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameters, sCustomerId, "sCustomerId:")
            aCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameters, sSearchString, "sSearchString:")

            If COMUtility.IsValidId(sResourceId, False) = False Then
                aCPEx.SetError(-7, "The ResourceId is not valid.", True, "")
            End If

            ' Both ids must pass; a bad CustomerId gets the same -7 code as a bad ResourceId, and
            ' only the message differs.
            If COMUtility.IsValidId(sCustomerId, False) = False Then
                aCPEx.SetError(-7, "The CustomerId is not valid.", True, "")
            End If

            InitializeGlobalContext()

            maxSearchResult = CType(IIf(mCPCon.MaxSearchResult = 0, 5000, mCPCon.MaxSearchResult - 1), Int16)

            Dim oEngaList As EngagementNameValueList = EngagementNameValueList.GetExpenseEngagement(New Guid(sResourceId), New Guid(sCustomerId), sSearchString, maxSearchResult, True)

            ' Projecting to an anonymous type gives the table its column names directly,
            ' EngagementId then Name, so no renaming by position is needed here.
            result = (From item In oEngaList _
                         Select item.Value.EngagementId, item.Value.Name).ToList

            objectAdapter.Fill(internalDataSet, result)

            Return internalDataSet

        Catch ex As Exception
            GetEngagements = Nothing
            aCPEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(aCPEx, False)
            mCPEx.WriteLogs(False)
            aCPEx.Dispose()

        End Try
    End Function
#End Region

#Region " Get Projects "
    ''' <summary>
    ''' Get Projects
    ''' </summary>
    ''' <returns>Returns Projects</returns>
    Public Function GetProjects(ByVal sResourceId As String, ByVal sEngagementId As String, Optional ByVal sSearchString As String = "") As DataSet

        Dim aCPEx As ApiException = mCPEx.Clone()
        aCPEx.SetSource(New System.Diagnostics.StackFrame)

        Dim internalDataSet As New DataSet
        Dim objectAdapter As New Csla.Data.ObjectAdapter
        Dim maxSearchResult As Int16
        Dim result

        aCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.AppTrace, "Get project list.", "[GetProjects]")
        Try
            aCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameters, sResourceId, "sResourceId:")
            aCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameters, sEngagementId, "sEngagementId:")
            aCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameters, sSearchString, "sSearchString:")

            If COMUtility.IsValidId(sResourceId, False) = False Then
                aCPEx.SetError(-7, "The ResourceId is not valid.", True, "")
            End If

            If COMUtility.IsValidId(sEngagementId, False) = False Then
                aCPEx.SetError(-7, "The EngagementId is not valid.", True, "")
            End If

            InitializeGlobalContext()

            maxSearchResult = CType(IIf(mCPCon.MaxSearchResult = 0, 5000, mCPCon.MaxSearchResult - 1), Int16)

            ' Unlike GetEngagements, this call takes the engagement id first and the resource id
            ' second.
            Dim oProjectList As ProjectNameForExpenseNameValueList = ProjectNameForExpenseNameValueList.GetExpenseProject(New Guid(sEngagementId), New Guid(sResourceId), sSearchString, maxSearchResult, True)

            ' The alias renames ProjectName so the output column is Name, matching the second
            ' column of the other pick lists.
            result = (From item In oProjectList _
                         Select item.Value.ProjectId, Name = item.Value.ProjectName).ToList

            objectAdapter.Fill(internalDataSet, result)

            Return internalDataSet

        Catch ex As Exception
            GetProjects = Nothing
            aCPEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(aCPEx, False)
            mCPEx.WriteLogs(False)
            aCPEx.Dispose()

        End Try
    End Function
#End Region

#Region " Get Associated Tasks "
    ''' <summary>
    ''' Get Associated Tasks
    ''' </summary>
    ''' <returns>Returns Associated Tasks</returns>
    Public Function GetAssociatedTasks(ByVal sResourceId As String, ByVal sProjectId As String, Optional ByVal sSearchString As String = "") As DataSet

        Dim aCPEx As ApiException = mCPEx.Clone()
        aCPEx.SetSource(New System.Diagnostics.StackFrame)

        Dim internalDataSet As New DataSet
        Dim objectAdapter As New Csla.Data.ObjectAdapter
        Dim maxSearchResult As Int16
        Dim result

        aCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.AppTrace, "Get associated task list.", "[GetAssociatedTasks]")
        Try
            aCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameters, sResourceId, "sResourceId:")
            aCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameters, sProjectId, "sProjectId:")
            aCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameters, sSearchString, "sSearchString:")

            If COMUtility.IsValidId(sResourceId, False) = False Then
                aCPEx.SetError(-7, "The ResourceId is not valid.", True, "")
            End If

            If COMUtility.IsValidId(sProjectId, False) = False Then
                aCPEx.SetError(-7, "The ProjectId is not valid.", True, "")
            End If

            InitializeGlobalContext()

            maxSearchResult = CType(IIf(mCPCon.MaxSearchResult = 0, 5000, mCPCon.MaxSearchResult - 1), Int16)

            ' This GetList call has no trailing True argument, unlike the customer, engagement and
            ' project lookups.
            Dim oOptList As ExpenseAssociatedTaskNameValueList = ExpenseAssociatedTaskNameValueList.GetList(New Guid(sResourceId), New Guid(sProjectId), sSearchString, maxSearchResult)

            ' Columns come out as TaskId and Name, taken from the anonymous type's property names.
            result = (From item In oOptList _
                         Select item.Value.TaskId, item.Value.Name).ToList

            objectAdapter.Fill(internalDataSet, result)

            Return internalDataSet

        Catch ex As Exception
            GetAssociatedTasks = Nothing
            aCPEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(aCPEx, False)
            mCPEx.WriteLogs(False)
            aCPEx.Dispose()

        End Try
    End Function
#End Region

#Region " Get FixedFees "
    ''' <summary>
    ''' Get FixedFees
    ''' </summary>
    ''' <returns>Returns FixedFees</returns>
    Public Function GetFixedFees(ByVal sEngagementId As String) As DataSet

        Dim aCPEx As ApiException = mCPEx.Clone()
        aCPEx.SetSource(New System.Diagnostics.StackFrame)

        Dim internalDataSet As New DataSet
        Dim ExpFFList As ExpenseFixedFeeNameValueList
        Dim oNameValuePairList As List(Of Csla.NameValueListBase(Of Guid, String).NameValuePair)
        Dim oNameValuePair As Csla.NameValueListBase(Of Guid, String).NameValuePair
        Dim objectAdapter As New Csla.Data.ObjectAdapter

        aCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.AppTrace, "Get fixedfee list.", "[GetFixedFees]")
        Try
            aCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameters, sEngagementId, "sEngagementId: ")

            If COMUtility.IsValidId(sEngagementId, False) = False Then
                aCPEx.SetError(-7, "The EngagementId is not valid.", True, "")
            End If

            ' The list is fetched by engagement alone, with no search string or result cap passed.
            ExpFFList = ExpenseFixedFeeNameValueList.GetList(New Guid(sEngagementId))

            oNameValuePairList = New List(Of Csla.NameValueListBase(Of Guid, String).NameValuePair)

            objectAdapter = New Csla.Data.ObjectAdapter

            For Each oNameValuePair In ExpFFList
                oNameValuePairList.Add(oNameValuePair)
            Next

            objectAdapter.Fill(internalDataSet, oNameValuePairList)

            ' Positional renaming again: the key column becomes FixedFeeID and the value column
            ' FixedFeeDescription.
            internalDataSet.Tables(0).Columns(0).ColumnName = "FixedFeeID"
            internalDataSet.Tables(0).Columns(1).ColumnName = "FixedFeeDescription"

            Return internalDataSet

        Catch ex As Exception
            GetFixedFees = Nothing
            aCPEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(aCPEx, False)
            mCPEx.WriteLogs(False)
            aCPEx.Dispose()

        End Try
    End Function
#End Region

#Region " Get Currency "
    ''' <summary>
    ''' Get Currency
    ''' </summary>
    ''' <returns>Returns Currency</returns>
    Public Function GetCurrency() As DataSet

        Dim aCPEx As ApiException = mCPEx.Clone()
        aCPEx.SetSource(New System.Diagnostics.StackFrame)

        Dim internalDataSet As New DataSet
        Dim CurrencyList As CurrencyNameValueList
        ' Currency pairs are keyed by String rather than Guid, so this list type differs from the
        ' other lookups.
        Dim oNameValuePairList As List(Of Csla.NameValueListBase(Of String, String).NameValuePair)
        Dim oNameValuePair As Csla.NameValueListBase(Of String, String).NameValuePair
        Dim objectAdapter As New Csla.Data.ObjectAdapter

        aCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.AppTrace, "Get currency list.", "[GetCurrency]")
        Try
            ' No id is taken or validated; the whole currency list is requested with the arguments
            ' Nothing and 0.
            CurrencyList = CurrencyNameValueList.GetCurrencies(Nothing, 0)

            oNameValuePairList = New List(Of Csla.NameValueListBase(Of String, String).NameValuePair)

            objectAdapter = New Csla.Data.ObjectAdapter

            For Each oNameValuePair In CurrencyList
                oNameValuePairList.Add(oNameValuePair)
            Next

            objectAdapter.Fill(internalDataSet, oNameValuePairList)

            ' The string key becomes Code and its text Description.
            internalDataSet.Tables(0).Columns(0).ColumnName = "Code"
            internalDataSet.Tables(0).Columns(1).ColumnName = "Description"

            Return internalDataSet

        Catch ex As Exception
            GetCurrency = Nothing
            aCPEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(aCPEx, False)
            mCPEx.WriteLogs(False)
            aCPEx.Dispose()

        End Try
    End Function
#End Region

#Region " Entity Lists Methods "
    ''' <summary>
    ''' Returns whatever tables API_ExpenseGetAllEntityLists yields for the resource. Because
    ''' dataSet starts as Nothing, a failure before executeDataSet completes leaves the result
    ''' Nothing.
    ''' </summary>
    Public Function GetAllEntityLists() As DataSet

        Dim aCPEx As ApiException = mCPEx.Clone()
        aCPEx.SetSource(New System.Diagnostics.StackFrame)

        Dim dataSet As DataSet = Nothing, aparams As ArrayList
        Dim apiLook As ApiLookup = Nothing

        Try

            apiLook = New ApiLookup
            ' The helper runs its query over this object's connection, mCPCon.
            apiLook.CPConnection = mCPCon

            aparams = New ArrayList
            ' VB's Trim turns Nothing into an empty string, so a missing, empty or all-blank
            ' Resource.Id falls back to the connection's AlbezoUserId.
            If Trim(Resource.Id).Length = 0 Then
                aparams.Add(New CPDBParameter("@ResourceId", DbType.String, mCPCon.AlbezoUserId))
            Else
                aparams.Add(New CPDBParameter("@ResourceId", DbType.String, Resource.Id))
            End If

            ' Called as a stored procedure with the single @ResourceId parameter, passed as a
            ' string.
            dataSet = apiLook.executeDataSet("API_ExpenseGetAllEntityLists", aparams, CommandType.StoredProcedure)

        Catch ex As Exception
            aCPEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(aCPEx, False)
            mCPEx.WriteLogs(False)
            aCPEx.Dispose()
            ' Only the local reference is cleared here.
            If apiLook IsNot Nothing Then
                apiLook = Nothing
            End If
        End Try

        ' Placed after the Try block, so it runs on both paths and returns either the procedure's
        ' tables or Nothing.
        Return dataSet
    End Function

    ''' <summary>
    ''' Asks the lookup helper for the mandatory fields of the fixed entity name Expense; the
    ''' parameter log records that name under the label sEntity.
    ''' </summary>
    Public Function GetMetadataMandatoryEntityFields() As DataSet

        Dim aCPEx As ApiException = mCPEx.Clone()
        aCPEx.SetSource(New System.Diagnostics.StackFrame)

        Dim dataSet As DataSet = Nothing
        Dim apiLook As ApiLookup = Nothing

        aCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.AppTrace, "Get Mandatory fields.", "[Expense.GetMetadataMandatoryEntityFields]")
        Try
            aCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameters, "Expense", "sEntity: ")

            apiLook = New ApiLookup
            apiLook.CPConnection = mCPCon

            dataSet = apiLook.GetMetadataMandatoryEntityFields("Expense")

        Catch ex As Exception
            aCPEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(aCPEx, False)
            mCPEx.WriteLogs(False)
            aCPEx.Dispose()
            If apiLook IsNot Nothing Then
                apiLook = Nothing
            End If
        End Try

        Return dataSet
    End Function

    ''' <summary>
    ''' Same flow as GetMetadataMandatoryEntityFields, but it returns the fields marked hidden for
    ''' Expense.
    ''' </summary>
    Public Function GetMetadataHiddenEntityFields() As DataSet

        Dim aCPEx As ApiException = mCPEx.Clone()
        aCPEx.SetSource(New System.Diagnostics.StackFrame)

        Dim dataSet As DataSet = Nothing
        Dim apiLook As ApiLookup = Nothing

        aCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.AppTrace, "Get Hidden fields.", "[Expense.GetMetadataHiddenEntityFields]")
        Try
            aCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameters, "Expense", "sEntity: ")

            apiLook = New ApiLookup
            apiLook.CPConnection = mCPCon

            dataSet = apiLook.GetMetadataHiddenEntityFields("Expense")

        Catch ex As Exception
            aCPEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(aCPEx, False)
            mCPEx.WriteLogs(False)
            aCPEx.Dispose()
            If apiLook IsNot Nothing Then
                apiLook = Nothing
            End If
        End Try

        Return dataSet
    End Function

    Public Function GetAllWorkCategoriesAndWorkCodes() As DataSet

        Dim aCPEx As ApiException = mCPEx.Clone()
        aCPEx.SetSource(New System.Diagnostics.StackFrame)

        Dim dataSet As DataSet = Nothing, aparams As ArrayList
        Dim apiLook As ApiLookup = Nothing

        Try

            apiLook = New ApiLookup
            apiLook.CPConnection = mCPCon

            aparams = New ArrayList
            ' A missing or blank Resource.Id falls back to AlbezoUserId, the same rule as in
            ' GetAllEntityLists.
            If Trim(Resource.Id).Length = 0 Then
                aparams.Add(New CPDBParameter("@ResourceId", DbType.String, mCPCon.AlbezoUserId))
            Else
                aparams.Add(New CPDBParameter("@ResourceId", DbType.String, Resource.Id))
            End If

            dataSet = apiLook.executeDataSet("API_ExpenseGetAllWorkCategoriesAndWorkCodes", aparams, CommandType.StoredProcedure)

        Catch ex As Exception
            aCPEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(aCPEx, False)
            mCPEx.WriteLogs(False)
            aCPEx.Dispose()
            If apiLook IsNot Nothing Then
                apiLook = Nothing
            End If
        End Try

        Return dataSet
    End Function

    ''' <summary>
    ''' Same flow again, running API_ExpenseGetAllWorkLocGroupsAndWorkLocs for the resource.
    ''' </summary>
    Public Function GetAllWorkLocGroupsAndWorkLocs() As DataSet

        Dim aCPEx As ApiException = mCPEx.Clone()
        aCPEx.SetSource(New System.Diagnostics.StackFrame)

        Dim dataSet As DataSet = Nothing, aparams As ArrayList
        Dim apiLook As ApiLookup = Nothing

        Try

            apiLook = New ApiLookup
            apiLook.CPConnection = mCPCon

            aparams = New ArrayList
            ' A missing or blank Resource.Id falls back to AlbezoUserId, the same rule as in
            ' GetAllEntityLists.
            If Trim(Resource.Id).Length = 0 Then
                aparams.Add(New CPDBParameter("@ResourceId", DbType.String, mCPCon.AlbezoUserId))
            Else
                aparams.Add(New CPDBParameter("@ResourceId", DbType.String, Resource.Id))
            End If

            dataSet = apiLook.executeDataSet("API_ExpenseGetAllWorkLocGroupsAndWorkLocs", aparams, CommandType.StoredProcedure)

        Catch ex As Exception
            aCPEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(aCPEx, False)
            mCPEx.WriteLogs(False)
            aCPEx.Dispose()
            If apiLook IsNot Nothing Then
                apiLook = Nothing
            End If
        End Try

        Return dataSet
    End Function
#End Region

    ''' <summary>
    ''' Runs after the object is deserialized and replaces any member here that is Nothing with an
    ''' empty Signature or String.Empty, so right after deserialization none of them is Nothing.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserialized()>
    Private Sub OnDeserialized(context As System.Runtime.Serialization.StreamingContext)
        ' Each Signature gets its own new instance, so _CreatedBy and _UpdatedBy never share one
        ' object after this fill-in.
        If Me._CreatedBy Is Nothing Then 'BR45735
            Me._CreatedBy = New Signature()
        End If
        If Me._UpdatedBy Is Nothing Then
            Me._UpdatedBy = New Signature()
        End If
        ' The string members Description, ExpenseId, ChangeReason and sxmlUDF all follow the same
        ' rule and default to String.Empty.
        If Me.Description Is Nothing Then 'BR34283
            Me.Description = String.Empty
        End If
        If Me.ExpenseId Is Nothing Then 'BR36388
            Me.ExpenseId = String.Empty
        End If
        If Me.ChangeReason Is Nothing Then
            Me.ChangeReason = String.Empty
        End If
        If Me.sxmlUDF Is Nothing Then  'TFS64868
            Me.sxmlUDF = String.Empty
        End If
    End Sub

End Class
