' Manages resource records and their related rows in a SQL Server database through ADO. It reads
' resources and rates, and creates a resource together with its address, payroll, login,
' extension, base rate and approval rows. It also brings a resource's features and roles in line
' with a posted list, checks password rules and answers access questions. Each method passes the
' caller's connection object and msConnectionString to COMUtils for every query. Most write
' methods wrap that connection in a TransactionHelper, call StartTransactionIfNotStarted before
' each step, and complete or abort at the end. Results share one integer convention: True (-1)
' means success and small positive codes name a refusal, so callers such as SaveResourceFeatures
' and UpdateRolesAndFeatures stop at the first result other than -1.
Imports System.Runtime.InteropServices
Imports ADODB
Imports ADODB.DataTypeEnum
Imports ADODB.ParameterDirectionEnum
Imports ADODB.ObjectStateEnum
Imports Newtonsoft.Json.Linq
Imports Albezo.LegacyInterface.FenbeLia
Imports Albezo.LegacyInterface.Resource


Namespace Resource

''' <summary>
''' The class is exposed to COM with a dual class interface and the ProgId below, so COM clients can
''' create it by name. The fixed Guid keeps its COM class identity the same from build to build.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
<Guid("43a3013b-23bb-4742-87bc-96b07fe36720"), ComVisible(True)> _
<ProgId("CPResource.Resource")> _
Public Class Resource : Inherits Executor

#Region "Constants"
    ''' <summary>
    ''' Feature code with special handling. SaveResourceFeatures never removes it, and AddFeature
    ''' returns 1 instead of inserting it again when the resource already holds it.
    ''' </summary>
    Private Const BASE_USER As String = "BUL"
    Private Const msOBJECT_NAME As String = "Albezo.Resource.Main"
    ''' <summary>
    ''' ResourceType value tested in two places. In Add it decides whether the new resource gets a
    ''' type 1 signature; in UpdateRolesAndFeatures it is the first condition for counting license
    ''' usage.
    ''' </summary>
    Private Const E_LICENSE As String = "E"
    Private Const Undefined_LICENSE As String = "N"
#End Region

#Region "Globals"
    ''' <summary>
    ''' Instance state passed between methods. UpdateRoleLicense stores here the feature code whose
    ''' license update failed. SaveResourceRoles clears it before its add pass and appends it to
    ''' vRet, so its value persists on the object between calls.
    ''' </summary>
    Dim msFeatureCode As String
#End Region

#Region "Resources Functions"

    ''' <summary>
    ''' Turns a caller-supplied column name into a bracketed SQL Server identifier. The value is
    ''' trimmed and every closing bracket is doubled, so Rate]X becomes [Rate]]X] and cannot end the
    ''' identifier early. The Add* methods use it for each column name taken from avParameters,
    ''' because only values travel as ? parameters.
    ''' </summary>
    Private Function QuoteColumnName(ByVal vName As Object) As String
        Return "[" & Replace(Trim(CStr(vName)), "]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Returns the Resources row for one id, left-joined to its SQLLogin row, so LoginId, NTLoginId
    ''' and ComputerName are null when no login row exists. An empty id returns Nothing without a
    ''' query. An error is logged and also ends with the default Nothing, so callers that read EOF
    ''' straight away need a valid id.
    ''' </summary>
    Public Function GetResource(ByVal oDBConnection As Object, ByVal sResourceId As Object) As Recordset

        Dim sSQL As String = ""
        Dim vParameters(0) As Object
        Const sPROCEDURE_NAME As String = "GetResource"

        On Error GoTo PROC_ERR

        If Len(sResourceId) = 0 Then Exit Function

        ' The NOLOCK hints read without taking shared locks, so the row may reflect changes other
        ' sessions have not yet committed.
        sSQL = "SELECT R.*, SL.LoginId, SL.NTLoginId, SL.ComputerName FROM Resources R  WITH (NOLOCK) LEFT OUTER JOIN SQLLogin SL  WITH (NOLOCK) ON R.ResourceId=SL.ResourceId WHERE R.ResourceId = ?"
        ' Each parameter is an array of name, ADO type, direction, size and value. The values fill
        ' the ? markers by position, so the order of the outer array has to follow the markers in
        ' the SQL text.
        vParameters(0) = New Object() {"P1", adGUID, adParamInput, Nothing, sResourceId}

        ' The recordset from MainExecute is returned directly. When an error occurs, control goes
        ' to PROC_ERR and the function leaves through PROC_EXIT with its default value of Nothing.
        Return COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)

PROC_EXIT:

        Exit Function

PROC_ERR:
        COMUtils.RaiseErrorToEventLog(True)
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Returns every rate row of a resource, newest EffectiveDate first. CheckHaveRate,
    ''' CheckIfHaveActiveDate and CheckExistActiveDate scan this recordset. An empty id returns
    ''' Nothing.
    ''' </summary>
    Public Function GetResourceRate(ByVal oDBConnection As Object, ByVal sResourceId As Object) As Recordset

        Dim vParameters(0) As Object
        Dim sSQL As String = ""
        Const sPROCEDURE_NAME As String = "GetResourceRate"

        On Error GoTo PROC_ERR

        If Len(sResourceId) = 0 Then Exit Function

        sSQL = "SELECT * FROM ResourceRate  WITH (NOLOCK) WHERE ResourceId = ? Order By EffectiveDate DESC"
        vParameters(0) = New Object() {"P1", adGUID, adParamInput, Nothing, sResourceId}

        Return COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)

PROC_EXIT:

        Exit Function

PROC_ERR:
        COMUtils.RaiseErrorToEventLog(True)
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Returns one rate row looked up by its own ResourceRateId. CheckExistActiveDate uses it to
    ''' recover the effective date of an existing rate.
    ''' </summary>
    Public Function GetRate(ByVal oDBConnection As Object, ByVal sResourceRateId As Object) As Recordset

        Dim sSQL As String = ""
        Dim vParameters(0) As Object
        Const sPROCEDURE_NAME As String = "GetRate"

        On Error GoTo PROC_ERR

        If Len(sResourceRateId) = 0 Then Exit Function
        sSQL = "SELECT * FROM ResourceRate  WITH (NOLOCK) WHERE ResourceRateId = ? "
        vParameters(0) = New Object() {"P1", adGUID, adParamInput, Nothing, sResourceRateId}

        Return COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)

PROC_EXIT:

        Exit Function

PROC_ERR:
        COMUtils.RaiseErrorToEventLog(True)
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Returns the resource's current workgroup memberships (Historical=0). UpdateRolesAndFeatures
    ''' only tests whether any row comes back.
    ''' </summary>
    Public Function GetResourceWorkgroup(ByVal oDBConnection As Object, ByVal sResourceId As Object) As Recordset

        Dim vParameters(0) As Object
        Dim sSQL As String = ""
        Const sPROCEDURE_NAME As String = "GetResourceWorkgroup"

        On Error GoTo PROC_ERR

        If Len(sResourceId) = 0 Then Exit Function

        ' Historical rows are excluded, so a resource that has only left workgroups returns an
        ' empty recordset.
        sSQL = "SELECT * FROM WorkGroupMember  WITH (NOLOCK) WHERE ResourceId = ? And Historical=0"
        vParameters(0) = New Object() {"P1", adGUID, adParamInput, Nothing, sResourceId}

        GetResourceWorkgroup = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)

PROC_EXIT:

        Exit Function

PROC_ERR:
        COMUtils.RaiseErrorToEventLog(True)
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Creates a resource and its companion rows inside one transaction and returns the new
    ''' ResourceId, or String.Empty on any refusal or failure. Column values arrive in avParameters,
    ''' and at least one is required: with none, no INSERT is built and the method returns empty.
    ''' The id is generated here, never supplied by the caller. After the Resources insert, the
    ''' address, payroll, SQLLogin, extension, base rate and approval rows are added with their
    ''' defaults through the same helper.
    ''' </summary>
    Public Function Add(ByVal oDBConnection As Object, ByVal sResourceName As String, ByVal sCreatedby As Object, ByVal ParamArray avParameters() As Object) As String

        ' The helper replaces the connection argument, so every later query and every nested Add*
        ' call in this method runs through it. The Complete or Abort call at the end decides
        ' whether the whole resource is kept.
        Dim oTransaction As New TransactionHelper(oDBConnection, msConnectionString)
        oDBConnection = oTransaction
        Add = String.Empty
        Const sPROCEDURE_NAME As String = "Add"
        Dim siCount As Short
        Dim vParameters As Object
        Dim sSQL1, sSQL2, sResourceId As String
        sSQL1 = vbNullString
        sSQL2 = vbNullString
        sResourceId = vbNullString
        Dim vReturn As Object
        Const sNEW_BASE_RATE As String = "1984-01-01"
        Dim sBaseCurrency As String = ""
        Dim sResourceType As String = ""


        On Error GoTo PROC_ERR

        ' Name and creator are both required. Leaving here keeps the result String.Empty, and no
        ' transaction has been started yet.
        If Len(sResourceName) = 0 Or Len(sCreatedby) = 0 Then Exit Function

        If UBound(avParameters) > -1 Then

            sSQL1 = "("
            sSQL2 = "("

            For siCount = LBound(avParameters) To UBound(avParameters)


                ' Each element of avParameters is itself an array: item 0 is the column name and
                ' item 3 its value. The name is bracket-quoted, and one ? marker is added for each
                ' column.
                sSQL1 = sSQL1 & QuoteColumnName(avParameters(siCount)(0)) & ", "

                sSQL2 = sSQL2 & "?, "

                ' The ResourceType value is kept so that a resource of type E_LICENSE gets its
                ' signature after all the inserts.
                If UCase(avParameters(siCount)(0)) = "RESOURCETYPE" Then
                    sResourceType = avParameters(siCount)(3)
                End If
            Next siCount

            ' The fixed columns always follow the caller's, so callers must not pass ResourceId,
            ' Name, Licensed, CreatedBy or CreatedOn themselves. Example: with Col1 and
            ' ResourceType supplied, the statement is INSERT INTO Resources ([Col1],
            ' [ResourceType], ResourceId, Name, Licensed, CreatedBy, CreatedOn) VALUES (?, ?, ?,
            ' ?, ?, ?, GetDate()). That gives six markers for six parameters.
            sSQL1 = sSQL1 & "ResourceId, Name, Licensed, CreatedBy, CreatedOn)"
            sSQL2 = sSQL2 & "?, ?, ?, ?, GetDate())"
            sSQL1 = "INSERT INTO Resources " & sSQL1 & " VALUES " & sSQL2

        End If

        If Len(sSQL1) = 0 Then Exit Function

        ' Generated before the parameters are built, because the same id is inserted here, passed
        ' to every companion insert and returned to the caller.
        sResourceId = COMUtils.GetUniqueId

        ' Converts the caller's arrays into the parameter form MainExecute takes. The four fixed
        ' parameters are appended after them so they line up with the four trailing markers.
        vParameters = COMUtils.ASPParmTOADOParm(avParameters)

        ' Example: with two caller columns, UBound is 1. The array grows to indices 0 to 5, and
        ' slots 2 to 5 receive ResourceId, Name, Licensed and CreatedBy in the order of the column
        ' list.
        siCount = UBound(vParameters)

        ' Resize the array to fit the additional parameters needed for the stored procedure call.
        ReDim Preserve vParameters(siCount + 4)

        vParameters(siCount + 1) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}
        vParameters(siCount + 2) = New Object() {"ResourceName", adVarWChar, adParamInput, 255, sResourceName}
        ' Licensed is always inserted as 0; nothing in this method changes it.
        vParameters(siCount + 3) = New Object() {"Licensed", adInteger, adParamInput, Nothing, 0}
        vParameters(siCount + 4) = New Object() {"CreatedBy", adGUID, adParamInput, Nothing, sCreatedby}
        ' The transaction opens only now, after every argument check and all SQL building, so the
        ' early exits above leave nothing to roll back.
        oTransaction.StartTransactionIfNotStarted()
        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL1, vParameters)

        ' update address
        vReturn = AddAddress(oDBConnection, sResourceId, sCreatedby)

        ' update payroll
        vReturn = vReturn And AddPayroll(oDBConnection, sResourceId, sCreatedby, "")

        ' update SQLLogin
        vReturn = vReturn And AddSQLLogin(oDBConnection, sResourceId, sCreatedby)

        ' update Extension
        vReturn = vReturn And AddExtension(oDBConnection, sResourceId, sCreatedby)

        ' insert first rate
        vReturn = vReturn And AddRate(oDBConnection, "", "", sResourceId, sCreatedby, sBaseCurrency)


        ' update Approval
        vReturn = vReturn And AddApproval(oDBConnection, sResourceId, sCreatedby)

        'update signature
        If UCase(sResourceType) = E_LICENSE And vReturn Then
            ' Runs only when the ResourceType parameter equals E_LICENSE (compared in upper case)
            ' and every companion insert succeeded. The type 1 signature combines the upper-cased
            ' registration key, the upper-cased new id and the part key 0.
            vReturn = UpdateSignature(oDBConnection, sResourceId, CStr(sCreatedby), 1, 0)
        End If

        ' Each companion step returns True (-1) on success, and the results were combined with
        ' And. A 0 from any step therefore leaves vReturn at 0 here, and the whole resource is
        ' rolled back instead of returned.
        If vReturn Then
            Add = sResourceId
            oTransaction.CompleteTransactionIfActive()
        Else
            oTransaction.AbortTransactionIfActive()
        End If

PROC_EXIT:

        Exit Function

