' Shared helpers for administering resources (users): license bit masks, granting and revoking
' licensed features and roles while keeping license usage counts in step, clearing a user's
' access, finding what manager or approver duty still ties a resource, and writing audit log and
' security-history rows. Every database call goes through the module-wide gConnection, passing
' COMUtils.MainExecute or MainExecuteSP a list of parameter arrays bound to the ? placeholders in
' order. Errors are sent to the event log and turned into -1 rather than raised. The globals
' gConnection, gLicense, gName, GregKey and bSecurityTracking must be set before these functions
' are used. After writes that change licensing or membership, the matching MemCache entries are
' removed so later reads reload them.
Option Strict Off
Option Explicit On
Imports Albezo.CommonServices.CPCache

Module modUtility

#Region "Constants"

    Public Const DEFAULT_SERVER As String = "(Local)"
    Public Const DEFAULT_DATABASE As String = "Albezo"

    Public Const LICENSE_MAX As Short = 16
    ''' <summary>
    ''' Each license flag is a single power of two, so one Integer can hold any mix of them;
    ''' ResBitExists and UpdateResBitMask reach these constants through CP_LIC_TYPE.
    ''' </summary>
    Public Const BASE_BIT As Short = 1           'Bit 0
    Public Const APM_BIT As Short = 2            'Bit 1
    Public Const SALES_BIT As Short = 4          'Bit 2
    Public Const SUPPORT_BIT As Short = 8        'Bit 3
    Public Const FULLSUITE_BIT As Short = 16     'Bit 4
    Public Const OLAP_BIT As Short = 32          'Bit 5
    Public Const UNUSED_BIT As Short = 64        'Bit 6

    Public Const RESERVED_BIT1 As Short = 128     'Bit 7
    Public Const RESERVED_BIT2 As Short = 256     'Bit 8
    Public Const RESERVED_BIT3 As Short = 512     'Bit 9
    Public Const RESERVED_BIT4 As Short = 1024    'Bit 10
    Public Const RESERVED_BIT5 As Short = 2048    'Bit 11
    Public Const RESERVED_BIT6 As Short = 4096    'Bit 12
    Public Const RESERVED_BIT7 As Short = 8192    'Bit 13
    Public Const RESERVED_BIT8 As Short = 16384   'Bit 14
    ''' <summary>
    ''' Bit 15 is written as -32768 because 32768 does not fit in a Short. Widened to Integer it
    ''' becomes a value with bit 15 and every higher bit set, so a mask of 32768 ANDed with it still
    ''' gives 32768.
    ''' </summary>
    Public Const RESERVED_BIT9 As Short = -32768  'Bit 15
    Public Const SQL As String = "SQL"
    Public Const NULLID As String = "{00000000-0000-0000-0000-000000000000}"
    ''' <summary>
    ''' Codes returned by CheckIfManager, which ValidateManager maps to message ids. PROJECT_MANAGER
    ''' is 0, so a result of 0 from CheckIfManager is a real match and not an empty result.
    ''' </summary>
    Enum MANAGER
        PROJECT_MANAGER = 0
        Project_TimeApprover = 1
        Project_AltTimeApprover = 2
        ENGAGEMENT_MANAGER = 3
        PDINVOICED_ENGAGEMENT_SA = 4
        BILLABLE_ENGAGEMENT_SA = 5
        BILLING_OFFICE_SA = 6
        Engagement_TimeApprover = 7
        Engagement_ExpenseApprover = 8
        Engagement_AltTimeApprover = 9
        Engagement_AltExpenseApprover = 10
        OPPORTUNITY_SALES_REP = 11
        standardtask_TimeApprover = 12
        standardtask_AltTimeApprover = 13
        Time_Approver = 14
        Del_Time_Approver = 15
        Expense_Approver = 16
        Del_Expense_Approver = 17
        Threshold_ExpenseApprover = 18
        NOT_A_MANAGER = 19
    End Enum


#End Region


#Region "APIs"
    ''' <summary>
    ''' Win32 ANSI entry point for reading a value from an INI file. The caller must pass
    ''' lpReturnedString already sized to nSize characters, because the API writes into that buffer
    ''' and returns the number of characters copied.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" _
    (ByVal lpApplicationName As String, _
    ByVal lpKeyName As String, ByVal lpDefault As String, _
    ByVal lpReturnedString As String, _
    ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Matches the 16-byte binary GUID layout: 4 + 2 + 2 bytes, then 8 bytes in Data4.
    ''' </summary>
    Private Structure GUID
        Dim Data1 As Integer
        Dim Data2 As Short
        Dim Data3 As Short
        <VBFixedArray(7)> Dim Data4() As Byte

        ''' <summary>
        ''' Data4 is Nothing until this runs. ReDim Data4(7) gives it the 8 elements (indexes 0 to
        ''' 7) that the layout needs.
        ''' </summary>
        Public Sub Initialize()
            ReDim Data4(7)
        End Sub
    End Structure

#End Region
    '********************
    '** Global Members **
    '********************

#Region "Global Members"

    ''' <summary>
    ''' Key text that CreateResourceSignature puts in front of each resource signature. While it is
    ''' empty, that function returns Nothing instead of a signature.
    ''' </summary>
    Public GregKey As String

    ''' <summary>
    ''' License object used for usage counting. MaxUsage is asked whether a feature code can still
    ''' be granted, and ModifyUsage adjusts a feature's count.
    ''' </summary>
    Public gLicense As Albezo.CommonServices.CPLicenses
    ''' <summary>
    ''' Put at the start of every CheckUserLicenses log entry, before the feature code and name,
    ''' separated by ";".
    ''' </summary>
    Public gName As String
    ''' <summary>
    ''' The one connection that every query, procedure call and transaction in this module runs on.
    ''' It must be open before any function here is called.
    ''' </summary>
    Public gConnection As ADODB.Connection
    ''' <summary>
    ''' When True, RemoveUserLicenses writes security-history rows during an "uns" removal.
    ''' GetSecurityTracking reads the matching server setting.
    ''' </summary>
    Public bSecurityTracking As Boolean

#End Region

#Region "License Utility Functions"

    ''' <summary>
    ''' One-based license ordinals, not bit values. ResBitExists and UpdateResBitMask translate
    ''' them: for example SALES_LICENSE (3) maps to SALES_BIT (4). GUEST_LICENSE has no case in
    ''' either mapping, so it maps to mask 0.
    ''' </summary>
    Public Enum CP_LIC_TYPE
        USER_LICENSE = 1
        ADVMANAGE_LICENSE = 2
        SALES_LICENSE = 3
        SUPPORT_LICENSE = 4
        FULL_LICENSE = 5
        OLAP_LICENSE = 6
        GUEST_LICENSE = 7
        RESERVE_BIT_ONE = 8
        RESERVE_BIT_TWO = 9
        RESERVE_BIT_THREE = 10
        RESERVE_BIT_FOUR = 11
        RESERVE_BIT_FIVE = 12
        RESERVE_BIT_SIX = 13
        RESERVE_BIT_SEVEN = 14
        RESERVE_BIT_EIGHT = 15
        RESERVE_BIT_NIGHT = 16
    End Enum

    ''' <summary>
    ''' Returns True when the flag for the license ordinal lBit is set in lBitmask. Example:
    ''' lBitmask 13 (1+4+8) with SUPPORT_LICENSE gives mask 8, 13 And 8 = 8 &gt; 0, so True. An
    ''' ordinal with no case, such as GUEST_LICENSE, leaves the mask at 0, so the result is always
    ''' False.
    ''' </summary>
    Public Function ResBitExists(ByVal lBitmask As Integer, ByVal lBit As Integer) As Boolean
        On Error GoTo HandleError
        Dim lBit_Bitmask As Integer

        Select Case lBit
            Case CP_LIC_TYPE.USER_LICENSE : lBit_Bitmask = BASE_BIT
            Case CP_LIC_TYPE.ADVMANAGE_LICENSE : lBit_Bitmask = APM_BIT
            Case CP_LIC_TYPE.FULL_LICENSE : lBit_Bitmask = FULLSUITE_BIT
            Case CP_LIC_TYPE.OLAP_LICENSE : lBit_Bitmask = OLAP_BIT
            Case CP_LIC_TYPE.SALES_LICENSE : lBit_Bitmask = SALES_BIT
            Case CP_LIC_TYPE.SUPPORT_LICENSE : lBit_Bitmask = SUPPORT_BIT
            Case CP_LIC_TYPE.RESERVE_BIT_ONE : lBit_Bitmask = RESERVED_BIT1
            Case CP_LIC_TYPE.RESERVE_BIT_TWO : lBit_Bitmask = RESERVED_BIT2
            Case CP_LIC_TYPE.RESERVE_BIT_THREE : lBit_Bitmask = RESERVED_BIT3
            Case CP_LIC_TYPE.RESERVE_BIT_FOUR : lBit_Bitmask = RESERVED_BIT4
            Case CP_LIC_TYPE.RESERVE_BIT_FIVE : lBit_Bitmask = RESERVED_BIT5
            Case CP_LIC_TYPE.RESERVE_BIT_SIX : lBit_Bitmask = RESERVED_BIT6
            Case CP_LIC_TYPE.RESERVE_BIT_SEVEN : lBit_Bitmask = RESERVED_BIT7
            Case CP_LIC_TYPE.RESERVE_BIT_EIGHT : lBit_Bitmask = RESERVED_BIT8
            Case CP_LIC_TYPE.RESERVE_BIT_NIGHT : lBit_Bitmask = RESERVED_BIT9
        End Select


        ' lBit is reused to hold the masked result. The ordinal it held is no longer needed once
        ' the mask has been chosen.
        lBit = lBitmask And lBit_Bitmask
        If lBit > 0 Then ResBitExists = True Else ResBitExists = False

        Exit Function
HandleError:
        ResBitExists = False
    End Function

    ''' <summary>
    ''' Returns lLicBitValue with the flag for LicenseType set (bTurnOn) or cleared. Examples: 5
    ''' with SUPPORT on gives 5 Or 8 = 13, and 5 with SALES off gives 5 And Not 4 = 1. A flag
    ''' already in the wanted state, or an unmapped type (mask 0), returns the input unchanged.
    ''' </summary>
    Public Function UpdateResBitMask(ByVal lLicBitValue As Integer, ByVal LicenseType As Integer, ByVal bTurnOn As Boolean) As Integer

        Dim lBit_Bitmask, lBit As Integer

        Select Case LicenseType
            Case CP_LIC_TYPE.USER_LICENSE : lBit_Bitmask = BASE_BIT
            Case CP_LIC_TYPE.ADVMANAGE_LICENSE : lBit_Bitmask = APM_BIT
            Case CP_LIC_TYPE.FULL_LICENSE : lBit_Bitmask = FULLSUITE_BIT
            Case CP_LIC_TYPE.OLAP_LICENSE : lBit_Bitmask = OLAP_BIT
            Case CP_LIC_TYPE.SALES_LICENSE : lBit_Bitmask = SALES_BIT
            Case CP_LIC_TYPE.SUPPORT_LICENSE : lBit_Bitmask = SUPPORT_BIT
            Case CP_LIC_TYPE.RESERVE_BIT_ONE : lBit_Bitmask = RESERVED_BIT1
            Case CP_LIC_TYPE.RESERVE_BIT_TWO : lBit_Bitmask = RESERVED_BIT2
            Case CP_LIC_TYPE.RESERVE_BIT_THREE : lBit_Bitmask = RESERVED_BIT3
            Case CP_LIC_TYPE.RESERVE_BIT_FOUR : lBit_Bitmask = RESERVED_BIT4
            Case CP_LIC_TYPE.RESERVE_BIT_FIVE : lBit_Bitmask = RESERVED_BIT5
            Case CP_LIC_TYPE.RESERVE_BIT_SIX : lBit_Bitmask = RESERVED_BIT6
            Case CP_LIC_TYPE.RESERVE_BIT_SEVEN : lBit_Bitmask = RESERVED_BIT7
            Case CP_LIC_TYPE.RESERVE_BIT_EIGHT : lBit_Bitmask = RESERVED_BIT8
            Case CP_LIC_TYPE.RESERVE_BIT_NIGHT : lBit_Bitmask = RESERVED_BIT9
        End Select


        ' Checking the current state first means each branch only changes the value when the flag
        ' actually has to flip.
        lBit = lLicBitValue And lBit_Bitmask
        If bTurnOn Then
            If lBit = 0 Then
                UpdateResBitMask = lLicBitValue Or lBit_Bitmask
            Else
                UpdateResBitMask = lLicBitValue
            End If
        Else
            If lBit > 0 Then
                ' Not mask gives every bit except the flag. For RESERVE_BIT_NIGHT, Not -32768 is
                ' 32767, which clears bit 15 and every higher bit.
                UpdateResBitMask = lLicBitValue And (Not lBit_Bitmask)
            Else
                UpdateResBitMask = lLicBitValue
            End If
        End If
    End Function

#End Region
#Region "RESOURCE ROLE"
    ''' <summary>
    ''' Adds the pair (resource, role) to ResourceRole only if it is not already there, so calling
    ''' it twice gives one row. sRoleid is read late-bound through .value, so callers pass an ADO
    ''' Field, as CheckUserLicenses does. On success the result stays 0; on error it is -1.
    ''' </summary>
    Public Function InsertResourceRole(ByVal sResourceId As String, ByRef sRoleid As Object) As Integer
        Dim lError As Integer
        Dim rRecordset As ADODB.Recordset
        Dim BaseSignature As New Albezo.CommonServices.Crypto
        Dim sSql As String
        Dim Params(1) As Object
        On Error GoTo ErrorHandler

        sSql = "SELECT * FROM ResourceRole  WITH (NOLOCK) Where ResourceId= ? AND RoleId = ? "
        ' Each parameter is {name, ADO type, direction, size, value}. The whole list is wrapped in
        ' one more Object array for the call, and the entries bind to the ? placeholders by
        ' position, not by name.
        Params(0) = New Object() {"p0", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sResourceId}
        Params(1) = New Object() {"p1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sRoleid}
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        ' An empty result means no matching row exists, so the insert below cannot create a
        ' duplicate.
        If rRecordset.EOF Then
            ReDim Params(2)
            sSql = "INSERT ResourceRole (ResourceId, RoleId, Signature) Values(?,?,?) "
            Params(0) = New Object() {"p0", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sResourceId}
            Params(1) = New Object() {"p1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sRoleid}
            ' The stored signature covers "resourceId|roleId". If either value is later changed
            ' without recomputing it, the row no longer matches its signature.
            Params(2) = New Object() {"p2", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, BaseSignature.GenerateSignature(sResourceId & "|" & sRoleid.value)}
            Dim r1 As Object
            r1 = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        End If
        BaseSignature = Nothing
        rRecordset = Nothing
        Exit Function
ErrorHandler:
        COMUtils.RaiseErrorToEventLog(Err.Source, Err.Description, Diagnostics.EventLogEntryType.Error)
        InsertResourceRole = -1
    End Function
#End Region
#Region "BASEUSERLICENSE"
    ''' <summary>
    ''' Gives the resource the feature code 'BUL' if it does not already have it, with a signature
    ''' over "resourceId|BUL". Returns 0 whether it inserted or found the row, and -1 on error.
    ''' </summary>
    Public Function InsertBaseUserLicense(ByVal sResourceId As String) As Integer
        Dim lError As Integer
        Dim rRecordset As ADODB.Recordset
        Dim BaseSignature As New Albezo.CommonServices.Crypto
        Dim Params() As Object
        Dim sSql As String
        Dim r1 As Object

        On Error GoTo ErrorHandler

        ReDim Params(0)
        sSql = "SELECT * FROM ResourceFeature  WITH (NOLOCK) Where FeatureCode='BUL' AND ResourceId= ?"
        Params(0) = New Object() {"p0", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sResourceId}
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        ReDim Params(2)
        If rRecordset.EOF Then
            sSql = "INSERT ResourceFeature (ResourceId, FeatureCode, Signature) Values(?,?,?) "
            Params(0) = New Object() {"p0", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sResourceId}
            Params(1) = New Object() {"p1", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, "BUL"}
            Params(2) = New Object() {"p2", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, BaseSignature.GenerateSignature(sResourceId & "|" & "BUL")}
            r1 = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
            ' The Licensing cache key is the resource GUID in upper case, the same form
            ' RemoveUserLicenses uses. Only the insert path clears it, because only that path
            ' changes anything.
            MemCache.CacheRemove(New System.Guid(sResourceId).ToString.ToUpper, CacheRegion.Licensing, True)
        End If

        BaseSignature = Nothing
        rRecordset = Nothing

        Exit Function
ErrorHandler:
        COMUtils.RaiseErrorToEventLog(Err.Source, Err.Description, Diagnostics.EventLogEntryType.Error)
        InsertBaseUserLicense = -1
    End Function
#End Region
#Region "RESOURCES"
    ''' <summary>
    ''' Removes the resource's login mapping and access grants in a fixed series of statements that
    ''' share the one parameter. They are not in a transaction, so an error partway leaves the
    ''' earlier statements applied and returns -1.
    ''' </summary>
    Public Function DeleteUserAccess(ByRef sResourceId As String) As Integer
        Dim oField As Object
        Dim sSql As String
        Dim Params(0) As Object
        Dim rRecordset As ADODB.Recordset
        On Error GoTo ErrorHandler
        Params(0) = New Object() {"p0", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sResourceId}


        ' The login row is kept and only its NT login id is set to an empty string.
        sSql = "UPDATE SqlLogin SET NTLoginID = '' WHERE ResourceId = ?"
        oField = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params}).Fields

        sSql = "DELETE FROM GlobalWorkgroupAccess WHERE ResourceId = ?"
        oField = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params}).Fields

        sSql = "DELETE FROM WorkgroupAccess WHERE ResourceId = ?"
        oField = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params}).Fields
        sSql = "Delete From WorkgroupAccessResources Where WorkgroupAccessResourceId=?"
        oField = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params}).Fields
        sSql = "Delete From WorkgroupResourceManagers Where ResourceId=?"
        oField = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params}).Fields
        sSql = "DELETE FROM BatchFunctionAccessResources WHERE AccessResourceId = ?"
        oField = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params}).Fields

        sSql = "DELETE FROM ProjectAvailableTo WHERE ResourceId = ?"
        oField = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params}).Fields

        Exit Function
