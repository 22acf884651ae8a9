' Reads and saves task-assignment data through a database access object: resource and group lists,
' billing roles and rates, assignment flags, and saved assignments with their qualifications and
' user-defined fields. Each public reader creates its own DBAccess, runs a stored procedure or
' parameterized SQL, and releases the object in Finally. SaveAssignment works differently: callers
' first set the XML properties, and each non-empty payload drives one step on a single shared
' DBAccess (qualifications, task-assignment fields, request fields, then the assignment), followed
' by a commit and a formula recalculation. Changes to saved or updated demand rows are handed to
' DemandChangePublisher. Failures are rethrown as new exceptions whose message is prefixed with
' the object name and method.
Imports System
Imports System.Xml
Imports System.Data
Imports System.Text
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Collections
Imports System.Collections.Generic
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.DataAccess
Imports Albezo.BusinessServices.Publishers
Imports Albezo.BusinessServices.ResourceScheduling
Imports Albezo.CommonServices.Framework

Namespace Task
Public Class Assignment

#Region "Declarations"
    ''' <summary>
    ''' Prefix for the messages of rethrown exceptions, so a caller sees which class and method
    ''' failed, as in "&lt;prefix&gt;.SaveAssignment -&gt; &lt;original message&gt;".
    ''' </summary>
    Private Const msOBJECT_NAME As String = "Albezo.Assignment"
    ''' <summary>
    ''' XML for the task-assignment user-defined fields. SaveAssignment saves it under the entity
    ''' abbreviation "TSA" only when it is not empty.
    ''' </summary>
    Private TA_UDFXml As String = String.Empty
    ''' <summary>
    ''' XML for the request user-defined fields. SaveAssignment saves it under the entity
    ''' abbreviation "RSQ" after the "TSA" fields, and only when it is not empty.
    ''' </summary>
    Private _RRUDFXml As String = String.Empty
    Private TA_AssignmentXml As String = String.Empty
    ''' <summary>
    ''' XML passed to Qualification_SaveAll. When it is not empty, it is the first write inside
    ''' SaveAssignment.
    ''' </summary>
    Private TA_QualificationXml As String = String.Empty

    Public oUtility As Albezo.CommonServices.Utility

    ''' <summary>
    ''' Provider and connection string for each DBAccess this class creates. A connection string
    ''' shorter than two characters makes most methods use the parameterless DBAccess constructor
    ''' instead.
    ''' </summary>
    Private msProvider As String = String.Empty
    Private msConnectionString As String = String.Empty
    ''' <summary>
    ''' Passed to most DBAccess calls as the command timeout. A few calls pass a literal 0 instead.
    ''' </summary>
    Private miCommandTimeout As Integer = 0
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Stores the connection settings that every method later reads when it builds its DBAccess.
    ''' </summary>
    Public Sub New(ByVal sProvider As String, ByVal sConnectionString As String, ByVal iCommandTimeout As Integer)
        msProvider = sProvider
        msConnectionString = sConnectionString
        miCommandTimeout = iCommandTimeout
    End Sub
    ''' <summary>
    ''' Leaves the connection string empty, so every method falls back to the parameterless DBAccess
    ''' unless the Db* properties are set later.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    Public Property DbProvider() As String
        Get
            Return msProvider
        End Get
        Set(ByVal Value As String)
            msProvider = Value
        End Set
    End Property
    Public Property DbConnectionString() As String
        Get
            Return msConnectionString
        End Get
        Set(ByVal Value As String)
            msConnectionString = Value
        End Set
    End Property
    Public Property DbCommandTimeout() As Integer
        Get
            Return miCommandTimeout
        End Get
        Set(ByVal Value As Integer)
            miCommandTimeout = Value
        End Set
    End Property
    ''' <summary>
    ''' Set these XML properties before calling SaveAssignment, because it reads the fields directly
    ''' to decide which steps run.
    ''' </summary>
    Public Property UDFXml() As String
        Get
            Return TA_UDFXml
        End Get
        Set(ByVal Value As String)
            TA_UDFXml = Value
        End Set
    End Property
    Public Property RRUDFXml() As String
        Get
            Return _RRUDFXml
        End Get
        Set(ByVal Value As String)
            _RRUDFXml = Value
        End Set
    End Property
    Public Property AssignmentXml() As String
        Get
            Return TA_AssignmentXml
        End Get
        Set(ByVal Value As String)
            TA_AssignmentXml = Value
        End Set
    End Property
    Public Property QualificationXml() As String
        Get
            Return TA_QualificationXml
        End Get
        Set(ByVal Value As String)
            TA_QualificationXml = Value
        End Set
    End Property