PROC_ERR:
        ' An unexpected error aborts the transaction before logging, so no partial resource is
        ' kept, and the result stays String.Empty.
        oTransaction.AbortTransactionIfActive()
        COMUtils.RaiseErrorToEventLog(True)
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Inserts the ResourceAddress row for a resource. Optional extra columns come from
    ''' avParameters and are built the same way as in Add; with none, only ResourceId, UpdatedBy and
    ''' UpdatedOn are set. No transaction of its own is opened: it runs on whatever connection
    ''' object it receives, which inside Add is the transaction helper. Returns True (-1) on
    ''' success, False (0) on error, and 0 when either id is empty.
    ''' </summary>
    Public Function AddAddress(ByVal oDBConnection As Object, ByVal sResourceId As Object, ByVal sUpdatedBy As Object, ByVal ParamArray avParameters() As Object) As Integer

        Dim vParameters As Object
        Dim siCount As Short
        Dim sSQL1, sSQL2 As String
        sSQL1 = vbNullString
        sSQL2 = vbNullString
        Const sPROCEDURE_NAME As String = "AddAddress"

        On Error GoTo PROC_ERR

        If Len(sResourceId) = 0 Or Len(sUpdatedBy) = 0 Then Exit Function

        If UBound(avParameters) > -1 Then

            sSQL1 = "("
            sSQL2 = "("

            For siCount = LBound(avParameters) To UBound(avParameters)

                ' Put the parameters in the SQL string.
                sSQL1 = sSQL1 & QuoteColumnName(avParameters(siCount)(0)) & ", "

                sSQL2 = sSQL2 & "?, "

            Next siCount

            sSQL1 = sSQL1 & "ResourceId, UpdatedBy, UpdatedOn)"
            sSQL2 = sSQL2 & "?, ?, GetDate())"
            sSQL1 = "INSERT INTO ResourceAddress " & sSQL1 & " VALUES " & sSQL2

        Else
            ' The default insert binds only the two ids, and UpdatedOn comes from the server
            ' clock.
            sSQL1 = "INSERT INTO ResourceAddress (ResourceId, UpdatedBy, UpdatedOn) VALUES (?, ?, GetDate())"
        End If

        If UBound(avParameters) > -1 Then

            vParameters = COMUtils.ASPParmTOADOParm(avParameters)

        Else

            ' An empty array has UBound -1, so the ReDim below yields indices 0 and 1, exactly the
            ' two fixed parameters.
            vParameters = New Object() {}

        End If

        siCount = UBound(vParameters)

        ' Resize the array to fit the additional parameters needed for the procedure call.
        ReDim Preserve vParameters(siCount + 2)

        ' These two fill the last two markers, ResourceId and then UpdatedBy, whatever columns the
        ' caller supplied before them.
        vParameters(siCount + 1) = New Object() {"sResourceId", adGUID, adParamInput, Nothing, sResourceId}
        vParameters(siCount + 2) = New Object() {"sUpdatedBy", adGUID, adParamInput, Nothing, sUpdatedBy}

        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL1, vParameters)

        AddAddress = True

PROC_EXIT:

        Exit Function

PROC_ERR:
        AddAddress = False
        COMUtils.RaiseErrorToEventLog(True)
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Follows the AddAddress pattern for the ResourceApproval table. Optional columns come first,
    ''' then ResourceId and UpdatedBy as the last two markers, with UpdatedOn from the server clock.
    ''' Returns True (-1), False (0) on error, or 0 for empty ids.
    ''' </summary>
    Public Function AddApproval(ByVal oDBConnection As Object, ByVal sResourceId As Object, ByVal sUpdatedBy As Object, ByVal ParamArray avParameters() As Object) As Integer

        Dim vParameters As Object
        Dim siCount As Short
        Dim sSQL1, sSQL2 As String
        sSQL1 = vbNullString
        sSQL2 = vbNullString
        Const sPROCEDURE_NAME As String = "AddApproval"

        On Error GoTo PROC_ERR

        If Len(sResourceId) = 0 Or Len(sUpdatedBy) = 0 Then Exit Function

        If UBound(avParameters) > -1 Then

            sSQL1 = "("
            sSQL2 = "("

            For siCount = LBound(avParameters) To UBound(avParameters)

                sSQL1 = sSQL1 & QuoteColumnName(avParameters(siCount)(0)) & ", "

                sSQL2 = sSQL2 & "?, "

            Next siCount

            sSQL1 = sSQL1 & "ResourceId, UpdatedBy, UpdatedOn)"
            sSQL2 = sSQL2 & "?, ?, GetDate())"
            sSQL1 = "INSERT INTO ResourceApproval " & sSQL1 & " VALUES " & sSQL2

        Else
            sSQL1 = "INSERT INTO ResourceApproval (ResourceId, UpdatedBy, UpdatedOn) VALUES (?, ?, GetDate())"
        End If

        If UBound(avParameters) > -1 Then

            vParameters = COMUtils.ASPParmTOADOParm(avParameters)

        Else

            vParameters = New Object() {}

        End If

        siCount = UBound(vParameters)

        ' Resize the array to fit the additional parameters needed for the procedure call.
        ReDim Preserve vParameters(siCount + 2)

        vParameters(siCount + 1) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}
        vParameters(siCount + 2) = New Object() {"UpdatedBy", adGUID, adParamInput, Nothing, sUpdatedBy}

        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL1, vParameters)

        AddApproval = True

PROC_EXIT:

        Exit Function

PROC_ERR:
        AddApproval = False
        COMUtils.RaiseErrorToEventLog(True)
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Follows the AddAddress pattern for the ResourceExtension table, and then drops the cached
    ''' resource info so later reads see the new row. Returns True (-1), False (0) on error, or 0
    ''' for empty ids.
    ''' </summary>
    Public Function AddExtension(ByVal oDBConnection As Object, ByVal sResourceId As Object, ByVal sUpdatedBy As Object, ByVal ParamArray avParameters() As Object) As Integer

        Dim vParameters As Object
        Dim siCount As Short
        Dim sSQL1, sSQL2 As String
        sSQL1 = vbNullString
        sSQL2 = vbNullString
        Const sPROCEDURE_NAME As String = "AddExtension"

        On Error GoTo PROC_ERR

        If Len(sResourceId) = 0 Or Len(sUpdatedBy) = 0 Then Exit Function

        If UBound(avParameters) > -1 Then

            sSQL1 = "("
            sSQL2 = "("

            For siCount = LBound(avParameters) To UBound(avParameters)

                sSQL1 = sSQL1 & QuoteColumnName(avParameters(siCount)(0)) & ", "

                sSQL2 = sSQL2 & "?, "

            Next siCount

            sSQL1 = sSQL1 & "ResourceId, UpdatedBy, UpdatedOn)"
            sSQL2 = sSQL2 & "?, ?, GetDate())"
            sSQL1 = "INSERT INTO ResourceExtension " & sSQL1 & " VALUES " & sSQL2

        Else
            sSQL1 = "INSERT INTO ResourceExtension (ResourceId, UpdatedBy, UpdatedOn) VALUES (?, ?, GetDate())"
        End If

        If UBound(avParameters) > -1 Then

            vParameters = COMUtils.ASPParmTOADOParm(avParameters)

        Else

            vParameters = New Object() {}

        End If

        siCount = UBound(vParameters)

        ' Resize the array to fit the additional parameters needed for the procedure call.
        ReDim Preserve vParameters(siCount + 2)

        vParameters(siCount + 1) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}
        vParameters(siCount + 2) = New Object() {"UpdatedBy", adGUID, adParamInput, Nothing, sUpdatedBy}

        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL1, vParameters)
        ' The cache key is ResInfo followed by the resource GUID in its standard string form. An
        ' id that is not a valid GUID makes New Guid throw after the insert has already run, which
        ' sends the method to its error path and a False result.
        CPCache.MemCache.CacheRemove(String.Format("ResInfo{0}", New Guid(sResourceId.ToString())), CacheRegion.ResourceInfo, True)
        AddExtension = True

PROC_EXIT:

        Exit Function

PROC_ERR:
        AddExtension = False
        COMUtils.RaiseErrorToEventLog(True)
        GoTo PROC_EXIT
    End Function
    ''' <summary>
    ''' Produces the text stored in a rate's Comments column. When sAppendComments is empty, the
    ''' current comments pass back unchanged. Otherwise a stamped entry is built from the current
    ''' time, the updating user's name and the new text, and added after the current comments with a
    ''' blank line between them. The text goes out through the ByRef sNewComments. The result is
    ''' True (-1), or the error number on failure, which AddRate compares with True.
    ''' </summary>
    Private Function BuildRateComments(ByVal oDBConnection As Object, _
    ByVal vLanguageId As Object, _
    ByVal vLanguageCode As Object, _
    ByVal sCurrComments As Object, _
    ByVal sAppendComments As Object, _
    ByVal UpdatedBy As Object, _
    ByRef sNewComments As Object) As Integer
        Dim vParameters(0) As Object
        Dim sSQL As String = vbNullString
        Dim rs As ADODB.Recordset
        Dim oStrings As Object
        Dim sNewComment As String = vbNullString
        Dim sUserName As String = vbNullString
        Dim objGetString As New GetString
        Const sPROCEDURE_NAME As String = "BuildRateComments"


        On Error GoTo PROC_ERR


        If Len(sAppendComments) > 0 Then
            'Create the dictionary of words ...
            ' BugID 043300 : LanguageID/Code added to call, to ensure correct language output
            If oDBConnection.Equals(String.Empty) Then
                oStrings = objGetString.GetStrings(vLanguageId, vLanguageCode, "95840", "95841")
            Else
                oStrings = CreateObject("caprock.dictionary")
                oStrings.Add("95840", "Updated By:")
                oStrings.Add("95841", "Comments:")
            End If

            ' The author of the entry is looked up by UpdatedBy among non-deleted resources. If no
            ' row matches, the name stays empty and the entry is still built.
            sSQL = "Select Name, AlternateName FROM Resources  WITH (NOLOCK) where ResourceId = ? And Deleted=0"
            vParameters(0) = New Object() {"ResourceId", adGUID, adParamInput, 38, UpdatedBy}
            rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)

            If Not rs.EOF Then
                sUserName = rs.Fields("Name").Value
            End If

            If Len(sCurrComments) > 0 Then
                ' Layout of an entry: existing text, two line breaks, the timestamp as yyyy-MM-dd
                ' HH:mm:ss, a line with the updated-by label and the user name, then the comments
                ' label and the new text. AddRate always passes an empty current value, so it
                ' always gets the second form, without any leading text.
                sNewComment = sCurrComments & vbCrLf & vbCrLf & Now.ToString("yyyy-MM-dd HH:mm:ss") & vbCrLf & _
                oStrings.Item("95840") & sUserName & vbCrLf & _
                oStrings.Item("95841") & sAppendComments
            Else
                sNewComment = Now.ToString("yyyy-MM-dd HH:mm:ss") & vbCrLf & _
                oStrings.Item("95840") & sUserName & vbCrLf & _
                oStrings.Item("95841") & sAppendComments

            End If
            ' The recordset is closed and detached from its connection before its reference is
            ' released.
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
            rs.ActiveConnection = Nothing
            rs = Nothing
            objGetString = Nothing
            oStrings = Nothing
            sNewComments = sNewComment
        Else
            sNewComments = sCurrComments
        End If

        BuildRateComments = True

PROC_EXIT:
        Exit Function

PROC_ERR:
        ' The error number is returned in place of True. AddRate compares the result with True, so
        ' it treats the call as failed and leaves through its own error path.
        BuildRateComments = Err.Number

        COMUtils.RaiseErrorToEventLog(True)

        If Not rs Is Nothing Then
            If rs.State = adStateOpen Then rs.Close()
            rs = Nothing
        End If
        objGetString = Nothing
        oStrings = Nothing
    End Function

    ''' <summary>
    ''' Inserts a ResourceRate row in its own transaction and returns a status code. True (-1) means
    ''' success, with the new id in sNewRateId. 0 means an empty id or a missing resource; 3 an
    ''' effective date out of range; 1 an inactive rate with no other active rate left; 4 an active
    ''' rate already on that date; 5 CheckIfFederalAudit holds but the comments are blank. A runtime
    ''' error gives False (0). With no avParameters, it creates the all-zero base rate only when the
    ''' resource has no rate yet.
    ''' </summary>
    Public Function AddRate(ByVal oDBConnection As Object, ByVal vLanguageId As Object, ByVal vLanguageCode As Object, ByVal sResourceId As Object, ByVal sUpdatedBy As Object, ByRef sNewRateId As Object, ByVal ParamArray avParameters() As Object) As Integer
        Dim oTransaction As New TransactionHelper(oDBConnection, msConnectionString)
        oDBConnection = oTransaction
        Dim vParameters, vParameters1 As Object
        Dim siCount, Index As Short
        Dim sSQL1, sSQL2 As String
        sSQL1 = vbNullString
        sSQL2 = vbNullString
        Dim sResourceRateId As String = vbNullString
        Dim sEffectiveDate As String = vbNullString
        Dim sRateComments As String = vbNullString
        Dim vReturn As Object
        Dim iActive As Short
        Dim BaseCurrency As String = vbNullString
        Dim rsResource As ADODB.Recordset = Nothing
        Const sPROCEDURE_NAME As String = "AddRate"
        Const sNEW_BASE_RATE As String = "1984-01-01"

        On Error GoTo PROC_ERR

        If Len(sResourceId) = 0 Or Len(sUpdatedBy) = 0 Then Exit Function

        If UBound(avParameters) > -1 Then

            ' Index counts the caller's columns. It later bounds the loop that rewrites the
            ' Comments value, which therefore runs zero times on the parameterless path.
            Index = 0
            sSQL1 = "("
            sSQL2 = "("

            For siCount = LBound(avParameters) To UBound(avParameters)

                ' Put the parameters in the SQL string.
                Index = Index + 1

                sSQL1 = sSQL1 & QuoteColumnName(avParameters(siCount)(0)) & ", "

                sSQL2 = sSQL2 & "?, "

                ' EffectiveDate, Active and Comments are captured here, names compared trimmed and
                ' upper case, because the checks below need them before the insert. A missing
                ' Active column leaves iActive at 0.
                If Trim(UCase(avParameters(siCount)(0))) = "EFFECTIVEDATE" Then
                    sEffectiveDate = avParameters(siCount)(3)
                End If

                If Trim(UCase(avParameters(siCount)(0))) = "ACTIVE" Then
                    iActive = avParameters(siCount)(3)
                End If

                If Trim(UCase(avParameters(siCount)(0))) = "COMMENTS" Then
                    sRateComments = avParameters(siCount)(3)
                End If

            Next siCount

            ' The caller's columns come first, then ResourceId, ResourceRateId and UpdatedBy as
            ' the last three markers, matching the three parameters appended later.
            sSQL1 = sSQL1 & "ResourceId, ResourceRateId, UpdatedBy, UpdatedOn)"
            sSQL2 = sSQL2 & "?, ?, ?, GetDate())"
            sSQL1 = "INSERT INTO ResourceRate " & sSQL1 & " VALUES " & sSQL2

        Else

            ' Parameterless call. If the resource already has any rate, no statement is built
            ' here; otherwise a base rate with every amount 0, Active 1 and empty comments is
            ' prepared.
            oTransaction.StartTransactionIfNotStarted()
            If Not CheckHaveRate(oDBConnection, CStr(sResourceId)) Then

                oTransaction.StartTransactionIfNotStarted()
                rsResource = GetResource(oDBConnection, sResourceId)
                If Not rsResource.EOF Then

                    ' The base rate takes the resource's BaseCurrency. A missing resource returns
                    ' 0 before any write.
                    BaseCurrency = rsResource.Fields("BaseCurrency").Value
                Else
                    AddRate = 0
                    rsResource = Nothing
                    Exit Function
                End If

                If rsResource.State = adStateOpen Then rsResource.Close()
                ' The date and currency are written into the SQL text rather than bound. The
                ' currency passes through VB2SQLString first, and the constant date is the lowest
                ' value the range check below accepts.
                sSQL1 = "INSERT INTO ResourceRate (ResourceId, ResourceRateId, UpdatedBy, UpdatedOn, EffectiveDate, HourlyBillRate, HourlyCostRate, DailyBillRate, OvertimeBillRate, DailyCostRate, OvertimeCostRate, Rate1, Rate2, Rate3, Currency, Active, Comments) VALUES (?, ?, ?, GetDate(), '" & sNEW_BASE_RATE & "', 0,0,0,0,0,0,0,0,0,'" & _
                COMUtils.VB2SQLString(BaseCurrency) & "',1,'')"
                ' These values send the base rate through the same checks as a caller's rate: its
                ' date is in range, and iActive 1 leads to the same-date conflict test.
                sEffectiveDate = sNEW_BASE_RATE
                iActive = 1
            End If
        End If
        ' The checks run only when an effective date is known and parses; a call without an
        ' EffectiveDate column skips all of them.
        If IsDate(sEffectiveDate) Then
            ' Dates earlier than sNEW_BASE_RATE or later than the fixed upper bound are refused
            ' with 3, and the transaction is aborted before any write.
            If CDate(sEffectiveDate) < CDate(sNEW_BASE_RATE) Or CDate(sEffectiveDate) > CDate("2049-12-31") Then
                AddRate = 3
                oTransaction.AbortTransactionIfActive()
                Exit Function
            End If
            ' Active 0: CheckIfHaveActiveDate, called with an empty rate id, returns True (-1)
            ' when any existing rate is active. Otherwise the new inactive rate would leave no
            ' active rate, and the call is refused with 1. Because = binds tighter than Not in VB,
            ' Not applies to the whole comparison.
            If iActive = 0 Then
                oTransaction.StartTransactionIfNotStarted()
                If Not CheckIfHaveActiveDate(oDBConnection, sResourceId, "", iActive) = True Then
                    AddRate = 1
                    oTransaction.AbortTransactionIfActive()
                    Exit Function
                End If
            Else
                oTransaction.StartTransactionIfNotStarted()
                ' Active nonzero: any existing active rate with the same effective date refuses
                ' the call with 4. The empty rate id passed means no existing rate is excluded
                ' from the comparison.
                If CheckExistActiveDate(oDBConnection, sResourceId, "", sEffectiveDate, iActive) Then

                    AddRate = 4
                    oTransaction.AbortTransactionIfActive()
                    Exit Function
                End If
            End If
        End If

        oTransaction.StartTransactionIfNotStarted()
        ' Resources tied to an engagement flagged FedAudit must supply non-blank comments. The
        ' test uses the raw Comments value captured above, before any stamping.
        If CheckIfFederalAudit(oDBConnection, sResourceId) Then
            If Len(Trim(sRateComments)) = 0 Then
                AddRate = 5
                oTransaction.AbortTransactionIfActive()
                Exit Function
            End If
        End If

        sResourceRateId = COMUtils.GetUniqueId

        ' Replaces the caller's Comments value with the stamped entry from BuildRateComments. Item
        ' 2, the value size, is set to the new length, so the bound parameter fits the longer
        ' text.
        For siCount = 0 To Index - 1
            If UCase(Trim(avParameters(siCount)(0))) = "COMMENTS" Then
                oTransaction.StartTransactionIfNotStarted()
                vReturn = BuildRateComments(oDBConnection, vLanguageId, vLanguageCode, "", avParameters(siCount)(3), sUpdatedBy, sRateComments)
                ' Any result other than True goes to the error path, which aborts the transaction
                ' and returns False.
                If vReturn <> True Then
                    GoTo PROC_ERR
                End If
                avParameters(siCount)(3) = sRateComments
                avParameters(siCount)(2) = Len(sRateComments)
            End If
        Next

        If UBound(avParameters) > -1 Then

            vParameters = COMUtils.ASPParmTOADOParm(avParameters)

        Else

            vParameters = New Object() {}

        End If

        ' Example: with three caller columns, UBound is 2 and the array grows to 0 to 5. With
        ' none, UBound is -1 and the array grows to 0 to 2, holding only the three fixed
        ' parameters.
        siCount = UBound(vParameters)

        ' Resize the array to fit the additional parameters needed for the stored procedure call.
        ReDim Preserve vParameters(siCount + 3)

        vParameters(siCount + 1) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}
        vParameters(siCount + 2) = New Object() {"ResourceRateId", adGUID, adParamInput, Nothing, sResourceRateId}
        vParameters(siCount + 3) = New Object() {"UpdatedBy", adGUID, adParamInput, Nothing, sUpdatedBy}

        oTransaction.StartTransactionIfNotStarted()
        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL1, vParameters)
        rsResource = Nothing
        AddRate = True
        ' The id is handed back only after the insert has run, so on every refusal sNewRateId
        ' keeps the caller's value.
        sNewRateId = sResourceRateId
        oTransaction.CompleteTransactionIfActive()
