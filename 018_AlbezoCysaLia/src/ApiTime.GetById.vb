' Reads time records in four ways. GetById loads one record through the business-layer entity and
' copies its fields onto this object's properties and the mCPVars property bag. The three list
' methods return DataSets, built either from business-layer lists passed through ObjectAdapter or
' from parameterized SQL. Each method clones mCPEx into a local ApiException at entry and records
' errors on that copy, then in Finally copies it back into mCPEx and writes logs, so callers read
' the outcome from mCPEx. GetById returns an integer code, while the list methods return Nothing
' on failure.
Imports System.Diagnostics
Imports System.Linq
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Shared.NameValueLists
Imports Albezo.BusinessServices.Timesheet
Imports Csla.Data
Imports Albezo.CysaLia.COMUtility
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices.BO

Partial Public Class ApiTime
    Inherits APIEntityBase
    Implements ITimeBase


#Region " Declaration "


#End Region

#Region " Methods "

#Region "** CRUD Methods **"

    ''' <summary>
    ''' Returns 0 on success, -7 when IsValidId rejects the id, -10 when the record is missing (from
    ''' Exists or a RecordNotFoundException raised by the data portal), and -1 for any other
    ''' exception.
    ''' </summary>
    Public Overrides Function GetById(Optional ByVal sId As String = "") As Integer
        Dim oSt As New StackFrame
        Dim iErr As Integer = 0
        ' Errors gathered on this clone are merged back into mCPEx only in Finally, so nothing
        ' here reaches the shared object until the method ends.
        Dim oExcept As ApiException = mCPEx.Clone
        oExcept.SetSource(New StackFrame)
        Try
            InitializeGlobalContext()
            oExcept.SetLogs(CPLogLevelType.Debug, sId, "[sId]:")
            ' An empty argument reloads the record this object already holds; if TimeId is also
            ' Nothing, the empty string goes on to IsValidId.
            If sId = String.Empty AndAlso Not TimeId Is Nothing Then sId = Me.TimeId
            validateConnection()
            If COMUtility.IsValidId(sId, True) Then

                'Does record Exists.
                If Not Exists(sId) Then
                    iErr = -10
                    ' Sets -10 on mCPEx but does not leave the method, so GetTimeById below still
                    ' runs with the same id.
                    mCPEx.SetError(iErr, "Time: " & sId & " does not exist", True, "")
                End If

                ' Create the underlying Time Entity object.
                _oTime = TimeEntity.GetTimeById(New Guid(sId))
                Me.TimeId = _oTime.TimeId.ToString
                ' Null adjusted hours become 0, so a record with no adjustment reads as 0D rather
                ' than Nothing.
                Me.AdjustedOvertimeHours = CType(IIf(_oTime.AdjustedOvertimeHours Is Nothing, 0, _oTime.AdjustedOvertimeHours), Decimal)
                Me.AdjustedRegularHours = CType(IIf(_oTime.AdjustedRegularHours Is Nothing, 0, _oTime.AdjustedRegularHours), Decimal)
                Me.AdjustmentStatus = _oTime.AdjustmentStatus
                Me.AdjustmentTimeParent = _oTime.AdjustmentTimeParent.ToString

                Me.AdjustmentTimeStatus = _oTime.AdjustmentTimeStatus
                ' Billable, Editable and FedAudit go into the mCPVars bag typed as DbType.Boolean
                ' instead of typed properties; Billable and Editable are passed as text through
                ' ToString, and FedAudit is passed as the raw value.
                mCPVars.SetProperty("Billable", DbType.Boolean, _oTime.Billable.ToString, "", "", False)
                ' Each Identity is built from id, name and alternate name; Customer, Engagement
                ' and Project read their id from the .Id of a composite field.
                mCPVars.SetProperty("BookedByResource", New Identity(_oTime.BookedByID.ToString, _oTime.BookedByName, _oTime.BookedByAltName), "", "")
                mCPVars.SetProperty("Customer", New Identity(_oTime.CustomerId.Id.ToString, _oTime.CustomerId.Name, _oTime.CustomerId.AlternateName), "", "")
                ' The signature keeps only the date part of CreatedOn, while the CreatedOn
                ' property keeps the full value.
                Me.CreatedBy = New Signature(_oTime.CreatedBy.ToString, _oTime.CreatedByName, _oTime.CreatedByAltName, _oTime.CreatedOn.Date)
                Me.CreatedOn = _oTime.CreatedOn
                Me.UpdatedBy = New Signature(_oTime.UpdatedBy.ToString, _oTime.UpdatedByName, _oTime.UpdatedByAltName, _oTime.UpdatedOn.Date)
                Me.UpdatedOn = _oTime.UpdatedOn
                Me.Description = _oTime.Description
                mCPVars.SetProperty("Editable", DbType.Boolean, _oTime.Editable.ToString, "", "", False)
                mCPVars.SetProperty("Engagement", New Identity(_oTime.EngagementId.Id.ToString, _oTime.EngagementId.Name, _oTime.EngagementId.AlternateName), "", "")
                ' Because IIf evaluates both arguments, GetTimeHistory runs for every record;
                ' FedAudit only decides whether its output or an empty string is kept.
                Me.HistoryComments = CType(IIf(_oTime.FedAudit, Albezo.BusinessServices.Timesheet.TimesheetCommand.GetTimeHistory(_oTime.TimeId, "Comment: ").OutputField, String.Empty), String)
                ' The PNDH overtime and regular fields feed the unadjusted hour properties; the
                ' adjusted ones were set above.
                Me.OvertimeHours = _oTime.PNDHOverTime
                mCPVars.SetProperty("Project", New Identity(_oTime.ProjectId.Id.ToString, _oTime.ProjectId.Name, _oTime.ProjectId.AlternateName), "", "")
                Me.RegularHours = _oTime.PNDHRegularTime
                Me.Resource = New Identity(_oTime.ResourceID.ToString, _oTime.ResourceName, _oTime.ResourceAltName)
                Me.StartTime = _oTime.StartTime
                ' Task, the time codes and the work fields use the two-argument Identity, with no
                ' alternate name.
                Me.Task = New Identity(_oTime.TaskId.Id.ToString, _oTime.TaskId.Name)
                Me.TimeCode1 = New Identity(_oTime.TimeCode1Id.ToString, _oTime.TimeCode1Id.Name)
                Me.TimeCode2 = New Identity(_oTime.TimeCode2Id.ToString, _oTime.TimeCode2Id.Name)
                Me.TimeCode3 = New Identity(_oTime.TimeCode3Id.ToString, _oTime.TimeCode3Id.Name)
                Me.TimeDate = _oTime.TimeDate
                Me.WorkCode = New Identity(_oTime.WorkCodeId.Id.ToString, _oTime.WorkCodeId.Name)
                Me.WorkCodeCategory = New Identity(_oTime.WorkcodeCategoryId.Id.ToString, _oTime.WorkcodeCategoryId.Name)
                Me.WorkLocation = New Identity(_oTime.WorkLocationId.Id.ToString, _oTime.WorkLocationId.Name)
                Me.WorkLocationGroup = New Identity(_oTime.WorkLocationGroupId.Id.ToString, _oTime.WorkLocationGroupId.Name)
                mCPVars.SetProperty("FedAudit", DbType.Boolean, _oTime.FedAudit, "", "", False)
            Else
                ' An invalid id skips the load completely, and the -7 is written straight to
                ' mCPEx.
                iErr = -7
                mCPEx.SetError(iErr, "", False, "")
            End If

        Catch oEx As Csla.DataPortalException When TypeOf oEx.BusinessException Is RecordNotFoundException
            iErr = -10
            oExcept.SetError(-10, oEx.BusinessException.Message, False, "")

        Catch oEx As Csla.DataPortalException
            iErr = -1
            oExcept.CopyError(oEx, False)

        Catch oEx As Exception
            iErr = -1
            oExcept.CopyError(oEx, True)

        Finally
            ' Any nonzero iErr counts as True, so for -10 mCPEx gets SetError(-10) before the
            ' local clone's details are copied over it.
            If iErr Then mCPEx.SetError(iErr, "", False, "")
            mCPEx.CopyError(oExcept, False)
            oExcept.WriteLogs(False)
            oExcept = Nothing
        End Try

        Return iErr

    End Function


    ''' <summary>
    ''' Gets one resource's time entries between two dates from TimesheetEntity.GetTimesheet and
    ''' projects each entry into a flat anonymous row, which ObjectAdapter then turns into a DataSet
    ''' table.
    ''' </summary>
    Public Function GetTimeByRes(ByVal sResourceId As String, ByVal daStartDate As Date, ByVal daEndDate As Date) As DataSet

        Dim oExcept As ApiException = mCPEx.Clone
        oExcept.SetSource(New StackFrame)

        Dim iErr As Integer = 0

        Dim oDS As New DataSet
        Dim oAdapter As New ObjectAdapter
        Dim oList As TimeEntityList

        Dim oRows As Object = Nothing

        GetTimeByRes = Nothing

        Try
            InitializeGlobalContext()

            ' Records -7 without returning, so GetTimesheet below still runs with the given
            ' values.
            If Not COMUtility.IsValidId(sResourceId, False) Or Not IsDate(daStartDate) Or Not IsDate(daEndDate) Then
                iErr = -7
                oExcept.SetError(iErr, "Parameters are missing or incorrect", True, "")
            End If

            oList = TimesheetEntity.GetTimesheet(New Guid(sResourceId), daStartDate, daEndDate, Guid.Empty, True, True).Times
            ' The anonymous member names become column names in the filled table; StartTime is
            ' taken as its DBValue, and the composite ids are reduced to their .Id.
            oRows = (From item In oList Select _
                 TimeId = item.TimeId, TaskId = item.TaskId.Id, _
                 ResourceId = item.ResourceID, Description = item.Description, _
                 TimeDate = item.TimeDate, StartTime = item.StartTime.DBValue, BookedByResourceId = item.BookedByID, _
                 RegularHours = item.PNDHRegularTime, OvertimeHours = item.PNDHOverTime, _
                 TimeCode1 = item.TimeCode1Id.Id, TimeCode2 = item.TimeCode2Id.Id, TimeCode3 = item.TimeCode3Id.Id).ToList()

            oAdapter.Fill(oDS, oRows)


            Return oDS

        Catch oEx As Exception
            ' Any failure, including a bad GUID in sResourceId, gives Nothing to the caller and
            ' the exception details in mCPEx.
            GetTimeByRes = Nothing
            oExcept.CopyError(oEx, True)

        Finally
            mCPEx.CopyError(oExcept, False)
            oExcept.WriteLogs(False)
            oExcept = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Queries the Time table directly for one task between two dates, leaving out rows with
    ''' InvoiceStatus 3 and ordering by resource, then date.
    ''' </summary>
    Public Function GetTimeByTask(ByVal sTaskId As String, ByVal daStartDate As Date, ByVal daEndDate As Date) As DataSet

        Dim oExcept As ApiException = mCPEx.Clone
        oExcept.SetSource(New StackFrame)

        Dim oAccess As DBAccess = Nothing
        Dim sSQL As String
        Dim oParams As New ArrayList
        Dim iErr As Short = 0
        Dim oDS As New DataSet

        GetTimeByTask = Nothing

        Try
            If Not Albezo.CommonServices.Utility.IsValidId(sTaskId, False) Or Not IsDate(daStartDate) Or Not IsDate(daEndDate) Then
                iErr = -7
                oExcept.SetError(iErr, "Parameters are missing or incorrect", True, "")
            End If

            validateConnection()

            ' The ? placeholders are positional, so oParams must be added in the order TaskId,
            ' StartDate, EndDate; BETWEEN includes both end dates.
            sSQL = " SELECT TimeId, TaskId, ResourceId, Description, TimeDate, StartTime, BookedByResourceId, RegularHours, " _
                    & "OvertimeHours, TimeCode1, TimeCode2, TimeCode3, AdjustmentStatus, AdjustmentTimeStatus, AdjustmentTimeParent, " _
                    & "AdjustedRegularHours, AdjustedOvertimeHours, WorkLocationGroupId, WorkLocationId, WorkCodeCategoryId, " _
                    & "WorkCodeId, CreatedBy, CreatedOn FROM Time WITH (NOLOCK)  WHERE TaskId = ? AND (TimeDate BETWEEN ? AND ?) " _
                    & "AND InvoiceStatus <> 3 ORDER BY ResourceId, TimeDate"

            ' A new DBAccess is opened on the connection string of mCPCon and released in Finally.
            oAccess = New DBAccess(mCPCon.ConnectionString, "SqlClient")
            oParams.Add(New CPDBParameter("@TaskId", DbType.String, sTaskId, ParameterDirection.Input))
            oParams.Add(New CPDBParameter("@StartDate", DbType.Date, daStartDate, ParameterDirection.Input))
            oParams.Add(New CPDBParameter("@EndDate", DbType.Date, daEndDate, ParameterDirection.Input))

            oDS = oAccess.ExecuteDataSet(sSQL, oParams, CommandType.Text, MissingSchemaAction.Add, 0)

            ' A nonzero row count counts as True; an empty result is reported as -10 and gives
            ' Nothing rather than an empty DataSet.
            If oDS.Tables(0).Rows.Count Then
                Return oDS
            Else
                iErr = -10
                oExcept.SetError(iErr, "The records are not found", False, "")
                Return Nothing
            End If

        Catch oEx As Exception
            oExcept.CopyError(oEx, True)
            Return Nothing

        Finally
            mCPEx.CopyError(oExcept, False)
            ' Here the logs are written from mCPEx after the merge, and the local clone is
            ' disposed.
            mCPEx.WriteLogs(False)
            oExcept.Dispose()

            If Not oAccess Is Nothing Then
                oAccess.ReleaseObjects()
            End If

            oParams = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Returns only TimeId values for all resources in the period, excluding InvoiceStatus 3,
    ''' through ApiLookup on the shared connection, capped at 5000 rows.
    ''' </summary>
    Public Function GetTimeIdsWithinPeriod(ByVal daStartDate As Date, ByVal daEndDate As Date) As DataSet

        Dim oExcept As ApiException = mCPEx.Clone
        oExcept.SetSource(New StackFrame)

        Dim sSQL As String
        Dim oParams As New ArrayList
        Dim oLookup As New ApiLookup
        Dim oDS As New DataSet
        Dim iErr As Integer = 0

        Try
            ' check parameters
            If Not IsDate(daStartDate) Or Not IsDate(daEndDate) Then
                iErr = -7
                oExcept.SetError(iErr, "Parameters are missing or incorrect", True, "")
            End If

            validateConnection()

            sSQL = "SELECT T.TimeId FROM Time T WITH (NOLOCK)  WHERE (T.TimeDate BETWEEN ? AND ?) AND T.InvoiceStatus <> 3 ORDER BY T.TimeDate, T.ResourceId"

            oParams.Add(New CPDBParameter("@StartDate", DbType.Date, daStartDate))
            oParams.Add(New CPDBParameter("@EndDate", DbType.Date, daEndDate))

            oLookup.CPConnection = mCPCon
            oDS = oLookup.executeDataSet(sSQL, oParams, CommandType.Text)

            If Not oDS Is Nothing Then
                If oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows.Count > 0 Then
                    ' For example, 5000 rows are returned, while 5001 rows give -514 and Nothing.
                    If oDS.Tables(0).Rows.Count <= 5000 Then
                        Return oDS
                    Else
                        iErr = -514
                        oExcept.SetError(iErr, "Two many time records selected, please narrow the period.", False, "")
                        Return Nothing
                    End If
                End If
            End If

            ' Reached when the lookup gives Nothing, a DataSet with no tables, or a first table
            ' with no rows.
            iErr = -10
            oExcept.SetError(iErr, "The records are not found", False, "")
            Return Nothing

        Catch oEx As Exception
            GetTimeIdsWithinPeriod = Nothing

            oExcept.CopyError(oEx, True)
        Finally
            mCPEx.CopyError(oExcept, False)
            oExcept.WriteLogs(False)
            oExcept = Nothing
        End Try

    End Function

    ''' CPD-2932 
    ''' Adding tasks within the date period provided
    Public Function GetTasksWithinPeriod(ByVal daStartDate As Date, ByVal daEndDate As Date) As DataSet
        ' Like GetTimeByRes, the errors are gathered on a local clone and merged into mCPEx in
        ' Finally.
        Dim oExcept As ApiException = mCPEx.Clone
        oExcept.SetSource(New StackFrame)

        Dim iErr As Integer = 0

        Dim oDS As New DataSet
        Dim oAdapter As New ObjectAdapter
        Dim oList As TaskNameValueList

        Dim oRows As Object = Nothing

        GetTasksWithinPeriod = Nothing

        Try
            InitializeGlobalContext()

            If Not IsDate(daStartDate) Or Not IsDate(daEndDate) Then
                iErr = -7
                oExcept.SetError(iErr, "Parameters are missing or incorrect", True, "")
            End If

            ' The list is read through the business layer, so no validateConnection call is made
            ' here, only InitializeGlobalContext above.
            oList = TaskNameValueList.GetTasksWithinPeriod(daStartDate, daEndDate)
            ' Each Key and Value pair becomes a row with TaskId and TaskName columns in the filled
            ' table.
            oRows = (From item In oList Select _
                 TaskId = item.Key, TaskName = item.Value).ToList()

            oAdapter.Fill(oDS, oRows)
            Return oDS
        Catch oEx As Exception
            GetTasksWithinPeriod = Nothing

            oExcept.CopyError(oEx, True)
        Finally
            mCPEx.CopyError(oExcept, False)
            oExcept.WriteLogs(False)
            oExcept = Nothing
        End Try
    End Function

#End Region


#End Region

End Class
