Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices.DataAccess
Imports Albezo.Base.UIBase.CPMetadataCheck
Imports Albezo.CommonServices.SSO
Imports System.Configuration

Friend Class ApiMetadata
    Inherits APIBase

#Const TRACE = DEBUG
#Const DEBUGMODE = 1
#Region " Constants "
    ''' <summary>
    ''' Each list holds single-quoted names joined by commas, and is pasted directly into SQL IN
    ''' lists. The Opportunity query excludes all four lists and each Opp* query includes one.
    ''' Adding a name here therefore moves that field's rules from Opportunity to the matching
    ''' sub-entity.
    ''' </summary>
    Private Const FIELDS_OPPFIXEDFEE As String = "'FFAmount','FFCapital','FFComments','FFDate','FFDeliverable'"
    Private Const FIELDS_OPPEXPENSE As String = "'ExpBillable','ExpCapital','ExpCategoryId','ExpComments','ExpExpenseDate','ExpExpenseMultiplier','ExpExpenseTypeId','ExpQuantity','ExpUnitCost'"
    Private Const FIELDS_OPPPRODUCT As String = "'ProdAdjCost','ProdAdjPrice','ProdCapital','ProdDate','ProdDesc','ProdDiscount','ProdQty'"
    Private Const FIELDS_OPPSERVICE As String = "'SrvBillingOffice','SrvBillingRole','SrvCapital','SrvComments','SrvDiscount','SrvEndDate','SrvEstTime','SrvFixedFee','SrvFunction','SrvNegBillingRate','SrvNegCostRate','SrvStartDate','Resource'"
#End Region 'End of Constants 

#Region " Class Member Declarations "
    Private mWorkflowEnabled As Boolean
    Private mEntity As CPEntity
#End Region 'End of Class Member Declarations 