PROC_EXIT:

        Exit Function

PROC_ERR:
        If Not rsResource Is Nothing Then
            If rsResource.State = adStateOpen Then rsResource.Close()
            rsResource = Nothing
        End If
        oTransaction.AbortTransactionIfActive()
        AddRate = False
        COMUtils.RaiseErrorToEventLog(True)
        GoTo PROC_EXIT
    End Function

    ''' <summary>
    ''' Inserts the ResourcePayroll row and, optionally, the non-working-day mask, inside its own
    ''' transaction helper. With caller columns, AnnualTargetHours and AnnualVacationHours are
    ''' always appended as 0, so callers must pass neither those nor the fixed id columns. With
    ''' none, a fixed default row is inserted. Returns the result of the non-working-day update when
    ''' one is made, otherwise True (-1). It returns 0 for empty ids and False (0) on error.
    ''' </summary>
    Public Function AddPayroll(ByVal oDBConnection As Object, ByVal sResourceId As Object, ByVal sUpdatedBy As Object, ByVal sNonWorkingDays As String, ByVal ParamArray avParameters() As Object) As Integer
        Dim oTransaction As New TransactionHelper(oDBConnection, msConnectionString)
        oDBConnection = oTransaction
        Dim vParameters As Object
        Dim siCount As Short
        Dim sSQL1, sSQL2 As String
        sSQL1 = vbNullString
        sSQL2 = vbNullString
        Dim vReturn As Object
        Const sPROCEDURE_NAME As String = "AddPayroll"

        On Error GoTo PROC_ERR

        If Len(sResourceId) = 0 Or Len(sUpdatedBy) = 0 Then Exit Function

        If UBound(avParameters) > -1 Then

            sSQL1 = "("
            sSQL2 = "("

            For siCount = LBound(avParameters) To UBound(avParameters)

                sSQL1 = sSQL1 & QuoteColumnName(avParameters(siCount)(0)) & ", "

                sSQL2 = sSQL2 & "?, "

            Next siCount

            sSQL1 = sSQL1 & "ResourceId, UpdatedBy, UpdatedOn, AnnualTargetHours, AnnualVacationHours)"
            sSQL2 = sSQL2 & "?, ?, GetDate(), 0, 0)"

            sSQL1 = "INSERT INTO ResourcePayroll " & sSQL1 & " VALUES " & sSQL2

        Else
            ' Defaults for the parameterless path: numeric settings are 0, PayrollGroup is empty,
            ' FirstPayroll comes from the server clock, and only ResourceId and UpdatedBy are
            ' bound.
            sSQL1 = "INSERT INTO ResourcePayroll (ResourceId, UpdatedBy, UpdatedOn, HoursPerDay,AnnualTargetHours, AnnualVacationHours, PayrollGroup, FirstPayroll, PayrollLagDays, CertificationHours) VALUES (?, ?, GetDate(), 0, 0, 0, '', " & _
                    " GetDate(), 0 ,0)"
        End If

        If UBound(avParameters) > -1 Then

            vParameters = COMUtils.ASPParmTOADOParm(avParameters)

        Else

            vParameters = New Object() {}

        End If

        siCount = UBound(vParameters)

        ' Resize the array to fit the additional parameters needed for the stored procedure call.
        ReDim Preserve vParameters(siCount + 2)

        vParameters(siCount + 1) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}
        vParameters(siCount + 2) = New Object() {"UpdatedBy", adGUID, adParamInput, Nothing, sUpdatedBy}

        oTransaction.StartTransactionIfNotStarted()
        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL1, vParameters)
        ' The insert runs before the cache entry is dropped, so a later reader rebuilds the
        ' resource info from a payroll row that already exists.
        CPCache.MemCache.CacheRemove(String.Format("ResInfo{0}", New Guid(sResourceId.ToString())), CacheRegion.ResourceInfo, True)

        ' An empty sNonWorkingDays skips the update. Add always passes an empty string, so a newly
        ' created resource gets no non-working days here.
        If Len(sNonWorkingDays) > 0 Then
            oTransaction.StartTransactionIfNotStarted()
            vReturn = UpdateNonWorkingDays(oDBConnection, sResourceId, sUpdatedBy, sNonWorkingDays)
        Else
            vReturn = True
        End If
        oTransaction.CompleteTransactionIfActive()
        ' True is -1, and -1 And x equals x, so the result is exactly vReturn.
        AddPayroll = True And vReturn

PROC_EXIT:

        Exit Function

PROC_ERR:
        AddPayroll = False
        oTransaction.AbortTransactionIfActive()
        COMUtils.RaiseErrorToEventLog(True)
        GoTo PROC_EXIT


    End Function

    ''' <summary>
    ''' Follows the AddAddress pattern for the SQLLogin row that GetResource joins back in. The
    ''' default insert sets only ResourceId, UpdatedBy and UpdatedOn. Returns True (-1), False (0)
    ''' on error, or 0 for empty ids.
    ''' </summary>
    Public Function AddSQLLogin(ByVal oDBConnection As Object, ByVal sResourceId As Object, ByVal sUpdatedBy As Object, ByVal ParamArray avParameters() As Object) As Integer

        Dim vParameters As Object
        Dim siCount As Short
        Dim sSQL1, sSQL2 As String
        sSQL1 = vbNullString
        sSQL2 = vbNullString
        Const sPROCEDURE_NAME As String = "AddSQLLogin"

        On Error GoTo PROC_ERR

        If Len(sResourceId) = 0 Or Len(sUpdatedBy) = 0 Then Exit Function

        If UBound(avParameters) > -1 Then

            sSQL1 = "("
            sSQL2 = "("

            For siCount = LBound(avParameters) To UBound(avParameters)


                sSQL1 = sSQL1 & QuoteColumnName(avParameters(siCount)(0)) & ", "

                sSQL2 = sSQL2 & "?, "

            Next siCount

            sSQL1 = sSQL1 & "ResourceId, UpdatedBy, UpdatedOn)"
            sSQL2 = sSQL2 & "?, ?, GetDate())"
            sSQL1 = "INSERT INTO SQLLogin " & sSQL1 & " VALUES " & sSQL2

        Else
            sSQL1 = "INSERT INTO SQLLogin (ResourceId, UpdatedBy, UpdatedOn) VALUES (?,?,GetDate())"
        End If

        If UBound(avParameters) > -1 Then

            vParameters = COMUtils.ASPParmTOADOParm(avParameters)

        Else

            vParameters = New Object() {}

        End If

        siCount = UBound(vParameters)

        ' Resize the array to fit the additional parameters needed for the procedure call.
        ReDim Preserve vParameters(siCount + 2)

        vParameters(siCount + 1) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}
        vParameters(siCount + 2) = New Object() {"UpdatedBy", adGUID, adParamInput, Nothing, sUpdatedBy}

        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL1, vParameters)

        AddSQLLogin = True

PROC_EXIT:

        Exit Function

PROC_ERR:
        AddSQLLogin = False
        COMUtils.RaiseErrorToEventLog(True)
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Replaces a resource's non-working days with a single bitmask row, then calls the
    ''' MSPNonWorkingDayChanged procedure with level type RES and the resource id. sNonWorkingDays
    ''' is read one character per weekday position: a 1 at position n (counting from 1) sets the bit
    ''' worth 2^(n-1). Returns True (-1) on success, 0 for empty ids and False (0) on error.
    ''' </summary>
    Public Function UpdateNonWorkingDays(ByVal oDBConnection As Object, ByVal sResourceId As Object, ByVal sUpdatedBy As Object, ByVal sNonWorkingDays As String) As Integer

        Dim oTransaction As New TransactionHelper(oDBConnection, msConnectionString)
        oDBConnection = oTransaction
        Dim sSQL As String = vbNullString
        Dim siCount As Short
        Dim vParameters(3) As Object
        Dim siValue As Short = 0
        Dim siTemp As Short
        Const sPROCEDURE_NAME As String = "UpdateNonWorkingDays"

        On Error GoTo PROC_ERR

        If Len(sResourceId) = 0 Or Len(sUpdatedBy) = 0 Then Exit Function

        If Len(sNonWorkingDays) > 0 Then


            ' Example: 0100011 has a 1 at positions 2, 6 and 7, giving 2 Or 32 Or 64 = 98.
            ' Positions past the end of a shorter string read as empty and set nothing, and
            ' characters after the seventh are never read.
            For siCount = 0 To 6

                If Mid(sNonWorkingDays, siCount + 1, 1) = "1" Then

                    Select Case siCount
                        Case 0
                            siTemp = 1
                        Case 1
                            siTemp = 2
                        Case 2
                            siTemp = 4
                        Case 3
                            siTemp = 8
                        Case 4
                            siTemp = 16
                        Case 5
                            siTemp = 32
                        Case 6
                            siTemp = 64
                    End Select
                    siValue = siValue Or siTemp

                End If

            Next siCount

        End If
        ' The existing rows are always deleted first, so an empty or all-zero mask clears the
        ' resource's non-working days instead of keeping the old value.
        sSQL = "DELETE FROM NonWorkingDays WHERE ResourceId=?"
        ReDim vParameters(0)
        vParameters(0) = New Object() {"P1", adGUID, adParamInput, Nothing, sResourceId}

        oTransaction.StartTransactionIfNotStarted()
        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)

        ' A mask of 0 inserts nothing. The row id comes from NewId() on the server, while
        ' UpdatedOn comes from the client clock via Now.
        If siValue <> 0 Then

            sSQL = "INSERT INTO NonWorkingDays (ResourceId, NonWorkingDay, UpdatedOn, UpdatedBy,NonWorkingDaysId) VALUES (?, ?, ?, ?, NewId())"
            ReDim vParameters(3)
            vParameters(0) = New Object() {"P1", adGUID, adParamInput, Nothing, sResourceId}
            vParameters(1) = New Object() {"P2", adInteger, adParamInput, Nothing, siValue}
            vParameters(2) = New Object() {"P3", adDBTimeStamp, adParamInput, Nothing, Now}
            vParameters(3) = New Object() {"P4", adGUID, adParamInput, Nothing, sUpdatedBy}

            oTransaction.StartTransactionIfNotStarted()
            COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)

        End If
        ' The change procedure runs in every successful case, including when the days were only
        ' cleared.
        ReDim vParameters(1)
        vParameters(0) = New Object() {"Type", adVarChar, adParamInput, 3, "RES"}
        vParameters(1) = New Object() {"LevelId", adGUID, adParamInput, Nothing, sResourceId}
        oTransaction.StartTransactionIfNotStarted()
        COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, "MSPNonWorkingDayChanged", vParameters)

        UpdateNonWorkingDays = True
        oTransaction.CompleteTransactionIfActive()
PROC_EXIT:

        Exit Function

PROC_ERR:
        UpdateNonWorkingDays = False
        oTransaction.AbortTransactionIfActive()
        COMUtils.RaiseErrorToEventLog(True)
        GoTo PROC_EXIT
    End Function

    ''' <summary>
    ''' Reports through bRet whether any role assigned to the resource includes the given feature
    ''' code. Returns True (-1) when the lookup ran, 1 for an empty id or code without setting bRet,
    ''' and 0 on error. DeleteFeature and AddFeature change license usage only when this returns -1
    ''' and bRet is False, so usage moves only for features that no role already supplies.
    ''' </summary>
    Public Function ResourceFeatureInRoles(ByVal oDBConnection As Object, ByVal sResourceId As Object, ByVal sFeatureCode As Object, ByRef bRet As Boolean) As Integer

        Dim rs As ADODB.Recordset
        Dim vParameters(1) As Object
        Dim sSQL As String = ""
        Const sPROCEDURE_NAME As String = "ResourceFeatureInRoles"

        On Error GoTo PROC_ERR

        If Len(sResourceId) = 0 Or Len(sFeatureCode) = 0 Then ResourceFeatureInRoles = 1 : Exit Function

        ' Fill in parameters for the procedure call.
        sSQL = "Select o.ResourceId From ResourceRole o  WITH (NOLOCK), RoleFeature f  WITH (NOLOCK) Where o.ResourceId = ? And o.RoleId = f.RoleId And f.FeatureCode = ?"
        vParameters(0) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}
        ' Feature codes are bound as three-character varchar values here and in every other
        ' feature query of this class.
        vParameters(1) = New Object() {"FeatureCode", adVarChar, adParamInput, 3, sFeatureCode}
        rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)

        If Not rs.EOF Then
            bRet = True
        Else
            bRet = False
        End If

        If rs.State = adStateOpen Then rs.Close()
        ResourceFeatureInRoles = True
        rs = Nothing
PROC_EXIT:

        Exit Function

