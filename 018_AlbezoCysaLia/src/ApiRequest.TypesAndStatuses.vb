Imports System.Text
Imports System.Runtime.InteropServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CysaLia.COMUtility
Imports Albezo.CommonServices.Enumerations
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.Workflow.COMAPI

Partial Public Class ApiRequest
	Inherits APIBase
       Implements Albezo.Base.BusinessBase.IRequestBase


       ''' -----------------------------------------------------------------------------
       ''' Procedure	:	GetResponsibles
       ''' Description	:	Gets a list of all Active resources names and alternate names
       '''         usually used to populate the initiated by. It retrieves ALL active resource names,
       '''         as Initiated by can be set to any resource regardless of system license.
       '''     if sSearchString is empty then all records will be returned
       ''' 	Input the search string.
       ''' 	Returns a dataset containing all the resource names and alternate names
       ''' -----------------------------------------------------------------------------
       Public Function GetResponsibles(Optional ByVal sSearchString As String = "") As DataSet
           Dim ctx As New System.Diagnostics.StackFrame
           ' Errors are gathered in this clone and copied into the shared mCPEx in Finally, so a
           ' failed query is not rethrown and the caller gets an empty DataSet.
           Dim oEx As ApiException = mCPEx.Clone()
           Dim results As New DataSet
           Dim dba As DBAccess = Nothing
           Dim parameters As New ArrayList
           Dim sSQLstring As String
           Dim sValue As String = String.Empty

           Try
               oEx.SetSource(ctx)
               ctx = Nothing
               Me._Action = CPObjectAction.View

               If mCPCon.Connected Then

                   ' A trailing wildcard makes this a prefix match: "smi" becomes "smi%", and an
                   ' empty search becomes "%", which matches every non-null name.
                   sValue = sSearchString & "%"

                   ' OPTMIZED QUERY
                   ' Removed unnecessary join to WorkgroupMember xwg table which only contained seld-joins and an unused top1anchorid column

                   sSQLstring = "select r.ResourceId, r.Name, r.AlternateName " & _
                                   "from Resources r WITH (NOLOCK) " & _
                                   "INNER JOIN  workgroupmember wgm WITH (NOLOCK) ON wgm.resourceId=r.resourceId and wgm.historical=0 and r.deleted=0 " & _
                                   " WHERE ((r.Name is not null and Upper(r.Name) LIKE UPPER(?) ESCAPE '|') " & _
                                   "OR (r.AlternateName is not null and Upper(r.AlternateName) LIKE UPPER(?) ESCAPE '|')) " & _
                                   "ORDER BY r.Name, r.AlternateName"

                   'Create the Database access object
                   dba = New DBAccess(mCPCon.ConnectionString, "SqlClient")
                   ' The query has two positional ? placeholders, one for Name and one for
                   ' AlternateName, so the same value is bound twice in that order.
                   parameters.Add(New CPDBParameter("@P1", DbType.String, sValue, ParameterDirection.Input))
                   parameters.Add(New CPDBParameter("@P2", DbType.String, sValue, ParameterDirection.Input))

                   results = dba.ExecuteDataSet(sSQLstring, parameters, CommandType.Text, MissingSchemaAction.Add, 0)

               Else
                   oEx.SetError(-25, "No connection to the database", True, "")
               End If
           Catch ex As Exception
               oEx.CopyError(ex, True)
           Finally
               ' Copied in Finally so that success, a logical error set above and a caught
               ' exception all reach the shared exception object and its log the same way.
               mCPEx.CopyError(oEx, False)
               mCPEx.WriteLogs(False)
               oEx.Dispose()

               If dba IsNot Nothing Then
                   ' Released in Finally so the database objects are freed even when
                   ' ExecuteDataSet throws.
                   dba.ReleaseObjects()
               End If
               parameters = Nothing
           End Try

           'return the results table
           Return results
       End Function

       ''' -----------------------------------------------------------------------------
       ''' Description	:	Gets the following pieces of information
       ''' 1. Request types that are enabled for the resource demand info
       ''' 2. Resource demand info is mandatory or not for that request type
       ''' Return      :   A dataset containing info about resource demand
       ''' ------------------------------------------------------------------------------
       Public Function GetRDSetInfo(ByVal sReqType As String) As DataSet
           Dim ctx As New System.Diagnostics.StackFrame
           Dim results As New DataSet
           Dim dba As DBAccess = Nothing
           Dim parameters As New ArrayList
           Dim sSQLstring As String
           Dim oEx As ApiException = mCPEx.Clone()

           Try
               oEx.SetSource(ctx)
               ctx = Nothing
               If mCPCon.Connected() Then
                   ' A Nothing sReqType throws here; the Catch below logs it and the empty
                   ' DataSet is returned.
                   If sReqType.Length > 0 Then
                       'Create the Database access object
                       dba = New DBAccess(mCPCon.ConnectionString, "SqlClient")

                       ' OPTMIZED QUERY -- Removed unused @accessright variable
                       sSQLstring = "Select EnableResDemandInfo, ResDemandInfoMandatory from " & _
                                    " Requesttype WITH (NOLOCK) where Code = ?"

                       parameters.Add(New CPDBParameter("@P1", DbType.String, sReqType, ParameterDirection.Input))
                       results = dba.ExecuteDataSet(sSQLstring, parameters, CommandType.Text, MissingSchemaAction.Add, 0)
                   Else
                       ' An empty request type never reaches the database, and the caller gets an
                       ' empty DataSet with error -7.
                       oEx.SetError(-7, "Missing or invalid parameter.", True, "")
                   End If
               Else
                   oEx.SetError(-25, "No connection to the database", True, "")
               End If
           Catch ex As Exception
               oEx.CopyError(ex, True)
           Finally
               ' Update Exception
               mCPEx.CopyError(oEx, False)
               mCPEx.WriteLogs(False)
               ' Release Exception Object
               oEx.Dispose()
               ' Release DB access object and parameter array
               If dba IsNot Nothing Then
                   dba.ReleaseObjects()
               End If
               parameters = Nothing
           End Try

           'return the results table
           Return results
       End Function

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       '''     Returns a dataset containing a list of available states that the resource can move the request to. 
       ''' </summary>
       ''' <param name="sRequestId">A string containing the RequestId</param>
       ''' <param name="sActionResource">A string containing the ResourceId of the resource that is performing the action on the request.</param>
       ''' <returns>A dataset containing available states.  The dataset will contain the following fields:</returns>
       ''' <remarks>
       '''     The schema for the dataset is as follows:
       '''     <list type="bullet">
       '''         <item>ProcessStateId: System.Guid - The Id for the accessible state (can serve as SuccessStateId for the <see cref="ChangeState">ChangeState</see> api) </item>
       '''         <item>Name: System.string - The name of the state</item>
       '''     </list>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       Public Function GetStatuses(ByVal sRequestId As String, _
                                   ByVal sActionResource As String) As DataSet

           Dim oWFapi As New WorkflowAPI(mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString, _
               mCPCon.ServerSettings.CommandTimeOut)
           Dim availStates As New DataSet
           Dim ctx As New System.Diagnostics.StackFrame
           Dim oEx As ApiException = mCPEx.Clone()
           Dim oRequestConstruct As Object = New Object

           Try
               'initialize the exception object
               oEx.SetSource(ctx)
               ' Declared As Object, so CPConnection, GetById and ByPassWorkflow below are
               ' resolved at run time.
               oRequestConstruct = New ApiRequest
               ctx = Nothing
               Me._Action = CPObjectAction.View

               oEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Trace, sRequestId, "sRequestId:")
               oEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Trace, sActionResource, "sActionResource:")

               'Load the specified Request or create a new Request
               If (sRequestId = String.Empty) Or (Not IsValidId(sRequestId, False)) Then
                   sRequestId = _NULLGUID
               Else
                   ' When the id matches the request this object already holds, Me is reused and
                   ' the request is not loaded again from the database.
                   If Not (sRequestId = Me.RequestId) Then
                       oRequestConstruct.CPConnection = mCPCon
                       ' GetById returns zero on success, and any other value is recorded as
                       ' error -9.
                       If CInt(oRequestConstruct.GetById(sRequestId)) <> 0 Then
                           oEx.SetError(-9, _
                                        "Error retrieving data for Request: " & sRequestId, True, "")
                       End If
                   Else
                       oRequestConstruct = Me
                   End If
               End If

               'call the workflow COM API and request the dataset.
               If (IsValidId(sRequestId, True)) And (IsValidId(sActionResource, True)) Then

                   If mCPCon.Connected Then
                       ' With workflow bypassed, the request id is not passed on, so the states
                       ' offered are those for a new request.
                       ' The workflow API's action for a state lookup (1 new, 2 editing, 3 delete, 5 state).
                       Const ulWorkflowStateAction As Byte = 5
                       If Not oRequestConstruct.ByPassWorkflow Then
                           availStates = oWFapi.GetAvailableStates(ulWorkflowStateAction, _
                                                                       "Request", _
                                                                       sRequestId, _
                                                                       sActionResource, _
                                                                       oRequestConstruct)
                       Else
                           ' In this condition, create state would be returned for a new request
                           availStates = oWFapi.GetAvailableStates(ulWorkflowStateAction, _
                                                                      "Request", _
                                                                      String.Empty, _
                                                                      sActionResource, _
                                                                      oRequestConstruct)
                       End If
                   Else
                       oEx.SetError(-25, "No Connection to the database", True, "")
                   End If

               Else
                   oEx.SetError(-7, "Missing or incorrect parameters (sRequestId, sActionResource)", True, "")
               End If
           Catch ex As Exception
               oEx.CopyError(ex, True)
           Finally
               ' Update Exception
               mCPEx.CopyError(oEx, False)
               mCPEx.WriteLogs(False)
               ' Release Exception Object
               oEx.Dispose()

               oWFapi = Nothing
           End Try

           ' If either id is invalid or there is no connection, an empty DataSet is returned and
           ' the error is left in mCPEx.
           Return availStates

       End Function


       ''' <summary>
       ''' GetSubCategories returns static categories (Products/and any other *Catagories)
       ''' </summary>
       ''' <param name="sRequestCategoryId">
       ''' Optional, if specified should return only that type of subcategory
       ''' </param>
       ''' <returns>
       ''' A dataset of all static categories available,
       ''' </returns>
       ''' <remarks>
       ''' </remarks>
       Public Function GetSubCategories( _
           Optional ByVal sRequestCategoryId As String = _NULLGUID) As DataSet

           Dim ctx As New System.Diagnostics.StackFrame
           Dim oEx As ApiException = mCPEx.Clone()

           Dim results As New DataSet
           Dim dba As DBAccess = Nothing
           Dim parameters As New ArrayList

           Try
               oEx.SetSource(ctx)
               ctx = Nothing
               Me._Action = CPObjectAction.View
               If validateConnection() Then

                   'Create the Database access object
                   dba = New DBAccess(mCPCon.ConnectionString, "SqlClient")

                   ' The stored procedure is shared, and this call selects it with the category
                   ' "UpdateSubCat" and an hour value of "0".
                   parameters.Add(New CPDBParameter("@Category", DbType.String, _
                       "UpdateSubCat", ParameterDirection.Input))
                   ' New Guid throws if AlbezoUserId is not a GUID string; the Catch logs it
                   ' and the result stays empty.
                   parameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, _
                       New Guid(mCPCon.AlbezoUserId), ParameterDirection.Input))
                   'This function is not dependent on customer but the SP needs it to validate the datatype
                   parameters.Add(New CPDBParameter("@CustomerId", DbType.Guid, _
                       New Guid(_NULLGUID), ParameterDirection.Input))
                   ' An empty id is mapped to the null GUID because New Guid("") would throw; IIf
                   ' evaluates both branches, which is harmless here since both are strings.
                   parameters.Add(New CPDBParameter("@OtherId", DbType.Guid, _
                       New Guid(CStr(IIf(sRequestCategoryId = String.Empty, _NULLGUID, sRequestCategoryId))), ParameterDirection.Input))
                   parameters.Add(New CPDBParameter("@Hour", DbType.String, _
                       "0", ParameterDirection.Input))

                   results = dba.ExecuteDataSet("getRequestDataUpdated", parameters, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)

               Else
                   oEx.SetError(-25, "No connection to the database", True, "")
               End If
           Catch ex As Exception
               oEx.CopyError(ex, True)
           Finally
               ' Update Exception
               mCPEx.CopyError(oEx, False)
               mCPEx.WriteLogs(False)
               ' Release Exception Object
               oEx.Dispose()

               If Not dba Is Nothing Then
                   dba.ReleaseObjects()
               End If
               parameters = Nothing
           End Try

           Return results

       End Function

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       '''     Gets the available support desks for the current resource.  
       ''' </summary>
       ''' <param name="sEngagementId">The sEngagementId of the Engagement's helpdesk.  
       ''' If an invalid id is passed in, or the engagement record is non-existant then a sql error will be returned.
       ''' </param>
       ''' <param name="sDefaultId">The default sDefaultId (via the supplied sEngagementId), and if the user
       '''     can override this value on a sqlclient request create.</param>
       ''' <returns>A dataset contianing the available support desk names.
       ''' The dataset schema is as follows:
       ''' <list type="bullet">
       '''     <item>HelpDeskId: System.Guid -  the helpdesk Id </item>
       '''     <item>Description: System.string - the helpdesk name </item>
       ''' </list>
       ''' </returns>
       ''' -----------------------------------------------------------------------------
       Public Function GetSupportDesks(ByVal sEngagementId As String, _
                                       ByRef sDefaultId As String, ByRef iAllowOverride As Integer) As DataSet
           Dim ctx As New System.Diagnostics.StackFrame
           Dim oEx As ApiException = mCPEx.Clone()
           Dim results As New DataSet

           Try
               'initialize the exception object
               oEx.SetSource(ctx)
               ctx = Nothing
               Me._Action = CPObjectAction.View

               If mCPCon.Connected Then

                   'set the cpConnection in the oLookup object
                   ' this is very important as the oConnection object manages
                   ' the connection state for its "kids".  This is key in determining
                   ' which records each object has access to, in this case HelpDesk DB object,
                   ' which stores information to ServerSettings.UserAvaiabilityCriteria
                   ' Information specific to the cpConnection on which the Lookup DB object relies (the
                   ' AddedActivitySql).
                   _oLookup.CPConnection = mCPCon

                   'Gets the HelpDeskId from Engagement table
                   If IsValidId(sEngagementId, True) Then
                       ' Only main engagements match, meaning those whose mainEngagementId is
                       ' null or the null GUID. A missing AllowHDOverride is read as 1, so
                       ' override is allowed.
                       results = _oLookup.GetLookupFields("Engagement", "HelpDeskId", "isnull(AllowHDOverride,1) AllowHDOverride", "", _
                                                      " EngagementId = '" & Replace(sEngagementId, "'", "''") & "' and (mainEngagementId = '{00000000-0000-0000-0000-000000000000}' OR mainEngagementId is Null) ")
                       If results.Tables.Count > 0 AndAlso results.Tables(0).Rows.Count > 0 Then
                           ' Column 0 is HelpDeskId and column 1 is AllowHDOverride, in the order
                           ' they are listed in the field list above.
                           sDefaultId = Guid2String(results.Tables(0).Rows(0)(0))
                           iAllowOverride = CType(results.Tables(0).Rows(0)(1), Integer)
                       End If
                   Else
                       ' An invalid engagement id still lets the full helpdesk list below be
                       ' returned; only the default and override outputs are skipped.
                       oEx.SetError(-7, "Invalid or missing sEngagementId parameter", False, "")
                   End If

                   results.Clear()
                   Dim sSQLstring As String
                   sSQLstring = "SELECT HelpDeskId, Description FROM HelpDesk WITH (NOLOCK) WHERE Deleted=0 ORDER BY Description"

                   'This returns the list of All available HelpDesks
                   results = _oLookup.executeDataSet(sSQLstring, Nothing, CommandType.Text)

               Else
                   oEx.SetError(-25, "No connection to the database", True, "")
               End If
           Catch ex As Exception
               oEx.CopyError(ex, True)
           Finally
               ' Update Exception
               mCPEx.CopyError(oEx, False)
               mCPEx.WriteLogs(False)
               ' Release Exception Object
               oEx.Dispose()
           End Try

           Return results

       End Function

       ''' <summary>
       '''     Returns a dataset that contains all Request Types available 
       ''' </summary>
       ''' <param name="sEngagementId">The engagement whose available request types are returned; empty for all request types</param>
       ''' <returns>A dataset containing available request types.</returns>
       ''' <remarks>
       ''' The schema is as follows:
       '''     <list type="bullet">
       '''         <item>Code: System.string -  the request type id</item>
       '''         <item>Description: System.string - the request type name</item>
       '''         <item>AvailToGuest: System.boolean - 1 if available to external users; 0 - otherwise</item>
       '''         <item>AvailToBudgetContingency: System.boolean - 1 if available to add budget contingency to budget; 0 - otherwise</item>
       '''         <item>AvailToBudgetItems: System.boolean - 1 if available to add budget items to budget; 0 - otherwise</item>
       '''         <item>EnableResDemandInfo: System.boolean - 1 if this type was used with resource resourcing screen</item>
       '''         <item>ResDemandInfoMandatory: System.boolean - 1 if resourcing information must be entered before sending the request forward</item>
       '''     </list>
       '''</remarks>
       ''' -----------------------------------------------------------------------------
       Public Function GetTypes(Optional ByVal sEngagementId As String = "") As DataSet

           Dim ctx As New System.Diagnostics.StackFrame
           Dim results As New DataSet
           Dim oEx As ApiException = mCPEx.Clone()
           Dim dba As DBAccess = Nothing
           Dim parameters As New ArrayList
           Dim sbQuery As New StringBuilder

           Try
               'initialize the exception object
               oEx.SetSource(ctx)
               ctx = Nothing
               Me._Action = CPObjectAction.View

               'check the validity of the engagement id submitted
               If (sEngagementId.Length > 0) And (Not (IsValidId(sEngagementId, False))) Then
                   oEx.SetError(-7, "[sEngagementId: " & sEngagementId & "]", True, "")
               End If

               'set the cpConnection in the oLookup object
               ' this is very important as the oConnection object manages              
               ' the connection state for its "kids".  This is key in determining
               ' which records each object has access to, in this case, history.
               ' Information specific to the cpConnection on which the Lookup DB object relies (the 
               ' AddedActivitySql).
               _oLookup.CPConnection = mCPCon

               If Me.validateConnection() Then

                   'Create the Database access object
                   dba = New DBAccess(mCPCon.ConnectionString, "SqlClient")

                   ' An empty engagement id lists every non-deleted request type with no
                   ' per-resource filtering.
                   If sEngagementId.Length = 0 Then
                       With sbQuery
                           ' OPTIMIZED QUERY -- Removed unneeded reference to contact table, which only duplicated records for each contact available to all
                           .Append("SELECT rt.Code, rt.Description, rt.AvailToGuest, rt.AvailToBudgetContingency, rt.AvailToBudgetItems, rt.EnableResDemandInfo, rt.resDemandInfoMandatory ")
                           .Append(" FROM RequestType rt WITH (NOLOCK) WHERE Deleted = 0 Order by Description")
                       End With
                       'Get all accessible types
                       results = dba.ExecuteDataSet(sbQuery.ToString, Nothing, CommandType.Text, MissingSchemaAction.Add, 0)
                   Else
                       With sbQuery
                           ' OPTIMIZED QUERY -- Removed unneeded reference to contact table, which only duplicated records for each contact available to all
                           .Append("SELECT rt.Code, rt1.Description, rt1.AvailToGuest, rt1.AvailToBudgetContingency, rt1.AvailToBudgetItems, rt1.EnableResDemandInfo, rt1.resDemandInfoMandatory ")
                           ' The first ? is the engagement id given to FT_GetAvailRequestType,
                           ' and the second ? below is the resource id given to F_IsUDFAvail. The
                           ' parameters are added in that order.
                           .Append("FROM dbo.FT_GetAvailRequestType(?, 0) rt ")
                           ' Every column except Code comes from rt1, so the values shown are the
                           ' ones stored on RequestType itself. Deleted types are excluded there.
                           .Append("JOIN RequestType rt1 WITH (NOLOCK) on rt.code = rt1.code ")
                           .Append("WHERE dbo.F_IsUDFAvail(?,'RequestType',rt.Code,'')<>0 and rt1.Deleted = 0 ")
                           .Append("Order by rt1.Description")
                       End With
                       'Verify Request Type accessibility for specific engagement
                       parameters.Add(New CPDBParameter("@EngagementId", DbType.Guid, COMUtility.String2Guid(sEngagementId, False)))
                       ' The current user's id is used, so the list depends on who is logged in
                       ' as well as on the engagement.
                       parameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(mCPCon.AlbezoUserId, False)))
                       results = dba.ExecuteDataSet(sbQuery.ToString, parameters, CommandType.Text, MissingSchemaAction.Add, 0)
                   End If
               Else
                   oEx.SetError(-25, "No connection to the database", True, "")
               End If
           Catch ex As Exception
               oEx.CopyError(ex, True)
           Finally
               ' Update Exception
               mCPEx.CopyError(oEx, False)
               mCPEx.WriteLogs(False)
               ' Release Exception Object
               oEx.Dispose()
               ' Release DB access object
               If dba IsNot Nothing Then
                   dba.ReleaseObjects()
               End If
           End Try

           Return results

       End Function

       ''' <summary>
       '''     Gets the Name of the record for the initiator id
       ''' </summary>
       ''' <param name="sInitiatorId">The initiator id whose name you want to retrieve</param>
       ''' <returns>a string containing the initiator name.  It is always the 'Full Name' portion.</returns>
       ''' <remarks>Authorization Notes:  Should always return a value.</remarks>
       Public Function GetInitiatorName(ByVal sInitiatorId As String) As String
           Dim ctx As New System.Diagnostics.StackFrame
           Dim oEx As ApiException = mCPEx.Clone()
           Dim results As New DataSet
           Dim dba As DBAccess = Nothing
           Dim parameters As New ArrayList
           Dim sSQLstring As String

           Dim sName As String = String.Empty

           Try
               'initialize the exception object
               oEx.SetSource(ctx)
               ctx = Nothing
               Me._Action = CPObjectAction.View

               ' An invalid id is replaced by the null GUID so that New Guid below gets a
               ' parsable value instead of throwing.
               If Not IsValidId(sInitiatorId, False) Then
                   ' The GUID has not found to be valid, so we will
                   '   pass in the nullguid
                   sInitiatorId = _NULLGUID
               End If

               If validateConnection() Then
                   ' Create the Database access object
                   dba = New DBAccess(mCPCon.ConnectionString, "SqlClient")

                   ' One id is matched against both contacts and resources, and the contact
                   ' branch always supplies an empty AlternateName.
                   sSQLstring = "SELECT co.Name Name, '' AlternateName FROM Contact co WITH (NOLOCK) WHERE co.ContactId = ? and Co.deleted = 0 and co.AvailableToAll = 1 UNION " & _
                                   "SELECT r.Name Name, r.AlternateName AlternateName FROM Resources r WITH (NOLOCK) WHERE r.ResourceId = ? And r.Deleted = 0 ORDER BY Name, AlternateName"

                   ' The same GUID is bound twice because the two halves of the UNION each take
                   ' their own positional placeholder.
                   parameters.Add(New CPDBParameter("@ContactId", DbType.Guid, New Guid(sInitiatorId)))
                   parameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sInitiatorId)))

                   results = dba.ExecuteDataSet(sSQLstring, parameters, CommandType.Text, MissingSchemaAction.Add, 0)

                   If (results.Tables.Count > 0) AndAlso (results.Tables(0).Rows.Count > 0) Then
                       ' When the first row has an empty Name, its AlternateName (column 1) is
                       ' returned instead. For example, Name "" and AlternateName "Ops" gives
                       ' "Ops".
                       If CStr(results.Tables(0).Rows(0)(0)).Length = 0 Then
                           sName = CStr(results.Tables(0).Rows(0)(1))
                       Else
                           sName = CStr(results.Tables(0).Rows(0)(0))
                       End If
                   End If

               Else
                   oEx.SetError(-25, "No connection to the database", True, "")
               End If
           Catch ex As Exception
               oEx.CopyError(ex, True)
               ' Cleared so that an exception never returns a partly built name.
               sName = String.Empty
           Finally
               ' Update Exception
               mCPEx.CopyError(oEx, False)
               mCPEx.WriteLogs(False)
               ' Release Exception Object
               oEx.Dispose()

               ' Release DB access object and parameter array
               If dba IsNot Nothing Then
                   dba.ReleaseObjects()
               End If

               parameters = Nothing

               ' Release DataSet
               If results IsNot Nothing Then
                   ' Only the string leaves this method, so the DataSet is disposed here.
                   results.Dispose()
               End If
           End Try

           Return sName
       End Function

       ''' <summary>
       '''     Gets whether Resource Demand Set info is mandatory or not
       ''' </summary>
       ''' <param name="sType">The request type of the request being loaded.</param>
       ''' <returns>True is demand is necessary</returns>
       ''' <remarks>
       ''' </remarks>
       Public Function DemandNecessary(ByVal sType As String) As Boolean
           Dim ctx As New System.Diagnostics.StackFrame
           Dim oEx As ApiException = mCPEx.Clone()
           Dim dba As DBAccess = Nothing
           Dim parameters As New ArrayList
           Dim sSQLstring As String
           Dim bDemandNecessary As Boolean = False

           Try
               'initialize the exception object
               oEx.SetSource(ctx)
               ctx = Nothing

               ' An empty type skips the database and returns False with a warning rather than an
               ' error. A Nothing sType throws on Length and goes to the Catch, which also leaves
               ' False.
               If sType.Length = 0 Then
                   sType = String.Empty
                   oEx.SetWarnings("No Request type has been specified for Request.GetRDSetInfo, the result set will be empty")
               ElseIf mCPCon.Connected Then

                   'Create the Database access object
                   dba = New DBAccess(mCPCon.ConnectionString, "SqlClient")

                   ' OPTMIZED QUERY -- Removed unused @the accessright variable
                   sSQLstring = "Select ResDemandInfoMandatory from " & _
                                " Requesttype WITH (NOLOCK) where Code = ? and EnableResDemandInfo = 1"
                   parameters.Add(New CPDBParameter("@Code", DbType.String, sType, ParameterDirection.Input))
                   ' Any scalar other than 0 counts as mandatory, so ResDemandInfoMandatory = 1
                   ' gives True and 0 gives False.
                   bDemandNecessary = IIf((dba.ExecuteScalar(sSQLstring, parameters, CommandType.Text, 0) = 0), False, True)
               Else
                   oEx.SetError(-25, "No connection to the database", True, "")
               End If
           Catch ex As Exception
               oEx.CopyError(ex, True)
           Finally
               ' Update Exception
               mCPEx.CopyError(oEx, False)
               mCPEx.WriteLogs(False)
               ' Release Exception Object
               oEx.Dispose()
               ' Release DB access object and parameter array
               If dba IsNot Nothing Then
                   dba.ReleaseObjects()
               End If
               parameters = Nothing
           End Try

           ' False is also returned when there is no connection or the query fails, so the caller
           ' must check mCPEx to tell "not mandatory" apart from a failure.
           Return bDemandNecessary

       End Function

   End Class
