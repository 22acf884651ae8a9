' Decides whether a resource-request UDF template should be required for a project, and loads the
' display names and ids around a project or task into the public string fields. RequireUDFTemplate
' combines two queries: AllowCreateUDF checks the engagement and billing-office settings, and
' IsTemplateExist checks for mandatory ResourceRequest fields that have no stored value.
' loadUDFFieldValue fills the fields from one row, so callers must run it before reading them.
' Each method opens its own DBAccess and releases the reader and connection in Finally. Exceptions
' are caught there, and the method returns its initial value.
Imports Albezo.CommonServices.DataAccess
Imports System.Text

Namespace BusinessServices.ConfigurableFields
    Public Class UDFTemplate
        ''' <summary>
        ''' These sixteen fields are written only by loadUDFFieldValue, from a single row. If no row
        ''' matches or the query fails, they keep their earlier values, which is Nothing before the
        ''' first successful load.
        ''' </summary>
        Public strPrjId As String
        Public strPrj As String
        Public strCustId As String
        Public strCust As String
        Public strEngId As String
        Public strEng As String
        Public strEWgId As String
        Public strEWg As String
        Public strEMgrId As String
        Public strEMgr As String
        Public strPMgrId As String
        Public strPMgr As String
        Public strBoId As String
        Public strBo As String
        Public strType As String
        Public strTypeDesc As String

        ''' <summary>
        ''' Returns True only when the id is non-empty, AllowCreateUDF passes and IsTemplateExist
        ''' returns False. For example, an allowed project with one mandatory ResourceRequest field
        ''' that has no value yields True.
        ''' </summary>
        Public Function RequireUDFTemplate(ByVal sRid As String, ByVal sEntityId As String, ByVal sTemplate As String) As Boolean
            ' This guard keeps an empty id away from the Guid parsing in both callees. A Nothing
            ' id would still throw here, because Equals is called on it.
            If sEntityId.Equals("") Then
                Return False
            End If

            If AllowCreateUDF(sEntityId, sTemplate) = True AndAlso IsTemplateExist(sEntityId) = False Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' "prj" accepts engagements that allow project-level or task-level resource requests,
        ''' while "msp" accepts only task-level ones. Both also require the engagement's billing
        ''' office defaults to have RestrictTaskAssignments set to 1. For any other template string
        ''' sSQL stays empty. A malformed id throws in the Guid constructor, and the Catch block
        ''' turns that into False.
        ''' </summary>
        Public Function AllowCreateUDF(ByVal sEntityId As String, ByVal sTemplate As String) As Boolean
            Dim oDB As New DBAccess
            Dim oParams As New ArrayList
            Dim oReader As IDataReader = Nothing
            Dim bAllowed As Boolean = False

            Dim sSQL As String = String.Empty
            Dim amsg As String = String.Empty

            Try
                If sTemplate = "prj" Then
                    ' The single ? placeholder receives the one Guid parameter added below. The
                    ' WHERE clause filters rows that have already passed both inner joins.
                    sSQL = "select 1 from Engagement en WITH (NOLOCK) inner join Project p WITH (NOLOCK) on en.EngagementId=p.EngagementId AND p.ProjectId=? INNER JOIN BillingOfficeInvoiceDefaults b WITH (NOLOCK) ON en.BillingOfficeId=b.BillingOfficeId AND b.RestrictTaskAssignments=1 WHERE en.AllowPrjResourceRequest=1 OR en.AllowTaskResourceRequest=1"
                ElseIf sTemplate = "msp" Then
                    sSQL = "select 1 from Engagement en WITH (NOLOCK) inner join Project p WITH (NOLOCK) on en.EngagementId=p.EngagementId AND p.ProjectId=? INNER JOIN BillingOfficeInvoiceDefaults b WITH (NOLOCK) ON en.BillingOfficeId=b.BillingOfficeId AND b.RestrictTaskAssignments=1 WHERE en.AllowTaskResourceRequest=1"
                End If

                oParams.Add(New CPDBParameter("@Id", DbType.Guid, New System.Guid(sEntityId)))
                oReader = oDB.ExecuteReader(sSQL, oParams, CommandType.Text, CommandBehavior.CloseConnection, 0)
                ' The query selects the constant 1, so finding any row is the whole test; the
                ' value itself is never read.
                If oReader.Read Then
                    bAllowed = True
                End If

            Catch ex As Exception
                amsg = "AllowCreateUDF --> " & ex.Message.ToString
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                    oReader.Dispose()
                    oReader = Nothing
                End If
                If Not oDB Is Nothing Then
                    oDB.ReleaseObjects()
                    oDB = Nothing
                End If
                If Not oParams Is Nothing Then
                    oParams = Nothing
                End If
            End Try

            Return bAllowed
        End Function

        ''' <summary>
        ''' Starts at True and turns False only when the query finds at least one ResourceRequest
        ''' field that is mandatory and has no stored value. On an exception it stays True, which
        ''' makes RequireUDFTemplate return False.
        ''' </summary>
        Private Function IsTemplateExist(ByVal sEntityId As String) As Boolean
            Dim oRS As IDataReader = Nothing
            Dim bTmplExist As Boolean = True

            Dim oDB As New DBAccess
            Dim oParams As New ArrayList
            Dim amsg As String = String.Empty
            Dim oSQL As New StringBuilder


            Try
                With oSQL
                    .Append("SELECT TOP 1 td.Item ")
                    ' Each title definition is matched by combining 'ResourceRequest' with the
                    ' metadata field name, and this is then compared against ItemName in the
                    ' values below.
                    .Append("FROM CPMetadata cm WITH (NOLOCK) INNER JOIN TitleDefinition td WITH (NOLOCK) ON td.Item = 'ResourceRequest' || cm.Field ")
                    ' The four typed UDF tables are unioned into one value column, each cast to
                    ' NVARCHAR(4000) so the types agree. Through the LEFT JOIN, a title with no
                    ' stored value gets a NULL value, and the WHERE clause keeps exactly those
                    ' rows.
                    .Append("LEFT JOIN (SELECT ItemName, CAST(UDFCode AS NVARCHAR(4000)) AS value FROM UDFCode WITH (NOLOCK) WHERE Entity='RSQ' AND EntityId=? ")
                    .Append("UNION SELECT ItemName, CAST(UDFText AS NVARCHAR(4000)) FROM UDFText WITH (NOLOCK) WHERE Entity='RSQ' AND EntityId=? ")
                    .Append("UNION SELECT ItemName, CAST(UDFDate AS NVARCHAR(4000)) FROM UDFDate WITH (NOLOCK) WHERE Entity='RSQ' AND EntityId=? ")
                    .Append("UNION SELECT ItemName, CAST(UDFNumber AS NVARCHAR(4000)) FROM UDFNumber WITH (NOLOCK) WHERE Entity='RSQ' AND EntityId=?) vals ON vals.ItemName = td.item ")
                    ' Adding the two flags as integers makes a field count as mandatory if either
                    ' flag is set. For example, SystemMandatory 0 plus Mandatory 1 gives 1, which
                    ' is greater than 0.
                    .Append("WHERE cm.Entity = 'ResourceRequest' AND CAST(cm.SystemMandatory AS INT) + CAST(cm.Mandatory AS INT) > 0 AND vals.value IS NULL ")
                End With

                ' The same Guid is added four times because each of the four ? placeholders takes
                ' one parameter, in order.
                oParams.Add(New CPDBParameter("@EntityId", DbType.Guid, New System.Guid(sEntityId)))
                oParams.Add(New CPDBParameter("@EntityId2", DbType.Guid, New System.Guid(sEntityId)))
                oParams.Add(New CPDBParameter("@EntityId3", DbType.Guid, New System.Guid(sEntityId)))
                oParams.Add(New CPDBParameter("@EntityId4", DbType.Guid, New System.Guid(sEntityId)))

                oRS = oDB.ExecuteReader(oSQL.ToString, oParams, CommandType.Text, CommandBehavior.CloseConnection, 0)
                If oRS.Read Then
                    bTmplExist = False
                End If

            Catch ex As Exception
                amsg = "IsTemplateExist --> " & ex.Message.ToString
            Finally
                If Not oRS Is Nothing Then
                    oRS.Close()
                    oRS.Dispose()
                    oRS = Nothing
                End If
                If Not oDB Is Nothing Then
                    oDB.ReleaseObjects()
                    oDB = Nothing
                End If
                If Not oParams Is Nothing Then
                    oParams = Nothing
                End If
            End Try

            Return bTmplExist
        End Function

        ''' <summary>
        ''' Calls the getfieldattributes procedure for the ResourceRequest entity with language "E"
        ''' and the given resource. It then scans the returned rows until one has column 3 or column
        ''' 4 (zero-based) true.
        ''' </summary>
        Private Function IsAnyMandatoryUDF(ByVal sRid As String, ByVal sField As String) As Boolean
            Dim oDB As New DBAccess
            Dim arParams As New ArrayList
            Dim dr As IDataReader = Nothing
            Dim bIsMandatory As Boolean = False
            Dim amsg As String = String.Empty

            Try
                arParams.Add(New CPDBParameter("@entity", DbType.String, "ResourceRequest"))
                arParams.Add(New CPDBParameter("@Fields", DbType.String, sField))
                arParams.Add(New CPDBParameter("@Language", DbType.String, "E"))
                arParams.Add(New CPDBParameter("@ITDFlag", DbType.Byte, "0"))
                arParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, New System.Guid(sRid)))

                dr = oDB.ExecuteReader("getfieldattributes", arParams, CommandType.StoredProcedure, CommandBehavior.CloseConnection, 0)
                ' And evaluates both sides. Once the flag is set, Read advances one more row
                ' before the loop ends, but the result is already decided.
                While dr.Read And bIsMandatory = False
                    If dr.GetBoolean(3) Or dr.GetBoolean(4) Then bIsMandatory = True
                End While

            Catch ex As Exception
                amsg = "IsAnyMandatoryUDF --> " & ex.Message.ToString
            Finally
                If Not dr Is Nothing Then
                    dr.Close()
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not oDB Is Nothing Then
                    oDB.ReleaseObjects()
                    oDB = Nothing
                End If
                If Not arParams Is Nothing Then
                    arParams = Nothing
                End If
            End Try

            Return bIsMandatory
        End Function

        ''' <summary>
        ''' sEntity is compared case-insensitively against "project" and "task". Any other value
        ''' leaves sSql empty, and the resulting failure is caught.
        ''' </summary>
        Public Sub loadUDFFieldValue(ByVal sEntityId As String, ByVal sEntity As String)
            Dim oRS As IDataReader = Nothing
            Dim oDB As New DBAccess
            Dim arParams As New ArrayList
            Dim amsg As String = String.Empty
            Dim sSql As String = String.Empty
            ' An empty id returns early and leaves all the fields untouched.
            If (sEntityId.Equals("") = True) Then
                Return
            End If

            Try
                If (sEntity.ToLower = "project") Then
                    ' The inner join to ManageMember means a project with no ManageMember row
                    ' returns no rows. If there are several such rows, only the first is read. The
                    ' RRTYPE value is the literal 'PRJ', and its description is looked up in
                    ' resourceRequestType.
                    sSql = "select p.ProjectId, p.Name pName, p.CustomerId, (select Name from Customer where CustomerId=p.CustomerId) cName, p.EngagementId, e.Name eName, e.AssociatedWorkgroup, (select Name from Workgroup where WorkgroupId=e.AssociatedWorkgroup) eWg, e.BillingManagerId, (select Name from Resources where ResourceId=e.BillingManagerId) eMgr, mm.ResourceId, (select Name from Resources where ResourceId=mm.ResourceId) pMgr, e.BillingOfficeId, (select Description from BillingOffice where BillingOfficeId=e.BillingOfficeId) eBo, 'PRJ' RRTYPE, (select Description from resourceRequestType where Code='PRJ') RRTYPEDesc from Project p inner join Engagement e on p.EngagementId=e.EngagementId inner join ManageMember mm on p.ProjectId=mm.ProjectId where p.ProjectId=?"
                ElseIf (sEntity.ToLower = "task") Then
                    ' For a task, the customer and engagement come from the task row, the project
                    ' name comes from the joined project, and the type is 'TSK'.
                    sSql = "select t.ProjectId, p.Name pName, t.CustomerId, (select Name from Customer where CustomerId=t.CustomerId) cName, t.EngagementId, e.Name eName, e.AssociatedWorkgroup, (select Name from Workgroup where WorkgroupId=e.AssociatedWorkgroup) eWg, e.BillingManagerId, (select Name from Resources where ResourceId=e.BillingManagerId) eMgr, mm.ResourceId, (select Name from Resources where ResourceId=mm.ResourceId) pMgr, e.BillingOfficeId, (select Description from BillingOffice where BillingOfficeId=e.BillingOfficeId) eBo, 'TSK' RRTYPE, (select Description from resourceRequestType where Code='TSK') RRTYPEDesc from Tasks t inner join Project p on t.ProjectId=p.ProjectId inner join Engagement e on t.EngagementId=e.EngagementId inner join ManageMember mm on t.ProjectId=mm.ProjectId where t.TaskId=?"
                End If

                arParams.Add(New CPDBParameter("@Id", DbType.Guid, New System.Guid(sEntityId)))
                oRS = oDB.ExecuteReader(sSql, arParams, CommandType.Text, CommandBehavior.CloseConnection, 0)
                ' Only the first row is used. ToString turns a DBNull column into an empty string,
                ' so a missing workgroup or manager appears as "" rather than Nothing.
                If oRS.Read Then
                    strPrjId = oRS.Item("ProjectId").ToString()
                    strPrj = oRS.Item("pName").ToString()
                    strCustId = oRS.Item("CustomerId").ToString()
                    strCust = oRS.Item("cName").ToString()
                    strEngId = oRS.Item("EngagementId").ToString()
                    strEng = oRS.Item("eName").ToString()
                    strEWgId = oRS.Item("AssociatedWorkgroup").ToString()
                    strEWg = oRS.Item("eWg").ToString()
                    strEMgrId = oRS.Item("BillingManagerId").ToString()
                    strEMgr = oRS.Item("eMgr").ToString()
                    strPMgrId = oRS.Item("ResourceId").ToString()
                    strPMgr = oRS.Item("pMgr").ToString()
                    strBoId = oRS.Item("BillingOfficeId").ToString()
                    strBo = oRS.Item("eBo").ToString()
                    strType = oRS.Item("RRTYPE").ToString()
                    strTypeDesc = oRS.Item("RRTYPEDesc").ToString()
                End If

            Catch ex As Exception
                amsg = "IsAnyMandatoryUDF --> " & ex.Message.ToString
            Finally
                ' Closing the reader also closes the connection, because it was opened with
                ' CommandBehavior.CloseConnection. ReleaseObjects then releases whatever the
                ' DBAccess instance still holds.
                If Not oRS Is Nothing Then
                    oRS.Close()
                    oRS.Dispose()
                    oRS = Nothing
                End If
                If Not oDB Is Nothing Then
                    oDB.ReleaseObjects()
                    oDB = Nothing
                End If
                If Not arParams Is Nothing Then
                    arParams = Nothing
                End If
            End Try
        End Sub
    End Class
End Namespace