ErrorHandler:
        COMUtils.RaiseErrorToEventLog(Err.Source, Err.Description, Diagnostics.EventLogEntryType.Error)
        DeleteUserAccess = -1
    End Function
#End Region
#Region "USERLICENSE"
    ''' <summary>
    ''' Takes every feature and role away from a resource and reduces license usage for each
    ''' feature. Features come from the resource directly and from its roles. sType "uns" with
    ''' bSecurityTracking on also records security history. Returns 0 when it finishes and -1 on a
    ''' usage or database error.
    ''' </summary>
    Public Function RemoveUserLicenses(ByVal ResourceId As String, ByRef lLicenseBit As Integer, ByVal sSecurityHistoryId As String, ByVal sType As String) As Integer

        Dim lError As Integer
        Dim rRecordset As ADODB.Recordset
        Dim Params(), oField As Object
        Dim sFeatureCode, sSql, sRoleId As String
        Dim rRecordset1 As ADODB.Recordset
        Dim lcount As Integer = 0
        On Error GoTo ErrorHandler

        ' The history snapshot is taken before any rows are deleted.
        If sType = "uns" And bSecurityTracking Then
            ResourceSecurityHistoryInsert(ResourceId, sSecurityHistoryId)
        End If
        'Get the features and update the license usage
        'For UnLicensed Resource unassign by feature

        ReDim Params(1)
        ' UNION removes duplicates, so a feature held both directly and through a role gets one
        ' ModifyUsage call and one delete.
        sSql = "SELECT FeatureCode FROM ResourceFeature  WITH (NOLOCK) WHERE ResourceId = ? UNION SELECT rf.FeatureCode FROM RoleFeature rf WITH (NOLOCK), ResourceRole rr  WITH (NOLOCK) WHERE rf.RoleId = rr.RoleId AND rr.ResourceId = ?"
        Params(0) = New Object() {"p0", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, ResourceId}
        Params(1) = New Object() {"p1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, ResourceId}
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        Do While Not rRecordset.EOF
            sFeatureCode = rRecordset.Fields("FeatureCode").Value
            ' Removed features are passed to ModifyUsage with False; CheckUserLicenses passes True
            ' for features it keeps. A non-zero result stops at once, leaving the features already
            ' processed deleted.
            lError = gLicense.ModifyUsage(sFeatureCode, 1, False)
            If lError Then
                RemoveUserLicenses = -1
                Exit Function
            End If
            ReDim Params(1)
            ' Codes that come only through a role match no ResourceFeature row here. Those rights
            ' go away when the resource's ResourceRole rows are deleted below.
            sSql = "DELETE FROM ResourceFeature WHERE ResourceId = ? And FeatureCode = ?"
            Params(0) = New Object() {"p0", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, ResourceId}
            Params(1) = New Object() {"p1", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, sFeatureCode}
            oField = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
            ' The role delete below also adds to lcount on every path that reaches it, so lcount
            ' is always above 0 at the cache check.
            lcount = lcount + 1
            If sType = "uns" And bSecurityTracking Then
                GenerateResFeatureHistory(ResourceId, sSecurityHistoryId, sFeatureCode)
            End If
            rRecordset.MoveNext()
        Loop
        rRecordset = Nothing
        oField = Nothing
        ' This one-element parameter list serves both the role lookup and the role delete.
        ReDim Params(0)
        Params(0) = New Object() {"p0", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, ResourceId}
        ' Each role is written to history with status "DEL" before the delete removes it, because
        ' afterwards the role ids can no longer be read.
        If sType = "uns" And bSecurityTracking Then
            sSql = "SELECT RoleId FROM ResourceRole  WITH (NOLOCK) WHERE ResourceId = ? "
            rRecordset1 = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
            While Not rRecordset1.EOF
                sRoleId = rRecordset1.Fields("RoleId").Value
                If bSecurityTracking Then
                    GenerateResRoleHistory(ResourceId, sSecurityHistoryId, sRoleId, "DEL")
                End If
                rRecordset1.MoveNext()
            End While
        End If
        rRecordset1 = Nothing

        sSql = "DELETE FROM ResourceRole WHERE ResourceId = ?"
        oField = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params}).Fields
        lcount = lcount + 1
        ' Called after the delete with an empty role and status, which GenerateResRoleHistory
        ' sends as NULLs.
        If sType = "uns" And bSecurityTracking Then
            GenerateResRoleHistory(ResourceId, sSecurityHistoryId, "", "")
        End If
        ' Clears the resource's Licensing cache entry so later reads see the removed licenses.
        If lcount > 0 Then
            MemCache.CacheRemove(New System.Guid(ResourceId).ToString.ToUpper, CacheRegion.Licensing, True)
        End If

        Exit Function
