Option Strict Off
Option Explicit On

Imports Albezo.CommonServices.DataAccess
Imports Albezo.Base.BusinessBase
Imports Albezo.BusinessServices.Request
Imports Albezo.Base.UIBase

Partial Public Class ApiRequest
    Inherits APIBase
    Implements Base.BusinessBase.IRequestBase

#Region "Private Methods"

    ''' <summary>
    ''' Every new instance starts from initial, as the other API objects do.
    ''' </summary>
    Public Sub New()
        ' Base construction runs before initial fills in the members. GetByXML relies on this: it
        ' creates a fresh ApiRequest, so initial gives that object its own new connection, and
        ' then GetByXML replaces it with the caller's mCPCon.
        MyBase.New()
        Call initial()
    End Sub

    ''' <summary>
    ''' Shadows hides any base member named initial, so the call from New binds to this version. An
    ''' existing mCPVars is reused rather than replaced, so entries already on it are extended by
    ''' the calls below and not discarded.
    ''' </summary>
    Private Shadows Sub initial()
        If mCPVars Is Nothing Then
            mCPVars = New CPVariable
        End If

        ' Cleared here; getHistory, getRequestDemand, getRequestId and getRequestProject each set
        ' it to Select when they run.
        _Action = Nothing

        ' Each instance gets its own ApiConnection; code that works on a shared session assigns
        ' CPConnection afterwards, as GetByXML does with mCPCon.
        mCPCon = New ApiConnection