PROC_ERR:
        If Not rs Is Nothing Then
            If rs.State = adStateOpen Then rs.Close()
            rs = Nothing
        End If
        ResourceFeatureInRoles = 0 : Exit Function

    End Function

    ''' <summary>
    ''' Adjusts the usage of one feature license by one through the License object, which receives
    ''' both msConnectionString and the caller's connection. The feature code may arrive as an ADODB
    ''' field from a recordset loop or as a plain value; the field case is detected by type name and
    ''' its Value is read. Returns -1 when usage changed, 1 for empty input, 110 when MaxUsage
    ''' reports the limit with no message, 111 whenever License left a message, and 0 for other
    ''' failures or any runtime error, which is not logged.
    ''' </summary>
    Private Function UpdateFeatureLicense(ByVal oDBConnection As Object, ByVal sResourceId As Object, ByVal sFeatureCode As Object, ByVal bIncrease As Boolean) As Integer

        Dim oLicense As New License
        Dim vReturn As Object
        Dim sMessage As String = ""
        Const sPROCEDURE_NAME As String = "UpdateFeatureLicense"
        Dim UserObjectName As String

        On Error GoTo PROC_ERR

        'DATO-4674
        If sFeatureCode.GetType().ToString() = "ADODB.InternalField" Then
            UserObjectName = sFeatureCode.Value
        Else
            UserObjectName = sFeatureCode.ToString()
        End If

        If Len(sResourceId.ToString) = 0 Or Len(UserObjectName.ToString) = 0 Then UpdateFeatureLicense = 1 : Exit Function

        oLicense = New License
        oLicense.CurConnection = msConnectionString
        oLicense.CurObjectConnection = oDBConnection


        ' On an increase, MaxUsage is checked first, and usage changes only when it returns False.
        ' A decrease calls ModifyUsage directly, with no limit check.
        If bIncrease = True Then
            If oLicense.MaxUsage(UserObjectName.ToString, sMessage) = False Then
                If oLicense.ModifyUsage(UserObjectName.ToString, 1, bIncrease, sMessage) = True Then
                    UpdateFeatureLicense = -1
                Else
                    If Len(sMessage) > 0 Then

                        UpdateFeatureLicense = 111
                    Else
                        UpdateFeatureLicense = 0
                    End If
                End If
            Else
                If Len(sMessage) > 0 Then

                    UpdateFeatureLicense = 111
                Else

                    UpdateFeatureLicense = 110
                End If
            End If
        Else
            If oLicense.ModifyUsage(UserObjectName.ToString, 1, bIncrease, sMessage) = True Then
                UpdateFeatureLicense = -1
            Else
                If Len(sMessage) > 0 Then

                    UpdateFeatureLicense = 111
                Else
                    UpdateFeatureLicense = 0
                End If
            End If
        End If

        oLicense = Nothing

PROC_EXIT:

        Exit Function

PROC_ERR:
        oLicense = Nothing
        UpdateFeatureLicense = 0
        Exit Function
    End Function

    ''' <summary>
    ''' Calls UpdateFeatureLicense for each feature that the GetLicensesByUserByRole procedure
    ''' returns for the resource and role, in row order. It stops at the first result other than -1,
    ''' stores that feature code in msFeatureCode and returns that result; features after it are not
    ''' processed. No rows gives -1, empty ids give 1, and a runtime error gives 0 without logging.
    ''' </summary>
    Private Function UpdateRoleLicense(ByVal oDBConnection As Object, ByVal sResourceId As Object, ByVal sRoleId As Object, ByVal bIncrease As Boolean) As Integer

        Dim rs As ADODB.Recordset
        Dim vReturn As Object
        Dim vParameters(1) As Object
        Dim sPROC As String = ""
        Dim iRet As Integer = -1
        Const sPROCEDURE_NAME As String = "UpdateRoleLicense"

        On Error GoTo PROC_ERR

        If Len(sResourceId) = 0 Or Len(sRoleId) = 0 Then UpdateRoleLicense = 1 : Exit Function

        sPROC = "GetLicensesByUserByRole"
        vParameters(0) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}
        vParameters(1) = New Object() {"RoleId", adGUID, adParamInput, Nothing, sRoleId}
        rs = COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, sPROC, vParameters)

        If Not rs.EOF Then
            Do Until rs.EOF
                ' rs.Fields(0) is passed as the field object itself, which is why
                ' UpdateFeatureLicense checks for an ADODB field before reading the code.
                iRet = UpdateFeatureLicense(oDBConnection, sResourceId, rs.Fields(0), bIncrease)
                If iRet <> -1 Then
                    msFeatureCode = rs.Fields(0).Value
                    Exit Do
                End If
                rs.MoveNext()
            Loop
        End If


        If rs.State = adStateOpen Then rs.Close()
        UpdateRoleLicense = iRet
        rs = Nothing

PROC_EXIT:

        Exit Function

PROC_ERR:

        If Not rs Is Nothing Then
            If rs.State = adStateOpen Then rs.Close()
            rs = Nothing
        End If
        UpdateRoleLicense = 0 : Exit Function
    End Function

    ''' <summary>
    ''' Runs the same loop as UpdateRoleLicense over every feature code that FT_GetResourceFeature
    ''' returns for the resource. The failing code goes to the ByRef vRet instead of msFeatureCode.
    ''' Returns -1 when every feature succeeded or there were none, and 0 on error.
    ''' </summary>
    Private Function UpdateResourceLicenses(ByVal oDBConnection As Object, ByVal sResourceId As Object, ByVal bIncrease As Boolean, ByRef vRet As Object) As Integer

        Dim rs As ADODB.Recordset
        Dim sSQL As String = ""
        Dim iRet As Integer
        Const sPROCEDURE_NAME As String = "UpdateResourceLicenses"

        On Error GoTo PROC_ERR

        iRet = -1
        ' Get a list of all the features assigned to this resource and add them to the list, if it's not already there.
        sSQL = "SELECT DISTINCT FeatureCode FROM dbo.FT_GetResourceFeature('" & COMUtils.VB2SQLString(sResourceId) & "')"
        ' The id is embedded in the SQL text after VB2SQLString rather than bound, because it is
        ' an argument to a table-valued function call.
        rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL)

        If Not rs.EOF Then

            Do Until rs.EOF

                iRet = UpdateFeatureLicense(oDBConnection, sResourceId, rs.Fields("FeatureCode"), bIncrease)

                If iRet <> -1 Then
                    vRet = rs.Fields("FeatureCode").Value
                    Exit Do
                End If

                rs.MoveNext()
            Loop

        End If

        rs = Nothing
        UpdateResourceLicenses = iRet

PROC_EXIT:

        Exit Function

PROC_ERR:

        rs = Nothing
        UpdateResourceLicenses = 0 : Exit Function
    End Function


    ''' <summary>
    ''' Removes one feature from a resource and, when security tracking is on, records the removal.
    ''' If bEffLicense is set and no role grants the feature, license usage is decreased first, and
    ''' the row is deleted only if that returned -1. Returns -1 on success, 1 for empty input, a
    ''' license or role-lookup code otherwise, and 0 on error. sHistoryId and sTimeStamp let a
    ''' caller group several changes under one history header.
    ''' </summary>
    Public Function DeleteFeature(ByVal oDBConnection As Object, _
                                  ByVal sResourceId As Object, _
                                  ByVal sFeatureCode As Object, _
                                  ByVal bEffLicense As Boolean, _
                                  Optional ByVal sUpdatedById As String = "", _
                                  Optional ByVal sHistoryId As String = "", _
                                  Optional ByVal sTimeStamp As Date = #12:00:00 AM#) As Integer
        Dim oTransaction As New TransactionHelper(oDBConnection, msConnectionString)
        oDBConnection = oTransaction
        Dim rs As ADODB.Recordset
        Dim sSQL As String = vbNullString
        Dim vParameters As Object
        Dim iReturn As Integer
        Dim bHaveFeature As Boolean
        Dim bIsFeatureInHistory As Boolean = False
        Dim sFeatureName As String = vbNullString
        Const sPROCEDURE_NAME As String = "DeleteFeature"

        On Error GoTo PROC_ERR

        If Len(sResourceId) = 0 Or Len(sFeatureCode) = 0 Then DeleteFeature = 1 : Exit Function

        iReturn = -1

        If bEffLicense Then
            oTransaction.StartTransactionIfNotStarted()
            iReturn = ResourceFeatureInRoles(oDBConnection, sResourceId, sFeatureCode, bHaveFeature)
            ' Usage changes only when the role lookup succeeded and no role grants the feature. A
            ' feature supplied by a role keeps its license, and iReturn stays -1.
            If iReturn = -1 And Not bHaveFeature Then
                oTransaction.StartTransactionIfNotStarted()
                iReturn = UpdateFeatureLicense(oDBConnection, sResourceId, sFeatureCode, False)
            End If
        End If

        If iReturn = -1 Then

            ' Fill in parameters for the procedure call.
            ReDim vParameters(1)

            sSQL = "DELETE FROM ResourceFeature WHERE ResourceId=? And FeatureCode=?"
            vParameters(0) = New Object() {"P1", adGUID, adParamInput, Nothing, sResourceId}
            vParameters(1) = New Object() {"P2", adVarChar, adParamInput, 3, sFeatureCode}
            oTransaction.StartTransactionIfNotStarted()
            COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)

            ' Feature caches are keyed by the resource GUID in upper case in the ResourceFeature
            ' region. Every method here that changes features, roles or their signatures drops
            ' this entry after writing.
            CPCache.MemCache.CacheRemove(New Guid(sResourceId.ToString()).ToString().ToUpper(), CacheRegion.ResourceFeature, True)

            oTransaction.StartTransactionIfNotStarted()
            If IsSecurityTrackingEnabled(oDBConnection) Then
                Dim IsHistoryIdExistForResource As Boolean = False
                ' Without a history id, a new id and the current time are made, so this removal
                ' gets a header of its own. UpdateRolesAndFeatures passes its own id in, so all
                ' the changes of one save share a header.
                If IsDBNull(sHistoryId) Or Len(sHistoryId) = 0 Then
                    sHistoryId = COMUtils.GetUniqueId
                    sTimeStamp = Now
                End If
                ReDim vParameters(1)
                ' A header is inserted only when this history id is not yet recorded for the
                ' resource.
                sSQL = "SELECT 1 FROM RESOURCESECURITYHISTORY  WITH (NOLOCK) WHERE RESOURCESECURITYHISTORYID=? AND RESOURCEID=?"
                vParameters(0) = New Object() {"ResourceSecurityHistoryId", adGUID, adParamInput, Nothing, sHistoryId}
                vParameters(1) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}
                oTransaction.StartTransactionIfNotStarted()
                rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)
                If Not rs.EOF Then
                    IsHistoryIdExistForResource = True
                End If
                If Not IsHistoryIdExistForResource Then
                    ReDim vParameters(0)
                    sSQL = "SELECT 1 FROM ResourceSecurityHistory WHERE RESOURCEID=?"
                    vParameters(0) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}
                    oTransaction.StartTransactionIfNotStarted()
                    rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)

                    ' The first header ever written for a resource gets status INI; every later
                    ' one gets NULL.
                    If rs.EOF And rs.BOF Then
                        sSQL = "INSERT INTO ResourceSecurityHistory VALUES (?, ?, ?, ?, 'INI')"
                    Else
                        sSQL = "INSERT INTO ResourceSecurityHistory VALUES (?, ?, ?, ?, NULL)"
                    End If

                    ReDim vParameters(3)
                    vParameters(0) = New Object() {"ResourceSecurityHistoryId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sHistoryId)}
                    vParameters(1) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sResourceId)}
                    vParameters(2) = New Object() {"CreatedOn", adDBTimeStamp, adParamInput, Nothing, sTimeStamp}
                    vParameters(3) = New Object() {"CreatedBy", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sUpdatedById)}
                    oTransaction.StartTransactionIfNotStarted()
                    COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)

                End If
                ReDim vParameters(0)
                sSQL = "SELECT NAME FROM FEATUREDESCRIPTION  WITH (NOLOCK) WHERE FEATURECODE=?"
                vParameters(0) = New Object() {"FeatureCode", adVarChar, adParamInput, 3, sFeatureCode}
                oTransaction.StartTransactionIfNotStarted()
                rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)
                If Not rs.EOF And Not rs.BOF Then
                    sFeatureName = rs.Fields("NAME").Value
                Else
                    sFeatureName = ""
                End If

                ' Each change row stores the header id, the resource, the feature code and the
                ' feature's name at the time of the change (empty when no description exists),
                ' with status DEL.
                ReDim vParameters(3)
                sSQL = "INSERT INTO ResourceFeatureHistoryChanges VALUES (?, ?, ?, ?, 'DEL')"

                vParameters(0) = New Object() {"ResourceSecurityHistoryId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sHistoryId)}
                vParameters(1) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sResourceId)}
                vParameters(2) = New Object() {"FeatureCode", adVarChar, adParamInput, 3, sFeatureCode}
                vParameters(3) = New Object() {"Name", adVarWChar, adParamInput, 255, COMUtils.VB2SQLString(sFeatureName)}
                oTransaction.StartTransactionIfNotStarted()
                COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)

            End If
        End If


        DeleteFeature = iReturn
        oTransaction.CompleteTransactionIfActive()
PROC_EXIT:

        Exit Function

