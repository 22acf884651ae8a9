' Runs the read-only lookups used when building a request: companies, engagements, initiators,
' priorities, products, a product name and projects. Most methods share one pattern. They clone
' the shared mCPEx into a working ApiException, record the calling frame, set _Action to List,
' check mCPCon.Connected, bind parameters in the order of the ? markers, run SQL or a stored
' procedure through DBAccess, and in Finally merge errors back into mCPEx, write logs and release
' the database objects. The Catch blocks record exceptions and do not rethrow them, so a failure
' returns an empty DataSet or empty string with the error held on mCPEx. GetPriorities also
' rewrites RequestType.Id. GetProjects builds its result from a name-value list instead of a
' direct query.
Imports System.EnterpriseServices
Imports System.Reflection

Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Shared
Imports Albezo.CommonServices.Conversion
Imports Albezo.CommonServices.Enumerations

Partial Public Class ApiRequest
    Inherits APIBase
    Implements Albezo.Base.BusinessBase.IRequestBase

#Region " GetCompanies "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get the list of companies
    ''' </summary>
    ''' <param name="sSearchString">search term for company name, alternate name or ID</param>
    ''' <param name="sInitiatorid">Initiator Id, available to resource or not</param>
    ''' <returns>DataSet</returns>
    ''' -----------------------------------------------------------------------------
    Public Function GetCompanies(Optional ByVal sSearchString As String = "", Optional ByVal sInitiatorid As String = "") As DataSet
        ' The frame identifies this method as the error source for oEx; the local is dropped right
        ' after SetSource uses it.
        Dim oSF As StackFrame = New StackFrame
        ' Errors from this call collect on a private clone and are merged into the shared mCPEx
        ' only in Finally, then the clone is disposed.
        Dim oEx As ApiException = mCPEx.Clone()
        Dim dsTemp As DataSet = New DataSet
        Dim oDB As DBAccess = Nothing
        Dim alParams As ArrayList = New ArrayList
        Dim sSQL As String
        Try

            oEx.SetSource(oSF)
            oSF = Nothing

            ' _Action is a shared instance field, and every lookup in this class overwrites it
            ' with List.
            _Action = Base.BusinessBase.CPObjectAction.List

            ' Appending % turns the search into a prefix match: "Ac" becomes "Ac%", and an empty
            ' search becomes "%", which matches every non-null value. The SQL declares '|' as the
            ' escape character, so a caller can write "A|_B" to match a literal underscore.
            sSearchString = sSearchString & "%"

            If mCPCon.Connected Then
                ' An empty initiator takes the unfiltered branch below. An explicit Nothing would
                ' throw on .Length, and the Catch would record it.
                If sInitiatorid.Length > 0 Then
                    'If the initiator is a resource with a valid id, list the companies available to that resource.
                    If CheckIfResource(sInitiatorid) = True AndAlso COMUtility.IsValidId(sInitiatorid, False) = True Then
                        ' Customers must be visible to the resource through CustomerAvailableTo,
                        ' AvailableToAll or CreatedBy. They must also have a non-deleted
                        ' engagement visible the same way whose mainEngagementId is null or equals
                        ' the _NULLGUID parameter. DISTINCT collapses the repeated rows that the
                        ' engagement join produces.
                        sSQL = "SELECT distinct c.CustomerId, c.Name, c.AlternateName, c.UserDefinedCustomerId FROM Customer c WITH (NOLOCK) " _
                                & "INNER JOIN Engagement en WITH (NOLOCK) ON c.CustomerId=en.CustomerId WHERE (c.CustomerId in (select ca.CustomerId from CustomerAvailableTo ca WITH (NOLOCK) " _
                                & "where ca.ResourceId=?) or c.AvailableToAll=1 or c.CreatedBy=?) and c.qualified=1 and c.deleted=0 and (en.EngagementId in (select ea.EngagementId from EngagementAvailableTo ea WITH (NOLOCK) " _
                                & "where ea.ResourceId=?) or en.AvailableToAll=1 or en.CreatedBy=?) and en.deleted=0 and ((c.Name is not null and Upper(c.Name) LIKE ? ESCAPE '|') " _
                                & "or (c.AlternateName is not null and Upper(c.AlternateName) LIKE ? ESCAPE '|') or (c.UserDefinedCustomerId is not null and Upper(c.UserDefinedCustomerId) like ? ESCAPE '|') ) " _
                                & "and (en.mainEngagementId = ? or en.mainEngagementId is null) order by c.Name,c.AlternateName"

                        oDB = New DBAccess(mCPCon.ConnectionString, "SqlClient")
                        ' Parameters bind by position to the ? markers. P1 to P4 are the initiator
                        ' for the four visibility tests, P5 to P7 are the pattern for the three
                        ' LIKE tests, and P8 is _NULLGUID. Reordering the SQL means reordering
                        ' these lines.
                        alParams.Add(New CPDBParameter("@P1", DbType.Guid, New Guid(sInitiatorid), ParameterDirection.Input))
                        alParams.Add(New CPDBParameter("@P2", DbType.Guid, New Guid(sInitiatorid), ParameterDirection.Input))
                        alParams.Add(New CPDBParameter("@P3", DbType.Guid, New Guid(sInitiatorid), ParameterDirection.Input))
                        alParams.Add(New CPDBParameter("@P4", DbType.Guid, New Guid(sInitiatorid), ParameterDirection.Input))
                        alParams.Add(New CPDBParameter("@P5", DbType.String, sSearchString, ParameterDirection.Input))
                        alParams.Add(New CPDBParameter("@P6", DbType.String, sSearchString, ParameterDirection.Input))
                        alParams.Add(New CPDBParameter("@P7", DbType.String, sSearchString, ParameterDirection.Input))
                        alParams.Add(New CPDBParameter("@P8", DbType.Guid, New Guid(_NULLGUID), ParameterDirection.Input))
                        dsTemp = oDB.ExecuteDataSet(sSQL, alParams, CommandType.Text, MissingSchemaAction.Add, 0)
                    Else

                        ' For a contact, only the contact's own customer is returned, if it is
                        ' qualified and has a non-deleted engagement. This branch has no
                        ' mainEngagementId filter.
                        sSQL = "select distinct cu.CustomerId, cu.Name , cu.AlternateName, cu.UserDefinedCustomerId from Contact co WITH (NOLOCK) " _
                            & "INNER JOIN Customer cu WITH (NOLOCK) ON co.CustomerId=cu.CustomerId " _
                            & "INNER JOIN Engagement en WITH (NOLOCK) ON co.CustomerId=en.CustomerId " _
                            & "WHERE co.ContactId=? AND cu.qualified=1 and co.deleted=0 and cu.deleted=0 and en.deleted=0 and ((cu.Name is not null and Upper(cu.Name) LIKE ? ESCAPE '|') or (cu.AlternateName is not null and Upper(cu.AlternateName) LIKE ? ESCAPE '|') or (cu.UserDefinedCustomerId is not null and Upper(cu.UserDefinedCustomerId) like ? ESCAPE '|') ) order by cu.Name, cu.AlternateName "

                        oDB = New DBAccess(mCPCon.ConnectionString, "SqlClient")
                        ' The contact id fills the first marker, and the pattern fills the three
                        ' LIKE markers.
                        alParams.Add(New CPDBParameter("@P1", DbType.Guid, New Guid(sInitiatorid), ParameterDirection.Input))
                        alParams.Add(New CPDBParameter("@P2", DbType.String, sSearchString, ParameterDirection.Input))
                        alParams.Add(New CPDBParameter("@P3", DbType.String, sSearchString, ParameterDirection.Input))
                        alParams.Add(New CPDBParameter("@P4", DbType.String, sSearchString, ParameterDirection.Input))
                        dsTemp = oDB.ExecuteDataSet(sSQL, alParams, CommandType.Text, MissingSchemaAction.Add, 0)


                    End If
                Else
                    ' Two result sets are combined. The first is customers reachable through any
                    ' CustomerAvailableTo row or AvailableToAll. The second is customers that have
                    ' a non-deleted contact. UNION removes rows that appear in both, and the final
                    ' ORDER BY sorts the combined list.
                    sSQL = "select c.CustomerId as CustomerId, c.Name name, c.AlternateName AlternateName, c.UserDefinedCustomerId " _
                        & "from Customer c WITH (NOLOCK) INNER JOIN Engagement en WITH (NOLOCK) ON c.CustomerId=en.CustomerId " _
                        & "WHERE (c.CustomerId in (select ca.CustomerId from CustomerAvailableTo ca WITH (NOLOCK)) " _
                        & " or c.AvailableToAll=1 ) and c.qualified=1 and c.deleted=0 " _
                        & "and (en.EngagementId in (select ea.EngagementId from EngagementAvailableTo ea WITH (NOLOCK)) or en.AvailableToAll=1) and en.deleted=0 " _
                        & "AND ((c.Name is not null and Upper(c.Name) LIKE ? ESCAPE '|') or (c.AlternateName is not null and Upper(c.AlternateName) LIKE ? ESCAPE '|') " _
                        & "or (c.UserDefinedCustomerId is not null and Upper(c.UserDefinedCustomerId) like ? ESCAPE '|')) " _
                        & "and (en.mainEngagementId = ? or en.mainEngagementId is null) union select cu.CustomerId, cu.Name Name, cu.AlternateName AlternateName , cu.UserDefinedCustomerId " _
                        & "from Contact co WITH (NOLOCK) INNER JOIN Customer cu ON  co.CustomerId=cu.CustomerId INNER JOIN Engagement en " _
                        & "WITH (NOLOCK) ON co.CustomerId=en.CustomerId WHERE cu.qualified=1 and co.deleted=0 and cu.deleted=0 and en.deleted=0 " _
                        & "AND ((cu.Name is not null and Upper(cu.Name) LIKE ? ESCAPE '|') or (cu.AlternateName is not null And Upper(cu.AlternateName) LIKE ? ESCAPE '|') " _
                        & "or (cu.UserDefinedCustomerId is not null and Upper(cu.UserDefinedCustomerId) like ? ESCAPE '|')) " _
                        & "and (en.mainEngagementId = ? or en.mainEngagementId is null) order by Name, AlternateName "

                    oDB = New DBAccess(mCPCon.ConnectionString, "SqlClient")
                    ' Both halves of the union take the same four values in the same order: the
                    ' pattern three times, then _NULLGUID. That makes eight markers in total.
                    alParams.Add(New CPDBParameter("@P1", DbType.String, sSearchString, ParameterDirection.Input))
                    alParams.Add(New CPDBParameter("@P2", DbType.String, sSearchString, ParameterDirection.Input))
                    alParams.Add(New CPDBParameter("@P3", DbType.String, sSearchString, ParameterDirection.Input))
                    alParams.Add(New CPDBParameter("@P4", DbType.Guid, New Guid(_NULLGUID), ParameterDirection.Input))
                    alParams.Add(New CPDBParameter("@P5", DbType.String, sSearchString, ParameterDirection.Input))
                    alParams.Add(New CPDBParameter("@P6", DbType.String, sSearchString, ParameterDirection.Input))
                    alParams.Add(New CPDBParameter("@P7", DbType.String, sSearchString, ParameterDirection.Input))
                    alParams.Add(New CPDBParameter("@P8", DbType.Guid, New Guid(_NULLGUID), ParameterDirection.Input))
                    dsTemp = oDB.ExecuteDataSet(sSQL, alParams, CommandType.Text, MissingSchemaAction.Add, 0)
                End If
            Else
                ' With no connection the query is skipped, so the method returns the empty DataSet
                ' created above and records error -25.
                oEx.SetError(-25, "No connection to the database", True, "")
            End If
        Catch ex As Exception
            ' Bad GUID strings and database errors both end here; dsTemp keeps whatever it held
            ' when the exception occurred.
            oEx.CopyError(ex, True)
        Finally
            ' Finally runs on success as well, so the merge into mCPEx and the log write happen on
            ' every call.
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose()

            ' oDB is created only inside the connected branches, so it may still be Nothing here.
            If oDB IsNot Nothing Then
                oDB.ReleaseObjects()
            End If

            alParams = Nothing

        End Try

        Return dsTemp
    End Function
#End Region
#Region " GetEngagements "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get the list of engagements
    ''' </summary>
    ''' <param name="sCompanyId">select engagements for company Id</param>
    ''' <returns>DataSet</returns>
    ''' -----------------------------------------------------------------------------
    Public Function GetEngagements(ByVal sCompanyId As String) As DataSet
        Dim oSF As StackFrame = New StackFrame
        Dim dsTemp As DataSet = New DataSet
        Dim oDB As DBAccess = Nothing
        Dim alParams As ArrayList = New ArrayList
        Dim oEx As ApiException = mCPEx.Clone()
        Try

            oEx.SetSource(oSF)
            oSF = Nothing

            _Action = Base.BusinessBase.CPObjectAction.List

            If mCPCon.Connected Then
                ' An invalid company id records -7 and returns an empty DataSet without opening a
                ' database connection.
                If COMUtility.IsValidId(sCompanyId, True) Then


                    oDB = New DBAccess(mCPCon.ConnectionString, "SqlClient")
                    ' The stored procedure chooses its query by @Category. The current user, as
                    ' @ResourceId, and the company scope the result. @OtherId and @Hour are sent
                    ' as _NULLGUID and an empty string.
                    alParams.Add(New CPDBParameter("@Category", DbType.String, "UpdateEngagement4", ParameterDirection.Input))
                    ' AlbezoUserId must parse as a GUID; otherwise New Guid throws and the Catch
                    ' records the error.
                    alParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(mCPCon.AlbezoUserId), ParameterDirection.Input))
                    alParams.Add(New CPDBParameter("@CustomerId", DbType.Guid, New Guid(sCompanyId), ParameterDirection.Input))
                    alParams.Add(New CPDBParameter("@OtherId", DbType.Guid, New Guid(_NULLGUID), ParameterDirection.Input))
                    alParams.Add(New CPDBParameter("@Hour", DbType.String, String.Empty, ParameterDirection.Input))
                    dsTemp = oDB.ExecuteDataSet("GetRequestDataUpdated", alParams, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)

                Else
                    oEx.SetError(-7, "Invalid or missing parameter: sCompanyId", False, "")
                End If

            Else
                oEx.SetError(-25, "No connection to the database", True, "")
            End If
        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose()
            If oDB IsNot Nothing Then
                oDB.ReleaseObjects()
            End If
            alParams = Nothing
        End Try

        Return dsTemp
    End Function
#End Region

#Region "SubObjectList"
#Region " GetInitiators "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns the list of Initiators (Contacts/Resources) which can be used for creating
    ''' the request.
    ''' </summary>
    ''' <param name="sSearchString">search for contact Name, Alternate name</param>
    ''' <returns>DataSet containing entities which can be Initiator</returns>
    ''' <remarks>
    ''' If the search string have any wildcards search for "_" character should be escaped
    ''' </remarks>
    ''' -----------------------------------------------------------------------------

    Public Function GetInitiators(Optional ByVal sSearchString As String = "") As DataSet
        Dim oSF As StackFrame = New StackFrame
        Dim dsTemp As DataSet = New DataSet
        Dim oDB As DBAccess = Nothing
        Dim alParams As ArrayList = New ArrayList
        Dim sSQL As String
        Dim oEx As ApiException = mCPEx.Clone()

        Try

            oEx.SetSource(oSF)
            oSF = Nothing

            _Action = Base.BusinessBase.CPObjectAction.List

            If mCPCon.Connected Then
                ' The % suffix is added only after the connection check; as in GetCompanies, '|'
                ' escapes wildcards.
                sSearchString = sSearchString & "%"

                ' Contacts (ResType 0) are included if visible to the current user through
                ' ContactAvailableTo, CreatedBy or AvailableToAll. Their customer must be
                ' qualified and have an engagement whose mainEngagementId is null or _NULLGUID.
                ' Resources (ResType 1) need a non-historical workgroup membership. Both sides
                ' upper-case the pattern, so "sm" matches "Smith", and sorting by ResType lists
                ' contacts first.
                sSQL = "SELECT distinct co.Name Name, '' AlternateName, co.ContactId Id, 0 ResType " _
                        & "FROM Contact co WITH (NOLOCK) INNER JOIN Customer cu WITH (NOLOCK) ON co.CustomerId=cu.CustomerId " _
                        & " INNER JOIN Engagement en WITH (NOLOCK) ON co.CustomerId=en.CustomerId " _
                        & "WHERE (co.ContactId in (select ca.ContactId from ContactAvailableTo ca WITH (NOLOCK) where ca.ResourceId = ?) or co.CreatedBy= ? or co.AvailableToAll=1) " _
                        & "and  co.deleted=0 and cu.deleted=0 and en.deleted=0 AND Upper(isnull(co.Name,''))  LIKE Upper(?) ESCAPE '|' and cu.qualified=1 and (en.mainEngagementId = ? or en.mainEngagementId is null) " _
                        & "UNION " _
                        & "SELECT distinct r.Name Name, r.AlternateName AlternateName, r.ResourceId Id, 1 ResType " _
                        & "From Resources r WITH (NOLOCK) INNER JOIN workgroupmember wgm  WITH (NOLOCK) ON wgm.resourceId = r.resourceId and wgm.historical = 0 and r.deleted = 0 " _
                        & "WHERE ((r.Name is not null and Upper(r.Name) LIKE UPPER(?) ESCAPE '|' ) OR (r.AlternateName is not null and Upper(r.AlternateName) LIKE UPPER(?) ESCAPE '|')) " _
                        & "ORDER BY ResType, Name, AlternateName"

                oDB = New DBAccess(mCPCon.ConnectionString, "SqlClient")

                ' The marker order is: user id twice for contact visibility, pattern for the
                ' contact name, _NULLGUID, then the pattern for resource Name and AlternateName.
                alParams.Add(New CPDBParameter("@P1", DbType.Guid, New Guid(mCPCon.AlbezoUserId), ParameterDirection.Input))
                alParams.Add(New CPDBParameter("@P2", DbType.Guid, New Guid(mCPCon.AlbezoUserId), ParameterDirection.Input))
                alParams.Add(New CPDBParameter("@P3", DbType.String, sSearchString, ParameterDirection.Input))
                alParams.Add(New CPDBParameter("@P4", DbType.Guid, New Guid(_NULLGUID), ParameterDirection.Input))
                alParams.Add(New CPDBParameter("@P5", DbType.String, sSearchString, ParameterDirection.Input))
                alParams.Add(New CPDBParameter("@P6", DbType.String, sSearchString, ParameterDirection.Input))

                dsTemp = oDB.ExecuteDataSet(sSQL, alParams, CommandType.Text, MissingSchemaAction.Add, 0)
            Else
                oEx.SetError(-25, "No connection to the database", True, "")
            End If
        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose()

            If oDB IsNot Nothing Then
                oDB.ReleaseObjects()
            End If

            alParams = Nothing

        End Try


        Return dsTemp
    End Function
#End Region
#End Region

#Region " GetPriorities "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' List of Priorities returned. If values sEngagementId and sProductId are not provided
    ''' Then function will return all active priorities for company.
    ''' </summary>
    ''' <param name="sEngagementId">Engagement identifier</param>
    ''' <param name="sProductId">Product identifier</param>
    ''' <returns>DataSet</returns>
    ''' -----------------------------------------------------------------------------
    Public Function GetPriorities(Optional ByVal sEngagementId As String = _NULLGUID, _
                                  Optional ByVal sProductId As String = _NULLGUID) As DataSet

        Dim oSf As StackFrame = New StackFrame
        Dim oEx As ApiException = mCPEx.Clone()
        Dim sCompanyId As String
        Dim oDB As DBAccess = Nothing
        Dim alParams As ArrayList = New ArrayList
        Dim sSQL As String
        Dim dsTemp As New DataSet
        ' Both flags stay 0 and are sent as the @TrackSLA and @SLARequired values.
        Dim bIsEngagementSLATracked As Integer = 0
        Dim bSLARequired As Integer = 0

        Try

            oEx.SetSource(oSf)
            oSf = Nothing

            _Action = Base.BusinessBase.CPObjectAction.List

            If mCPCon.Connected Then

                ' The first query resolves the engagement's CustomerId so that GetPriority
                ' receives the company. An empty engagement id is replaced by _NULLGUID first.
                sSQL = "SELECT CustomerId FROM Engagement WITH (NOLOCK) WHERE EngagementId=?"
                oDB = New DBAccess(mCPCon.ConnectionString, "SqlClient")
                alParams.Add(New CPDBParameter("@EngagementId", DbType.Guid, New Guid(CStr(IIf(sEngagementId = String.Empty, _NULLGUID, sEngagementId))), ParameterDirection.Input))
                ' A scalar that is not a Guid makes DirectCast throw, and the Catch records it, so
                ' no priorities are fetched.
                sCompanyId = COMUtility.Guid2String(DirectCast(oDB.ExecuteScalar(sSQL, alParams, CommandType.Text, 0), Guid))

                ' RequestType.Id is kept only if it is one to three characters long. Anything
                ' longer, such as a 36-character GUID string, and an empty value both become
                ' "All". The change stays on the object after the call.
                If RequestType.Id.Length > 3 Or RequestType.Id.Length = 0 Then
                    RequestType.Id = "All"
                End If
                ' The list is reused for the stored-procedure call, so the lookup parameter must
                ' be cleared first.
                alParams.Clear()
                ' Each id falls back to _NULLGUID when empty, so New Guid never receives an empty
                ' string here.
                alParams.Add(New CPDBParameter("@CustomerId", DbType.Guid, New Guid(CStr(IIf(sCompanyId = String.Empty, _NULLGUID, sCompanyId))), ParameterDirection.Input))
                alParams.Add(New CPDBParameter("@EngagementId", DbType.Guid, New Guid(CStr(IIf(sEngagementId = String.Empty, _NULLGUID, sEngagementId))), ParameterDirection.Input))
                alParams.Add(New CPDBParameter("@ProductId", DbType.Guid, New Guid(CStr(IIf(sProductId = String.Empty, _NULLGUID, sProductId))), ParameterDirection.Input))
                alParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(mCPCon.AlbezoUserId), ParameterDirection.Input))
                alParams.Add(New CPDBParameter("@RequestType", DbType.String, RequestType.Id, ParameterDirection.Input))
                alParams.Add(New CPDBParameter("@TrackSLA", DbType.Boolean, bIsEngagementSLATracked, ParameterDirection.Input))
                alParams.Add(New CPDBParameter("@SLARequired", DbType.Boolean, bSLARequired, ParameterDirection.Input))
                dsTemp = oDB.ExecuteDataSet("GetPriority", alParams, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)

            Else
                ' The no-connection path records -25 and returns an empty DataSet.
                oEx.SetError(-25, "No connection to the database", False, "")
            End If

        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose()

            If oDB IsNot Nothing Then
                oDB.ReleaseObjects()
            End If

            alParams = Nothing

        End Try

        Return dsTemp

    End Function
#End Region

#Region " GetProducts "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get all active products.
    ''' </summary>
    ''' <returns>DataSet</returns>
    ''' -----------------------------------------------------------------------------
    Public Function GetProducts(Optional ByVal sEngagementId As String = _NULLGUID) As DataSet

        Dim oSF As StackFrame = New StackFrame
        Dim oEx As ApiException = mCPEx.Clone()

        Dim oDB As DBAccess = Nothing
        Dim alParams As ArrayList = New ArrayList
        Dim sSQL As String
        Dim dsTemp As New DataSet
        Try

            oEx.SetSource(oSF)
            oSF = Nothing

            _Action = Base.BusinessBase.CPObjectAction.List
            ' The engagement id is logged at verbose level before validation, so even rejected
            ' values appear in the logs.
            oEx.SetLogs(Base.UIBase.CPLogLevelType.Level3Verbose, sEngagementId, NameOf(sEngagementId))
            ' An invalid id records -7 on oEx, but the method does not return here; the connection
            ' check and query below still follow.
            If Not COMUtility.IsValidId(sEngagementId, True) Then
                oEx.SetError(-7, "Missing or invalid parameter.", True, "")
            End If

            If mCPCon.Connected Then

                ' Type 1 rows are products with a non-deleted EngagementSLA for this engagement
                ' that is in effect now: EffectiveDate is null or past, and ExpiryDate is null or
                ' future. Type 2 rows are all other products marked ShowOnReq whose open and close
                ' dates bracket today by day. For example, an open date of yesterday gives
                ' DATEDIFF -1, so the product is included. Ordering by Type lists SLA products
                ' first.
                sSQL = "Select distinct p.ProductId , p.ProductName Name, 1 Type " _
                    & "from EngagementSLA es WITH (NOLOCK) INNER JOIN Product p WITH (NOLOCK) ON es.ProductId=p.ProductId INNER JOIN productCategory pc WITH (NOLOCK) ON p.productcategoryid = pc.productcategoryid and pc.deleted=0 " _
                    & "where ((getDate() >= isnull(es.EffectiveDate,getdate()) and getDate() <= es.ExpiryDate) or (getDate() >= isnull(es.EffectiveDate,getdate()) and  es.ExpiryDate is null)) " _
                    & "and es.EngagementId=? and es.Deleted=0 and p.Deleted=0 " _
                    & "Union " _
                    & "select p.ProductId, p.ProductName Name, 2 Type " _
                    & "from Product p WITH (NOLOCK) INNER JOIN productCategory pc WITH (NOLOCK) ON p.productCategoryid = pc.productCategoryid " _
                    & "where p.ProductId not in (select p.ProductId from EngagementSLA es WITH (NOLOCK) INNER JOIN Product p WITH (NOLOCK) ON es.ProductId=p.ProductId WHERE ((getDate() >= isnull(es.EffectiveDate,getdate()) and getDate() <= es.ExpiryDate) or (getDate() >= isnull(es.EffectiveDate,getdate()) and  es.ExpiryDate is null)) and es.EngagementId=? and es.Deleted=0 and p.Deleted=0) and p.Deleted=0 and p.ShowOnReq = 1 and pc.deleted=0 and ((ProductOpenDate is NULL and ProductCloseDate is NULL) or (ProductOpenDate is NULL and DATEDIFF(DAY, GETDATE(), ProductCloseDate) >= 0 ) or (ProductCloseDate is NULL and DATEDIFF(DAY, GETDATE(), ProductOpenDate) <= 0 ) or (ProductOpenDate is NOT NULL and ProductCloseDate is NOT NULL and DATEDIFF(DAY, GETDATE(), ProductOpenDate) <= 0 and DATEDIFF(DAY, GETDATE(), ProductCloseDate) >= 0)) order by Type, Name"

                oDB = New DBAccess(mCPCon.ConnectionString, "SqlClient")
                ' Both markers are the engagement id: one for the first half and one for the NOT
                ' IN subquery.
                alParams.Add(New CPDBParameter("@P1", DbType.Guid, New Guid(sEngagementId), ParameterDirection.Input))
                alParams.Add(New CPDBParameter("@P2", DbType.Guid, New Guid(sEngagementId), ParameterDirection.Input))
                dsTemp = oDB.ExecuteDataSet(sSQL, alParams, CommandType.Text, MissingSchemaAction.Add, 0)


            Else
                oEx.SetError(-25, "No connection to the database", True, "")
            End If

        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose()

            If oDB IsNot Nothing Then
                oDB.ReleaseObjects()
            End If

            alParams = Nothing

        End Try

        Return dsTemp
    End Function