#Region "Variables list"
        ' Each entry registers a property name, a second name, an XML element name and a DbType.
        ' The third argument matches the element names GetByXML switches on, e.g. "Cause" pairs
        ' with "cause" and "sxmlUDF" with "udf".
        mCPVars.SetMetadata("BypassMetadataCheck", String.Empty, "bypassmetadatacheck", DbType.String)
        mCPVars.SetMetadata("CreatedById", String.Empty, "createdby", DbType.Guid)
        mCPVars.SetMetadata("CreatedOn", String.Empty, "createdon", DbType.Date)
        ' These entries pass an empty element name, so they have no XML element of their own,
        ' unlike the id and date entries around them.
        mCPVars.SetMetadata("CreatedByName", String.Empty, String.Empty, DbType.String)
        mCPVars.SetMetadata("CreatedByAlternateName", String.Empty, String.Empty, DbType.String)
        mCPVars.SetMetadata("UpdatedById", String.Empty, "updatedby", DbType.Guid)
        mCPVars.SetMetadata("UpdatedByName", String.Empty, String.Empty, DbType.String)
        mCPVars.SetMetadata("UpdatedByAlternateName", String.Empty, String.Empty, DbType.String)
        mCPVars.SetMetadata("UpdatedOn", String.Empty, "updatedon", DbType.Date)
        mCPVars.SetMetadata("Assignment", "Assignment", "assignment", DbType.Object)
        mCPVars.SetMetadata("Category", "Category", "category", DbType.Object)
        mCPVars.SetMetadata("Cause", "Reason", "cause", DbType.String)
        mCPVars.SetMetadata("Customer", "Customer", "customer", DbType.Object)
        mCPVars.SetMetadata("DateRequired", "DateRequired", "daterequired", DbType.Date)
        mCPVars.SetMetadata("Deleted", String.Empty, "deleted", DbType.Boolean)
        mCPVars.SetMetadata("Description", "ShortDescription", "description", DbType.String)
        mCPVars.SetMetadata("Details", "Details", "details", DbType.String)
        mCPVars.SetMetadata("Engagement", "Engagement", "engagement", DbType.Object)
        mCPVars.SetMetadata("EstimatedHours", "EstEffortHrs", "estimatedhours", DbType.Double)
        mCPVars.SetMetadata("ExpenseCost", "EstOtherCosts", "expensecost", DbType.Double)
        mCPVars.SetMetadata("HelpDesk", "SupportDesk", "helpdesk", DbType.Object)
        mCPVars.SetMetadata("History", String.Empty, "history", DbType.String)
        mCPVars.SetMetadata("HistoryUpdate", "RequestUpdate", "historyupdate", DbType.String)
        mCPVars.SetMetadata("Initiator", "Initiator", "initiator", DbType.Object)
        mCPVars.SetMetadata("ParentRequest", "OriginatRequest", "parentrequest", DbType.Object)
        mCPVars.SetMetadata("Priority", "RequestPriority", "priority", DbType.Object)
        mCPVars.SetMetadata("Product", "Product", "product", DbType.Object)
        mCPVars.SetMetadata("Project", "Project", "project", DbType.Object)
        mCPVars.SetMetadata("PublicComment", "ClientPortal", "publiccomment", DbType.Boolean)
        mCPVars.SetMetadata("Quantity", "Quantity", "quantity", DbType.Int32)
        mCPVars.SetMetadata("ReferenceNumber", "RefeNumber", "referencenumber", DbType.String)
        mCPVars.SetMetadata("RequestId", String.Empty, "requestid", DbType.Guid)
        mCPVars.SetMetadata("RequestNumber", String.Empty, "requestnumber", DbType.String)
        mCPVars.SetMetadata("RequestType", "Type", "requesttype", DbType.Object)
        mCPVars.SetMetadata("ResourceOrQueue", String.Empty, "resourceorqueue", DbType.Boolean)
        mCPVars.SetMetadata("Responsible", "Responsible", "responsible", DbType.Object)
        mCPVars.SetMetadata("ServicesCost", "EstServCosts", "servicescost", DbType.Double)
        mCPVars.SetMetadata("ProductCost", "EstSystemCost", "productcost", DbType.Double)
        mCPVars.SetMetadata("Solution", "Resolution", "solution", DbType.String)
        mCPVars.SetMetadata("Status", "Status", "status", DbType.String)
        mCPVars.SetMetadata("SubCategory", "SubCategory", "subcategory", DbType.Object)
        mCPVars.SetMetadata("Suspend", "Suspended", "suspend", DbType.Boolean)
        mCPVars.SetMetadata("ReqDemandNecessary", String.Empty, "reqdemandnecessary", DbType.Boolean)
        mCPVars.SetMetadata("CreatedTimeZone", String.Empty, "createdtimezone", DbType.String)
        mCPVars.SetMetadata("ByPassWorkflow", String.Empty, "bypassworkflow", DbType.Boolean)
        mCPVars.SetMetadata("RequestDemand", String.Empty, "requestdemand", DbType.String)
        mCPVars.SetMetadata("sxmlUDF", String.Empty, "udf", DbType.String)