PROC_ERR:

        DeleteFeature = 0
        oTransaction.AbortTransactionIfActive()
        COMUtils.RaiseErrorToEventLog(True)
        GoTo PROC_EXIT


    End Function

    ''' <summary>
    ''' Grants one feature to a resource, mirroring DeleteFeature. License usage is increased when
    ''' no role already supplies the feature; then the row is inserted with a type 2 signature, the
    ''' cache entry is dropped, and a NEW history entry is written when tracking is on. Returns -1
    ''' on success, 1 for empty input or a BASE_USER the resource already holds, a license code such
    ''' as 110 or 111, or 0 on error.
    ''' </summary>
    Public Function AddFeature(ByVal oDBConnection As Object, _
                               ByVal sResourceId As Object, _
                               ByVal sFeatureCode As Object, _
                               ByVal bEffLicense As Boolean, _
                               Optional ByVal sUpdatedById As String = "", _
                               Optional ByVal sHistoryId As String = "", _
                               Optional ByVal sTimeStamp As Date = #12:00:00 AM#) As Integer
        Dim oTransaction As New TransactionHelper(oDBConnection, msConnectionString)
        oDBConnection = oTransaction
        Dim rs As ADODB.Recordset
        Dim sSQL As String = vbNullString
        Dim vParameters As Object
        Dim siReturn As Integer
        Dim siTemp As Integer
        Dim sSignature As String = vbNullString
        Dim bHaveFeature As Boolean
        Dim bSecTracking As Boolean
        Dim bIsFeatureInHistory As Boolean = False
        Dim sFeatureName As String = vbNullString
        Const sPROCEDURE_NAME As String = "AddFeature"

        On Error GoTo PROC_ERR

        If Len(sResourceId) = 0 Or Len(sFeatureCode) = 0 Then AddFeature = 1 : Exit Function

        siReturn = -1

        If bEffLicense Then
            oTransaction.StartTransactionIfNotStarted()
            siReturn = ResourceFeatureInRoles(oDBConnection, sResourceId, sFeatureCode, bHaveFeature)
            If siReturn = -1 And Not bHaveFeature Then
                oTransaction.StartTransactionIfNotStarted()
                siReturn = UpdateFeatureLicense(oDBConnection, sResourceId, sFeatureCode, True)
            End If
        End If

        'DATO-2154
        'Replacement of base user feature to a user deny base user permission.

        If (siReturn = -1 And sFeatureCode = BASE_USER) Then
            ' For BASE_USER, an existing row turns the result into 1, so the insert below is
            ' skipped and no duplicate row is attempted.
            ReDim vParameters(1)
            sSQL = "SELECT 1 FROM ResourceFeature  WITH (NOLOCK) WHERE FeatureCode=? AND RESOURCEID=?"
            vParameters(0) = New Object() {"FeatureCode", adVarChar, adParamInput, 3, sFeatureCode}
            vParameters(1) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sResourceId)}
            oTransaction.StartTransactionIfNotStarted()
            rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)
            If Not rs.EOF Then
                siReturn = 1
            End If
        End If

        If siReturn = -1 Then

            ' Fill in parameters for the procedure call.
            ReDim vParameters(2)

            sSQL = "INSERT INTO ResourceFeature (ResourceId, FeatureCode, Signature) VALUES (?, ?, ?)"
            vParameters(0) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}
            vParameters(1) = New Object() {"FeatureCode", adVarChar, adParamInput, 3, sFeatureCode}
            oTransaction.StartTransactionIfNotStarted()
            ' The signature is built from the upper-cased resource id and the feature code (type
            ' 2), and is stored by the same insert that creates the row.
            sSignature = CreateSignature(oDBConnection, sResourceId, 2, sFeatureCode)
            vParameters(2) = New Object() {"Signature", adVarChar, adParamInput, 50, sSignature}
            oTransaction.StartTransactionIfNotStarted()

            COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)
            CPCache.MemCache.CacheRemove(New Guid(sResourceId.ToString()).ToString().ToUpper(), CacheRegion.ResourceFeature, True)

            oTransaction.StartTransactionIfNotStarted()
            If IsSecurityTrackingEnabled(oDBConnection) Then
                bSecTracking = False
                If IsDBNull(sHistoryId) Or Len(sHistoryId) = 0 Then
                    sHistoryId = COMUtils.GetUniqueId
                    sTimeStamp = Now
                End If
                ReDim vParameters(1)
                ' The constants in SELECT 3 and SELECT 4 are never read; both queries only test
                ' whether a row exists.
                sSQL = "SELECT 3 FROM RESOURCESECURITYHISTORY  WITH (NOLOCK) WHERE RESOURCESECURITYHISTORYID=? AND RESOURCEID=?"
                vParameters(0) = New Object() {"ResourceSecurityHistoryId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sHistoryId)}
                vParameters(1) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sResourceId)}
                oTransaction.StartTransactionIfNotStarted()
                rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)
                If Not rs.EOF And Not rs.BOF Then
                    bSecTracking = True
                End If

                If bSecTracking = False Then
                    ReDim vParameters(0)
                    sSQL = "SELECT 4 FROM ResourceSecurityHistory WHERE RESOURCEID=?"
                    vParameters(0) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}
                    oTransaction.StartTransactionIfNotStarted()
                    rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)
                    If rs.EOF And rs.BOF Then
                        sSQL = "INSERT INTO ResourceSecurityHistory VALUES (?, ?, ?, ?, 'INI')"
                    Else
                        sSQL = "INSERT INTO ResourceSecurityHistory VALUES (?, ?, ?, ?, NULL)"
                    End If

                    ReDim vParameters(3)
                    vParameters(0) = New Object() {"ResourceSecurityHistoryId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sHistoryId)}
                    vParameters(1) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sResourceId)}
                    vParameters(2) = New Object() {"CreatedOn", adDBTimeStamp, adParamInput, Nothing, sTimeStamp}
                    vParameters(3) = New Object() {"CreatedBy", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sUpdatedById)}
                    oTransaction.StartTransactionIfNotStarted()
                    COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)
                End If

                ReDim vParameters(0)
                sSQL = "SELECT NAME FROM FEATUREDESCRIPTION  WITH (NOLOCK) WHERE FEATURECODE=?"
                vParameters(0) = New Object() {"FeatureCode", adVarChar, adParamInput, 3, sFeatureCode}
                oTransaction.StartTransactionIfNotStarted()
                rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)
                If Not rs.EOF And Not rs.BOF Then
                    sFeatureName = rs.Fields("NAME").Value
                Else
                    sFeatureName = ""
                End If

                ReDim vParameters(3)
                ' Same change row as in DeleteFeature, but with status NEW.
                sSQL = "INSERT INTO ResourceFeatureHistoryChanges VALUES (?, ?, ?, ?, 'NEW')"

                vParameters(0) = New Object() {"ResourceSecurityHistoryId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sHistoryId)}
                vParameters(1) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sResourceId)}
                vParameters(2) = New Object() {"FeatureCode", adVarChar, adParamInput, 3, sFeatureCode}
                vParameters(3) = New Object() {"Name", adVarWChar, adParamInput, 255, COMUtils.VB2SQLString(sFeatureName)}
                oTransaction.StartTransactionIfNotStarted()
                COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)
            End If
        End If

        AddFeature = siReturn
        oTransaction.CompleteTransactionIfActive()
PROC_EXIT:

        Exit Function

PROC_ERR:

        AddFeature = 0
        oTransaction.AbortTransactionIfActive()
        COMUtils.RaiseErrorToEventLog(True)
        GoTo PROC_EXIT

    End Function


    ''' <summary>
    ''' Removes one role from a resource. The row is deleted first, then usage of the role's
    ''' features is decreased through UpdateRoleLicense when bEffLicense is set. History is written
    ''' through GenerateResRoleHistory with status DEL only when the result is -1. An empty resource
    ''' id returns 0 before any transaction; otherwise the result is -1, the code of the first
    ''' failing feature, or 0 on error.
    ''' </summary>
    Public Function DeleteRole(ByVal oDBConnection As Object, _
                               ByVal sResourceId As Object, _
                               ByRef sRoleId As Object, _
                               ByVal bEffLicense As Boolean, _
                               ByVal sHistoryId As String) As Integer
        Dim oTransaction As New TransactionHelper(oDBConnection, msConnectionString)
        oDBConnection = oTransaction
        Dim rs As ADODB.Recordset
        Dim sSQL As String = vbNullString
        Dim vParameters As Object
        Dim iReturn As Integer
        Const sPROCEDURE_NAME As String = "DeleteRole"

        On Error GoTo PROC_ERR

        If Len(sResourceId) = 0 Then Exit Function

        iReturn = -1

        ' Fill in parameters for the procedure call.
        ReDim vParameters(1)

        sSQL = "DELETE FROM ResourceRole WHERE ResourceId=? And RoleId=?"
        vParameters(0) = New Object() {"P1", adGUID, adParamInput, Nothing, sResourceId}
        vParameters(1) = New Object() {"P2", adGUID, adParamInput, Nothing, sRoleId}
        oTransaction.StartTransactionIfNotStarted()
        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)
        CPCache.MemCache.CacheRemove(New Guid(sResourceId.ToString()).ToString().ToUpper(), CacheRegion.ResourceFeature, True)
        If bEffLicense Then
            oTransaction.StartTransactionIfNotStarted()
            ' Every feature the role carries has its usage decreased. The first failure stops the
            ' loop, and its code becomes this method's result.
            iReturn = UpdateRoleLicense(oDBConnection, sResourceId, sRoleId, False)


        End If

        If iReturn = -1 Then

            oTransaction.StartTransactionIfNotStarted()
            If IsSecurityTrackingEnabled(oDBConnection) Then

                ' Fill in parameters for the procedure call.
                ReDim vParameters(3)
                vParameters(0) = New Object() {"ResourceSecurityHistoryId", adGUID, adParamInput, Nothing, sHistoryId}
                vParameters(1) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}
                vParameters(2) = New Object() {"RoleId", adGUID, adParamInput, Nothing, sRoleId}
                vParameters(3) = New Object() {"Status", adVarChar, adParamInput, 3, "DEL"}
                oTransaction.StartTransactionIfNotStarted()
                COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, "GenerateResRoleHistory", vParameters)
            End If

        End If


        DeleteRole = iReturn
        oTransaction.CompleteTransactionIfActive()

PROC_EXIT:
        Exit Function
