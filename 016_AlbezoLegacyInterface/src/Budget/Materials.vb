' Supplies lookup recordsets: the projects of an engagement and the engagements of a customer that
' a given resource can reach, and a product's standard cost and currency. Each method checks its
' ids, builds positional ADODB parameters matching the ? marks of a fixed SQL text, and hands both
' to the inherited MainExecute with msConnectionString, returning its recordset to the COM caller.
' The two access queries share one rule: a resource qualifies through manage membership, co-manage
' membership, or project availability plus the VPJ resource feature, and each path also needs a
' WorkgroupMember row with Historical = 0.
Option Explicit On


Imports System.Runtime.InteropServices
Imports ADODB

Namespace Budget
''' <summary>
''' The Guid and ProgId fix the COM identity clients register against, so changing either breaks
''' existing callers.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True)>
<Guid("466009c5-56ac-44c4-954c-2f7b647a5fad"), ProgId("CPBudget.Materials")> _
Public Class Materials
    Inherits Executor
    Private Const msOBJECT_NAME As String = "Albezo.Budget.Materials"

''' <summary>
''' Returns ProjectId, Name, AlternateName, BillingOfficeId and the billing office's
''' AllowNonEngProductOnMaterial flag for non-deleted projects of the engagement, sorted
''' case-insensitively by Name; the inner join to BillingOfficeInvoiceDefaults drops projects whose
''' billing office has no row there.
''' </summary>
Public Function GetProjects(ByVal oDBConnection As Object, _
                                  ByVal sEngagementId As String, _
                                  ByVal sResourceId As String) As ADODB.Recordset

        Dim sSQL As String = String.Empty
        ' Eight slots for the eight ? marks in the three UNION parts.
        Dim oParam(7) As Object

        On Error GoTo LocalErrHandler

        ' Either id empty returns Nothing without querying.
        If Len(sEngagementId) = 0 Or Len(sResourceId) = 0 Then Return Nothing

        'Get 'manage' and 'co-manage' projects
        sSQL = " SELECT * FROM " _
            & "(SELECT P.ProjectId, P.Name, P.AlternateName, BO.AllowNonEngProductOnMaterial, " _
            & " E.BillingOfficeId " _
            & "FROM Project P  WITH (NOLOCK), ManageMember MM  WITH (NOLOCK), WorkgroupMember WM  WITH (NOLOCK), Engagement E  WITH (NOLOCK), BillingOfficeInvoiceDefaults BO  WITH (NOLOCK)  WHERE P.EngagementID = ? AND P.Deleted = 0 " _
            & "AND P.ProjectID = MM.ProjectID " _
            & "AND MM.ResourceID = ? AND WM.Historical = 0 AND MM.ResourceID = WM.ResourceID " _
            & "AND E.EngagementID = P.EngagementID AND E.BillingOfficeID = BO.BillingOfficeID " _
            & "UNION " _
            & "SELECT P.ProjectId, P.Name, P.AlternateName, BO.AllowNonEngProductOnMaterial, " _
            & " E.BillingOfficeId " _
            & "FROM Project P  WITH (NOLOCK), CoManageMember CM  WITH (NOLOCK), WorkgroupMember WM  WITH (NOLOCK), Engagement E  WITH (NOLOCK), BillingOfficeInvoiceDefaults BO  WITH (NOLOCK)  WHERE P.EngagementID = ? AND P.Deleted = 0 " _
            & "AND P.ProjectID = CM.ProjectID " _
            & "AND CM.ResourceID = ? AND WM.Historical = 0 AND CM.ResourceID = WM.ResourceID " _
            & "AND E.EngagementID = P.EngagementID AND E.BillingOfficeID = BO.BillingOfficeID " _
            & "UNION " _
            & "SELECT P.ProjectId, P.Name, P.AlternateName, BO.AllowNonEngProductOnMaterial, " _
            & " E.BillingOfficeId " _
            & "FROM Project P  WITH (NOLOCK), WorkgroupMember WM  WITH (NOLOCK), Engagement E  WITH (NOLOCK), BillingOfficeInvoiceDefaults BO  WITH (NOLOCK) WHERE P.EngagementID = ? AND P.Deleted = 0 " _
            & "AND WM.ResourceID = ? AND WM.Historical = 0 " _
            & "AND E.EngagementID = P.EngagementID AND E.BillingOfficeID = BO.BillingOfficeID " _
            & "AND EXISTS(select top 1 1 from project proj WITH (NOLOCK)" & vbTab & "inner join ProjectAvailableTo pa " _
            & "WITH (NOLOCK) on proj.deleted = 0 and proj.projectid = pa.projectid and pa.resourceid = ? " _
            & "and dbo.F_FindResourceFeature(?,'VPJ')=1 where proj.projectId = p.projectId)) S ORDER BY Upper(Name)"

        ' Bound by position: P1 and P2 feed the manage part, P3 and P4 the co-manage part, and P5
        ' to P8 the availability part, where the resource id fills the workgroup test, the
        ' ProjectAvailableTo test and the F_FindResourceFeature argument. The list is built after
        ' sSQL, but only its order against the ? marks matters.
        oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sEngagementId}
        oParam(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sResourceId}
        oParam(2) = New Object() {"P3", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sEngagementId}
        oParam(3) = New Object() {"P4", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sResourceId}
        oParam(4) = New Object() {"P5", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sEngagementId}
        oParam(5) = New Object() {"P6", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sResourceId}
        oParam(6) = New Object() {"P7", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sResourceId}
        oParam(7) = New Object() {"P8", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sResourceId}

        ' UNION collapses a project reached through several paths, or through several workgroup
        ' rows, into one row.
        Return MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {oParam})

LocalErrHandler:
        Call RaiseErrorToEventLog(True)

    End Function
    ''' <summary>
    ''' Lists non-deleted engagements of the customer, with BillingCurrency, that hold a non-deleted
    ''' project the resource manages, co-manages or has available with the VPJ feature, and whose
    ''' billing office gives 0x1 from dbo.F_AccessCheckBillingOffice for the resource. An engagement
    ''' with several such projects yields identical rows that UNION reduces to one.
    ''' </summary>
    Public Function GetEngagements(ByVal oDBConnection As Object, _
                                  ByVal sCustomerID As String, _
                                  ByVal sResourceId As String) As ADODB.Recordset

        Dim sSQL As String = String.Empty
        ' Eleven slots: the manage and co-manage parts each take customer, access-check resource
        ' and member resource, and the availability part adds two more resource ids.
        Dim oParam(10) As Object

        On Error GoTo LocalErrHandler

        ' Either id empty returns Nothing without querying.
        If Len(sCustomerID) = 0 Or Len(sResourceId) = 0 Then Return Nothing

        sSQL = " SELECT * FROM " _
            & "(SELECT E.EngagementId, E.Name, E.AlternateName, E.BillingCurrency " _
            & "FROM Engagement E  WITH (NOLOCK), Project P  WITH (NOLOCK), ManageMember MM  WITH (NOLOCK), WorkgroupMember WM  WITH (NOLOCK) WHERE E.CustomerId = ? " _
            & "AND E.Deleted = 0 AND dbo.F_AccessCheckBillingOffice(?, E.BillingOfficeId, 0) = 0x1 " _
            & "AND P.EngagementId = E.EngagementId AND P.Deleted = 0 " _
            & "AND P.ProjectID = MM.ProjectID AND MM.ResourceID = ? AND WM.Historical = 0 AND MM.ResourceID = WM.ResourceID " _
            & "UNION " _
            & "SELECT E.EngagementId, E.Name, E.AlternateName, E.BillingCurrency " _
            & "FROM Engagement E  WITH (NOLOCK), Project P  WITH (NOLOCK), CoManageMember CM  WITH (NOLOCK), WorkgroupMember WM  WITH (NOLOCK) WHERE E.CustomerId = ? " _
            & "AND E.Deleted = 0 AND dbo.F_AccessCheckBillingOffice(?, E.BillingOfficeId, 0) = 0x1 " _
            & "AND P.EngagementId = E.EngagementId AND P.Deleted = 0 " _
            & "AND P.ProjectID = CM.ProjectID AND CM.ResourceID = ? AND WM.Historical = 0 AND CM.ResourceID = WM.ResourceID " _
            & "UNION " _
            & "SELECT E.EngagementId, E.Name, E.AlternateName, E.BillingCurrency " _
            & "FROM Engagement E  WITH (NOLOCK), Project P  WITH (NOLOCK),WorkgroupMember WM  WITH (NOLOCK) WHERE E.CustomerId = ? " _
            & "AND E.Deleted = 0 AND dbo.F_AccessCheckBillingOffice(?, E.BillingOfficeId, 0) = 0x1 " _
            & "AND P.EngagementId = E.EngagementId AND P.Deleted = 0 " _
            & "AND WM.ResourceID = ? AND WM.Historical = 0 " _
            & "AND EXISTS(select top 1 1 from project proj WITH (NOLOCK) inner join ProjectAvailableTo pa " _
            & "WITH (NOLOCK) on proj.deleted = 0 and proj.projectid = pa.projectid and pa.resourceid = ? " _
            & "and dbo.F_FindResourceFeature(?,'VPJ')=1 where proj.projectId = p.projectId) ) S " _
            & "ORDER BY UPPER(Name)"


        ' Order must match the ? marks: P1 to P3, P4 to P6 and P7 to P11 serve the three UNION
        ' parts in turn, and every slot after a part's customer id carries the resource id.
        oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sCustomerID}
        oParam(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sResourceId}
        oParam(2) = New Object() {"P3", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sResourceId}
        oParam(3) = New Object() {"P4", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sCustomerID}
        oParam(4) = New Object() {"P5", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sResourceId}
        oParam(5) = New Object() {"P6", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sResourceId}
        oParam(6) = New Object() {"P7", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sCustomerID}
        oParam(7) = New Object() {"P8", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sResourceId}
        oParam(8) = New Object() {"P9", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sResourceId}
        oParam(9) = New Object() {"P10", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sResourceId}
        oParam(10) = New Object() {"P11", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sResourceId}


        ' The recordset from MainExecute is returned unchanged, already sorted by upper-cased
        ' Name.
        Return MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {oParam})

LocalErrHandler:
        Call RaiseErrorToEventLog(True)

    End Function

    ''' <summary>
    ''' Returns ProductUnitCost as StandardCost and ProductCurrency as StandardCurrency for one
    ''' product; an unknown id gives a query with no rows, and an empty id gives Nothing.
    ''' </summary>
    Public Function GetPrice(ByVal oDBConnection As Object, _
                                 ByVal sProductId As String) As ADODB.Recordset

        Dim sSQL As String = String.Empty
        Dim oParam(0) As Object

        On Error GoTo LocalErrHandler

        If Len(sProductId) = 0 Then Return Nothing

        sSQL = "Select ProductUnitCost AS StandardCost, ProductCurrency AS StandardCurrency from Product Where ProductId = ? "

        ' The single ? mark takes the product id as a GUID parameter.
        oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sProductId}

        Return MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {oParam})

LocalErrHandler:
        Call RaiseErrorToEventLog(True)

    End Function

End Class
End Namespace
