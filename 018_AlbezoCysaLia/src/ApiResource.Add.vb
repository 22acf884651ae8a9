' Adds a new resource record through the API. Add checks the connection and the creator and
' updater signatures, then uses the caller's id or a new GUID, rejecting an id that already
' exists. It validates the object, copies its values into a new ResourceEntity and saves it. If
' that succeeds, any user-defined field XML is saved through ApiLookup. Errors go into the shared
' mCPEx, whose logs are written in Finally, and _oResource is cleared after each call. The class
' also holds a default resource XML template and the starting values for original workgroup,
' approver, title and function fields.
Option Strict Off
Option Explicit On

Imports System.IO
Imports Albezo.GlobalConstants
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.BusinessServices.Resource
Imports Albezo.CommonServices.BO

Partial Public Class ApiResource
    Inherits APIEntityBase
    Implements IResourceBase

    Public Sub New()
        MyBase.New()
        ' mCPEx is created before Initial() runs, so it already exists when Initial and Add use
        ' it.
        mCPEx = New ApiException()
        Initial()
    End Sub

#Region "private parameters "
    Private _mVersion As String = "15.00"
    Private _Entity As CPEntity = CPEntity.Resource
    Private _Deleted As Boolean = False
    ''' <summary>
    ''' Starts at -1, which is not a valid zero-based index.
    ''' </summary>
    Private _ActiveRateIndex As Integer = -1
    Private _bCurrDataLoaded As Boolean = False

    ''' <summary>
    ''' Defaults for a new resource: not licensed, employee type ft, gaps allowed, base currency
    ''' cad, conversiontoday 8, nonworkingday as a seven-character string. It holds a single active
    ''' rate with all amounts zero, and one empty role and one empty feature element.
    ''' </summary>
    Private _ResourceXMLTemplate As String = "<root><resource>" &
       "<bypassmetadatacheck />" &
       "<createdbyid />" &
       "<createdon />" &
       "<updatedbyid />" &
       "<updatedon />" &
       "<resourceid />" &
       "<resourcetype />" &
       "<firstname />" &
       "<middlename />" &
       "<lastname />" &
       "<description />" &
       "<title />" &
       "<titleeffectivedate />" &
       "<userdefinedresourceid />" &
       "<alternatename />" &
       "<sqluserid />" &
       "<ntuserid />" &
       "<licensed>false</licensed>" &
       "<license />" &
       "<employeetype>ft</employeetype>" &
       "<signature />" &
       "<webpassword />" &
       "<allowgaps>true</allowgaps>" &
       "<mailurl />" &
       "<primaryfunction><id /><name /><alternatename /></primaryfunction>" &
       "<primaryfunctioneffectivedate />" &
       "<globalworkgroup><id /><name /><alternatename /></globalworkgroup>" &
       "<workgroup><id /><name /><alternatename /></workgroup>" &
       "<language />" &
       "<basecurrency>cad</basecurrency>" &
       "<industryexperience>0</industryexperience>" &
       "<hiredate />" &
       "<terminationdate />" &
       "<costcenter><id /><name /><alternatename /></costcenter>" &
       "<timeapprover><id /><firstname /><lastname /><name /><alternatename /><userdefinedid /></timeapprover>" &
       "<delegatetimeapprover><id /><firstname /><lastname /><name /><alternatename /><userdefinedid /></delegatetimeapprover>" &
       "<timeapprovaldelegated>false</timeapprovaldelegated>" &
       "<expenseapprover><id /><firstname /><lastname /><name /><alternatename /><userdefinedid /></expenseapprover>" &
       "<delegateexpenseapprover><id /><firstname /><lastname /><name /><alternatename /><userdefinedid /></delegateexpenseapprover>" &
       "<expenseapprovaldelegated>false</expenseapprovaldelegated>" &
       "<reportsto><id /><firstname /><lastname /><name /><alternatename /><userdefinedid /></reportsto>" &
       "<organizationalinfoeffectivedate />" &
       "<address>" &
           "<updatedbyid />" &
           "<updatedon />" &
           "<addressline />" &
           "<city />" &
           "<stateprovince><id /><name /><alternatename /></stateprovince>" &
           "<country><id /><name /><alternatename /></country>" &
           "<location><id /><name /><alternatename /></location>" &
           "<postalcode />" &
           "<resourceid />" &
           "<officephone />" &
           "<officephoneext />" &
           "<homephone />" &
           "<cellphone />" &
           "<pager />" &
           "<fax />" &
           "<email />" &
           "<showcell>false</showcell>" &
           "<showhome>false</showhome>" &
           "<showpager>false</showpager>" &
           "<bypassmetadatacheck />" &
       "</address>" &
       "<payroll>" &
           "<updatedbyid />" &
           "<updatedon />" &
           "<annualtargethours>0</annualtargethours>" &
           "<annualvacationhours />" &
           "<certificationcycle><id /><name /><alternatename /></certificationcycle>" &
           "<certificationhours />" &
           "<earliesttimeentry />" &
           "<firstpayroll />" &
           "<hoursperday />" &
           "<lieucarryover>0</lieucarryover>" &
           "<payrollcycle><id /><name /><alternatename /></payrollcycle>" &
           "<payrollgroup />" &
           "<payrolllagdays>0</payrolllagdays>" &
           "<resourceid />" &
           "<vacationcarryover />" &
           "<nonworkingday>0000000</nonworkingday>" &
           "<conversiontoday>8</conversiontoday>" &
           "<bypassmetadatacheck />" &
       "</payroll>" &
       "<resourcerates>" &
           "<rate>" &
               "<updatedby />" &
               "<updatedon />" &
               "<active>true</active>" &
               "<comments />" &
               "<commentshistory />" &
               "<currency />" &
               "<dailybilling>0</dailybilling>" &
               "<dailycost>0</dailycost>" &
               "<effectivedate />" &
               "<hourlybilling>0</hourlybilling>" &
               "<hourlycost>0</hourlycost>" &
               "<overtimebilling>0</overtimebilling>" &
               "<overtimecost>0</overtimecost>" &
               "<rate1>0</rate1>" &
               "<rate2>0</rate2>" &
               "<rate3>0</rate3>" &
               "<resourcerateid />" &
               "<resource><id /><firstname /><lastname /><name /><alternatename /><userdefinedid /></resource>" &
               "<bypassmetadatacheck />" &
           "</rate>" &
       "</resourcerates>" &
       "<udf />" &
       "<inout>false</inout>" &
       "<inoutmsg />" &
       "<timezone><id /><name /><alternatename /></timezone>" &
       "<exemptfromresrequest>false</exemptfromresrequest>" &
       "<managepersonalportal>false</managepersonalportal>" &
       "<roles><role><id/><name/><alternatename/></role></roles>" &
       "<features><feature><id/><name/><alternatename/></feature></features>" &
       "</resource>" &
       "</root>"

    ''' <summary>
    ''' Name-style originals start as empty strings, and id-style originals (approvers, reports-to,
    ''' primary function) start as _NULLGUID.
    ''' </summary>
    Private _sOrigWorkgroup As String = String.Empty
    Private _sOrigGlobWorkgroup As String = String.Empty
    Private _sOrigTimeApprover As String = _NULLGUID
    Private _sOrigExpenseApprover As String = _NULLGUID
    Private _sOrigDelegateTimeApprover As String = _NULLGUID
    Private _sOrigDelegateExpApprover As String = _NULLGUID
    Private _sOrigMyAltDelegateTimeApprover As String = _NULLGUID
    Private _sOrigMyAltDelegateExpApprover As String = _NULLGUID
    Private _sOrigReportTo As String = _NULLGUID
    Private _sOrigJobTitle As String = String.Empty
    Private _sOrigPrimaryFunction As String = _NULLGUID

#End Region


#Region "implement CP Common Add method"

    ''' <summary>
    ''' add new resource.
    ''' </summary>
    ''' <param name="sId">if provide, then add record with this id. otherwise, generate guid here and return to out parameter</param>
    ''' <returns>0:success, otherwise return error code</returns>
    Public Overrides Function Add(Optional ByRef sId As String = "") As Integer
        ' -9 is returned when an exception occurs before any other code is assigned.
        Dim resultOfAdd As Integer = -9
        ' Created before the Try so that Finally can always dispose it, even when the UDF save is
        ' never reached.
        Dim oLookupApi As New ApiLookup

        Try
            mCPEx.SetSource(New StackFrame())

            InitializeGlobalContext()


            'check connection
            If Not validateConnection() Then
                resultOfAdd = CPERR_CONNECTION_NOT_VALID
                mCPEx.SetError(resultOfAdd)
            End If
            ' If no valid person id is set for the creator or updater, the connection's
            ' AlbezoUserId is used instead.
            If Not COMUtility.IsValidId(CreatedBy.ActionPerson.Id, False) Then
                Me.CreatedBy = New Signature(mCPCon.AlbezoUserId, String.Empty)
            End If
            If Not COMUtility.IsValidId(UpdatedBy.ActionPerson.Id, False) Then
                Me.UpdatedBy = New Signature(mCPCon.AlbezoUserId, "")
            End If

            ' Both action dates are set to Today, overwriting any dates the caller supplied.
            Me.CreatedBy.ActionDate = Today
            Me.UpdatedBy.ActionDate = Today

            Me._Action = CPObjectAction.Create

            ' With a caller-supplied id, the id is assigned and then checked with Exists. A
            ' duplicate returns -1208 through GoTo clean_up, which skips validation and saving;
            ' Finally still writes the logs and disposes the lookup. With an empty sId, a new GUID
            ' string is generated instead.
            If Len(sId) > 0 Then
                If Not COMUtility.IsValidId(sId, False) Then
                    mCPEx.SetError(-7, "[sId]")
                End If
                Me.ResourceId = sId
                If Exists() Then
                    resultOfAdd = -1208
                    mCPEx.SetError(resultOfAdd, "Cannot add, Resource already exists.", False)
                    GoTo clean_up
                End If
            Else
                Me.ResourceId = COMUtility.Guid2String(Guid.NewGuid())
            End If

            ' InitializeOnAdd runs after ResourceId is set and before ValidateMe, so validation
            ' sees the initialized values.
            InitializeOnAdd()

            ' If validation fails and mCPEx already holds an error, that error is thrown to the
            ' outer Catch, which clears sId. Otherwise, a generic -14 error is recorded.
            If Not ValidateMe() Then
                If mCPEx.HasError() Then
                    Throw mCPEx
                Else
                    mCPEx.SetError(-14, "Validation failed. Check logs for details")
                End If
            End If


            ' New Guid(ResourceId) throws if the id string is not in GUID form, and the outer
            ' Catch handles that.
            _oResource = ResourceEntity.NewResource(New Guid(ResourceId))

            ' This must follow NewResource, because it fills the entity that was just created from
            ' this object's properties.
            PopulateResourceEntity()


            If _oResource.IsSavable Then
                Try
                    ' CSLA's Save returns the saved object, so _oResource is reassigned to it. sId
                    ' is written back only after a successful save.
                    _oResource = _oResource.Save

                    resultOfAdd = 0
                    sId = Me.ResourceId

                Catch exp As Csla.DataPortalException
                    resultOfAdd = -1
                    mCPEx.SetError(-1, GetReturnMessage(exp.BusinessException.Message), False)
                Catch exp As Exception
                    resultOfAdd = -1
                    mCPEx.CopyError(exp)
                End Try
            Else
                resultOfAdd = -1
                ' Each broken rule becomes one line, for example "RuleName: X Description: Y", and
                ' the combined text is stored as error -1.
                Dim sb As New System.Text.StringBuilder()
                For Each brkRule As Csla.Rules.BrokenRule In _oResource.GetAllBrokenRules
                    sb.AppendFormat("RuleName: {0} Description: {1}",
                                                        brkRule.RuleName, brkRule.Description)
                    sb.AppendLine()
                Next
                mCPEx.SetError(-1, sb.ToString(), False)
            End If

            '------------------------------------------------------------
            'Save UDF
            '------------------------------------------------------------
            If resultOfAdd = 0 AndAlso _
                Not sxmlUDF Is Nothing AndAlso sxmlUDF.Length > 0 Then

                oLookupApi.CPConnection = mCPCon
                resultOfAdd = oLookupApi.SaveUDF(CPEntity.Resource, ResourceId, sxmlUDF, mCPCon.LoginUser.WorkgroupId, True, BypassMetadataCheck)

                If resultOfAdd = 0 Then
                    mCPEx.SetLogs(CPLogLevelType.CPDebug, ResourceId, "Add Resource [" & Me.Name & "] successfully, new ResourceId:")
                Else
                    mCPEx.SetError(resultOfAdd, "Save UDF failed.", False)
                    mCPEx.SetLogs(CPLogLevelType.CPWarning, "Resource [" & Me.Name & "] has been inserted, but save UDF failed.")
                End If
            End If
            ' Finally still runs before this value reaches the caller.
            Return resultOfAdd
        Catch ex As Exception
            ' On an exception, sId is cleared. A result that was already 0 is changed to -9, so
            ' the caller does not read success after an error. Execution then continues to
            ' clean_up.
            sId = String.Empty
            If resultOfAdd = 0 Then resultOfAdd = -9
            mCPEx.CopyError(ex)
        Finally
            mCPEx.WriteLogs()
            oLookupApi.Dispose()
            ' Clearing the entity means no saved ResourceEntity is kept on this object between
            ' calls.
            _oResource = Nothing
        End Try
clean_up:
        ' Reached through GoTo for a duplicate id, or after the outer Catch has handled an
        ' exception.
        Return resultOfAdd
    End Function

#End Region

End Class