PROC_ERR:
        DeleteRole = 0
        oTransaction.AbortTransactionIfActive()
        COMUtils.RaiseErrorToEventLog(True)
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Assigns one role to a resource. When bEffLicense is set, usage of every feature the role
    ''' carries is increased first, and the ResourceRole row is inserted only if all of them
    ''' succeeded. The row's signature is type 3, built over the upper-cased resource id and the
    ''' role id. Returns -1, 1 for empty ids, the code of the first failing feature (that feature
    ''' kept in msFeatureCode), or 0 on error.
    ''' </summary>
    Public Function AddRole(ByVal oDBConnection As Object, _
                            ByVal sResourceId As Object, _
                            ByVal sRoleId As Object, _
                            ByVal bEffLicense As Boolean, _
                            ByVal sHistoryId As String) As Integer
        Dim oTransaction As New TransactionHelper(oDBConnection, msConnectionString)
        oDBConnection = oTransaction
        Dim rs As ADODB.Recordset
        Dim sSQL As String = vbNullString
        Dim vParameters As Object
        Dim iReturn As Integer
        Dim sSignature As String = vbNullString
        Const sPROCEDURE_NAME As String = "AddRole"

        On Error GoTo PROC_ERR

        If Len(sResourceId) = 0 Or Len(sRoleId) = 0 Then AddRole = 1 : Exit Function

        iReturn = -1
        If bEffLicense Then
            oTransaction.StartTransactionIfNotStarted()
            iReturn = UpdateRoleLicense(oDBConnection, sResourceId, sRoleId, True)
        End If

        If iReturn = -1 Then

            ' Fill in parameters for the procedure call.
            ReDim vParameters(2)

            sSQL = "INSERT INTO ResourceRole (ResourceId, RoleId, Signature) VALUES (?, ?, ?)"
            vParameters(0) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}
            vParameters(1) = New Object() {"RoleId", adGUID, adParamInput, Nothing, sRoleId}
            oTransaction.StartTransactionIfNotStarted()
            ' The signature is computed inside the same transaction, just before the insert that
            ' stores it.
            sSignature = CreateSignature(oDBConnection, sResourceId, 3, sRoleId)
            vParameters(2) = New Object() {"Signature", adVarChar, adParamInput, 50, sSignature}
            oTransaction.StartTransactionIfNotStarted()
            COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)
            CPCache.MemCache.CacheRemove(New Guid(sResourceId.ToString()).ToString().ToUpper(), CacheRegion.ResourceFeature, True)

            oTransaction.StartTransactionIfNotStarted()
            If IsSecurityTrackingEnabled(oDBConnection) Then

                ' Fill in parameters for the procedure call.
                ReDim vParameters(3)
                vParameters(0) = New Object() {"ResourceSecurityHistoryId", adGUID, adParamInput, Nothing, sHistoryId}
                vParameters(1) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}
                vParameters(2) = New Object() {"RoleId", adGUID, adParamInput, Nothing, sRoleId}
                vParameters(3) = New Object() {"Status", adVarChar, adParamInput, 3, "NEW"}

                oTransaction.StartTransactionIfNotStarted()
                COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, "GenerateResRoleHistory", vParameters)

            End If

        End If


        AddRole = iReturn
        oTransaction.CompleteTransactionIfActive()

PROC_EXIT:

        Exit Function

PROC_ERR:
        AddRole = 0
        oTransaction.AbortTransactionIfActive()
        COMUtils.RaiseErrorToEventLog(True)
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Applies a posted set of features and roles to a resource in one transaction. It reads the
    ''' resource's type to decide whether license usage is counted, and opens a shared
    ''' security-history header when tracking is on. It then saves features, then roles, then the
    ''' assignment lock, each only if the previous step returned -1. Returns -1 on full success, 1
    ''' for empty ids, 100 when the resource does not exist, 0 on error, or the first failing code,
    ''' with the failing item in vRet.
    ''' </summary>
    Public Function UpdateRolesAndFeatures(ByVal oDBConnection As Object, _
                                           ByVal sResourceId As Object, _
                                           ByVal sUpdatedBy As Object, _
                                           ByVal sRoles As String, _
                                           ByVal sFeatures As String, _
                                           ByRef vRet As Object, _
                                           Optional ByVal sHistoryId As String = "", _
                                           Optional ByVal sTimeStamp As Date = #12:00:00 AM#) As Integer
        Dim oTransaction As New TransactionHelper(oDBConnection, msConnectionString)
        oDBConnection = oTransaction

        Dim vParameters As Object
        Dim vParms(1) As Object
        Dim sSql As String = vbNullString
        Dim rs As ADODB.Recordset
        Dim sResType As String = vbNullString
        Dim sResTypeParam As String = vbNullString
        Dim bCheckAdmin As Boolean
        Const sPROCEDURE_NAME As String = "UpdateRolesAndFeatures"


        On Error GoTo PROC_ERR

        If Len(sResourceId) = 0 Or Len(sUpdatedBy) = 0 Then UpdateRolesAndFeatures = 1 : Exit Function

        ReDim vParameters(0)
        sSql = "Select Licensed, ResourceType From Resources  WITH (NOLOCK) Where ResourceId=?"
        vParameters(0) = New Object() {"P1", adGUID, adParamInput, Nothing, sResourceId}
        oTransaction.StartTransactionIfNotStarted()
        rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSql, vParameters)
        If Not rs.EOF Then
            sResType = rs.Fields("ResourceType").Value
            If rs.Fields("Licensed").Value = 0 Then
            End If
        Else
            ' A missing resource ends the call before any write, and the transaction is left
            ' without an explicit complete or abort.
            UpdateRolesAndFeatures = 100 : rs = Nothing
            Exit Function
        End If

        rs = Nothing

        ' License usage is counted only for resources of type E_LICENSE that belong to at least
        ' one current workgroup. For every other resource, bCheckAdmin is False, and features and
        ' roles change without touching licenses.
        If sResType = E_LICENSE Then
            oTransaction.StartTransactionIfNotStarted()
            rs = GetResourceWorkgroup(oDBConnection, sResourceId)
            If Not rs.EOF Then
                bCheckAdmin = True
            Else
                bCheckAdmin = False
            End If

            rs = Nothing
        Else
            bCheckAdmin = False
        End If


        oTransaction.StartTransactionIfNotStarted()
        If IsSecurityTrackingEnabled(oDBConnection) Then
            ' The header is created here once. Its id and time are then passed to
            ' SaveResourceFeatures and SaveResourceRoles, so every single change in this call is
            ' grouped under it.
            If IsDBNull(sHistoryId) Or Len(sHistoryId) = 0 Then
                sHistoryId = COMUtils.GetUniqueId
                sTimeStamp = Now
            End If
            ReDim vParameters(0)
            sSql = "SELECT 2 FROM ResourceSecurityHistory WHERE RESOURCEID=?"
            vParameters(0) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}
            oTransaction.StartTransactionIfNotStarted()
            rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSql, vParameters)
            If rs.EOF And rs.BOF Then
                sSql = "INSERT INTO ResourceSecurityHistory VALUES (?, ?, ?, ?, 'INI')"
            Else
                sSql = "INSERT INTO ResourceSecurityHistory VALUES (?, ?, ?, ?, NULL)"
            End If

            ReDim vParameters(3)
            vParameters(0) = New Object() {"ResourceSecurityHistoryId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sHistoryId)}
            vParameters(1) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sResourceId)}
            vParameters(2) = New Object() {"CreatedOn", adDBTimeStamp, adParamInput, Nothing, sTimeStamp}
            vParameters(3) = New Object() {"CreatedBy", adGUID, adParamInput, Nothing, COMUtils.VB2SQLString(sUpdatedBy)}
            oTransaction.StartTransactionIfNotStarted()
            COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSql, vParameters)

        End If

        Dim siReturn As Integer

        oTransaction.StartTransactionIfNotStarted()
        ' Features are saved before roles. A failure here skips both the role save and the lock
        ' update.
        siReturn = SaveResourceFeatures(oDBConnection, sResourceId, sFeatures, bCheckAdmin, vRet, sUpdatedBy, sHistoryId, sTimeStamp)

        ' If a partial update was made, don't bother updating the other parts.
        If siReturn = -1 Then
            oTransaction.StartTransactionIfNotStarted()
            siReturn = SaveResourceRoles(oDBConnection, sResourceId, sRoles, bCheckAdmin, vRet, sHistoryId)

            ' Update the resource's account lock status.
            If siReturn = -1 Then
                oTransaction.StartTransactionIfNotStarted()
                ' The lock procedure runs only after both lists were applied in full.
                siReturn = LockTaskAssignment(oDBConnection, sResourceId, sUpdatedBy)
            End If
        End If


        ' Update the last modified info.
        sSql = "UPDATE Resources SET UpdatedBy = ?, UpdatedOn = GetDate() WHERE ResourceId = ?"
        ' The update stamp is written even after a refused item, so the resource records the time
        ' of the attempt.
        vParms(0) = New Object() {"UpdatedBy", adGUID, adParamInput, Nothing, sUpdatedBy}
        vParms(1) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}
        oTransaction.StartTransactionIfNotStarted()
        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSql, vParms)

        UpdateRolesAndFeatures = siReturn

        ' Update the history for a complete update too.
        If siReturn = -1 Then
            oTransaction.StartTransactionIfNotStarted()
            If IsSecurityTrackingEnabled(oDBConnection) Then

                ' Fill in parameters for the procedure call.
                ReDim vParameters(3)
                vParameters(0) = New Object() {"ResourceSecurityHistoryId", adGUID, adParamInput, Nothing, sHistoryId}
                vParameters(1) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}
                vParameters(2) = New Object() {"RoleId", adGUID, adParamInput, Nothing, DBNull.Value} ' Role/Status NULLed out for general change message
                vParameters(3) = New Object() {"Status", adVarChar, adParamInput, 3, DBNull.Value}
                oTransaction.StartTransactionIfNotStarted()
                COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, "GenerateResRoleHistory", vParameters)

            End If

        End If

        ' Complete is called for every outcome without a runtime error, including a refused item;
        ' only an error reaches the abort below.
        oTransaction.CompleteTransactionIfActive()

PROC_EXIT:

        Exit Function

PROC_ERR:
        UpdateRolesAndFeatures = 0
        oTransaction.AbortTransactionIfActive()
        rs = Nothing
        COMUtils.RaiseErrorToEventLog(True)
        GoTo PROC_EXIT

    End Function
    'CheckLicenseSignatures: checks if the Signatures of Resource Licenses(effective license here) are tampered with.
    Public Function CheckLicenseSignatures(ByVal oDBConnection As Object, _
                                           ByVal ResourceId As Object) As Integer
        ' Checks every feature and role row of the resource against a recomputed signature and
        ' deletes each row whose signature does not match or is null. Returns -1 when nothing was
        ' removed, 1 when at least one row was deleted, and 0 on error.
        Dim oTransaction As New TransactionHelper(oDBConnection, msConnectionString)
        oDBConnection = oTransaction
        Dim rs As ADODB.Recordset
        Dim sSql As String = vbNullString
        Const sPROCEDURE_NAME As String = "CheckLicenseSignatures"
        Dim oSecurity As Security
        Dim vParameters1(1) As Object
        Dim vParameters(0) As Object
        Dim iCount As Integer = 0

        On Error GoTo PROC_ERR

        CheckLicenseSignatures = -1

        vParameters(0) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, ResourceId}

        sSql = "SELECT FeatureCode, Signature FROM ResourceFeature  WITH (NOLOCK) WHERE ResourceId = ?"
        oTransaction.StartTransactionIfNotStarted()
        rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSql, vParameters)
        oSecurity = New Security
        If Not rs.EOF Then
            Do Until rs.EOF
                ' The expected signature is built from the resource id exactly as passed, a bar,
                ' and the trimmed feature code, with no registration key involved.
                If rs.Fields("Signature").Value <> oSecurity.GenerateSignature(ResourceId & "|" & Trim(rs.Fields("FeatureCode").Value)) _
                           Or IsDBNull(rs.Fields("Signature").Value) Then
                    sSql = "DELETE FROM ResourceFeature WHERE ResourceId = ? AND FeatureCode = ?"
                    vParameters1(0) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, ResourceId}
                    ' The FeatureCode field of the current row is bound as the field object while
                    ' the recordset is still open, so the delete targets that row's code.
                    vParameters1(1) = New Object() {"FeatureCode", adVarChar, adParamInput, 3, rs.Fields("FeatureCode")}
                    oTransaction.StartTransactionIfNotStarted()
                    COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSql, vParameters1)
                    iCount = iCount + 1
                    CheckLicenseSignatures = 1
                End If
                rs.MoveNext()
            Loop

        End If
        If rs.State = adStateOpen Then rs.Close()
        rs = Nothing

        ' Roles are checked the same way, with the role id in place of the feature code.
        ' vParameters still holds the resource id from the first query.
        sSql = "SELECT RoleId, Signature FROM ResourceRole  WITH (NOLOCK) WHERE ResourceId = ?"
        oTransaction.StartTransactionIfNotStarted()
        rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSql, vParameters)
        If Not rs.EOF Then
            Do Until rs.EOF

                If rs.Fields("Signature").Value <> oSecurity.GenerateSignature(ResourceId & "|" & Trim(rs.Fields("roleid").Value)) _
                          Or IsDBNull(rs.Fields("Signature").Value) Then
                    sSql = "DELETE FROM ResourceRole WHERE ResourceId = ? AND RoleId = ?"
                    vParameters1(0) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, ResourceId}
                    vParameters1(1) = New Object() {"RoleId", adGUID, adParamInput, Nothing, rs.Fields("roleid")}
                    oTransaction.StartTransactionIfNotStarted()
                    COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSql, vParameters1)
                    iCount = iCount + 1
                    CheckLicenseSignatures = 1
                End If
                rs.MoveNext()
            Loop
        End If


        ' The feature cache is dropped only when at least one row was deleted.
        If iCount > 0 Then
            CPCache.MemCache.CacheRemove(New Guid(ResourceId.ToString()).ToString().ToUpper(), CacheRegion.ResourceFeature, True)
        End If

        If rs.State = adStateOpen Then rs.Close()
        rs = Nothing
        oSecurity = Nothing

        oTransaction.CompleteTransactionIfActive()

PROC_EXIT:

        Exit Function

PROC_ERR:
        oTransaction.AbortTransactionIfActive()
        COMUtils.RaiseErrorToEventLog(True)
        CheckLicenseSignatures = 0

        If Not rs Is Nothing Then
            If rs.State = adStateOpen Then rs.Close()
            rs = Nothing
        End If
        oSecurity = Nothing

    End Function

    ''' <summary>
    ''' Builds the signature text for one of three types and converts it with
    ''' Security.GenerateSignature, after passing the upper-cased registration key to GenerateKey.
    ''' Type 1 uses KEY|RESOURCEID|part; types 2 and 3 use RESOURCEID|part, where the id is
    ''' upper-cased and part is a feature code, a role id or another part key. An empty registration
    ''' key, an unknown type or any error returns Nothing, and errors are not logged.
    ''' </summary>
    Private Function CreateSignature(ByVal oDBConnection As Object, ByVal sResourceId As String, ByVal iType As Short, ByVal sPartKey As Object) As String

        Dim oSecurity As Albezo.LegacyInterface.Security
        Dim sKey As String = vbNullString
        Dim sText As String = vbNullString
        Const sPROCEDURE_NAME As String = "CreateSignature"

        On Error GoTo PROC_ERR


        'create a security object.
        oSecurity = New Security

        'Find the registration key.
        sKey = Main.GetRegistrationKey(oDBConnection, msConnectionString)
        sKey = sKey.ToUpper

        ' Generate the beginning of the key string.
        oSecurity.GenerateKey(sKey)

        If Len(sKey) = 0 Then
            CreateSignature = Nothing
        Else
            If iType = 1 Then
                sText = sKey.ToUpper & "|" & sResourceId.ToUpper & "|" & CStr(sPartKey)
            ElseIf iType = 2 Then
                sText = sResourceId.ToUpper & "|" & CStr(sPartKey)
            ElseIf iType = 3 Then
                sText = sResourceId.ToUpper & "|" & CStr(sPartKey)
            End If

            If Len(sText) > 0 Then
                CreateSignature = oSecurity.GenerateSignature(sText)
            Else
                CreateSignature = Nothing
            End If
        End If
        'Clean up.
        oSecurity = Nothing

PROC_EXIT:
        Exit Function

PROC_ERR:
        CreateSignature = Nothing
    End Function


    ''' <summary>
    ''' Rewrites a stored signature. Type 1 updates the resource itself and also stamps UpdatedBy
    ''' and UpdatedOn; type 2 updates one ResourceFeature row (sPartKey is the feature code); type 3
    ''' updates one ResourceRole row (sPartKey is the role id). Returns True once the update ran,
    ''' and False for empty ids, an unknown type or an error. A Nothing signature from
    ''' CreateSignature is not treated as a failure.
    ''' </summary>
    Private Function UpdateSignature(ByVal oDBConnection As Object, ByVal sResourceId As String, _
                                    ByVal sUpdatedBy As String, ByVal iType As Short, _
                                     ByVal sPartKey As Object) As Boolean

        Dim vParameters(2) As Object
        Dim sSQL As String = vbNullString
        Dim sSignature As String = vbNullString
        Const sPROCEDURE_NAME As String = "UpdateSignature"

        On Error GoTo PROC_ERR

        If Len(sResourceId) = 0 Or Len(sUpdatedBy) = 0 Then UpdateSignature = False : Exit Function

        UpdateSignature = True
        sSignature = CreateSignature(oDBConnection, sResourceId, iType, sPartKey)
        If iType = 1 Then

            sSQL = "UPDATE Resources SET Signature = ?, UpdatedBy = ?, UpdatedOn = GetDate() WHERE ResourceId = ?"
            vParameters(0) = New Object() {"Signature", adVarChar, adParamInput, 50, sSignature}
            vParameters(1) = New Object() {"UpdatedBy", adGUID, adParamInput, Nothing, sUpdatedBy}
            vParameters(2) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}

        ElseIf iType = 2 Then

            sSQL = "UPDATE ResourceFeature SET Signature = ? WHERE ResourceId = ? AND FeatureCode = ?"
            vParameters(0) = New Object() {"Signature", adVarChar, adParamInput, 50, sSignature}
            vParameters(1) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}
            vParameters(2) = New Object() {"FeatureCode", adVarChar, adParamInput, 3, sPartKey}

        ElseIf iType = 3 Then

            sSQL = "UPDATE ResourceRole SET Signature = ? WHERE ResourceId = ? AND RoleId = ?"
            vParameters(0) = New Object() {"Signature", adVarChar, adParamInput, 50, sSignature}
            vParameters(1) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}
            vParameters(2) = New Object() {"RoleId", adGUID, adParamInput, Nothing, sPartKey}

        End If

        If Len(sSQL) > 0 Then

            COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)
            ' Only feature and role signatures affect the ResourceFeature cache, so type 1 leaves
            ' it in place.
            If iType = 2 Or iType = 3 Then
                CPCache.MemCache.CacheRemove(New Guid(sResourceId).ToString().ToUpper(), CacheRegion.ResourceFeature, True)
            End If

        Else

            UpdateSignature = False

        End If

PROC_EXIT:

        Exit Function

PROC_ERR:
        UpdateSignature = False
        COMUtils.RaiseErrorToEventLog(True)
        GoTo PROC_EXIT

    End Function
    ''' <summary>
    ''' Brings a resource's features in line with a list separated by bars. Codes that are listed
    ''' but not on the resource are added through AddFeature; then codes on the resource but not
    ''' listed are removed through DeleteFeature, except BASE_USER. It stops at the first result
    ''' other than -1, puts that code in vRet and returns the result. Example: a resource with ABC
    ''' and DEF, posted DEF|GHI, gains GHI and then loses ABC.
    ''' </summary>
    Public Function SaveResourceFeatures(ByVal oDBConnection As Object, _
                                         ByVal sResourceId As Object, _
                                         ByVal sFeatures As Object, _
                                         ByVal bEffLicense As Boolean, _
                                         ByRef vRet As Object, _
                                         Optional ByVal sUpdatedById As String = "", _
                                         Optional ByVal sHistoryId As String = "", _
                                         Optional ByVal sTimeStamp As Date = #12:00:00 AM#) As Integer
        Dim oTransaction As New TransactionHelper(oDBConnection, msConnectionString)
        oDBConnection = oTransaction
        Dim rs As ADODB.Recordset
        Dim sSQL As String = ""
        Dim vParameters As Object
        Dim siCount As Short
        Dim siCount1 As Short
        Dim vFeatArr As Object
        Dim sCurFeats As String = ""
        Dim siReturn As Integer

        On Error GoTo PROC_ERR


        ' Get the current list of features.
        sSQL = "SELECT FeatureCode FROM ResourceFeature  WITH (NOLOCK) WHERE ResourceId = ? "
        ReDim vParameters(0)
        vParameters(0) = New Object() {"P1", adGUID, adParamInput, Nothing, sResourceId}
        oTransaction.StartTransactionIfNotStarted()
        rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)

        If Not rs.EOF Then
            Do While Not rs.EOF
                ' Current codes are joined as CODE|CODE|, each followed by a bar, so the tests
                ' below can search for a code with its delimiters.
                sCurFeats = sCurFeats & rs.Fields("FeatureCode").Value & "|"
                rs.MoveNext()
            Loop
        End If

        If rs.State = adStateOpen Then rs.Close()
        rs = Nothing
        ' Look for features that aren't in the post and need to be added to the resource.
        siReturn = -1
        If Len(sFeatures) > 0 Then

            vFeatArr = Split(sFeatures, "|")
            For siCount = LBound(vFeatArr) To UBound(vFeatArr)
                ' Wrapping both sides in bars makes the test exact: AB is not found in |ABC|DEF|
                ' because |AB| does not occur there. Empty entries in the posted list are skipped
                ' while the resource has features.
                If Len(sCurFeats) = 0 Or (vFeatArr(siCount) <> "" And InStr(("|" & sCurFeats), ("|" & vFeatArr(siCount) & "|")) = 0) Then

                    oTransaction.StartTransactionIfNotStarted()
                    siReturn = AddFeature(oDBConnection, sResourceId, vFeatArr(siCount), bEffLicense, sUpdatedById, sHistoryId, sTimeStamp)
                    If siReturn <> -1 Then
                        vRet = vFeatArr(siCount)
                        Exit For
                    End If
                End If
            Next siCount

        End If


        ' Look for features that are in the original list but not in the post because the admin wants them removed from this resource.
        If siReturn = -1 And Len(sCurFeats) > 0 Then

            ' The trailing bar is cut before splitting, so the list gets no empty final entry.
            vFeatArr = Split(Left(sCurFeats, Len(sCurFeats) - 1), "|")
            For siCount1 = LBound(vFeatArr) To UBound(vFeatArr)
                ' An empty posted list removes every current feature except BASE_USER.
                If Len(sFeatures) = 0 Or InStr(("|" & sFeatures & "|"), ("|" & vFeatArr(siCount1) & "|")) = 0 Then
                    If vFeatArr(siCount1) <> BASE_USER Then
                        oTransaction.StartTransactionIfNotStarted()
                        siReturn = DeleteFeature(oDBConnection, sResourceId, vFeatArr(siCount1), bEffLicense, sUpdatedById, sHistoryId, sTimeStamp)
                        If siReturn <> -1 Then
                            vRet = vFeatArr(siCount1)
                            Exit For
                        End If
                    End If
                End If
            Next siCount1

        End If


        SaveResourceFeatures = siReturn
        oTransaction.CompleteTransactionIfActive()