#Region " Constructors "
    ''' <summary>
    ''' Every method reports through mCPEx. The helpers work on clones of it.
    ''' </summary>
    Public Sub New()
        mCPEx = New ApiException()
    End Sub
#End Region 'End of Constructors

#Region " Validate Methods "
    ''' -----------------------------------------------------------------------------
    ''' Project	 : AlbezoAPI
    ''' Class	 : ApiMetadata
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This method conducts Project Metadata check according to parameters.
    ''' </summary>
    ''' <param name="iEntity">Albezo entity type.</param>
    ''' <param name="oCPVars">CPVariable data collection.</param>
    ''' <param name="iBypassMeta">CPMetadata check type.</param>
    ''' <param name="iAction">CPAction type(new or update).</param>
    ''' <param name="sEntityId">(optional)Entity Id.</param>
    ''' <param name="oOriCPVars">(optional)Original CPVariable in DB.</param>
    ''' <param name="sSubSQL">(optional)collection of field list.</param>
    ''' <returns>CPLogs </returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function Validate(ByVal iEntity As CPEntity, ByVal oCPVars As CPVariable, ByVal iBypassMeta As CPMetadataCheck, _
                             Optional ByVal iAction As CPObjectAction = CPObjectAction.actionCreateNew, Optional ByVal sEntityId As String = "", _
                             Optional ByVal oOriCPVars As CPVariable = Nothing, Optional ByVal sSubSQL As String = "") As CPLogs

        ' The frame is taken inside Validate, so it describes this method.
        Dim oFrame As StackFrame = New StackFrame()
        Dim lErrorID As Integer
        Dim sOriginalId As String
        Dim oMetas As CPMetadatas
        Dim oCPVarible As CPStructure
        Dim oItem As DictionaryEntry
        Dim oMeta As CPMetadata1
        Dim oLogs As CPLogs

        mCPEx.SetSource(oFrame)
        oFrame = Nothing
        oLogs = New CPLogs

        mCPEx.SetLogs(CPLogLevelType.cpTrace, iEntity, "iEntity:")
        mCPEx.SetLogs(CPLogLevelType.cpTrace, iBypassMeta, "iBypassMeta:")

        ' This is a work around to address a P2 defect 56124
        sOriginalId = ""

        Try
            'check required fields 
            If (iEntity <= 0 Or oCPVars Is Nothing) OrElse oCPVars.Count = 0 Then
                mCPEx.SetError(CPErrorType.cpInputInadequate, "", False, "")
            End If
            ' Updates need sEntityId and the original values. The original values supply the
            ' comparisons in validateField, and sEntityId is passed to the duplicate check.
            If CPObjectAction.actionUpdate = iAction And (sEntityId.Length = 0 Or oOriCPVars Is Nothing) Then
                mCPEx.SetError(CPErrorType.cpInputInadequate, "", False, "")
            End If

            'check connection status
            If Not validateConnection() Then
                mCPEx.SetError(CPErrorType.cpNoInit, "", False, "")
            End If

            ' Project does not currently have efficient bypass, thus we must always
            ' retrieve CPMetadatas from DB.
            If (iBypassMeta <> CPMetadataCheck.metaNoCheck) _
                And (iAction = CPObjectAction.actionCreateNew _
                    Or iAction = CPObjectAction.actionUpdate) Then

                'retrieve metadatas list by entity
                oMetas = getByEntity(iEntity, sSubSQL)
                If Not oMetas Is Nothing AndAlso oMetas.Count > 0 Then

                    'check and set custom properties according to the entity type
                    mWorkflowEnabled = False
                    mEntity = iEntity
                    ' Only these three entities have workflow-controlled fields. In validateField,
                    ' ProposedPhase (cpToken) and Status (request header and opportunity) skip the
                    ' not-editable, locked and length checks while workflow is enabled.
                    If iEntity = CPEntity.cpToken Or iEntity = CPEntity.cpRequestHeader Or iEntity = CPEntity.Opportunity Then

                        'check if workflow is enabled for entity
                        Dim x As Albezo.Workflow.COMAPI.WorkflowAPI
                        x = New Albezo.Workflow.COMAPI.WorkflowAPI(mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString, mCPCon.ServerSettings.CommandTimeOut)
                        If iEntity = CPEntity.cpToken Then
                            ' Only a return value of 1 counts as enabled. cpToken is checked under
                            ' the "Project" workflow.
                            mWorkflowEnabled = IIf(x.IsWorkflowEnabled("Project", mCPCon.AlbezoUserId) = 1, True, False)
                        ElseIf iEntity = CPEntity.Opportunity Then
                            mWorkflowEnabled = IIf(x.IsWorkflowEnabled("Opportunity", mCPCon.AlbezoUserId) = 1, True, False)
                        Else
                            mWorkflowEnabled = IIf(x.IsWorkflowEnabled("Request", mCPCon.AlbezoUserId) = 1, True, False)
                        End If

                        x = Nothing
                    End If

                    'defined metadata to check-loop variable list
                    For Each oItem In oCPVars
                        oCPVarible = oItem.Value
                        If (Not oCPVarible.cpMetadataColumn Is Nothing AndAlso oCPVarible.cpMetadataColumn.Length > 0) Then

                            ' Check to see if this metadata column exists for the Entity or not.
                            If oMetas.Contains(oCPVarible.cpMetadataColumn) Then

                                'get metadata from collection by metadata name
                                oMeta = oMetas(oCPVarible.cpMetadataColumn)

                                ' Planned Resource and Estimate Challenges/Solutions
                                ' do not use the Request.Description field.  As a 
                                ' workaround, we'll ignore this field if this is in fact
                                ' a Request to retrieve the Description per 29016.
                                If (Not iEntity = CPEntity.cpRequestHeader) _
                                    OrElse (Not oCPVars("RequestType").cpValue.id.ToString() = "PR") _
                                    OrElse (Not oCPVarible.cpMetadataColumn.ToString() = "SubCategory") Then

                                    'Validate field
                                    If iAction = CPObjectAction.actionCreateNew Then
                                        ' The only field skipped here is SubCategory on a request
                                        ' header whose RequestType id is "PR". For request
                                        ' headers, oCPVars("RequestType") is read for every field,
                                        ' so it must be present in those submissions.
                                        lErrorID = validateField(oCPVarible, oMeta, iBypassMeta)
                                    Else
                                        ' On update, the original value is looked up by cpAlias,
                                        ' not by metadata column.
                                        lErrorID = validateField(oCPVarible, oMeta, iBypassMeta, oOriCPVars(oCPVarible.cpAlias))
                                    End If

                                    ' A failing field becomes a warning, not an error, so every
                                    ' submitted field is still checked.
                                    If lErrorID <> 0 Then
                                        mCPEx.SetWarnings(lErrorID, "[" & oCPVarible.cpAlias & "]")
                                    End If

                                    ' Check for duplicate field values. Avoid comparison failure on fields where Name is concatenated.
                                    If (oMeta.FieldFormat = CPFieldType.Text Or oMeta.FieldFormat = CPFieldType.Code) _
                                        And oMeta.DuplicateCheck = CPDuplicateType.cpsonError _
                                        AndAlso Not oCPVarible.cpValue.ToString() = "" Then

                                        'Check Duplicate, If duplicate value existable:
                                        lErrorID = checkDuplicate(sOriginalId, iEntity, sEntityId, oCPVarible.cpMetadataColumn, oCPVarible.cpValue.ToString(), False)
                                        If lErrorID <> 0 Then
                                            ' sOriginalId is filled only when the procedure's
                                            ' first table has more than two columns. It then names
                                            ' the value that already exists. Otherwise the warning
                                            ' names the submitted alias.
                                            If sOriginalId.Length > 0 Then
                                                mCPEx.SetWarnings(lErrorID, "Existing field value:" & sOriginalId)
                                            Else
                                                mCPEx.SetWarnings(CPErrorType.cpDupRecord, "Field name:" & oCPVarible.cpAlias)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If 'End of [If (Not oCPVarible.cpMetadataColumn Is Nothing AndAlso oCPVarible.cpMetadataColumn.Length > 0) Then]
                    Next 'End of [For Each oItem In oCPVars]
                Else
                    mCPEx.SetError(CPErrorType.cpNoData, "Retrieve Metadata failed.", False, "")
                End If
            End If 'End of [If (iBypassMeta <> CPMetadataCheck.metaNoCheck)]

            ' Only warnings are returned to the caller. Errors stay on mCPEx and its log. When
            ' there are no warnings, or an exception occurs before this point, the result is an
            ' empty CPLogs, never Nothing.
            If mCPEx.Warnings.Count > 0 Then
                oLogs = mCPEx.Warnings
            End If

        Catch e As Exception
            ' The exception is not rethrown, so Validate still returns oLogs. That object is empty
            ' unless the warnings were already copied.
            mCPEx.CopyError(e, False)
        Finally
            ' Logs are written on every path, whether or not an exception occurred.
            mCPEx.WriteLogs(False)
        End Try

        Return oLogs

    End Function

#End Region 'End of Validate Methods

#Region " Private Methods "


    ''' <summary>
    ''' Default view properties
    ''' </summary>
    ''' <param name="iEntity">Albezo entity type to retrieve.</param>
    ''' <param name="sSubSQL">(optional)collection of field list.</param>
    ''' <returns>Default view properties data.  </returns>
    ''' <remarks></remarks>
    Private Function getByEntity(ByVal iEntity As CPEntity, Optional ByVal sSubSQL As String = "") As CPMetadatas

        Dim oTmpEx As ApiException
        Dim oFrame As StackFrame
        Dim oMetas As CPMetadatas                             'defined metadata collection object
        Dim oMeta As CPMetadata1                               '      metadata object
        Dim strEnity As String
        Dim dsMetadatas As DataSet
        Dim sEntityName As String
        Dim sSQL As String
        Dim oParameters As ArrayList
        Dim oLookup As ApiLookup

        oTmpEx = mCPEx.Clone()

        oFrame = New StackFrame()
        oTmpEx.SetSource(oFrame)
        oFrame = Nothing

        oMetas = New CPMetadatas
        oTmpEx.SetLogs(CPLogLevelType.cpTrace, iEntity, "iEntity:")

        oParameters = New ArrayList
        oLookup = New ApiLookup

        Try
            ' Perform a query on CPMetaData by Entity.
            ' No need to check for ASI Metadata here.
            sEntityName = EntityName(iEntity)
            ' strEnity is the value bound to the @Entity placeholder. Sub-entities override it
            ' with their parent's name because their rules are stored under the parent. For
            ' example, "EngProduct" reads the Entity = 'Engagement' rows whose Field starts with
            ' Prod.
            strEnity = sEntityName

            ' Every query must return the same twelve columns, because the loop below reads them
            ' by name. A query for a new entity must also return UnUsed, using 0 when there is no
            ' TitleDefinition join.
            Select Case sEntityName
                Case "Customer"
                    '26937| Show on Create and Edit is above the tree in Customer common properties
                    'The fields show in Common Properties including 25 user defined system cutsomer such as Code
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                          " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,ISNULL(t.UnUsed,0) AS UnUsed" & _
                          " FROM CPMetaData cm WITH (NOLOCK)" & _
                          " LEFT OUTER JOIN TitleDefinition t WITH (NOLOCK) ON (t.Item = cm.Field)" & _
                          " WHERE Entity = 'Customer' and (left(field, 4) not in ('Code', 'Text') or ( left(field, 4) in ('Code', 'Text') and isnumeric(right(field,1))=0))"
                ' The Code/Text filter keeps fields that start with Code or Text only when their
                ' last character is not a digit. So "CodeName" is kept and "Code3" is dropped.
                Case "Project"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,0 AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " WHERE Entity = ? and (left(field, 4) not in ('Code', 'Text') or ( left(field, 4) in ('Code', 'Text') and isnumeric(right(field,1))=0))"
                Case "Request"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                          " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,0 AS UnUsed" & _
                          " FROM CPMetaData cm WITH (NOLOCK)" & _
                          " WHERE Entity = ? and (left(field, 4) not in ('Code', 'Text') or ( left(field, 4) in ('Code', 'Text') and isnumeric(right(field,1))=0))" & _
                          " AND Field NOT LIKE 'Code%' AND Field NOT LIKE 'Text%' AND TableName <> 'RequestDemand'"

                    '26825| RequestDemand
                    '1) Field value of cpMetadataColumn of RequestDemand item returned by GetAll(RequestDemand) are Request...
                    '2) So cpMetadataColumn should be Resource and Function.
                Case "RequestDemand"
                    strEnity = "Request"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,0 AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " WHERE Entity = ? and (cm.TableName = 'RequestDemand' or cm.Field in ('Resource','Function'))"

                Case "Resource"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,0 AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " WHERE Entity = ? and (left(field, 4) not in ('Code', 'Text') or ( left(field, 4) in ('Code', 'Text') and isnumeric(right(field,1))=0))And cm.Field In ('Name','FirstName','MiddleName','LastName', 'AltName', 'Description','Title','DBLogin','License','AllowGaps','PrimaryFunction','Workgroup','ReportsTo','Currency','HireDate','TerminationDate','CostCenter') OR cm.TableName = 'Resources'"

                Case "ResourceAddress"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,0 AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " WHERE Entity = ? and (left(field, 4) not in ('Code', 'Text') or ( left(field, 4) in ('Code', 'Text') and isnumeric(right(field,1))=0)) And cm.Field In ('Address','City','Province','PostalCode','Country','OfficePh','OfficeExt','HomePh','Cell','Pager','Fax','Email') OR cm.TableName = 'ResourceAddress' "

                Case "ResourceRate"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,0 AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " WHERE Entity = ? and (left(field, 4) not in ('Code', 'Text') or ( left(field, 4) in ('Code', 'Text') and isnumeric(right(field,1))=0)) And cm.Field In ('RateEffDate','Comments','Currency','HrRate','HrCost','DailyRate','OTRate','OTCost','Rate1','Rate2','Rate3') OR cm.TableName = 'ResourceRate' "

                Case "ResourcePayroll"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,0 AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " WHERE Entity = ? and (left(field, 4) not in ('Code', 'Text') or ( left(field, 4) in ('Code', 'Text') and isnumeric(right(field,1))=0)) And cm.Field In ('FullDayHrs','DailyRate','OTRate','OTCost','AnnualHrs','VacHrs','Payrollgroup','PayFreq','PayLag','HireDate','TerminationDate','LieuCarryOver','VacCarryOver') OR cm.TableName = 'ResourcePayroll' "

                Case "Task"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,0 AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " WHERE Entity = ? and (left(field, 4) not in ('Code', 'Text') or ( left(field, 4) in ('Code', 'Text') and isnumeric(right(field,1))=0))"

                Case "TaskAssignment"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,0 AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " WHERE Entity = ? "

                ' Fields with the prefixes Prod, Proj, Supp, BR, FF, RB or RR, and the named
                ' Def/Allow fields, are left out here. The Eng* cases below load those instead.
                Case "Engagement"
                    ' Del 638,639
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,0 AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " WHERE Entity = ? and" & _
                           " (left(field, 4) not in ('Code', 'Text','Prod','Proj','Supp') or ( left(field, 4) in ('Code', 'Text') and isnumeric(right(field,1))=0)) and" & _
                           " (left(field, 2) not in ('BR','FF','RB','RR')) and" & _
                           " field not in ('AllowPrjResourceRequest','AllowReqCodeOver','AllowReqLocOver','AllowTaskResourceRequest','DefBillRole','DefWorkCat','DefWorkCode','DefWorkGrp','DefWorkLoc','FixedFeeId','GrantEdit','ResourceId','RestrictEdit')"

                ' sSubSQL is appended verbatim after "WHERE Entity = ?", so it must begin with its
                ' own " AND ...". When it is empty, every Engagement row is returned.
                Case "EngBillingRate", "EngBillingRateHistory"
                    strEnity = "Engagement"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,0 AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " WHERE Entity = ?  " & _
                           " "
                    sSQL &= sSubSQL


                Case "EngFixedFee", "EngFixedFeeItem"
                    strEnity = "Engagement"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,0 AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " WHERE Entity = ?  " & _
                           " AND Field in('FFBillingAmount','FFBillingDate','FFDeliverable','FFWorkCat','FFWorkCode','FFWorkLoc','FFWorkGrp','FixedFeeId')"

                Case "EngProduct"
                    strEnity = "Engagement"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,0 AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " WHERE Entity = ?  " & _
                           " AND (Field LIKE 'Prod%' OR Field = 'ResourceId')"

                Case "EngProjectedResource"
                    strEnity = "Engagement"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,0 AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " WHERE Entity = ?  " & _
                           " AND Field in('ProjBillingOffice','ProjBillingRole','ProjComments','ProjEstHrs','ProjFunction','ProjResource','ProjStart','ProjFinish')"

                Case "EngRequestBillingRule"
                    strEnity = "Engagement"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,0 AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " WHERE Entity = ?  " & _
                           " AND Field in('RBAvailToEnterprise','RBAvailToGuest','RBBillingRole','RBFixedFee','RBRequestBillingType','RBRequestType','RBSLARequiredToEnterprise','RBSLARequiredToGuest','RBTrackSLA')"

                Case "EngRequestSLA"
                    strEnity = "Engagement"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,0 AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " WHERE Entity = ?  " & _
                           " AND Field like 'Supp%' and Field not in ('SupportDesk','SuppOverride')"

                Case "EngRevRec"
                    strEnity = "Engagement"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,0 AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " WHERE Entity = ? " & _
                           " AND Field LIKE 'RR%'"

                Case "EngWorkCode"
                    strEnity = "Engagement"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,0 AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " WHERE Entity = ?  " & _
                           " AND Field in('DefWorkCat','DefWorkCode','AllowReqCodeOver')"

                Case "EngWorkLocation"
                    strEnity = "Engagement"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,0 AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " WHERE Entity = ?  " & _
                           " AND Field in('DefWorkGrp','DefWorkLoc','AllowReqLocOver')"

                ' The TitleDefinition join key is Entity plus Field. For example, Entity
                ' "Opportunity" with Field "Status" matches Item "OpportunityStatus". Customer
                ' joins on Field alone.
                Case "Contact"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,ISNULL(t.UnUsed,0) AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " LEFT OUTER JOIN TitleDefinition t WITH (NOLOCK) ON (t.Item = cm.Entity+cm.Field)" & _
                           " WHERE Entity = ? ORDER BY cm.Field"

                Case "Opportunity"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                            " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,ISNULL(t.UnUsed,0) AS UnUsed" & _
                            " FROM CPMetaData cm WITH (NOLOCK)" & _
                            " LEFT OUTER JOIN TitleDefinition t WITH (NOLOCK) ON (t.Item = cm.Entity+cm.Field)" & _
                            " WHERE Entity = 'Opportunity' and (left(field, 4) not in ('Code', 'Text') or ( left(field, 4) in ('Code', 'Text') and isnumeric(right(field,1))=0)) and" & _
                            " field not in (" & FIELDS_OPPEXPENSE & ", " & FIELDS_OPPFIXEDFEE & ", " & FIELDS_OPPPRODUCT & ", " & FIELDS_OPPSERVICE & ")"

                Case "OppFixedFee"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,ISNULL(t.UnUsed,0) AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " LEFT OUTER JOIN TitleDefinition t WITH (NOLOCK) ON (t.Item = cm.Entity+cm.Field)" & _
                           " WHERE Entity = 'Opportunity' and (left(field, 4) not in ('Code', 'Text') or ( left(field, 4) in ('Code', 'Text') and isnumeric(right(field,1))=0)) and" & _
                           " field in (" & FIELDS_OPPFIXEDFEE & ")"

                Case "OppProduct"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,ISNULL(t.UnUsed,0) AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " LEFT OUTER JOIN TitleDefinition t WITH (NOLOCK) ON (t.Item = cm.Entity+cm.Field)" & _
                           " WHERE Entity = 'Opportunity' and (left(field, 4) not in ('Code', 'Text') or ( left(field, 4) in ('Code', 'Text') and isnumeric(right(field,1))=0)) and" & _
                           " field in (" & FIELDS_OPPPRODUCT & ")"

                Case "OppService"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,ISNULL(t.UnUsed,0) AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " LEFT OUTER JOIN TitleDefinition t WITH (NOLOCK) ON (t.Item = cm.Entity+cm.Field)" & _
                           " WHERE Entity = 'Opportunity' and (left(field, 4) not in ('Code', 'Text') or ( left(field, 4) in ('Code', 'Text') and isnumeric(right(field,1))=0)) and" & _
                           " field in (" & FIELDS_OPPSERVICE & ")"

                Case "OppExpense"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,ISNULL(t.UnUsed,0) AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " LEFT OUTER JOIN TitleDefinition t WITH (NOLOCK) ON (t.Item = cm.Entity+cm.Field)" & _
                           " WHERE Entity = 'Opportunity' and (left(field, 4) not in ('Code', 'Text') or ( left(field, 4) in ('Code', 'Text') and isnumeric(right(field,1))=0)) and" & _
                           " field in (" & FIELDS_OPPEXPENSE & ")"
                Case "Expense"
                    sSQL = "SELECT cm.Field,cm.SystemMandatory,cm.Mandatory,cm.NotEditable,cm.LockedAfterEntry,cm.Minimum,cm.Maximum,cm.SystemMaximum," & _
                           " cm.DuplicateCheck,cm.FieldFormat,cm.Hidden,ISNULL(t.UnUsed,0) AS UnUsed" & _
                           " FROM CPMetaData cm WITH (NOLOCK)" & _
                           " LEFT OUTER JOIN TitleDefinition t WITH (NOLOCK) ON (t.Item = cm.Entity+cm.Field)" & _
                           " WHERE Entity = 'Expense' and field not in ('Customer', 'Engagement', 'RejReason')"

                ' For an unknown entity the SQL stays empty, an error is logged, and the empty
                ' collection created above is returned.
                Case Else
                    sEntityName = ""
                    sSQL = ""
            End Select

            If Not sEntityName.Length = 0 And Not sSQL.Length = 0 Then
                oParameters.Add(New CPDBParameter("@Entity", DbType.String, strEnity))
                oLookup.CPConnection = mCPCon
                dsMetadatas = oLookup.executeDataSet(sSQL, oParameters, CommandType.Text)
                oParameters.Clear()
                If Not dsMetadatas Is Nothing Then
                    If dsMetadatas.Tables.Count > 0 Then

                        oMetas = New CPMetadatas                                         'create new CPMetadatas object
                        ' The Int16 index limits reading to 32767 rows. A larger result overflows
                        ' into the Catch, and the method returns Nothing.
                        For i As Int16 = 0 To dsMetadatas.Tables(0).Rows.Count - 1

                            oMeta = New CPMetadata1                                       'create new CPMetadata object
                            With oMeta
                                ' ItemName is the key in oMetas and must match the
                                ' cpMetadataColumn of submitted variables.
                                .ItemName = dsMetadatas.Tables(0).Rows(i)("Field").ToString()
                                ' A NULL in DuplicateCheck or FieldFormat throws and ends in the
                                ' Catch.
                                .DuplicateCheck = CType(CInt(dsMetadatas.Tables(0).Rows(i)("DuplicateCheck")), CPDuplicateType)
                                .FieldFormat = CType(CInt(dsMetadatas.Tables(0).Rows(i)("FieldFormat")), CPFieldType)
                                .Hidden = dsMetadatas.Tables(0).Rows(i)("Hidden")
                                .LockedAfterEntry = dsMetadatas.Tables(0).Rows(i)("LockedAfterEntry")
                                ' Handle Mandatory metadata when SystemMandatory is set.
                                If CBool(dsMetadatas.Tables(0).Rows(i)("SystemMandatory")) Or CBool(dsMetadatas.Tables(0).Rows(i)("Mandatory")) Then
                                    .Mandatory = True
                                Else
                                    .Mandatory = False
                                End If
                                ' Handle Maximum metadata when SystemMaximum is set.
                                .Maximum = dsMetadatas.Tables(0).Rows(i)("Maximum")
                                If .Maximum = 0 Then
                                    .Maximum = dsMetadatas.Tables(0).Rows(i)("SystemMaximum")
                                End If
                                ' A Minimum of 0 is treated as no minimum.
                                .Minimum = dsMetadatas.Tables(0).Rows(i)("Minimum")
                                .NotEditable = dsMetadatas.Tables(0).Rows(i)("NotEditable")
                                ' UnUsed is always 0 for entities whose query has no
                                ' TitleDefinition join, so the unused check never fires for them.
                                .UnUsed = dsMetadatas.Tables(0).Rows(i)("UnUsed")
                            End With

                            ' Add CPMetadata object into collection object
                            oMetas.Add(oMeta.ItemName, oMeta)

                        Next
                        dsMetadatas.Dispose()                                            'dispose dataset
                    End If
                End If
            Else
                'wrong subsql string for fields or entity
                oTmpEx.SetError(CPErrorType.cpInputInadequate, "Bad Entity or SQL string.", False, "")
            End If

        Catch e As Exception
            ' Any failure returns Nothing. Validate treats that the same as having no rules and
            ' reports cpNoData.
            oMetas = Nothing
            oTmpEx.CopyError(e, False)
        Finally
            oTmpEx.WriteLogs(False)
            oParameters = Nothing
            ' The lookup is disposed on every path, including failures.
            oLookup.Dispose()
            oMeta = Nothing
            oTmpEx.Dispose()
        End Try

        Return oMetas

    End Function

    ''' <summary>
    ''' Check field metadata setting vs. field setting from client side
    ''' </summary>
    ''' <param name="oField">Process field value property.</param>
    ''' <param name="oMeta">DefaultView field value property.</param>
    ''' <param name="iBypassMeta">Metadata check type.</param>
    ''' <param name="oOriginal">(optional)Field original value property.</param>
    ''' <returns>error ID.</returns>
    ''' <remarks>
    ''' </remarks>
    Private Function validateField(ByVal oField As CPStructure, ByVal oMeta As CPMetadata1, ByVal iBypassMeta As CPMetadataCheck, _
                                   Optional ByVal oOriginal As Object = Nothing) As Integer
        ' Checks run in this order. Mandatory runs in every mode. Only when the field is
        ' ValueAssigned and iBypassMeta is metaNone do the next checks run: hidden or unused, then
        ' the workflow exit, not-editable, locked, and finally length or range. The first Return
        ' wins. A result of 0 means the field passed.
        Dim oTmpEx As ApiException
        Dim bCreateNew As Boolean

        oTmpEx = mCPEx.Clone()
        oTmpEx.SetSource(New StackFrame())

        ' Default values for our check
        Dim strCurrent As String = String.Empty
        ' Empty strings here mean "no value". A field marked IgnoreMetadataCheck returns 0 before
        ' any check.
        Dim strOriginal As String = String.Empty

        ' Field check not relavent
        If oField.IgnoreMetadataCheck = True Then Exit Function

        'CPAction check
        If oOriginal Is Nothing Then bCreateNew = True

        ' Create is inferred from a missing original, not from the action passed to Validate.
        Try
            ' Begin by getting the Current Value
            If Not COMUtility.Empty2Nothing(oField.cpValue, oField.cpDataType, COMUtility.CPRetType.ReturnNothing, "") Is Nothing Then
                ' Identity values are compared by their Id. Other values are compared through
                ' CStr.
                If TypeOf oField.cpValue Is Identity Then
                    strCurrent = CType(oField.cpValue, Identity).Id
                Else
                    strCurrent = CStr(oField.cpValue)
                End If
                COMUtility.IsValidId(strCurrent, True)
            End If

            ' Step Two: Attempt to get the Original (If not CreateNew).
            If Not bCreateNew Then
                ' The original value is read late-bound and interpreted with the current field's
                ' cpDataType.
                If Not COMUtility.Empty2Nothing(oOriginal.cpValue, oField.cpDataType, COMUtility.CPRetType.ReturnNothing, "") Is Nothing Then
                    If TypeOf oOriginal.cpValue Is Identity Then
                        strOriginal = CType(oOriginal.cpValue, Identity).Id
                    Else
                        strOriginal = CStr(oOriginal.cpValue)
                    End If
                    COMUtility.IsValidId(strOriginal, True)
                End If
            End If


            With oMeta

                ' Check to see if the Value is null (item deleted from database).
                If .Mandatory _
                    Then

                    'The procedure checks whether the value is null. If value is null validate returns true, error is set and the function returns cpMandatory
                    If (COMUtility.Empty2Nothing(strCurrent, oField.cpDataType, COMUtility.CPRetType.ReturnNothing, "")) Is Nothing _
                    OrElse (Not COMUtility.IsValidId(strCurrent, False) _
                        And oField.cpDataType = DbType.Object _
                        And strCurrent.Length >= 36) Then

                        Return CPErrorType.cpMandatory

                    ElseIf oField.cpDataType = DbType.Boolean _
                        AndAlso Not CType(strCurrent, Boolean) Then

                        ' This stores cpMandatory without returning. The checks below still run,
                        ' and any Return replaces it. If none returns, or the workflow field exits
                        ' early, the caller gets cpMandatory. A Boolean mandatory field must be
                        ' True, so "False" fails here. Text that cannot convert to Boolean throws
                        ' and ends as cpGeneralError.
                        validateField = CPErrorType.cpMandatory

                    End If
                End If


                ' The value was submitted to change.  Do we allow clients to
                ' attempt updating invalid metadata (hidden, locked and so forth?)
                If oField.ValueAssigned _
                    And iBypassMeta = metaNone Then

                    ' Check to make sure a non-editable or hidden field won't
                    ' change value.
                    If (.UnUsed = True Or .Hidden = True) Then
                        ' Unless it has not changed, raise an error.  However if this
                        ' is a create new situation, NULL or Zero values are expected, Not
                        ' considered to unchanging value.
                        If bCreateNew Then
                            If oField.ValueAssigned = True _
                                Then

                                ' The type of the value will let us know if this needs be validated as NULL or Zero.
                                If Not COMUtility.IsTypeMini(oField.cpValue, oField.cpDataType) Then
                                    ' On create, a hidden or unused field may carry only its
                                    ' type's minimal value.
                                    Return CPErrorType.cpFieldHidden
                                End If
                            End If

                        Else
                            ' For edits, if values have changed then the NULL or Zero issue is irrelavent.
                            ' However the Value is a pure value, not an "Identity" if created from API,
                            ' thus be sure to convert the original value directly into a mini type.
                            If CType(COMUtility.Empty2Nothing(strCurrent, oField.cpDataType, COMUtility.CPRetType.ReturnDataTypeMini, ""), String) <> strOriginal Then
                                Return CPErrorType.cpFieldHidden
                            End If
                        End If

                    End If


                    ' If this is a workflow-enabled field, it cannot be edited.
                    ' 3/24/2010 - Now requires original value to be equal as well.  Larger implementation to follow.
                    If (mWorkflowEnabled _
                        And ((mEntity = CPEntity.cpToken And oField.cpMetadataColumn = "ProposedPhase") _
                        Or (mEntity = CPEntity.cpRequestHeader And oField.cpMetadataColumn = "Status") _
                        Or (mEntity = CPEntity.Opportunity And oField.cpMetadataColumn = "Status"))) _
                            Then
                        'The workflow fields need to be set for albezo to run the WF and create a new transition
                        Exit Function
                    Else

                        ' Check to make sure a non-editable field won't change
                        ' value.
                        If .NotEditable = True Then
                            ' See description of the Hidden check above.
                            If bCreateNew Then
                                ' On create, a not-editable field, like a hidden one, may carry
                                ' only its type's minimal value.
                                If oField.ValueAssigned = True _
                                    Then
                                    If Not COMUtility.IsTypeMini(oField.cpValue, oField.cpDataType) Then
                                        Return CPErrorType.cpFieldNotEditable
                                    End If
                                End If

                            Else
                                If CType(COMUtility.Empty2Nothing(strCurrent, oField.cpDataType, COMUtility.CPRetType.ReturnDataTypeMini, ""), String) <> strOriginal Then
                                    Return CPErrorType.cpFieldNotEditable
                                End If
                            End If

                        End If
                    End If


                    ' Check to see if the value has changed, with a field which is locked
                    ' from further change. If they originally submitted a blank (i.e. user
                    ' did not specify some values, or it was NULL valued in the db), then the current
                    ' new value is completely acceptable, despite being locked.
                    If .LockedAfterEntry _
                        And (Not bCreateNew) _
                        AndAlso StrComp(strCurrent, strOriginal) <> 0 _
                        AndAlso strOriginal.Length > 0 _
                        AndAlso strOriginal <> "{00000000-0000-0000-0000-000000000000}" Then

                        ' Locking applies only on update, and only when an earlier value exists.
                        ' An original that is empty or the all-zero identity counts as never
                        ' entered, so the first real value may still be set. Example: original
                        ' "ABC" to "ABD" fails, while original "" to "ABD" passes.
                        Return CPErrorType.cpFieldLocked
                    End If


                    ' If we are NOT dealing with a boolean value (Yes/No)
                    ' then check Metadata against the Length, or the Value, ProcessFieldProperty
                    ' determining which unit should be used (Len() vs Val()).
                    Select Case .FieldFormat
                        'User-defined Field Value
                        Case CPFieldType.cpfUserDefined

                            ' Do not check anything on a custom field, the control handles everything.

                            'Text or Code Field Value
                        Case CPFieldType.Text, CPFieldType.Code
                            ' Check the Len of the string, making sure it is shorter than either the
                            ' Metadata specified length, or the maximum allowed length from the database.
                            If Len(strCurrent) > 0 Then

                                ' Limits are counted in characters, and 0 means no limit. Example:
                                ' Minimum 3 rejects "ab", and Maximum 10 rejects an 11-character
                                ' value. An empty value skips both checks and is left to the
                                ' mandatory check.
                                If .Minimum <> 0 _
                                    AndAlso strCurrent.Length < .Minimum _
                                    And strCurrent.Length > 0 _
                                    Then

                                    Return CPErrorType.cpFieldTooShort
                                End If

                                If .Maximum <> 0 _
                                    AndAlso strCurrent.Length > .Maximum _
                                    And strCurrent.Length > 0 _
                                    Then

                                    Return CPErrorType.cpFieldTooLong
                                End If
                            End If

                            'Number Field Value
                        Case CPFieldType.Numeric
                            ' If we are dealing with a number, make sure it is of length at least
                            ' equal to the minimum specified (i.e. we would have .000001 for a minimum
                            ' 6 decimal, and a minimum value  2 of 1.00 as well.
                            If Len(strCurrent) > 0 Then

                                ' Numbers are compared by value, not length. Minimum 5 rejects
                                ' "4.5" as too short, and Maximum 100 rejects "100.01" as too
                                ' long. A bound of 0 is treated as unset, so a configured minimum
                                ' of 0 rejects nothing. Text that is not a decimal throws and
                                ' returns cpGeneralError.
                                If .Minimum <> 0 _
                                    AndAlso CType(strCurrent, Decimal) < .Minimum Then

                                    Return CPErrorType.cpFieldTooShort
                                End If

                                If .Maximum <> 0 _
                                    AndAlso CType(strCurrent, Decimal) > .Maximum Then

                                    Return CPErrorType.cpFieldTooLong
                                End If
                            End If
                    End Select
                End If 'End of [If oField.ValueAssigned_
                '              And iBypassMeta = metaNone]
            End With

        Catch e As Exception
            ' Any exception is logged and reported to Validate as cpGeneralError. Validate turns
            ' that into a warning.
            oTmpEx.CopyError(e, False)
            oTmpEx.WriteLogs(False)
            Return CPErrorType.cpGeneralError
        End Try

    End Function

    ''' <summary>
    ''' The method returns 1 when the procedure's first row has code "2", and cpSuccess otherwise,
    ''' including when there are no rows. An empty value returns cpSuccess without calling the
    ''' database.
    ''' </summary>
    Friend Function checkDuplicate(ByRef retMsg As String, ByVal iEntity As CPEntity, ByVal sEntityId As String, _
                                    ByVal sFieldName As String, ByVal sFieldValue As String, _
                                    Optional ByVal bUDFField As Boolean = False) As Integer
        Dim oTmpEx As ApiException
        Dim oFrame As StackFrame
        Dim oParameters As ArrayList
        Dim oLookup As ApiLookup
        Dim oData As DataSet
        Dim sEntity As String

        oTmpEx = mCPEx.Clone()
        oFrame = New StackFrame()
        oTmpEx.SetSource(oFrame)
        oFrame = Nothing

        oTmpEx.SetLogs(CPLogLevelType.cpTrace, iEntity, "iEntity:")
        oTmpEx.SetLogs(CPLogLevelType.cpTrace, sEntityId, "sEntityId")
        oTmpEx.SetLogs(CPLogLevelType.cpTrace, sFieldName, "sFieldName")
        oTmpEx.SetLogs(CPLogLevelType.cpTrace, sFieldValue, "sFieldValue")

        oParameters = New ArrayList
        oLookup = New ApiLookup

        retMsg = ""
        Try
            ' cpNoData is the result if anything fails before the database call is set up.
            checkDuplicate = CPErrorType.cpNoData
            If Len(sFieldValue) = 0 Then
                Return CPErrorType.cpSuccess
            End If

            'add extra single quota to avoid the SQL server error.
            If InStr(sFieldValue, "'") <> 0 Then
                sFieldValue = Replace(sFieldValue, "'", "''")
            End If

            sEntity = EntityName(iEntity)

            ' Since the UDF can duplicate OOTB fields name, therefor the UDF field name will be 'Metaname' instead of 'MetadataColumn'
            If bUDFField Then
                ' This strips the entity name from the front. Example: entity "Project" with field
                ' "ProjectCode1" gives "Code1", since Mid starts at position 8.
                sFieldName = Mid(sFieldName, Len(sEntity) + 1)
            End If

            checkDuplicate = CPErrorType.cpSuccess

            'setup lookup parameters and retrieve information from database
            oLookup.CPConnection = mCPCon

            oParameters.Add(New CPDBParameter("@Entity", DbType.String, sEntity))
            oParameters.Add(New CPDBParameter("@Field", DbType.String, sFieldName))
            oParameters.Add(New CPDBParameter("@FieldValue", DbType.String, sFieldValue))
            oParameters.Add(New CPDBParameter("@EntityId", DbType.String, COMUtility.Empty2Nothing(sEntityId, DbType.UInt16, COMUtility.CPRetType.ReturnDBNull, "")))
            oParameters.Add(New CPDBParameter("@UDFFlag", DbType.Boolean, bUDFField))

            oData = oLookup.executeDataSet("MD_CheckDuplicate", oParameters, CommandType.StoredProcedure)

            '[0] - Error Code 
            '[1] - Field Value if Error Code = 2
            '[2] - Field name if Error Code = 2
            'tables(0)will return the error ID for duplicate check

            If Not oData Is Nothing Then
                If oData.Tables.Count > 0 Then
                    If oData.Tables(0).Rows.Count > 0 Then
                        ' Any code other than "2" counts as no duplicate.
                        If oData.Tables(0).Rows(0)(0).ToString() = "2" Then
                            'setup error mode
                            checkDuplicate = 1
                        End If
                        'set error message
                        If oData.Tables(0).Columns.Count > 2 Then
                            retMsg = oData.Tables(0).Rows(0)("FieldValue").ToString()
                        End If
                    End If
                    oData.Dispose()
                End If

            End If

        Catch e As Exception
            ' The exception is swallowed. The result is cpNoData if it came before the success
            ' value was set. After that point it is cpSuccess, or 1 if the duplicate was already
            ' recorded.
            oTmpEx.CopyError(e, False)
        Finally
            oTmpEx.WriteLogs(False)
            oTmpEx.Dispose()
            'clear parameters
            oParameters = Nothing
            'dispose lookup object
            oLookup.Dispose()
            oData = Nothing
        End Try

    End Function


#End Region 'End of Private Methods

End Class