#End Region

#Region " GetProductNameById "
    ''' <summary>
    ''' Get the Product Name for the given Product ID
    ''' </summary>
    ''' <param name="sProductId">Product ID</param>
    ''' <returns>Product Name corresponding to the product id</returns>
    Public Function GetProductNameById(ByVal sProductId As String) As String

        Dim oSf As StackFrame = New StackFrame
        Dim oEx As ApiException = mCPEx.Clone()
        Dim sProductName As String = String.Empty

        Dim oDB As DBAccess = Nothing
        Dim alParams As ArrayList = New ArrayList
        Dim sSQL As String

        Try

            oEx.SetSource(oSf)
            oSf = Nothing

            _Action = Base.BusinessBase.CPObjectAction.List

            If mCPCon.Connected Then
                ' Deleted products are excluded, so their ids resolve the same as unknown ids.
                sSQL = "SELECT ProductName From Product WITH (NOLOCK) Where Deleted = 0 And ProductId = ?"

                oDB = New DBAccess(mCPCon.ConnectionString, "SqlClient")
                ' A non-GUID sProductId throws here; the Catch records it and the method returns
                ' String.Empty.
                alParams.Add(New CPDBParameter("@P1", DbType.Guid, New Guid(sProductId), ParameterDirection.Input))
                ' When no row matches, the scalar is Nothing. The next line turns that into
                ' String.Empty, so callers get the same empty result for an unknown id and for a
                ' failure.
                sProductName = CType(oDB.ExecuteScalar(sSQL, alParams, CommandType.Text, 0), String)
                If sProductName Is Nothing Then sProductName = String.Empty
            Else
                oEx.SetError(-25, "No connection to the database", True, "")
            End If

        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose()

            If oDB IsNot Nothing Then
                oDB.ReleaseObjects()
            End If

            alParams = Nothing
        End Try

        Return sProductName

    End Function
#End Region

#Region " GetProjects "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get list of projects for the engagement
    ''' </summary>
    ''' <param name="sEngagementId">Engagement identifier</param>
    ''' <param name="sSearchString">string, search term to restrict list of projects based of name</param>
    ''' <returns>DataSet</returns>
    ''' <remarks>
    ''' Normal search does a like lookup on name only. Wildcard "_" should be escaped or changed
    ''' before search.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function GetProjects(Optional ByVal sEngagementId As String = "", Optional ByVal sSearchString As String = "") As DataSet
        Dim oSF As StackFrame = New StackFrame
        Dim oEx As ApiException = mCPEx.Clone()
        Dim dsTemp As DataSet = New DataSet
        Dim bFeatureFlag As Boolean = False
        Dim ProjectNameList As Albezo.CommonServices.Shared.NameValueLists.ProjectNameValueList
        Dim pnList As List(Of Csla.NameValueListBase(Of Guid, String).NameValuePair) = Nothing
        Dim oAdapter As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter()

        Try

            oEx.SetSource(oSF)
            oSF = Nothing
            oEx.SetLogs(Base.UIBase.CPLogLevelType.Level8Action, "Get project list.", "[GetProjects]")

            _Action = Base.BusinessBase.CPObjectAction.List

            'validation
            InitializeGlobalContext()
            validateConnection()

            ' The VPJ feature result for the current user is passed unchanged to both list
            ' factories.
            bFeatureFlag = Albezo.CommonServices.CPFeatures.CheckFeature(mCPCon.AlbezoUserId, "VPJ")
            ' A MaxSearchResult of 0 means a limit of 5000; otherwise the limit is one less, so
            ' 100 gives 99. The IIf result is converted to Short, so a value above 32768 throws
            ' OverflowException, which the Catch records.
            Dim iMaxRecord As Short = IIf(mCPCon.MaxSearchResult = 0, 5000, mCPCon.MaxSearchResult - 1)

            ' An empty or _NULLGUID engagement searches all projects available to the user by name
            ' prefix; otherwise the search is limited to that engagement.
            If sEngagementId.Length = 0 OrElse sEngagementId = _NULLGUID Then
                ProjectNameList = Albezo.CommonServices.Shared.NameValueLists.ProjectNameValueList.GetProjectsByInputLetter(bFeatureFlag, New Guid(mCPCon.AlbezoUserId), sSearchString & "%", iMaxRecord)
            Else
                ProjectNameList = Albezo.CommonServices.Shared.NameValueLists.ProjectNameValueList.GetProjectsByEngagement(bFeatureFlag, New Guid(mCPCon.AlbezoUserId), New Guid(sEngagementId), sSearchString & "%", iMaxRecord)
            End If

            ' The pairs are copied into a plain list, and ObjectAdapter.Fill builds the table from
            ' the pair properties.
            pnList = New List(Of Csla.NameValueListBase(Of Guid, String).NameValuePair)
            For Each nameValue As Csla.NameValueListBase(Of Guid, String).NameValuePair In ProjectNameList
                pnList.Add(nameValue)
            Next
            oAdapter.Fill(dsTemp, pnList)
            ' The columns are renamed by position to ProjectId and Name, which assumes the first
            ' two generated columns are the key and the value.
            dsTemp.Tables(0).Columns(0).ColumnName = "ProjectId"
            dsTemp.Tables(0).Columns(1).ColumnName = "Name"

        Catch ex As Exception
            ' Unlike the other lookups, a failure here returns Nothing instead of an empty
            ' DataSet. There is no DBAccess to release in this method.
            dsTemp = Nothing
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose()
        End Try

        Return dsTemp
    End Function

#End Region
End Class