PROC_EXIT:

        Exit Function

PROC_ERR:
        oTransaction.AbortTransactionIfActive()
        SaveResourceFeatures = 0
        If Not rs Is Nothing Then
            If rs.State = adStateOpen Then rs.Close()
            rs = Nothing
        End If
        GoTo PROC_EXIT

    End Function
    ''' <summary>
    ''' Brings a resource's roles in line with a list separated by bars, in the same add-then-remove
    ''' order as SaveResourceFeatures, through AddRole and DeleteRole. On the first result other
    ''' than -1, vRet becomes the role id, a bar and msFeatureCode, which names the feature whose
    ''' license update failed for that role. Returns -1 when every change succeeded, and 0 on error.
    ''' </summary>
    Public Function SaveResourceRoles(ByVal oDBConnection As Object, ByVal sResourceId As String, ByVal sRoles As String, ByVal bEffLicense As Boolean, ByRef vRet As Object, Optional ByVal sHistoryId As String = "") As Integer
        Dim oTransaction As New TransactionHelper(oDBConnection, msConnectionString)
        oDBConnection = oTransaction
        Dim siReturn As Integer
        Dim rs As ADODB.Recordset
        Dim sSQL As String = ""
        Dim vParameters As Object
        Dim siCount As Short
        Dim siCount1 As Short
        Dim vRoleArr As Object
        Dim sCurRoles As String = ""
        Const sPROCEDURE_NAME As String = "SaveResourceRoles"

        On Error GoTo PROC_ERR

        sSQL = "SELECT RoleId FROM ResourceRole  WITH (NOLOCK) WHERE ResourceId = ? "
        ReDim vParameters(0)
        vParameters(0) = New Object() {"P1", adGUID, adParamInput, Nothing, sResourceId}
        oTransaction.StartTransactionIfNotStarted()
        rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)

        If Not rs.EOF Then
            Do While Not rs.EOF
                sCurRoles = sCurRoles & rs.Fields("RoleId").Value & "|"
                rs.MoveNext()
            Loop
        End If

        If rs.State = adStateOpen Then rs.Close()
        rs = Nothing
        siReturn = -1
        ' Look for roles that aren't in the post and need to be added to the resource.
        If sRoles <> "" Then
            vRoleArr = Split(sRoles, "|")
            ' Cleared before the add pass, so a code left by an earlier call on this object is not
            ' reported with a new failure.
            msFeatureCode = ""
            For siCount = LBound(vRoleArr) To UBound(vRoleArr)
                ' A posted role is added when the resource has no roles or when the role id
                ' followed by a bar does not occur in the current list.
                If Len(sCurRoles) = 0 Or InStr(sCurRoles, (vRoleArr(siCount) & "|")) = 0 Then
                    oTransaction.StartTransactionIfNotStarted()
                    siReturn = AddRole(oDBConnection, sResourceId, vRoleArr(siCount), bEffLicense, sHistoryId)
                    If siReturn <> -1 Then
                        ' Get next Product Code if the license is invalid for this one.
                        vRet = vRoleArr(siCount) & "|" & msFeatureCode
                        Exit For
                    End If
                End If
            Next siCount
        End If

        ' Look for roles that are in the original list but not in the post because the admin wants them removed from this resource.
        If siReturn = -1 And Len(sCurRoles) > 0 Then

            vRoleArr = Split(Left(sCurRoles, Len(sCurRoles) - 1), "|")
            For siCount1 = LBound(vRoleArr) To UBound(vRoleArr)
                ' A current role is removed when the posted list is empty or does not contain the
                ' role id followed by a bar; the bar appended to sRoles lets the last posted entry
                ' match too.
                If Len(sRoles) = 0 Or InStr((sRoles & "|"), (vRoleArr(siCount1) & "|")) = 0 Then
                    oTransaction.StartTransactionIfNotStarted()
                    siReturn = DeleteRole(oDBConnection, sResourceId, vRoleArr(siCount1), bEffLicense, sHistoryId)
                    If siReturn <> -1 Then
                        ' Get next Product Code if the license is invalid for this one.
                        vRet = vRoleArr(siCount1) & "|" & msFeatureCode
                        Exit For
                    End If
                End If
            Next siCount1


        End If

        SaveResourceRoles = siReturn
        oTransaction.CompleteTransactionIfActive()

PROC_EXIT:

        Exit Function

PROC_ERR:
        oTransaction.AbortTransactionIfActive()
        SaveResourceRoles = 0
        If Not rs Is Nothing Then
            If rs.State = adStateOpen Then rs.Close()
            rs = Nothing
        End If

        GoTo PROC_EXIT

    End Function
    ''' <summary>
    ''' Runs the LockAssignmentRestriction procedure with the resource id and sUpdatedBy as the
    ''' user. Returns True (-1), which UpdateRolesAndFeatures reads as success, or False (0) on
    ''' error, which is not logged.
    ''' </summary>
    Public Function LockTaskAssignment(ByVal oDBConnection As Object, ByVal sResourceId As String, ByVal sUpdatedBy As String) As Integer

        Dim rs As ADODB.Recordset
        Dim sProc As String = ""
        Dim vParameters(1) As Object
        Const sPROCEDURE_NAME As String = "LockTaskAssignment"

        On Error GoTo PROC_ERR

        sProc = "LockAssignmentRestriction"
        vParameters(0) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}
        vParameters(1) = New Object() {"UserId", adGUID, adParamInput, Nothing, sUpdatedBy}

        rs = COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, sProc, vParameters)

        ' Everything's ok.
        If rs.State = adStateOpen Then rs.Close()
        rs = Nothing
        LockTaskAssignment = True

PROC_EXIT:

        Exit Function

PROC_ERR:
        LockTaskAssignment = False
        If Not rs Is Nothing Then
            If rs.State = adStateOpen Then rs.Close()
            rs = Nothing
        End If
        GoTo PROC_EXIT
    End Function

    ''' <summary>
    ''' True when the resource has at least one ResourceRate row. An empty id makes GetResourceRate
    ''' return Nothing, so reading EOF raises an error, and the error path logs it and returns
    ''' False.
    ''' </summary>
    Public Function CheckHaveRate(ByVal oDBConnection As Object, ByVal sResourceId As String) As Boolean

        Dim rs As ADODB.Recordset

        On Error GoTo PROC_ERR

        rs = GetResourceRate(oDBConnection, sResourceId)

        ' EOF and BOF together mark an empty recordset.
        If rs.EOF And rs.BOF Then
            CheckHaveRate = False
        Else
            CheckHaveRate = True
        End If

        If rs.State = adStateOpen Then rs.Close()
        rs = Nothing

PROC_EXIT:

        Exit Function

PROC_ERR:

        COMUtils.RaiseErrorToEventLog(True)
        CheckHaveRate = False
        If Not rs Is Nothing Then
            If rs.State = adStateOpen Then rs.Close()
            rs = Nothing
        End If
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Tells whether sResourceId administers the workgroup, using the rows of
    ''' FT_GetAdministeredWorkGroup for that resource. Each id may arrive as an ADODB Field, as an
    ''' IStringList (its Item is read) or as a plain value. Returns -1 when the workgroup is in the
    ''' list, 0 when it is not, and 1 for an empty id or an error.
    ''' </summary>
    Public Function CheckUserAccessWorkgroup(ByVal oDBConnection As Object, ByVal oResourceId As Object, ByVal oWorkgroupId As Object) As Integer

        Dim rs As ADODB.Recordset
        Dim sSQL As String = String.Empty
        Dim sResourceId As String
        Dim sWorkgroupId As String

        On Error GoTo PROC_ERR

        If TypeName(oResourceId) = "Field" Then
            sResourceId = oResourceId.Value
        ElseIf TypeName(oResourceId) = "IStringList" Then
            sResourceId = oResourceId.Item
        Else
            sResourceId = oResourceId
        End If

        If TypeName(oWorkgroupId) = "Field" Then
            sWorkgroupId = oWorkgroupId.Value
        ElseIf TypeName(oWorkgroupId) = "IStringList" Then
            sWorkgroupId = oWorkgroupId.Item
        Else
            sWorkgroupId = oWorkgroupId
        End If

        If Len(sResourceId) = 0 Or Len(sWorkgroupId) = 0 Then CheckUserAccessWorkgroup = 1 : Exit Function

        ' Look for the workgroup in the list of workgroups the user can access.
        CheckUserAccessWorkgroup = 0

        ' Both ids are embedded as quoted literals after VB2SQLString instead of being bound as
        ' parameters.
        sSQL = "SELECT * FROM dbo.FT_GetAdministeredWorkGroup('" & COMUtils.VB2SQLString(sResourceId) & "') WHERE WorkGroupId='" & COMUtils.VB2SQLString(sWorkgroupId) & "'"

        rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL)

        If Not rs.EOF Then
            CheckUserAccessWorkgroup = -1
        End If

        If rs.State = adStateOpen Then rs.Close()
        rs = Nothing

PROC_EXIT:

        Exit Function

PROC_ERR:
        COMUtils.RaiseErrorToEventLog(True)
        CheckUserAccessWorkgroup = 1
        If Not rs Is Nothing Then
            If rs.State = adStateOpen Then rs.Close()
            rs = Nothing
        End If
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Tells whether the resource administers the global workgroup, using FT_GetAdministeredGWG,
    ''' optionally including children. Returns -1 when found, 0 when not, and 1 for empty ids or an
    ''' error.
    ''' </summary>
    Public Function CheckUserAccessGlobalWorkgroup(ByVal oDBConnection As Object, ByVal sResourceId As String, ByVal sGlobalWorkgroupId As String, ByVal bIncludeChildren As Boolean) As Integer

        Dim rs As ADODB.Recordset
        Dim sSQL As String = String.Empty
        Const sPROCEDURE_NAME As String = "CheckUserAccessGlobalWorkgroup"

        On Error GoTo PROC_ERR

        If Len(sResourceId) = 0 Or Len(sGlobalWorkgroupId) = 0 Then
            CheckUserAccessGlobalWorkgroup = 1
            Exit Function
        End If

        ' Look for the global workgroup in the list of global workgroups the user can access.
        CheckUserAccessGlobalWorkgroup = 0
        ' CShort(True) is -1 and CShort(False) is 0, so the flag reaches the function as the
        ' quoted text -1 or 0.
        sSQL = "SELECT * FROM dbo.FT_GetAdministeredGWG('" & COMUtils.VB2SQLString(sResourceId) & "','" & CShort(bIncludeChildren) & "') WHERE GlobalWorkGroupId='" & COMUtils.VB2SQLString(sGlobalWorkgroupId) & "'"
        rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL)

        If Not rs.EOF Then
            CheckUserAccessGlobalWorkgroup = -1
        End If
        If rs.State = adStateOpen Then rs.Close()
        rs = Nothing

PROC_EXIT:

        Exit Function

PROC_ERR:

        COMUtils.RaiseErrorToEventLog(True)
        CheckUserAccessGlobalWorkgroup = 1
        If Not rs Is Nothing Then
            If rs.State = adStateOpen Then rs.Close()
            rs = Nothing
        End If
        GoTo PROC_EXIT
    End Function

    ''' <summary>
    ''' Returns -1 only for a resource that F_FindResourceFeature reports as holding SMA and that
    ''' has no rows in GlobalWorkgroupAccess or WorkgroupAccess. A holder with such rows, or any
    ''' other resource, gets 0. An empty id or an error gives 1.
    ''' </summary>
    Public Function CheckUserFullAccess(ByVal oDBConnection As Object, ByVal sResourceId As String) As Integer

        Dim rs As ADODB.Recordset
        Dim sSQL As String = String.Empty

        Dim bIsAdmin As Boolean
        Const sPROCEDURE_NAME As String = "CheckUserFullAccess"
        Dim oTransaction As New TransactionHelper(oDBConnection, msConnectionString)
        oDBConnection = oTransaction
        On Error GoTo PROC_ERR

        If Len(sResourceId) = 0 Then CheckUserFullAccess = 1 : Exit Function

        CheckUserFullAccess = 0

        'Admins should always have full access
        sSQL = "select dbo.F_FindResourceFeature(?,'SMA')"
        Dim vParameters(0) As Object
        vParameters(0) = New Object() {"P1", adGUID, adParamInput, Nothing, sResourceId}

        oTransaction.StartTransactionIfNotStarted()
        rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)

        If Not rs.EOF Then
            ' CType to Boolean treats any nonzero value as True; with no row, bIsAdmin stays
            ' False.
            bIsAdmin = CType(rs.Fields(0).Value, Boolean)
        End If

        If rs.State = adStateOpen Then rs.Close()
        rs = Nothing

        If bIsAdmin Then
            ' The union only tests whether either access table holds a row for the resource, and
            ' an empty result is what yields -1.
            sSQL = "SELECT top 1 resourceid FROM GlobalWorkgroupAccess  WITH (NOLOCK) WHERE ResourceId = ? " & _
                "Union " & _
                "SELECT top 1 resourceid FROM WorkgroupAccess WA  WITH (NOLOCK) WHERE WA.ResourceId = ? "

            Dim vParameters1(1) As Object
            vParameters1(0) = New Object() {"P1", adGUID, adParamInput, Nothing, sResourceId}
            vParameters1(1) = New Object() {"P2", adGUID, adParamInput, Nothing, sResourceId}
            oTransaction.StartTransactionIfNotStarted()
            rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters1)

            If rs.EOF Then
                CheckUserFullAccess = -1
            End If

            If rs.State = adStateOpen Then rs.Close()
            rs = Nothing
        End If
        oTransaction.CompleteTransactionIfActive()
PROC_EXIT:

        Exit Function