#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Saves one assignment and its related data in one transaction on a shared DBAccess. It
    ''' returns 0 when resourceId fails GUID-list validation, and otherwise 1, because every helper
    ''' it calls either returns 1 or throws. Any exception triggers a rollback attempt and is
    ''' rethrown with the method prefix.
    ''' </summary>
    Public Function SaveAssignment(ByVal sTaskId As String, ByVal resourceId As String, ByVal bComplete As Boolean, ByVal bExternal As Boolean, ByVal sSessionRequestId As String, ByVal sessionId As Guid) As Long
        ' Starts at 1 so that each later step is gated on the result of the one before it.
        Dim lRetVal As Long = 1
        Dim oDBVal As CommonServices.DataAccess.DBAccess = Nothing
        Dim oArrParameters As New ArrayList

        'Validating both resourcelist and taskid
        If CPUtilities.ValidateGuidList(resourceId) = False Then
            ' Validation fails before any DBAccess exists, so nothing is opened or rolled back.
            Return 0
        End If

        Try
            ' An empty or one-character connection string uses the default DBAccess constructor.
            ' The same rule is repeated in the other methods of this class.
            If msConnectionString.Length > 1 Then
                oDBVal = New DBAccess(msConnectionString, msProvider)
            Else
                oDBVal = New DBAccess()
            End If

            ' Qualifications are written first, through ExecuteWithTran on the shared DBAccess, so
            ' they join the same transaction as the later steps.
            If TA_QualificationXml <> "" Then
                lRetVal = UpdateQualification(resourceId, oDBVal)
            End If

            ' user defined fields
            If lRetVal Then
                ' Each node is saved through ConfigurableFields, as done in UpdateUDF.
                If TA_UDFXml <> "" Then
                    lRetVal = UpdateUDF(resourceId, "TSA", TA_UDFXml, oDBVal)
                End If
            End If
            If lRetVal Then
                ' The request fields come after the task-assignment fields. Both use the same
                ' helper with a different entity abbreviation.
                If (_RRUDFXml <> "") Then
                    lRetVal = UpdateUDF(resourceId, "RSQ", _RRUDFXml, oDBVal)
                End If
            End If
            'Breakup this condition into multiple since it was causing some exception in transaction rollback leaving the
            'sql in rolledback state

            If lRetVal Then
                If TA_AssignmentXml <> "" Then
                    ' The last transactional step. SaveAll also publishes the demand changes read
                    ' from the stored procedure's result sets, and it does so before the
                    ' CommitTran below.
                    lRetVal = SaveAll(sTaskId, resourceId, bComplete, sSessionRequestId, bExternal, oDBVal, sessionId)
                End If
            End If

            ' Commits everything written through the shared DBAccess. UpdateUDFCalculationField
            ' then reuses the same object and commits its own work.
            oDBVal.CommitTran()

            'Update the conditional field tied to UDF formula if any
            '767379- adding calling the UDF update after the commit transaction of assignment save, to 
            'avoid overriding thetask estimated hours when a formula is associated with a UDF
            UpdateUDFCalculationField(sTaskId, oDBVal)

        Catch ex As Exception
            ' The rollback has its own Try, so a failing rollback cannot replace the original
            ' exception, which is the one rethrown below.
            Try
                oDBVal.RollbackTran()
            Catch ex1 As Exception

            End Try
            ' Only the message survives. The new exception does not carry the original type or
            ' stack, and nested helpers add their own prefixes, as in "<prefix>.SaveAssignment ->
            ' <prefix>.SaveAll -> msg".
            Throw New Exception(msOBJECT_NAME & ".SaveAssignment -> " & ex.Message)
        Finally
            ' Runs on success and on failure, so the DBAccess resources are released either way.
            If Not oDBVal Is Nothing Then ' Clean DBAccess
                oDBVal.ReleaseObjects()
                oDBVal = Nothing
            End If
        End Try
        Return lRetVal
    End Function

    ''' <summary>
    ''' Loads the resource list for an engagement through GetResourcesList. It returns an empty
    ''' DataSet when the resource or engagement id fails validation. The two optional dates default
    ''' to a sentinel date that means "not supplied".
    ''' </summary>
    Public Function PopulateResources(ByVal sResourceId As String, ByVal sEngagementId As String, Optional ByVal sResGroup As String = "", Optional ByVal sProjectId As String = "", Optional ByVal sTaskId As String = "", Optional ByVal dTskStartDate As Date = #1/1/1710#, Optional ByVal dTskEndDate As Date = #1/1/1710#) As DataSet
        Dim ds As New DataSet
        Dim oParameters As New ArrayList
        Dim iCount As Integer

        'Validating both resourcelist and engagement
        If (CPUtilities.ValidateGuidList(sResourceId) And CPUtilities.ValidateGuidList(sEngagementId)) = False Then
            ' VB's And does not short-circuit, so both ids are validated before the combined
            ' result is tested.
            Return ds
        End If
        ' A blank or whitespace project id becomes the all-zero GUID literal, so the Guid
        ' parameter below can always be built.
        If Len(Trim(sProjectId)) = 0 Then
            sProjectId = "{00000000-0000-0000-0000-000000000000}"
        End If
        If Len(Trim(sTaskId)) = 0 Then
            sTaskId = "{00000000-0000-0000-0000-000000000000}"
        End If

        Try


            ' The stored procedure receives these six parameters in every call. The two dates
            ' below are added only in some cases.
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@EngagementId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sEngagementId))))
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@ProjectId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sProjectId))))
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sResourceId))))
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@NoResGroup", DbType.String, sResGroup))
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@MSPS", DbType.String, ""))
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@TaskId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sTaskId))))
            'Problem found see bug 121740 for problem and fix details. Add dTskStartDate and dTskEndDate to the SPROC.
            If dTskStartDate <> #1/1/1710# And dTskEndDate <> #1/1/1710# Then
                ' The dates are sent only when both differ from the sentinel. For example, a real
                ' start date with a default end date sends neither date.
                oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@TskStartDate", DbType.DateTime, dTskStartDate))
                oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@TskEndDate", DbType.DateTime, dTskEndDate))
            End If
            ' ExecuteSPToDataset replaces ds with the DataSet it loads and renames that DataSet's
            ' last table to "GetResourcesList".
            iCount = ExecuteSPToDataset("GetResourcesList", oParameters, ds, "GetResourcesList")
        Catch ex As Exception
            Throw New Exception(msOBJECT_NAME & ".PopulateResources -> " & ex.Message)
        Finally
            ' ExecuteSPToDataset takes the list ByRef and has already set it to Nothing, so this
            ' assignment only repeats that.
            oParameters = Nothing
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Looks up one resource group through GetResourceGroupById. All three ids must pass
    ''' validation, or an empty DataSet is returned.
    ''' </summary>
    Public Function GetPersonalGroupInfo(ByVal sResourceId As String, ByVal sEngagementId As String, ByVal sGroupId As String) As DataSet
        Dim ds As New DataSet
        Dim oParameters As New ArrayList
        Dim iCount As Integer

        'Validating both resourcelist and engagement
        If (CPUtilities.ValidateGuidList(sResourceId) And CPUtilities.ValidateGuidList(sEngagementId) And CPUtilities.ValidateGuidList(sGroupId)) = False Then
            Return ds
        End If

        Try

            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sResourceId))))
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@EngagementId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sEngagementId))))
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@GroupId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sGroupId))))
            ' The last table of the result is renamed "GetResourceGroupById", so callers can
            ' address it by that name.
            iCount = ExecuteSPToDataset("GetResourceGroupById", oParameters, ds, "GetResourceGroupById")
        Catch ex As Exception
            Throw New Exception(msOBJECT_NAME & ".GetPersonalGroupInfo -> " & ex.Message)
        Finally
            oParameters = Nothing
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Loads assignments for a task through GetTaskAssignment. Only the task id is validated. Each
    ''' optional id is sent only when it is non-empty, so the procedure gets between one and four
    ''' parameters.
    ''' </summary>
    Public Function PopulateAssignment(ByVal sTaskId As String, Optional ByVal sProjectId As String = "", Optional ByVal sResourceId As String = "", Optional ByVal sTaskAssignmentId As String = "") As DataSet
        Dim ds As New DataSet
        Dim oParameters As New ArrayList
        Dim lCount As Integer
        Dim iCount As Integer

        'Validating both resourcelist and engagement
        If CPUtilities.ValidateGuidList(sTaskId) = False Then
            Return ds
        End If

        Try
            lCount = 0
            ' The task id is always sent. The project, resource and assignment ids below narrow
            ' the result only when they are supplied.
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@TaskId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sTaskId))))
            If sProjectId <> "" Then
                lCount = lCount + 1
                oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@ProjectId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sProjectId))))
            End If
            If sResourceId <> "" Then
                lCount = lCount + 1
                oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sResourceId))))
            End If
            If sTaskAssignmentId <> "" Then
                lCount = lCount + 1
                oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@TaskAssignmentId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sTaskAssignmentId))))
            End If
            ' No table name is passed, so the tables keep the names that DBAccess.ExecuteDataSet
            ' gives them.
            iCount = ExecuteSPToDataset("GetTaskAssignment", oParameters, ds)
        Catch ex As Exception
            Throw New Exception(msOBJECT_NAME & ".PopulateAssignment -> " & ex.Message)
        Finally
            oParameters = Nothing
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Lists the billing roles available on an engagement, each with a "role - office" description,
    ''' a FunctionId, and bDefaultBillingRole, which is 1 when the role is the default of a
    ''' non-deleted engagement. A non-empty resource id adds that resource's rates through a UNION.
    ''' </summary>
    Public Function PopulateBillingRoles(ByVal sEngagementId As String, Optional ByVal sResourceId As String = "") As DataSet
        Dim strSql As String = String.Empty
        Dim dsBillingRoles As New DataSet
        Dim oDBVal As DBAccess = Nothing
        Dim oParameters As New ArrayList

        Try
            ' Only rows with RequestOnly = 0 are included. A missing FunctionDescription yields
            ' the all-zero GUID string as FunctionId.
            strSql = "SELECT Distinct EBR.BillingRoleId BillingRoleId, br.Description + ' - ' + b.Description AS Description, " & _
                     " CASE WHEN (EXISTS (SELECT TOP 1 * FROM Engagement E  WITH (NOLOCK) WHERE E.Deleted = 0 AND E.EngagementID = EBR.EngagementID  AND E.DefaultBillingRole = EBR.BillingRoleId))  THEN 1  ELSE 0 END bDefaultBillingRole, isnull(f.FunctionId,'00000000-0000-0000-0000-000000000000') FunctionId " & _
                     " FROM EngagementBillingRates EBR  WITH (NOLOCK) INNER JOIN BillingRole BR  WITH (NOLOCK) ON EBR.BillingRoleId = BR.BillingRoleID  INNER JOIN BillingOffice B  WITH (NOLOCK) ON B.BillingOfficeId = BR.BillingOfficeId " & _
                     " LEFT OUTER JOIN FunctionDescription f  WITH (NOLOCK) ON f.Functionid=BR.Functionid " & _
                     " WHERE EBR.RequestOnly = 0 AND EBR.EngagementID = ? "
            ' The UNION removes rows that appear in both the engagement rates and the resource
            ' rates, and the ORDER BY below sorts the combined result by Description.
            If sResourceId <> "" Then
                strSql = strSql & " UNION " & _
                         " SELECT Distinct EBR1.BillingRoleId BillingRoleId, br1.Description + ' - ' + b1.Description AS Description, " & _
                         " CASE WHEN (EXISTS (SELECT TOP 1 * FROM Engagement E  WITH (NOLOCK) WHERE E.Deleted = 0 AND E.EngagementID = EBR1.EngagementID  AND E.DefaultBillingRole = EBR1.BillingRoleId))  THEN 1  ELSE 0 END bDefaultBillingRole, isnull(f.FunctionId,'00000000-0000-0000-0000-000000000000') FunctionId " & _
                         " FROM EngagementResourceRates EBR1  WITH (NOLOCK) INNER JOIN BillingRole BR1  WITH (NOLOCK) ON EBR1.BillingRoleId = BR1.BillingRoleID  INNER JOIN BillingOffice B1  WITH (NOLOCK) ON B1.BillingOfficeId = BR1.BillingOfficeId " & _
                         " LEFT OUTER JOIN FunctionDescription f  WITH (NOLOCK) ON f.Functionid=BR1.Functionid " & _
                         " WHERE EBR1.RequestOnly = 0 AND EBR1.EngagementID = ? " & _
                         " AND EBR1.ResourceId = ? "
            End If
            strSql = strSql & " ORDER BY Description"

            ' The placeholders are positional question marks, so parameters are added in query
            ' order. Without a resource id there is one parameter; with one there are three:
            ' engagement, engagement again, then resource.
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@EngagementID", DbType.Guid, New Guid(DBAccess.GetCPGuid(sEngagementId))))

            If sResourceId <> "" Then
                oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@EngagementID1", DbType.Guid, New Guid(DBAccess.GetCPGuid(sEngagementId))))
                oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sResourceId))))
            End If

            ' Runs as CommandType.Text through ExecuteToDataset, which replaces dsBillingRoles
            ' with the loaded DataSet.
            ExecuteToDataset(strSql, oParameters, dsBillingRoles)
        Catch ex As Exception
            Throw New Exception(msOBJECT_NAME & ".PopulateBillingRoles -> " & ex.Message)
        Finally
            If Not oDBVal Is Nothing Then ' Clean DBAccess
                oDBVal.ReleaseObjects()
                oDBVal = Nothing
            End If
            oParameters = Nothing
        End Try
        Return dsBillingRoles
    End Function

    ''' <summary>
    ''' Search variant of PopulateBillingRoles. It either matches one billing role id exactly or
    ''' prefix-matches the uppercased "role - office" description. The resource-rate UNION is again
    ''' optional, and this query has no default-role flag column.
    ''' </summary>
    Public Function PopulateBillingRoles(ByVal sEngagementId As String, ByVal sSearch As String, ByRef strError As String, ByVal sBillingRoleId As String, Optional ByVal sResourceId As String = "") As DataSet
        Dim oParameters As New ArrayList
        Dim strSql As String = String.Empty
        Dim dsBillingRoles As New DataSet

        Try
            strSql = "SELECT Distinct EBR.BillingRoleId BillingRoleId, br.Description + ' - ' + b.Description AS Description, " & _
                     " isnull(f.FunctionId,'00000000-0000-0000-0000-000000000000') FunctionId " & _
                     " FROM EngagementBillingRates EBR  WITH (NOLOCK) INNER JOIN BillingRole BR  WITH (NOLOCK) ON EBR.BillingRoleId = BR.BillingRoleID  INNER JOIN BillingOffice B  WITH (NOLOCK) ON B.BillingOfficeId = BR.BillingOfficeId " & _
                     " LEFT OUTER JOIN FunctionDescription f  WITH (NOLOCK) ON f.Functionid=BR.Functionid " & _
                     " WHERE EBR.RequestOnly = 0 AND EBR.EngagementID = ? "
            ' A non-empty role id takes precedence over the search text, which is then ignored.
            If sBillingRoleId <> "" Then
                strSql = strSql & " And BR.BillingRoleID=? "
            Else
                ' A prefix LIKE in which '|' is the escape character, so a literal % or _ in the
                ' search text must be preceded by '|'.
                strSql = strSql & " And UPPER(br.Description + ' - ' + b.Description) like ? ESCAPE '|' "
            End If

            If sResourceId <> "" Then
                strSql = strSql & " UNION " & _
                         " SELECT Distinct EBR1.BillingRoleId BillingRoleId, br1.Description + ' - ' + b1.Description AS Description, " & _
                         " isnull(f.FunctionId,'00000000-0000-0000-0000-000000000000') FunctionId " & _
                         " FROM EngagementResourceRates EBR1  WITH (NOLOCK) INNER JOIN BillingRole BR1  WITH (NOLOCK) ON EBR1.BillingRoleId = BR1.BillingRoleID  INNER JOIN BillingOffice B1  WITH (NOLOCK) ON B1.BillingOfficeId = BR1.BillingOfficeId " & _
                         " LEFT OUTER JOIN FunctionDescription f  WITH (NOLOCK) ON f.Functionid=BR1.Functionid " & _
                         " WHERE EBR1.RequestOnly = 0 AND EBR1.EngagementID = ? " & _
                         " AND EBR1.ResourceId = ? "
                If sBillingRoleId <> "" Then
                    strSql = strSql & " And BR1.BillingRoleID=?  "
                Else
                    strSql = strSql & " And UPPER(br1.Description + ' - ' + b1.Description) like ? ESCAPE '|' "
                End If
            End If
            strSql = strSql & " ORDER BY Description"

            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@EngagementID", DbType.Guid, New Guid(DBAccess.GetCPGuid(sEngagementId))))
            ' Parameters follow the order of the question marks: engagement, then the role id or
            ' the search pattern, then, when a resource is given, engagement, resource and the
            ' second role id or pattern. That makes five parameters in the fullest case.
            If sBillingRoleId <> "" Then
                oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@BillingRoleId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sBillingRoleId))))
            Else
                ' Appends the wildcard, so a search for "SEN" is sent as "SEN%" and matches
                ' descriptions that begin with SEN.
                oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@Description", DbType.String, sSearch + "%"))
            End If
            If sResourceId <> "" Then
                oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@EngagementID1", DbType.Guid, New Guid(DBAccess.GetCPGuid(sEngagementId))))
                oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sResourceId))))
                If sBillingRoleId <> "" Then
                    oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@BillingRoleId1", DbType.Guid, New Guid(DBAccess.GetCPGuid(sBillingRoleId))))
                Else
                    oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@Description1", DbType.String, sSearch + "%"))
                End If

            End If
            ' The same text-command helper as the first overload, which replaces dsBillingRoles
            ' with the loaded DataSet.
            ExecuteToDataset(strSql, oParameters, dsBillingRoles)
        Catch ex As Exception
            Throw New Exception(msOBJECT_NAME & ".PopulateBillingRoles -> " & ex.Message)
        Finally
            oParameters = Nothing
        End Try
        Return dsBillingRoles
    End Function

    ''' <summary>
    ''' Returns the engagement's DefaultBillingRole as an uppercase string. It returns an empty
    ''' string when the id fails validation or no engagement row is found.
    ''' </summary>
    Public Function GetDefaultBillingRole(ByVal sEngagementId As String) As String
        Dim strSql As String = String.Empty
        Dim drReader As IDataReader = Nothing
        Dim sDefaultRole As String = String.Empty
        Dim oDBVal As DBAccess = Nothing
        Dim oParameters As New ArrayList

        'Validating both engagement
        If CPUtilities.ValidateGuidList(sEngagementId) = False Then
            ' Returns before any database object is created.
            Return sDefaultRole
        End If

        Try
            If msConnectionString.Length > 1 Then
                oDBVal = New DBAccess(msConnectionString, msProvider)
            Else
                oDBVal = New DBAccess()
            End If
            strSql = "SELECT DefaultBillingRole FROM Engagement  WITH (NOLOCK) WHERE Engagementid= ?"
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@EngagementId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sEngagementId))))
            ' With CommandBehavior.CloseConnection, closing the reader in Finally also closes its
            ' connection.
            drReader = oDBVal.ExecuteReader(strSql, oParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
            If drReader.Read Then
                ' Only the first row is read. A NULL column gives DBNull, whose ToString is an
                ' empty string.
                sDefaultRole = drReader.GetValue(0).ToString.ToUpper
            End If
        Catch ex As Exception
            Throw New Exception(msOBJECT_NAME & ".GetDefaultBillingRole -> " & ex.Message)
        Finally
            If Not drReader Is Nothing Then
                drReader.Close()
                drReader.Dispose()
                drReader = Nothing
            End If

            If Not oDBVal Is Nothing Then ' Clean DBAccess
                oDBVal.ReleaseObjects()
                oDBVal = Nothing
            End If
            oParameters = Nothing
        End Try

        Return sDefaultRole
    End Function

    ''' <summary>
    ''' Reads billing-rate information for a project, role and resource as of a start date from a
    ''' table-valued function. The ids are not validated beforehand.
    ''' </summary>
    Public Function PopulateBillingRates(ByVal sProjectId As String, ByVal sBillingRoleId As String, ByVal sResourceId As String, ByVal dStartDate As Date) As DataSet
        Dim strSql As String = String.Empty
        Dim dsBillingRates As New DataSet
        Dim oParameters As New ArrayList
        Try
            ' The four question marks are positional and are filled in the order the parameters
            ' are added below.
            strSql = "select * from [dbo].FT_TaskAssignmentBillingRateInfo(?, ?, ?, ?)"
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@ProjectID", DbType.Guid, New Guid(DBAccess.GetCPGuid(sProjectId))))
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@BillingRoleID", DbType.Guid, New Guid(DBAccess.GetCPGuid(sBillingRoleId))))
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sResourceId))))
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@StartDate", DbType.DateTime, dStartDate))
            ExecuteToDataset(strSql, oParameters, dsBillingRates)
        Catch ex As Exception
            Throw New Exception(msOBJECT_NAME & ".PopulateBillingRates -> " & ex.Message)
        Finally
            oParameters = Nothing
        End Try
        Return dsBillingRates
    End Function
    ''' <summary>
    ''' Returns True only when the billing office of the project's engagement has CostRateToUse = 1.
    ''' It returns False for an invalid id or when no such row exists.
    ''' </summary>
    Public Function GetUseResourceCostRate(ByVal sProjectId As String) As Boolean
        Dim strSql As String = String.Empty
        Dim drReader As IDataReader = Nothing
        Dim sUseResourceCostRate As Boolean = False
        Dim oDBVal As DBAccess = Nothing
        Dim oParameters As New ArrayList

        'Validating ProjectId
        If CPUtilities.ValidateGuidList(sProjectId) = False Then
            Return sUseResourceCostRate
        End If

        Try
            If msConnectionString.Length > 1 Then
                oDBVal = New DBAccess(msConnectionString, msProvider)
            Else
                oDBVal = New DBAccess()
            End If
            ' The filter CostRateToUse = 1 sits in the WHERE clause, so the mere existence of a
            ' row is the answer and no column value is read.
            strSql = "Select bo.CostRateToUse From BillingOffice bo  WITH (NOLOCK) Inner Join Engagement e  WITH (NOLOCK) On bo.BillingOfficeId = e.BillingOfficeId Inner Join Project p  WITH (NOLOCK) On e.EngagementId = p.EngagementId Where bo.CostRateToUse = 1 and p.ProjectId = ? "
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@ProjectID", DbType.Guid, New Guid(DBAccess.GetCPGuid(sProjectId))))
            drReader = oDBVal.ExecuteReader(strSql, oParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
            ' Any first row means True. The selected column is never inspected.
            If drReader.Read Then
                sUseResourceCostRate = True
            Else
                sUseResourceCostRate = False
            End If
        Catch ex As Exception
            Throw New Exception(msOBJECT_NAME & ".GetUseResourceCostRate -> " & ex.Message)
        Finally
            If Not drReader Is Nothing Then
                drReader.Close()
                drReader.Dispose()
                drReader = Nothing
            End If

            If Not oDBVal Is Nothing Then ' Clean DBAccess
                oDBVal.ReleaseObjects()
                oDBVal = Nothing
            End If
            oParameters = Nothing
        End Try

        Return sUseResourceCostRate
    End Function

    ''' <summary>
    ''' Starts from "disabled" and returns False only when the assigned resource is a current,
    ''' non-deleted member of a workgroup that the logged-in resource can access. Invalid ids and no
    ''' match both return True.
    ''' </summary>
    Public Function CheckAvailCalDisable(ByVal sResourceId As String, ByVal sAssResourceId As String) As Boolean
        Dim strSql As String = String.Empty
        Dim drReader As IDataReader = Nothing
        ' True is also the result for invalid input, because validation returns this initial
        ' value.
        Dim sDisableAvailCal As Boolean = True
        Dim oDBVal As DBAccess = Nothing
        Dim oParameters As New ArrayList

        'Validating both resources
        If (CPUtilities.ValidateGuidList(sResourceId) And CPUtilities.ValidateGuidList(sAssResourceId)) = False Then
            Return sDisableAvailCal
        End If

        Try
            If msConnectionString.Length > 1 Then
                oDBVal = New DBAccess(msConnectionString, msProvider)
            Else
                oDBVal = New DBAccess()
            End If
            ''bug 463770: Filter workgroups by Org \ browse
            strSql = "SELECT wgm.WorkgroupId " & _
                     "FROM WorkgroupMember wgm  WITH (NOLOCK) " & _
                     "INNER JOIN Resources r  WITH (NOLOCK)  ON wgm.resourceid = r.resourceid AND wgm.historical = 0 AND r.deleted = 0 " & _
                     " WHERE wgm.WorkgroupId in (SELECT WorkgroupId FROM dbo.FT_GetAccessibleWorkGroups(?, 1, 0, 0, null)) " & _
                     " AND wgm.ResourceId = ? "
            ' The logged-in resource goes in first, as a string, for the workgroup function's
            ' placeholder. The assigned resource goes in second, as a Guid, for the member filter.
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@LoggedInResourceId", DbType.String, sResourceId))
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sAssResourceId))))
            drReader = oDBVal.ExecuteReader(strSql, oParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
            ' One matching membership row is enough to enable the calendar.
            If drReader.Read Then
                sDisableAvailCal = False
            Else
                sDisableAvailCal = True
            End If
        Catch ex As Exception
            Throw New Exception(msOBJECT_NAME & ".CheckAvailCalDisable -> " & ex.Message)
        Finally
            If Not drReader Is Nothing Then
                drReader.Close()
                drReader.Dispose()
                drReader = Nothing
            End If

            If Not oDBVal Is Nothing Then ' Clean DBAccess
                oDBVal.ReleaseObjects()
                oDBVal = Nothing
            End If
            oParameters = Nothing
        End Try

        Return sDisableAvailCal
    End Function

    ''' <summary>
    ''' Returns True when at least one Time row exists for the task and resource, and False
    ''' otherwise. Only the resource id is validated, and the variable name is kept from the
    ''' calendar check.
    ''' </summary>
    Public Function CheckTimeExist(ByVal sTaskId As String, ByVal sResourceId As String) As Boolean
        Dim strSql As String = String.Empty
        Dim drReader As IDataReader = Nothing
        Dim sDisableAvailCal As Boolean = False
        Dim oDBVal As DBAccess = Nothing
        Dim oParameters As New ArrayList

        'Validating  the resource
        If CPUtilities.ValidateGuidList(sResourceId) = False Then
            Return sDisableAvailCal
        End If

        Try
            If msConnectionString.Length > 1 Then
                oDBVal = New DBAccess(msConnectionString, msProvider)
            Else
                oDBVal = New DBAccess()
            End If

            ' TOP 1 1 lets the query stop at the first match, because only existence matters.
            strSql = "SELECT TOP 1 1 FROM Time  WITH (NOLOCK) WHERE TaskId=? and ResourceId=?"
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@TaskId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sTaskId))))
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sResourceId))))

            drReader = oDBVal.ExecuteReader(strSql, oParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
            ' A row means time exists. The value 1 that is selected is never read.
            If drReader.Read Then
                sDisableAvailCal = True
            End If
        Catch ex As Exception
            Throw New Exception(msOBJECT_NAME & ".CheckTimeExist -> " & ex.Message)
        Finally
            If Not drReader Is Nothing Then
                drReader.Close()
                drReader.Dispose()
                drReader = Nothing
            End If

            If Not oDBVal Is Nothing Then ' Clean DBAccess
                oDBVal.ReleaseObjects()
                oDBVal = Nothing
            End If
            oParameters = Nothing
        End Try

        Return sDisableAvailCal
    End Function

    ''' <summary>
    ''' Returns True when any Expense row matches the assignment's project, associated task and
    ''' resource. The assignment is located by its TaskAssignmentId.
    ''' </summary>
    Public Function CheckExpenseExist(ByVal sTaskAssignmentId As String, ByVal sResourceId As String) As Boolean
        Dim strSql As String = String.Empty
        Dim drReader As IDataReader = Nothing
        Dim sDisableAvailCal As Boolean = False
        Dim oDBVal As DBAccess = Nothing
        Dim oParameters As New ArrayList

        'Validating resource
        If CPUtilities.ValidateGuidList(sResourceId) = False Then
            Return sDisableAvailCal
        End If

        Try
            If msConnectionString.Length > 1 Then
                oDBVal = New DBAccess(msConnectionString, msProvider)
            Else
                oDBVal = New DBAccess()
            End If
            ' The join ties the expense to the assignment on project, task and resource. Only the
            ' assignment id is sent as a parameter.
            strSql = " SELECT  e.ResourceId " & _
                     " FROM Expense e  WITH (NOLOCK), TaskAssignment ta  WITH (NOLOCK)" & _
                     " WHERE(e.ProjectId = ta.ProjectId) " & _
                     " AND e.AssociatedTaskId=ta.TaskId " & _
                     " AND e.ResourceId=ta.ResourceId " & _
                     "  and ta.TaskAssignmentid = ?"
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@TaskAssignmentId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sTaskAssignmentId))))

            drReader = oDBVal.ExecuteReader(strSql, oParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
            ' Any row means an expense exists. The selected ResourceId is not read.
            If drReader.Read Then
                sDisableAvailCal = True
            End If
        Catch ex As Exception
            Throw New Exception(msOBJECT_NAME & ".CheckExpenseExist -> " & ex.Message)
        Finally
            If Not drReader Is Nothing Then
                drReader.Close()
                drReader.Dispose()
                drReader = Nothing
            End If

            If Not oDBVal Is Nothing Then ' Clean DBAccess
                oDBVal.ReleaseObjects()
                oDBVal = Nothing
            End If
            oParameters = Nothing
        End Try

        Return sDisableAvailCal
    End Function

    ''' <summary>
    ''' Decides whether to disable automatic task handling. Invalid ids give False, a project
    ''' without a ProjectFiscalOffice row gives True, and otherwise the assignment's LoadingMethod
    ''' decides.
    ''' </summary>
    Public Function CheckAutoTask(ByVal sProjectId As String, ByVal sTaskAssignmentId As String) As Boolean
        Dim strSql As String = String.Empty
        Dim drReader As IDataReader = Nothing
        Dim sDisableAutoTask As Boolean = False
        Dim bIsFiscalOffice As Boolean
        Dim oDBVal As DBAccess = Nothing
        Dim oParameters As New ArrayList

        'Validating both taskassignmentid and projectid
        If (CPUtilities.ValidateGuidList(sProjectId) And CPUtilities.ValidateGuidList(sTaskAssignmentId)) = False Then
            Return sDisableAutoTask
        End If

        Try
            If msConnectionString.Length > 1 Then
                oDBVal = New DBAccess(msConnectionString, msProvider)
            Else
                oDBVal = New DBAccess()
            End If
            ' This first query only tests whether the project has a fiscal-office row.
            strSql = "SELECT TOP 1 * FROM ProjectFiscalOffice  WITH (NOLOCK) WHERE ProjectId=?"
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@ProjectId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sProjectId))))
            drReader = oDBVal.ExecuteReader(strSql, oParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
            ' Without such a row the method returns True, and the second query is skipped.
            If drReader.Read Then
                bIsFiscalOffice = True
            Else
                sDisableAutoTask = True
            End If
            ' Clears the list so the second query gets only the assignment id.
            oParameters.Clear()
            If bIsFiscalOffice Then
                ' The first reader is closed before the same DBAccess runs the second query.
                If Not drReader Is Nothing Then
                    drReader.Close()
                    drReader.Dispose()
                    drReader = Nothing
                End If

                If Not oDBVal Is Nothing Then ' Clean DBAccess
                    oDBVal.ReleaseObjects()
                End If


                ' Reads LoadingMethod for the assignment. A missing assignment row also gives
                ' True.
                strSql = "SELECT LoadingMethod FROM TaskAssignment  WITH (NOLOCK) WHERE TaskAssignmentId = ?"
                oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@TaskAssignmentId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sTaskAssignmentId))))
                drReader = oDBVal.ExecuteReader(strSql, oParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
                If drReader.Read Then
                    ' LoadingMethod values 0 and 3 keep the feature enabled (False), and every
                    ' other value disables it. VB's Or evaluates both conversions.
                    If CInt(drReader.GetValue(0)) = 0 Or CInt(drReader.GetValue(0)) = 3 Then
                        sDisableAutoTask = False
                    Else
                        sDisableAutoTask = True
                    End If
                Else
                    sDisableAutoTask = True
                End If
            End If

        Catch ex As Exception
            Throw New Exception(msOBJECT_NAME & ".CheckAutoTask -> " & ex.Message)
        Finally
            If Not drReader Is Nothing Then
                drReader.Close()
                drReader.Dispose()
                drReader = Nothing
            End If

            If Not oDBVal Is Nothing Then ' Clean DBAccess
                oDBVal.ReleaseObjects()
                oDBVal = Nothing
            End If
            oParameters = Nothing
        End Try

        Return sDisableAutoTask
    End Function

    ''' <summary>
    ''' Returns True when the engagement's billing office restricts task assignments and the
    ''' restriction is not lifted. It is lifted only when the office allows an override and the
    ''' engagement sets it. An invalid id or no row gives False.
    ''' </summary>
    Public Function CheckRestrictTaskAssFeature(ByVal sEngagementId As String) As Boolean
        Dim strSql As String = String.Empty
        Dim drReader As IDataReader = Nothing
        Dim bRestrictAssig As Boolean = False
        Dim bAllowOverrideTaskRestriction As Boolean
        Dim bOverrideTaskRestriction As Boolean
        Dim bIsRequestOnly As Boolean
        Dim oDBVal As DBAccess = Nothing
        Dim oParameters As New ArrayList

        'Validating engagementid
        If CPUtilities.ValidateGuidList(sEngagementId) = False Then
            Return bRestrictAssig
        End If

        Try
            If msConnectionString.Length > 1 Then
                oDBVal = New DBAccess(msConnectionString, msProvider)
            Else
                oDBVal = New DBAccess()
            End If
            ' The three columns are read by position: the restriction flag, whether an override is
            ' allowed, and the engagement's override.
            strSql = "SELECT B.RestrictTaskAssignments, B.AllowOverrideTaskRestriction, E.OverrideTaskRestriction FROM BillingOfficeInvoiceDefaults B  WITH (NOLOCK), Engagement E  WITH (NOLOCK) WHERE B.BillingOfficeID = E.BillingOfficeID and E.EngagementId=?"
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@EngagementId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sEngagementId))))
            drReader = oDBVal.ExecuteReader(strSql, oParameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
            If drReader.Read Then
                ' The variable named bIsRequestOnly holds the RestrictTaskAssignments column.
                bIsRequestOnly = drReader.GetBoolean(0)
                bAllowOverrideTaskRestriction = drReader.GetBoolean(1)
                bOverrideTaskRestriction = drReader.GetBoolean(2)
                ' Truth table: restriction off gives False. Restriction on with no override
                ' allowed gives True. Override allowed but not set gives True. Override allowed
                ' and set gives False.
                If bIsRequestOnly And bAllowOverrideTaskRestriction = False Then
                    bRestrictAssig = True
                Else
                    If bIsRequestOnly And bAllowOverrideTaskRestriction And bOverrideTaskRestriction = False Then
                        bRestrictAssig = True
                    Else
                        bRestrictAssig = False
                    End If
                End If
            End If
        Catch ex As Exception
            Throw New Exception(msOBJECT_NAME & ".CheckRestrictTaskAssFeature -> " & ex.Message)
        Finally
            If Not drReader Is Nothing Then
                drReader.Close()
                drReader.Dispose()
                drReader = Nothing
            End If

            If Not oDBVal Is Nothing Then ' Clean DBAccess
                oDBVal.ReleaseObjects()
                oDBVal = Nothing
            End If
            oParameters = Nothing
        End Try
        Return bRestrictAssig
    End Function

    ''' <summary>
    ''' Returns the EnableResourceLeveling setting from ServerSettings, and False when the table has
    ''' no rows.
    ''' </summary>
    Public Function GetEnableResourceLeveling() As Boolean
        Dim strSql As String = String.Empty
        Dim drReader As IDataReader = Nothing
        Dim bEnableResourceLeveling As Boolean = False
        Dim oDBVal As DBAccess = Nothing
        Dim oParameters As New ArrayList

        Try
            If msConnectionString.Length > 1 Then
                oDBVal = New DBAccess(msConnectionString, msProvider)
            Else
                oDBVal = New DBAccess()
            End If
            ' The query has no parameters, so Nothing is passed as the parameter list.
            strSql = "SELECT EnableResourceLeveling FROM ServerSettings  WITH (NOLOCK)"
            drReader = oDBVal.ExecuteReader(strSql, Nothing, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
            ' Only the first row is used, even if more exist.
            If drReader.Read Then
                bEnableResourceLeveling = drReader.GetBoolean(0)
            End If
        Catch ex As Exception
            Throw New Exception(msOBJECT_NAME & ".GetEnableResourceLeveling -> " & ex.Message)
        Finally
            If Not drReader Is Nothing Then
                drReader.Close()
                drReader.Dispose()
                drReader = Nothing
            End If

            If Not oDBVal Is Nothing Then ' Clean DBAccess
                oDBVal.ReleaseObjects()
                oDBVal = Nothing
            End If
        End Try

        Return bEnableResourceLeveling
    End Function

    ''' <summary>
    ''' Runs CPPrepareData for a request and resource and returns the first column of every row
    ''' joined in order, so a long text split across rows comes back whole. It then runs
    ''' PND_SaveWorkDaysConvToDay for the same resource and request.
    ''' </summary>
    Public Function AllocateResourceEffort(ByVal sResourceId As String, ByVal sSessionRequest As String, ByVal sXML As String, ByVal sType As String) As StringBuilder
        Dim strSP As String = String.Empty
        Dim dbrRes As IDataReader = Nothing
        Dim oDBVal As DBAccess = Nothing
        Dim oParameters As New ArrayList
        Dim sRet As New StringBuilder
        Try
            If msConnectionString.Length > 1 Then
                oDBVal = New DBAccess(msConnectionString, msProvider)
            Else
                oDBVal = New DBAccess()
            End If
            ' Parameters go in as request id, type, resource, then the XML text.
            strSP = "CPPrepareData"
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@RequestId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sSessionRequest))))
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@Type", DbType.String, sType))
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sResourceId))))
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@STRXML", DbType.String, sXML))

            ' SequentialAccess streams the columns in order. Only column 0 is read here.
            dbrRes = oDBVal.ExecuteReader(strSP, oParameters, CommandType.StoredProcedure, CommandBehavior.SequentialAccess, miCommandTimeout)
            ' With no rows the returned StringBuilder stays empty. Otherwise, for example, rows
            ' "ab" and "cd" give "abcd".
            If dbrRes.Read() Then
                sRet.Append(dbrRes.GetString(0))

                While dbrRes.Read()
                    sRet.Append(dbrRes.GetString(0))
                End While
            End If

            oParameters.Clear()
            ' The second procedure receives the same request id, named @SessionId here.
            strSP = "PND_SaveWorkDaysConvToDay"
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sResourceId))))
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@SessionId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sSessionRequest))))
            ' Its return value is ignored, and it is run with a literal timeout of 0 instead of
            ' miCommandTimeout.
            oDBVal.ExecuteScalar(strSP, oParameters, CommandType.StoredProcedure, 0)

        Catch ex As Exception
            Throw New Exception(msOBJECT_NAME & ".AllocateResourceEffort -> " & ex.Message)
        Finally
            If Not dbrRes Is Nothing Then ' Close the reader
                dbrRes.Close()
                dbrRes.Dispose()
                dbrRes = Nothing
            End If
            If Not oDBVal Is Nothing Then ' Clean DBAccess
                oDBVal.ReleaseObjects()
                oDBVal = Nothing
            End If
            oParameters = Nothing
        End Try
        Return sRet
    End Function

    Public Function CheckDeleteAssignment(ByVal sTaskAssignmentId As String) As Long
        Dim oDBVal As DBAccess = Nothing
        Dim oParameters As New ArrayList
        Dim htOPParameters As Hashtable
        Dim sDeleted As Long = 0

        'Validating taskassignmentid
        If CPUtilities.ValidateGuidList(sTaskAssignmentId) = False Then
            Return 0
        End If

        Try
            'Retrieving the DB connection string and instantiating the DB class obj
            If msConnectionString.Length > 1 Then
                oDBVal = New DBAccess(msConnectionString, msProvider)
            Else
                oDBVal = New DBAccess()
            End If

            'Get Value from DB
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@TaskAssignmentId", DbType.Guid, New Guid(sTaskAssignmentId.ToUpper())))
            ' An Int16 output parameter initialised to 0. The procedure fills it.
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@Deleted", DbType.Int16, 0, ParameterDirection.Output))
            ' Output values come back in a Hashtable keyed by parameter name.
            htOPParameters = oDBVal.ExecuteSPWithOutputValue("CheckDeleteAssignment", oParameters, CommandType.StoredProcedure, miCommandTimeout)
            If Not htOPParameters Is Nothing Then
                ' CShort reads the Int16 output, which is then widened into the Long result.
                sDeleted = CShort(htOPParameters("@Deleted"))
            End If
        Catch ex As Exception
            Throw New Exception(msOBJECT_NAME & ".CheckDeleteAssignment -> " & ex.Message)
        Finally
            If Not oParameters Is Nothing Then
                oParameters.Clear()
                oParameters = Nothing
            End If
            If Not oDBVal Is Nothing Then
                oDBVal.ReleaseObjects()
                oDBVal = Nothing
            End If
        End Try
        Return sDeleted
    End Function
#End Region

#Region "Private Functions"
    ''' <summary>
    ''' Runs a stored procedure into the caller's DataSet on a fresh DBAccess. Both the DataSet and
    ''' the parameter list are ByRef: the DataSet is replaced by the loaded one and the list is set
    ''' to Nothing for the caller. It always returns 1 or throws.
    ''' </summary>
    Private Function ExecuteSPToDataset(ByVal sStoredProcedure As String, ByRef oParameters As ArrayList, ByRef oDataSet As DataSet, Optional ByVal sTableName As String = "") As Long
        Dim oDBVal As DBAccess = Nothing
        Dim iPosition As Integer
        Try

            If msConnectionString.Length > 1 Then
                oDBVal = New DBAccess(msConnectionString, msProvider)
            Else
                oDBVal = New DBAccess()
            End If
            ' AddWithKey also loads primary-key information into the resulting tables.
            oDataSet = oDBVal.ExecuteDataSet(sStoredProcedure, oParameters, CommandType.StoredProcedure, MissingSchemaAction.AddWithKey, miCommandTimeout)
            If sTableName <> "" Then
                ' Renames only the last table. If the procedure returns no tables, the index is -1
                ' and the rename throws.
                iPosition = oDataSet.Tables.Count - 1
                oDataSet.Tables(iPosition).TableName = sTableName
            End If
        Catch ex As Exception
            ' Prefixed with the helper name only. The calling method adds its own prefix, as in
            ' "<prefix>.PopulateResources -> ExecuteSPToDataset -> msg".
            Throw New Exception("ExecuteSPToDataset -> " & ex.Message)
        Finally
            If Not oDBVal Is Nothing Then ' Clean DBAccess
                oDBVal.ReleaseObjects()
                oDBVal = Nothing
            End If
            ' Because the list is ByRef, this sets the caller's variable to Nothing as well.
            oParameters = Nothing
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Text-command counterpart of ExecuteSPToDataset, with the same ByRef replacement of the
    ''' DataSet, the same last-table rename and the same clearing of the parameter list.
    ''' </summary>
    Private Function ExecuteToDataset(ByVal strSql As String, ByRef oParameters As ArrayList, ByRef oDataSet As DataSet, Optional ByVal sTableName As String = "") As Long
        Dim oDBVal As DBAccess = Nothing
        Dim iPosition As Integer
        Try

            If msConnectionString.Length > 1 Then
                oDBVal = New DBAccess(msConnectionString, msProvider)
            Else
                oDBVal = New DBAccess()
            End If
            ' The question-mark placeholders in strSql are filled from oParameters in list order.
            oDataSet = oDBVal.ExecuteDataSet(strSql, oParameters, CommandType.Text, MissingSchemaAction.AddWithKey, miCommandTimeout)
            If sTableName <> "" Then
                iPosition = oDataSet.Tables.Count - 1
                oDataSet.Tables(iPosition).TableName = sTableName
            End If
        Catch ex As Exception
            Throw New Exception("ExecuteToDataset -> " & ex.Message)
        Finally
            If Not oDBVal Is Nothing Then ' Clean DBAccess
                oDBVal.ReleaseObjects()
                oDBVal = Nothing
            End If
            oParameters = Nothing
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Runs SaveTaskAssignment inside the caller's transaction, collects the changed demand ids
    ''' from its two result sets, and publishes them. It returns 1 even when resId fails validation,
    ''' in which case nothing is saved.
    ''' </summary>
    Private Function SaveAll(ByVal taskId As String, ByVal resId As String, ByVal complete As Boolean, ByVal sessionRequestId As String, ByVal bExternal As Boolean, ByRef oDbAccess As CommonServices.DataAccess.DBAccess, sessionId As Guid) As Long
        If CPUtilities.ValidateGuidList(resId) = False Then
            ' SaveAssignment has already validated this id, so this check repeats that guard.
            Return 1
        End If
        Try
            Dim projectPlanChanges As New List(Of DemandChange)
            Dim projectRequestChanges As New List(Of DemandChange)
            ' Parsed directly without GetCPGuid. The same Guid is used for the parameter and for
            ' publishing.
            Dim resourceId As Guid = New Guid(resId)

            Dim dbParams As New ArrayList From {
                    New CommonServices.DataAccess.CPDBParameter("@TaskId", DbType.Guid, New Guid(DBAccess.GetCPGuid(taskId))),
                    New CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, resourceId),
                    New CommonServices.DataAccess.CPDBParameter("@STRXML", DbType.String, TA_AssignmentXml),
                    New CommonServices.DataAccess.CPDBParameter("@bComplete", DbType.Boolean, complete),
                    New CommonServices.DataAccess.CPDBParameter("@SessionRequestId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sessionRequestId))),
                    New CommonServices.DataAccess.CPDBParameter("@bExternal", DbType.Boolean, bExternal)
                }

            ' ExecuteReaderWithTran runs on the caller's DBAccess, so the save commits or rolls
            ' back together with the qualification and field writes.
            Using dr As IDataReader = oDbAccess.ExecuteReaderWithTran("SaveTaskAssignment", dbParams, CommandType.StoredProcedure, CommandBehavior.Default, miCommandTimeout)
                While dr.Read
                    ' The first result set holds project-plan rows. Column 0 is the id, and column
                    ' 1 set to true marks a delete; otherwise the row is an update.
                    projectPlanChanges.Add(New DemandChange(If(dr.GetBoolean(1), ChangeType.Delete, ChangeType.Update), dr.GetGuid(0)))
                End While

                ' The second result set is optional and holds project-request rows in the same
                ' two-column shape.
                If dr.NextResult Then
                    While dr.Read
                        projectRequestChanges.Add(New DemandChange(If(dr.GetBoolean(1), ChangeType.Delete, ChangeType.Update), dr.GetGuid(0)))
                    End While
                End If
            End Using

            ' The reader is already disposed at this point. When there is no HTTP context, the
            ' null-conditional passes Nothing for the URL. Both lists are published, even when
            ' they are empty.
            DemandChangePublisher.PublishDemandChanges(resourceId, sessionId, HttpContext.Current?.Request.Url, projectPlanChanges, DemandType.ProjectPlan)
            DemandChangePublisher.PublishDemandChanges(resourceId, sessionId, HttpContext.Current?.Request.Url, projectRequestChanges, DemandType.ProjectRequest)
        Catch e As Exception
            Throw New Exception(String.Concat(msOBJECT_NAME, ".SaveAll -> ", e.Message))
        End Try

        Return 1
    End Function

    ''' <summary>
    ''' Saves user-defined field values from XML. Each root element nested directly in a root
    ''' element is passed as its own XML to a new ConfigurableFields instance. It returns 1, or lets
    ''' a parse or save exception reach SaveAssignment's rollback.
    ''' </summary>
    Private Function UpdateUDF(ByVal sResourceId As String, ByVal strEntityAbb As String, ByVal strXml As String, ByRef oDBAccess As CommonServices.DataAccess.DBAccess) As Long
        Dim oConfigurableFields As Albezo.BusinessServices.ConfigurableFields.ConfigurableFields
        Dim oConfigurableFieldsNodes As XmlNodeList
        Dim oConfigurableFieldsDoc As Xml.XmlDocument
        Dim oConfiguableNode As XmlNode
        Dim i As Integer

        oConfigurableFields = Nothing
        oConfigurableFieldsNodes = Nothing
        oConfigurableFieldsDoc = New Xml.XmlDocument
        ' A malformed string throws XmlException here. There is no local Try, so it propagates
        ' directly.
        oConfigurableFieldsDoc.LoadXml(strXml)
        ' For example, <root><root .../><root .../></root> selects the two inner elements, and
        ' each one is saved separately.
        oConfigurableFieldsNodes = oConfigurableFieldsDoc.SelectNodes("//root/root")

        ' With no matching nodes the loop does nothing, and the method still returns 1.
        For i = 0 To oConfigurableFieldsNodes.Count - 1
            oConfiguableNode = oConfigurableFieldsNodes(i)
            oConfigurableFields = New Albezo.BusinessServices.ConfigurableFields.ConfigurableFields
            oConfigurableFields.sxmlUDF = oConfiguableNode.OuterXml
            ' A fresh instance is created for each node, so no field values carry over from one
            ' save to the next.
            oConfigurableFields.Save(True)
        Next

        Return 1
    End Function

    ''' <summary>
    ''' Saves the qualification XML through Qualification_SaveAll, recording the resource as the
    ''' updater, inside the transaction of the passed DBAccess.
    ''' </summary>
    Private Function UpdateQualification(ByVal sResourceId As String, ByRef oDBAccess As CommonServices.DataAccess.DBAccess) As Long
        Dim oParameters As New ArrayList
        Try
            ' The resource id is sent as @UpdatedBy, followed by the XML payload.
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@UpdatedBy", DbType.Guid, New Guid(DBAccess.GetCPGuid(sResourceId))))
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@STRXML", DbType.String, TA_QualificationXml))
            ' The transactional variant is used, so the write is undone if a later step in
            ' SaveAssignment fails.
            oDBAccess.ExecuteWithTran("Qualification_SaveAll", oParameters, CommandType.StoredProcedure, miCommandTimeout)
        Catch ex As Exception
            Throw New Exception(msOBJECT_NAME & ".UpdateQualification -> " & ex.Message)
        Finally
            oParameters = Nothing
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Applies a request's demand to the project team and publishes which team rows changed. It
    ''' returns "0" on success and the exception message on failure; it does not throw.
    ''' </summary>
    Public Function UpdateProjectTeamRequest(ByVal sSessionRequest As String, ByVal sType As String, ByVal resourceId As Guid, ByVal sessionId As Guid) As String 'pushing use of sessionrequest to session request info
        Try
            Dim requestInfos As New List(Of DemandChange)

            ' Unlike the other methods, this one treats a null or whitespace connection string as
            ' missing. The Using block disposes the DBAccess at the end.
            Using oDBVal As DBAccess = If(String.IsNullOrWhiteSpace(msConnectionString), New DBAccess(), New DBAccess(msConnectionString, msProvider))
                ' The SELECT runs before UpdateProjectTeamDemand, so it compares against values
                ' from before the update and lists the rows about to change. NOCOUNT keeps
                ' row-count messages out of the results.
                Dim sCommand As String = "SET NOCOUNT ON;" & vbNewLine & vbNewLine &
                    "SELECT pt.ProjectTeamId" & vbNewLine &
                    "FROM ProjectTeam pt WITH (NOLOCK)" & vbNewLine &
                    "     INNER JOIN ProjectTeamRequest ptr WITH (NOLOCK) ON ptr.LevRequestId = @RequestId" & vbNewLine &
                    "                                                        AND ptr.Cancel = 0x00" & vbNewLine &
                    "                                                        AND ptr.ProjectTeamId = pt.ProjectTeamId" & vbNewLine &
                    "WHERE pt.Deleted = 0x00" & vbNewLine &
                    "      AND (pt.EstimatedHours <> ptr.EstimatedHours" & vbNewLine &
                    "      OR pt.DemandHours <> CASE" & vbNewLine &
                    "                               WHEN ptr.DemandHours < 0" & vbNewLine &
                    "                               THEN 0" & vbNewLine &
                    "                               ELSE ptr.DemandHours" & vbNewLine &
                    "                           END" & vbNewLine &
                    "      OR pt.StartDate <> ptr.StartDate" & vbNewLine &
                    "      OR pt.FinishDate <> ptr.FinishDate);" & vbNewLine & vbNewLine &
                    "EXEC UpdateProjectTeamDemand @RequestId, @Type;" & vbNewLine & vbNewLine &
                    "SET NOCOUNT OFF;"
                ' This command uses named @RequestId and @Type markers, and @RequestId appears in
                ' both the SELECT and the EXEC.
                Dim args As New ArrayList From {
                    New CommonServices.DataAccess.CPDBParameter("@RequestId", DbType.Guid, New Guid(DBAccess.GetCPGuid(sSessionRequest))),
                    New CommonServices.DataAccess.CPDBParameter("@Type", DbType.String, sType)
                }

                ' Each returned row is a ProjectTeamId whose estimated hours, demand hours, start
                ' or finish date differ from the request. A negative request demand counts as 0,
                ' so -5 against 0 is not a difference.
                Using dr As IDataReader = oDBVal.ExecuteReader(sCommand, args, CommandType.Text, CommandBehavior.Default, miCommandTimeout)
                    While dr.Read()
                        requestInfos.Add(New DemandChange(ChangeType.Update, dr.GetGuid(0)))
                    End While
                End Using
            End Using

            ' Every row found is published as a project-plan update, with a null URL when there is
            ' no HTTP context.
            DemandChangePublisher.PublishDemandChanges(resourceId, sessionId, HttpContext.Current?.Request.Url, requestInfos, DemandType.ProjectPlan)
        Catch ex As Exception
            ' The error is returned to the caller as text rather than thrown.
            Return ex.Message.ToString()
        End Try
        Return "0"
    End Function

    ''' <summary>
    ''' Runs ValidateFormulas for the TASK entity, then UpdateUDFCalculationField for the given
    ''' task, both on the DBAccess passed in, and commits in Finally.
    ''' </summary>
    Private Function UpdateUDFCalculationField(ByVal sTaskId As String, ByRef oDbAccess As CommonServices.DataAccess.DBAccess) As Long
        Dim oParameters As New ArrayList
        Try
            'Check and add DefaultValueFormulaID to prevent breaking.
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@sEntity", DbType.String, "TASK"))
            ' Guid.Empty is passed as the billing office for both procedures.
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@sBillingOfficeId", DbType.Guid, Guid.Empty))
            oDbAccess.ExecuteWithTran("ValidateFormulas", oParameters, CommandType.StoredProcedure, 0)

            ' A new list, so the second procedure receives only its own three parameters.
            oParameters = New ArrayList
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@sEntity", DbType.String, "TASK"))
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@sEntityId", DbType.String, sTaskId))
            oParameters.Add(New CommonServices.DataAccess.CPDBParameter("@sBillingOfficeId", DbType.Guid, Guid.Empty))

            ' The commit in the Finally below runs whether this call succeeds or throws. A timeout
            ' of 0 is passed here as well.
            oDbAccess.ExecuteWithTran("UpdateUDFCalculationField", oParameters, CommandType.StoredProcedure, 0)
        Catch ex As Exception
            Throw New Exception(msOBJECT_NAME & ".UpdateUDFCalculationField -> " & ex.Message)
        Finally
            'Defect 1015 - SQL transactions are committed in TAR
            oDbAccess.CommitTran()
            If Not oParameters Is Nothing Then
                oParameters.Clear()
                oParameters = Nothing
            End If
        End Try
        Return 1
    End Function
#End Region

End Class
End Namespace