#End Region

        ' IsLocked uses this _oLookup field; CheckIfResource declares a local lookup of the same
        ' name instead of using it.
        _oRequestDemand = New ApiRequestDemand
        _oLookup = New ApiLookup
        _oMetaData = New ApiMetadata

        ' Strings start as empty strings rather than Nothing, so code that reads Length or
        ' compares against String.Empty, as GetByXML does with RequestId, gets an empty value
        ' instead of an exception.
        Me.RequestId = String.Empty
        Me.Cause = String.Empty
        Me.Description = String.Empty
        Me.Details = String.Empty
        Me.Solution = String.Empty
        Me.ReferenceNumber = String.Empty
        Me.History = String.Empty
        Me.HistoryUpdate = String.Empty
        Me.Deleted = False
        Me.Suspend = False
        Me.HistoryUpdate = String.Empty
        Me.Status = String.Empty
        _dsOrigWorkflow = New DataSet
        ' Every Identity group starts from a parameterless Identity except Responsible, which is
        ' built from _NULLGUID, so its Id does not start at the default.
        Me.Assignment = New Identity
        Me.Category = New Identity
        Me.Customer = New Identity
        Me.Engagement = New Identity
        Me.HelpDesk = New Identity
        Me.Initiator = New Identity
        Me.ParentRequest = New Identity
        Me.Priority = New Identity
        Me.Product = New Identity
        Me.Project = New Identity
        Me.RequestType = New Identity
        Me.Responsible = New Identity(_NULLGUID)
        Me.SubCategory = New Identity
    End Sub

    ''' <summary>
    ''' Only properties whose metadata entry reports no assigned value are reset, so values set
    ''' before an add are kept. Example: if Description was set and Cause was not, Description keeps
    ''' its text while Cause becomes an empty string.
    ''' </summary>
    Private Sub InitializeOnAdd()
        If Not Me.mCPVars("RequestId").ValueAssigned Then Me.RequestId = String.Empty
        If Not Me.mCPVars("Assignment").ValueAssigned Then Me.Assignment = New Identity(String.Empty)
        If Not Me.mCPVars("Category").ValueAssigned Then Me.Category = New Identity(String.Empty)
        If Not Me.mCPVars("SubCategory").ValueAssigned Then Me.SubCategory = New Identity(String.Empty)
        If Not Me.mCPVars("Cause").ValueAssigned Then Me.Cause = String.Empty
        If Not Me.mCPVars("Description").ValueAssigned Then Me.Description = String.Empty
        If Not Me.mCPVars("Details").ValueAssigned Then Me.Details = String.Empty
        If Not Me.mCPVars("Solution").ValueAssigned Then Me.Solution = String.Empty
        If Not Me.mCPVars("ParentRequest").ValueAssigned Then Me.ParentRequest = New Identity(String.Empty)
        If Not Me.mCPVars("Responsible").ValueAssigned Then Me.Responsible = New Identity(String.Empty)
        If Not Me.mCPVars("ReferenceNumber").ValueAssigned Then Me.ReferenceNumber = String.Empty
        If Not Me.mCPVars("History").ValueAssigned Then Me.History = String.Empty
        If Not Me.mCPVars("HistoryUpdate").ValueAssigned Then Me.HistoryUpdate = String.Empty
        If Not Me.mCPVars("RequestType").ValueAssigned Then Me.RequestType = New Identity(String.Empty)
        If Not Me.mCPVars("Project").ValueAssigned Then Me.Project = New Identity(String.Empty)
        ' This check runs after the earlier Responsible check, so an unassigned Responsible ends
        ' up as the _NULLGUID identity, and the empty-id Identity set above is replaced.
        If Not Me.mCPVars("Responsible").ValueAssigned Then Me.Responsible = New Identity(_NULLGUID)
    End Sub

    ''' <summary>
    ''' Converts a switch value to CPMetadataCheck using one of two spellings, chosen by
    ''' bisInputNumeric; any value not recognised falls back to DefaultOnly rather than raising an
    ''' error.
    ''' </summary>
    Private Function BypassMetadataCheckConvert(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As CPMetadataCheck

        If bisInputNumeric = True Then
            ' The numeric form is compared as text: "1" gives ByPass and "2" gives
            ' FullMetadataCheck, while "0", "3" or " 1" with a leading space all give DefaultOnly.
            Select Case CType(oSwitchSetting, String)
                Case "1"
                    Return CPMetadataCheck.ByPass
                Case "2"
                    Return CPMetadataCheck.FullMetadataCheck
                Case Else
                    Return CPMetadataCheck.DefaultOnly
            End Select
        Else
            ' The text form matches the enum member names as written. ToString is called on
            ' oSwitchSetting here, so it must not be Nothing in this branch.
            Select Case oSwitchSetting.ToString
                Case "ByPass"
                    Return CPMetadataCheck.ByPass
                Case "FullMetadataCheck"
                    Return CPMetadataCheck.FullMetadataCheck
                Case Else
                    Return CPMetadataCheck.DefaultOnly
            End Select
        End If

    End Function

    ''' <summary>
    ''' Returns the server's current offset from UTC in hours as a Double, so a zone half an hour
    ''' off a whole hour gives a value such as 5.5. strTZName is ByRef and comes back with the
    ''' zone's standard name applied to it.
    ''' </summary>
    Private Function getTimeZone(Optional ByRef strTZName As String = "") As Double
        Dim objTZ As TimeZone
        objTZ = TimeZone.CurrentTimeZone
        ' A name equal to StandardName is left unchanged; any other value gets StandardName
        ' appended, so "" becomes just the standard name and other text ends up prefixed to it.
        strTZName = IIf(strTZName <> objTZ.StandardName, strTZName + objTZ.StandardName, strTZName)
        ' GetUtcOffset is taken for the current moment, so daylight saving is included and the
        ' result can differ between seasons.
        Return objTZ.GetUtcOffset(Now()).TotalHours
    End Function

    ''' <summary>
    ''' Returns True only when a lock row exists for the record and that lock was created by someone
    ''' other than the current user. In that case the locking resource's name is stored in
    ''' _resourceName so callers can report who holds the lock.
    ''' </summary>
    Private Function IsLocked(ByVal sRequestId As String) As Boolean
        Dim _dsLocks As New DataSet
        Dim bLocked As Boolean = False
        Dim oError As ApiException = mCPEx.Clone
        Dim oErrorStack As New StackFrame
        Try
            oError.SetSource(oErrorStack)
            oErrorStack = Nothing
            _oLookup.CPConnection = mCPCon
            oError.SetLogs(CPLogLevelType.Debug, sRequestId, "sRequestId: ")
            If Not COMUtility.IsValidId(sRequestId, True) Then oError.SetError(-7, "Invalid or missing parameter.", True)
            ' Single quotes in the id are doubled so the id stays inside the quoted SQL literal.
            ' The join to Resources supplies the name of the user who created the lock.
            _dsLocks = _oLookup.GetLookupFields("RecordLock rl, Resources r", "rl.RecordId", "rl.CreatedBy", "r.Name", "rl.CreatedBy = r.ResourceId AND rl.RecordId = '" & Replace(sRequestId, "'", "''") & "'")
            If _dsLocks.Tables.Count > 0 AndAlso _dsLocks.Tables(0).Rows.Count > 0 Then
                ' Only the first lock row is examined, and a lock created by the current user
                ' itself leaves bLocked False.
                If Not _dsLocks.Tables(0).Rows(0).Item("CreatedBy").ToString() = mCPCon.AlbezoUserId Then
                    bLocked = True
                    _resourceName = CType(_dsLocks.Tables(0).Rows(0).Item("Name"), String)
                End If
            End If
        Catch ex As Exception
            oError.CopyError(ex, True)
        Finally
            ' The Finally block merges the clone's errors into mCPEx and writes the logs on every
            ' path, including the -7 error and caught exceptions.
            mCPEx.CopyError(oError)
            mCPEx.WriteLogs()
            oError.Dispose()
            If _dsLocks IsNot Nothing Then _dsLocks.Dispose()
        End Try
        Return bLocked
    End Function

    ''' <summary>
    ''' Returns True only when exactly one Resources row matches and its id, uppercased and passed
    ''' through ValidatedId, equals sResourceId exactly. An invalid id records -7 and returns False.
    ''' </summary>
    Private Function CheckIfResource(ByVal sResourceId As String) As Boolean
        Dim _ds As New DataSet
        Dim bResourceExists As Boolean = False
        ' This local instance shadows the _oLookup field, so this method creates and disposes its
        ' own lookup and leaves the field that IsLocked uses untouched.
        Dim _oLookup As New ApiLookup
        Dim oError As ApiException = mCPEx.Clone
        Dim oErrorStack As New StackFrame
        Dim sIndentedResourceID As String
        Try
            oError.SetSource(oErrorStack)
            oError.SetLogs(CPLogLevelType.Debug, sResourceId, "sResourceId:")
            oErrorStack = Nothing
            sIndentedResourceID = sResourceId
            _oLookup.CPConnection = mCPCon
            If COMUtility.IsValidId(sIndentedResourceID) Then
                _ds = _oLookup.GetLookupFields("Resources", "ResourceId", "", "", " ResourceId = '" & sIndentedResourceID & "'")
                If _ds.Tables.Count > 0 AndAlso _ds.Tables.Count > 0 AndAlso _ds.Tables(0).Rows.Count = 1 Then
                    ' This is an exact string comparison, so sResourceId must already be in the
                    ' form ValidatedId returns for the uppercased database id.
                    If COMUtility.ValidatedId(_ds.Tables(0).Rows(0).Item("ResourceId").ToString.ToUpper, True) = sIndentedResourceID Then
                        bResourceExists = True
                    End If
                End If
            Else
                oError.SetError(-7, "Missing or invalid parameter.", True)
            End If
            If Not _ds Is Nothing Then _ds.Dispose()
        Catch ex As Exception
            oError.CopyError(ex, True)
        Finally
            _oLookup.Dispose()
            mCPEx.CopyError(oError)
            mCPEx.WriteLogs()
            oError.Dispose()
        End Try
        Return bResourceExists
    End Function

    ''' <summary>
    ''' Builds a histories element holding one history element per entity, each with createdon,
    ''' trace and details children. An empty list gives "&lt;histories /&gt;".
    ''' </summary>
    Private Function getHistory(ByVal History As RequestHistoryEntityList) As String
        Dim oErrorStack As New StackFrame
        Dim oError As ApiException = mCPEx.Clone
        Dim oHistoryList As System.Xml.Linq.XElement = Nothing
        Dim oHistory As System.Xml.Linq.XElement = Nothing
        Dim oXelement As System.Xml.Linq.XElement = Nothing
        oHistoryList = New System.Xml.Linq.XElement("histories")

        Try
            oError.SetSource(oErrorStack)
            oErrorStack = Nothing
            _Action = CPObjectAction.Select

            For Each oEntity As RequestHistoryEntity In History
                oHistory = New System.Xml.Linq.XElement("history")
                oHistoryList.Add(oHistory)

                oXelement = New System.Xml.Linq.XElement("createdon")
                ' Date drops the time of day, but ToString still prints a midnight time, formatted
                ' for the current culture.
                oXelement.Value = oEntity.CreatedOn.Date.ToString
                oHistory.Add(oXelement)
                oXelement = Nothing

                oXelement = New System.Xml.Linq.XElement("trace")
                ' Both "|2||" and "|1||" markers become single spaces and the ends are then
                ' trimmed. For example, "Opened|1||Closed" becomes "Opened Closed", and a trailing
                ' marker leaves no trailing space.
                oXelement.Value = Trim(Replace(Replace(oEntity.Trace, "|2||", Space(1)), "|1||", Space(1)))
                oHistory.Add(oXelement)
                oXelement = Nothing

                oXelement = New System.Xml.Linq.XElement("details")
                oXelement.Value = oEntity.Details
                oHistory.Add(oXelement)
                oXelement = Nothing
            Next

        Catch ex As Exception
            ' A failure is recorded as a warning rather than an error, and the caller gets an
            ' empty string instead of partial XML. Finally still runs before this Return
            ' completes.
            oError.SetWarnings(ex.ToString)
            Return String.Empty
        Finally
            mCPEx.CopyError(oError)
            mCPEx.WriteLogs()
            oError.Dispose()
        End Try
        Return oHistoryList.ToString

    End Function

    ''' <summary>
    ''' Builds a root element whose first child is a checkall element with three empty flags,
    ''' followed by one r element per demand. With no demands, only checkall remains under root.
    ''' </summary>
    Private Function getRequestDemand(ByVal Demands As RequestDemandEntityList) As String
        Dim oErrorStack As New StackFrame
        Dim oError As ApiException = mCPEx.Clone
        Dim oDemandList As System.Xml.Linq.XElement = Nothing
        Dim oDemand As System.Xml.Linq.XElement = Nothing
        Dim oXelement As System.Xml.Linq.XElement = Nothing
        oDemandList = New System.Xml.Linq.XElement("root")

        oDemand = New System.Xml.Linq.XElement("checkall")
        oDemandList.Add(oDemand)
        oXelement = New System.Xml.Linq.XElement("softbooked")
        oDemand.Add(oXelement)
        oXelement = Nothing
        oXelement = New System.Xml.Linq.XElement("updateavailability")
        oDemand.Add(oXelement)
        oXelement = Nothing
        oXelement = New System.Xml.Linq.XElement("showontimesheet")
        oDemand.Add(oXelement)
        oXelement = Nothing
        oDemand = Nothing
        Try
            oError.SetSource(oErrorStack)
            oErrorStack = Nothing
            _Action = CPObjectAction.Select

            For Each oEntity As RequestDemandEntity In Demands
                oDemand = New System.Xml.Linq.XElement("r")
                ' SetAttributeValue removes an attribute only when given Nothing, so each r
                ' element carries status with an empty value.
                oDemand.SetAttributeValue("status", String.Empty)
                oDemandList.Add(oDemand)

                oXelement = New System.Xml.Linq.XElement("RequestDemandId")
                oXelement.Value = oEntity.RequestDemandId.ToString()
                oDemand.Add(oXelement)
                oXelement = Nothing

                oXelement = New System.Xml.Linq.XElement("rid")
                ' If an identity such as ResourceId is Nothing, or a name is Nothing, ToString or
                ' the XElement Value setter throws. Control then reaches Catch, and the method
                ' returns an empty string.
                oXelement.Value = oEntity.ResourceId.Id.ToString
                oDemand.Add(oXelement)
                oXelement = Nothing

                oXelement = New System.Xml.Linq.XElement("resourcename")
                oXelement.Value = oEntity.ResourceId.Name
                oDemand.Add(oXelement)
                oXelement = Nothing

                oXelement = New System.Xml.Linq.XElement("resourcealternatename")
                oXelement.Value = oEntity.ResourceId.AlternateName
                oDemand.Add(oXelement)
                oXelement = Nothing

                oXelement = New System.Xml.Linq.XElement("wid")
                oXelement.Value = oEntity.WorkgroupId.Id.ToString
                oDemand.Add(oXelement)
                oXelement = Nothing

                oXelement = New System.Xml.Linq.XElement("workgroupname")
                oXelement.Value = oEntity.WorkgroupId.Name
                oDemand.Add(oXelement)
                oXelement = Nothing

                oXelement = New System.Xml.Linq.XElement("workgroupalternatename")
                oXelement.Value = oEntity.WorkgroupId.AlternateName
                oDemand.Add(oXelement)
                oXelement = Nothing

                oXelement = New System.Xml.Linq.XElement("fid")
                oXelement.Value = oEntity.FunctionId.Id.ToString
                oDemand.Add(oXelement)
                oXelement = Nothing

                oXelement = New System.Xml.Linq.XElement("functionname")
                oXelement.Value = oEntity.FunctionId.Name
                oDemand.Add(oXelement)
                oXelement = Nothing

                ' Dates and numbers use the current culture's ToString, and the Boolean flags
                ' below are written as "True" or "False".
                oXelement = New System.Xml.Linq.XElement("sdate")
                oXelement.Value = oEntity.StartDate.ToString
                oDemand.Add(oXelement)
                oXelement = Nothing

                oXelement = New System.Xml.Linq.XElement("edate")
                oXelement.Value = oEntity.EndDate.ToString
                oDemand.Add(oXelement)
                oXelement = Nothing

                oXelement = New System.Xml.Linq.XElement("hrs")
                oXelement.Value = oEntity.Effort.ToString
                oDemand.Add(oXelement)
                oXelement = Nothing

                oXelement = New System.Xml.Linq.XElement("softbooked")
                oXelement.Value = oEntity.Softbooked.ToString
                oDemand.Add(oXelement)
                oXelement = Nothing

                oXelement = New System.Xml.Linq.XElement("updateavailability")
                oXelement.Value = oEntity.UpdateAvailability.ToString
                oDemand.Add(oXelement)
                oXelement = Nothing

                oXelement = New System.Xml.Linq.XElement("showontimesheet")
                oXelement.Value = oEntity.ShowOnTimesheet.ToString
                oDemand.Add(oXelement)
                oXelement = Nothing

                oDemand = Nothing
            Next

        Catch ex As Exception
            oError.SetWarnings(ex.ToString)
            Return String.Empty
        Finally
            mCPEx.CopyError(oError)
            mCPEx.WriteLogs()
            oError.Dispose()
        End Try
        Return oDemandList.ToString

    End Function

    ''' <summary>
    ''' Resolves a request id either from a UDF field and value or from a request number. Whenever
    ''' sUDFField is non-empty, the UDF path is used and sRequestNumber is ignored.
    ''' </summary>
    Private Function getRequestId(ByVal sRequestNumber As String, ByVal sUDFField As String, ByVal sUDFValue As String) As String
        Dim oErrorStack As New StackFrame
        Dim oError As ApiException = mCPEx.Clone
        Dim oDB As DBAccess = Nothing
        Dim oDBParams As New ArrayList
        Dim oDS As New DataSet
        Dim sSQLstring As String
        Dim requestId As String = String.Empty
        Try
            oError.SetSource(oErrorStack)
            oErrorStack = Nothing
            _Action = CPObjectAction.Select
            oError.SetLogs(CPLogLevelType.Debug, sRequestNumber, "sRequestNumber: ")
            oError.SetLogs(CPLogLevelType.Debug, sUDFField, "sUDFField: ")
            oError.SetLogs(CPLogLevelType.Debug, sUDFValue, "sUDFValue: ")
            Me.validateConnection()
            oDB = New DBAccess(mCPCon.ConnectionString, "SqlClient")
            If Len(sUDFField) > 0 Then
                If Len(sUDFValue) > 0 Then
                    ' A failure in GetIdByUDFText is read from mCPEx. The id is then cleared and
                    ' the error is copied into the clone, so it is reported along with this
                    ' method's source.
                    requestId = GetIdByUDFText(sUDFField, sUDFValue)
                    If mCPEx.HasError = True Then
                        requestId = ""
                        oError.CopyError(mCPEx, True)
                    End If
                Else
                    requestId = ""
                    oError.SetError(-7, "The UDF text is required.", True)
                End If
            Else
                ' A blank number records -10, and the query below still runs with that value.
                If Len(Trim(sRequestNumber)) = 0 Then
                    oError.SetError(-10, "The request cannot be found.", True)
                End If
                ' The number is bound as a parameter rather than concatenated into the SQL. NOLOCK
                ' reads without waiting on shared locks, so uncommitted rows can be returned.
                sSQLstring = " SELECT RequestId FROM Request WITH (NOLOCK) WHERE RequestNum=? "
                oDBParams.Add(New CPDBParameter("@RequestNum", DbType.String, sRequestNumber))
                oDS = oDB.ExecuteDataSet(sSQLstring, oDBParams, CommandType.Text)
                If Not oDS Is Nothing AndAlso oDS.Tables.Count > 0 Then
                    ' Zero rows gives -10, one row gives the id, and more than one gives -11,
                    ' because the number must identify a single request. For example, two requests
                    ' sharing a number return "" with -11.
                    If oDS.Tables(0).Rows.Count = 0 Then
                        requestId = ""
                        oError.SetError(-10, "The request cannot be found.", True)
                    ElseIf oDS.Tables(0).Rows.Count = 1 Then
                        requestId = oDS.Tables(0).Rows(0).Item(0).ToString
                    ElseIf oDS.Tables(0).Rows.Count > 1 Then
                        requestId = ""
                        oError.SetError(-11, "The unique request number is required.", True)
                    Else
                        requestId = ""
                        oError.SetError(-7, "", True)
                    End If
                Else
                    requestId = ""
                    oError.SetError(-7, "", True)
                End If
            End If
        Catch ex As Exception
            oError.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oError)
            mCPEx.WriteLogs()
            oError = Nothing
            If Not oDB Is Nothing Then oDB.ReleaseObjects()
            If Not oDS Is Nothing Then oDS.Dispose() : oDS = Nothing
        End Try
        Return requestId
    End Function

    ''' <summary>
    ''' Returns the project linked to the request through RequestEntity rows of type 'P', skipping
    ''' deleted projects. An empty or _NULLGUID id, no connection (which records -25) or no linked
    ''' project each return an Identity with default values.
    ''' </summary>
    Private Function getRequestProject(ByVal sRequestId As String) As Identity
        Dim oErrorStack As New StackFrame
        Dim oError As ApiException = mCPEx.Clone
        Dim oDR As IDataReader
        Dim oDB As New DBAccess(mCPCon.ConnectionString, "SqlClient")
        Dim oDBParams As New ArrayList
        Dim sSQLstring As String
        Dim oProject As New Identity
        Try
            oError.SetSource(oErrorStack)
            oErrorStack = Nothing
            _Action = CPObjectAction.Select
            oError.SetLogs(CPLogLevelType.Debug, sRequestId, String.Empty)
            If sRequestId <> _NULLGUID AndAlso sRequestId <> String.Empty Then
                If mCPCon.Connected Then
                    sSQLstring = "select p.ProjectId, p.name, p.alternatename from project p WITH (NOLOCK)" & _
                                 " INNER JOIN RequestEntity Re WITH (NOLOCK) ON p.projectid = re.entityid" & _
                                 " where p.deleted=0 and Upper(re.RequestEntityType)='P' and re.RequestId=?"
                    oDBParams.Add(New CPDBParameter("@RequestId", DbType.String, sRequestId))
                    oDR = oDB.ExecuteReader(sSQLstring, oDBParams, CommandType.Text)
                    If Not oDR Is Nothing Then
                        If Not oDR.IsClosed Then
                            ' Only the first matching row is read, so when several projects are
                            ' linked, the database's row order decides which one is returned.
                            If oDR.Read Then
                                ' Column 0 is cast to Guid and converted with Guid2String; the
                                ' name columns pass through Empty2DataTypeMini before the String
                                ' cast.
                                oProject.Id = COMUtility.Guid2String(CType(oDR.Item(0), System.Guid))
                                oProject.Name = CType(COMUtility.Empty2DataTypeMini(oDR.Item(1), DbType.String), String)
                                oProject.AlternateName = CType(COMUtility.Empty2DataTypeMini(oDR.Item(2), DbType.String), String)
                                oDR.Close()
                            End If
                        End If
                    End If
                Else
                    oError.SetError(-25, "No connection to the database", True)
                End If
            End If
        Catch ex As Exception
            oError.CopyError(ex, True)
        Finally
            ' As in the other helpers, errors on the clone are merged into mCPEx and logged on
            ' every path before the reader reference is dropped and DBAccess is released.
            mCPEx.CopyError(oError)
            mCPEx.WriteLogs()
            oError.Dispose()
            oDR = Nothing
            If Not oDB Is Nothing Then oDB.ReleaseObjects()
        End Try
        Return oProject
    End Function

#End Region

End Class