PROC_ERR:
        oTransaction.AbortTransactionIfActive()
        COMUtils.RaiseErrorToEventLog(True)
        CheckUserFullAccess = 1

        If Not rs Is Nothing Then
            If rs.State = adStateOpen Then rs.Close()
            rs = Nothing
        End If
        GoTo PROC_EXIT
    End Function

    ''' <summary>
    ''' Answers whether an active rate other than sResourceRateId exists, but only when iActive is
    ''' 0; for any other iActive it returns True (-1) without a query. AddRate passes an empty rate
    ''' id, so every active rate counts. Returns 0 on error.
    ''' </summary>
    Public Function CheckIfHaveActiveDate(ByVal oDBConnection As Object, _
                                          ByVal sResourceId As String, _
                                          ByVal sResourceRateId As String, _
                                          ByVal iActive As Short) As Integer

        Dim rs As ADODB.Recordset
        Dim bHaveActive As Boolean

        On Error GoTo PROC_ERR

        If iActive = 0 Then

            bHaveActive = False

            rs = GetResourceRate(oDBConnection, sResourceId)
            If Not rs.EOF And Not rs.BOF Then
                While Not rs.EOF And Not bHaveActive
                    ' Active is tested as a truth value and the id compared as text. The loop ends
                    ' at the first match because bHaveActive is part of its condition.
                    If rs.Fields("Active").Value And sResourceRateId <> rs.Fields("ResourceRateId").Value Then
                        bHaveActive = True
                    End If
                    rs.MoveNext()
                End While
            End If
            If rs.State = adStateOpen Then rs.Close()
            rs = Nothing
        Else
            bHaveActive = True
        End If


        CheckIfHaveActiveDate = bHaveActive

PROC_EXIT:

        Exit Function

PROC_ERR:

        COMUtils.RaiseErrorToEventLog(True)
        CheckIfHaveActiveDate = 0

        If Not rs Is Nothing Then
            If rs.State = adStateOpen Then rs.Close()
            rs = Nothing
        End If
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Reports True (-1) when the resource has another active rate with the same effective date,
    ''' which AddRate treats as a conflict. When only a rate id is given, that rate's stored
    ''' effective date is loaded first through GetRate. Nothing is checked unless iActive is 1 and
    ''' the date parses. Returns 0 on error.
    ''' </summary>
    Public Function CheckExistActiveDate(ByVal oDBConnection As Object, _
                                         ByVal sResourceId As String, _
                                         ByVal sResourceRateId As String, _
                                         ByVal sEffectiveDate As String, _
                                         ByVal iActive As Short) As Integer
        Dim oTransaction As New TransactionHelper(oDBConnection, msConnectionString)
        oDBConnection = oTransaction
        Dim rs As ADODB.Recordset
        Dim bExist As Boolean
        Const sPROCEDURE_NAME As String = "CheckExistActiveDate"

        On Error GoTo PROC_ERR
        bExist = False
        If Len(sResourceRateId) > 0 And Len(sEffectiveDate) = 0 Then
            oTransaction.StartTransactionIfNotStarted()
            rs = GetRate(oDBConnection, sResourceRateId)
            If Not rs.EOF Then
                sEffectiveDate = rs.Fields("EffectiveDate").Value
            End If
            If rs.State = adStateOpen Then rs.Close()
            rs = Nothing
        End If

        If iActive = 1 And IsDate(sEffectiveDate) Then
            oTransaction.StartTransactionIfNotStarted()
            rs = GetResourceRate(oDBConnection, sResourceId)
            If Not rs.EOF And Not rs.BOF Then
                While Not rs.EOF And Not bExist

                    ' Rate ids are compared in lower case, so GUID letter case does not matter.
                    ' The date is compared with CDate of the string, so a stored value with a time
                    ' part does not equal a date-only string.
                    If rs.Fields("EffectiveDate").Value = CDate(sEffectiveDate) And rs.Fields("Active").Value And sResourceRateId.ToLower <> rs.Fields("ResourceRateId").Value.ToLower Then
                        bExist = True
                    End If
                    rs.MoveNext()
                End While
            End If
            If rs.State = adStateOpen Then rs.Close()
            rs = Nothing
        End If

        CheckExistActiveDate = bExist
        oTransaction.CompleteTransactionIfActive()
PROC_EXIT:

        Exit Function

PROC_ERR:

        oTransaction.AbortTransactionIfActive()
        COMUtils.RaiseErrorToEventLog(True)
        CheckExistActiveDate = 0
        If Not rs Is Nothing Then
            If rs.State = adStateOpen Then rs.Close()
            rs = Nothing
        End If
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' True when the resource is linked to a non-deleted engagement with FedAudit = 1. The first
    ''' query looks through ProjectedResources; if that finds nothing, the second looks through a
    ''' non-deleted task assignment on a non-deleted task and project of such an engagement. Both
    ''' queries share the single parameter array. Errors are logged and return False.
    ''' </summary>
    Public Function CheckIfFederalAudit(ByVal oDBConnection As Object, ByVal sResourceId As String) As Boolean

        Dim oTransaction As New TransactionHelper(oDBConnection, msConnectionString)
        oDBConnection = oTransaction
        Dim rs As ADODB.Recordset
        Dim vParameters(0) As Object
        Dim sSQL As String = ""
        Const sPROCEDURE_NAME As String = "CheckIfFederalAudit"

        On Error GoTo PROC_ERR
        CheckIfFederalAudit = False

        sSQL = "SELECT Top 1 PR.ResourceID FROM ProjectedResources PR  WITH (NOLOCK), Engagement E  WITH (NOLOCK) " & _
                    "Where PR.EngagementID = E.EngagementID And E.Deleted = 0 AND PR.ResourceId = ? And E.FedAudit=1"
        vParameters(0) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, sResourceId}
        oTransaction.StartTransactionIfNotStarted()
        rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)

        If Not rs.EOF Then
            CheckIfFederalAudit = True
        Else
            If rs.State = adStateOpen Then rs.Close()
            rs = Nothing

            sSQL = "SELECT Top 1 TA.ResourceID FROM Project P  WITH (NOLOCK), Tasks T  WITH (NOLOCK), TaskAssignment TA  WITH (NOLOCK), Engagement E  WITH (NOLOCK) " & _
                        "Where P.EngagementID = E.EngagementID And E.Deleted = 0 AND P.ProjectId = T.ProjectId AND P.Deleted = 0 AND T.Deleted = 0 AND T.TaskId = TA.TaskId " & _
                        "AND TA.Deleted = 0 AND TA.ResourceId = ? And E.FedAudit=1 "
            oTransaction.StartTransactionIfNotStarted()
            rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, vParameters)

            If Not rs.EOF Then
                CheckIfFederalAudit = True
            Else
                If rs.State = adStateOpen Then rs.Close()
                oTransaction.CompleteTransactionIfActive()
            End If
        End If
        ' The abort call runs on every path without an error. When the second query finds nothing,
        ' CompleteTransactionIfActive has already run before it.
        oTransaction.AbortTransactionIfActive()
        rs = Nothing

PROC_EXIT:

        Exit Function

PROC_ERR:


        COMUtils.RaiseErrorToEventLog(True)
        CheckIfFederalAudit = False
        If Not rs Is Nothing Then
            If rs.State = adStateOpen Then rs.Close()
            rs = Nothing
        End If
        GoTo PROC_EXIT


    End Function
    'Checks the ServerSettings table to see if the security tracking flag is enabled.
    Public Function IsSecurityTrackingEnabled(ByVal oDBConnection As Object) As Boolean
        Dim rs As ADODB.Recordset

        On Error GoTo PROC_ERR
        ' Only the first ServerSettings row is read. With no row, or on an error, the result stays
        ' False, and the callers then skip history writes.
        rs = COMUtils.MainExecute(oDBConnection, msConnectionString, True, "Select SecurityTracking from ServerSettings WITH (NOLOCK) ")
        If Not rs.EOF Then IsSecurityTrackingEnabled = rs.Fields("SecurityTracking").Value
        If rs.State = adStateOpen Then rs.Close()
        rs = Nothing

PROC_EXIT:
        Exit Function

PROC_ERR:
        If Not rs Is Nothing Then
            If rs.State = adStateOpen Then rs.Close()
            rs = Nothing
        End If
        COMUtils.RaiseErrorToEventLog(True)
        GoTo PROC_EXIT
    End Function
    ''' <summary>
    ''' DATO-5012: Do not comment out this method. The Identity Service depends on it in cloud
    ''' </summary>
    ''' <param name="msConnectionString"></param>
    ''' <param name="sLoginType"></param>
    ''' <param name="UserId"></param>
    ''' <param name="LoginPassword"></param>
    ''' <param name="iReturn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function checkPasswordVerificationAtLogin(ByVal msConnectionString As String, ByVal sLoginType As String, ByVal UserId As String, ByVal LoginPassword As String, ByRef iReturn As Integer) As Integer
        ' Checks a candidate password against the stored password settings and reports the outcome
        ' through the ByRef iReturn, which stays 0 when every check passes; the function itself
        ' returns 0 whenever it finishes. The checks run in a fixed order, and each failing one
        ' overwrites iReturn, so only the last failure is reported. Example: a password that is
        ' both too short and contains a space yields -41, not -40. The msConnectionString
        ' parameter hides the field of the same name and is passed as both connection and
        ' connection string.
        iReturn = 0
        Dim sSQL As New Text.StringBuilder(500)
        Dim sReturnMessage As String = String.Empty
        Dim rs As ADODB.Recordset
        Dim args(0) As Object

        sSQL.Append("SELECT LoginAttemptsAllowed,PasswordExpiry,PwdLength,PasswordMin,PreviousPwds,MinTimeBetweenPasswords, MaxCharRow,MaxCharComparedPrev,MinUCase,MinAlpha,MinNonAlpha,NonNumreicFirst, NonNumreicLast,PossPwdFirstLastName,ForcePwdChange,r.firstname,r.lastname,r.updatedon,MinSpChar,isNull(r.webpassword, '') as 'webpassword' ,r.ResetPwd ")
        ' The join condition only filters Resources by id, so every passwordSettings row pairs
        ' with that resource, and the fields are read from the first row returned.
        sSQL.Append(" From passwordSettings WITH (NOLOCK) inner join Resources R WITH (NOLOCK) on r.ResourceId = ?")

        args(0) = New Object() {"ResourceId", adGUID, adParamInput, Nothing, UserId}

        Dim LoginAttemptsAllowed, PasswordExpiry, PwdLength, PasswordMIN, PreviousPwds, MinTimeBetweenPasswords As Integer
        Dim MaxCharRow, MaxCharComparedPrev, MinUCase, MinAlpha, MinNonAlpha As Integer
        Dim NonNumreicFirst, NonNumreicLast, PossPwdFirstLastName, ForcePwdChange, ResetPwd As Boolean
        Dim sFname As String = ""
        Dim sLName As String = ""
        Dim UpdatedOn As DateTime
        Dim WebPwd As String
        Dim ResourcePasswordInDb As String
        Dim MinSpChar As Integer
        Dim PasswordHasBeenPreviouslyUsed As Boolean

        rs = COMUtils.MainExecute(msConnectionString, msConnectionString, True, sSQL.ToString(), args)

        ' With no row, every setting keeps its default of 0 or False. Only the fixed checks can
        ' then fail: more than 50 characters, a space or a bar.
        If Not rs.EOF Then

            LoginAttemptsAllowed = rs.Fields(0).Value
            PasswordExpiry = rs.Fields(1).Value
            PwdLength = rs.Fields(2).Value
            PasswordMIN = rs.Fields(3).Value
            PreviousPwds = rs.Fields(4).Value
            MinTimeBetweenPasswords = rs.Fields(5).Value
            MaxCharRow = rs.Fields(6).Value
            MaxCharComparedPrev = rs.Fields(7).Value
            MinUCase = rs.Fields(8).Value
            MinAlpha = rs.Fields(9).Value
            MinNonAlpha = rs.Fields(10).Value
            NonNumreicFirst = rs.Fields(11).Value
            NonNumreicLast = rs.Fields(12).Value
            PossPwdFirstLastName = rs.Fields(13).Value
            ForcePwdChange = rs.Fields(14).Value
            sFname = rs.Fields(15).Value
            sLName = rs.Fields(16).Value
            ' UpdatedOn is read only when not null, because DBNull cannot be assigned to a
            ' DateTime.
            If Not IsDBNull(rs.Fields(17).Value) Then
                UpdatedOn = rs.Fields(17).Value
            End If

            MinSpChar = rs.Fields(18).Value
            WebPwd = rs.Fields(19).Value
            ResetPwd = rs.Fields(20).Value

            Dim oSecurity As Security
            oSecurity = New Security
            oSecurity.GenerateKey(UserId)
        End If
        If rs.State = adStateOpen Then rs.Close()
        rs = Nothing
        'Changes for Dato-884  added length check
        If PwdLength > 0 Then
            ' PwdLength works as a maximum length: a longer password gives -28.
            If LoginPassword.Length > PwdLength Then iReturn = -28
        End If
        'END DATO - 884
        If LoginPassword.Length > 50 Then iReturn = -29
        Dim iNumberOfDigits As Integer = 0
        Dim iNumberOfUpperCaseChar As Integer = 0
        Dim iAlphaReq As Integer = 0
        Dim iNonAlpha As Integer = 0
        Dim iSpecChar As Integer = 0
        ' iSpecChar counts each character of the password that appears anywhere in this list.
        Dim SpecialChrList As String = "`~!@#$%^&*()_-+=\}]{[;:'?/>.<,/*-+"
        Dim Character As Char = ""
        Dim i As Integer = 0
        For i = 0 To LoginPassword.Length - 1
            If InStr(1, SpecialChrList, LoginPassword.Substring(i, 1), CompareMethod.Binary) > 0 Then iSpecChar += 1
            Character = LoginPassword.Substring(i, 1)
            ' Asc values 48 to 57 are the ASCII digits 0 to 9. Char.IsUpper decides the uppercase
            ' count, and Char.IsLower the count kept in iAlphaReq.
            Select Case Asc(LoginPassword.Substring(i, 1))
                Case 48 To 57
                    iNumberOfDigits += 1
            End Select
            If Char.IsUpper(Character) Then iNumberOfUpperCaseChar += 1
            If Char.IsLower(Character) Then iAlphaReq += 1

        Next
        If MinSpChar > 0 Then
            If iSpecChar < MinSpChar Then iReturn = -30
        End If
        If MinUCase > 0 Then
            If MinUCase > iNumberOfUpperCaseChar Then iReturn = -31
        End If
        ' MinAlpha is compared with the lowercase count, and MinNonAlpha below with the digit
        ' count.
        If MinAlpha > 0 Then
            If MinAlpha > iAlphaReq Then iReturn = -32
        End If
        If MinNonAlpha > 0 Then
            If MinNonAlpha > iNumberOfDigits Then iReturn = -33
        End If
        If PossPwdFirstLastName = True Then
            ' Contains is case-sensitive. An empty first or last name is not tested.
            If (Len(sFname) > 0 AndAlso LoginPassword.Contains(sFname)) Or (Len(sLName) > 0 AndAlso LoginPassword.Contains(sLName)) Then iReturn = -34
        End If
        If NonNumreicFirst = True Then
            Dim Number As Double
            ' A leading digit parses as a Double, so NonNumreicFirst refuses it with -35; a letter
            ' does not parse.
            If Double.TryParse(LoginPassword.Substring(0, 1), Number) Then iReturn = -35
        End If
        If NonNumreicLast = True Then
            Dim Num As Double
            If Double.TryParse(LoginPassword.Substring(LoginPassword.Length - 1, 1), Num) Then
                iReturn = -36
            End If
        End If

        Dim sCharRep As String = ""
        Dim FourSameChars As String = ""
        Dim j As Integer = 0
        ' Looks for a run of MaxCharRow + 1 equal characters. Example: with MaxCharRow 3 and
        ' password abbbbc, at position 1 the pattern bbbb is built and equals Substring(1, 4),
        ' giving -37. The scan is skipped when the password is shorter than one run.
        If MaxCharRow > 0 And (MaxCharRow + 1) <= LoginPassword.Length Then
            For i = 0 To LoginPassword.Length - 1
                sCharRep = LoginPassword.Substring(i, 1)
                For j = 0 To MaxCharRow
                    FourSameChars = FourSameChars & sCharRep
                Next
                If (MaxCharRow + 1 <= LoginPassword.Length - i) AndAlso LoginPassword.Substring(i, MaxCharRow + 1) = FourSameChars Then
                    iReturn = -37
                    Exit For
                Else
                    FourSameChars = ""
                    sCharRep = ""
                End If
            Next
        End If
        FourSameChars = ""
        sCharRep = ""
        j = 0

        Dim NumOfPasswds() As String

        If PasswordMIN > 0 Then
            ' PasswordMIN is the minimum length: a shorter password gives -40.
            If PasswordMIN > LoginPassword.Length Then iReturn = -40
        End If

        ' InStr returns a position, and any nonzero position counts as True here.
        If InStr(LoginPassword, " ") Then iReturn = -41

        If InStr(LoginPassword, "|") Then iReturn = -42

        ' A resource marked ResetPwd always ends with -43, because this is the last check that
        ' writes iReturn.
        If ResetPwd = True Then iReturn = -43

        Return 0
    End Function

#End Region

End Class

End Namespace