ErrorHandler:
        RemoveUserLicenses = -1
        COMUtils.RaiseErrorToEventLog(Err.Source, Err.Description, Diagnostics.EventLogEntryType.Error)
    End Function
    ''' <summary>
    ''' Removes feature FeatureCode from the resource and drops any of the resource's roles whose
    ''' RoleFeature rows include that code. Returns 0, or -1 on error.
    ''' </summary>
    Public Function RemoveUserRolesFeatures(ByVal sResourceId As String, ByVal FeatureCode As String) As Integer
        Dim rRecordset As ADODB.Recordset
        Dim oFields As Object
        Dim sSql As String
        Dim Params(1) As Object
        On Error GoTo ErrorHandler

        sSql = "Delete FROM Resourcefeature WHERE Resourceid = ? AND FeatureCode = ?"
        Params(0) = New Object() {"p0", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sResourceId}
        Params(1) = New Object() {"p1", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, FeatureCode}
        oFields = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params}).Fields

        ' Params is reused as it stands because this statement also takes the resource id first
        ' and the feature code second.
        sSql = "Delete ResourceRole where Resourceid = ? and  Roleid in (select rf.Roleid from RoleFeature rf, Feature  f where  rf.FeatureCode=f.Code and f.Code = ?)"
        oFields = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params}).Fields

        Return 0
