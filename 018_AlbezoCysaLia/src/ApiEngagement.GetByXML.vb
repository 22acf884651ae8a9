Option Strict Off
Option Explicit On

Imports System.EnterpriseServices
Imports System.Xml
Imports System.Xml.Linq
Imports Albezo.Base.BusinessBase
Partial Public Class ApiEngagement
	Inherits APIEntityBase
	Implements Albezo.Base.BusinessBase.IEngagementBase


    ''' <summary>
    ''' Loads one engagement through a fresh ApiEngagement and writes its values into an XML
    ''' template, returning the filled XML. Both parameters are optional: an empty sXML uses the
    ''' default structure, and an empty sEngagementId takes the id from the template or this
    ''' instance. Errors and warnings go to mCPEx and are logged before returning.
    ''' </summary>
    Public Function GetByXML(Optional ByVal sXML As String = "", Optional ByVal sEngagementId As String = "") As String Implements IEngagementBase.GetByXML
        ' xPlaceHolder holds the parsed template root for the whole method and is the tree that is
        ' filled and serialized. xProperty is the loop variable for each direct child of the
        ' engagement element.
        Dim xPlaceHolder, xProperty As XElement
        ' oChildren holds the nested elements of the current property. The reference Cases below
        ' read it, and the collection Cases re-find their element from the root instead.
        Dim oChildren As IEnumerable = Nothing
        ' The frame is taken here so that SetSource records this method as the source of any later
        ' warning or error.
        Dim stackFrame As New StackFrame
        ' Errors are gathered in a clone and merged into mCPEx only in Finally. A failure partway
        ' through therefore still reaches the shared object exactly once.
        Dim cpEx As ApiException = mCPEx.Clone
        ' The engagement is loaded into this separate object. The field values written below come
        ' from cpEng. This instance is read only for its connection and, as a last resort, its
        ' EngagementId.
        Dim cpEng As ApiEngagement = New ApiEngagement

        ' sOldEngId starts as an empty string rather than Nothing, so its Length can be read
        ' safely even before either branch below assigns it.
        Dim sOldEngId As String = String.Empty
        ' iRetVal ends up holding either the -7 missing-id warning code or the code GetById
        ' returns. Zero is the only value that leads to the fill loop.
        Dim iRetVal As Integer = 0
        ' sNewXML keeps the caller's original text until the fill loop completes. Every path that
        ' stops earlier, or that fails, returns the input unchanged.
        Dim sNewXML As String = sXML

        ' Every step from here on runs inside the Try. A failure in any of them leaves sNewXML at
        ' its initial value and is recorded in cpEx rather than thrown to the caller.
        Try
            ' The frame is released right after being recorded; it is not used again.
            cpEx.SetSource(stackFrame)
            stackFrame = Nothing

            ' An empty template is replaced by the default structure. sNewXML keeps the empty
            ' string, so a failure still returns empty.
            If sXML = String.Empty Then
                ' The default structure then decides which fields get filled, because only
                ' elements present in the template are written. A caller who wants fewer fields
                ' must pass a smaller template.
                sXML = GetXMLStructure()
            End If

            ' The text is cleaned before parsing. XElement.Parse raises an exception on malformed
            ' XML, which lands in the Catch block with nothing filled.
            xPlaceHolder = XElement.Parse(COMUtility.CleanXMLString(sXML))

            ' The id is resolved in this order: the sEngagementId argument, then the engagementid
            ' text inside the template, then this instance's EngagementId property.
            If sEngagementId = String.Empty Then ' It is not given from parameter list.
                ' The template must contain engagement and engagementid. If either is missing,
                ' Element returns Nothing, reading Value raises an exception, and the Catch block
                ' records it.
                sOldEngId = xPlaceHolder.Element("engagement").Element("engagementid").Value ' Get from xml
            Else
                ' VB string equality treats Nothing as equal to String.Empty, so a Nothing
                ' argument takes the template path above. Only a non-empty argument reaches this
                ' branch. For example, sEngagementId "E1" makes sOldEngId "E1", and the template's
                ' engagementid text is ignored.
                sOldEngId = sEngagementId
                COMUtility.IsValidId(sOldEngId, False)
            End If

            ' The instance id is used only as a last resort, after both the argument and the
            ' template gave an empty string.
            If (sOldEngId.Length = 0) AndAlso (EngagementId IsNot Nothing) Then
                sOldEngId = EngagementId ' use original setting
            End If

            ' -7 is the warning code used for a missing id. Exit Try still runs Finally, so the
            ' warning is copied to mCPEx and logged, and the unchanged input is returned.
            If sOldEngId.Length = 0 Then
                ' Example: argument empty, template engagementid text empty and EngagementId
                ' Nothing leave sOldEngId at length 0, so this branch sets -7 and no lookup is
                ' made.
                iRetVal = -7
                ' SetWarnings records a warning rather than an error. The Finally block still
                ' merges and logs it, and the caller gets back its own text.
                cpEx.SetWarnings(iRetVal, "Invalid or missing parameter: sEngagementId")
                Exit Try
            End If

            'instantiate the engagement object and set the connection
            cpEng.CPConnection = mCPCon

            ' The connection is assigned just before this call, so the lookup runs on the
            ' connection this instance holds. The integer result decides between filling and
            ' recording an error.
            iRetVal = cpEng.GetById(sOldEngId)

            ' Zero from GetById is the only value that fills the template. Any other code,
            ' negative or positive, falls to the Else branch below.
            If iRetVal = 0 Then

                ' If engagement has no child elements, nothing is serialized and the input string
                ' is returned as it was passed, not in its cleaned or re-formatted form.
                If xPlaceHolder.Element("engagement").HasElements Then
                    ' Only elements already present in the template are filled, so the template
                    ' decides which fields come back. Names here are matched against
                    ' xProperty.Name exactly and case-sensitively, without a namespace. An element
                    ' named "Name" or one in a namespace matches no Case and is left untouched.
                    For Each xProperty In xPlaceHolder.Element("engagement").Elements
                        ' oChildren is reset for every element. A leaf element gets Nothing, so
                        ' the nested cases below do nothing when the template gives a reference as
                        ' a plain value.
                        If xProperty.HasElements Then
                            oChildren = xProperty.Elements
                        Else
                            oChildren = Nothing
                        End If
                        ' Each property element is handled by at most one Case. An element whose
                        ' name matches no Case keeps its template text, children and attributes.
                        Select Case xProperty.Name
                            Case "action"
                                ' action is always written as "9", whatever the template held,
                                ' regardless of the loaded engagement.
                                xProperty.Value = CStr(CByte(9))

                            ' The Deleted value is converted with its own ToString and is always
                            ' written, so the template text for deleted is always replaced.
                            Case "deleted"
                                xProperty.Value = cpEng.Deleted.ToString
                            Case "createdbyid"
                                ' The creator id and date are written without the validity checks
                                ' used for the updater fields. Whatever the loaded object holds
                                ' replaces the template text.
                                xProperty.Value = cpEng.CreatedBy.ActionPerson.Id

                            Case "createdon"
                                ' Under Option Strict Off the Date is converted to text with the
                                ' current thread culture. The same value can therefore come out in
                                ' different formats on different servers.
                                xProperty.Value = cpEng.CreatedBy.ActionDate

                            Case "updatedbyid"
                                ' The updater is written only when it is a valid id. An engagement
                                ' that was never updated keeps the template text.
                                If COMUtility.IsValidId(cpEng.UpdatedBy.ActionPerson.Id, False) Then
                                    xProperty.Value = cpEng.UpdatedBy.ActionPerson.Id
                                End If
                            Case "updatedon"
                                ' IsDate accepts a value that is, or converts to, a date. The
                                ' inner test then filters out the unset value.
                                If IsDate(cpEng.UpdatedBy.ActionDate) Then
                                    ' A date not later than Date.MinValue counts as unset and
                                    ' leaves the element unchanged. The same rule applies to the
                                    ' other date fields below.
                                    If cpEng.UpdatedBy.ActionDate > Date.MinValue Then
                                        ' The value is written with the same culture-dependent
                                        ' Date-to-text conversion as createdon.
                                        xProperty.Value = cpEng.UpdatedBy.ActionDate
                                    End If
                                End If

                            Case "engagementid"
                                ' A blank EngagementId on the loaded object leaves the template's
                                ' engagementid text in place. That text may be the very id used
                                ' for the lookup when no argument was given.
                                If cpEng.EngagementId <> String.Empty Then
                                    xProperty.Value = cpEng.EngagementId
                                End If

                            ' Reference fields are nested elements whose id, name and
                            ' alternatename children are filled separately. Each child is written
                            ' only when its own test passes, so a valid id can sit next to a
                            ' template name.
                            Case "additionalcontact"
                                If Not oChildren Is Nothing Then
                                    ' All children are visited in document order. If the template
                                    ' repeats a child, for example two id elements, each one
                                    ' receives the same value.
                                    For Each xChild As XElement In oChildren
                                        ' Child names are lowercased before matching, so "ID" and
                                        ' "Id" also match here. ToString of a namespaced name
                                        ' includes the namespace in braces, though, so such
                                        ' children match no Case.
                                        Select Case xChild.Name.ToString.ToLower
                                            ' The id child is written only when IsValidId accepts
                                            ' the loaded id. Otherwise any id the template carried
                                            ' stays in the output.
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.AdditionalContact.Id, False) Then
                                                    xChild.Value = cpEng.AdditionalContact.Id
                                                End If
                                            Case "name"
                                                ' Because VB treats Nothing as equal to
                                                ' String.Empty, a Nothing name also fails this test
                                                ' and keeps the template's name text.
                                                If cpEng.AdditionalContact.Name <> String.Empty Then
                                                    xChild.Value = cpEng.AdditionalContact.Name
                                                End If
                                            ' alternatename follows the same non-empty rule as
                                            ' name, so a reference with a name but no alternate
                                            ' name keeps the template's alternatename text.
                                            Case "alternatename"
                                                If cpEng.AdditionalContact.AlternateName <> String.Empty Then
                                                    xChild.Value = cpEng.AdditionalContact.AlternateName
                                                End If
                                        End Select
                                    Next
                                End If

                            Case "allowedittoall"
                                ' Boolean properties become "True" or "False" through the implicit
                                ' string conversion and are always written.
                                xProperty.Value = cpEng.AllowEditToAll

                            ' This flag is always written as Boolean text, whether or not the
                            ' template had a value.
                            Case "allowprjmgrbillcont"
                                xProperty.Value = cpEng.AllowPrjMgrBillCont

                            ' Written unconditionally like the other flags, so a template value
                            ' here never survives.
                            Case "allowprojectoverride"
                                xProperty.Value = cpEng.AllowProjectOverride

                            ' Written unconditionally as Boolean text.
                            Case "alllocations"
                                xProperty.Value = cpEng.AllLocations

                            ' Written unconditionally as Boolean text.
                            Case "allworkcodes"
                                xProperty.Value = cpEng.AllWorkCodes

                            ' The top-level name uses the same non-empty test as the reference
                            ' names. A blank loaded name keeps the template's name text.
                            Case "name"
                                If cpEng.Name <> String.Empty Then
                                    xProperty.Value = cpEng.Name
                                End If
                            ' Like name, the top-level alternate name replaces the template text
                            ' only when it is non-empty.
                            Case "alternatename"
                                If cpEng.AlternateName <> String.Empty Then
                                    xProperty.Value = cpEng.AlternateName
                                End If
                            ' This delegation flag is always written. The approver reference it
                            ' relates to is handled separately under altexpenseapprover.
                            Case "altexpenseapprovaldelegated"
                                xProperty.Value = cpEng.AltExpenseApprovalDelegated

                            Case "altexpenseapprover"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren
                                        Select Case xChild.Name.ToString.ToLower
                                            ' The loaded id must pass IsValidId. An id it rejects
                                            ' leaves the template's id child untouched rather than
                                            ' blanking it.
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.AltExpenseApprover.Id, False) Then
                                                    xChild.Value = cpEng.AltExpenseApprover.Id
                                                End If
                                            ' In every reference field, names are written only
                                            ' when non-empty. A blank name on the loaded object
                                            ' keeps the template's name text.
                                            Case "name"
                                                If cpEng.AltExpenseApprover.Name <> String.Empty Then
                                                    xChild.Value = cpEng.AltExpenseApprover.Name
                                                End If
                                            Case "alternatename"
                                                If cpEng.AltExpenseApprover.AlternateName <> String.Empty Then
                                                    xChild.Value = cpEng.AltExpenseApprover.AlternateName
                                                End If
                                        End Select
                                    Next
                                End If

                            ' Always written as Boolean text, independent of whether
                            ' alttimeapprover below has a valid id.
                            Case "alttimeapproverdelegated"
                                xProperty.Value = cpEng.AltTimeApproverDelegated

                            ' Uses the same three-child id, name and alternatename pattern as
                            ' additionalcontact. A leaf alttimeapprover element in the template is
                            ' left as plain text.
                            Case "alttimeapprover"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren
                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.AltTimeApprover.Id, False) Then
                                                    xChild.Value = cpEng.AltTimeApprover.Id
                                                End If
                                            Case "name"
                                                If cpEng.AltTimeApprover.Name <> String.Empty Then
                                                    xChild.Value = cpEng.AltTimeApprover.Name
                                                End If
                                            Case "alternatename"
                                                If cpEng.AltTimeApprover.AlternateName <> String.Empty Then
                                                    xChild.Value = cpEng.AltTimeApprover.AlternateName
                                                End If
                                        End Select
                                    Next
                                End If

                            ' The associated engagement reference fills id, name and alternatename
                            ' children independently.
                            Case "associatedengagement"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren
                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.AssociatedEngagement.Id, False) Then
                                                    xChild.Value = cpEng.AssociatedEngagement.Id
                                                End If
                                            Case "name"
                                                If cpEng.AssociatedEngagement.Name <> String.Empty Then
                                                    xChild.Value = cpEng.AssociatedEngagement.Name
                                                End If
                                            Case "alternatename"
                                                If cpEng.AssociatedEngagement.AlternateName <> String.Empty Then
                                                    xChild.Value = cpEng.AssociatedEngagement.AlternateName
                                                End If
                                        End Select
                                    Next
                                End If

                            ' The associated work group reference also fills all three child
                            ' kinds, each under its own test.
                            Case "associatedworkgroup"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren
                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.AssociatedWorkGroup.Id, False) Then
                                                    xChild.Value = cpEng.AssociatedWorkGroup.Id
                                                End If
                                            Case "name"
                                                If cpEng.AssociatedWorkGroup.Name <> String.Empty Then
                                                    xChild.Value = cpEng.AssociatedWorkGroup.Name
                                                End If
                                            Case "alternatename"
                                                If cpEng.AssociatedWorkGroup.AlternateName <> String.Empty Then
                                                    xChild.Value = cpEng.AssociatedWorkGroup.AlternateName
                                                End If
                                        End Select
                                    Next
                                End If
                            ' Only a Nothing value is skipped here. An empty string still passes
                            ' the test and replaces the template text with empty text.
                            Case "auditdetail"
                                If cpEng.AuditDetail IsNot Nothing Then
                                    xProperty.Value = cpEng.AuditDetail
                                End If
                            ' AuditEnabledDate uses the unset-date rule: a value at Date.MinValue
                            ' leaves the element as the template had it.
                            Case "auditenableddate"
                                If IsDate(cpEng.AuditEnabledDate) Then
                                    If cpEng.AuditEnabledDate > Date.MinValue Then
                                        xProperty.Value = cpEng.AuditEnabledDate
                                    End If
                                End If
                            ' Written unconditionally as Boolean text.
                            Case "availabletoall"
                                xProperty.Value = cpEng.AvailableToAll
                            ' Written unconditionally as Boolean text.
                            Case "billable"
                                xProperty.Value = cpEng.Billable
                            Case "billingaddress"
                                ' Numeric values are written with CStr, which uses the current
                                ' culture. For example, 1234.5 becomes "1234,5" where the comma is
                                ' the decimal separator.
                                If IsNumeric(cpEng.BillingAddress) Then
                                    xProperty.Value = CStr(cpEng.BillingAddress)
                                End If
                            Case "billingcurrency"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren
                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                ' The currency is a plain string on the engagement
                                                ' but is written into the id child. It needs only to
                                                ' be non-empty, not a valid id.
                                                If cpEng.BillingCurrency <> String.Empty Then
                                                    xChild.Value = cpEng.BillingCurrency
                                                End If
                                        End Select
                                    Next
                                End If
                            ' billingoffice has only id and name Cases. An alternatename child
                            ' under it in the template is not matched and keeps its text.
                            Case "billingoffice"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren
                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.BillingOffice.Id, False) Then
                                                    xChild.Value = cpEng.BillingOffice.Id
                                                End If
                                            Case "name"
                                                If cpEng.BillingOffice.Name <> String.Empty Then
                                                    xChild.Value = cpEng.BillingOffice.Name
                                                End If
                                        End Select
                                    Next
                                End If
                            ' BillingType is a plain string written into the id child, so it needs
                            ' only to be non-empty, not to pass IsValidId.
                            Case "billingtype"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren
                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If cpEng.BillingType <> String.Empty Then
                                                    xChild.Value = cpEng.BillingType
                                                End If
                                        End Select
                                    Next
                                End If
                            ' The bill-to work location reference fills only id and name children.
                            ' Other child names keep their template text.
                            Case "billtoworklocation"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren
                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.BillToWorkLocation.Id, False) Then
                                                    xChild.Value = cpEng.BillToWorkLocation.Id
                                                End If
                                            Case "name"
                                                If cpEng.BillToWorkLocation.Name <> String.Empty Then
                                                    xChild.Value = cpEng.BillToWorkLocation.Name
                                                End If
                                        End Select
                                    Next
                                End If
                            ' The location group reference also fills only id and name, each under
                            ' its own test.
                            Case "billtoworklocationgroup"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren
                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.BillToWorkLocationGroup.Id, False) Then
                                                    xChild.Value = cpEng.BillToWorkLocationGroup.Id
                                                End If
                                            Case "name"
                                                If cpEng.BillToWorkLocationGroup.Name <> String.Empty Then
                                                    xChild.Value = cpEng.BillToWorkLocationGroup.Name
                                                End If
                                        End Select
                                    Next
                                End If
                            ' When IsNumeric rejects the contract amount, the template text stays.
                            ' Otherwise CStr writes it in the current culture's number format.
                            Case "contractamount"
                                If IsNumeric(cpEng.ContractAmount) Then
                                    xProperty.Value = CStr(cpEng.ContractAmount)
                                End If
                            Case "contractenddate"
                                ' The time of day is removed first. A midnight Date converts to
                                ' text with the date part only, so the time never appears in the
                                ' output.
                                If IsDate(cpEng.ContractEndDate.Date) Then
                                    If cpEng.ContractEndDate.Date > Date.MinValue Then
                                        xProperty.Value = cpEng.ContractEndDate.Date
                                    End If
                                End If
                            ' The contract number is written only when non-empty, so a blank
                            ' loaded value keeps the template's text.
                            Case "contractnumber"
                                If cpEng.ContractNumber <> String.Empty Then
                                    xProperty.Value = cpEng.ContractNumber
                                End If
                            ' The start date gets the same treatment as the end date: time
                            ' removed, and a Date.MinValue value leaves the element unchanged.
                            Case "contractstartdate"
                                If IsDate(cpEng.ContractStartDate.Date) Then
                                    If cpEng.ContractStartDate.Date > Date.MinValue Then
                                        xProperty.Value = cpEng.ContractStartDate.Date
                                    End If
                                End If
                            Case "contracttype"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren
                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                ' ContractType is a plain id string rather than a
                                                ' reference object, so only an id child is filled.
                                                If COMUtility.IsValidId(cpEng.ContractType, False) Then
                                                    xChild.Value = cpEng.ContractType
                                                End If
                                        End Select
                                    Next
                                End If

                            ' The cost center reference fills only id and name children.
                            Case "costcenter"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren
                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.CostCenter.Id, False) Then
                                                    xChild.Value = cpEng.CostCenter.Id
                                                End If
                                            Case "name"
                                                If cpEng.CostCenter.Name <> String.Empty Then
                                                    xChild.Value = cpEng.CostCenter.Name
                                                End If
                                        End Select
                                    Next
                                End If
                            ' The customer reference fills id, name and alternatename, each
                            ' guarded separately. A valid id therefore does not require a name to
                            ' be written.
                            Case "customer"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren

                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.Customer.Id, False) Then
                                                    xChild.Value = cpEng.Customer.Id
                                                End If

                                            Case "name"
                                                If cpEng.Customer.Name <> String.Empty Then
                                                    xChild.Value = cpEng.Customer.Name
                                                End If

                                            Case "alternatename"
                                                If cpEng.Customer.AlternateName <> String.Empty Then
                                                    xChild.Value = cpEng.Customer.AlternateName
                                                End If
                                        End Select

                                    Next
                                End If
                            ' The default billing role fills only id and name children.
                            Case "defaultbillingrole"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren

                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.DefaultBillingRole.Id, False) Then
                                                    xChild.Value = cpEng.DefaultBillingRole.Id
                                                End If
                                            Case "name"
                                                If cpEng.DefaultBillingRole.Name <> String.Empty Then
                                                    xChild.Value = cpEng.DefaultBillingRole.Name
                                                End If
                                        End Select

                                    Next
                                End If
                            ' The delegate for the alternate expense approver fills all three
                            ' child kinds under their own tests.
                            Case "delegatealtexpenseapprover"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren

                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.DelegateAltExpenseApprover.Id, False) Then
                                                    xChild.Value = cpEng.DelegateAltExpenseApprover.Id
                                                End If
                                            Case "name"
                                                If cpEng.DelegateAltExpenseApprover.Name <> String.Empty Then
                                                    xChild.Value = cpEng.DelegateAltExpenseApprover.Name
                                                End If
                                            Case "alternatename"
                                                If cpEng.DelegateAltExpenseApprover.AlternateName <> String.Empty Then
                                                    xChild.Value = cpEng.DelegateAltExpenseApprover.AlternateName
                                                End If
                                        End Select

                                    Next
                                End If
                            ' The delegate for the alternate time approver follows the same
                            ' three-child pattern.
                            Case "delegatealttimeapprover"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren

                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.DelegateAltTimeApprover.Id, False) Then
                                                    xChild.Value = cpEng.DelegateAltTimeApprover.Id
                                                End If
                                            Case "name"
                                                If cpEng.DelegateAltTimeApprover.Name <> String.Empty Then
                                                    xChild.Value = cpEng.DelegateAltTimeApprover.Name
                                                End If
                                            Case "alternatename"
                                                If cpEng.DelegateAltTimeApprover.AlternateName <> String.Empty Then
                                                    xChild.Value = cpEng.DelegateAltTimeApprover.AlternateName
                                                End If
                                        End Select

                                    Next
                                End If
                            ' The expense approver delegate follows the same three-child pattern.
                            Case "delegateexpenseapprover"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren

                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.DelegateExpenseApprover.Id, False) Then
                                                    xChild.Value = cpEng.DelegateExpenseApprover.Id
                                                End If
                                            Case "name"
                                                If cpEng.DelegateExpenseApprover.Name <> String.Empty Then
                                                    xChild.Value = cpEng.DelegateExpenseApprover.Name
                                                End If
                                            Case "alternatename"
                                                If cpEng.DelegateExpenseApprover.AlternateName <> String.Empty Then
                                                    xChild.Value = cpEng.DelegateExpenseApprover.AlternateName
                                                End If
                                        End Select

                                    Next
                                End If
                            ' The time approver delegate follows the same three-child pattern.
                            Case "delegatetimeapprover"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren

                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.DelegateTimeApprover.Id, False) Then
                                                    xChild.Value = cpEng.DelegateTimeApprover.Id
                                                End If
                                            Case "name"
                                                If cpEng.DelegateTimeApprover.Name <> String.Empty Then
                                                    xChild.Value = cpEng.DelegateTimeApprover.Name
                                                End If
                                            Case "alternatename"
                                                If cpEng.DelegateTimeApprover.AlternateName <> String.Empty Then
                                                    xChild.Value = cpEng.DelegateTimeApprover.AlternateName
                                                End If
                                        End Select

                                    Next
                                End If
                            ' The description replaces the template text only when non-empty.
                            Case "description"
                                If cpEng.Description <> String.Empty Then
                                    xProperty.Value = cpEng.Description
                                End If
                            ' This auto-update flag and the three that follow are always written
                            ' as Boolean text.
                            Case "enableautoupdatecost"
                                xProperty.Value = cpEng.EnableAutoUpdateCost
                            Case "enableautoupdaterate"
                                xProperty.Value = cpEng.EnableAutoUpdateRate
                            ' Written unconditionally as Boolean text.
                            Case "enablebatchinvoice"
                                xProperty.Value = cpEng.EnableBatchInvoice
                            ' Written unconditionally as Boolean text.
                            Case "enableprojecttimeapproval"
                                xProperty.Value = cpEng.EnableProjectTimeApproval
                            ' The engagement manager reference fills id, name and alternatename
                            ' children independently.
                            Case "engagementmanager"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren

                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.EngagementManager.Id, False) Then
                                                    xChild.Value = cpEng.EngagementManager.Id
                                                End If
                                            Case "name"
                                                If cpEng.EngagementManager.Name <> String.Empty Then
                                                    xChild.Value = cpEng.EngagementManager.Name
                                                End If
                                            Case "alternatename"
                                                If cpEng.EngagementManager.AlternateName <> String.Empty Then
                                                    xChild.Value = cpEng.EngagementManager.AlternateName
                                                End If
                                        End Select

                                    Next
                                End If
                            ' EngagementStatus is a plain string placed in the id child and needs
                            ' only to be non-empty.
                            Case "engagementstatus"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren

                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If cpEng.EngagementStatus <> String.Empty Then
                                                    xChild.Value = cpEng.EngagementStatus
                                                End If

                                        End Select

                                    Next
                                End If
                            Case "expenseapprovaldelegated"
                                ' The explicit CStr gives the same "True" or "False" text as the
                                ' implicit conversions used for the other flags.
                                xProperty.Value = CStr(cpEng.ExpenseApprovalDelegated)

                            ' The expense approver reference fills all three child kinds under
                            ' separate tests.
                            Case "expenseapprover"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren

                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.ExpenseApprover.Id, False) Then
                                                    xChild.Value = cpEng.ExpenseApprover.Id
                                                End If
                                            Case "name"
                                                If cpEng.ExpenseApprover.Name <> String.Empty Then
                                                    xChild.Value = cpEng.ExpenseApprover.Name
                                                End If
                                            Case "alternatename"
                                                If cpEng.ExpenseApprover.AlternateName <> String.Empty Then
                                                    xChild.Value = cpEng.ExpenseApprover.AlternateName
                                                End If
                                        End Select

                                    Next
                                End If
                            ' The percentage is written only when IsNumeric accepts it, using CStr
                            ' in the current culture, as billingaddress does.
                            Case "expensebillingpercentage"
                                If IsNumeric(cpEng.ExpenseBillingPercentage) Then
                                    xProperty.Value = CStr(cpEng.ExpenseBillingPercentage)
                                End If
                            ' ExpenseBillingType is a plain string written into the id child when
                            ' non-empty.
                            Case "expensebillingtype"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren

                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If cpEng.ExpenseBillingType <> String.Empty Then
                                                    xChild.Value = cpEng.ExpenseBillingType
                                                End If

                                        End Select

                                    Next
                                End If
                            ' ExpenseGLA here is a plain string tested only for non-empty. The
                            ' expenseglaid Case further down reads the separate ExpenseGLAId
                            ' reference with id and name.
                            Case "expensegla"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren

                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If cpEng.ExpenseGLA <> String.Empty Then
                                                    xChild.Value = cpEng.ExpenseGLA
                                                End If

                                        End Select

                                    Next
                                End If
                            ' The minimum is written only when IsNumeric accepts it.
                            Case "expenseminimum"
                                If IsNumeric(cpEng.ExpenseMinimum) Then
                                    xProperty.Value = CStr(cpEng.ExpenseMinimum)
                                End If
                            ' Written unconditionally as Boolean text.
                            Case "federalaudit"
                                xProperty.Value = cpEng.FederalAudit
                            ' Written unconditionally as Boolean text.
                            Case "forcefixedfeeselection"
                                xProperty.Value = cpEng.ForceFixedFeeSelection
                            ' The internal contact reference fills id, name and alternatename.
                            Case "internalcontact"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren

                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.InternalContact.Id, False) Then
                                                    xChild.Value = cpEng.InternalContact.Id
                                                End If
                                            Case "name"
                                                If cpEng.InternalContact.Name <> String.Empty Then
                                                    xChild.Value = cpEng.InternalContact.Name
                                                End If
                                            Case "alternatename"
                                                If cpEng.InternalContact.AlternateName <> String.Empty Then
                                                    xChild.Value = cpEng.InternalContact.AlternateName
                                                End If
                                        End Select

                                    Next
                                End If
                            ' Invoice comments replace the template text only when non-empty.
                            Case "invoicecomments"
                                If cpEng.InvoiceComments <> String.Empty Then
                                    xProperty.Value = cpEng.InvoiceComments
                                End If
                            ' The invoice format reference fills only id and name children.
                            Case "invoiceformat"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren

                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.InvoiceFormat.Id, False) Then
                                                    xChild.Value = cpEng.InvoiceFormat.Id
                                                End If
                                            Case "name"
                                                If cpEng.InvoiceFormat.Name <> String.Empty Then
                                                    xChild.Value = cpEng.InvoiceFormat.Name
                                                End If
                                        End Select

                                    Next
                                End If
                            Case "invoicemaximum"
                                ' invoicemaximum is written without the IsNumeric test used for
                                ' maximumamount. The converted value always replaces the template
                                ' text.
                                xProperty.Value = CStr(cpEng.InvoiceMaximum)
                            ' The line of business reference fills only id and name children.
                            Case "lineofbusiness"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren

                                        Select Case xChild.Name.ToString.ToLower

                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.LineOfBusiness.Id, False) Then
                                                    xChild.Value = cpEng.LineOfBusiness.Id
                                                End If
                                            Case "name"
                                                If cpEng.LineOfBusiness.Name <> String.Empty Then
                                                    xChild.Value = cpEng.LineOfBusiness.Name
                                                End If
                                        End Select

                                    Next
                                End If
                            ' maincontact has no alternatename Case, unlike additionalcontact and
                            ' internalcontact. An alternatename child under it keeps its template
                            ' text.
                            Case "maincontact"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren

                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.MainContact.Id, False) Then
                                                    xChild.Value = cpEng.MainContact.Id
                                                End If
                                            Case "name"
                                                If cpEng.MainContact.Name <> String.Empty Then
                                                    xChild.Value = cpEng.MainContact.Name
                                                End If
                                        End Select

                                    Next
                                End If
                            ' Written only when IsNumeric accepts the value. invoicemaximum, by
                            ' contrast, is written with no such test.
                            Case "maximumamount"
                                If IsNumeric(cpEng.MaximumAmount) Then
                                    xProperty.Value = CStr(cpEng.MaximumAmount)
                                End If
                            ' The opportunity reference fills id, name and alternatename children.
                            Case "opportunity"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren

                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.Opportunity.Id, False) Then
                                                    xChild.Value = cpEng.Opportunity.Id
                                                End If
                                            Case "name"
                                                If cpEng.Opportunity.Name <> String.Empty Then
                                                    xChild.Value = cpEng.Opportunity.Name
                                                End If
                                            Case "alternatename"
                                                If cpEng.Opportunity.AlternateName <> String.Empty Then
                                                    xChild.Value = cpEng.Opportunity.AlternateName
                                                End If
                                        End Select

                                    Next
                                End If
                            ' The other billing text replaces the template text only when
                            ' non-empty.
                            Case "otherbillinginformation"
                                If cpEng.OtherBillingInformation <> String.Empty Then
                                    xProperty.Value = cpEng.OtherBillingInformation
                                End If
                            ' Written unconditionally as Boolean text.
                            Case "overridetaskrestriction"
                                xProperty.Value = cpEng.OverrideTaskRestriction
                            ' Written unconditionally as Boolean text.
                            Case "overtime"
                                xProperty.Value = cpEng.Overtime
                            ' The overtime percentage is written only when IsNumeric accepts it.
                            Case "overtimepercentage"
                                If IsNumeric(cpEng.OvertimePercentage) Then
                                    xProperty.Value = CStr(cpEng.OvertimePercentage)
                                End If
                            Case "paymentterms"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren

                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                ' PaymentTerms is a plain id string, like
                                                ' ContractType, so it is passed directly to
                                                ' IsValidId.
                                                If COMUtility.IsValidId(cpEng.PaymentTerms, False) Then
                                                    xChild.Value = cpEng.PaymentTerms
                                                End If
                                                ' This leaves the child loop at the first "id" child
                                                ' whether or not a value was written. Children
                                                ' placed after id under paymentterms are never
                                                ' visited.
                                                Exit For

                                        End Select

                                    Next
                                End If
                            ' Written unconditionally as Boolean text.
                            Case "preventtaxchanges"
                                xProperty.Value = cpEng.PreventTaxChanges
                            ' The remit-to address reference fills only id and name children.
                            Case "remittoaddress"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren

                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.RemitToAddress.Id, False) Then
                                                    xChild.Value = cpEng.RemitToAddress.Id
                                                End If
                                            Case "name"
                                                If cpEng.RemitToAddress.Name <> String.Empty Then
                                                    xChild.Value = cpEng.RemitToAddress.Name
                                                End If
                                        End Select

                                    Next
                                End If
                            ' This flag and removeallproduct are always written as Boolean text.
                            Case "removeallfixedfee"
                                xProperty.Value = cpEng.RemoveAllFixedFee
                            Case "removeallproduct"
                                xProperty.Value = cpEng.RemoveAllProduct
                            ' The request reference fills only id and name children.
                            Case "request"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren

                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.Request.Id, False) Then
                                                    xChild.Value = cpEng.Request.Id
                                                End If
                                            Case "name"
                                                If cpEng.Request.Name <> String.Empty Then
                                                    xChild.Value = cpEng.Request.Name
                                                End If
                                        End Select

                                    Next
                                End If
                            ' Written unconditionally as Boolean text.
                            Case "requesttimecapital"
                                xProperty.Value = cpEng.RequestTimeCapital
                            ' The second-level approver reference fills id, name and alternatename
                            ' independently.
                            Case "secondlevelapprover"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren

                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.SecondLevelApprover.Id, False) Then
                                                    xChild.Value = cpEng.SecondLevelApprover.Id
                                                End If
                                            Case "name"
                                                If cpEng.SecondLevelApprover.Name <> String.Empty Then
                                                    xChild.Value = cpEng.SecondLevelApprover.Name
                                                End If
                                            Case "alternatename"
                                                If cpEng.SecondLevelApprover.AlternateName <> String.Empty Then
                                                    xChild.Value = cpEng.SecondLevelApprover.AlternateName
                                                End If

                                        End Select

                                    Next
                                End If
                            ' Written unconditionally. The date of the split change is handled by
                            ' the next Case.
                            Case "splitbilling"
                                xProperty.Value = cpEng.SplitBilling
                            Case "splitchangedate"
                                If IsDate(cpEng.SplitChangeDate) Then
                                    ' splitchangedate follows the same unset-date rule as
                                    ' updatedon.
                                    If cpEng.SplitChangeDate > Date.MinValue Then
                                        xProperty.Value = cpEng.SplitChangeDate
                                    End If
                                End If
                            ' The support desk reference fills only id and name children.
                            Case "supportdesk"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren

                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.SupportDesk.Id, False) Then
                                                    xChild.Value = cpEng.SupportDesk.Id
                                                End If
                                            Case "name"
                                                If cpEng.SupportDesk.Name <> String.Empty Then
                                                    xChild.Value = cpEng.SupportDesk.Name
                                                End If
                                        End Select

                                    Next
                                End If
                            ' Written unconditionally as Boolean text.
                            Case "supportdeskoverride"
                                xProperty.Value = cpEng.SupportDeskOverride
                            ' Written unconditionally as Boolean text.
                            Case "taxonrecorddate"
                                xProperty.Value = cpEng.TaxOnRecordDate
                            ' The Template property is written unconditionally through the
                            ' implicit string conversion.
                            Case "template"
                                xProperty.Value = cpEng.Template
                            ' Written unconditionally as Boolean text.
                            Case "timeapprovaldelegated"
                                xProperty.Value = cpEng.TimeApprovalDelegated
                            ' The time approver reference fills id, name and alternatename under
                            ' separate tests.
                            Case "timeapprover"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren

                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.TimeApprover.Id, False) Then
                                                    xChild.Value = cpEng.TimeApprover.Id
                                                End If
                                            Case "name"
                                                If cpEng.TimeApprover.Name <> String.Empty Then
                                                    xChild.Value = cpEng.TimeApprover.Name
                                                End If
                                            Case "alternatename"
                                                If cpEng.TimeApprover.AlternateName <> String.Empty Then
                                                    xChild.Value = cpEng.TimeApprover.AlternateName
                                                End If

                                        End Select

                                    Next
                                End If
                            ' The user-defined id replaces the template text only when non-empty.
                            Case "userdefinedengagementid"
                                If cpEng.UserDefinedEngagementId <> String.Empty Then
                                    xProperty.Value = cpEng.UserDefinedEngagementId
                                End If
                            ' This flag and the two that follow are always written as Boolean
                            ' text.
                            Case "usetwolevelapproval"
                                xProperty.Value = cpEng.UseTwoLevelApproval
                            Case "usetwoleveloncontractoverage"
                                xProperty.Value = cpEng.UseTwoLevelOnContractOverage
                            Case "usetwolevelonwoffs"
                                xProperty.Value = cpEng.UseTwoLevelOnWOffs
                            ' The work-performed-for reference fills id, name and alternatename
                            ' children.
                            Case "workperformedfor"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren

                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.WorkPerformedFor.Id, False) Then
                                                    xChild.Value = cpEng.WorkPerformedFor.Id
                                                End If
                                            Case "name"
                                                If cpEng.WorkPerformedFor.Name <> String.Empty Then
                                                    xChild.Value = cpEng.WorkPerformedFor.Name
                                                End If
                                            Case "alternatename"
                                                If cpEng.WorkPerformedFor.AlternateName <> String.Empty Then
                                                    xChild.Value = cpEng.WorkPerformedFor.AlternateName
                                                End If

                                        End Select

                                    Next
                                End If
                            ' These three flags are written as Boolean text, like the other flags
                            ' above.
                            Case "usebodailyconversion"
                                xProperty.Value = cpEng.UseBODailyConversion
                            Case "taxonsum"
                                xProperty.Value = cpEng.TaxOnSum
                            Case "groupbyprojectresourceandrate"
                                xProperty.Value = cpEng.GroupByProjectResourceAndRate

                            Case "allitemsamountlimit"
                                ' Each limit passes through DBNull2Empty with DbType.String before
                                ' being written. The matching reject and warn flags that follow
                                ' are written directly as Boolean text.
                                xProperty.Value = COMUtility.DBNull2Empty(cpEng.AllItemsAmountLimit, DbType.String)

                            ' The reject flag for the all-items limit is always written,
                            ' independent of whether the limit itself is empty.
                            Case "rejectallitemsamount"
                                xProperty.Value = cpEng.RejectAllItemsAmount

                            Case "warnallitemsamount"
                                xProperty.Value = cpEng.WarnAllItemsAmount

                            ' The time amount limit goes through DBNull2Empty with DbType.String
                            ' like the other limits. Whatever it returns replaces the template
                            ' text without a further test.
                            Case "timeamountlimit"
                                xProperty.Value = COMUtility.DBNull2Empty(cpEng.TimeAmountLimit, DbType.String)

                            Case "rejecttimeamount"
                                xProperty.Value = cpEng.RejectTimeAmount

                            Case "warntimeamount"
                                xProperty.Value = cpEng.WarnTimeAmount

                            ' The time effort limit is converted the same way and always written.
                            Case "timeeffortlimit"
                                xProperty.Value = COMUtility.DBNull2Empty(cpEng.TimeEffortLimit, DbType.String)

                            Case "rejecttimeeffort"
                                xProperty.Value = cpEng.RejectTimeEffort

                            Case "warntimeeffort"
                                xProperty.Value = cpEng.WarnTimeEffort

                            ' The request time amount limit follows the same conversion.
                            Case "requesttimeamountlimit"
                                xProperty.Value = COMUtility.DBNull2Empty(cpEng.RequestTimeAmountLimit, DbType.String)

                            Case "rejectrequesttimeamount"
                                xProperty.Value = cpEng.RejectRequestTimeAmount

                            Case "warnrequesttimeamount"
                                xProperty.Value = cpEng.WarnRequestTimeAmount

                            ' The request time effort limit follows the same conversion.
                            Case "requesttimeeffortlimit"
                                xProperty.Value = COMUtility.DBNull2Empty(cpEng.RequestTimeEffortLimit, DbType.String)

                            Case "rejectrequesttimeeffort"
                                xProperty.Value = cpEng.RejectRequestTimeEffort

                            Case "warnrequesttimeeffort"
                                xProperty.Value = cpEng.WarnRequestTimeEffort

                            ' The product amount limit follows the same conversion.
                            Case "productamountlimit"
                                xProperty.Value = COMUtility.DBNull2Empty(cpEng.ProductAmountLimit, DbType.String)

                            Case "rejectproductamount"
                                xProperty.Value = cpEng.RejectProductAmount

                            Case "warnproductamount"
                                xProperty.Value = cpEng.WarnProductAmount

                            ' The product quantity limit follows the same conversion.
                            Case "productquantitylimit"
                                xProperty.Value = COMUtility.DBNull2Empty(cpEng.ProductQuantityLimit, DbType.String)

                            Case "rejectproductquantity"
                                xProperty.Value = cpEng.RejectProductQuantity

                            Case "warnproductquantity"
                                xProperty.Value = cpEng.WarnProductQuantity

                            ' The expense amount limit follows the same conversion.
                            Case "expenseamountlimit"
                                xProperty.Value = COMUtility.DBNull2Empty(cpEng.ExpenseAmountLimit, DbType.String)

                            Case "rejectexpenseamount"
                                xProperty.Value = cpEng.RejectExpenseAmount

                            Case "warnexpenseamount"
                                xProperty.Value = cpEng.WarnExpenseAmount

                            ' The expense quantity limit follows the same conversion.
                            Case "expensequantitylimit"
                                xProperty.Value = COMUtility.DBNull2Empty(cpEng.ExpenseQuantityLimit, DbType.String)

                            Case "rejectexpensequantity"
                                xProperty.Value = cpEng.RejectExpenseQuantity

                            Case "warnexpensequantity"
                                xProperty.Value = cpEng.WarnExpenseQuantity

                            ' The fixed fee amount limit follows the same conversion.
                            Case "fixedfeeamountlimit"
                                xProperty.Value = COMUtility.DBNull2Empty(cpEng.FixedFeeAmountLimit, DbType.String)

                            Case "rejectfixedfeeamount"
                                xProperty.Value = cpEng.RejectFixedFeeAmount

                            Case "warnfixedfeeamount"
                                xProperty.Value = cpEng.WarnFixedFeeAmount

                            ' The additional items amount limit is the last limit. Its reject and
                            ' warn flags follow and are written as Boolean text.
                            Case "additionalitemsamountlimit"
                                xProperty.Value = COMUtility.DBNull2Empty(cpEng.AdditionalItemsAmountLimit, DbType.String)

                            Case "rejectadditionalitemsamount"
                                xProperty.Value = cpEng.RejectAdditionalItemsAmount

                            Case "warnadditionalitemsamount"
                                xProperty.Value = cpEng.WarnAdditionalItemsAmount
                            Case "timeglaid"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren
                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                ' The accounting references carry only id and name
                                                ' children. An alternatename child in the template
                                                ' matches no Case and is left as it is.
                                                If COMUtility.IsValidId(cpEng.TimeGLAId.Id, False) Then
                                                    xChild.Value = cpEng.TimeGLAId.Id
                                                End If
                                            Case "name"
                                                If cpEng.TimeGLAId.Name <> String.Empty Then
                                                    xChild.Value = cpEng.TimeGLAId.Name
                                                End If

                                        End Select
                                    Next
                                End If
                            ' The request time account reference fills only id and name, like
                            ' timeglaid.
                            Case "requesttimeglaid"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren
                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.RequestTimeGLAId.Id, False) Then
                                                    xChild.Value = cpEng.RequestTimeGLAId.Id
                                                End If
                                            Case "name"
                                                If cpEng.RequestTimeGLAId.Name <> String.Empty Then
                                                    xChild.Value = cpEng.RequestTimeGLAId.Name
                                                End If

                                        End Select
                                    Next
                                End If
                            ' This is the reference form read from ExpenseGLAId, separate from the
                            ' plain expensegla string filled earlier.
                            Case "expenseglaid"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren
                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.ExpenseGLAId.Id, False) Then
                                                    xChild.Value = cpEng.ExpenseGLAId.Id
                                                End If
                                            Case "name"
                                                If cpEng.ExpenseGLAId.Name <> String.Empty Then
                                                    xChild.Value = cpEng.ExpenseGLAId.Name
                                                End If

                                        End Select
                                    Next
                                End If
                            ' The request product account reference fills only id and name.
                            Case "requestproductglaid"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren
                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.RequestProductGLAId.Id, False) Then
                                                    xChild.Value = cpEng.RequestProductGLAId.Id
                                                End If
                                            Case "name"
                                                If cpEng.RequestProductGLAId.Name <> String.Empty Then
                                                    xChild.Value = cpEng.RequestProductGLAId.Name
                                                End If

                                        End Select
                                    Next
                                End If
                            ' The additional items account reference fills only id and name.
                            Case "additionalitemsglaid"
                                If Not oChildren Is Nothing Then
                                    For Each xChild As XElement In oChildren
                                        Select Case xChild.Name.ToString.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(cpEng.AdditionalItemsGLAId.Id, False) Then
                                                    xChild.Value = cpEng.AdditionalItemsGLAId.Id
                                                End If
                                            Case "name"
                                                If cpEng.AdditionalItemsGLAId.Name <> String.Empty Then
                                                    xChild.Value = cpEng.AdditionalItemsGLAId.Name
                                                End If
                                        End Select
                                    Next
                                End If
                            Case "invoiceemailto"
                                ' The invoice e-mail fields are written without an empty check. An
                                ' empty property clears any template text.
                                xProperty.Value = cpEng.InvoiceEmailTo
                            Case "invoiceemailcc"
                                ' XElement.Value throws ArgumentNullException when set to Nothing.
                                ' An unguarded string property that is Nothing therefore ends in
                                ' the Catch block, and the input text is returned.
                                xProperty.Value = cpEng.InvoiceEmailCc
                            Case "invoiceemailsubject"
                                xProperty.Value = cpEng.InvoiceEmailSubject
                            Case "invoiceemailcomment"
                                xProperty.Value = cpEng.InvoiceEmailComment
                            Case "resourcesallowededit"
                                ' The element is looked up again from the root, which returns the
                                ' first element of this name under engagement. That is xProperty
                                ' unless the template repeats the name. RemoveAll drops both its
                                ' children and its attributes, so the helper below rebuilds the
                                ' list from nothing and gets the whole placeholder, not just this
                                ' element.
                                Dim xNewProperty As XElement = xPlaceHolder.Element("engagement").Element("resourcesallowededit")

                                xNewProperty.RemoveAll()

                                ' The helper receives the root placeholder and the loaded
                                ' engagement. The same clear-then-rebuild pattern repeats for
                                ' every collection below.
                                If xNewProperty IsNot Nothing Then GetResAllowEditNodes(xPlaceHolder, cpEng)

                            ' The allowed-view list is cleared and then rebuilt by
                            ' GetResAllowViewNodes from the root and cpEng. Template rows under it
                            ' never reach the output.
                            Case "resourcesallowedview"
                                Dim xNewProperty As XElement = xPlaceHolder.Element("engagement").Element("resourcesallowedview")

                                xNewProperty.RemoveAll()

                                If xNewProperty IsNot Nothing Then GetResAllowViewNodes(xPlaceHolder, cpEng)

                            ' The billing rate rows are removed first, so what appears under this
                            ' element afterward is whatever GetBillingRateNodes adds.
                            Case "engagementbillingrates"
                                Dim xNewProperty As XElement = xPlaceHolder.Element("engagement").Element("engagementbillingrates")

                                xNewProperty.RemoveAll()

                                If xNewProperty IsNot Nothing Then GetBillingRateNodes(xPlaceHolder, cpEng)

                            ' The billing rate history follows the same clear-then-rebuild steps
                            ' through GetBillingRateHistoryNodes.
                            Case "engagementbillingrateshistory"
                                Dim xNewProperty As XElement = xPlaceHolder.Element("engagement").Element("engagementbillingrateshistory")

                                xNewProperty.RemoveAll()

                                If xNewProperty IsNot Nothing Then GetBillingRateHistoryNodes(xPlaceHolder, cpEng)

                            ' Fixed fees are cleared and rebuilt through GetFixedFeeNodes.
                            Case "engagementfixedfees"
                                Dim xNewProperty As XElement = xPlaceHolder.Element("engagement").Element("engagementfixedfees")

                                xNewProperty.RemoveAll()

                                If xNewProperty IsNot Nothing Then GetFixedFeeNodes(xPlaceHolder, cpEng)

                            ' Fixed fee items are cleared and rebuilt through
                            ' GetFixedFeeItemNodes.
                            Case "engagementfixedfeeitems"
                                Dim xNewProperty As XElement = xPlaceHolder.Element("engagement").Element("engagementfixedfeeitems")

                                xNewProperty.RemoveAll()

                                If xNewProperty IsNot Nothing Then GetFixedFeeItemNodes(xPlaceHolder, cpEng)

                            ' Products are cleared and rebuilt through GetProductNodes.
                            Case "engagementproducts"
                                Dim xNewProperty As XElement = xPlaceHolder.Element("engagement").Element("engagementproducts")

                                xNewProperty.RemoveAll()

                                If xNewProperty IsNot Nothing Then GetProductNodes(xPlaceHolder, cpEng)

                            ' Projected resources are cleared and rebuilt through
                            ' GetProjectedResourceNodes.
                            Case "engagementprojectedresources"
                                Dim xNewProperty As XElement = xPlaceHolder.Element("engagement").Element("engagementprojectedresources")

                                xNewProperty.RemoveAll()

                                If xNewProperty IsNot Nothing Then GetProjectedResourceNodes(xPlaceHolder, cpEng)

                            ' Request processing rules are cleared and rebuilt through
                            ' GetRequestProcessingRuleNodes.
                            Case "engagementrequestprocessingrules"
                                Dim xNewProperty As XElement = xPlaceHolder.Element("engagement").Element("engagementrequestprocessingrules")

                                xNewProperty.RemoveAll()

                                If xNewProperty IsNot Nothing Then GetRequestProcessingRuleNodes(xPlaceHolder, cpEng)

                            ' Request SLAs are cleared and rebuilt through GetRequestSLANodes.
                            Case "engagementrequestslas"
                                Dim xNewProperty As XElement = xPlaceHolder.Element("engagement").Element("engagementrequestslas")

                                xNewProperty.RemoveAll()

                                If xNewProperty IsNot Nothing Then GetRequestSLANodes(xPlaceHolder, cpEng)

                            Case "engagementrevrec"
                                Dim xNewProperty As XElement = xPlaceHolder.Element("engagement").Element("engagementrevrec")

                                xNewProperty.RemoveAll()

                                ' The name differs from the plural pattern of the other collection
                                ' helpers; it is called the same way with the root and the loaded
                                ' engagement.
                                If xNewProperty IsNot Nothing Then GetRevRecNode(xPlaceHolder, cpEng)

                            ' Split billing rules are cleared and rebuilt through
                            ' GetSplitBillingRuleNodes.
                            Case "engagementsplitbillingrules"
                                Dim xNewProperty As XElement = xPlaceHolder.Element("engagement").Element("engagementsplitbillingrules")

                                xNewProperty.RemoveAll()

                                If xNewProperty IsNot Nothing Then GetSplitBillingRuleNodes(xPlaceHolder, cpEng)

                            ' Fixed fee split billing overrides are cleared and rebuilt through
                            ' GetFFSplitBillingOverrideNodes.
                            Case "engagementfixedfeesplitbilloverrides"
                                Dim xNewProperty As XElement = xPlaceHolder.Element("engagement").Element("engagementfixedfeesplitbilloverrides")

                                xNewProperty.RemoveAll()

                                If xNewProperty IsNot Nothing Then GetFFSplitBillingOverrideNodes(xPlaceHolder, cpEng)

                            ' Product split billing overrides are cleared and rebuilt through
                            ' GetProSplitBillingOverrideNodes.
                            Case "engagementproductsplitbilloverrides"
                                Dim xNewProperty As XElement = xPlaceHolder.Element("engagement").Element("engagementproductsplitbilloverrides")

                                xNewProperty.RemoveAll()

                                If xNewProperty IsNot Nothing Then GetProSplitBillingOverrideNodes(xPlaceHolder, cpEng)

                            ' Fixed fee item split billing overrides are cleared and rebuilt
                            ' through GetFFISplitBillingOverrideNodes.
                            Case "engagementfixedfeeitemsplitbilloverrides"
                                Dim xNewProperty As XElement = xPlaceHolder.Element("engagement").Element("engagementfixedfeeitemsplitbilloverrides")

                                xNewProperty.RemoveAll()

                                If xNewProperty IsNot Nothing Then GetFFISplitBillingOverrideNodes(xPlaceHolder, cpEng)

                            ' Work codes are cleared and rebuilt through GetWorkCodeNodes. The
                            ' allworkcodes flag is written separately above.
                            Case "engagementworkcode"
                                Dim xNewProperty As XElement = xPlaceHolder.Element("engagement").Element("engagementworkcode")

                                xNewProperty.RemoveAll()

                                If xNewProperty IsNot Nothing Then GetWorkCodeNodes(xPlaceHolder, cpEng)

                            ' Work locations are cleared and rebuilt through GetWorkLocationNodes.
                            ' The alllocations flag is written separately above.
                            Case "engagementworklocation"
                                Dim xNewProperty As XElement = xPlaceHolder.Element("engagement").Element("engagementworklocation")

                                xNewProperty.RemoveAll()

                                If xNewProperty IsNot Nothing Then GetWorkLocationNodes(xPlaceHolder, cpEng)


                            Case "udf"
                                ' The stored UDF text must be XML with a udf element directly
                                ' under its root. If that element is absent, reading Elements
                                ' fails and the Catch block records the error. The exact text
                                ' "<root></root>" is treated as no custom fields and leaves the
                                ' template element as it is.
                                If cpEng.sxmlUDF.Length > 0 Then
                                    If cpEng.sxmlUDF <> "<root></root>" Then
                                        ' Only the stored UDF text is parsed here; the template
                                        ' itself is never parsed a second time.
                                        Dim xUDFRoot As XElement = XElement.Parse(cpEng.sxmlUDF)
                                        ' LINQ to XML copies elements that already belong to
                                        ' another tree, so the parsed nodes are cloned into the
                                        ' template. Add appends, so any children the template
                                        ' already had under udf stay in front of the stored ones.
                                        xProperty.Add(xUDFRoot.Element("udf").Elements)
                                        ' The parsed UDF root is released once its children have
                                        ' been copied into the template.
                                        xUDFRoot = Nothing
                                    End If
                                End If

                        End Select

                    Next

                    ' XElement.ToString writes indented XML without a declaration. This is the
                    ' only place the filled result replaces the returned string.
                    sNewXML = xPlaceHolder.ToString
                End If

            Else
                ' A non-zero lookup result is recorded as an error carrying GetById's own code,
                ' and the input string is returned unchanged.
                cpEx.SetError(iRetVal, "GetByXML: Error retrieving engagement data.", True, "")
            End If

        Catch ex As Exception
            ' Parse failures, missing template elements and failed conversions all end here. The
            ' partly filled tree is discarded and the input string is returned.
            cpEx.CopyError(ex, True)

        Finally
            ' The merge and log write run on every path, including the -7 warning and success. Any
            ' warnings gathered during the lookup are logged too.
            mCPEx.CopyError(cpEx, False)
            ' WriteLogs runs after the merge, so the log receives whatever cpEx collected on this
            ' call together with anything mCPEx already held.
            mCPEx.WriteLogs(False)
            ' The clone is disposed only after its content has been copied into mCPEx.
            cpEx.Dispose()
            ' The placeholder tree is released after its text has been captured in sNewXML or
            ' abandoned. The returned string does not depend on it.
            xPlaceHolder = Nothing
            ' The loaded engagement is released. Nothing read from it is kept except the text
            ' already written into the tree.
            cpEng = Nothing
        End Try
        ' sNewXML is the filled XML only after a full pass. The -7 warning, a non-zero GetById
        ' code, an engagement element with no children and any exception all return the text first
        ' passed in, which is empty when no template was given.
        Return sNewXML

    End Function


End Class
