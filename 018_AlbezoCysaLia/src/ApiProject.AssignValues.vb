' Maps a project between the business-services ProjectEntity and this API object in both
' directions, and resets the API object to its defaults. assignValues with "IN" copies stored
' entity values into the API properties and split-bill overrides. Any other direction writes back
' only the properties the caller flagged in mCPVars. That write-back also rebuilds the taxation
' XML and applies the engagement's Billable override rule. initial() seeds the defaults that
' assignValues relies on: empty Identity objects, an empty override list, a fresh ApiException,
' and True for AllLocations and AllWorkCodes.
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices

Imports Albezo.CommonServices
Imports Albezo.CommonServices.BO.DataTypes
Imports PC = Albezo.BusinessServices

Imports Csla.Core

Partial Public Class ApiProject
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.IProjectBase
    Implements Albezo.Base.BusinessBase.IProjectWorkCodeLocation

#Region "Declarations--private members"
#End Region

    ''' <summary>
    ''' sDirection is compared case-sensitively with "IN"; every other value, including Nothing or
    ''' "in", takes the client-to-server branch. mProject is passed ByRef, and the outbound branch
    ''' assigns a new ProjectTaxation on the entity when it is new.
    ''' </summary>
    Private Sub assignValues(ByRef mProject As PC.Project.ProjectEntity, ByVal sDirection As String)

        If sDirection = "IN" Then 'Server to Client
            ' When the entity is Nothing, the inbound branch does nothing, so the object keeps
            ' whatever initial() or earlier assignments left in it.
            If Not mProject Is Nothing Then
                ' The taxation flags are stored as numbers: 0 maps to False and any other value
                ' maps to True. So both 1 ("all") and 2 (restricted on an existing project, as
                ' written by the outbound branch) read back as True.
                Me.AllLocations = IIf(mProject.ProjectTaxation.AllLocations = 0, False, True)
                Me.AllowExpenseLocOverride = mProject.ProjectTaxation.AllExpLocOver
                Me.AllowExpenseOveride = mProject.AllowExpenseOveride
                Me.AllowNonProjectLocations = mProject.ProjectTaxation.AllNonProjLoc
                Me.AllowTransfer = mProject.AllowTransfer
                Me.AllWorkCodes = IIf(mProject.ProjectTaxation.AllCode = 0, False, True)
                Me.AlternateName = mProject.AlternateName
                ' Each Identity property is replaced only when Guid2String returns a value.
                ' Otherwise it keeps the empty Identity that initial() created, so callers can
                ' read .Id without a null check.
                If COMUtility.Guid2String(mProject.AltSecondLevelApprovalId.Id.Value) IsNot Nothing Then
                    Me.AltSecondLevelApprover = New Albezo.CommonServices.DataTypes.Identity(COMUtility.Guid2String(mProject.AltSecondLevelApprovalId.Id.Value), mProject.AltSecondLevelApprovalId.Name, mProject.AltSecondLevelApprovalId.AlternateName)
                End If
                Me.AvailToGuest = mProject.AvailToGuest
                Me.BaselineFinish = mProject.BaselineFinish
                Me.BaseLineHours = COMUtility.Empty2DataTypeMini(mProject.BaselineHours, DbType.Double, COMUtility.CPEmptyGuidType.ReturnEmptyString)
                Me.BaselineStart = mProject.BaselineStart
                Me.Billable = mProject.Billable
                If COMUtility.Guid2String(mProject.BillingContactId.Id.Value) IsNot Nothing Then
                    Me.BillingContact = New Albezo.CommonServices.DataTypes.Identity(COMUtility.Guid2String(mProject.BillingContactId.Id.Value), mProject.BillingContactId.Name)
                End If
                Me.CoMgrAddNewTask = mProject.CoMgrAddNewTask
                Me.CoMgrAssignSumTask = mProject.CoMgrAssignSumTask
                Me.CoMgrDeleteTask = mProject.CoMgrDeleteTask
                If COMUtility.Guid2String(mProject.CPProjectType.Id.Value) IsNot Nothing Then
                    Me.CPProjectType = New Albezo.CommonServices.DataTypes.Identity(COMUtility.Guid2String(mProject.CPProjectType.Id.Value), mProject.CPProjectType.Name)
                End If
                ' The audit signature is built only when the creator id is not DBNull. Otherwise
                ' the blank Signature from initial() stays in place. The same pattern applies to
                ' UpdatedBy further down.
                If Not COMUtility.DBNull2Nothing(mProject.CreatedBy.Id) Is Nothing Then
                    Me.CreatedBy = New Albezo.CommonServices.DataTypes.Signature(mProject.CreatedBy.Id.ToString, mProject.CreatedBy.Name, mProject.CreatedBy.AlternateName, COMUtility.DBNull2Nothing(mProject.CreatedOn.Date))
                End If
                Me.Currency = mProject.Currency
                If COMUtility.Guid2String(mProject.CustomerId.Id) IsNot Nothing Then
                    Me.Customer = New Albezo.CommonServices.DataTypes.Identity(COMUtility.Guid2String(mProject.CustomerId.Id), mProject.CustomerId.Name, mProject.CustomerId.AlternateName)
                End If
                Me.Description = mProject.Description
                If COMUtility.Guid2String(mProject.EngagementId.Id) IsNot Nothing Then
                    Me.Engagement = New Albezo.CommonServices.DataTypes.Identity(COMUtility.Guid2String(mProject.EngagementId.Id), mProject.EngagementId.Name, mProject.EngagementId.AlternateName)
                End If
                Me.ExpenseBudget = mProject.ExpenseBudget.Value
                Me.FirstStatus = mProject.FirstStatus
                Me.LabourBudget = mProject.LabourBudget.Value
                Me.MSP_ProjectId = mProject.MSPProjectID
                Me.Name = mProject.Name
                Me.OtherExpenseBudget = mProject.OtherExpenseBudget.Value
                Me.PlannedFinish = mProject.PlannedFinish
                Me.PlannedHours = Convert.ToDouble(mProject.PNDHPlannedUnit)
                Me.PlannedStart = mProject.PlannedStart
                Me.PPWorkspaceId = mProject.PPWorkspaceId
                Me.PPWorkspaceLink = mProject.PPWorkspaceLink
                If COMUtility.Guid2String(mProject.ProjectContactId.Id.Value) IsNot Nothing Then
                    Me.ProjectContact = New Albezo.CommonServices.DataTypes.Identity(COMUtility.Guid2String(mProject.ProjectContactId.Id.Value), mProject.ProjectContactId.Name)
                End If
                ' ProjectId and ProposedPhase are exposed as strings here. The outbound branch
                ' turns ProposedPhase back into a Guid through String2Guid.
                Me.ProjectId = mProject.ProjectId.ToString
                ' The billing office id goes through Guid2String directly with no Nothing check,
                ' so ProjectBillingOfficeId may receive whatever that helper returns for an empty
                ' id.
                Me.ProjectBillingOfficeId = COMUtility.Guid2String(mProject.FPBillingOfficeId)
                If COMUtility.Guid2String(mProject.ManagerId.Id) IsNot Nothing Then
                    Me.ProjectManager = New Albezo.CommonServices.DataTypes.Identity(COMUtility.Guid2String(mProject.ManagerId.Id), mProject.ManagerId.Name, mProject.ManagerId.AlternateName)
                End If
                Me.ProjectPriority = Convert.ToDouble(mProject.ProjectPriority)
                Me.ProjectStatus = mProject.ProjectStatus.Id
                Me.ProjectType = mProject.ProjectType.Id
                Me.ProjectValue = mProject.ProjectValue
                Me.ProposedPhase = mProject.ProposedPhase.ToString
                Me.SecondLevelApproval = mProject.SecondLevelApproval
                If COMUtility.Guid2String(mProject.SecondLevelApprovalId.Id.Value) IsNot Nothing Then
                    Me.SecondLevelApprover = New Albezo.CommonServices.DataTypes.Identity(COMUtility.Guid2String(mProject.SecondLevelApprovalId.Id.Value), mProject.SecondLevelApprovalId.Name, mProject.SecondLevelApprovalId.AlternateName)
                End If
                Me.StatusFrequency = mProject.StatusFrequency
                Me.SubProjectOrder = mProject.SubProjectOrder.Value
                Me.SumMgrAddNewTask = mProject.SumMgrAddNewTask
                Me.SumMgrDeleteTask = mProject.SumMgrDeleteTask
                Me.SumMgrEditTask = mProject.SumMgrEditTask
                If Not COMUtility.DBNull2Nothing(mProject.UpdatedBy.Id) Is Nothing Then
                    Me.UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(mProject.UpdatedBy.Id.ToString, mProject.UpdatedBy.Name, mProject.UpdatedBy.AlternateName, COMUtility.DBNull2Nothing(mProject.UpdatedOn.Date))
                End If
                Me.UserDefinedProjectId = mProject.UserDefinedProjectId
                If COMUtility.Guid2String(mProject.ProjectTaxation.DefaultCode.Id) IsNot Nothing Then
                    Me.WorkCode = New Albezo.CommonServices.DataTypes.Identity(COMUtility.Guid2String(mProject.ProjectTaxation.DefaultCode.Id), mProject.ProjectTaxation.DefaultCode.Name)
                End If
                If COMUtility.Guid2String(mProject.ProjectTaxation.DefaultCodeCategory.Id) IsNot Nothing Then
                    Me.WorkCodeCategory = New Albezo.CommonServices.DataTypes.Identity(COMUtility.Guid2String(mProject.ProjectTaxation.DefaultCodeCategory.Id), mProject.ProjectTaxation.DefaultCodeCategory.Name)
                End If
                If COMUtility.Guid2String(mProject.ProjectTaxation.DefaultLocation.Id) IsNot Nothing Then
                    Me.WorkLocation = New Albezo.CommonServices.DataTypes.Identity(COMUtility.Guid2String(mProject.ProjectTaxation.DefaultLocation.Id), mProject.ProjectTaxation.DefaultLocation.Name)
                End If
                If COMUtility.Guid2String(mProject.ProjectTaxation.DefaultLocationGroup.Id) IsNot Nothing Then
                    Me.WorkLocationGroup = New Albezo.CommonServices.DataTypes.Identity(COMUtility.Guid2String(mProject.ProjectTaxation.DefaultLocationGroup.Id), mProject.ProjectTaxation.DefaultLocationGroup.Name)
                End If
                If COMUtility.Guid2String(mProject.WorkPerformedFor.Id) IsNot Nothing Then
                    Me.WorkPerformedFor = New Albezo.CommonServices.DataTypes.Identity(COMUtility.Guid2String(mProject.WorkPerformedFor.Id), mProject.WorkPerformedFor.Name, mProject.WorkPerformedFor.AlternateName)
                End If
                Me.AllowCreateSubProject = mProject.AllowCreateSubProject
                Me.DisplaySubProject = mProject.DisplaySubProject
                Me.IncludePlannedInRollup = mProject.IncludePlannedInRollup
                Me.InheritProjectManager = mProject.InheritProjectManager

                ' Split-bill overrides are converted only when the collection exists and has at
                ' least one entry.
                If Not mProject.SplitBillOverrides Is Nothing AndAlso mProject.SplitBillOverrides.Count > 0 Then
                    For Each splitBill As PC.Project.ProjectSplitBillOverrideEntity In mProject.SplitBillOverrides

                        ' Each stored override becomes one ApiProjectSplitBillOverride. It is
                        ' added to ProjectSplitBillOverrides, which initial() creates as an empty
                        ' list; this loop does not clear the list first.
                        Dim splitOverride As Albezo.CysaLia.ApiProjectSplitBillOverride = New ApiProjectSplitBillOverride()
                        With splitOverride
                            .SplitEngagementId = COMUtility.ValidatedId(splitBill.SplitEngagementId.ToString, False, False)
                            ' The Project identity reuses the parent project's Name and
                            ' AlternateName, because the override entity only supplies the project
                            ' id.
                            .Project = New Albezo.CommonServices.DataTypes.Identity(splitBill.ProjectId.ToString, mProject.Name, mProject.AlternateName)
                            .Customer = New Albezo.CommonServices.DataTypes.Identity(splitBill.CustomerId.ToString, splitBill.CustomerId.Name, splitBill.CustomerId.AlternateName)
                            .MainContact = New Albezo.CommonServices.DataTypes.Identity(splitBill.MainContactId.ToString, splitBill.MainContactId.Name)
                            .MainEngagement = New Albezo.CommonServices.DataTypes.Identity(splitBill.MainEngagementId.ToString, splitBill.MainEngagementName, splitBill.MainEngagementAlternateName)
                            .Percentage = splitBill.Percentage
                            ' Overrides loaded from storage are marked as not deleted.
                            .Deleted = False

                            If COMUtility.DBNull2Nothing(splitBill.CreatedBy.Id) IsNot Nothing Then
                                .CreatedBy = New Albezo.CommonServices.DataTypes.Signature(splitBill.CreatedBy.Id.ToString, splitBill.CreatedBy.Name, splitBill.CreatedBy.AlternateName, COMUtility.DBNull2Nothing(splitBill.CreatedOn.Date))
                            End If
                            If COMUtility.DBNull2Nothing(splitBill.UpdatedBy.Id) IsNot Nothing Then
                                .UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(splitBill.UpdatedBy.Id.ToString, splitBill.UpdatedBy.Name, splitBill.UpdatedBy.AlternateName, COMUtility.DBNull2Nothing(splitBill.UpdatedOn.Date))
                            End If
                        End With
                        If Not splitOverride Is Nothing Then
                            ProjectSplitBillOverrides.Add(splitOverride)
                        End If
                    Next
                End If
            End If
        Else 'Client to Server
            ' A new entity gets a fresh taxation item before anything is written to it, so the
            ' With block below always works on a taxation object that belongs to this save.
            If mProject.IsNew Then
                mProject.ProjectTaxation = mProject.NewProjectTaxationItem()
            End If

            With mProject.ProjectTaxation
                ' The restricted value differs by state: a new project uses 0 and an existing
                ' project uses 2, while 1 means "all" in both cases. A flag the caller did not
                ' send leaves the stored value untouched.
                If mProject.IsNew Then
                    If Me.mCPVars.HasValue("AllWorkCodes") Then
                        If Me.AllWorkCodes Then
                            .AllCode = 1
                        Else
                            .AllCode = 0
                        End If
                    End If
                    If Me.mCPVars.HasValue("AllLocations") Then
                        If Me.AllLocations Then
                            .AllLocations = 1
                        Else
                            .AllLocations = 0
                        End If
                    End If
                Else
                    If Me.mCPVars.HasValue("AllWorkCodes") Then
                        If Me.AllWorkCodes Then
                            .AllCode = 1
                        Else
                            .AllCode = 2
                        End If
                    End If
                    If Me.mCPVars.HasValue("AllLocations") Then
                        If Me.AllLocations Then
                            .AllLocations = 1
                        Else
                            .AllLocations = 2
                        End If
                    End If
                End If

                ' The expense-location override and the non-project-location flag are copied for
                ' both new and existing projects, but only when the caller supplied them.
                If Me.mCPVars.HasValue("AllowExpenseLocOverride") Then
                    .AllExpLocOver = Me.AllowExpenseLocOverride
                End If
                If Me.mCPVars.HasValue("AllowNonProjectLocations") Then
                    .AllNonProjLoc = Me.AllowNonProjectLocations
                End If
                ' Default code, category, location and group are replaced with new IdentityFields
                ' built from the Id strings. Only the Id is converted; names are not carried over.
                If Me.mCPVars.HasValue("WorkCode") Then .DefaultCode = New IdentityField(Of Guid)(COMUtility.String2Guid(Me.WorkCode.Id, False))
                If Me.mCPVars.HasValue("WorkCodeCategory") Then .DefaultCodeCategory = New IdentityField(Of Guid)(COMUtility.String2Guid(Me.WorkCodeCategory.Id, False))
                If Me.mCPVars.HasValue("WorkLocation") Then .DefaultLocation = New IdentityField(Of Guid)(COMUtility.String2Guid(Me.WorkLocation.Id, False))
                If Me.mCPVars.HasValue("WorkLocationGroup") Then .DefaultLocationGroup = New IdentityField(Of Guid)(COMUtility.String2Guid(Me.WorkLocationGroup.Id, False))

                ' The taxation XML is rebuilt on every save. It starts with the opening tag and
                ' gets at most one location entry and one work-code entry.
                .Xml = "<taxs>"
                If mProject.IsNew Then
                    ' Example for a new project with AllLocations False and AllWorkCodes True:
                    ' .AllLocations is 0 and .AllCode is 1. The XML becomes "<taxs><tax type='l'
                    ' parentid='{group id}' codeid='{location id}'/></taxs>", with LocationChanged
                    ' True and CodeChanged False. The ids are concatenated as-is from the Identity
                    ' objects.
                    If .AllLocations = 0 Then
                        .Xml = .Xml & "<tax type='l' parentid='" & Me.WorkLocationGroup.Id & "' codeid='" & Me.WorkLocation.Id & "'/>"
                        .LocationChanged = True
                    Else
                        .LocationChanged = False
                    End If

                    If .AllCode = 0 Then
                        .Xml = .Xml & "<tax type='w' parentid='" & Me.WorkCodeCategory.Id & "' codeid='" & Me.WorkCode.Id & "'/>"
                        .CodeChanged = True
                    Else
                        .CodeChanged = False
                    End If
                Else
                    ' ProjectTaxationExists is called once each for "l" and "w" before the checks.
                    ' The results are kept in the _bPro fields, so they remain available after
                    ' this method returns.
                    _bProLocationExists = ProjectTaxationExists("l")
                    _bProWorkCodeExists = ProjectTaxationExists("w")
                    ' For an existing project, only value 2 triggers the change logic. An "li"
                    ' entry is appended only when no location taxation exists yet, but
                    ' LocationChanged is set True either way. A stored 0 or 1 leaves it False.
                    If .AllLocations = 2 Then
                        If _bProLocationExists = False Then
                            .Xml = .Xml & "<tax type='li' parentid='" & Me.WorkLocationGroup.Id & "' codeid='" & Me.WorkLocation.Id & "'/>"
                        End If
                        .LocationChanged = True
                    Else
                        .LocationChanged = False
                    End If

                    ' The work-code side mirrors the location side, using "wi" entries and the "w"
                    ' existence check.
                    If .AllCode = 2 Then
                        If _bProWorkCodeExists = False Then
                            .Xml = .Xml & "<tax type='wi' parentid='" & Me.WorkCodeCategory.Id & "' codeid='" & Me.WorkCode.Id & "'/>"
                        End If

                        .CodeChanged = True
                    Else
                        .CodeChanged = False
                    End If


                End If

                ' .Xml always starts with "<taxs>" at this point, so the closing tag is always
                ' appended.
                If Not .Xml = String.Empty Then .Xml = .Xml & "</taxs>"
            End With

            ' The remaining entity fields follow the same rule as above: a property is written
            ' only when mCPVars reports the caller supplied it, so omitted fields keep their
            ' stored values on updates.
            With mProject

                If Me.mCPVars.HasValue("AllowExpenseOveride") Then .AllowExpenseOveride = Me.AllowExpenseOveride
                If Me.mCPVars.HasValue("AllowTransfer") Then .AllowTransfer = Me.AllowTransfer
                If Me.mCPVars.HasValue("AlternateName") Then .AlternateName = Me.AlternateName
                If Me.mCPVars.HasValue("AltSecondLevelApprover") Then .AltSecondLevelApprovalId = New IdentityField(Of Guid?)(COMUtility.String2Guid(Me.AltSecondLevelApprover.Id, False))
                If Me.mCPVars.HasValue("AvailToGuest") Then .AvailToGuest = Me.AvailToGuest


                ' Check if the Allow project managers to override the Billable status flag is checked for the Engagement set.
                ' If it's not, then logs a warning on create operations.
                Dim dtEngRec As New DataSet
                ' The billable rule is looked up with Me.Engagement.Id, meaning the engagement the
                ' caller sent. This happens before EngagementId on the entity is updated further
                ' down. Only the first row of the first table is read.
                dtEngRec = Me.GetEngBillableFields(Me.Engagement.Id)
                If Not dtEngRec Is Nothing Then
                    If dtEngRec.Tables(0).Rows.Count > 0 Then
                        Dim bAllowOverride As Boolean
                        Dim bDefaultStatus As Boolean

                        bAllowOverride = dtEngRec.Tables(0).Rows(0)("AllowProjectOveride")
                        bDefaultStatus = dtEngRec.Tables(0).Rows(0)("Billable")
                        ' When the engagement allows project managers to override, the caller's
                        ' Billable is used if it was sent. When it does not, only create actions
                        ' are affected: the engagement's default Billable is forced and a warning
                        ' is logged. On update, Billable is left unchanged, even if supplied.
                        If bAllowOverride Then
                            If Me.mCPVars.HasValue("Billable") Then .Billable = Me.Billable
                        Else
                            If Me.mAction = Base.BusinessBase.CPObjectAction.CPCreate Then
                                Dim exApi As ApiException
                                ' The warning is raised on a clone of mCPEx, which initial()
                                ' creates. It is logged with WriteLogs(False) and disposed, so the
                                ' save continues rather than failing.
                                exApi = Me.mCPEx.Clone
                                exApi.SetSource(New StackFrame())

                                .Billable = bDefaultStatus
                                exApi.SetWarnings("Billable cannot be set as Allow project managers to override the Billable status on the Engagement is false")
                                exApi.WriteLogs(False)
                                exApi.Dispose()
                            End If
                        End If
                    Else
                        ' With no engagement row, or no DataSet at all, there is no engagement
                        ' rule to enforce, so the caller's Billable is applied when it was
                        ' supplied.
                        If Me.mCPVars.HasValue("Billable") Then .Billable = Me.Billable
                    End If
                Else
                    If Me.mCPVars.HasValue("Billable") Then .Billable = Me.Billable
                End If

                If Me.mCPVars.HasValue("BillingContact") Then .BillingContactId = New IdentityField(Of Guid?)(COMUtility.String2Guid(Me.BillingContact.Id, False))
                If Me.mCPVars.HasValue("CPProjectType") Then .CPProjectType = New IdentityField(Of Guid?)(COMUtility.String2Guid(Me.CPProjectType.Id, False))
                If Me.mCPVars.HasValue("Currency") Then .Currency = Me.Currency
                If Me.mCPVars.HasValue("Customer") Then .CustomerId = New IdentityField(Of Guid)(COMUtility.String2Guid(Me.Customer.Id, False))
                If Me.mCPVars.HasValue("Description") Then .Description = Me.Description
                If Me.mCPVars.HasValue("Engagement") Then .EngagementId = New IdentityField(Of Guid)(COMUtility.String2Guid(Me.Engagement.Id, False))
                If Me.mCPVars.HasValue("ExpenseBudget") Then .ExpenseBudget = Me.ExpenseBudget
                ' Dates equal to Date.MinValue are treated as not set and are never written, even
                ' when flagged. The same applies to PlannedFinish and PlannedStart below.
                If Me.mCPVars.HasValue("FirstStatus") AndAlso Me.FirstStatus > Date.MinValue Then
                    .FirstStatus = Me.FirstStatus
                End If
                If Me.mCPVars.HasValue("LabourBudget") Then .LabourBudget = Me.LabourBudget
                If Me.mCPVars.HasValue("MSP_ProjectId") Then .MSPProjectID = Me.MSP_ProjectId
                If Me.mCPVars.HasValue("Name") Then .Name = Me.Name
                If Me.mCPVars.HasValue("OtherExpenseBudget") Then .OtherExpenseBudget = Me.OtherExpenseBudget
                If Me.mCPVars.HasValue("PlannedFinish") AndAlso Me.PlannedFinish > Date.MinValue Then
                    .PlannedFinish = Me.PlannedFinish
                End If
                If Me.mCPVars.HasValue("PlannedStart") AndAlso Me.PlannedStart > Date.MinValue Then
                    .PlannedStart = Me.PlannedStart
                End If
                If Me.mCPVars.HasValue("PlannedHours") Then .PNDHPlannedUnit = Me.PlannedHours
                If Me.mCPVars.HasValue("PPWorkspaceId") Then .PPWorkspaceId = Me.PPWorkspaceId
                If Me.mCPVars.HasValue("PPWorkspaceLink") Then .PPWorkspaceLink = Me.PPWorkspaceLink
                If Me.mCPVars.HasValue("ProjectManager") Then .ManagerId = New IdentityField(Of Guid)(COMUtility.String2Guid(Me.ProjectManager.Id, False))
                If Me.mCPVars.HasValue("ProjectContact") Then .ProjectContactId = New IdentityField(Of Guid?)(COMUtility.String2Guid(Me.ProjectContact.Id, False))
                ' When the caller omits ProjectPriority on a new project, 500 is written; updates
                ' keep any stored priority.
                If Me.mCPVars.HasValue("ProjectPriority") Then
                    ' A supplied priority passes through Empty2Nothing as a Single, with
                    ' ReturnNothing chosen as the option for empty values.
                    .ProjectPriority = COMUtility.Empty2Nothing(Me.ProjectPriority, DbType.Single, COMUtility.CPRetType.ReturnNothing, "")
                ElseIf mProject.IsNew Then
                    .ProjectPriority = 500
                End If
                ' ProjectStatus and ProjectType are sent as string-keyed IdentityFields built from
                ' the plain id values the inbound branch read from .Id.
                If Me.mCPVars.HasValue("ProjectStatus") Then .ProjectStatus = New IdentityField(Of String)(Me.ProjectStatus)
                If Me.mCPVars.HasValue("ProjectType") Then .ProjectType = New IdentityField(Of String)(Me.ProjectType)
                If Me.mCPVars.HasValue("ProjectValue") Then .ProjectValue = Me.ProjectValue
                ' ProposedPhase is held as a plain string, so it is converted directly rather than
                ' through an Identity's Id.
                If Me.mCPVars.HasValue("ProposedPhase") Then .ProposedPhase = New IdentityField(Of Guid?)(COMUtility.String2Guid(Me.ProposedPhase, False))
                If Me.mCPVars.HasValue("SecondLevelApproval") Then .SecondLevelApproval = Me.SecondLevelApproval
                If Me.mCPVars.HasValue("SecondLevelApprover") Then .SecondLevelApprovalId = New IdentityField(Of Guid?)(COMUtility.String2Guid(Me.SecondLevelApprover.Id, False))
                If Me.mCPVars.HasValue("StatusFrequency") Then .StatusFrequency = Me.StatusFrequency
                If Me.mCPVars.HasValue("SubprojectOrder") Then .SubProjectOrder = Me.SubProjectOrder
                If Me.mCPVars.HasValue("UserDefinedProjectId") Then .UserDefinedProjectId = Me.UserDefinedProjectId
                If Me.mCPVars.HasValue("WorkPerformedFor") Then .WorkPerformedFor = New IdentityField(Of Guid)(COMUtility.String2Guid(Me.WorkPerformedFor.Id, False))
                If Me.mCPVars.HasValue("CoMgrAddNewTask") Then .CoMgrAddNewTask = Me.CoMgrAddNewTask
                If Me.mCPVars.HasValue("CoMgrAssignSumTask") Then .CoMgrAssignSumTask = Me.CoMgrAssignSumTask
                If Me.mCPVars.HasValue("CoMgrDeleteTask") Then .CoMgrDeleteTask = Me.CoMgrDeleteTask
                If Me.mCPVars.HasValue("SumMgrAddNewTask") Then .SumMgrAddNewTask = Me.SumMgrAddNewTask
                If Me.mCPVars.HasValue("SumMgrDeleteTask") Then .SumMgrDeleteTask = Me.SumMgrDeleteTask
                If Me.mCPVars.HasValue("SumMgrEditTask") Then .SumMgrEditTask = Me.SumMgrEditTask
                If Me.mCPVars.HasValue("AllowCreateSubProject") Then .AllowCreateSubProject = Me.AllowCreateSubProject
                If Me.mCPVars.HasValue("IncludePlannedInRollup") Then .IncludePlannedInRollup = Me.IncludePlannedInRollup
                If Me.mCPVars.HasValue("DisplaySubProject") Then .DisplaySubProject = Me.DisplaySubProject
                If Me.mCPVars.HasValue("InheritProjectManager") Then .InheritProjectManager = Me.InheritProjectManager
                ' The billing office id is converted to a Guid and assigned without an
                ' IdentityField wrapper, matching the inbound read of FPBillingOfficeId.
                If Me.mCPVars.HasValue("ProjectBillingOfficeId") Then .FPBillingOfficeId = COMUtility.String2Guid(Me.ProjectBillingOfficeId, False)

            End With
        End If

    End Sub

    ''' <summary>
    ''' initial() resets the object to the defaults assignValues expects. It gives every
    ''' Identity-typed property an empty instance so both directions can read .Id safely. It also
    ''' gives the override list an empty collection for the inbound loop to add to, and a fresh
    ''' ApiException for cloning warnings.
    ''' </summary>
    Protected Overrides Sub initial()
        ' The base reset runs first, so the assignments below take precedence over anything it
        ' sets.
        MyBase.initial()
        mCPEx = New ApiException
        _sxmlUDF = String.Empty
        Me.ProjectId = String.Empty
        _CreatedBy = New Albezo.CommonServices.DataTypes.Signature
        _UpdatedBy = New Albezo.CommonServices.DataTypes.Signature

        setMetadataFields()

        _BypassWorkflow = False

        ' Both flags start True, which the outbound branch turns into taxation code 1 ("all") when
        ' the caller sends them. Unless loaded or set otherwise, a project is unrestricted by
        ' location and work code.
        Me.AllLocations = True
        Me.AllWorkCodes = True

        ' _dsOrigWorkflow starts as an empty DataSet rather than Nothing, and _lookup gets a new
        ' ApiLookup.
        _dsOrigWorkflow = New DataSet

        Me.ProjectSplitBillOverrides = New List(Of ApiProjectSplitBillOverride)

        _lookup = New ApiLookup

        ' The empty Identity objects set here are what the outbound XML builder and the Billable
        ' lookup read when the caller never supplied those properties.
        Me.AltSecondLevelApprover = New Albezo.CommonServices.DataTypes.Identity
        Me.BillingContact = New Albezo.CommonServices.DataTypes.Identity
        Me.Customer = New Albezo.CommonServices.DataTypes.Identity
        Me.Engagement = New Albezo.CommonServices.DataTypes.Identity
        Me.ProjectContact = New Albezo.CommonServices.DataTypes.Identity
        Me.ProjectManager = New Albezo.CommonServices.DataTypes.Identity
        Me.SecondLevelApprover = New Albezo.CommonServices.DataTypes.Identity
        Me.WorkCode = New Albezo.CommonServices.DataTypes.Identity
        Me.WorkCodeCategory = New Albezo.CommonServices.DataTypes.Identity
        Me.WorkLocation = New Albezo.CommonServices.DataTypes.Identity
        Me.WorkLocationGroup = New Albezo.CommonServices.DataTypes.Identity
        Me.WorkPerformedFor = New Albezo.CommonServices.DataTypes.Identity
        Me.CPProjectType = New Albezo.CommonServices.DataTypes.Identity
        Me.ProposedPhase = String.Empty
        Me.AlternateName = String.Empty

    End Sub

End Class