ErrorHandler:
        RemoveUserRolesFeatures = -1
        COMUtils.RaiseErrorToEventLog(Err.Source, Err.Description, Diagnostics.EventLogEntryType.Error)
    End Function

    ''' <summary>
    ''' Sets the resource's web password and address email to NULL; both statements share the single
    ''' resource-id parameter. Returns 0, or -1 on error.
    ''' </summary>
    Public Function RemovePasswordAndEmail(ByVal sResourceId As String) As Integer


        Dim rRecordset As ADODB.Recordset
        Dim oFields As Object
        Dim sSql As String
        Dim Params(0) As Object
        On Error GoTo ErrorHandler
        sSql = "Update Resources SET WebPassword=NULL WHERE Resourceid = ?"
        Params(0) = New Object() {"p0", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sResourceId}
        oFields = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params}).Fields
        sSql = "UPDATE ResourceAddress SET EmailAddress=NULL WHERE ResourceId=?"
        oFields = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params}).Fields
        Return 0
ErrorHandler:

        RemovePasswordAndEmail = -1
        COMUtils.RaiseErrorToEventLog(Err.Source, Err.Description, Diagnostics.EventLogEntryType.Error)
    End Function

    ''' <summary>
    ''' Checks a resource's features and roles against license availability. A feature or role that
    ''' MaxUsage reports as limited is dropped and logged, and the rest are counted with
    ''' ModifyUsage. Direct features are handled first, then each role is rebuilt from its license
    ''' codes. Returns 0 on completion and -1 on error.
    ''' </summary>
    Public Function CheckUserLicenses(ByVal sResourceId As String, ByRef lLicenseBit As Integer, ByVal sCreatedby As String) As Integer

        Dim lError As Integer
        Dim Params() As Object
        Dim icount As Short
        Dim rRecordset, rRecordset1 As ADODB.Recordset
        Dim sSql, sroleid, sCode, sCodes As String
        Dim dOldCodes As Scripting.Dictionary
        Dim i, iret As Integer
        Dim bAddRole As Boolean
        On Error GoTo ErrorHandler

        'Now do the deal
        ReDim Params(0)
        ' The join to FeatureDescription supplies the readable name used in the log text. A
        ' feature with no description row is not returned and is left unchecked.
        sSql = "SELECT rf.FeatureCode, fd.Name FROM ResourceFeature rf  WITH (NOLOCK) INNER JOIN FeatureDescription fd  WITH (NOLOCK) ON rf.FeatureCode = fd.FeatureCode WHERE rf.ResourceId = ?"
        Params(0) = New Object() {"p0", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sResourceId}
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        ' Detaching the recordset from gConnection lets it be read while the delete and insert
        ' calls in the loop run on the same connection.
        rRecordset.ActiveConnection = Nothing

        Do While Not rRecordset.EOF()
            ' A True result from MaxUsage means the feature is not granted again: it is removed
            ' and logged, and its usage count is left alone.
            If gLicense.MaxUsage(rRecordset.Fields("FeatureCode").Value) Then
                'Do not use modifyUsage, as it will cause an error if the use is less than 0
                'modify usage adds -1 to the usage count.. in the case of 0, it doessn a well,
                'so better to just remove it.

                lError = RemoveUserRolesFeatures(sResourceId, rRecordset.Fields("FeatureCode").Value)
                ' Log text is gName;code (name). For example, gName "X" and feature "ABC" named
                ' "Billing" give "X;ABC (Billing)". sCreatedby goes into the GoesTo column.
                CreateLogEntry(sResourceId, gName & ";" & rRecordset.Fields("FeatureCode").Value & " (" & rRecordset.Fields("Name").Value & ")", 96490, sCreatedby)
            Else
                ' A feature that is kept is counted with ModifyUsage(code, 1, True).
                lError = gLicense.ModifyUsage(rRecordset.Fields("FeatureCode").Value, 1, True)
            End If
            rRecordset.MoveNext()
        Loop
        ' Roles removed in the loop above by RemoveUserRolesFeatures are already gone, so only the
        ' remaining roles come back. Params still holds the single resource-id entry from the
        ' first query.
        sSql = "Select rr.RoleId, r.Name FROM ResourceRole rr  WITH (NOLOCK) INNER JOIN Role r  WITH (NOLOCK) ON rr.RoleId=r.RoleId AND rr.Resourceid=?"
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        rRecordset.ActiveConnection = Nothing
        If Not rRecordset.EOF Then
            dOldCodes = New Scripting.Dictionary

            'Delete the existing userroles to resetup the roles using features
            sSql = "Delete ResourceRole where ResourceId= ?"
            ' All of the resource's roles are deleted first. Each one is then inserted again below
            ' only if none of its license codes is at its limit.
            Dim oField As Object = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params}).Fields

            ' dOldCodes is cleared for each role, so it collects only that role's codes.
            Do While Not rRecordset.EOF
                dOldCodes.RemoveAll()
                bAddRole = True
                ReDim Params(1)
                Params(0) = New Object() {"p0", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sResourceId}
                Params(1) = New Object() {"p1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, rRecordset.Fields("Roleid")}
                ' The stored procedure returns the license codes the role would give this user,
                ' one per row in a column named code.
                rRecordset1 = COMUtils.MainExecuteSP(gConnection, "", False, "GetLicensesByUserByRole", New Object() {Params})


                Do While Not rRecordset1.EOF

                    ' One limited code keeps the whole role from being added back. Codes already
                    ' collected for that role are then not counted either.
                    If gLicense.MaxUsage(rRecordset1.Fields("code").Value) Then
                        bAddRole = False
                        Dim Rst As ADODB.Recordset
                        Dim RstParams(0) As Object
                        RstParams(0) = New Object() {"p0", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, rRecordset1.Fields("code")}
                        Rst = COMUtils.MainExecute(gConnection, "", False, "Select Name From FeatureDescription Where FeatureCode = ?", New Object() {RstParams})
                        CreateLogEntry(sResourceId, gName & ";" & rRecordset1.Fields("code").Value & " (" & Rst.Fields("Name").Value & ")", 96490, sCreatedby)
                        Rst = Nothing
                    Else
                        ' Each code is kept once per role, so a code repeated in the result is
                        ' counted only once.
                        With dOldCodes
                            If .Exists(CStr(rRecordset1.Fields("code").Value)) = False Then
                                .Add(CStr(rRecordset1.Fields("code").Value), CStr(rRecordset1.Fields("code").Value))
                            End If
                        End With
                    End If

                    rRecordset1.MoveNext()
                Loop
                ' Example: a role with codes A and B where only B is limited sets bAddRole False,
                ' so the role is not inserted and A's usage is not changed.
                If bAddRole Then
                    lError = InsertResourceRole(sResourceId, rRecordset.Fields("Roleid"))
                    ' Items returns the dictionary values as an array indexed from 0, so this loop
                    ' visits each collected code once.
                    For icount = 0 To dOldCodes.Count - 1
                        lError = gLicense.ModifyUsage(dOldCodes.Items(icount), 1, True)
                    Next
                End If
                rRecordset.MoveNext()
            Loop
        End If

        Exit Function
ErrorHandler:
        CheckUserLicenses = -1
        COMUtils.RaiseErrorToEventLog(Err.Source, Err.Description, Diagnostics.EventLogEntryType.Error)
    End Function

#End Region




    ''' <summary>
    ''' Returns a signature over "GregKey|resourceId|license". For example, license 3 signs
    ''' "&lt;key&gt;|&lt;id&gt;|3". It returns Nothing when GregKey is empty or an error occurs.
    ''' </summary>
    Public Function CreateResourceSignature(ByVal sResourceId As String, ByVal lLicense As Integer) As String
        On Error GoTo ErrorHandler

        Dim BaseSignature As New Albezo.CommonServices.Crypto
        ' Len returns 0 for an empty or Nothing string, and 0 counts as False here.
        If Len(GregKey) Then
            CreateResourceSignature = BaseSignature.GenerateSignature(GregKey & "|" & sResourceId & "|" & lLicense)
        Else
            CreateResourceSignature = Nothing
        End If

        BaseSignature = Nothing

        Exit Function
ErrorHandler:
        CreateResourceSignature = Nothing
        COMUtils.RaiseErrorToEventLog(Err.Source, Err.Description, Diagnostics.EventLogEntryType.Error)
    End Function


    ''' <summary>
    ''' Returns RegistrationKey from the first row of Registration, or Nothing if the table has no
    ''' rows or the query fails.
    ''' </summary>
    Public Function GetRegistrationKey() As String
        On Error GoTo ErrorHandler
        Dim rRecordset As ADODB.Recordset
        GetRegistrationKey = Nothing
        rRecordset = COMUtils.MainExecute(gConnection, "", False, "SELECT RegistrationKey from Registration  WITH (NOLOCK)")
        ' EOF and BOF are both True only for an empty recordset.
        If rRecordset.EOF And rRecordset.BOF Then
        Else
            rRecordset.MoveFirst()
            GetRegistrationKey = rRecordset.Fields("RegistrationKey").Value
        End If
        rRecordset.Close()
        rRecordset = Nothing

        Exit Function
ErrorHandler:
        GetRegistrationKey = Nothing
        COMUtils.RaiseErrorToEventLog(Err.Source, Err.Description, Diagnostics.EventLogEntryType.Error)
    End Function

    ''' <summary>
    ''' Rewrites the resource's Signature, License and Licensed columns. Returns 0, or -1 on error.
    ''' </summary>
    Public Function UpdateResourceSignature(ByVal sResourceId As String, ByVal lLicense As Integer) As Integer
        Dim oField As Object
        Dim sSql As String
        Dim Params(3) As Object
        Dim lLicensed As Integer

        On Error GoTo ErrorHandler
        ' Licensed is a bit derived from lLicense: 0 gives 0, and any other value (for example 5)
        ' gives 1.
        If lLicense = 0 Then
            lLicensed = 0
        Else
            lLicensed = 1
        End If


        sSql = "UPDATE Resources SET Signature = ?, License = ?,Licensed = ? WHERE ResourceId = ?"
        ' The signature is computed for license 0, the same value written to License in the next
        ' parameter. A Nothing result from CreateResourceSignature is passed through as the value.
        Params(0) = New Object() {"p0", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 50, CreateResourceSignature(sResourceId, 0)}
        Params(1) = New Object() {"p1", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 0, 0}
        Params(2) = New Object() {"p2", ADODB.DataTypeEnum.adBoolean, ADODB.ParameterDirectionEnum.adParamInput, 0, lLicensed}
        Params(3) = New Object() {"p3", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sResourceId}
        oField = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params}).Fields

        Exit Function
ErrorHandler:
        UpdateResourceSignature = -1
        COMUtils.RaiseErrorToEventLog(Err.Source, Err.Description, Diagnostics.EventLogEntryType.Error)
    End Function

    ''' <summary>
    ''' Drops the time of day by rebuilding the date from its year, month and day, so a value at
    ''' 14:35 comes back at midnight of the same day. DBNull leaves the result at the default Date
    ''' value.
    ''' </summary>
    Public Function VB2SQLDate(ByRef vDate As Object) As Date

        If Not IsDBNull(vDate) Then

            VB2SQLDate = DateSerial(Year(CDate(vDate)), Month(CDate(vDate)), Microsoft.VisualBasic.DateAndTime.Day(CDate(vDate)))

        End If

    End Function

    ''' <summary>
    ''' Writes one LogReport row of type "RES" for sReferenceid, with a new id from
    ''' COMUtils.GetUniqueId and the current local time. Errors go to the event log only, so the
    ''' caller is never told that the entry failed.
    ''' </summary>
    Public Sub CreateLogEntry(ByVal sReferenceid As String, ByVal sLogParameters As String, ByVal lPageContentId As Integer, ByVal sGoesTo As String)
        Dim Params(6) As Object
        Dim sSql As String
        Dim r1 As Object
        On Error GoTo ErrorHandler

        Params(0) = New Object() {"p0", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, COMUtils.GetUniqueId}
        Params(1) = New Object() {"p1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sReferenceid}
        Params(2) = New Object() {"p2", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, "RES"}
        ' LogParameters is Unicode and limited to 250 characters, which covers the gName;code
        ' (name) text built by CheckUserLicenses.
        Params(3) = New Object() {"p3", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 250, sLogParameters}
        Params(4) = New Object() {"p4", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 0, lPageContentId}
        Params(5) = New Object() {"p5", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sGoesTo}
        Params(6) = New Object() {"p6", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 0, Now}
        sSql = "INSERT LogReport(LogId, ReferenceId, ReferenceType, LogParameters, PageContentid, GoesTo, CreatedOn) VALUES(?,?,?,?,?,?,?)"
        r1 = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params}).Fields

        Exit Sub
ErrorHandler:
        COMUtils.RaiseErrorToEventLog(Err.Source, Err.Description, Diagnostics.EventLogEntryType.Error)
    End Sub
    ''' <summary>
    ''' Runs the CheckEffectiveDates procedure for a history record and effective date and returns
    ''' what it reports, or -1 on error. sType is sent as up to 3 characters and sTable as 1
    ''' character.
    ''' </summary>
    Public Function CheckEffectiveDates(ByVal sHistoryId As String, ByVal sResourceId As String, ByRef dEffectiveDate As Date, ByRef sType As String, ByRef sTable As String) As Integer
        Dim Params(5) As Object
        Dim r, r1 As Object

        On Error GoTo ErrorHandler

        Params(0) = New Object() {"p0", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sHistoryId}
        Params(1) = New Object() {"p1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sResourceId}
        Params(2) = New Object() {"p2", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 0, dEffectiveDate}
        Params(3) = New Object() {"p3", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, sType}
        Params(4) = New Object() {"p4", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 1, sTable}
        ' The last entry is an output Boolean with no value element; the procedure fills it in.
        Params(5) = New Object() {"p5", ADODB.DataTypeEnum.adBoolean, ADODB.ParameterDirectionEnum.adParamOutput, 1}

        r = Nothing
        r1 = COMUtils.MainExecuteSPParams(gConnection, "", False, "CheckEffectiveDates", r, New Object() {Params}).Fields

        ' The result is read from r after the call, so MainExecuteSPParams has to fill r with the
        ' parameter values for this to work.
        Return r(0)(1)
ErrorHandler:
        COMUtils.RaiseErrorToEventLog(Err.Source, Err.Description, Diagnostics.EventLogEntryType.Error)
        CheckEffectiveDates = -1
    End Function
    ''' <summary>
    ''' No return type is declared, so with Option Strict Off it returns Object: 0 after the
    ''' procedure runs, or -1 on error.
    ''' </summary>
    Public Function UpdateWorkgrouponTimeExpense(ByRef sHistoryId As String)

        Dim oField As Object
        Dim Params(0) As Object

        On Error GoTo ErrorHandler

        Params(0) = New Object() {"p1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sHistoryId}
        'Call StoredProcedure to update WorkgroupHistory record
        oField = COMUtils.MainExecuteSP(gConnection, "", False, "UpdateWorkgrouponTimeExpense", New Object() {Params})
        Return 0

ErrorHandler:

        COMUtils.RaiseErrorToEventLog(Err.Source, Err.Description, Diagnostics.EventLogEntryType.Error)
        Return -1
    End Function
    ''' <summary>
    ''' Passes the membership change for one resource to the UpdateWorkgroupMember procedure, then
    ''' clears the cached resource data that depends on it. Returns 0, or -1 on error.
    ''' </summary>
    Public Function UpdateWorkgroupMember(ByVal sGlobalId As String, ByVal sWorkgroupId As String, ByVal sResourceId As String, ByVal iHistorical As Short, ByVal dEffectiveDate As Date, _
            ByVal sCreatedby As String, ByVal sHistoryId As String, Optional ByRef bDelete As Boolean = False) As Integer

        Dim rRecordset As ADODB.Recordset
        Dim oField As Object
        Dim Params(7) As Object

        On Error GoTo ErrorHandler

        Params(0) = New Object() {"g1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sGlobalId}
        Params(1) = New Object() {"w1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sWorkgroupId}
        Params(2) = New Object() {"r1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sResourceId}
        Params(3) = New Object() {"h1", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 0, iHistorical}
        Params(4) = New Object() {"d1", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 0, dEffectiveDate}
        Params(5) = New Object() {"c1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sCreatedby}
        Params(6) = New Object() {"h2", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sHistoryId}
        Params(7) = New Object() {"b", ADODB.DataTypeEnum.adBoolean, ADODB.ParameterDirectionEnum.adParamInput, 0, bDelete}

        oField = COMUtils.MainExecuteSP(gConnection, "", False, "UpdateWorkgroupMember", New Object() {Params}).Fields
        ' The Guid is formatted in its default lower-case, unbraced form. These Resources-region
        ' keys use that form, while the Licensing keys elsewhere in this module use upper case.
        Dim resourceGuid As New System.Guid(sResourceId)
        MemCache.CacheRemove(String.Format("{0}{1}", CacheKeys.ResInfo, resourceGuid), CacheRegion.Resources, True)
        MemCache.CacheRemove(String.Format("{0}{1}", CacheKeys.ResourceInformationNameValueList, resourceGuid), CacheRegion.Resources, True)
        ' This key has no resource id in it, so one member change clears the whole cached
        ' workgroup-member entry.
        MemCache.CacheRemove(CacheKeys.WorkgroupMemberInfo, CacheRegion.Resources, True)

        Return 0

ErrorHandler:
        COMUtils.RaiseErrorToEventLog(Err.Source, Err.Description, Diagnostics.EventLogEntryType.Error)
        Return -1
    End Function
    ''' <summary>
    ''' Copies GlobalWorkgroupId and WorkgroupId from the resource's first current (Historical=0)
    ''' membership row into the ByRef arguments. When no row exists they are left unchanged and the
    ''' result is still 0, so callers should set them first to tell the two cases apart.
    ''' </summary>
    Public Function CheckWorkgroupMember(ByRef sGlobalWorkgroupId As String, ByRef sWorkgroupId As String, ByVal sResourceId As String) As Integer

        Dim rRecordset As ADODB.Recordset
        Dim Params(0) As Object
        Dim sSql As String
        On Error GoTo ErrorHandler

        Params(0) = New Object() {"p1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sResourceId}
        sSql = "Select GlobalWorkgroupId, WorkgroupId from WorkgroupMember  WITH (NOLOCK) where ResourceId =? and Historical=0"
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        If Not rRecordset.EOF Then
            sGlobalWorkgroupId = rRecordset.Fields("GlobalWorkgroupId").Value
            sWorkgroupId = rRecordset.Fields("WorkgroupId").Value
        End If
        Exit Function

ErrorHandler:

        COMUtils.RaiseErrorToEventLog(Err.Source, Err.Description, Diagnostics.EventLogEntryType.Error)
        Return -1
    End Function

    ''' <summary>
    ''' Applies a queued manager change to Resources, ResourceFunction and ResourceApproval and
    ''' marks the ManagerChanges row done, all in one transaction. An argument equal to the literal
    ''' {11111111-1111-1111-1111-111111111111} is left out of its update. Returns 0, or -1 after a
    ''' rollback.
    ''' </summary>
    Public Function UpdateManagerChanges(ByVal sHistoryId As String, ByVal sResourceId As String, ByVal sReportToId As String, ByVal sTimeApproverId As String, ByVal sExpenseApproverId As String, ByVal sJobTitle As String, ByVal dEffectiveDate As Date, ByVal sCreatedby As String, ByVal sPrimaryFunctionid As String) As Integer

        Dim sSql As String
        Dim r1 As Object
        Dim Params() As Object
        Dim i As Short

        On Error GoTo ErrorHandler

        'Begin a transaction
        gConnection.BeginTrans()

        'Update the ReportsTo and JobTitle

        i = 0
        ' The SET list is built only from the arguments being changed, with one parameter per
        ' added ?, so parameters and placeholders stay in the same order.
        sSql = " Update Resources Set "
        ' Only this branch starts Params with ReDim. The later branches use ReDim Preserve, which
        ' also works when Params is still Nothing.
        If sReportToId <> "{11111111-1111-1111-1111-111111111111}" Then
            ReDim Params(0)
            sSql = sSql & "ReportsTo = ?, "

            Params(i) = New Object() {"p1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sReportToId)}
            i = i + 1
        End If
        If sPrimaryFunctionid <> "{11111111-1111-1111-1111-111111111111}" Then
            ReDim Preserve Params(i)
            sSql = sSql & "PrimaryFunctionid = ?, "
            Params(i) = New Object() {"p2", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sPrimaryFunctionid}
            i = i + 1
        End If
        ' The job title is compared against both the braced and the unbraced form of the literal.
        If sJobTitle <> "{11111111-1111-1111-1111-111111111111}" And sJobTitle <> "11111111-1111-1111-1111-111111111111" Then
            ReDim Preserve Params(i)
            sSql = sSql & "Title =?, "
            Params(i) = New Object() {"p3", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, sJobTitle}
            i = i + 1
        End If
        ' With no columns chosen the statement would be just "SET" with nothing after it, so it
        ' runs only when i > 0. Example: only the title changing gives i = 1 and four parameters:
        ' Title, UpdatedOn, UpdatedBy, ResourceId.
        If i > 0 Then
            ReDim Preserve Params(i + 2)
            sSql = sSql & "UpdatedOn =?, Updatedby =?  Where Resourceid=? "

            Params(i) = New Object() {"p4", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 0, dEffectiveDate}
            Params(i + 1) = New Object() {"p5", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sCreatedby)}
            Params(i + 2) = New Object() {"p6", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sResourceId)}
            r1 = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params}).Fields
        End If

        ' Makes sure the new primary function also has a ResourceFunction row, inserting one if it
        ' is missing.
        If sPrimaryFunctionid <> "{11111111-1111-1111-1111-111111111111}" Then
            Dim r As ADODB.Recordset
            ReDim Params(1)
            sSql = "SELECT * FROM ResourceFunction  WITH (NOLOCK) WHERE ResourceId=? AND FunctionId=?"
            Params(0) = New Object() {"p1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sResourceId}
            Params(1) = New Object() {"p2", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sPrimaryFunctionid}
            r = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
            If r.EOF Then
                ReDim Params(1)
                sSql = "INSERT ResourceFunction (ResourceId, FunctionId) Values (?, ?) "
                Params(0) = New Object() {"p1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sResourceId}
                Params(1) = New Object() {"p2", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sPrimaryFunctionid}
                r1 = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params}).Fields
            End If
            r = Nothing
        End If

        ' update the approval
        i = 0
        ' Built the same way as the Resources update: approver columns are added only when
        ' changing, then the audit columns and the key.
        sSql = "Update ResourceApproval set "

        If sTimeApproverId <> "{11111111-1111-1111-1111-111111111111}" Then
            ReDim Params(i)
            sSql = sSql & "TimeApproverid = ?, "

            Params(i) = New Object() {"p1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sTimeApproverId)}
            i = i + 1
        End If
        If sExpenseApproverId <> "{11111111-1111-1111-1111-111111111111}" Then
            ReDim Preserve Params(i)
            sSql = sSql & "ExpenseApproverId=?, "

            Params(i) = New Object() {"p2", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sExpenseApproverId)}
            i = i + 1
        End If

        If i > 0 Then
            ReDim Preserve Params(i + 2)
            sSql = sSql & "UpdatedOn=?, UpdatedBy=? Where ResourceId=? "
            Params(i) = New Object() {"p4", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 0, dEffectiveDate}
            Params(i + 1) = New Object() {"p5", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sCreatedby)}
            Params(i + 2) = New Object() {"p6", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sResourceId)}

            r1 = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params}).Fields
        End If

        ReDim Params(0)

        ' Because the change flag is set inside the same transaction, the row is marked Updated
        ' only if every change above commits with it.
        sSql = "Update ManagerChanges Set Updated =1 where HistoryId=?"

        Params(0) = New Object() {"p1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sHistoryId)}
        r1 = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params}).Fields

        gConnection.CommitTrans()

        Exit Function

ErrorHandler:
        ' A rollback here undoes every statement since BeginTrans, so a failure in any step leaves
        ' none of the changes applied.
        gConnection.RollbackTrans()
        COMUtils.RaiseErrorToEventLog(Err.Source, Err.Description, Diagnostics.EventLogEntryType.Error)
        Return -1
    End Function
    ''' <summary>
    ''' Asks the database function F_FindResourceFeature whether the approver has the feature. With
    ''' VB's Boolean-to-Integer conversion, a True result returns 0 and a False or missing result
    ''' returns -1; an error also returns -1.
    ''' </summary>
    Public Function CheckApprover(ByVal sApproverid As String, ByVal sFeatureCode As String) As Integer

        Dim rRecordset As ADODB.Recordset
        Dim bOk As Boolean
        Dim sSql As String
        Dim Params(1) As Object
        On Error GoTo ErrorHandler

        Params(0) = New Object() {"id", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sApproverid}
        ' The size of the feature-code parameter is the length of the code passed in.
        Params(1) = New Object() {"featur", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len(sFeatureCode), sFeatureCode}
        sSql = "Select dbo.F_FindResourceFeature(?, ?) "
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        If Not rRecordset.EOF Then
            bOk = rRecordset.Fields(0).Value
        End If
        ' Not bOk is converted to Integer: Not False is -1 and Not True is 0.
        Return Not bOk

ErrorHandler:

        COMUtils.RaiseErrorToEventLog(Err.Source, Err.Description, Diagnostics.EventLogEntryType.Error)
        Return -1
    End Function


    ''' <summary>
    ''' Checks in a fixed order for any role that still ties the resource to other records and
    ''' returns the first match as a MANAGER value. Because the first match wins, the order decides
    ''' which role is reported when several apply. Returns NOT_A_MANAGER when nothing matches, or -1
    ''' on error.
    ''' </summary>
    Public Function CheckIfManager(ByVal pstrResourceId As String) As Integer

        Dim rRecordset As ADODB.Recordset
        Dim sSql As String
        Dim Params(0) As Object

        On Error GoTo ErrorHandler
        Params(0) = New Object() {"id", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, pstrResourceId}

        'Check for opportunities where sales rep=resource and outcome=no decision, other, lost, or won
        sSql = "SELECT * FROM Opportunity WITH (NOLOCK) WHERE SalesRepId = ? AND deleted=Cast(0 as bit)"
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})

        If Not rRecordset.EOF Then
            ' An opportunity counts only while all four outcome flags are 0. Decided opportunities
            ' are skipped, and if every one is decided the checks go on to projects.
            Do While Not rRecordset.EOF
                If rRecordset.Fields("OutcomeWon").Value = 0 And rRecordset.Fields("OutcomeLost").Value = 0 And rRecordset.Fields("OutcomeNoDecision").Value = 0 And rRecordset.Fields("OutcomeOther").Value = 0 Then
                    Return MANAGER.OPPORTUNITY_SALES_REP
                End If
                rRecordset.MoveNext()
            Loop
        End If

        'Check for project managers
        sSql = "SELECT mm.ResourceId FROM ManageMember mm WITH (NOLOCK), Project p  WITH (NOLOCK) WHERE mm.ProjectId = p.ProjectId AND p.deleted=Cast(0 as bit) AND p.ProjectStatus = 'A' AND mm.ResourceId = ?"
        ' Only active projects (status 'A') that are not deleted count for project managers.
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        If Not rRecordset.EOF Then
            Return MANAGER.PROJECT_MANAGER
        End If

        'Check the secondlevelApprover for the project
        sSql = "SELECT * FROM Project WITH (NOLOCK) WHERE secondlevelapprovalid = ? and deleted=Cast(0 as bit)"
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        If Not rRecordset.EOF Then
            Return MANAGER.Project_TimeApprover
        End If

        sSql = "SELECT * FROM Project WITH (NOLOCK) WHERE Altsecondlevelapprovalid = ? and deleted=Cast(0 as bit)"
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        If Not rRecordset.EOF Then
            Return MANAGER.Project_AltTimeApprover
        End If
        'Check the secondlevelApprover for the engagement
        sSql = "select * from engagement WITH (NOLOCK) where SecondlevelApprover = ? and deleted=Cast(0 as bit)"
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        If Not rRecordset.EOF Then
            Return MANAGER.BILLABLE_ENGAGEMENT_SA
        End If

        sSql = "SELECT * from billingofficeinvoicedefaults WITH (NOLOCK) where secondLevelapprover =?"
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        If Not rRecordset.EOF Then
            Return MANAGER.BILLING_OFFICE_SA
        End If

        'Check the approver for the engagement
        sSql = "SELECT * from engagement WITH (NOLOCK) where timeapproverid =? and deleted =0"
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        If Not rRecordset.EOF Then
            Return MANAGER.Engagement_TimeApprover
        End If

        sSql = "SELECT * from engagement WITH (NOLOCK) where alttimeapproverid =? and deleted=Cast(0 as bit)"
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        If Not rRecordset.EOF Then
            Return MANAGER.Engagement_AltTimeApprover
        End If
        sSql = "SELECT * from engagement WITH (NOLOCK) where expenseapproverid =? and deleted=Cast(0 as bit)"
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        If Not rRecordset.EOF Then
            Return MANAGER.Engagement_ExpenseApprover
        End If
        sSql = "SELECT * from engagement WITH (NOLOCK) where altExpenseapprover =? and deleted=Cast(0 as bit)"
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        If Not rRecordset.EOF Then
            Return MANAGER.Engagement_AltExpenseApprover
        End If
        'Check the secondlevelApprover for the standardtask
        sSql = "SELECT * FROM STANDARDTASK  WITH (NOLOCK) WHERE secondlevelapprovalid = ? and deleted=Cast(0 as bit)"
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        If Not rRecordset.EOF Then
            Return MANAGER.standardtask_TimeApprover
        End If

        sSql = "SELECT * FROM standardtask WITH (NOLOCK) WHERE Altsecondlevelapprovalid = ? and deleted=Cast(0 as bit)"
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        If Not rRecordset.EOF Then
            Return MANAGER.standardtask_AltTimeApprover
        End If
        sSql = "SELECT * FROM WORKGROUP WHERE thresholdexpenseapproverid = ? and deleted=Cast(0 as bit)"
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        If Not rRecordset.EOF Then
            Return MANAGER.Threshold_ExpenseApprover
        End If

        ' Check the approver for resource
        sSql = "select timeapproverid from resourceapproval ra  WITH (NOLOCK), resources r  WITH (NOLOCK) where timeapproverid = ? and r.ResourceId=ra.ResourceId and r.deleted=Cast(0 as bit)"
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        If Not rRecordset.EOF Then
            Return MANAGER.Time_Approver
        End If

        sSql = "SELECT delegatetimeapproverid from resourceapproval ra  WITH (NOLOCK), resources r  WITH (NOLOCK) where delegatetimeapproverid = ?  and r.ResourceId=ra.ResourceId and r.deleted=Cast(0 as bit) "
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        If Not rRecordset.EOF Then
            Return MANAGER.Del_Time_Approver
        End If


        sSql = "select expenseapproverid from resourceapproval ra WITH (NOLOCK) , resources r  WITH (NOLOCK) where expenseapproverid = ? and r.ResourceId=ra.ResourceId and r.deleted=Cast(0 as bit) "
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        If Not rRecordset.EOF Then
            Return MANAGER.Expense_Approver
        End If

        sSql = "SELECT delegateExpenseapproverid from resourceapproval ra WITH (NOLOCK), resources r  WITH (NOLOCK)  where delegateExpenseapproverid = ? and r.ResourceId=ra.ResourceId and r.deleted=Cast(0 as bit) "
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        If Not rRecordset.EOF Then
            Return MANAGER.Del_Expense_Approver
        End If

        'Check for billing managers
        sSql = "SELECT * FROM Engagement  WITH (NOLOCK) WHERE BillingManagerId = ? AND deleted=Cast(0 as bit)  and EngagementStatus not in ('F','C')"
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql, New Object() {Params})
        If Not rRecordset.EOF Then
            Return MANAGER.ENGAGEMENT_MANAGER
        End If

        ' Reached only after every query above returned no rows.
        Return MANAGER.NOT_A_MANAGER

ErrorHandler:
        COMUtils.RaiseErrorToEventLog(Err.Source, Err.Description, Diagnostics.EventLogEntryType.Error)
        ' -1 matches no MANAGER value, so ValidateManager sends it to Case Else.
        Return -1

    End Function

    ''' <summary>
    ''' Turns CheckIfManager's result into a message id. It returns 1 when the resource holds none
    ''' of the checked roles and -1 on error. A MANAGER value with no case here, such as
    ''' PDINVOICED_ENGAGEMENT_SA, also returns -1.
    ''' </summary>
    Public Function ValidateManager(ByVal sResourceId As Object) As Integer

        Select Case CheckIfManager(sResourceId)
            Case MANAGER.PROJECT_MANAGER : Return 94019
            Case MANAGER.ENGAGEMENT_MANAGER : Return 94020
            Case MANAGER.BILLABLE_ENGAGEMENT_SA : Return 94021
            Case MANAGER.BILLING_OFFICE_SA : Return 94022
            Case MANAGER.Engagement_ExpenseApprover : Return 94023
            Case MANAGER.Engagement_TimeApprover : Return 94024
            Case MANAGER.Engagement_AltExpenseApprover : Return 94025
            Case MANAGER.Engagement_AltTimeApprover : Return 94026
            Case MANAGER.Project_TimeApprover : Return 94027
            Case MANAGER.Project_AltTimeApprover : Return 94028
            Case MANAGER.standardtask_TimeApprover : Return 94029
            Case MANAGER.standardtask_AltTimeApprover : Return 94030
            Case MANAGER.Threshold_ExpenseApprover : Return 94031
            Case MANAGER.OPPORTUNITY_SALES_REP : Return 94032
            Case MANAGER.Time_Approver : Return 97684
            Case MANAGER.Del_Time_Approver : Return 97685
            Case MANAGER.Expense_Approver : Return 97686
            Case MANAGER.Del_Expense_Approver : Return 97687
            Case MANAGER.NOT_A_MANAGER : Return 1
            Case Else : Return -1
        End Select


    End Function
    ''' <summary>
    ''' Reads SecurityTracking from ServerSettings. With no row it returns the default False, and on
    ''' error it returns True.
    ''' </summary>
    Public Function GetSecurityTracking() As Boolean
        Dim rRecordset As ADODB.Recordset
        Dim sSql As String
        On Error GoTo ErrorHandler

        sSql = "SELECT SecurityTracking FROM ServerSettings WITH(NOLOCK)"
        rRecordset = COMUtils.MainExecute(gConnection, "", False, sSql)
        If Not rRecordset.EOF Then
            GetSecurityTracking = rRecordset.Fields("SecurityTracking").Value
        End If
        Exit Function
ErrorHandler:
        COMUtils.RaiseErrorToEventLog(Err.Source, Err.Description, Diagnostics.EventLogEntryType.Error)
        Return True
    End Function
    Public Function ResourceSecurityHistoryInsert(ByVal sResourceId As String, ByVal sHistoryId As String) As Integer
        Dim oField As Object
        Dim Params(2) As Object
        On Error GoTo ErrorHandler

        Params(0) = New Object() {"@ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sResourceId}
        Params(1) = New Object() {"@HistoryId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sHistoryId}
        Params(2) = New Object() {"@UpdatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, modUtility.NULLID}
        oField = COMUtils.MainExecuteSP(gConnection, "", False, "ResourceSecurityHistoryInsert", New Object() {Params})
        Return 0
ErrorHandler:
        COMUtils.RaiseErrorToEventLog(Err.Source, Err.Description, Diagnostics.EventLogEntryType.Error)
        Return -1
    End Function
    ''' <summary>
    ''' Records the removal of one feature under the history id through the
    ''' GenerateResFeatureHistory procedure. Returns 0, or -1 on error.
    ''' </summary>
    Public Function GenerateResFeatureHistory(ByVal sResourceId As String, ByVal sHistoryId As String, ByVal sFeatureCode As String) As Integer
        Dim oField As Object
        Dim Params(4) As Object
        On Error GoTo ErrorHandler

        Params(0) = New Object() {"p0", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sResourceId}
        Params(1) = New Object() {"p1", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, sFeatureCode}
        Params(2) = New Object() {"p2", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sHistoryId}
        ' The resource id is sent a second time in this position, and False is sent as the last
        ' input.
        Params(3) = New Object() {"p3", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sResourceId}
        Params(4) = New Object() {"p4", ADODB.DataTypeEnum.adBoolean, ADODB.ParameterDirectionEnum.adParamInput, 0, False}
        oField = COMUtils.MainExecuteSP(gConnection, "", False, "GenerateResFeatureHistory", New Object() {Params})
        Return 0
ErrorHandler:
        COMUtils.RaiseErrorToEventLog(Err.Source, Err.Description, Diagnostics.EventLogEntryType.Error)
        Return -1
    End Function
    ''' <summary>
    ''' Writes one role-history entry through the GenerateResRoleHistory procedure. An empty role id
    ''' or status is sent as NULL, which is how RemoveUserLicenses writes its closing entry after
    ''' deleting roles. Returns 0, or -1 on error.
    ''' </summary>
    Public Function GenerateResRoleHistory(ByVal sResourceId As String, ByVal sHistoryId As String, ByVal sRoleId As String, ByVal sStatus As String) As Integer

        Dim oField As Object
        Dim Params(3) As Object
        On Error GoTo ErrorHandler
        Params(0) = New Object() {"p0", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sHistoryId}
        Params(1) = New Object() {"p1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sResourceId}
        If sRoleId = String.Empty Then
            Params(2) = New Object() {"p2", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, System.DBNull.Value}
        Else
            Params(2) = New Object() {"p2", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sRoleId}
        End If
        If sStatus = String.Empty Then
            Params(3) = New Object() {"p3", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, System.DBNull.Value}
        Else
            Params(3) = New Object() {"p3", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, sStatus}
        End If
        oField = COMUtils.MainExecuteSP(gConnection, "", False, "GenerateResRoleHistory", New Object() {Params})
        Return 0
ErrorHandler:
        COMUtils.RaiseErrorToEventLog(Err.Source, Err.Description, Diagnostics.EventLogEntryType.Error)
        Return -1
    End Function
End Module
